' Provides the shared state and entry points for alarm logging groups: a parameter-name table, the
' group registry, a command queue with a matching response store, and metric instruments. Each
' Secure function first checks the caller's credentials with FENREVELUsers.ValidUserID, then looks
' up the named group in AlarmDBs and hands the work to that ClassAlarmDB object. Any failure
' becomes an error result rather than an exception. Listing and adding groups run inline when
' CallDirectly is set or the runtime is stopped. Otherwise they enqueue a GUID-tagged
' ClassNameAndObject and poll every 50 ms until a response appears under that GUID in
' m_AlarmDBConfigResponses. The gauges read live collection sizes whenever a metrics listener
' samples them.
Imports System.Collections.Concurrent
Imports System.Diagnostics.Metrics

Partial Friend Class OASAlarmLog

    ' ============================================================================
    '   Handles queueing, polling, filtering, and routing the alarm logging to
    '   DB and CSV.
    ' ============================================================================

    ' flag used to indicate that the alarm database configuration is to be load from default file
    Friend Shared m_LoadDefaultAlarmDBConfiguration As Boolean

    ' variable that tracks the last used alarm DB configuration file path
    Friend Shared m_AlarmDBConfigurationFilePath As String = ""

    Friend Shared m_LastUsedAlarmDBConfigurationFilePath As String

    ''' <summary>
    ''' Registry of the runtime logging groups; every lookup and name listing here goes through it.
    ''' If it is still Nothing, GetDB throws inside the Secure functions' inner Try and the caller
    ''' gets the "not found" message, while the name listing falls to its outer Catch and returns an
    ''' error pair.
    ''' </summary>
    Friend Shared AlarmDBs As ClassAlarmDBs


    ''' <summary>
    ''' Filled by SetParameterStrings and returned by reference from
    ''' GetAlarmDB_ParameterType_Strings, so callers get Nothing until SetParameterStrings has run
    ''' at least once.
    ''' </summary>
    Friend Shared AlarmDBParameterTypesArray() As String

    Friend Shared UseOracle45Routines_AlarmDB As Boolean = False

    Friend Shared m_AlarmCSVCreateDirectorySystemErrors As New Dictionary(Of String, Object)
    Friend Shared m_AlarmCSVCreateFileSystemErrors As New Dictionary(Of String, Object)
    Friend Shared m_AlarmCSVOpenFileSystemErrors As New Dictionary(Of String, Object)



    ''' <summary>
    ''' Holds config commands as ClassNameAndObject items carrying a request name, an argument
    ''' (Nothing for the name listing, the group name for an add) and a fresh GUID. The wait loops
    ''' below end only when a response is stored under that GUID in m_AlarmDBConfigResponses.
    ''' </summary>
    Friend Shared m_AlarmDBConfigQueue As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Responses keyed by the GUID of the queued command; the waiting caller reads its entry and
    ''' then removes it, so each key is used once.
    ''' </summary>
    Friend Shared m_AlarmDBConfigResponses As IDictionary(Of String, Object) = New ConcurrentDictionary(Of String, Object)


    ' queue of alarm log data waiting to be processed
    Private Shared alarmLogDataQueue As New ConcurrentQueue(Of Object)


    ' dictionary which contains a key with the Alarm Log thread instance GUID being monitored for alarms
    ' Values will contain a reference to the Alarm Log thread instance being monitored for alarms

    Friend Shared m_colAlarmLogThreadInstanceGUIDs As New Dictionary(Of String, Object)

    ' variables used to track the number of times RemoveAlarmLogThread is broadcast and processed in ProcessAlarmBroadcasts
    Friend Shared CountOfRemoveAlarmLogBroadcasts As Long = 0


    ' Run Time Objects used to track the number of times SafeInvokeAlarmLogDataEvent is called an base and processed
    Friend Shared CountOfSafeInvokeAlarmLogDataEvent As Long = 0


    ' variables used to track the step and read value step as well as processing activitity for process alarms 
    Friend Shared ProcessAlarmLogCount As Integer = 0
    Friend Shared ProcessAlarmLogCountTarget As Integer = 10

    ' new object to create the alarm log data object
    '   this object will contain each of the hosts for each of the alarm log groups
    Friend Shared colAlarmLogHostData As New Dictionary(Of String, Object)


    '''  Routine used to set the parameter strings


    Friend Shared Sub SetParameterStrings()


        ' ReDim with an upper bound of 80 gives 81 slots, indexes 0 through 80, and every slot is
        ' assigned below so none stays Nothing. Adding a parameter needs both a larger bound here
        ' and a new assignment. ReDim without Preserve throws away the old array, so calling this
        ' again just rebuilds the same table.
        ReDim AlarmDBParameterTypesArray(80)

        AlarmDBParameterTypesArray(0) = "ReturnSuccess"
        AlarmDBParameterTypesArray(1) = "Name"
        AlarmDBParameterTypesArray(2) = "NetworkNodes"
        AlarmDBParameterTypesArray(3) = "IncludeActiveAlarm"
        AlarmDBParameterTypesArray(4) = "IncludeNotActiveAlarm"
        AlarmDBParameterTypesArray(5) = "IncludeActiveAckedAlarm"
        AlarmDBParameterTypesArray(6) = "IncludeNotActiveAckedAlarm"
        AlarmDBParameterTypesArray(7) = "IncludeSystemAlarm"
        AlarmDBParameterTypesArray(8) = "IncludeOPCAlarm"
        AlarmDBParameterTypesArray(9) = "IncludeTagClientAlarm"
        AlarmDBParameterTypesArray(10) = "IncludeHighHighAlarm"
        AlarmDBParameterTypesArray(11) = "IncludeHighAlarm"
        AlarmDBParameterTypesArray(12) = "IncludeLowAlarm"
        AlarmDBParameterTypesArray(13) = "IncludeLowLowAlarm"
        AlarmDBParameterTypesArray(14) = "IncludeDigitalAlarm"
        AlarmDBParameterTypesArray(15) = "IncludeROCAlarm"
        AlarmDBParameterTypesArray(16) = "MinPriority"
        AlarmDBParameterTypesArray(17) = "MaxPriority"
        AlarmDBParameterTypesArray(18) = "AlarmGroups"
        AlarmDBParameterTypesArray(19) = "LoggingActive"
        AlarmDBParameterTypesArray(20) = "UseTagValueToActivateLogging"
        AlarmDBParameterTypesArray(21) = "TagForActivateLogging"
        AlarmDBParameterTypesArray(22) = "RemoveOldData"
        AlarmDBParameterTypesArray(23) = "RemoveOldDataDays"
        AlarmDBParameterTypesArray(24) = "LogToCSV"
        AlarmDBParameterTypesArray(25) = "AppendDateToCSVFileName"
        AlarmDBParameterTypesArray(26) = "AppendHourToCSVFileName"
        AlarmDBParameterTypesArray(27) = "AppendMinuteToCSVFileName"
        AlarmDBParameterTypesArray(28) = "PathForCSVFileName"
        AlarmDBParameterTypesArray(29) = "UseTagValueToChangePathForCSVFileName"
        AlarmDBParameterTypesArray(30) = "TagForPathForCSVFileName"
        AlarmDBParameterTypesArray(31) = "CSVFileName"
        AlarmDBParameterTypesArray(32) = "UseTagValueToChangeCSVFileName"
        AlarmDBParameterTypesArray(33) = "TagForCSVFileName"
        AlarmDBParameterTypesArray(34) = "LogToDB"
        AlarmDBParameterTypesArray(35) = "DBProvider"
        AlarmDBParameterTypesArray(36) = "DBServerName"
        AlarmDBParameterTypesArray(37) = "DatabaseName"
        AlarmDBParameterTypesArray(38) = "TableName"
        AlarmDBParameterTypesArray(39) = "UseWinNTAuthentication"
        AlarmDBParameterTypesArray(40) = "DBUserName"
        AlarmDBParameterTypesArray(41) = "DBPassword"
        AlarmDBParameterTypesArray(42) = "UseTagValueForDBServerName"
        AlarmDBParameterTypesArray(43) = "TagForDBServerName"
        AlarmDBParameterTypesArray(44) = "UseTagValueForDatabaseName"
        AlarmDBParameterTypesArray(45) = "TagForDatabaseName"
        AlarmDBParameterTypesArray(46) = "UseTagValueForTableName"
        AlarmDBParameterTypesArray(47) = "TagForTableName"
        AlarmDBParameterTypesArray(48) = "IncludeTagEvents"
        AlarmDBParameterTypesArray(49) = "IncludeOperatorEvents"
        AlarmDBParameterTypesArray(50) = "LogOneRecordPerAlarm"

        ' variable to hold the port numbers
        AlarmDBParameterTypesArray(51) = "MongoDBPort"
        AlarmDBParameterTypesArray(52) = "CassandraPort"
        AlarmDBParameterTypesArray(53) = "PostgreSQLPort"
        AlarmDBParameterTypesArray(54) = "SQLServerPort"
        AlarmDBParameterTypesArray(55) = "OraclePort"
        AlarmDBParameterTypesArray(56) = "mySQLPort"
        AlarmDBParameterTypesArray(57) = "MariaDBPort"
        AlarmDBParameterTypesArray(58) = "InfluxDBPort"
        ' The slots after the port entries hold timeout, time offset, timestamp precision,
        ' name-file, TLS and cloud-service settings; each parameter's position in the array is
        ' fixed by these assignments.
        AlarmDBParameterTypesArray(59) = "ConnectTimeout"
        AlarmDBParameterTypesArray(60) = "WebHistoryTimeOffset"

        AlarmDBParameterTypesArray(61) = "DateTimeFieldHighRes"
        AlarmDBParameterTypesArray(62) = "OracleUseTNSNamesFile"
        AlarmDBParameterTypesArray(63) = "OracleTNSNamesFolder"
        AlarmDBParameterTypesArray(64) = "MongoDBSrv"
        AlarmDBParameterTypesArray(65) = "EnableSSL"
        AlarmDBParameterTypesArray(66) = "SSLCertificate"
        AlarmDBParameterTypesArray(67) = "SSLKey"
        AlarmDBParameterTypesArray(68) = "MySQLSSLMode"
        AlarmDBParameterTypesArray(69) = "TrustServerCertificate"
        AlarmDBParameterTypesArray(70) = "InfluxDBVersion"
        AlarmDBParameterTypesArray(71) = "InfluxDBBucket"
        AlarmDBParameterTypesArray(72) = "InfluxDBOrg"
        AlarmDBParameterTypesArray(73) = "InfluxDBUrl"
        AlarmDBParameterTypesArray(74) = "InfluxDBToken"
        AlarmDBParameterTypesArray(75) = "Url"
        AlarmDBParameterTypesArray(76) = "SecretKey"
        AlarmDBParameterTypesArray(77) = "Cluster"
        AlarmDBParameterTypesArray(78) = "AccessKey"
        AlarmDBParameterTypesArray(79) = "AmazonRegion"
        AlarmDBParameterTypesArray(80) = "RedshiftPort"

    End Sub


    '''  Routine used to get the alarm log database names


    Friend Shared Function SecureGetAlarmDBNames(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CallDirectly As Boolean) As String()
        ' Returns a two-element array of "Error" plus a message when access fails. Otherwise it
        ' returns whatever localGetAlarmDBNames produces, which begins with "Success" followed by
        ' the names.
        Try
            Dim FunctionReturnValue(1) As String
            Dim ErrorString As String = ""

            ' Checks the caller against the "GetAlarmLoggingGroupNames" action. Any text
            ' ValidUserID leaves in ErrorString is appended after a blank line in the message
            ' below.
            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingGroupNames", ErrorString, False) = False Then
                FunctionReturnValue(0) = "Error"
                FunctionReturnValue(1) = "Invalid Security Access for Obtaining Alarm Logging Group Names" & vbCrLf & vbCrLf & ErrorString
                Return FunctionReturnValue
            End If

            ' Access is granted, so the request goes to the queued or inline listing path. That
            ' path catches its own exceptions and returns an error pair instead of throwing.
            Return localGetAlarmDBNames(CallDirectly)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureGetAlarmDBNames: Main Exception: " & ex.Message)

            ' A new array is declared here because the one declared inside the Try block is out of
            ' scope in the Catch.
            Dim FunctionReturnValue(1) As String

            FunctionReturnValue(0) = "Error"
            FunctionReturnValue(1) = "Error Obtaining Alarm Logging Group Names"

            Return FunctionReturnValue


        End Try

    End Function


    ' returns an array of strings.  
    ' element 0 contains either success or an error message
    ' element 1 contains the error message

    Friend Shared Function SecureTestDBConnection(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String) As String()
        ' Status strings from this function are lowercase "error", unlike the "Error" used by the
        ' name and add functions, so callers comparing status text must match each function's
        ' case.
        Try
            Dim FunctionReturnValue(1) As String
            Dim ErrorString As String = ""

            ' check if the user has access to the alarm logging parameters
            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorString, False) = False Then
                FunctionReturnValue(0) = "error"
                FunctionReturnValue(1) = "Invalid Security Access for Testing the Alarm Logging Connection" & vbCrLf & vbCrLf & ErrorString
                Return FunctionReturnValue
            End If

            ' In Visual Basic a Nothing string compares equal to "", so a missing name is rejected
            ' here as well, before any registry lookup.
            If DBName = "" Then
                FunctionReturnValue(0) = "error"
                FunctionReturnValue(1) = "No alarm logging group specified."
                Return FunctionReturnValue
            End If

            ' look up the group in the runtime alarm logging groups
            Dim db As ClassAlarmDB = Nothing
            ' A throwing lookup, including one on an unset registry, is treated the same as a
            ' missing group.
            Try
                db = AlarmDBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            If db Is Nothing Then
                FunctionReturnValue(0) = "error"
                FunctionReturnValue(1) = "Alarm Logging group """ & DBName & """ was not found. Save the group before testing its connection."
                Return FunctionReturnValue
            End If

            ' The TestConnection result is passed back unchanged, so its status text and array
            ' length are decided by ClassAlarmDB, not here.
            Return db.TestConnection()

        Catch ex As Exception
            ' Only exceptions outside the inner lookup reach this point, such as one thrown by
            ' ValidUserID or TestConnection; its message goes to the caller and nothing is logged.
            Dim FunctionReturnValue(1) As String
            FunctionReturnValue(0) = "error"
            FunctionReturnValue(1) = "Error testing the database connection: " & ex.Message
            Return FunctionReturnValue
        End Try
    End Function


    ' runs ClassAlarmDB.VerifyTable for the named group.
    ' returns (status, message); status is "success" or "error".

    Friend Shared Function SecureVerifyAlarmTable(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String) As Object
        ' Results are anonymous objects with status and message members, returned as Object.
        ' Callers must read those members by name, and the shape of a successful result is
        ' whatever VerifyTable returns.
        Try
            Dim ErrorString As String = ""

            ' Verifying a table uses the same "GetAlarmLoggingParameter" permission as testing a
            ' connection, not a separate action.
            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorString, False) = False Then
                Return New With {.status = "error", .message = "Invalid Security Access for Verifying the Alarm Logging Table" & vbCrLf & vbCrLf & ErrorString}
            End If

            If DBName = "" Then
                Return New With {.status = "error", .message = "No alarm logging group specified."}
            End If

            Dim db As ClassAlarmDB = Nothing
            Try
                db = AlarmDBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            If db Is Nothing Then
                Return New With {.status = "error", .message = "Alarm Logging group """ & DBName & """ was not found. Save the group before verifying its table."}
            End If

            ' The VerifyTable result is passed back unchanged. The object built here only
            ' describes failures of access, name or lookup.
            Return db.VerifyTable()

        Catch ex As Exception
            Return New With {.status = "error", .message = "Error verifying the table: " & ex.Message}
        End Try
    End Function


    ' returns (status, message, rows) where rows is a List of per row Dictionary(Of String, Object).

    Friend Shared Function SecureGetAlarmRecentRows(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String, ByVal Limit As Integer) As Object
        ' Every error result includes an empty rows list, so callers can iterate rows without
        ' first checking for Nothing.
        Try
            Dim ErrorString As String = ""

            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorString, False) = False Then
                Return New With {.status = "error", .message = "Invalid Security Access for Reading the Alarm Logging Rows" & vbCrLf & vbCrLf & ErrorString, .rows = New List(Of Dictionary(Of String, Object))()}
            End If

            If DBName = "" Then
                Return New With {.status = "error", .message = "No alarm logging group specified.", .rows = New List(Of Dictionary(Of String, Object))()}
            End If

            Dim db As ClassAlarmDB = Nothing
            Try
                db = AlarmDBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            If db Is Nothing Then
                Return New With {.status = "error", .message = "Alarm Logging group """ & DBName & """ was not found.", .rows = New List(Of Dictionary(Of String, Object))()}
            End If

            ' Limit is passed through with no range check here; RecentRows decides how zero or
            ' negative values behave.
            Return db.RecentRows(Limit)

        Catch ex As Exception
            Return New With {.status = "error", .message = "Error reading recent rows: " & ex.Message, .rows = New List(Of Dictionary(Of String, Object))()}
        End Try
    End Function


    ' returns (status, message, rows) like SecureGetAlarmRecentRows.
    Friend Shared Function SecureGetAlarmHistory(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String, ByVal FromTime As Date, ByVal ToTime As Date, ByVal Group As String, ByVal MinPriority As Integer?, ByVal MaxPriority As Integer?, ByVal Limit As Integer) As Object
        ' A null MinPriority or MaxPriority is passed as is, leaving it to HistoryRows whether an
        ' absent bound means no filtering. The time range and Group are not validated here either.
        Try
            Dim ErrorString As String = ""

            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorString, False) = False Then
                Return New With {.status = "error", .message = "Invalid Security Access for Reading the Alarm Logging Rows" & vbCrLf & vbCrLf & ErrorString, .rows = New List(Of Dictionary(Of String, Object))()}
            End If

            If DBName = "" Then
                Return New With {.status = "error", .message = "No alarm logging group specified.", .rows = New List(Of Dictionary(Of String, Object))()}
            End If

            Dim db As ClassAlarmDB = Nothing
            Try
                db = AlarmDBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            If db Is Nothing Then
                Return New With {.status = "error", .message = "Alarm Logging group """ & DBName & """ was not found.", .rows = New List(Of Dictionary(Of String, Object))()}
            End If

            ' The history query receives the caller's range, group, priority bounds and Limit
            ' exactly as given.
            Return db.HistoryRows(FromTime, ToTime, Group, MinPriority, MaxPriority, Limit)

        Catch ex As Exception
            Return New With {.status = "error", .message = "Error reading alarm history: " & ex.Message, .rows = New List(Of Dictionary(Of String, Object))()}
        End Try
    End Function


    ''' <summary>
    ''' Unlike the row readers, error results here carry only status and message with no rows
    ''' member, so callers cannot assume a rows field on failure.
    ''' </summary>
    Friend Shared Function SecureGetAlarmSummary(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String, ByVal FromTime As Date, ByVal ToTime As Date, ByVal Group As String, ByVal Cap As Integer, ByVal TopGroups As Integer) As Object
        Try
            Dim ErrorString As String = ""

            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorString, False) = False Then
                Return New With {.status = "error", .message = "Invalid Security Access for Reading the Alarm Logging Rows" & vbCrLf & vbCrLf & ErrorString}
            End If

            If DBName = "" Then
                Return New With {.status = "error", .message = "No alarm logging group specified."}
            End If

            Dim db As ClassAlarmDB = Nothing
            Try
                db = AlarmDBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            If db Is Nothing Then
                Return New With {.status = "error", .message = "Alarm Logging group """ & DBName & """ was not found."}
            End If

            ' Cap and TopGroups are passed through unchecked for AlarmSummary to apply.
            Return db.AlarmSummary(FromTime, ToTime, Group, Cap, TopGroups)

        Catch ex As Exception
            Return New With {.status = "error", .message = "Error computing alarm summary: " & ex.Message}
        End Try
    End Function


    ''' <summary>
    ''' Follows the same access, blank-name and lookup steps as the summary, then asks the group for
    ''' its most frequent alarms within the range.
    ''' </summary>
    Friend Shared Function SecureGetAlarmBadActors(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String, ByVal FromTime As Date, ByVal ToTime As Date, ByVal Group As String, ByVal Cap As Integer, ByVal TopN As Integer) As Object
        Try
            Dim ErrorString As String = ""

            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorString, False) = False Then
                Return New With {.status = "error", .message = "Invalid Security Access for Reading the Alarm Logging Rows" & vbCrLf & vbCrLf & ErrorString}
            End If

            If DBName = "" Then
                Return New With {.status = "error", .message = "No alarm logging group specified."}
            End If

            Dim db As ClassAlarmDB = Nothing
            Try
                db = AlarmDBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            If db Is Nothing Then
                Return New With {.status = "error", .message = "Alarm Logging group """ & DBName & """ was not found."}
            End If

            ' TopN and Cap reach BadActors unchanged, so a zero or negative value is handled, or
            ' not, by that method.
            Return db.BadActors(FromTime, ToTime, Group, Cap, TopN)

        Catch ex As Exception
            Return New With {.status = "error", .message = "Error computing bad actors: " & ex.Message}
        End Try
    End Function


    ''' <summary>
    ''' Takes a single AlarmID and a SplitAt time inside the range, but no caller-supplied cap.
    ''' </summary>
    Friend Shared Function SecureGetAlarmTrend(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String, ByVal AlarmID As String, ByVal FromTime As Date, ByVal ToTime As Date, ByVal SplitAt As Date) As Object
        Try
            Dim ErrorString As String = ""

            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorString, False) = False Then
                Return New With {.status = "error", .message = "Invalid Security Access for Reading the Alarm Logging Rows" & vbCrLf & vbCrLf & ErrorString}
            End If

            If DBName = "" Then
                Return New With {.status = "error", .message = "No alarm logging group specified."}
            End If

            Dim db As ClassAlarmDB = Nothing
            Try
                db = AlarmDBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            If db Is Nothing Then
                Return New With {.status = "error", .message = "Alarm Logging group """ & DBName & """ was not found."}
            End If

            ' The last argument is fixed at 200000, so unlike the summary and bad-actor calls no
            ' caller value reaches this position of AlarmTrend.
            Return db.AlarmTrend(AlarmID, FromTime, ToTime, SplitAt, 200000)

        Catch ex As Exception
            Return New With {.status = "error", .message = "Error computing alarm trend: " & ex.Message}
        End Try
    End Function


    ' returns an array of strings.
    ' element 0 contains either Success or Error.
    ' element 1 contains the error message or the first group name


    Private Shared Function localGetAlarmDBNames(ByVal CallDirectly As Boolean) As String()
        ' Starts as a two-element array and is replaced with either the response array or the
        ' error pair before it is returned.
        Dim tempFunctionReturnValue(1) As String

        Try

            ' if the engine is stopped of calling routine sepcifies to process it directly then just process the request

            If CallDirectly Or FENREVELRuntime.m_Stopped Then

                ' This inline path skips the queue entirely; it is also taken when the runtime is
                ' stopped, since a wait on queued commands could otherwise block the caller.
                Return localGetAlarmDBNamesProcess()

            End If

            ' create an ID that will be used to determine where the response was stored

            Dim NewID As String = System.Guid.NewGuid.ToString

            ' lock the queue so only 1 command is added to the queue at at time
            SyncLock m_AlarmDBConfigQueue

                ' add the Command to the queue

                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetAlarmDBNames", Nothing, NewID))

            End SyncLock


            ' Wait until the response has been added to the response object

            Do

                ' The caller blocks here, checking every 50 ms, and continues only once a response
                ' with its GUID has been stored.
                System.Threading.Thread.Sleep(50)

            Loop Until m_AlarmDBConfigResponses.ContainsKey(NewID) = True

            ' get the response

            Dim ResponseObject As ClassNameAndObject

            ' A response Value that is not a String array makes CType throw; the Catch below turns
            ' that into the standard error pair.
            ResponseObject = CType(m_AlarmDBConfigResponses.Item(NewID), ClassNameAndObject)

            ' remove the item from the queue

            m_AlarmDBConfigResponses.Remove(NewID)

            Dim TempFunctionReturnString() As String

            ' The array is used exactly as stored by whoever answered the command, so its first
            ' element carries the status that localGetAlarmDBNamesProcess or an equivalent set.
            TempFunctionReturnString = CType(ResponseObject.Value, String())


            tempFunctionReturnValue = TempFunctionReturnString

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetAlarmDBNames: Main Exception: " & ex.Message)

            ' The literal array replaces the preset two slots, so callers always receive "Error"
            ' plus a message on failure.
            tempFunctionReturnValue = {"Error", "Error obtaining Alarm Logging Group Names"}

        End Try

        Return tempFunctionReturnValue
    End Function


    ''' <summary>
    ''' Builds a Success-prefixed array of group names straight from the registry, without queuing.
    ''' </summary>
    Private Shared Function localGetAlarmDBNamesProcess() As String()
        Dim FunctionReturnValue(1) As String

        Try

            Dim DBNames() As String = {}

            ' The empty initial value is replaced immediately; a Nothing result from GetDBNames is
            ' reported below as an error rather than as an empty list.
            DBNames = AlarmDBs.GetDBNames()

            If DBNames Is Nothing Then
                FunctionReturnValue(0) = "Error"
                FunctionReturnValue(1) = "Could not return Alarm Logging Group Names"
                Return FunctionReturnValue
            End If

            ' The new upper bound equals the name count, leaving one slot for the status. With
            ' three names the array has indexes 0 to 3: index 0 holds "Success" and indexes 1 to 3
            ' hold the names. With no names it holds only "Success".
            ReDim FunctionReturnValue(DBNames.GetLength(0))

            FunctionReturnValue(0) = "Success"

            ' CopyTo is skipped for an empty name array, so the result is the single-element
            ' {"Success"}.
            If DBNames.GetLength(0) > 0 Then
                DBNames.CopyTo(FunctionReturnValue, 1)
            End If

            Return FunctionReturnValue

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetAlarmDBNames: Main Exception: " & ex.Message)

            ' The array may already have been resized, so it is set back to two elements before
            ' the error pair is written.
            ReDim FunctionReturnValue(1)
            FunctionReturnValue(0) = "Error"
            FunctionReturnValue(1) = "Error obtaining Alarm Logging Group Names"

            Return FunctionReturnValue

        End Try

    End Function


    ''' <summary>
    ''' Returns the shared array itself, so a caller that changes an element changes it for every
    ''' later caller.
    ''' </summary>
    Friend Shared Function GetAlarmDB_ParameterType_Strings() As String()
        Return AlarmDBParameterTypesArray
    End Function


    ''' <summary>
    ''' localMasterOverride True skips the credential check altogether, since AndAlso never calls
    ''' ValidUserID in that case; the add then proceeds with no access check.
    ''' </summary>
    Friend Shared Function SecureAddAlarmDB(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()
        Dim FunctionReturnValue(1) As String

        Try
            Dim ErrorString As String = ""

            ' Checked against the "AddAlarmLoggingGroup" action, separate from the read permission
            ' used by the other functions here.
            If localMasterOverride = False AndAlso FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmLoggingGroup", ErrorString, False) = False Then
                FunctionReturnValue(0) = "Error"
                FunctionReturnValue(1) = "Invalid Security Access for Adding Alarm Logging Group" & vbCrLf & vbCrLf & ErrorString
                Return FunctionReturnValue
            End If

            ' Validation of the name and the choice between the queued and inline paths both
            ' happen in localAddAlarmDB.
            Return localAddAlarmDB(DBName, CallDirectly)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureAddAlarmDB: Main Exception: " & ex.Message)

            FunctionReturnValue(0) = "Error"
            FunctionReturnValue(1) = "Error Adding Alarm Logging Group"

            Return FunctionReturnValue

        End Try

    End Function


    ''' <summary>
    ''' Rejects blank names, then either adds the group inline or queues a "localAddAlarmDB" command
    ''' carrying the name and waits for its response.
    ''' </summary>
    Private Shared Function localAddAlarmDB(ByVal DBName As String, ByVal CallDirectly As Boolean) As String()
        Dim FunctionReturnValue(1) As String

        Try

            ' The blank-name check runs before anything is queued, so an empty or Nothing name
            ' never reaches the command consumer.
            If DBName = "" Then
                FunctionReturnValue(0) = "Error"
                FunctionReturnValue(1) = "Cannot Add Alarm Logging Group, Logging Group Name is Blank"
                Return FunctionReturnValue
            End If

            ' if the engine is stopped of calling routine sepcifies to process it directly then just process the request

            If CallDirectly Or FENREVELRuntime.m_Stopped Then

                ' The inline add runs on the caller's thread, while the queued path leaves the
                ' work to whoever drains m_AlarmDBConfigQueue.
                Return localAddAlarmDBProcess(DBName)

            End If

            ' create an ID that will be used to determine where the response was stored

            Dim NewID As String = System.Guid.NewGuid.ToString

            ' lock the queue so only 1 command is added to the queue at at time
            SyncLock m_AlarmDBConfigQueue

                ' add the Command to the queue

                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localAddAlarmDB", DBName, NewID))

            End SyncLock


            ' Wait until the response has been added to the response object

            Do

                ' Like the name listing, the add waits in 50 ms steps with no other exit than the
                ' response appearing.
                System.Threading.Thread.Sleep(50)

            Loop Until m_AlarmDBConfigResponses.ContainsKey(NewID) = True

            ' get the response

            Dim ResponseObject As ClassNameAndObject

            ' The response is read first and then removed, so the GUID entry does not remain in
            ' the shared dictionary.
            ResponseObject = CType(m_AlarmDBConfigResponses.Item(NewID), ClassNameAndObject)

            ' remove the item from the queue

            m_AlarmDBConfigResponses.Remove(NewID)

            ' Returns the stored Value cast to a String array; a value of any other type throws
            ' here and is reported as an add error.
            Return CType(ResponseObject.Value, String())

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localAddAlarmDB: Main Exception: " & ex.Message)

            ' Resets to two elements so the error pair is written into an array of known size.
            ReDim FunctionReturnValue(1)
            FunctionReturnValue(0) = "Error"
            FunctionReturnValue(1) = "Error adding Alarm Logging Group"

            Return FunctionReturnValue

        End Try

    End Function

    ' ============================================================================
    '   ALARM LOG METER
    '   All instruments belong to the "FENREVEL.AlarmLog" meter, discovered by
    '   dotnet-counters just like the runtime's "System.Runtime" provider.
    '   The pipeline is:
    '       Change events -> Queued -> packets -> Polled -> Filtered -> rows
    '   with Subscribers-Dropped the only loss signal.
    ' ============================================================================

    Friend Shared ReadOnly AlarmLogMeter As New Meter("FENREVEL.AlarmLog")

    ' pipeline counters
    ' alarm state changes queued for alarm logging
    Friend Shared ReadOnly AlarmLogAlarmsQueued As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("alarms-queued", "alarms", "Alarm changes queued for alarm logging")
    ' packet instances delivered to a logging group subscriber
    Friend Shared ReadOnly AlarmLogPacketsDelivered As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("packets-delivered", "packets", "Alarm log packets handed to a logging group subscriber")
    ' subscribers removed because their queue overflowed
    Friend Shared ReadOnly AlarmLogSubscribersDropped As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("subscribers-dropped", "subscribers", "Logging group subscribers removed because their queue overflowed")
    ''' <summary>
    ''' Counts packets drained by logging group pollers, which is the stage just after delivery in
    ''' the pipeline.
    ''' </summary>
    Friend Shared ReadOnly AlarmLogPacketsPolled As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("packets-polled", "packets", "Alarm log packets drained by logging group pollers")
    ''' <summary>
    ''' The instrument is published as "alarms-to-write" although the field is named for filtering.
    ''' Listeners see only the instrument name.
    ''' </summary>
    Friend Shared ReadOnly AlarmLogAlarmsFiltered As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("alarms-to-write", "alarms", "Alarms accepted by a logging group's filters")
    ' time to filter one node's packets for one group
    Friend Shared ReadOnly AlarmLogFilterMs As Histogram(Of Double) = AlarmLogMeter.CreateHistogram(Of Double)("filter-ms", "ms", "Time to filter one node's alarm packets for one logging group")
    ' row outcomes
    Friend Shared ReadOnly AlarmLogRowsInserted As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("db-rows-inserted", "rows")
    ''' <summary>
    ''' This counter and the inserted-rows counter carry a unit but no description, so listeners
    ''' show only their names and units.
    ''' </summary>
    Friend Shared ReadOnly AlarmLogRowsUpdated As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("db-rows-updated", "rows")
    ' backpressure overflow: records dropped because a connected database was too far behind
    Friend Shared ReadOnly AlarmLogRowsDropped As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("db-rows-dropped", "rows", "Alarm records dropped because a connected database fell too far behind")
    ' same overflow condition, but routed to the disk buffer instead of dropped
    Friend Shared ReadOnly AlarmLogRowsBuffered As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("db-rows-buffered", "rows", "Alarm records moved to the disk buffer because a connected database fell too far behind")
    ''' <summary>
    ''' The observable gauges that follow run their callbacks only when a listener collects, reading
    ''' Count on the alarm queue, the subscriber dictionary and the host-data dictionary at that
    ''' moment.
    ''' </summary>
    Friend Shared ReadOnly AlarmLogWriteErrors As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("db-write-errors", "errors")
    ' connected database health, one sample per pass
    Friend Shared ReadOnly AlarmLogDBPassMs As Histogram(Of Double) = AlarmLogMeter.CreateHistogram(Of Double)("db-pass-ms", "ms", "Time for one ClassAlarmDBConn.ProcessValues pass that wrote rows")

    ' live state
    ' alarm log queue depth
    Friend Shared ReadOnly AlarmLogQueueDepth As ObservableGauge(Of Integer) = AlarmLogMeter.CreateObservableGauge(Of Integer)("alarm-queue-depth", Function() alarmLogDataQueue.Count, "alarms")
    ' logging group subscribers
    Friend Shared ReadOnly AlarmLogSubscriberCount As ObservableGauge(Of Integer) = AlarmLogMeter.CreateObservableGauge(Of Integer)("subscribers", Function() m_colAlarmLogThreadInstanceGUIDs.Count, "subscribers")
    ' Hosted Alarm Log groups
    Friend Shared ReadOnly AlarmLogHostDataCount As ObservableGauge(Of Integer) = AlarmLogMeter.CreateObservableGauge(Of Integer)("host-data", Function() colAlarmLogHostData.Count, "groups")
    ' refresh outcomes tagged by result so the log shows no-op vs rebuild rate.
    Friend Shared ReadOnly AlarmLogRefreshes As Counter(Of Long) = AlarmLogMeter.CreateCounter(Of Long)("refresh-requests", "requests", "Logging group subscription refreshes, tagged by outcome")

End Class
