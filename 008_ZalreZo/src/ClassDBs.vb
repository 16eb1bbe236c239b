' Keeps the data logging groups in two dictionaries: configuration ClassDB objects keyed by name,
' and ClassDBRuntime objects keyed by DBConnInstanceGUID. It also moves data between those groups
' and the shared queues in ModuleCommon. AddDB, RemoveDB and ChangeDBName edit the configuration
' side. ProcessConfigs copies set values from groups with SendAllParameters into
' m_ConfigValuesHashtable, and ProcessRuntimes turns them into runtime groups, so a new group
' reaches the runtime side only after both have run in that order. ProcessValues drains
' OASClientTags.DataChangeRawValuesQueue, hands each change to the runtimes mapped in
' OASDataLog.ListOfTagsForDBs and packs their write queues into batches for the _45 and local
' connection queues. The history methods build positional request arrays per group for
' ModuleCommon's read queues, and serialization stores only the configuration groups.
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
''' <summary>
''' Holds the data logging groups: configuration objects keyed by group name and runtime objects
''' keyed by DBConnInstanceGUID. Each m_SystemError flag is set when its step fails. The next
''' success of that step clears it and logs one matching OK entry, so a recovery is logged once
''' rather than on every call.
''' </summary>
<Serializable>
Public Class ClassDBs
    Implements ISerializable
    ''' <summary>
    ''' Decides whether Oracle groups belong to the _45 set or the local set. Every provider split
    ''' in this class checks it.
    ''' </summary>
    Private UseOracle45Routines_DB As Boolean = False
    ''' <summary>
    ''' The Process flags pair with GetQueueCountStrings, ProcessValues and
    ''' RefreshAllRemoteLoggingGroupsProcess, in that order. The digit in each name matches the code
    ''' number that method writes into its log entry.
    ''' </summary>
    Private m_SystemErrorDataLoggingProcess1 As Boolean
    Private m_SystemErrorDataLoggingProcess2 As Boolean
    Private m_SystemErrorDataLoggingProcess3 As Boolean
    ''' <summary>
    ''' GetParameters1 belongs to GetDBConnParameters and GetParameters2 to GetDBNames. Both report
    ''' under the GetParameters heading of the Data Logging category, told apart by codes 001 and
    ''' 002.
    ''' </summary>
    Private m_SystemErrorDataLogingGetParameters1 As Boolean
    Private m_SystemErrorDataLogingGetParameters2 As Boolean
    ''' <summary>
    ''' ServiceDataLogFile1 tracks the deserializing constructor and ServiceDataLogFile2 tracks
    ''' GetObjectData. Both report under the Service category with the DataLog heading.
    ''' </summary>
    Private m_SystemErrorServiceDataLogFile1 As Boolean
    Private m_SystemErrorServiceDataLogFile2 As Boolean
    ''' <summary>
    ''' AddDB clears this flag and writes its OK entry once a group gets past the blank-name check,
    ''' before the duplicate test runs.
    ''' </summary>
    Private m_SystemErrorLicenseDataLog1 As Boolean
    ''' <summary>
    ''' DataLog02 tracks ProcessConfigs and DataLog03 tracks ProcessRuntimes. Both report under the
    ''' DataLog category.
    ''' </summary>
    Private m_SystemErrorDataLog02 As Boolean
    Private m_SystemErrorDataLog03 As Boolean
    ''' <summary>
    ''' AddDB flags: Add1 for a blank name, Add3 for a duplicate name, Add4 for an exception while
    ''' adding under the lock, and Add5 for an exception anywhere else in the method.
    ''' </summary>
    Private m_SystemErrorDataLoggingAdd1 As Boolean
    Private m_SystemErrorDataLoggingAdd3 As Boolean
    Private m_SystemErrorDataLoggingAdd4 As Boolean
    Private m_SystemErrorDataLoggingAdd5 As Boolean
    ''' <summary>
    ''' RemoveDB flags: Remove1 for a blank name, Remove2 for an unknown name, Remove3 for an
    ''' exception during removal under the lock, and Remove4 for an exception outside it.
    ''' </summary>
    Private m_SystemErrorDataLoggingRemove1 As Boolean
    Private m_SystemErrorDataLoggingRemove2 As Boolean
    Private m_SystemErrorDataLoggingRemove3 As Boolean
    Private m_SystemErrorDataLoggingRemove4 As Boolean
    Private m_SystemErrorDataLoggingRemove5 As Boolean
    ''' <summary>
    ''' Tracks ChangeDBName. Only its outer Catch sets this flag, because the inner Catch blocks
    ''' either return or carry on without logging.
    ''' </summary>
    Private m_SystemErrorDataLoggingChange1 As Boolean
    ''' <summary>
    ''' HistoryTrend1 and 2 belong to HistoryChartData, 3 and 4 to HistoryChartDataWithCustomFields,
    ''' 5 to GetHistorySampleRate, and 6 and 7 to the two helpers that split a history tag. The odd
    ''' flag of each history pair tracks one group's request and the even one the whole call.
    ''' </summary>
    Private m_SystemErrorHistoryTrend1 As Boolean
    Private m_SystemErrorHistoryTrend2 As Boolean
    Private m_SystemErrorHistoryTrend3 As Boolean
    Private m_SystemErrorHistoryTrend4 As Boolean
    Private m_SystemErrorHistoryTrend5 As Boolean
    Private m_SystemErrorHistoryTrend6 As Boolean
    Private m_SystemErrorHistoryTrend7 As Boolean
    ''' <summary>
    ''' Configuration groups keyed by Name. AddDB, ChangeDBName and the deserializer keep each key
    ''' equal to the group's Name.
    ''' </summary>
    Private colConfigDBs As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Runtime groups keyed by DBConnInstanceGUID, not by name. ProcessRuntimes creates them and
    ''' RemoveDB removes them.
    ''' </summary>
    Private colRuntimeDBs As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Counts configuration groups only. The runtime side can lag behind until ProcessConfigs and
    ''' ProcessRuntimes have run, and the count is read without taking the colConfigDBs lock.
    ''' </summary>
    Friend Function NumberOfDataLoggingGroups() As Integer
        Return colConfigDBs.Count
    End Function
    Friend Function NumberOfDataHistoryPending() As Integer
        ' Queued history read requests in both read queues.
        Return ModuleCommon.ReadDBQueue_45.Count + ModuleCommon.ReadDBQueue_Local.Count
    End Function
    ''' <summary>
    ''' Returns an empty array when there are no runtime groups, even if the connection write queues
    ''' hold batches. Example: groups with 5 and 3 values plus 2 queued batches give a total of 10.
    ''' </summary>
    Friend Function GetQueueCountStrings() As String()
        ' ReturnString is a zero-length array. It is returned both when there are no runtime
        ' groups and after an exception, so callers never get Nothing from this method.
        Dim ReturnString(-1) As String
        Dim TotalQueueCount As Integer
        Dim ThisDBQueue As Integer
        Dim ThisDB As ClassDBRuntime
        Dim colStringBuilder As Generic.List(Of String)
        Try
            ' The emptiness check reads Count before the lock is taken. A runtime that
            ' ProcessRuntimes creates just after this check is reported on the next call.
            If colRuntimeDBs.Count < 1 Then
                Return ReturnString
            End If
            colStringBuilder = New Generic.List(Of String)
            ' The lock keeps ProcessRuntimes and RemoveDB, which change the dictionary under the
            ' same lock, from altering it during enumeration. Such a change would make the For
            ' Each throw InvalidOperationException.
            SyncLock colRuntimeDBs
                For Each ThisDB In colRuntimeDBs.Values
                    ThisDBQueue = ThisDB.GetDataChangeQueueCount()
                    ' Each runtime adds one line, for example "Tank1 - Continuous - Values to
                    ' process: 5", using the enum name of its LoggingType.
                    colStringBuilder.Add(ThisDB.Name & " - " & ThisDB.LoggingType.ToString() & " - Values to process: " & ThisDBQueue.ToString())
                    TotalQueueCount += ThisDBQueue
                Next
            End SyncLock
            ' A line holding one space separates the per-group lines from the two summary lines
            ' that follow.
            colStringBuilder.Add(" ")
            ' ProcessValues enqueues one array per pass on each of these queues, so this adds
            ' pending batches rather than single values. Both counts are read outside any lock.
            colStringBuilder.Add("Queue to send to Database Service: " & (ModuleCommon.DBConnWriteValuesQueue_45.Count + ModuleCommon.DBConnWriteValuesQueue_Local.Count).ToString())
            TotalQueueCount += (ModuleCommon.DBConnWriteValuesQueue_45.Count + ModuleCommon.DBConnWriteValuesQueue_Local.Count)
            colStringBuilder.Add("Total Queues and Values to process: " & TotalQueueCount.ToString())
            Return colStringBuilder.ToArray()
        Catch ex As Exception
            ' On failure the flag is set and the method falls through to return the empty array,
            ' so lines already built are dropped.
            LogSystemErrorWithStack(0, True, "Data Logging", "Process", "001", 1, "ClassDBs: GetQueueCountStrings: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLoggingProcess1 = True
        End Try
        Return ReturnString
    End Function
    ''' <summary>
    ''' Returns connection parameters for groups whose provider is in the requested set: _45, else
    ''' _Local, else MSAccess/MSMQ/ODBC. _45 wins when both are True. Without ForceGet, nothing is
    ''' collected unless that set's changed flag is set, and the result is an empty array. Nothing
    ''' is returned only after an exception.
    ''' </summary>
    Friend Function GetDBConnParameters(ForceGet As Boolean, _45 As Boolean, _Local As Boolean, UseProtobuf As Boolean) As Object
        ' Collects either one String_OASValues per group or GUID and parameter-array pairs,
        ' depending on UseProtobuf. The two kinds are never mixed within one call.
        Dim ReturnValuesList As Generic.List(Of Object)
        Dim ThisDB As ClassDBRuntime
        Dim SendDB As Boolean
        Dim ThisDBConnParams() As Object
        Dim ReturnValuesString() As BrilaRel.String_OASValues
        Dim ThisDBConnParameterProtobuf As BrilaRel.String_OASValues
        Dim ReturnValuesOAS() As BrilaRel.OAS_Value
        Try
            ReturnValuesList = New Generic.List(Of Object)
            ' Example: ForceGet is False, _45 and _Local are both True, and only the local changed
            ' flag is set. The body still runs, but the _45 branches below win, so the _45 set is
            ' collected and the _45 flag cleared while the local flag stays set.
            If ForceGet Or (_45 And DBConnParameterHasChanged_45) Or
                (_Local And DBConnParameterHasChanged_Local) Then
                ' Only the selected set's flag is cleared, even when ForceGet alone triggered the
                ' call.
                If _45 Then
                    DBConnParameterHasChanged_45 = False
                ElseIf _Local Then
                    DBConnParameterHasChanged_Local = False
                End If
                ' Parameters come from runtime groups. A group added through AddDB shows up here
                ' only after ProcessConfigs and ProcessRuntimes have created its runtime.
                SyncLock colRuntimeDBs
                    For Each ThisDB In colRuntimeDBs.Values
                        SendDB = False
                        If _45 Then
                            ' And binds tighter than Or, so an Oracle group qualifies here only
                            ' when UseOracle45Routines_DB is True. Each other listed provider
                            ' qualifies on its own.
                            If ThisDB.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB Or
                                ThisDB.DBProvider = DBProviderTypes.MongoDB Or
                                ThisDB.DBProvider = DBProviderTypes.Cassandra Or
                                ThisDB.DBProvider = DBProviderTypes.PostgreSQL Or
                                ThisDB.DBProvider = DBProviderTypes.MariaDB Or
                                ThisDB.DBProvider = DBProviderTypes.SQLite Or
                                ThisDB.DBProvider = DBProviderTypes.InfluxDB Or
                                ThisDB.DBProvider = DBProviderTypes.Redshift Or
                                ThisDB.DBProvider = DBProviderTypes.Firebase Then
                                SendDB = True
                            End If
                        ElseIf _Local Then
                            ' This Oracle test is the reverse of the _45 one. For either value of
                            ' UseOracle45Routines_DB, an Oracle group therefore belongs to exactly
                            ' one of the two sets.
                            If ThisDB.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB = False Or
                                ThisDB.DBProvider = DBProviderTypes.mySQL Or
                                ThisDB.DBProvider = DBProviderTypes.SQLServer Or
                                ThisDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                SendDB = True
                            End If
                        Else
                            ' Reached only when both _45 and _Local are False. Providers listed in
                            ' none of the three sets are never collected.
                            If ThisDB.DBProvider = DBProviderTypes.MSAccess Or ThisDB.DBProvider = DBProviderTypes.MSMQ Or
                                ThisDB.DBProvider = DBProviderTypes.ODBC Then
                                SendDB = True
                            End If
                        End If
                        If SendDB = True Then
                            ' Without ForceGet, only groups with SendAllParameters are included.
                            ' Inactive groups and groups not logging to a database are never
                            ' included.
                            If ThisDB.LoggingActive = True And ThisDB.LogToDB = True And (ThisDB.SendAllParameters = True Or ForceGet = True) Then
                                ' A Nothing result casts to Nothing, and the check below skips the
                                ' group. A result that is not an Object array makes CType throw,
                                ' which ends the whole call in the outer Catch and returns
                                ' Nothing.
                                ThisDBConnParams = CType(ThisDB.GetDBConnParameters(), Object())
                                If Not (ThisDBConnParams Is Nothing) Then
                                    If UseProtobuf = True Then
                                        ' A new String_OASValues is made for each group, carrying
                                        ' the group's GUID in theString next to its wrapped
                                        ' values.
                                        ThisDBConnParameterProtobuf = New BrilaRel.String_OASValues
                                        ThisDBConnParameterProtobuf.theString = ThisDB.DBConnInstanceGUID
                                        ' ReDim without Preserve allocates a new array for each
                                        ' group, so no two String_OASValues share one array.
                                        ' Example: four parameters give indexes 0 to 3.
                                        ReDim ReturnValuesOAS(ThisDBConnParams.Length - 1)
                                        For i = 0 To ThisDBConnParams.Length - 1
                                            ' Each raw parameter is wrapped through the OAS_Value
                                            ' constructor that takes an Object, keeping the
                                            ' original order.
                                            ReturnValuesOAS(i) = New BrilaRel.OAS_Value(ThisDBConnParams(i))
                                        Next
                                        ThisDBConnParameterProtobuf.OASValues = ReturnValuesOAS
                                        ReturnValuesList.Add(ThisDBConnParameterProtobuf)
                                    Else
                                        ' The plain result is a flat array of pairs:
                                        ' DBConnInstanceGUID, then that group's parameter array.
                                        ' The protobuf result holds one String_OASValues per group
                                        ' instead.
                                        ReturnValuesList.Add(ThisDB.DBConnInstanceGUID)
                                        ReturnValuesList.Add(ThisDBConnParams)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End SyncLock
            End If
            ' The recovery entry is written by any call that gets this far, even one that
            ' collected nothing because no changed flag was set.
            If m_SystemErrorDataLogingGetParameters1 = True Then
                m_SystemErrorDataLogingGetParameters1 = False
                LogSystemError(0, False, "Data Logging", "GetParameters", "001", 1, "ClassDBs: GetDBConnParameters: Main OK", False, False, "")
            End If
            ' The protobuf result is a typed String_OASValues array returned as Object. Callers
            ' must cast according to the UseProtobuf value they passed.
            If UseProtobuf = True Then
                ' An empty list gives a zero-length array, since ReDim to -1 creates no elements.
                ReDim ReturnValuesString(ReturnValuesList.Count - 1)
                For i = 0 To ReturnValuesList.Count - 1
                    ' In this branch every list item came from the protobuf path, so each cast
                    ' matches the stored type.
                    ReturnValuesString(i) = CType(ReturnValuesList(i), BrilaRel.String_OASValues)
                Next
                Return ReturnValuesString
            End If
            ' The plain result has two entries per included group. Example: three included groups
            ' give an Object array of length 6.
            Return ReturnValuesList.ToArray()
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Data Logging", "GetParameters", "001", 1, "ClassDBs: GetDBConnParameters: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLogingGetParameters1 = True
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The current runtime state shared with the configuration groups. AddDB copies it into each
    ''' new group, and the property setter pushes changes to all groups present.
    ''' </summary>
    Private m_OPCSystemsRuntimeActive As Boolean = False
    Private m_InProcessPendingResults As Boolean = False
    ''' <summary>
    ''' The new state is pushed to every configuration group only when it actually changes. Going
    ''' inactive flushes pending values through ProcessValues at once.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive As Boolean
        Set(value As Boolean)
            Dim ChangedValue As Boolean = False
            ' The comparison is made before the field is overwritten. Setting the same value twice
            ' therefore pushes nothing and triggers no flush.
            If m_OPCSystemsRuntimeActive <> value Then
                ChangedValue = True
            End If
            m_OPCSystemsRuntimeActive = value
            If ChangedValue = True Then
                ' The config lock keeps AddDB, RemoveDB and ChangeDBName from altering the
                ' dictionary while the new state is pushed.
                SyncLock colConfigDBs
                    Dim ThisDB As ClassDB
                    For Each de As Generic.KeyValuePair(Of String, Object) In colConfigDBs
                        ThisDB = CType(de.Value, ClassDB)
                        If Not (ThisDB Is Nothing) Then
                            ThisDB.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                        End If
                    Next
                End SyncLock
                ' ProcessValues is called after the config lock has been released. If a
                ' ProcessValues pass is already running, this call returns at once and the pending
                ' values wait for the next pass.
                If m_OPCSystemsRuntimeActive = False Then
                    ProcessValues(True)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reads the layout written by GetObjectData: DBsVersionNumber, DBCount, then DB0 to DB(n-1).
    ''' Groups are keyed by Name, so two groups with the same name make Add throw. Groups read
    ''' before that stay loaded and the error is logged. Runtime groups are not stored;
    ''' ProcessRuntimes creates them again from configuration values.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        ' Field initializers have already run before this body, so colConfigDBs and the other
        ' collections exist when groups are added to them.
        Try
            ' GetInt32 throws if the entry is missing. Data without DBsVersionNumber therefore
            ' loads no groups, and the error is logged under File - 001.
            Dim Version As Integer = info.GetInt32("DBsVersionNumber")
            ' Versions below 1 load no groups.
            If Version >= 1 Then
                Dim NumberOfDBs As Integer = info.GetInt32("DBCount")
                Dim ThisDB As ClassDB
                SyncLock colConfigDBs
                    For i = 0 To NumberOfDBs - 1
                        ' ToString("0") writes the index without separators, so entry names run
                        ' DB0, DB1 and so on, the same names GetObjectData writes.
                        ThisDB = CType(info.GetValue("DB" & i.ToString("0"), GetType(ClassDB)), ClassDB)
                        ' A Nothing entry makes the Name access throw. Loading then stops at that
                        ' entry, and earlier groups remain in the dictionary.
                        colConfigDBs.Add(ThisDB.Name, ThisDB)
                    Next
                End SyncLock
            End If
            If m_SystemErrorServiceDataLogFile1 = True Then
                m_SystemErrorServiceDataLogFile1 = False
                LogSystemError(0, False, "Service", "DataLog", "File - 001", 1, "ClassDBs: New: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Service", "DataLog", "File - 001", 1, "ClassDBs: New: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogFile1 = True
        End Try
    End Sub
    ''' <summary>
    ''' Only configuration groups are written. Entry names use the enumeration index, not the group
    ''' name, so they always run DB0 to DB(DBCount-1) as the constructor expects. Changing the
    ''' layout needs a new DBsVersionNumber and matching read code.
    ''' </summary>
    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            ' Version 1 is the value that the deserializing constructor accepts with its Version
            ' >= 1 test.
            Dim Version As Integer = 1
            Dim NumberOfDBs As Integer
            Dim ThisDB As ClassDB
            info.AddValue("DBsVersionNumber", Version)
            SyncLock colConfigDBs
                ' DBCount is written under the same lock as the entries, so it matches the number
                ' of DB entries that follow.
                info.AddValue("DBCount", colConfigDBs.Count)
                NumberOfDBs = 0
                For Each de As Generic.KeyValuePair(Of String, Object) In colConfigDBs
                    ThisDB = CType(de.Value, ClassDB)
                    ' Each group is stored as a ClassDB and is written by that type's own
                    ' serialization code.
                    info.AddValue("DB" & NumberOfDBs.ToString("0"), ThisDB, GetType(ClassDB))
                    NumberOfDBs += 1
                Next
            End SyncLock
            If m_SystemErrorServiceDataLogFile2 = True Then
                m_SystemErrorServiceDataLogFile2 = False
                LogSystemError(0, False, "Service", "DataLog", "File - 002", 2, "ClassDBs: GetObjectData: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Service", "DataLog", "File - 002", 2, "ClassDBs: GetObjectData: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogFile2 = True
        End Try
    End Sub
    ''' <summary>
    ''' Starts 10 seconds past UTC now. ProcessValues compares it with CurrentTime, which is local
    ''' time unless TimeStampIsUTC, so the first delay depends on the offset. A value more than a
    ''' minute ahead is reset there.
    ''' </summary>
    Private m_LastTimeSendingAll As Date = DateTime.UtcNow.AddSeconds(10)
    ''' <summary>
    ''' Maps a node/host key from GetNetworkNodeAndRemoteSCADAHostFromTag to the last
    ''' ServiceTimeUpdate time seen for that key. ProcessValues writes and reads it, and it clears
    ''' the dictionary after each send-all round.
    ''' </summary>
    Private m_ListOfLastTimesSent As New Generic.Dictionary(Of String, Object)
    Private slowestProcessValuesTime As Double
    ''' <summary>
    ''' Non-generic queue of ClassNameAndObject requests. RefreshAllRemoteLoggingGroups fills it
    ''' under its lock, and ProcessConfigs empties it under the same lock.
    ''' </summary>
    Private m_ConfigQueue As New Queue
    Private m_ConfigResponses As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps a DBConnInstanceGUID to the latest set-values array from ProcessConfigs.
    ''' ProcessRuntimes takes the whole content and empties it, and both sides lock on the
    ''' dictionary itself.
    ''' </summary>
    Private m_ConfigValuesHashtable As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Guard for ProcessValues. It is set at entry and cleared after that method's Try block, so an
    ''' exception still releases it.
    ''' </summary>
    Private m_InProcessValues As Boolean = False
    ''' <summary>
    ''' Stores the caller's object itself. Blank names and duplicates return False and are logged. A
    ''' new group starts with the current OPCSystemsRuntimeActive value. The Return inside SyncLock
    ''' releases the lock.
    ''' </summary>
    Public Function AddDB(ByRef localDB As ClassDB) As Boolean
        Try
            ' Comparing Nothing with "" gives True in Visual Basic, so a group whose Name is
            ' Nothing is also rejected here. A Nothing localDB throws instead and is logged by the
            ' outer Catch under code 005.
            If localDB.Name = "" Then
                LogSystemErrorWithStack(0, True, "Data Logging", "Add Group", "001", 1, "ClassDBs: AddDB: Name is blank", False, False, "", New StackFrame(0, True))
                m_SystemErrorDataLoggingAdd1 = True
                Return False
            End If
            Dim MainResult As Boolean = True
            SyncLock colConfigDBs
                ' Any earlier restricted-group-count error is marked recovered once a group gets
                ' past the name check, whether or not the add then succeeds.
                If m_SystemErrorLicenseDataLog1 = True Then
                    m_SystemErrorLicenseDataLog1 = False
                    LogSystemError(0, False, "License", "DataLog", "001", 1, "Restricted Number of Data Logging Groups OK", False, False, "")
                End If
                Try
                    ' Keys use the dictionary's default string comparer, which is case-sensitive.
                    ' "Tank1" and "tank1" are therefore accepted as two separate groups.
                    If Not colConfigDBs.ContainsKey(localDB.Name) Then
                        colConfigDBs.Add(localDB.Name, localDB)
                        ' The group gets the current runtime state right after it is stored, so it
                        ' matches the groups that were present when the state last changed.
                        localDB.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                    Else
                        LogSystemErrorWithStack(0, True, "Data Logging", "Add Group", "003", 3, "ClassDBs: AddDB: Logging Group Already Exists: Name: " & localDB.Name, False, False, "", New StackFrame(0, True))
                        m_SystemErrorDataLoggingAdd3 = True
                        ' Returning here leaves both the Try and the SyncLock, so the lock is
                        ' released. The recovery entries below are not written on this call.
                        Return False
                    End If
                Catch ex As Exception
                    LogSystemErrorWithStack(0, True, "Data Logging", "Add Group", "004", 4, "ClassDBs: AddDB: Name: " & localDB.Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemErrorDataLoggingAdd4 = True
                    MainResult = False
                End Try
            End SyncLock
            If m_SystemErrorDataLoggingAdd1 = True Then
                m_SystemErrorDataLoggingAdd1 = False
                LogSystemError(0, False, "Data Logging", "Add Group", "001", 1, "ClassDBs: AddDB: OK", False, False, "")
            End If
            If m_SystemErrorDataLoggingAdd3 = True Then
                m_SystemErrorDataLoggingAdd3 = False
                LogSystemError(0, False, "Data Logging", "Add Group", "003", 3, "ClassDBs: AddDB: OK", False, False, "")
            End If
            If m_SystemErrorDataLoggingAdd4 = True Then
                m_SystemErrorDataLoggingAdd4 = False
                LogSystemError(0, False, "Data Logging", "Add Group", "004", 4, "ClassDBs: AddDB: OK", False, False, "")
            End If
            If m_SystemErrorDataLoggingAdd5 = True Then
                m_SystemErrorDataLoggingAdd5 = False
                LogSystemError(0, False, "Data Logging", "Add Group", "005", 5, "ClassDBs: AddDB: OK", False, False, "")
            End If
            Return MainResult
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Data Logging", "Add Group", "005", 5, "ClassDBs: AddDB: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLoggingAdd5 = True
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The group is shut down before removal. Its GUID is read first, because the runtime entry is
    ''' keyed by GUID. Both NeedsSendOfDBsToBeRunning flags are raised so the running lists are sent
    ''' again.
    ''' </summary>
    Public Function RemoveDB(ByVal DBName As String) As Boolean
        Try
            ' As in AddDB, a Nothing name equals "" and is rejected here with code 001.
            If DBName = "" Then
                LogSystemErrorWithStack(0, True, "Data Logging", "Remove Group", "001", 1, "ClassDBs: RemoveDB: Name is blank", False, False, "", New StackFrame(0, True))
                m_SystemErrorDataLoggingRemove1 = True
                Return False
            End If
            If m_SystemErrorDataLoggingRemove1 = True Then
                m_SystemErrorDataLoggingRemove1 = False
                LogSystemError(0, False, "Data Logging", "Remove Group", "001", 1, "ClassDBs: RemoveDB: Name is not blank", False, False, "")
            End If
            Dim MainResult As Boolean = True
            SyncLock colConfigDBs
                Try
                    ' The lookup is case-sensitive, so DBName must match the stored key exactly.
                    If Not colConfigDBs.ContainsKey(DBName) Then
                        LogSystemErrorWithStack(0, True, "Data Logging", "Remove Group", "002", 2, "ClassDBs: RemoveDB: Logging Group Does Not Exist Name: " & DBName, False, False, "", New StackFrame(0, True))
                        m_SystemErrorDataLoggingRemove2 = True
                        Return False
                    End If
                    If m_SystemErrorDataLoggingRemove2 = True Then
                        m_SystemErrorDataLoggingRemove2 = False
                        LogSystemError(0, False, "Data Logging", "Remove Group", "002", 2, "ClassDBs: RemoveDB: Logging Group Does Exist Name: " & DBName, False, False, "")
                    End If
                    Dim ThisDB As ClassDB = CType(colConfigDBs.Item(DBName), ClassDB)
                    Dim DBConnInstanceGUID As String = ThisDB.DBConnInstanceGUID
                    ThisDB.Shutdown()
                    colConfigDBs.Remove(DBName)
                    ClearSystemErrorGroup("DataLog", DBName)
                    ' Lock order here is colConfigDBs, then colRuntimeDBs.
                    SyncLock colRuntimeDBs
                        ' A group whose runtime has not yet been created by ProcessRuntimes has no
                        ' entry here, and the check simply skips the removal.
                        If colRuntimeDBs.ContainsKey(DBConnInstanceGUID) = True Then
                            colRuntimeDBs.Remove(DBConnInstanceGUID)
                        End If
                    End SyncLock
                    ' Once the group is gone from colConfigDBs, ReturnDBGUIDsToBeRunning no longer
                    ' lists its GUID in either set.
                    NeedsSendOfDBsToBeRunning_45 = True
                    NeedsSendOfDBsToBeRunning_Local = True
                    If m_SystemErrorDataLoggingRemove3 = True Then
                        m_SystemErrorDataLoggingRemove3 = False
                        LogSystemError(0, False, "Data Logging", "Remove Group", "003", 3, "ClassDBs: RemoveDB: Name: " & DBName & " OK", False, False, "")
                    End If
                Catch ex As Exception
                    LogSystemErrorWithStack(0, True, "Data Logging", "Remove Group", "003", 3, "ClassDBs: RemoveDB: Name: " & DBName & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemErrorDataLoggingRemove3 = True
                    MainResult = False
                End Try
            End SyncLock
            If m_SystemErrorDataLoggingRemove4 = True Then
                m_SystemErrorDataLoggingRemove4 = False
                LogSystemError(0, False, "Data Logging", "Remove Group", "004", 4, "ClassDBs: RemoveDB: Name: " & DBName & " Main OK", False, False, "")
            End If
            Return MainResult
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Data Logging", "Remove Group", "004", 4, "ClassDBs: RemoveDB: Name: " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLoggingRemove4 = True
        End Try
        Return False
    End Function
    ''' <summary>
    ''' GUIDs of groups whose LoggingActiveActual is True and whose provider is in the requested
    ''' set, chosen as in GetDBConnParameters.
    ''' </summary>
    Friend Function ReturnDBGUIDsToBeRunning(_45 As Boolean, _Local As Boolean) As String()

        Dim ThisDBGroup As ClassDB
        Dim SendDB As Boolean
        Dim DBList As New Generic.List(Of String)
        ' Reads configuration groups under the config lock, unlike GetDBConnParameters, which
        ' reads runtime groups. A newly added group can therefore appear here before it has a
        ' runtime.
        SyncLock colConfigDBs
            For Each ThisDBGroup In colConfigDBs.Values
                SendDB = False
                ' A group whose LoggingActiveActual returns False is never listed, whatever its
                ' provider.
                If ThisDBGroup.LoggingActiveActual() = True Then
                    If _45 = True Then
                        If ThisDBGroup.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB Or
                                ThisDBGroup.DBProvider = DBProviderTypes.MongoDB Or
                                ThisDBGroup.DBProvider = DBProviderTypes.Cassandra Or
                                ThisDBGroup.DBProvider = DBProviderTypes.PostgreSQL Or
                                ThisDBGroup.DBProvider = DBProviderTypes.MariaDB Or
                                ThisDBGroup.DBProvider = DBProviderTypes.SQLite Or
                                ThisDBGroup.DBProvider = DBProviderTypes.InfluxDB Or
                                ThisDBGroup.DBProvider = DBProviderTypes.Redshift Or
                                ThisDBGroup.DBProvider = DBProviderTypes.Firebase Then
                            SendDB = True
                        End If
                    ElseIf _Local = True Then
                        If ThisDBGroup.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB = False Or
                                ThisDBGroup.DBProvider = DBProviderTypes.mySQL Or
                                ThisDBGroup.DBProvider = DBProviderTypes.SQLServer Or
                                ThisDBGroup.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            SendDB = True
                        End If
                    Else
                        ' With both _45 and _Local False, only the MSAccess, MSMQ and ODBC groups
                        ' are returned.
                        If ThisDBGroup.DBProvider = DBProviderTypes.MSAccess Or ThisDBGroup.DBProvider = DBProviderTypes.MSMQ Or
                                ThisDBGroup.DBProvider = DBProviderTypes.ODBC Then
                            SendDB = True
                        End If
                    End If
                End If
                If SendDB = True Then
                    ' An exception from Add is swallowed, so that GUID is left out and the loop
                    ' carries on with the next group.
                    Try
                        DBList.Add(ThisDBGroup.DBConnInstanceGUID)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End SyncLock
        ' The order follows the dictionary's enumeration, not names or GUIDs. An empty array means
        ' that no group matched.
        Return DBList.ToArray()
    End Function
    ''' <summary>
    ''' Does nothing, with no log entry, when OldDBName is missing (Item throws and is caught) or
    ''' NewDBName is taken. So renaming to the same name is a no-op. The group is stopped, renamed
    ''' and restarted before being re-keyed, so the key keeps matching Name.
    ''' </summary>
    Public Sub ChangeDBName(ByVal OldDBName As String, ByVal NewDBName As String)
        Try
            SyncLock colConfigDBs
                Dim OldDB As ClassDB
                Try
                    ' Item throws KeyNotFoundException for a missing OldDBName, and the bare Catch
                    ' turns that into a silent return. A Return inside SyncLock still releases the
                    ' lock.
                    OldDB = CType(colConfigDBs.Item(OldDBName), ClassDB)
                    If OldDB Is Nothing Then
                        Return
                    End If
                Catch
                    Return
                End Try
                If colConfigDBs.ContainsKey(NewDBName) = True Then
                    Return
                End If
                ' Shutdown, rename and Startup all run under the config lock, so any caller that
                ' takes that lock never sees the group between its old and new names.
                OldDB.Shutdown()
                OldDB.Name = NewDBName
                OldDB.Startup()
                Try
                    ' At this point the dictionary key still holds the old name. The remove and
                    ' add below re-key the same object under NewDBName.
                    colConfigDBs.Remove(OldDBName)
                Catch
                End Try
                Try
                    ' colRuntimeDBs is not touched here, because it is keyed by DBConnInstanceGUID
                    ' rather than by name.
                    colConfigDBs.Add(NewDBName, OldDB)
                Catch
                End Try
            End SyncLock
            If m_SystemErrorDataLoggingChange1 = True Then
                m_SystemErrorDataLoggingChange1 = False
                LogSystemError(0, False, "Data Logging", "Change Group", "001", 1, "ClassDBs: ChangeDBName: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Data Logging", "Change Group", "001", 1, "ClassDBs: ChangeDBName: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLoggingChange1 = True
        End Try
    End Sub
    ''' <summary>
    ''' Returns the live dictionary, not a copy. Callers that enumerate it should lock on it, as
    ''' this class does.
    ''' </summary>
    Public Function GetConfigDBs() As Generic.Dictionary(Of String, Object)
        Return colConfigDBs
    End Function
    Public Function GetDB(ByVal DBName As String) As ClassDB
        ' Throws KeyNotFoundException for an unknown name.
        Return CType(colConfigDBs.Item(DBName), ClassDB)
    End Function
    ''' <summary>
    ''' Names are sorted with the default comparer.
    ''' </summary>
    Public Function GetDBNames() As String()
        Try
            Dim MyDBName() As String
            Dim ThisDB As ClassDB
            ' A list of Object is sorted through Comparer(Of Object).Default, which uses String's
            ' IComparable. That comparison is culture-sensitive, so the order can differ from an
            ' ordinal sort.
            Dim colDBs As New Generic.List(Of Object)
            ' If reading the dictionary throws, the bare Catch keeps the names read so far, and
            ' the method still sorts and returns them.
            Try
                SyncLock colConfigDBs
                    For Each de As Generic.KeyValuePair(Of String, Object) In colConfigDBs
                        ThisDB = CType(de.Value, ClassDB)
                        colDBs.Add(ThisDB.Name)
                    Next
                End SyncLock
            Catch ex As Exception
            End Try
            ' With no names, ReDim to -1 gives a zero-length array, so the caller gets an empty
            ' array rather than Nothing.
            ReDim MyDBName(colDBs.Count - 1)
            If colDBs.Count > 0 Then
                colDBs.Sort()
                colDBs.CopyTo(MyDBName, 0)
            End If
            If m_SystemErrorDataLogingGetParameters2 = True Then
                m_SystemErrorDataLogingGetParameters2 = False
                LogSystemError(0, False, "Data Logging", "GetParameters", "002", 2, "ClassDBs: GetDBNames: Main OK", False, False, "")
            End If
            Return MyDBName
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Data Logging", "GetParameters", "002", 2, "ClassDBs: GetDBNames: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLogingGetParameters2 = True
        End Try
        Return New String() {}
    End Function
    ''' <summary>
    ''' Creates an empty collection. The protected constructor is used instead when deserializing.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Queues one history read per logging group referenced by HistoryTags. Each tag is
    ''' "GroupName.FieldName". FullTagPaths and StatProcessing are parallel to HistoryTags by index.
    ''' Tags with an unknown group or field are skipped without a log entry.
    ''' </summary>
    Public Sub HistoryChartData(ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String,
            ByVal StatProcessing() As Integer, ByVal StartDateTime As Date, ByVal EndDateTime As Date,
            ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer,
            ByVal ReturnFullHistory As Boolean)
        Try
            If m_LogTransactionsReadDB Then
                LogCustomString("ReadDB", "Reached HistoryChartData")
            End If
            ' Used only as a set of distinct group names, and each key is stored as its own value.
            Dim DBNames As New Generic.Dictionary(Of String, Object)
            Dim HistoryDBName As String
            Dim HistoryDBFieldName As String
            Dim CmdParams As New Generic.List(Of Object)
            Dim LoadedHistoryTags As New Generic.List(Of String)
            Dim StatProcessingList As New Generic.List(Of Integer)
            ' First pass: collect each group named by a tag that has both a group part and a field
            ' part. A Nothing HistoryTags array makes For Each throw, which is logged under code
            ' 002.
            For Each HistoryTag As String In HistoryTags
                HistoryDBName = GetDBNameFromHistoryTag(HistoryTag)
                HistoryDBFieldName = GetDBFieldNameFromHistoryTag(HistoryTag)
                ' A tag missing either part is ignored here, and it is ignored again by the
                ' matching test in the second pass.
                If HistoryDBName <> "" And HistoryDBFieldName <> "" Then
                    If DBNames.ContainsKey(HistoryDBName) = False Then
                        DBNames.Add(HistoryDBName, HistoryDBName)
                    End If
                End If
            Next
            ' DBNames.Count - 1 is -1 when no tag names a group. That gives an empty array, and no
            ' requests are queued.
            Dim DBNamesArray(DBNames.Count - 1) As String
            DBNames.Keys.CopyTo(DBNamesArray, 0)
            Dim ThisDBName As String
            Dim ThisDB As ClassDB
            Dim Counter As Integer
            Dim ThisDBField As ClassDBField
            Dim ReadQueueName As String
            For Each ThisDBName In DBNamesArray
                ThisDB = Nothing
                ' Requests are named by chart GUID plus group name, so a chart gets one request
                ' per group.
                ReadQueueName = ChartInstanceGUID & ThisDBName

                ' The three lists are reused for every group, so they are cleared before that
                ' group's tags are gathered.
                CmdParams.Clear()
                LoadedHistoryTags.Clear()
                StatProcessingList.Clear()
                Try
                    ThisDB = Nothing
                    ' The lookup is made without the config lock. A group missing from the
                    ' dictionary leaves ThisDB as Nothing, so no request is built for it.
                    If colConfigDBs.ContainsKey(ThisDBName) = True Then
                        ThisDB = CType(colConfigDBs.Item(ThisDBName), ClassDB)
                    End If
                    If Not ThisDB Is Nothing Then
                        Counter = 0
                        For Each HistoryTag As String In HistoryTags
                            HistoryDBName = GetDBNameFromHistoryTag(HistoryTag)
                            HistoryDBFieldName = GetDBFieldNameFromHistoryTag(HistoryTag)
                            If HistoryDBName = ThisDBName And HistoryDBFieldName <> "" Then
                                Try
                                    ' A field missing from the group is skipped, whether
                                    ' GetDBField returns Nothing or throws.
                                    ThisDBField = ThisDB.GetDBField(HistoryDBFieldName)
                                    If Not ThisDBField Is Nothing Then
                                        CmdParams.Add(ThisDBField)
                                        ' FullTagPaths and StatProcessing must be at least as long
                                        ' as HistoryTags, because they are read at the tag's own
                                        ' index.
                                        LoadedHistoryTags.Add(FullTagPaths(Counter))
                                        StatProcessingList.Add(StatProcessing(Counter))
                                    End If
                                Catch
                                End Try
                            End If
                            ' Counter advances for every tag, matching or not, so it stays aligned
                            ' with the indexes of FullTagPaths and StatProcessing.
                            Counter += 1
                        Next
                    End If
                Catch
                End Try
                ' A group that loaded no fields sends no request, so tags naming unknown groups or
                ' fields produce nothing.
                If ThisDB Is Nothing = False AndAlso CmdParams.Count > 0 Then
                    Try
                        Dim NumSamplesReturned As Integer
                        Dim DBLoggingRate As Double
                        Dim LoggingRate As Double
                        Dim NumSamplesProcessed As Integer
                        ' Full history sends zero rates and zero counts.
                        If ReturnFullHistory = True Then
                            LoggingRate = 0
                            NumSamplesProcessed = 0
                            NumSamplesReturned = 0
                            DBLoggingRate = 0
                        Else
                            ' LoggingRate is the caller's rate, and NumSamplesProcessed is the
                            ' count at that rate. Example: TimeFrame 3600 with SampleRate 10 gives
                            ' 360.
                            LoggingRate = SampleRate
                            ' A SampleRate of zero makes the quotient infinite, and the Integer
                            ' conversion throws. That group's request is then skipped and the
                            ' error logged.
                            NumSamplesProcessed = CType(TimeFrame / LoggingRate, Integer)
                            ' Continuous and snapshot groups use their own logging rate. Example:
                            ' TimeFrame 3600 at group rate 5 returns 720 samples. CType rounds
                            ' halves to even.
                            If ThisDB.LoggingType = LoggingTypeTypes.Continuous Or ThisDB.LoggingType = LoggingTypeTypes.ContinuousNarrow Or
                                    ThisDB.LoggingType = LoggingTypeTypes.Snapshot Then
                                DBLoggingRate = ThisDB.LoggingRate
                                NumSamplesReturned = CType(TimeFrame / ThisDB.LoggingRate, Integer)
                            Else
                                ' When all values are requested, event-type groups are read at one
                                ' sample per second. Example: TimeFrame 600 with SampleRate 2
                                ' gives 600 samples returned and 300 processed.
                                If ModuleCommon.WEBTrendHistoryReturnAllValues = True Then
                                    DBLoggingRate = 1
                                    NumSamplesReturned = CType(TimeFrame, Integer)
                                    LoggingRate = SampleRate
                                    NumSamplesProcessed = CType(TimeFrame / LoggingRate, Integer)
                                Else
                                    ' Event-type groups are sampled at 3600 points with rate
                                    ' TimeFrame / 3600, capped at 1.0. Example: TimeFrame 1800
                                    ' gives rate 0.5 and 3600 samples. TimeFrame 7200 would give
                                    ' 2.0, so it becomes rate 1.0 with 7200 samples and the
                                    ' caller's SampleRate.
                                    NumSamplesReturned = 3600
                                    DBLoggingRate = TimeFrame / NumSamplesReturned
                                    LoggingRate = DBLoggingRate
                                    NumSamplesProcessed = NumSamplesReturned

                                    If DBLoggingRate > 1.0 Then
                                        DBLoggingRate = 1.0
                                        NumSamplesReturned = CType(TimeFrame, Integer)
                                        LoggingRate = SampleRate
                                        NumSamplesProcessed = CType(TimeFrame / LoggingRate, Integer)
                                    End If
                                End If
                            End If
                        End If

                        ' ReadParams is positional with 68 slots. Each value's index is part of
                        ' the request layout, so added values go at the end and existing slots
                        ' keep their places.
                        Dim ReadParams(67) As Object
                        ' The first two slots hold fixed values. HistoryChartDataWithCustomFields
                        ' puts 11 and 2 there instead, with its shorter layout.
                        ReadParams(0) = 12
                        ReadParams(1) = 1
                        ' The request name is the chart GUID followed directly by the group name,
                        ' with no separator between them.
                        ReadParams(2) = ReadQueueName
                        ReadParams(3) = ChartInstanceGUID
                        ReadParams(4) = ThisDB.DateTimeFieldName
                        ReadParams(5) = ThisDB.UseMilliSecondFieldName
                        ReadParams(6) = ThisDB.MilliSecondFieldName
                        ReadParams(7) = ThisDB.UseMicroSecondFieldName
                        ReadParams(8) = ThisDB.MicroSecondFieldName
                        ReadParams(9) = ThisDB.UseNanoSecondFieldName
                        ReadParams(10) = ThisDB.NanoSecondFieldName
                        ' FieldNames and FieldDataTypes are built from CmdParams, in the same
                        ' index order as LoadedHistoryTags and StatProcessingList, which were
                        ' filled in the same loop.
                        Dim FieldNames(CmdParams.Count - 1) As String
                        Dim FieldDataTypes(CmdParams.Count - 1) As Integer
                        Dim FieldIndex As Integer
                        Dim CmdField As ClassDBField
                        Dim DBPort As Integer
                        For FieldIndex = 0 To CmdParams.Count - 1
                            CmdField = CType(CmdParams(FieldIndex), ClassDBField)
                            FieldNames(FieldIndex) = CmdField.DBFieldName
                            ' Each field's DataType is sent as its Integer value.
                            FieldDataTypes(FieldIndex) = CInt(CmdField.DataType)
                        Next
                        ReadParams(11) = FieldNames
                        ReadParams(12) = FieldDataTypes
                        ReadParams(13) = LoadedHistoryTags.ToArray()
                        ReadParams(14) = StatProcessingList.ToArray()
                        ' True only for groups that log to CSV and not to a database.
                        ReadParams(15) = Not ThisDB.LogToDB And ThisDB.LogToCSV
                        ' Slots 16 to 24 copy the group's CSV file settings: the folder, the base
                        ' name, the date and time parts to append, and the separator character.
                        ReadParams(16) = ThisDB.PathForCSVFileName
                        ReadParams(17) = ThisDB.CSVFileName
                        ReadParams(18) = ThisDB.AppendYearToCSVFileName
                        ReadParams(19) = ThisDB.AppendMonthToCSVFileName
                        ReadParams(20) = ThisDB.AppendDayToCSVFileName
                        ReadParams(21) = ThisDB.AppendDateToCSVFileName
                        ReadParams(22) = ThisDB.AppendHourToCSVFileName
                        ReadParams(23) = ThisDB.AppendMinuteToCSVFileName
                        ReadParams(24) = ThisDB.CSVSeparatorCharacter
                        ReadParams(25) = ThisDB.LogToDB
                        ' The provider enum is sent as an Integer, as are the field data types
                        ' above and MySQLSSLMode further on.
                        ReadParams(26) = CInt(ThisDB.DBProvider)
                        ReadParams(27) = ThisDB.DBServerName
                        ReadParams(28) = ThisDB.DatabaseName
                        ReadParams(29) = ThisDB.TableName
                        ReadParams(30) = ThisDB.UseWinNTAuthentication
                        ReadParams(31) = ThisDB.DBUserName
                        ReadParams(32) = ThisDB.DBPassword
                        ReadParams(33) = HistoryMatchingIndex
                        ' Start and end times are sent as text formatted with
                        ' OASDataLog.SQLDateFormat, not as Date values.
                        ReadParams(34) = StartDateTime.ToString(OASDataLog.SQLDateFormat)
                        ReadParams(35) = EndDateTime.ToString(OASDataLog.SQLDateFormat)
                        ReadParams(36) = TimeFrame
                        ' True for event-driven, time-of-day and data-change-row groups.
                        ReadParams(37) = ThisDB.LoggingType = LoggingTypeTypes.EventDriven Or ThisDB.LoggingType = LoggingTypeTypes.SpecificTimeOfDay Or ThisDB.LoggingType = LoggingTypeTypes.DataChangeRow
                        ' Slots 38 to 41 carry the rates and sample counts computed above, which
                        ' are all zero for a full-history request.
                        ReadParams(38) = DBLoggingRate
                        ReadParams(39) = NumSamplesReturned
                        ReadParams(40) = LoggingRate
                        ReadParams(41) = NumSamplesProcessed
                        ReadParams(42) = ReturnFullHistory
                        ReadParams(43) = ThisDB.IncludeTimeField
                        ReadParams(44) = ThisDB.TimeFieldName
                        ReadParams(45) = ThisDB.CSVFileNameExtension
                        ' These three provider ports are always sent. Slot 49 then adds the port
                        ' that belongs to the group's own provider.
                        ReadParams(46) = ThisDB.MongoDBPort
                        ReadParams(47) = ThisDB.CassandraPort
                        ReadParams(48) = ThisDB.PostgreSQLPort
                        ' Port of the group's own provider. Providers not listed below send 0.
                        DBPort = 0
                        Select Case ThisDB.DBProvider
                            Case DBProviderTypes.Cassandra
                                DBPort = ThisDB.CassandraPort
                            Case DBProviderTypes.MongoDB
                                DBPort = ThisDB.MongoDBPort
                            Case DBProviderTypes.mySQL
                                DBPort = ThisDB.mySQLPort
                            Case DBProviderTypes.Oracle
                                DBPort = ThisDB.OraclePort
                            Case DBProviderTypes.PostgreSQL
                                DBPort = ThisDB.PostgreSQLPort
                            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                                DBPort = ThisDB.SQLServerPort
                            Case DBProviderTypes.MariaDB
                                DBPort = ThisDB.MariaDBPort
                            Case DBProviderTypes.InfluxDB
                                DBPort = ThisDB.InfluxDBPort
                        End Select
                        ReadParams(49) = DBPort
                        ' Slots 50 to 67 copy further connection and format settings from the
                        ' group without change.
                        ReadParams(50) = ThisDB.OracleUseTNSNamesFile
                        ReadParams(51) = ThisDB.OracleTNSNamesFolder
                        ReadParams(52) = ThisDB.Url
                        ReadParams(53) = ThisDB.SecretKey
                        ReadParams(54) = ThisDB.AmazonRegion
                        ReadParams(55) = ThisDB.Cluster
                        ReadParams(56) = ThisDB.AccessKey
                        ReadParams(57) = ThisDB.WithTimeZone
                        ReadParams(58) = ThisDB.LogWithTimeZone
                        ReadParams(59) = ThisDB.InfluxDBOrg
                        ReadParams(60) = ThisDB.MongoDBSrv
                        ReadParams(61) = ThisDB.EnableSSL
                        ReadParams(62) = ThisDB.SSLCertificate
                        ReadParams(63) = ThisDB.SSLKey
                        ReadParams(64) = CInt(ThisDB.MySQLSSLMode)
                        ReadParams(65) = ThisDB.TrustServerCertificate
                        ReadParams(66) = ThisDB.Date_Format
                        ReadParams(67) = ThisDB.Time_Format
                        ' Same provider split as GetDBConnParameters: Oracle goes to the _45 queue
                        ' only when UseOracle45Routines_DB is set. MSAccess, MSMQ and ODBC groups
                        ' are queued nowhere. Every other provider goes to the local queue.
                        If ThisDB.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB Or
                                ThisDB.DBProvider = DBProviderTypes.MongoDB Or
                                ThisDB.DBProvider = DBProviderTypes.Cassandra Or
                                ThisDB.DBProvider = DBProviderTypes.PostgreSQL Or
                                ThisDB.DBProvider = DBProviderTypes.MariaDB Or
                                ThisDB.DBProvider = DBProviderTypes.SQLite Or
                                ThisDB.DBProvider = DBProviderTypes.InfluxDB Or
                                ThisDB.DBProvider = DBProviderTypes.Redshift Or
                                ThisDB.DBProvider = DBProviderTypes.Firebase Then
                            ' The request is queued before the to-be-sent flag is raised, so a
                            ' reader that sees the flag finds the request.
                            ModuleCommon.ReadDBQueue_45.Enqueue(ReadParams)
                            ModuleCommon.ReadDBToBeSent_45 = True
                        ElseIf Not (ThisDB.DBProvider = DBProviderTypes.MSAccess Or ThisDB.DBProvider = DBProviderTypes.MSMQ Or
                                ThisDB.DBProvider = DBProviderTypes.ODBC) Then
                            ModuleCommon.ReadDBQueue_Local.Enqueue(ReadParams)
                            ModuleCommon.ReadDBToBeSent_Local = True
                        End If
                        ' The recovery entry is written on the first request that succeeds after a
                        ' failed one, whichever chart or group that request belongs to.
                        If m_SystemErrorHistoryTrend1 = True Then
                            m_SystemErrorHistoryTrend1 = False
                            LogSystemError(0, False, "History", "Trend", "001", 1, "ClassDBs: HistoryChartData: Adding history: ChartInstanceGUID: " & ChartInstanceGUID, False, False, "")
                        End If
                    Catch ex As Exception
                        LogSystemErrorWithStack(0, True, "History", "Trend", "001", 1, "ClassDBs: HistoryChartData: Error adding history: ChartInstanceGUID: " & ChartInstanceGUID, False, False, "", New StackFrame(0, True))
                        m_SystemErrorHistoryTrend1 = True
                    End Try
                End If
            Next
            If m_SystemErrorHistoryTrend2 = True Then
                m_SystemErrorHistoryTrend2 = False
                LogSystemError(0, False, "History", "Trend", "002", 2, "ClassDBs: HistoryChartData: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "History", "Trend", "002", 2, "ClassDBs: HistoryChartData: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorHistoryTrend2 = True
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as HistoryChartData, but the time range arrives as QueryString. The request layout
    ''' has 62 slots and no sample counts.
    ''' </summary>
    Public Sub HistoryChartDataWithCustomFields(ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String,
                                           ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer,
                                           ByVal QueryString As String, ByVal SampleRate As Double,
                                           ByVal HistoryMatchingIndex As Integer, ByVal ReturnFullHistory As Boolean)
        Try
            If m_LogTransactionsReadDB Then
                LogCustomString("ReadDB", "Reached HistoryChartDataWithCustomFields")
            End If
            ' The two passes over HistoryTags match HistoryChartData: distinct groups first, then
            ' each group's fields together with their full tag paths and statistics.
            Dim DBNames As New Generic.Dictionary(Of String, Object)
            Dim HistoryDBName As String
            Dim HistoryDBFieldName As String
            Dim HistoryTag As String
            Dim CmdParams As New Generic.List(Of Object)
            Dim LoadedHistoryTags As New Generic.List(Of String)
            Dim StatProcessingList As New Generic.List(Of Integer)
            For Each HistoryTag In HistoryTags
                HistoryDBName = GetDBNameFromHistoryTag(HistoryTag)
                HistoryDBFieldName = GetDBFieldNameFromHistoryTag(HistoryTag)
                If HistoryDBName <> "" And HistoryDBFieldName <> "" Then
                    If DBNames.ContainsKey(HistoryDBName) = False Then
                        DBNames.Add(HistoryDBName, HistoryDBName)
                    End If
                End If
            Next
            Dim DBNamesArray(DBNames.Count - 1) As String
            DBNames.Keys.CopyTo(DBNamesArray, 0)
            Dim ThisDBName As String
            Dim ThisDB As ClassDB
            Dim Counter As Integer
            Dim ThisDBField As ClassDBField
            Dim ReadQueueName As String
            For Each ThisDBName In DBNamesArray
                ThisDB = Nothing
                ' Named like the HistoryChartData requests, so a chart's custom-field request and
                ' its normal request for one group carry the same name.
                ReadQueueName = ChartInstanceGUID & ThisDBName

                CmdParams.Clear()
                LoadedHistoryTags.Clear()
                StatProcessingList.Clear()
                Try
                    ThisDB = Nothing
                    If colConfigDBs.ContainsKey(ThisDBName) = True Then
                        ThisDB = CType(colConfigDBs.Item(ThisDBName), ClassDB)
                    End If
                    If Not ThisDB Is Nothing Then
                        Counter = 0
                        For Each HistoryTag In HistoryTags
                            HistoryDBName = GetDBNameFromHistoryTag(HistoryTag)
                            HistoryDBFieldName = GetDBFieldNameFromHistoryTag(HistoryTag)
                            If HistoryDBName = ThisDBName And HistoryDBFieldName <> "" Then
                                Try
                                    ThisDBField = ThisDB.GetDBField(HistoryDBFieldName)
                                    If Not ThisDBField Is Nothing Then
                                        CmdParams.Add(ThisDBField)
                                        LoadedHistoryTags.Add(FullTagPaths(Counter))
                                        StatProcessingList.Add(StatProcessing(Counter))
                                    End If
                                Catch
                                End Try
                            End If
                            Counter += 1
                        Next
                    End If
                Catch
                End Try
                If ThisDB Is Nothing = False AndAlso CmdParams.Count > 0 Then
                    Try
                        Dim LoggingRate As Double
                        Dim DBLoggingRate As Double
                        ' A full-history request sends zero for both rates. This layout carries no
                        ' sample counts.
                        If ReturnFullHistory = True Then
                            LoggingRate = 0
                            DBLoggingRate = 0
                        Else
                            LoggingRate = SampleRate
                            If ThisDB.LoggingType = LoggingTypeTypes.Continuous Or ThisDB.LoggingType = LoggingTypeTypes.ContinuousNarrow Or
                                    ThisDB.LoggingType = LoggingTypeTypes.Snapshot Then
                                ' Continuous and snapshot groups send their own logging rate as
                                ' the database rate.
                                DBLoggingRate = ThisDB.LoggingRate
                            Else
                                ' Event-type groups get a fixed database rate of 0.1 here.
                                DBLoggingRate = 0.1
                            End If
                        End If
                        Dim ReadParams(61) As Object
                        ReadParams(0) = 11
                        ReadParams(1) = 2
                        ReadParams(2) = ReadQueueName
                        ReadParams(3) = ChartInstanceGUID
                        ReadParams(4) = ThisDB.DateTimeFieldName
                        ReadParams(5) = ThisDB.UseMilliSecondFieldName
                        ReadParams(6) = ThisDB.MilliSecondFieldName
                        ReadParams(7) = ThisDB.UseMicroSecondFieldName
                        ReadParams(8) = ThisDB.MicroSecondFieldName
                        ReadParams(9) = ThisDB.UseNanoSecondFieldName
                        ReadParams(10) = ThisDB.NanoSecondFieldName
                        Dim FieldNames(CmdParams.Count - 1) As String
                        Dim FieldDataTypes(CmdParams.Count - 1) As Integer
                        Dim FieldIndex As Integer
                        Dim CmdField As ClassDBField
                        Dim DBPort As Integer
                        For FieldIndex = 0 To CmdParams.Count - 1
                            CmdField = CType(CmdParams(FieldIndex), ClassDBField)
                            FieldNames(FieldIndex) = CmdField.DBFieldName
                            FieldDataTypes(FieldIndex) = CInt(CmdField.DataType)
                        Next
                        ReadParams(11) = FieldNames
                        ReadParams(12) = FieldDataTypes
                        ReadParams(13) = LoadedHistoryTags.ToArray()
                        ReadParams(14) = StatProcessingList.ToArray()
                        ReadParams(15) = Not ThisDB.LogToDB And ThisDB.LogToCSV
                        ReadParams(16) = ThisDB.PathForCSVFileName
                        ReadParams(17) = ThisDB.CSVFileName
                        ReadParams(18) = ThisDB.AppendYearToCSVFileName
                        ReadParams(19) = ThisDB.AppendMonthToCSVFileName
                        ReadParams(20) = ThisDB.AppendDayToCSVFileName
                        ReadParams(21) = ThisDB.AppendDateToCSVFileName
                        ReadParams(22) = ThisDB.AppendHourToCSVFileName
                        ReadParams(23) = ThisDB.AppendMinuteToCSVFileName
                        ReadParams(24) = ThisDB.CSVSeparatorCharacter
                        ReadParams(25) = ThisDB.LogToDB
                        ReadParams(26) = CInt(ThisDB.DBProvider)
                        ReadParams(27) = ThisDB.DBServerName
                        ReadParams(28) = ThisDB.DatabaseName
                        ReadParams(29) = ThisDB.TableName
                        ReadParams(30) = ThisDB.UseWinNTAuthentication
                        ReadParams(31) = ThisDB.DBUserName
                        ReadParams(32) = ThisDB.DBPassword
                        ReadParams(33) = HistoryMatchingIndex
                        ' QueryString takes the slot where HistoryChartData puts the start time.
                        ' Every later slot sits further toward the front than in that layout, so
                        ' readers must decode each layout by its own positions.
                        ReadParams(34) = QueryString
                        ReadParams(35) = ThisDB.LoggingType = LoggingTypeTypes.EventDriven Or ThisDB.LoggingType = LoggingTypeTypes.SpecificTimeOfDay Or ThisDB.LoggingType = LoggingTypeTypes.DataChangeRow
                        ReadParams(36) = DBLoggingRate
                        ReadParams(37) = LoggingRate
                        ReadParams(38) = ReturnFullHistory
                        ReadParams(39) = ThisDB.IncludeTimeField
                        ReadParams(40) = ThisDB.TimeFieldName
                        ReadParams(41) = ThisDB.CSVFileNameExtension
                        ReadParams(42) = ThisDB.MongoDBPort
                        ReadParams(43) = ThisDB.CassandraPort
                        ReadParams(44) = ThisDB.PostgreSQLPort
                        DBPort = 0
                        Select Case ThisDB.DBProvider
                            Case DBProviderTypes.Cassandra
                                DBPort = ThisDB.CassandraPort
                            Case DBProviderTypes.MongoDB
                                DBPort = ThisDB.MongoDBPort
                            Case DBProviderTypes.mySQL
                                DBPort = ThisDB.mySQLPort
                            Case DBProviderTypes.Oracle
                                DBPort = ThisDB.OraclePort
                            Case DBProviderTypes.PostgreSQL
                                DBPort = ThisDB.PostgreSQLPort
                            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                                DBPort = ThisDB.SQLServerPort
                            Case DBProviderTypes.MariaDB
                                DBPort = ThisDB.MariaDBPort
                            Case DBProviderTypes.InfluxDB
                                DBPort = ThisDB.InfluxDBPort
                        End Select
                        ReadParams(45) = DBPort
                        ReadParams(46) = ThisDB.OracleUseTNSNamesFile
                        ReadParams(47) = ThisDB.OracleTNSNamesFolder
                        ReadParams(48) = ThisDB.Url
                        ReadParams(49) = ThisDB.SecretKey
                        ReadParams(50) = ThisDB.AmazonRegion
                        ReadParams(51) = ThisDB.Cluster
                        ReadParams(52) = ThisDB.AccessKey
                        ReadParams(53) = ThisDB.WithTimeZone
                        ReadParams(54) = ThisDB.LogWithTimeZone
                        ReadParams(55) = ThisDB.InfluxDBOrg
                        ReadParams(56) = ThisDB.MongoDBSrv
                        ReadParams(57) = ThisDB.EnableSSL
                        ReadParams(58) = ThisDB.SSLCertificate
                        ReadParams(59) = ThisDB.SSLKey
                        ReadParams(60) = CInt(ThisDB.MySQLSSLMode)
                        ' The layout ends here, without the Date_Format and Time_Format slots that
                        ' HistoryChartData adds.
                        ReadParams(61) = ThisDB.TrustServerCertificate
                        ' Routed to the read queues with the same provider split as
                        ' HistoryChartData.
                        If ThisDB.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB Or
                                ThisDB.DBProvider = DBProviderTypes.MongoDB Or
                                ThisDB.DBProvider = DBProviderTypes.Cassandra Or
                                ThisDB.DBProvider = DBProviderTypes.PostgreSQL Or
                                ThisDB.DBProvider = DBProviderTypes.MariaDB Or
                                ThisDB.DBProvider = DBProviderTypes.SQLite Or
                                ThisDB.DBProvider = DBProviderTypes.InfluxDB Or
                                ThisDB.DBProvider = DBProviderTypes.Redshift Or
                                ThisDB.DBProvider = DBProviderTypes.Firebase Then
                            ModuleCommon.ReadDBQueue_45.Enqueue(ReadParams)
                            ModuleCommon.ReadDBToBeSent_45 = True
                        ElseIf Not (ThisDB.DBProvider = DBProviderTypes.MSAccess Or ThisDB.DBProvider = DBProviderTypes.MSMQ Or
                                ThisDB.DBProvider = DBProviderTypes.ODBC) Then
                            ModuleCommon.ReadDBQueue_Local.Enqueue(ReadParams)
                            ModuleCommon.ReadDBToBeSent_Local = True
                        End If
                        If m_SystemErrorHistoryTrend3 = True Then
                            m_SystemErrorHistoryTrend3 = False
                            LogSystemError(0, False, "History", "Trend", "003", 3, "ClassDBs: HistoryChartDataWithCustomFields: Adding history: ChartInstanceGUID: " & ChartInstanceGUID, False, False, "")
                        End If
                    Catch ex As Exception
                        LogSystemErrorWithStack(0, True, "History", "Trend", "003", 3, "ClassDBs: HistoryChartDataWithCustomFields: Error adding history: ChartInstanceGUID: " & ChartInstanceGUID, False, False, "", New StackFrame(0, True))
                        m_SystemErrorHistoryTrend3 = True
                    End Try
                End If
            Next
            If m_SystemErrorHistoryTrend4 = True Then
                m_SystemErrorHistoryTrend4 = False
                LogSystemError(0, False, "History", "Trend", "004", 4, "ClassDBs: HistoryChartDataWithCustomFields: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "History", "Trend", "004", 4, "ClassDBs: HistoryChartDataWithCustomFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorHistoryTrend4 = True
        End Try
    End Sub
    ''' <summary>
    ''' Returns the smallest database rate over all referenced groups. Returns 0 when no tag maps to
    ''' a loaded group field. A group whose calculation throws is left out.
    ''' </summary>
    Public Function GetHistorySampleRate(ByVal HistoryTags() As String, ByVal TimeFrame As Double) As Double
        ' Zero is both the starting value and the result when no group contributes a rate.
        Dim SampleRate As Double = 0
        Try
            Dim DBNames As New Generic.Dictionary(Of String, Object)
            Dim HistoryDBName As String
            Dim HistoryTag As String
            Dim HistoryDBFieldName As String
            ' The group's matched fields are held here only to count them. No field data is used
            ' in the rate.
            Dim LoadedHistoryFields As New Generic.List(Of Object)
            For Each HistoryTag In HistoryTags
                HistoryDBName = GetDBNameFromHistoryTag(HistoryTag)
                HistoryDBFieldName = GetDBFieldNameFromHistoryTag(HistoryTag)
                If HistoryDBName <> "" And HistoryDBFieldName <> "" Then
                    If DBNames.ContainsKey(HistoryDBName) = False Then
                        DBNames.Add(HistoryDBName, HistoryDBName)
                    End If
                End If
            Next
            Dim DBNamesArray(DBNames.Count - 1) As String
            DBNames.Keys.CopyTo(DBNamesArray, 0)
            Dim ThisDBName As String
            Dim ThisDB As ClassDB
            Dim Counter As Integer
            Dim ThisDBField As ClassDBField
            For Each ThisDBName In DBNamesArray
                LoadedHistoryFields.Clear()
                ThisDB = Nothing
                Try
                    ThisDB = Nothing
                    If colConfigDBs.ContainsKey(ThisDBName) = True Then
                        ThisDB = CType(colConfigDBs.Item(ThisDBName), ClassDB)
                    End If
                    If Not ThisDB Is Nothing Then
                        Counter = 0
                        For Each HistoryTag In HistoryTags
                            HistoryDBName = GetDBNameFromHistoryTag(HistoryTag)
                            HistoryDBFieldName = GetDBFieldNameFromHistoryTag(HistoryTag)
                            If HistoryDBName = ThisDBName And HistoryDBFieldName <> "" Then
                                Try
                                    ThisDBField = ThisDB.GetDBField(HistoryDBFieldName)
                                    If Not ThisDBField Is Nothing Then
                                        LoadedHistoryFields.Add(ThisDBField)
                                    End If
                                Catch
                                End Try
                            End If
                            Counter += 1
                        Next
                    End If
                Catch
                End Try
                If ThisDB Is Nothing = False AndAlso LoadedHistoryFields.Count > 0 Then
                    Try
                        Dim NumSamplesReturned As Integer
                        Dim DBLoggingRate As Double
                        If ThisDB.LoggingType = LoggingTypeTypes.Continuous Or ThisDB.LoggingType = LoggingTypeTypes.ContinuousNarrow Or
                                ThisDB.LoggingType = LoggingTypeTypes.Snapshot Then
                            Dim DBLoggingRate2 As Double = ThisDB.LoggingRate
                            ' A LoggingRate of zero makes the quotient infinite and the Integer
                            ' conversion throw, so the inner Catch leaves that group out. Example:
                            ' TimeFrame 600 at rate 2 gives 300 samples and keeps rate 2.
                            NumSamplesReturned = CType(TimeFrame / ThisDB.LoggingRate, Integer)
                            ' Above 3600 samples the rate is stretched so about 3600 points
                            ' return. Example: TimeFrame 86400 at rate 1 gives 86400 samples, so
                            ' the rate becomes 24.
                            If NumSamplesReturned > 3600 And ModuleCommon.WEBTrendHistoryReturnAllValues = False Then
                                DBLoggingRate = TimeFrame / 3600
                            Else
                                DBLoggingRate = ThisDB.LoggingRate
                            End If
                        Else
                            ' Event-type groups use rate 1 for frames under 3600 or when all
                            ' values are requested. Otherwise the rate is TimeFrame / 3600, so
                            ' 7200 gives 2.
                            If TimeFrame < 3600 Or ModuleCommon.WEBTrendHistoryReturnAllValues = True Then
                                NumSamplesReturned = CType(TimeFrame, Integer)
                                DBLoggingRate = 1
                            Else
                                NumSamplesReturned = CType(TimeFrame, Integer)
                                DBLoggingRate = TimeFrame / 3600
                            End If
                        End If
                        ' Zero means no rate has been taken yet, so the first group's rate is used
                        ' as is.
                        If SampleRate = 0 Then
                            SampleRate = DBLoggingRate
                        Else
                            ' Example: two groups giving rates 5 and 2 return 2, in either order.
                            If SampleRate > DBLoggingRate Then
                                SampleRate = DBLoggingRate
                            End If
                        End If
                    Catch
                    End Try
                End If
            Next
            If m_SystemErrorHistoryTrend5 = True Then
                m_SystemErrorHistoryTrend5 = False
                LogSystemError(0, False, "History", "Trend", "005", 5, "ClassDBs: GetHistorySampleRate: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "History", "Trend", "005", 5, "ClassDBs: GetHistorySampleRate: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorHistoryTrend5 = True
        End Try
        Return SampleRate
    End Function
    ''' <summary>
    ''' Splits at the last dot: "Plant.Line1.Temp" gives group "Plant.Line1" and field "Temp". A
    ''' blank tag, a tag without a dot or one with a leading dot yields "", which callers treat as
    ''' no group.
    ''' </summary>
    Private Function GetDBNameFromHistoryTag(ByVal HistoryTag As String) As String
        Try
            ' A Nothing tag equals "" in Visual Basic, so it returns "" here without throwing.
            If HistoryTag = "" Then
                Return ""
            End If
            If HistoryTag.Contains("."c) = True Then
                Dim ThisPos As Integer = HistoryTag.LastIndexOf("."c)
                If ThisPos >= 0 Then
                    ' Everything before the last dot is the group, so group names may themselves
                    ' contain dots.
                    Return HistoryTag.Substring(0, ThisPos)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "History", "Trend", "006", 6, "ClassDBs: GetDBNameFromHistoryTag: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorHistoryTrend6 = True
        End Try
        Return ""
    End Function
    Private Function GetDBFieldNameFromHistoryTag(ByVal HistoryTag As String) As String
        Try
            ' A Nothing tag throws on Contains; the error is logged and "" returned.
            If HistoryTag.Contains("."c) = True Then
                Dim ThisPos As Integer = HistoryTag.LastIndexOf("."c)
                If ThisPos >= 0 Then
                    ' Everything after the last dot is the field. Example: "Tank1." gives "", so
                    ' callers skip that tag even though its group part is "Tank1".
                    Return HistoryTag.Substring(ThisPos + 1)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "History", "Trend", "007", 7, "ClassDBs: GetDBFieldNameFromHistoryTag: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorHistoryTrend7 = True
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Routes queued tag changes to the runtime groups that log them, then forwards each group's
    ''' pending write batch. While one call is running, m_InProcessValues makes any other call
    ''' return at once. That call dequeues nothing, so its values stay in DataChangeRawValuesQueue
    ''' for the next call.
    ''' </summary>
    Friend Sub ProcessValues(ByVal AlwaysProcess As Boolean)
        If m_InProcessValues = False Then
            ' The guard is set before the Try, so every exception path still reaches the reset
            ' after End Try.
            m_InProcessValues = True
            Try
                ' Step numbers are written around each stage, so the last value shows which stage
                ' this method reached.
                OASDataLog.m_LastProcessDataLoggingStep = 2500
                ' The queue is drained completely before any processing. Records enqueued after
                ' the last TryDequeue wait for the next pass.
                Dim RawValuesList As New Generic.List(Of Object)
                Dim RawValues() As Object = Nothing
                While OASClientTags.DataChangeRawValuesQueue.TryDequeue(RawValues)
                    RawValuesList.Add(RawValues)
                End While
                ' ToArray gives a plain array for the mapping pass. It is empty rather than
                ' Nothing when the queue held nothing.
                Dim AllRawValues() As Object = RawValuesList.ToArray()
                OASDataLog.m_LastProcessDataLoggingStep = 2501
                Dim ThisDBRuntime As ClassDBRuntime
                Dim colOtherValues As New Generic.List(Of Object)
                Dim col45Values As New Generic.List(Of Object)
                Dim colLocalValues As New Generic.List(Of Object)
                Dim colDBValues As New Generic.Dictionary(Of String, Object)
                Dim ThisDBValues As Generic.List(Of Object)
                Dim colTimeUpdates As New Generic.Dictionary(Of String, Object)
                Dim NetworkNodeHost As String
                Dim ThisHashSet As Generic.HashSet(Of String)
                Dim DBGUID As String
                Dim CurrentTime As Date
                ' CurrentTime stamps values for groups without a node time and drives the send-all
                ' deadline. Its clock mode follows ModuleCommon.TimeStampIsUTC.
                If ModuleCommon.TimeStampIsUTC Then
                    CurrentTime = DateTime.UtcNow
                Else
                    CurrentTime = DateTime.Now
                End If
                OASDataLog.m_LastProcessDataLoggingStep = 2502
                Dim FoundTime As Boolean
                Dim SendAll As Boolean
                Dim TimeUpdateValues() As Object
                ' The tag map stays locked for the whole mapping pass, so it cannot change between
                ' a lookup and the copy that follows.
                SyncLock OASDataLog.ListOfTagsForDBs
                    If Not (AllRawValues Is Nothing) Then
                        OASDataLog.m_LastProcessDataLoggingStep = 2503
                        Dim TagValues() As Object
                        Dim NumberOfTags As Integer
                        Dim TagIndex As Integer
                        Dim TagName As String
                        For Each TagValues In AllRawValues
                            ' Each raw record is flat, with five slots per tag. Slot 0 is the tag
                            ' name, and slot 3 is the time used for ServiceTimeUpdate tags. CInt
                            ' rounds the quotient, so a 10-slot record gives 2 tags; record
                            ' lengths must be multiples of five.
                            NumberOfTags = CInt(TagValues.GetLength(0) / 5)
                            If NumberOfTags > 0 Then
                                For TagIndex = 0 To NumberOfTags - 1
                                    TagName = CStr(TagValues(TagIndex * 5))
                                    ' A tag with no entry in ListOfTagsForDBs feeds no group, but
                                    ' it is still checked for ServiceTimeUpdate below.
                                    If OASDataLog.ListOfTagsForDBs.ContainsKey(TagName) Then
                                        ThisHashSet = CType(OASDataLog.ListOfTagsForDBs(TagName), Generic.HashSet(Of String))
                                        ' A tag can feed several groups. Its five slots are copied
                                        ' into the list of every group GUID in its set, so one
                                        ' change can appear in many groups' batches.
                                        For Each DBGUID In ThisHashSet
                                            If colDBValues.ContainsKey(DBGUID) Then
                                                ThisDBValues = CType(colDBValues(DBGUID), Generic.List(Of Object))
                                            Else
                                                ThisDBValues = New Generic.List(Of Object)
                                                colDBValues.Add(DBGUID, ThisDBValues)
                                            End If
                                            ' Example: in a 10-slot record, the first tag maps to
                                            ' groups G1 and G2 and the second tag only to G1. G2's
                                            ' list then holds five entries and G1's list ends with
                                            ' ten.
                                            ThisDBValues.Add(TagValues(TagIndex * 5))
                                            ThisDBValues.Add(TagValues(TagIndex * 5 + 1))
                                            ThisDBValues.Add(TagValues(TagIndex * 5 + 2))
                                            ThisDBValues.Add(TagValues(TagIndex * 5 + 3))
                                            ThisDBValues.Add(TagValues(TagIndex * 5 + 4))
                                        Next
                                    End If
                                    ' Only the first ServiceTimeUpdate per node/host key in this
                                    ' batch becomes that node's clock. m_ListOfLastTimesSent
                                    ' stores the same value and keeps it across calls until a
                                    ' send-all round clears it.
                                    If TagName.EndsWith("ServiceTimeUpdate") Then
                                        ' The key comes from the tag name, so every group whose
                                        ' node set holds this key can use the same time.
                                        NetworkNodeHost = GetNetworkNodeAndRemoteSCADAHostFromTag(TagName)
                                        If colTimeUpdates.ContainsKey(NetworkNodeHost) = False Then
                                            If m_ListOfLastTimesSent.ContainsKey(NetworkNodeHost) Then
                                                m_ListOfLastTimesSent(NetworkNodeHost) = TagValues(TagIndex * 5 + 3)
                                            Else
                                                m_ListOfLastTimesSent.Add(NetworkNodeHost, TagValues(TagIndex * 5 + 3))
                                            End If
                                            colTimeUpdates.Add(NetworkNodeHost, TagValues(TagIndex * 5 + 3))
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                End SyncLock
                OASDataLog.m_LastProcessDataLoggingStep = 2504
                ' Template for a time-only ServiceTimeUpdate record in the five-slot layout. Slots
                ' 1 and 3 receive a node's time below. One array serves every runtime in this
                ' pass, so those two slots are rewritten before each use.
                SendAll = False
                ReDim TimeUpdateValues(4)
                TimeUpdateValues(0) = "ServiceTimeUpdate"
                TimeUpdateValues(2) = True
                TimeUpdateValues(4) = 0
                ' Send-all rounds run at most once a second. Example: CurrentTime 12:00:00.4 with
                ' deadline 12:00:00 starts a round and moves the deadline to 12:00:01.4. A
                ' deadline more than a minute ahead (the clock moved back) is pulled to one second
                ' from now, so rounds resume.
                If m_LastTimeSendingAll < CurrentTime Then
                    SendAll = True
                    m_LastTimeSendingAll = CurrentTime.AddSeconds(1)
                ElseIf m_LastTimeSendingAll > CurrentTime.AddMinutes(1) Then
                    m_LastTimeSendingAll = CurrentTime.AddSeconds(1)
                End If
                OASDataLog.m_LastProcessDataLoggingStep = 2505
                ' Locks are taken in this order: colRuntimeDBs, ListOfNetworkNodesForDBs, a
                ' connection dictionary, then a runtime's WriteValuesQueue. Code that takes more
                ' than one of these must use the same order to avoid deadlock.
                SyncLock colRuntimeDBs
                    OASDataLog.m_LastProcessDataLoggingStep = 2506
                    SyncLock OASDataLog.ListOfNetworkNodesForDBs
                        ' Each runtime is visited once per pass, in dictionary order, both to take
                        ' its incoming values and to forward its write queue.
                        For Each ThisDBRuntime In colRuntimeDBs.Values
                            OASDataLog.m_LastProcessDataLoggingStep = 2507
                            ' A runtime with no entry in ListOfNetworkNodesForDBs gets no values
                            ' or time-only records here. Its write queue is still forwarded below.
                            If OASDataLog.ListOfNetworkNodesForDBs.ContainsKey(ThisDBRuntime.DBConnInstanceGUID) Then
                                ThisHashSet = CType(OASDataLog.ListOfNetworkNodesForDBs(ThisDBRuntime.DBConnInstanceGUID), Generic.HashSet(Of String))
                                OASDataLog.m_LastProcessDataLoggingStep = 2508
                                ' Values are stamped with the time from the first of the group's
                                ' nodes that sent a ServiceTimeUpdate in this batch. If none did,
                                ' CurrentTime is used.
                                If colDBValues.ContainsKey(ThisDBRuntime.DBConnInstanceGUID) Then
                                    ThisDBValues = CType(colDBValues(ThisDBRuntime.DBConnInstanceGUID), Generic.List(Of Object))
                                    FoundTime = False
                                    For Each NetworkNodeHost In ThisHashSet
                                        If colTimeUpdates.ContainsKey(NetworkNodeHost) Then
                                            OASDataLog.m_LastProcessDataLoggingStep = 2509
                                            ' ToArray hands the runtime a new array of this
                                            ' batch's values. The last argument is False here and
                                            ' True for the time-only records below.
                                            ThisDBRuntime.ProcessValuesMaster(CDate(colTimeUpdates(NetworkNodeHost)), ThisDBValues.ToArray(), False)
                                            OASDataLog.m_LastProcessDataLoggingStep = 2510
                                            FoundTime = True
                                            Exit For
                                        End If
                                    Next
                                    ' None of the group's nodes sent a time in this batch, so the
                                    ' pass time is used for its values.
                                    If FoundTime = False Then
                                        OASDataLog.m_LastProcessDataLoggingStep = 2511
                                        ThisDBRuntime.ProcessValuesMaster(CurrentTime, ThisDBValues.ToArray(), False)
                                        OASDataLog.m_LastProcessDataLoggingStep = 2512
                                    End If
                                ElseIf SendAll Then
                                    OASDataLog.m_LastProcessDataLoggingStep = 2513
                                    FoundTime = False
                                    For Each NetworkNodeHost In ThisHashSet
                                        If colTimeUpdates.ContainsKey(NetworkNodeHost) Then
                                            TimeUpdateValues(1) = colTimeUpdates(NetworkNodeHost)
                                            TimeUpdateValues(3) = colTimeUpdates(NetworkNodeHost)
                                            OASDataLog.m_LastProcessDataLoggingStep = 2514
                                            ' CDate converts the stored Object to a Date. A stored
                                            ' value that cannot be converted throws and ends the
                                            ' pass in the outer Catch.
                                            ThisDBRuntime.ProcessValuesMaster(CDate(colTimeUpdates(NetworkNodeHost)), TimeUpdateValues, True)
                                            OASDataLog.m_LastProcessDataLoggingStep = 2515
                                            FoundTime = True
                                            Exit For
                                        End If
                                    Next
                                    ' The stored fallback is used only when this batch had no time
                                    ' for any of the group's nodes.
                                    If FoundTime = False Then
                                        For Each NetworkNodeHost In ThisHashSet
                                            If m_ListOfLastTimesSent.ContainsKey(NetworkNodeHost) Then
                                                TimeUpdateValues(1) = m_ListOfLastTimesSent(NetworkNodeHost)
                                                TimeUpdateValues(3) = m_ListOfLastTimesSent(NetworkNodeHost)
                                                OASDataLog.m_LastProcessDataLoggingStep = 2516
                                                ThisDBRuntime.ProcessValuesMaster(CDate(m_ListOfLastTimesSent(NetworkNodeHost)), TimeUpdateValues, True)
                                                OASDataLog.m_LastProcessDataLoggingStep = 2517
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            OASDataLog.m_LastProcessDataLoggingStep = 2518
                            Dim WriteValues() As Object
                            ' Gating is skipped when TableName is empty. For _45 or local
                            ' connections, OKToSend is granted only when no raw values are queued,
                            ' no set is pending and no earlier write is awaited. And binds tighter
                            ' than Or, so more than 1000 refused checks force a grant on their
                            ' own.
                            If ThisDBRuntime.TableName <> "" Then
                                OASDataLog.m_LastProcessDataLoggingStep = 251801
                                If ThisDBRuntime.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.MongoDB Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.Cassandra Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.PostgreSQL Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.MariaDB Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.SQLite Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.InfluxDB Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.Redshift Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.Firebase Then
                                    OASDataLog.m_LastProcessDataLoggingStep = 251802
                                    SyncLock ModuleCommon.m_OASFramework_45.m_colDBConns
                                        ' A runtime without a connection entry is granted only
                                        ' when its logging is inactive. An active one stays
                                        ' ungranted until its connection appears.
                                        If ModuleCommon.m_OASFramework_45.m_colDBConns.ContainsKey(ThisDBRuntime.DBConnInstanceGUID) Then
                                            Dim ThisDBConn45 As ClassDBConn_45 = CType(ModuleCommon.m_OASFramework_45.m_colDBConns(ThisDBRuntime.DBConnInstanceGUID), ClassDBConn_45)
                                            If ThisDBConn45.RawWriteValuesQueue.Count < 1 And Not ThisDBConn45.SetWriteValuesPending And Not ThisDBConn45.WaitingForUpdateRawWrite Or ThisDBConn45.CheckSendLogCount > 1000 Then
                                                ThisDBRuntime.OKToSend = True
                                                ' Marks the connection as busy, so later passes
                                                ' refuse until WaitingForUpdateRawWrite is cleared.
                                                ' Resetting the counter restarts the 1000-check
                                                ' fallback.
                                                ThisDBConn45.WaitingForUpdateRawWrite = True
                                                ThisDBConn45.CheckSendLogCount = 0
                                                OASDataLog.m_LastProcessDataLoggingStep = 251803
                                            Else
                                                ' Example: starting from 0, 1001 refused passes
                                                ' bring the count to 1001, and the next pass grants
                                                ' through the fallback.
                                                ThisDBConn45.CheckSendLogCount += 1
                                                OASDataLog.m_LastProcessDataLoggingStep = 251804
                                            End If
                                        ElseIf ThisDBRuntime.LoggingActive = False Then
                                            OASDataLog.m_LastProcessDataLoggingStep = 251816
                                            ThisDBRuntime.OKToSend = True
                                        End If
                                    End SyncLock
                                ElseIf ThisDBRuntime.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB = False Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.mySQL Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.SQLServer Or
                                        ThisDBRuntime.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                    OASDataLog.m_LastProcessDataLoggingStep = 251805
                                    ' The same gating rule applies to the local connections, which
                                    ' are keyed by the same GUID.
                                    SyncLock ModuleCommon.m_OPCSystemsDatabase.m_colDBConns
                                        If ModuleCommon.m_OPCSystemsDatabase.m_colDBConns.ContainsKey(ThisDBRuntime.DBConnInstanceGUID) Then
                                            Dim ThisDBConn As ClassDBConn = CType(ModuleCommon.m_OPCSystemsDatabase.m_colDBConns(ThisDBRuntime.DBConnInstanceGUID), ClassDBConn)
                                            If ThisDBConn.RawWriteValuesQueue.Count < 1 And Not ThisDBConn.SetWriteValuesPending And Not ThisDBConn.WaitingForUpdateRawWrite Or ThisDBConn.CheckSendLogCount > 1000 Then
                                                ThisDBRuntime.OKToSend = True
                                                ThisDBConn.WaitingForUpdateRawWrite = True
                                                ThisDBConn.CheckSendLogCount = 0
                                                OASDataLog.m_LastProcessDataLoggingStep = 251806
                                            Else
                                                ThisDBConn.CheckSendLogCount += 1
                                                OASDataLog.m_LastProcessDataLoggingStep = 251807
                                            End If
                                        ElseIf ThisDBRuntime.LoggingActive = False Then
                                            OASDataLog.m_LastProcessDataLoggingStep = 251817
                                            ThisDBRuntime.OKToSend = True
                                        End If
                                    End SyncLock
                                Else
                                    ' Providers outside both framework sets are never gated.
                                    OASDataLog.m_LastProcessDataLoggingStep = 251808
                                    ThisDBRuntime.OKToSend = True
                                End If
                            End If
                            OASDataLog.m_LastProcessDataLoggingStep = 251809
                            ' CopyTo and Clear happen under the queue's own lock. Writers that
                            ' also lock it land either in this batch or the next, never between
                            ' the two calls.
                            SyncLock ThisDBRuntime.WriteValuesQueue
                                OASDataLog.m_LastProcessDataLoggingStep = 251810
                                If ThisDBRuntime.WriteValuesQueue.Count > 0 Then
                                    OASDataLog.m_LastProcessDataLoggingStep = 251811
                                    ' The array is sized to the queue's current count, which is
                                    ' taken under the queue lock.
                                    ReDim WriteValues(ThisDBRuntime.WriteValuesQueue.Count - 1)
                                    ThisDBRuntime.WriteValuesQueue.CopyTo(WriteValues, 0)
                                    ThisDBRuntime.WriteValuesQueue.Clear()
                                    ' With an empty TableName, the queue is still copied and
                                    ' cleared, but the batch is added to no list, so those values
                                    ' are not sent.
                                    If ThisDBRuntime.TableName <> "" Then
                                        OASDataLog.m_LastProcessDataLoggingStep = 251812
                                        If ThisDBRuntime.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.MongoDB Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.Cassandra Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.PostgreSQL Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.MariaDB Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.SQLite Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.InfluxDB Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.Redshift Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.Firebase Then
                                            OASDataLog.m_LastProcessDataLoggingStep = 251813
                                            ' Batches are flat pairs: the DBConnInstanceGUID, then
                                            ' that group's WriteValues array.
                                            col45Values.Add(ThisDBRuntime.DBConnInstanceGUID)
                                            col45Values.Add(WriteValues)
                                        ElseIf ThisDBRuntime.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_DB = False Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.mySQL Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.SQLServer Or
                                                ThisDBRuntime.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            OASDataLog.m_LastProcessDataLoggingStep = 251814
                                            colLocalValues.Add(ThisDBRuntime.DBConnInstanceGUID)
                                            colLocalValues.Add(WriteValues)
                                        Else
                                            OASDataLog.m_LastProcessDataLoggingStep = 251815
                                            colOtherValues.Add(ThisDBRuntime.DBConnInstanceGUID)
                                            colOtherValues.Add(WriteValues)
                                        End If
                                    End If
                                End If
                            End SyncLock
                            OASDataLog.m_LastProcessDataLoggingStep = 2519
                        Next
                    End SyncLock
                End SyncLock
                OASDataLog.m_LastProcessDataLoggingStep = 2520
                ' Cleared only after the pass, so the fallback times above came from before this
                ' round. After this, a node needs a fresh ServiceTimeUpdate before it can serve as
                ' a fallback again.
                If SendAll Then
                    m_ListOfLastTimesSent.Clear()
                End If
                If col45Values.Count > 0 Then
                    OASDataLog.m_LastProcessDataLoggingStep = 2521
                    ' The batch is queued before the available flag is raised, so a reader that
                    ' sees the flag finds the batch.
                    ModuleCommon.DBConnWriteValuesQueue_45.Enqueue(col45Values.ToArray())
                    ModuleCommon.DBConnWriteValuesAvailable_45 = True
                End If
                ' Local batches follow the same enqueue-then-flag order as the _45 batches.
                If colLocalValues.Count > 0 Then
                    OASDataLog.m_LastProcessDataLoggingStep = 2521
                    ModuleCommon.DBConnWriteValuesQueue_Local.Enqueue(colLocalValues.ToArray())
                    ModuleCommon.DBConnWriteValuesAvailable_Local = True
                End If
                OASDataLog.m_LastProcessDataLoggingStep = 2522
                If m_SystemErrorDataLoggingProcess2 = True Then
                    m_SystemErrorDataLoggingProcess2 = False
                    LogSystemError(0, False, "Data Logging", "Process", "002", 2, "ClassDBs: ProcessValues: Main OK", False, False, "")
                End If
                OASDataLog.m_LastProcessDataLoggingStep = 2523
            Catch ex As Exception
                LogSystemErrorWithStack(0, True, "Data Logging", "Process", "002", 2, "ClassDBs: ProcessValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorDataLoggingProcess2 = True
            End Try
            ' The guard is reset after the Try, so a failed pass does not block every later one.
            m_InProcessValues = False
        End If
    End Sub
    ''' <summary>
    ''' With CallDirectly the refresh runs now and a request is also queued, so it runs once more on
    ''' the next ProcessConfigs.
    ''' </summary>
    Friend Sub RefreshAllRemoteLoggingGroups(ByVal CallDirectly As Boolean)
        If CallDirectly = True Then
            RefreshAllRemoteLoggingGroupsProcess()
        End If
        ' Each request carries its own new GUID. ProcessConfigs reads only the request's Name.
        Dim RequestGUID As String = Guid.NewGuid().ToString()
        SyncLock m_ConfigQueue
            ' The request carries no object, so Nothing fills that argument.
            m_ConfigQueue.Enqueue(New ClassNameAndObject("RefreshAllRemoteLoggingGroups", Nothing, RequestGUID))
        End SyncLock
    End Sub
    Private Sub RefreshAllRemoteLoggingGroupsProcess()
        Try
            ' Runs under colRuntimeDBs. An exception from one runtime ends the loop, and the
            ' remaining runtimes are not refreshed until the next call.
            SyncLock colRuntimeDBs
                For Each ThisDB As ClassDBRuntime In colRuntimeDBs.Values
                    ThisDB.RefreshRemoteLogging()
                Next
            End SyncLock
            If m_SystemErrorDataLoggingProcess3 = True Then
                m_SystemErrorDataLoggingProcess3 = False
                LogSystemError(0, False, "Data Logging", "Process", "003", 3, "ClassDBs: RefreshAllRemoteLoggingGroups: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Data Logging", "Process", "003", 3, "ClassDBs: RefreshAllRemoteLoggingGroups: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLoggingProcess3 = True
        End Try
    End Sub
    ''' <summary>
    ''' Builds the node/host key. "\\PC1\RemoteSCADAHosting.Site1.ServiceTimeUpdate" gives
    ''' "PC1.RemoteSCADAHost.Site1". Without the "\\" prefix the node is "localhost". Without the
    ''' marker the host is empty, giving "localhost.RemoteSCADAHost.". Keys are compared with
    ''' entries of ListOfNetworkNodesForDBs, so both sides must use this format.
    ''' </summary>
    Private Function GetNetworkNodeAndRemoteSCADAHostFromTag(ByVal TagName As String) As String
        Try
            Dim RemainingTag As String = TagName
            Dim NetworkNode As String
            Dim RemoteSCADAHost As String
            Dim RemoveLength As Integer
            Dim HostPos As Integer
            If RemainingTag.StartsWith("\\") Then
                ' Splitting "\\PC1\RemoteSCADAHosting.Site1.ServiceTimeUpdate" on backslashes
                ' gives "", "", "PC1" and the rest, so the node name sits at index 2.
                Dim TagParts() As String = RemainingTag.Split("\", StringSplitOptions.None)
                ' Example: "\\PC1" alone still splits into three parts. Removing six characters
                ' from its five then throws, and the Catch returns "".
                If TagParts.GetLength(0) > 2 Then
                    NetworkNode = TagParts(2)
                    ' Removes the leading "\\", the node name and its trailing "\", which is 3 + 3
                    ' = 6 characters for "PC1".
                    RemoveLength = 3 + NetworkNode.Length
                Else
                    RemoveLength = 0
                    NetworkNode = "localhost"
                End If
            Else
                RemoveLength = 0
                NetworkNode = "localhost"
            End If
            ' With RemoveLength 0 the tag is unchanged. Otherwise it now starts just after the
            ' backslash that follows the node name.
            RemainingTag = RemainingTag.Remove(0, RemoveLength)
            ' IndexOf finds the marker anywhere in the remaining text, not only at its start.
            HostPos = RemainingTag.IndexOf("RemoteSCADAHosting.")
            If HostPos > -1 Then
                ' 19 is the length of "RemoteSCADAHosting.".
                RemainingTag = RemainingTag.Remove(0, HostPos + 19)
                Dim HostParts() As String = RemainingTag.Split(".", StringSplitOptions.None)
                ' A host name with no segment after it makes the whole key "".
                If HostParts.GetLength(0) > 1 Then
                    ' Only the segment right after the marker is the host. Example:
                    ' "Site1.ServiceTimeUpdate" gives "Site1".
                    RemoteSCADAHost = HostParts(0)
                Else
                    RemoteSCADAHost = ""
                    NetworkNode = ""
                    Return ""
                End If
            Else
                RemoteSCADAHost = ""
            End If
            Return NetworkNode & ".RemoteSCADAHost." & RemoteSCADAHost
        Catch ex As Exception
            ' Failures go to the plain error log only when m_LogErrors is set, and this method
            ' keeps no system-error flag.
            If m_LogErrors Then
                LogError("ClassDBs: GetNetworkNodeAndRemoteSCADAHostFromTag: Main Exception: " & ex.Message)
            End If
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Copies the config queue under its lock and works on the copy outside it, so callers
    ''' enqueueing requests do not wait for refreshes. Only "RefreshAllRemoteLoggingGroups" requests
    ''' are acted on; others are dropped.
    ''' </summary>
    Friend Sub ProcessConfigs()
        Dim NumberOfConfigs As Integer
        ' Starts as an empty array, so it is never Nothing, even when the queue was empty.
        Dim ConfigItems() As ClassNameAndObject = New ClassNameAndObject() {}
        Dim NoConfigs As Boolean = False
        Dim ConfigIndex As Integer
        Dim ConfigName As String
        Dim ThisDB As ClassDB
        Try
            SyncLock m_ConfigQueue
                NumberOfConfigs = m_ConfigQueue.Count
                If NumberOfConfigs < 1 Then
                    NoConfigs = True
                Else
                    ReDim ConfigItems(NumberOfConfigs - 1)
                    ' The queue is non-generic, so CopyTo into a ClassNameAndObject array needs
                    ' every item to be of that type.
                    m_ConfigQueue.CopyTo(ConfigItems, 0)
                    ' Clear follows CopyTo under the same lock, so each queued request is taken
                    ' exactly once.
                    m_ConfigQueue.Clear()
                End If
            End SyncLock
            If NoConfigs = False Then
                For ConfigIndex = 0 To NumberOfConfigs - 1
                    ConfigName = ConfigItems(ConfigIndex).Name
                    ' Each queued refresh request runs a full refresh. Example: three queued
                    ' requests refresh every runtime three times.
                    If ConfigName = "RefreshAllRemoteLoggingGroups" Then
                        RefreshAllRemoteLoggingGroupsProcess()
                    End If
                Next
            End If
            ' The latest set values per group GUID win. An older entry not yet taken by
            ' ProcessRuntimes is overwritten.
            SyncLock colConfigDBs
                For Each ThisDB In colConfigDBs.Values
                    ' Only groups with SendAllParameters offer set values. Other groups add
                    ' nothing to m_ConfigValuesHashtable.
                    If ThisDB.SendAllParameters Then
                        ' A Nothing result means there are no set values this time, and nothing is
                        ' stored for the group.
                        Dim SetValues() As Object = ThisDB.GetSetValues()
                        If Not (SetValues Is Nothing) Then
                            ' The nested lock order here is colConfigDBs, then
                            ' m_ConfigValuesHashtable. ProcessRuntimes takes the latter on its
                            ' own.
                            SyncLock m_ConfigValuesHashtable
                                If m_ConfigValuesHashtable.ContainsKey(ThisDB.DBConnInstanceGUID) Then
                                    m_ConfigValuesHashtable(ThisDB.DBConnInstanceGUID) = SetValues
                                Else
                                    m_ConfigValuesHashtable.Add(ThisDB.DBConnInstanceGUID, SetValues)
                                End If
                            End SyncLock
                        End If
                    End If
                Next
            End SyncLock
            If m_SystemErrorDataLog02 = True Then
                m_SystemErrorDataLog02 = False
                LogSystemError(0, False, "DataLog", "ProcessDBConfigs", "ProcessDBConfigs - 002", 2, "ClassDBs: ProcessConfigs: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "DataLog", "ProcessDBConfigs", "ProcessDBConfigs - 002", 2, "ClassDBs: ProcessConfigs: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLog02 = True
        End Try
    End Sub
    ''' <summary>
    ''' Applies pending set values to runtime groups, creating a runtime the first time its GUID
    ''' appears. Then every runtime checks whether a full refresh of logged data is needed.
    ''' </summary>
    Friend Sub ProcessRuntimes()
        Dim ThisDBRuntime As ClassDBRuntime
        Dim ConfigValues() As Generic.KeyValuePair(Of String, Object)
        Try
            ' The unlocked count is only a quick pre-check. An entry added just after it is picked
            ' up on the next call.
            If m_ConfigValuesHashtable.Count > 0 Then
                SyncLock m_ConfigValuesHashtable
                    ' The copy and the clear happen under the dictionary's lock, which is released
                    ' before colRuntimeDBs is taken.
                    ConfigValues = m_ConfigValuesHashtable.ToArray()
                    m_ConfigValuesHashtable.Clear()
                End SyncLock
                SyncLock colRuntimeDBs
                    For Each ConfigValue As Generic.KeyValuePair(Of String, Object) In ConfigValues
                        If colRuntimeDBs.ContainsKey(ConfigValue.Key) Then
                            ThisDBRuntime = CType(colRuntimeDBs(ConfigValue.Key), ClassDBRuntime)
                        Else
                            ' A runtime is created from its GUID alone. It gets its configuration
                            ' only through the SetValues call that follows.
                            ThisDBRuntime = New ClassDBRuntime(ConfigValue.Key)
                            colRuntimeDBs.Add(ConfigValue.Key, ThisDBRuntime)
                        End If
                        ' Each stored value is the Object array that ProcessConfigs took from
                        ' GetSetValues, so the cast matches what was stored.
                        ThisDBRuntime.SetValues(CType(ConfigValue.Value, Object()))
                    Next
                End SyncLock
            End If
            ' This pass runs on every call, even when no set values were pending.
            SyncLock colRuntimeDBs
                For Each ThisDBRuntime In colRuntimeDBs.Values
                    ThisDBRuntime.CheckForRefreshAllLogDataNeeded()
                Next
            End SyncLock
            If m_SystemErrorDataLog03 = True Then
                m_SystemErrorDataLog03 = False
                LogSystemError(0, False, "DataLog", "ProcessRuntimes", "ProcessRuntimes - 001", 1, "ClassDBs: ProcessRuntimes: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "DataLog", "ProcessRuntimes", "ProcessRuntimes - 001", 1, "ClassDBs: ProcessRuntimes: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorDataLog03 = True
        End Try
    End Sub
End Class
