' Holds the alarm logging groups, keyed by name, and the remote network nodes they draw alarms
' from, and drives both from a 100 millisecond timer. Each tick pulls alarm batches from every
' node into every group, lets each group run its own processing, starts or stops nodes by use, and
' batches queued rows into shared write queues split by provider route. Add, remove and rename
' edit the group dictionary under its lock, and history requests become fixed-layout parameter
' arrays on shared read queues. Where both dictionaries are locked, the group dictionary is taken
' first.
Imports System.Threading
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports Microsoft.Azure.Devices
Imports Microsoft.Azure.Amqp.Framing
Imports System.IO.Ports

''' <summary>
''' Persisted through ISerializable: GetObjectData writes a version number, a count and one entry
''' per group, and the protected constructor reads the same keys back, so the two must change
''' together.
''' </summary>
<Serializable()> _
Friend Class ClassAlarmDBs
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Logging groups keyed by group name. Values are ClassAlarmDB instances stored as Object and
    ''' cast back on each read. The dictionary object itself is the lock for reads and changes of
    ''' the group set, and methods that also need colNetworkNodes take this lock first.
    ''' </summary>
    Private colDBs As Collections.Generic.Dictionary(Of String, Object) = New Collections.Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Network nodes keyed as server name + ".RemoteSCADAHost." + configuration name, for example
    ''' "Plant1.RemoteSCADAHost." for a plain node with no configuration. A node is added the first
    ''' time a group lists it while the runtime is active. The methods here start, stop or retire
    ''' nodes, and none of them removes an entry.
    ''' </summary>
    Private colNetworkNodes As Collections.Generic.Dictionary(Of String, Object) = New Collections.Generic.Dictionary(Of String, Object)


    ''' <summary>
    ''' Decides, for history reads only, whether Oracle groups go to the _45 read queue. Writes,
    ''' parameter requests and removals test OASAlarmLog.UseOracle45Routines_AlarmDB instead.
    ''' </summary>
    Private UseOracle45Routines_ReadAlarmDB As Boolean = False

    ''' <summary>
    ''' Last value given to OPCSystemsRuntimeActive. It gates node creation in AddDB and
    ''' ProcessValues, node start and stop in UpdateNetworkNodeSubscriptions, and all node intake in
    ''' ProcessValuesFromNodes.
    ''' </summary>
    Private m_OPCSystemsRuntimeActive As Boolean = False

    ''' <summary>
    ''' Created disabled, with due time and period of -1. Each constructor turns it on at 100 ms
    ''' with a 100 ms period. Timer callbacks run on thread-pool threads, so a tick can arrive while
    ''' the previous pass is still running, which is what m_InProcessValuesMaster guards against.
    ''' </summary>
    Private ProcessValuesTimer As New Threading.Timer(New TimerCallback(AddressOf ProcessValuesMaster), Nothing, -1, -1)

    ''' <summary>
    ''' True for the length of one ProcessValuesMaster pass. A tick that finds it True returns at
    ''' once instead of running a second pass alongside the first.
    ''' </summary>
    Private m_InProcessValuesMaster As Boolean = False

    ''' <summary>
    ''' Set by the deserializing constructor when UseProviderNumberBefore22 returns True for at
    ''' least one group. GetObjectData does not write it, so it describes only the load that built
    ''' this object.
    ''' </summary>
    <NonSerialized()> _
    Friend LoadedWithProviderNumbersBefore22 As Boolean

#Region "Methods Shared between Add and Edit Dialogs of Linked RTDB"
    ''' <summary>
    ''' Gathers the connection parameters of the logging groups on one provider route. _45 selects
    ''' Oracle when OASAlarmLog.UseOracle45Routines_AlarmDB is on, plus MongoDB, Cassandra,
    ''' PostgreSQL, MariaDB, SQLite, InfluxDB, Firebase and Redshift. _Local selects Oracle when
    ''' that flag is off, plus mySQL and both SQL Server kinds. With neither flag set, MS Access and
    ''' ODBC are selected. If both flags are True, _45 wins. Data is gathered only when ForceGet is
    ''' set or the route's changed flag is set; otherwise an empty array is returned.
    ''' </summary>
    Friend Function GetAlarmDBConnParameters(ForceGet As Boolean, _45 As Boolean, _Local As Boolean, UseProtobuf As Boolean) As Object
        Dim ParameterList As New List(Of Object)
        Dim SendDBParameters As Boolean = False
        ' A route's changed flag counts only when that route is requested, so asking for _Local
        ' leaves a pending _45 change in place for the next _45 call. The MS Access and ODBC route
        ' has no changed flag, so only ForceGet produces data for it.
        Dim DBConnParameterChangedFor45 As Boolean = _45 And AlarmDBConnParameterHasChanged_45
        Dim DBConnParameterChangedForLocal As Boolean = _Local And AlarmDBConnParameterHasChanged_Local
        If ForceGet Or SendDBParameters Or DBConnParameterChangedFor45 Or DBConnParameterChangedForLocal Then
            ' The route's changed flag is cleared before the groups are read. A change recorded by
            ' another thread while the loop below runs sets it again and is picked up by the next
            ' call.
            If _45 Then
                AlarmDBConnParameterHasChanged_45 = False
            ElseIf _Local Then
                AlarmDBConnParameterHasChanged_Local = False
            End If
            ' Holding the group lock for the whole scan keeps groups from being added or removed
            ' while their parameters are read.
            SyncLock colDBs
                For Each LinkedDB As ClassAlarmDB In colDBs.Values
                    Dim SendDBParameter As Boolean = False
                    If _45 Then
                        ' Oracle appears in both the _45 and _Local tests with opposite flag
                        ' conditions, so each Oracle group falls in exactly one route, decided by
                        ' the shared Oracle flag at the time of the call.
                        If LinkedDB.DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB Then
                            SendDBParameter = True
                        ElseIf LinkedDB.DBProvider = DBProviderTypes.MongoDB _
                                Or LinkedDB.DBProvider = DBProviderTypes.Cassandra _
                                Or LinkedDB.DBProvider = DBProviderTypes.PostgreSQL _
                                Or LinkedDB.DBProvider = DBProviderTypes.MariaDB _
                                Or LinkedDB.DBProvider = DBProviderTypes.SQLite _
                                Or LinkedDB.DBProvider = DBProviderTypes.InfluxDB _
                                Or LinkedDB.DBProvider = DBProviderTypes.Firebase _
                                Or LinkedDB.DBProvider = DBProviderTypes.Redshift Then
                            SendDBParameter = True
                        End If
                    ElseIf _Local Then
                        If LinkedDB.DBProvider = DBProviderTypes.Oracle And Not OASAlarmLog.UseOracle45Routines_AlarmDB Then
                            SendDBParameter = True
                        ElseIf LinkedDB.DBProvider = DBProviderTypes.mySQL _
                                Or LinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                Or LinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            SendDBParameter = True
                        End If
                    Else
                        ' With neither route flag set, only MS Access and ODBC groups are
                        ' eligible.
                        If LinkedDB.DBProvider = DBProviderTypes.MSAccess _
                                Or LinkedDB.DBProvider = DBProviderTypes.ODBC Then
                            SendDBParameter = True
                        End If
                    End If
                    If SendDBParameter Then
                        ' A group contributes only while LoggingActive and LogToDB are both set.
                        ' On a changed-flag call it also needs SendAllParameters; ForceGet sends
                        ' it regardless of that setting.
                        If LinkedDB.LoggingActive And LinkedDB.LogToDB And (LinkedDB.SendAllParameters Or ForceGet) Then
                            ' A group may return Nothing for its parameters. It is then skipped
                            ' and produces no entry in either output form.
                            Dim ConnParam As Object() = CType(LinkedDB.GetAlarmDBConnParameters, Object())
                            If Not (ConnParam Is Nothing) Then
                                ' Protobuf form gives one String_OASValues per group. The string
                                ' holds the group's DBConnInstanceGUID and the values wrap each
                                ' parameter in order, so three parameters p0, p1, p2 give {guid,
                                ' [V(p0), V(p1), V(p2)]}.
                                If UseProtobuf Then
                                    Dim DBConnParamPacket As New BrilaRel.String_OASValues
                                    DBConnParamPacket.theString = LinkedDB.DBConnInstanceGUID
                                    ' ConnParam.Length - 1 as the upper bound gives exactly one
                                    ' slot per parameter; a zero-length parameter array gives an
                                    ' empty value list.
                                    Dim ValuesArray(ConnParam.Length - 1) As BrilaRel.OAS_Value
                                    For cc As Integer = 0 To ConnParam.Length - 1
                                        ValuesArray(cc) = New BrilaRel.OAS_Value(ConnParam(cc))
                                    Next
                                    DBConnParamPacket.OASValues = ValuesArray
                                    ParameterList.Add(DBConnParamPacket)
                                Else
                                    ParameterList.Add(LinkedDB.DBConnInstanceGUID)
                                    ParameterList.Add(ConnParam)
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock
        End If
        ' When UseProtobuf is set every item added above is a String_OASValues, so the cast always
        ' matches. An empty list gives a zero-length array because ValuesArray(-1) declares no
        ' elements.
        If UseProtobuf Then
            Dim ValuesArray(ParameterList.Count - 1) As BrilaRel.String_OASValues
            For cc As Integer = 0 To ParameterList.Count - 1
                ValuesArray(cc) = CType(ParameterList(cc), BrilaRel.String_OASValues)
            Next
            GetAlarmDBConnParameters = ValuesArray
        Else
            ' The plain form returns an Object array, so the two shapes differ in element type and
            ' callers must know which flag they passed.
            GetAlarmDBConnParameters = ParameterList.ToArray
        End If
    End Function


#End Region
    ''' <summary>
    ''' Calls Retire on every node under the node lock. The entries stay in the dictionary
    ''' afterwards.
    ''' </summary>
    Friend Sub RetireNetworkNodes()
        SyncLock colNetworkNodes
            ' Each value is cast to ClassAlarmDBNetworkNode by the For Each, so the dictionary may
            ' hold only nodes.
            For Each Node As ClassAlarmDBNetworkNode In colNetworkNodes.Values
                Node.Retire()
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' Hands the runtime state to every group on every set, even when unchanged, but creates,
    ''' starts or stops nodes only on a real change. Going active builds any missing node for each
    ''' network node named by each group and then starts every node in the dictionary. Going
    ''' inactive stops every node.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive As Boolean
        Set(value As Boolean)
            ' Compared before the field is overwritten. Setting the same value twice runs only the
            ' first loop.
            Dim changed As Boolean = (m_OPCSystemsRuntimeActive <> value)

            m_OPCSystemsRuntimeActive = value
            Dim ThisDB As ClassAlarmDB
            SyncLock colDBs
                Dim enumLinkedDB As IEnumerator(Of KeyValuePair(Of String, Object)) = colDBs.GetEnumerator
                While enumLinkedDB.MoveNext
                    ThisDB = CType(enumLinkedDB.Current.Value(), ClassAlarmDB)
                    ' Groups stored as Nothing are skipped here and in the loop below.
                    If ThisDB IsNot Nothing Then
                        ThisDB.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                    End If
                End While
            End SyncLock

            If changed Then
                If m_OPCSystemsRuntimeActive Then
                    ' Lock order group dictionary then node dictionary matches AddDB,
                    ' ProcessValues and UpdateNetworkNodeSubscriptions.
                    SyncLock colDBs
                        SyncLock colNetworkNodes
                            Dim enumLinkedDB As IEnumerator(Of KeyValuePair(Of String, Object)) = colDBs.GetEnumerator
                            Dim node As ClassAlarmDBNetworkNode
                            While enumLinkedDB.MoveNext
                                ThisDB = CType(enumLinkedDB.Current.Value, ClassAlarmDB)
                                If ThisDB IsNot Nothing Then
                                    ThisDB.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                                    If changed And m_OPCSystemsRuntimeActive Then
                                        Dim NotificationNetworkNode As String
                                        Dim LinkedServerName As String
                                        Dim LinkedServerConfig As String
                                        ' Each group lists its network nodes as strings; a node
                                        ' named by several groups is created once, because the
                                        ' dictionary key is checked before adding.
                                        For Each NotificationNetworkNode In ThisDB.NetworkNodes
                                            LinkedServerName = ""
                                            LinkedServerConfig = ""
                                            ' Hosted node names have the form
                                            ' "RemoteSCADAHosting.<server>.RemoteSCADAHost.<config>".
                                            ' Remove(0, 19) strips the 19-character prefix, and
                                            ' IndexOf finds the 17-character separator. For
                                            ' "RemoteSCADAHosting.Plant1.RemoteSCADAHost.CfgA" the
                                            ' rest is "Plant1.RemoteSCADAHost.CfgA", IndexOfHost
                                            ' is 6, the server is "Plant1", and Remove(0, 23)
                                            ' leaves "CfgA".
                                            If NotificationNetworkNode.StartsWith("RemoteSCADAHosting.") Then
                                                Dim RemNetworkNodeParts As String = NotificationNetworkNode.Remove(0, 19)
                                                Dim IndexOfHost As Integer = RemNetworkNodeParts.IndexOf(".RemoteSCADAHost.")
                                                ' Below 1 covers both a missing separator (-1) and
                                                ' an empty server name (0). Such entries are
                                                ' skipped, and no node is made for them.
                                                If IndexOfHost < 1 Then
                                                    Continue For
                                                Else
                                                    LinkedServerName = RemNetworkNodeParts.Remove(IndexOfHost)
                                                    LinkedServerConfig = RemNetworkNodeParts.Remove(0, (IndexOfHost + 17))
                                                End If
                                            Else
                                                ' Any other name is taken as a plain server with an
                                                ' empty configuration, so "Plant1" is keyed
                                                ' "Plant1.RemoteSCADAHost.".
                                                LinkedServerName = NotificationNetworkNode
                                                LinkedServerConfig = ""
                                            End If
                                            ' This key format has to match what
                                            ' UpdateNetworkNodeSubscriptions passes to
                                            ' HasNetworkNode and what ProcessValuesFromNodes
                                            ' rebuilds from each alarm batch. It is also built the
                                            ' same way in AddDB and ProcessValues, so all of these
                                            ' change together.
                                            If Not (colNetworkNodes.ContainsKey(LinkedServerName + ".RemoteSCADAHost." + LinkedServerConfig)) Then
                                                ' Nodes are only created in this loop. The loop
                                                ' below starts them after every group has been
                                                ' scanned.
                                                node = New ClassAlarmDBNetworkNode(LinkedServerName, LinkedServerConfig)
                                                colNetworkNodes.Add(LinkedServerName + ".RemoteSCADAHost." + LinkedServerConfig, node)
                                            End If
                                        Next
                                    End If
                                End If
                            End While
                            ' Re-entering the lock already held on colNetworkNodes is allowed,
                            ' because SyncLock uses Monitor and the owning thread may enter again.
                            SyncLock colNetworkNodes
                                Dim enumNode As IEnumerator(Of Object) = colNetworkNodes.Values.GetEnumerator
                                While enumNode.MoveNext
                                    node = CType(enumNode.Current(), ClassAlarmDBNetworkNode)
                                    ' StartRuntime is called without checking InRuntime, so nodes
                                    ' that already existed are started again on each activation.
                                    node.StartRuntime()
                                End While
                            End SyncLock
                        End SyncLock
                    End SyncLock
                Else
                    ' Stops every node whether used or not. UpdateNetworkNodeSubscriptions does
                    ' nothing while the runtime is inactive, so nodes stay stopped until the
                    ' runtime is turned on again.
                    SyncLock colNetworkNodes
                        Dim enumNode As IEnumerator(Of Object) = colNetworkNodes.Values.GetEnumerator
                        Dim node As ClassAlarmDBNetworkNode
                        While enumNode.MoveNext
                            node = CType(enumNode.Current(), ClassAlarmDBNetworkNode)
                            node.StopRuntime()
                        End While
                    End SyncLock
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Field initializers run first, so both dictionaries are empty here. The first tick comes 100
    ''' ms after construction.
    ''' </summary>
    Friend Sub New()
        ProcessValuesTimer.Change(100, 100)
    End Sub

    ''' <summary>
    ''' Deserializing constructor. Field initializers still run, giving empty dictionaries and a
    ''' disabled timer before the saved groups are read. Any exception is logged and swallowed, and
    ''' the timer is started either way, so a failed load leaves an object holding the groups added
    ''' before the failure.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            ' A version below 1 loads no groups. GetObjectData always writes 1.
            Dim VersionNumber As Integer = info.GetInt32("AlarmDBsVersionNumber")
            If VersionNumber >= 1 Then
                Dim DBCount As Integer = info.GetInt32("AlarmDBCount")
                SyncLock colDBs
                    For cc As Integer = 0 To DBCount - 1
                        Dim LinkedDB As ClassAlarmDB
                        ' Entry names "AlarmDB0", "AlarmDB1" and so on match those written by
                        ' GetObjectData. Each group is keyed by its own Name, so two saved groups
                        ' with the same name make Add throw and end the load at that point.
                        LinkedDB = CType(info.GetValue("AlarmDB" + cc.ToString("0"), GetType(ClassAlarmDB)), ClassAlarmDB)
                        colDBs.Add(LinkedDB.Name, LinkedDB)
                    Next

                    'See if we have to load with the Provider Numbers before version 22
                    Dim MustLoadWithProviderNumbersBefore22 As Boolean = ProviderNumbersBefore22.LoadingDefaultsFromBefore22
                    If Not MustLoadWithProviderNumbersBefore22 Then
                        For Each AlarmDB As ClassAlarmDB In colDBs.Values
                            If AlarmDB.SavedWithMongoDBNumberBefore22 Then
                                MustLoadWithProviderNumbersBefore22 = True
                                Exit For
                            End If
                        Next
                    End If
                    If MustLoadWithProviderNumbersBefore22 Then
                        For Each LinkedDB As ClassAlarmDB In colDBs.Values
                            ' When UseProviderNumberBefore22 returns True, the load is flagged and
                            ' the group's resulting provider is logged.
                            If LinkedDB.UseProviderNumberBefore22() Then
                                LoadedWithProviderNumbersBefore22 = True
                                If OASLogs.m_LogErrors Then
                                    OASLogs.LogError("ClassAlarmDBs: New: Alarm logging group " + LinkedDB.Name + " was saved before version 22; its database provider is read as " + LinkedDB.DBProvider.ToString + ".")
                                End If
                            End If
                        Next
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                ' Only the message is logged, so a failed load shows up only in the error log;
                ' callers get a normally constructed object.
                OASLogs.LogError("ClassAlarmDBs: New: Main Exception: " + ex.Message)
            End If
        End Try

        ' Placed after the Try so that a failed load still gets a running timer.
        ProcessValuesTimer.Change(100, 100)
    End Sub


    ''' <summary>
    ''' Writes the version and count, then each group under "AlarmDB" plus a zero-based index in
    ''' dictionary order. Exceptions are logged and swallowed, leaving a partial SerializationInfo.
    ''' The deserializing constructor then stops at the first missing entry.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer = 1
            info.AddValue("AlarmDBsVersionNumber", VersionNumber)
            info.AddValue("AlarmDBCount", colDBs.Count)
            SyncLock colDBs
                Dim ThisDB As ClassAlarmDB
                Dim ConnCount As Integer = 0
                Dim oenum As IEnumerator(Of KeyValuePair(Of String, Object)) = colDBs.GetEnumerator
                While oenum.MoveNext
                    ThisDB = CType(oenum.Current.Value(), ClassAlarmDB)
                    ' Groups are written with their declared type, so ClassAlarmDB handles its own
                    ' fields; the name is not written separately because the constructor reads it
                    ' back from the group.
                    info.AddValue("AlarmDB" + ConnCount.ToString("0"), ThisDB, GetType(ClassAlarmDB))
                    ConnCount += 1
                End While
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: GetObjectData: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

    Friend Function NumberOfAlarmLoggingGroups() As Integer
        Return colDBs.Count
    End Function
    ''' <summary>
    ''' Counts the parameter arrays still waiting in the two read queues that the history methods
    ''' fill. Requests already taken from the queues are not counted.
    ''' </summary>
    Friend Function NumberOfAlarmHistoryPending() As Integer
        Return ReadAlarmDBQueue_45.Count + ReadAlarmDBQueue_Local.Count
    End Function


    ''' <summary>
    ''' Adds a group under its Name and returns True. It returns False for an empty name, for a name
    ''' already in use (logged) or after a logged exception. The new group gets the current runtime
    ''' state, and when the runtime is active its network nodes are created and started at once,
    ''' using the same name parsing as the OPCSystemsRuntimeActive setter.
    ''' </summary>
    Public Function AddDB(ByRef localDB As ClassAlarmDB) As Boolean

        ' RemoveDB refuses an empty name as well, so a group added under one could not be removed
        ' by name.
        If localDB.Name = "" Then
            AddDB = False
            Exit Function
        End If

        Dim result As Boolean = True
        Try
            SyncLock colDBs
                ' Existing groups are never replaced. A second group with the same name is
                ' refused, and the first one keeps running.
                If Not (colDBs.ContainsKey(localDB.Name)) Then
                    colDBs.Add(localDB.Name, localDB)
                    ' The group is stored before its runtime state is set, so a tick that runs
                    ' right after this call already sees it in colDBs.
                    localDB.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                    If m_OPCSystemsRuntimeActive Then
                        Dim NotificationNetworkNode As String
                        Dim LinkedServerName As String
                        Dim LinkedServerConfig As String
                        Dim node As ClassAlarmDBNetworkNode
                        ' Unlike the setter, each new node is started as soon as it is created.
                        ' Nodes already in the dictionary are left as they are, even if stopped;
                        ' UpdateNetworkNodeSubscriptions starts them on a later tick when a
                        ' logging group uses them.
                        For Each NotificationNetworkNode In localDB.NetworkNodes
                            LinkedServerName = ""
                            LinkedServerConfig = ""
                            If NotificationNetworkNode.StartsWith("RemoteSCADAHosting.") Then
                                Dim RemNetworkNodeParts As String = NotificationNetworkNode.Remove(0, 19)
                                Dim IndexOfHost As Integer = RemNetworkNodeParts.IndexOf(".RemoteSCADAHost.")
                                If IndexOfHost < 1 Then
                                    Continue For
                                Else
                                    LinkedServerName = RemNetworkNodeParts.Remove(IndexOfHost)
                                    LinkedServerConfig = RemNetworkNodeParts.Remove(0, (IndexOfHost + 17))
                                End If
                            Else
                                LinkedServerName = NotificationNetworkNode
                                LinkedServerConfig = ""
                            End If
                            ' colDBs is already held here, so this keeps the group-then-node lock
                            ' order.
                            SyncLock colNetworkNodes
                                If Not (colNetworkNodes.ContainsKey(LinkedServerName + ".RemoteSCADAHost." + LinkedServerConfig)) Then
                                    node = New ClassAlarmDBNetworkNode(LinkedServerName, LinkedServerConfig)
                                    colNetworkNodes.Add(LinkedServerName + ".RemoteSCADAHost." + LinkedServerConfig, node)
                                    node.StartRuntime()
                                End If
                            End SyncLock
                        Next
                    End If
                Else
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("ClassAlarmDBs: AddDB: Logging Group Already Exists Name: " + localDB.Name)
                    End If
                    AddDB = False
                    ' Exit Function inside SyncLock still releases the lock, as leaving the block
                    ' by any path does.
                    Exit Function
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: AddDB: Error Adding Logging Group Name: " + localDB.Name + " Exception: " + ex.Message)
            End If
            result = False
        End Try

        AddDB = result
    End Function


    ''' <summary>
    ''' Removes one group. It stops the group with Shutdown, drops it from the dictionary, clears
    ''' its entries in the AlarmLog system error group, and queues its connection GUID to be turned
    ''' off on the matching route. Returns False for an empty or unknown name or after a logged
    ''' exception.
    ''' </summary>
    Public Function RemoveDB(ByVal DBName As String) As Boolean
        If OASLogs.m_LogTransactionsAlarmLog Then
            OASLogs.LogTransaction("ClassAlarmDBs: RemoveDB: Name: " + DBName)
        End If

        If DBName = "" Then
            RemoveDB = False
            Exit Function
        End If

        Dim result As Boolean = True
        Try
            SyncLock colDBs
                ' Exit Function here releases the group lock on the way out, so an unknown name
                ' leaves nothing locked.
                If Not (colDBs.ContainsKey(DBName)) Then
                    RemoveDB = False
                    Exit Function
                Else
                    Dim ThisDB As ClassAlarmDB = CType(colDBs(DBName), ClassAlarmDB)
                    ' The GUID is captured while the group is still in hand and used after it has
                    ' left the dictionary.
                    Dim ThisDBConnGUID As String = ThisDB.DBConnInstanceGUID
                    ThisDB.Shutdown()
                    colDBs.Remove(DBName)
                    ' Errors are cleared by group name, so a group later added under the same name
                    ' starts with no old errors in that group.
                    OASLogs.ClearSystemErrorGroup("AlarmLog", DBName)
                    ' And binds tighter than Or, so this reads (Oracle And the shared Oracle flag)
                    ' Or MongoDB Or ... Or Redshift, the same _45 set used by
                    ' GetAlarmDBConnParameters and ProcessValues. Oracle with the flag off falls
                    ' to the last Else and is queued on the _Local route, together with every
                    ' provider not listed, such as mySQL and SQL Server.
                    If ThisDB.DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB _
                            Or ThisDB.DBProvider = DBProviderTypes.MongoDB _
                            Or ThisDB.DBProvider = DBProviderTypes.Cassandra _
                            Or ThisDB.DBProvider = DBProviderTypes.PostgreSQL _
                            Or ThisDB.DBProvider = DBProviderTypes.MariaDB _
                            Or ThisDB.DBProvider = DBProviderTypes.SQLite _
                            Or ThisDB.DBProvider = DBProviderTypes.InfluxDB _
                            Or ThisDB.DBProvider = DBProviderTypes.Firebase _
                            Or ThisDB.DBProvider = DBProviderTypes.Redshift Then
                        ' The dictionary works as a set of GUIDs, with key and value the same. The
                        ' ContainsKey test makes a second removal of the same connection harmless,
                        ' and the flag is raised only after the GUID is in place.
                        SyncLock AlarmDBConnsTurnOff_45
                            If Not (AlarmDBConnsTurnOff_45.ContainsKey(ThisDBConnGUID)) Then
                                AlarmDBConnsTurnOff_45.Add(ThisDBConnGUID, ThisDBConnGUID)
                            End If
                        End SyncLock
                        ThereIsAAlarmDBConnToTurnOff_45 = True
                    ElseIf ThisDB.DBProvider = DBProviderTypes.MSAccess _
                            Or ThisDB.DBProvider = DBProviderTypes.ODBC Then
                        'nothing to do for MS Access
                    Else
                        ' Same set handling for the _Local route. MS Access and ODBC groups queue
                        ' nothing at all.
                        SyncLock AlarmDBConnsTurnOff_Local
                            If Not (AlarmDBConnsTurnOff_Local.ContainsKey(ThisDBConnGUID)) Then
                                AlarmDBConnsTurnOff_Local.Add(ThisDBConnGUID, ThisDBConnGUID)
                            End If
                        End SyncLock
                        ThereIsAAlarmDBConnToTurnOff_Local = True
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: RemoveDB: Error Removing Logging Group Name: " + DBName)
            End If
            result = False
        End Try

        RemoveDB = result
    End Function
    ''' <summary>
    ''' Renames a group by shutting it down, changing its Name, starting it again and moving it to
    ''' the new key. An unknown old name makes the indexer throw, which is logged and ends the call
    ''' with nothing changed. If the new name belongs to another group, the error is logged and the
    ''' group is restarted under its old name. Renaming to the same name still restarts the group.
    ''' </summary>
    Public Sub ChangeDBName(OldDBName As String, NewDBName As String)
        Try
            SyncLock colDBs
                Dim ThisDB As ClassAlarmDB
                Try
                    ' The Dictionary indexer throws KeyNotFoundException for a missing key, which
                    ' the Catch below turns into a logged early exit. The Nothing test covers a
                    ' key stored with a Nothing value.
                    ThisDB = CType(colDBs(OldDBName), ClassAlarmDB)
                    If ThisDB Is Nothing Then
                        Exit Sub
                    End If
                Catch ex As Exception
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("ClassAlarmDBs: ChangeDBName: Error: OldName: " + OldDBName + " NewName: " + NewDBName + " Exception: " + ex.Message)
                    End If
                    Exit Sub
                End Try
                ' The NewDBName <> OldDBName test keeps a same-name rename from being reported as
                ' a clash with itself.
                If NewDBName <> OldDBName AndAlso colDBs.ContainsKey(NewDBName) Then
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("ClassAlarmDBs: ChangeDBName: Error: OldName: " + OldDBName + " NewName: " + NewDBName + " Exception: Logging Group Already Exists")
                    End If
                    ' The group keeps its old name and is restarted under it.
                    NewDBName = OldDBName
                End If
                ' Shutdown and StartUp run while colDBs is held, so timer ticks and other callers
                ' wait until the restart has finished.
                ThisDB.Shutdown()
                ' Name has to change before the dictionary move, because GetDBNames and the
                ' deserializing constructor take names from the group itself rather than from the
                ' keys.
                ThisDB.Name = NewDBName
                ThisDB.StartUp()
                Try
                    ' Remove and Add run under the same lock, so no other thread sees the group
                    ' missing or under two names. When the name is unchanged, the same key is
                    ' removed and added back.
                    colDBs.Remove(OldDBName)
                Catch ex As Exception
                End Try
                Try
                    colDBs.Add(NewDBName, ThisDB)
                Catch ex As Exception
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("ClassAlarmDBs: ChangeDBName: Error: OldName: " + OldDBName + " NewName: " + NewDBName + " Exception: " + ex.Message)
                    End If
                End Try
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: ChangeDBName: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes several groups under one hold of the group lock, with shutdown and turn-off queuing
    ''' like RemoveDB; unlike RemoveDB it does not call ClearSystemErrorGroup. Unknown names and
    ''' per-group exceptions are logged and make the result False, but the remaining names are still
    ''' processed. An empty array returns False at once, and a Nothing array fails in GetLength and
    ''' also returns False.
    ''' </summary>
    Public Function RemoveDBs(ByVal DBNames() As String) As Boolean
        Try
            If DBNames.GetLength(0) < 1 Then
                RemoveDBs = False
                Exit Function
            End If
            Dim DBName As String
            Dim result As Boolean = True
            SyncLock colDBs
                Dim ConnGUID As String
                Dim ThisDB As ClassAlarmDB
                For Each DBName In DBNames
                    ' A name listed twice is removed the first time and reported missing the
                    ' second, so {"A", "A"} returns False even though "A" was removed.
                    If Not (colDBs.ContainsKey(DBName)) Then
                        If OASLogs.m_LogErrors Then
                            OASLogs.LogError("ClassAlarmDBs: RemoveDBs: Error Removing Name: " + DBName)
                        End If
                        result = False
                    Else
                        ' Each name has its own Try, so one group failing Shutdown does not stop
                        ' the rest of the list from being removed.
                        Try
                            ThisDB = CType(colDBs(DBName), ClassAlarmDB)
                            ConnGUID = ThisDB.DBConnInstanceGUID
                            ThisDB.Shutdown()
                            colDBs.Remove(DBName)
                            ' Same grouping as in RemoveDB: And binds before Or, so only Oracle
                            ' depends on the shared Oracle flag.
                            If ThisDB.DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB _
                            Or ThisDB.DBProvider = DBProviderTypes.MongoDB _
                            Or ThisDB.DBProvider = DBProviderTypes.Cassandra _
                            Or ThisDB.DBProvider = DBProviderTypes.PostgreSQL _
                            Or ThisDB.DBProvider = DBProviderTypes.MariaDB _
                            Or ThisDB.DBProvider = DBProviderTypes.SQLite _
                            Or ThisDB.DBProvider = DBProviderTypes.InfluxDB _
                            Or ThisDB.DBProvider = DBProviderTypes.Firebase _
                            Or ThisDB.DBProvider = DBProviderTypes.Redshift Then
                                SyncLock AlarmDBConnsTurnOff_45
                                    If Not (AlarmDBConnsTurnOff_45.ContainsKey(ConnGUID)) Then
                                        AlarmDBConnsTurnOff_45.Add(ConnGUID, ConnGUID)
                                    End If
                                End SyncLock
                                ThereIsAAlarmDBConnToTurnOff_45 = True
                            ElseIf ThisDB.DBProvider = DBProviderTypes.MSAccess _
                                    Or ThisDB.DBProvider = DBProviderTypes.ODBC Then
                                'nothing to do for MS Access
                            Else
                                SyncLock AlarmDBConnsTurnOff_Local
                                    If Not (AlarmDBConnsTurnOff_Local.ContainsKey(ConnGUID)) Then
                                        AlarmDBConnsTurnOff_Local.Add(ConnGUID, ConnGUID)
                                    End If
                                End SyncLock
                                ThereIsAAlarmDBConnToTurnOff_Local = True
                            End If
                        Catch ex As Exception
                            If OASLogs.m_LogErrors Then
                                OASLogs.LogError("ClassAlarmDBs: RemoveDBs: Error Removing Name: " + DBName + " Exception: " + ex.Message)
                            End If
                            result = False
                        End Try
                    End If
                Next
            End SyncLock
            ' True only when every listed name was found and removed without an exception.
            RemoveDBs = result
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: RemoveDBs: Main Exception: " + ex.Message)
            End If
            RemoveDBs = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the live dictionary, not a copy. A caller that enumerates it while the timer runs
    ''' needs to SyncLock on it as this class does; otherwise enumeration throws when a group is
    ''' added or removed meanwhile.
    ''' </summary>
    Public Function GetDBs() As Collections.Generic.Dictionary(Of String, Object)
        GetDBs = colDBs
    End Function


    ''' <summary>
    ''' Reads without the lock, and throws KeyNotFoundException for an unknown name, as the
    ''' Dictionary indexer does.
    ''' </summary>
    Public Function GetDB(ByVal DBName As String) As ClassAlarmDB
        GetDB = CType(colDBs(DBName), ClassAlarmDB)
    End Function

    ''' <summary>
    ''' Returns the group names sorted with the default string comparison. With no groups, the array
    ''' declared with upper bound -1 has zero elements. The sorting is what makes the history
    ''' methods pick the first group by name when several share one connection.
    ''' </summary>
    Public Function GetDBNames() As String()
        Dim OSortedList As New List(Of Object)
        SyncLock colDBs
            Dim enumLinkedDB As IEnumerator(Of KeyValuePair(Of String, Object)) = colDBs.GetEnumerator
            While enumLinkedDB.MoveNext
                ' Names come from each group's Name property, which ChangeDBName keeps equal to
                ' its key.
                Dim LinkedDB As ClassAlarmDB = CType(enumLinkedDB.Current.Value(), ClassAlarmDB)
                OSortedList.Add(LinkedDB.Name)
            End While
        End SyncLock
        Dim stringarray(OSortedList.Count - 1) As String
        If OSortedList.Count > 0 Then
            OSortedList.Sort()
            OSortedList.CopyTo(stringarray, 0)
        End If
        Return stringarray
    End Function


    ''' <summary>
    ''' Queues one filtered history read per distinct database connection. A first pass keeps, for
    ''' each connection key, only the first valid group in sorted name order. A second pass builds a
    ''' 52-slot parameter array for each kept group, puts it on the _45 or _Local read queue, and
    ''' raises that route's to-be-sent and pending-back flags. MS Access and ODBC groups get no
    ''' request. A failure for one group is logged and the others still go ahead.
    ''' </summary>
    Public Sub HistoryAlarmDataUseFilters(AlarmInstanceGUID As String, StartDateTime As Date, EndDateTime As Date, HistoryMatchingIndex As Integer, VersionNumber As Integer, FilterAlarmGroups As String(), FilterMinPriority As Integer, FilterMaxPriority As Integer, FilterAlarmTypes As String(), FilterIncludeActive As Boolean, FilterIncludeActiveAcked As Boolean, FilterIncludeNotActive As Boolean, FilterIncludeNotActiveAcked As Boolean, FromWebAlarm As Boolean)
        Try
            Dim ADBName As String
            Dim ALinkedDB As ClassAlarmDB = Nothing
            Dim ObjDBNames() As String = GetDBNames()
            Dim AModifiedAlarmLoggingInstanceGUID As String
            Dim ok As Boolean
            ' Maps connection key to the group name chosen for it; only the values are used after
            ' the first pass.
            Dim DBParametersSet As New Collections.Generic.Dictionary(Of String, Object)
            For Each ADBName In ObjDBNames
                AModifiedAlarmLoggingInstanceGUID = AlarmInstanceGUID + ADBName
                ok = True
                ' The first pass reads colDBs without its lock. The second pass checks ContainsKey
                ' again under the lock, because a group can be removed or renamed between the two
                ' passes.
                If colDBs.ContainsKey(ADBName) Then
                    ALinkedDB = Nothing
                    If colDBs.ContainsKey(ADBName) Then
                        ALinkedDB = CType(colDBs(ADBName), ClassAlarmDB)
                    End If
                    If Not (ALinkedDB Is Nothing) Then
                        'check it has all the information needed
                        If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                            If ALinkedDB.DBServerName = "" Then
                                ok = False
                            End If
                        End If
                        If ok Then
                            If ALinkedDB.DatabaseName = "" Then
                                If ALinkedDB.DBProvider <> DBProviderTypes.Firebase Then
                                    ' OrElse lets an InfluxDB group through only at version V2.
                                    ' For InfluxDB at V2 both sides are False and ok stays True;
                                    ' for any other provider the left side is True and ok becomes
                                    ' False.
                                    If ALinkedDB.DBProvider <> DBProviderTypes.InfluxDB OrElse ALinkedDB.InfluxDBVersion <> ClassOASProperties.VersionTypes.V2 Then
                                        ok = False
                                    End If
                                End If
                            End If
                        End If
                        If ok Then
                            If ALinkedDB.TableName = "" Then
                                ok = False
                            End If
                        End If
                        If ok Then
                            ' Both branches build the same key; the Count < 1 case just adds
                            ' without checking. The key joins provider, server (for the three
                            ' server-based providers), database, table, authentication mode, user
                            ' name and password, so groups that point at the same table with the
                            ' same credentials count as one. For groups "Alpha" and "Beta" with
                            ' equal settings, only "Alpha" is kept, since names arrive sorted and
                            ' the first stays.
                            If DBParametersSet.Count < 1 Then
                                If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                                    ' The server-based key has "Server_" right after the provider
                                    ' name without a separating underscore, so it never equals the
                                    ' other key form, which has no server part at all.
                                    DBParametersSet.Add("Provider_" + ALinkedDB.DBProvider.ToString + "Server_" + ALinkedDB.DBServerName + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword, ADBName)
                                Else
                                    DBParametersSet.Add("Provider_" + ALinkedDB.DBProvider.ToString + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword, ADBName)
                                End If
                            Else
                                Dim tmpKey As String
                                If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                        Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                        Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                                    tmpKey = "Provider_" + ALinkedDB.DBProvider.ToString + "Server_" + ALinkedDB.DBServerName + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword
                                Else
                                    tmpKey = "Provider_" + ALinkedDB.DBProvider.ToString + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword
                                End If
                                ' Later groups with a key already present are dropped, so their
                                ' own log settings, CSV paths and ports play no part in the
                                ' request.
                                If Not (DBParametersSet.ContainsKey(tmpKey)) Then
                                    DBParametersSet.Add(tmpKey, ADBName)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The kept group names replace the full name list. With no valid group this gives a
            ' zero-length array and nothing is queued.
            ReDim ObjDBNames(DBParametersSet.Count - 1)
            If DBParametersSet.Count > 0 Then
                ' CopyTo copies the kept names in the dictionary's value order.
                DBParametersSet.Values.CopyTo(ObjDBNames, 0)
            End If

            For Each ADBName In ObjDBNames
                AModifiedAlarmLoggingInstanceGUID = AlarmInstanceGUID + ADBName
                ' Taking colDBs again inside the outer SyncLock on the same object is allowed,
                ' because Monitor locks are reentrant.
                SyncLock colDBs
                    If colDBs.ContainsKey(ADBName) Then
                        Try
                            SyncLock colDBs
                                ALinkedDB = CType(colDBs(ADBName), ClassAlarmDB)
                            End SyncLock
                        Catch ex As Exception
                        End Try
                        If Not (ALinkedDB Is Nothing) Then
                            Try

                                ' Slots are filled by position, and HistoryAlarmData fills the
                                ' same positions, so a slot added or moved here has to change
                                ' there too. Slot 2 is AlarmInstanceGUID followed by the group
                                ' name, so "abc" and "Tank" give "abcTank". Slots 19 to 26 carry
                                ' the filters, and slot 27 is True.
                                Dim ValueArray(51) As Object
                                ValueArray(0) = 4
                                ValueArray(1) = 1
                                ValueArray(2) = AModifiedAlarmLoggingInstanceGUID
                                ValueArray(3) = AlarmInstanceGUID
                                ' True only when LogToCSV is set and LogToDB is not. Slots 5 and 6
                                ' carry that CSV path and file name.
                                ValueArray(4) = Not (ALinkedDB.LogToDB) And ALinkedDB.LogToCSV
                                ValueArray(5) = ALinkedDB.PathForCSVFileName
                                ValueArray(6) = ALinkedDB.CSVFileName
                                ValueArray(7) = ALinkedDB.LogToDB
                                ' The provider goes in as its Integer value, so the enum numbering
                                ' is part of what is sent.
                                ValueArray(8) = CInt(ALinkedDB.DBProvider)
                                ValueArray(9) = ALinkedDB.DBServerName
                                ValueArray(10) = ALinkedDB.DatabaseName
                                ValueArray(11) = ALinkedDB.TableName
                                ValueArray(12) = ALinkedDB.UseWinNTAuthentication
                                ValueArray(13) = ALinkedDB.DBUserName
                                ValueArray(14) = ALinkedDB.DBPassword
                                ValueArray(15) = HistoryMatchingIndex
                                ' Both bounds are formatted with OASDataLog.SQLDateFormat and sent
                                ' as text, so the format string decides how the range is written.
                                ValueArray(16) = StartDateTime.ToString(OASDataLog.SQLDateFormat)
                                ValueArray(17) = EndDateTime.ToString(OASDataLog.SQLDateFormat)
                                ValueArray(18) = VersionNumber
                                ' The filter arrays go in as they are; a Nothing filter array is
                                ' sent as Nothing.
                                ValueArray(19) = FilterAlarmGroups
                                ValueArray(20) = FilterMinPriority
                                ValueArray(21) = FilterMaxPriority
                                ValueArray(22) = FilterAlarmTypes
                                ValueArray(23) = FilterIncludeActive
                                ValueArray(24) = FilterIncludeActiveAcked
                                ValueArray(25) = FilterIncludeNotActive
                                ValueArray(26) = FilterIncludeNotActiveAcked
                                ValueArray(27) = True
                                ValueArray(28) = ALinkedDB.MongoDBPort
                                ValueArray(29) = ALinkedDB.CassandraPort
                                ValueArray(30) = ALinkedDB.PostgreSQLPort
                                ' Slots 28 to 30 always carry the MongoDB, Cassandra and
                                ' PostgreSQL ports, while slot 31 holds the port of the group's
                                ' own provider. Providers not listed in the Select, such as SQLite
                                ' and Firebase, send 0.
                                Dim DBPort As Integer = 0
                                Select Case ALinkedDB.DBProvider
                                    Case DBProviderTypes.Cassandra
                                        DBPort = ALinkedDB.CassandraPort
                                    Case DBProviderTypes.MongoDB
                                        DBPort = ALinkedDB.MongoDBPort
                                    Case DBProviderTypes.mySQL
                                        DBPort = ALinkedDB.mySQLPort
                                    Case DBProviderTypes.Oracle
                                        DBPort = ALinkedDB.OraclePort
                                    Case DBProviderTypes.PostgreSQL
                                        DBPort = ALinkedDB.PostgreSQLPort
                                    Case DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE
                                        DBPort = ALinkedDB.SQLServerPort
                                    Case DBProviderTypes.MariaDB
                                        DBPort = ALinkedDB.MariaDBPort
                                    Case DBProviderTypes.InfluxDB
                                        DBPort = ALinkedDB.InfluxDBPort
                                    Case DBProviderTypes.Redshift
                                        DBPort = ALinkedDB.RedshiftPort
                                End Select
                                ValueArray(31) = DBPort
                                ' Web alarm requests are capped at MaxWebAlarmRecords and get the
                                ' group's WebHistoryTimeOffset. All others use Integer.MaxValue as
                                ' the cap and an offset of 0.
                                If FromWebAlarm Then
                                    ValueArray(32) = MaxWebAlarmRecords
                                Else
                                    ValueArray(32) = Integer.MaxValue
                                End If
                                If FromWebAlarm Then
                                    ValueArray(33) = ALinkedDB.WebHistoryTimeOffset
                                Else
                                    ValueArray(33) = 0
                                End If
                                ' Slots 34 to 51 pass every provider's optional settings
                                ' regardless of which provider the group uses, so the layout is
                                ' the same for all providers.
                                ValueArray(34) = ALinkedDB.OracleUseTNSNamesFile
                                ValueArray(35) = ALinkedDB.OracleTNSNamesFolder
                                ValueArray(36) = ALinkedDB.MongoDBSrv
                                ValueArray(37) = ALinkedDB.EnableSSL
                                ValueArray(38) = ALinkedDB.SSLCertificate
                                ValueArray(39) = ALinkedDB.SSLKey
                                ValueArray(40) = CInt(ALinkedDB.MySQLSSLMode)
                                ValueArray(41) = ALinkedDB.TrustServerCertificate
                                ValueArray(42) = ALinkedDB.InfluxDBVersion.ToString()
                                ValueArray(43) = ALinkedDB.InfluxDBUrl
                                ValueArray(44) = ALinkedDB.InfluxDBToken
                                ValueArray(45) = ALinkedDB.InfluxDBBucket
                                ValueArray(46) = ALinkedDB.InfluxDBOrg
                                ValueArray(47) = ALinkedDB.Url
                                ValueArray(48) = ALinkedDB.SecretKey
                                ValueArray(49) = ALinkedDB.Cluster
                                ValueArray(50) = ALinkedDB.AccessKey
                                ValueArray(51) = ALinkedDB.AmazonRegion

                                ' Read routing tests this class's UseOracle45Routines_ReadAlarmDB,
                                ' while writes test OASAlarmLog.UseOracle45Routines_AlarmDB. When
                                ' the two flags differ, an Oracle group's reads and writes go to
                                ' different routes.
                                If ALinkedDB.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_ReadAlarmDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.MongoDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Cassandra _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.PostgreSQL _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.MariaDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.SQLite _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.InfluxDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Firebase _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Redshift Then
                                    ' The array is queued before the flags are raised, so anything
                                    ' that acts on the flags finds the request already in the
                                    ' queue.
                                    ReadAlarmDBQueue_45.Enqueue(ValueArray)
                                    ReadAlarmDBToBeSent_45 = True
                                    ReadAlarmDBPendingBack_45 = True
                                ElseIf ALinkedDB.DBProvider = DBProviderTypes.MSAccess _
                                            Or ALinkedDB.DBProvider = DBProviderTypes.ODBC Then
                                    'nothing for MS Access
                                Else
                                    ' Everything not on the _45 list and not MS Access or ODBC
                                    ' lands here, including Oracle when the read flag is off.
                                    ReadAlarmDBQueue_Local.Enqueue(ValueArray)
                                    ReadAlarmDBToBeSent_Local = True
                                    ReadAlarmDBPendingBack_Local = True
                                End If
                            Catch ex As Exception
                                If OASLogs.m_LogErrors Then
                                    OASLogs.LogError("ClassAlarmDBs: HistoryAlarmData: Error: AlarmInstanceGUID: " + AlarmInstanceGUID + " Exception: " + ex.Message)
                                End If
                            End Try
                        End If
                    End If
                End SyncLock
            Next
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: HistoryAlarmData: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub
    'Read alarm DB
    Public Sub HistoryAlarmData(ByVal AlarmInstanceGUID As String, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal HistoryMatchingIndex As Integer, ByVal VersionNumber As Integer, FromWebAlarm As Boolean)
        ' Same two-pass flow as HistoryAlarmDataUseFilters, without filters: groups are validated,
        ' one group per distinct connection key is kept, and a 52-slot array goes to the _45 or
        ' _Local read queue. Slots 19 to 26 stay Nothing and slot 27 is False; every other slot is
        ' filled the same way as in the filtered form.
        Try
            Dim ADBName As String
            Dim ALinkedDB As ClassAlarmDB = Nothing
            Dim ObjDBNames() As String = GetDBNames()
            Dim AModifiedAlarmLoggingInstanceGUID As String
            Dim ok As Boolean
            Dim DBParametersSet As New Collections.Generic.Dictionary(Of String, Object)
            For Each ADBName In ObjDBNames
                AModifiedAlarmLoggingInstanceGUID = AlarmInstanceGUID + ADBName
                ok = True
                ' Same validation and connection-key deduplication as the filtered form, so the
                ' same group is chosen for a given set of connections.
                If colDBs.ContainsKey(ADBName) Then
                    ALinkedDB = Nothing
                    If colDBs.ContainsKey(ADBName) Then
                        ALinkedDB = CType(colDBs(ADBName), ClassAlarmDB)
                    End If
                    If Not (ALinkedDB Is Nothing) Then
                        'check it has all the information needed
                        If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                            If ALinkedDB.DBServerName = "" Then
                                ok = False
                            End If
                        End If
                        If ok Then
                            If ALinkedDB.DatabaseName = "" Then
                                If ALinkedDB.DBProvider <> DBProviderTypes.Firebase Then
                                    If ALinkedDB.DBProvider <> DBProviderTypes.InfluxDB OrElse ALinkedDB.InfluxDBVersion <> ClassOASProperties.VersionTypes.V2 Then
                                        ok = False
                                    End If
                                End If
                            End If
                        End If
                        If ok Then
                            If ALinkedDB.TableName = "" Then
                                ok = False
                            End If
                        End If
                        ' The key includes the password, so two groups on one table with different
                        ' credentials each get their own request.
                        If ok Then
                            If DBParametersSet.Count < 1 Then
                                If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                                    DBParametersSet.Add("Provider_" + ALinkedDB.DBProvider.ToString + "Server_" + ALinkedDB.DBServerName + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword, ADBName)
                                Else
                                    DBParametersSet.Add("Provider_" + ALinkedDB.DBProvider.ToString + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword, ADBName)
                                End If
                            Else
                                Dim tmpKey As String
                                If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                        Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                        Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                                    tmpKey = "Provider_" + ALinkedDB.DBProvider.ToString + "Server_" + ALinkedDB.DBServerName + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword
                                Else
                                    tmpKey = "Provider_" + ALinkedDB.DBProvider.ToString + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword
                                End If
                                If Not (DBParametersSet.ContainsKey(tmpKey)) Then
                                    DBParametersSet.Add(tmpKey, ADBName)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' With no valid group the array is empty and the loop below does nothing, so no
            ' request is queued.
            ReDim ObjDBNames(DBParametersSet.Count - 1)
            If DBParametersSet.Count > 0 Then
                DBParametersSet.Values.CopyTo(ObjDBNames, 0)
            End If

            For Each ADBName In ObjDBNames
                AModifiedAlarmLoggingInstanceGUID = AlarmInstanceGUID + ADBName
                ' The group is looked up again under the lock, since it may have been removed
                ' after the first pass.
                SyncLock colDBs
                    If colDBs.ContainsKey(ADBName) Then
                        Try
                            SyncLock colDBs
                                ALinkedDB = CType(colDBs(ADBName), ClassAlarmDB)
                            End SyncLock
                        Catch ex As Exception
                        End Try
                        If Not (ALinkedDB Is Nothing) Then
                            Try

                                ' Slots 0 to 18 and 27 to 51 have to stay aligned with
                                ' HistoryAlarmDataUseFilters.
                                Dim ValueArray(51) As Object
                                ValueArray(0) = 4
                                ValueArray(1) = 1
                                ValueArray(2) = AModifiedAlarmLoggingInstanceGUID
                                ValueArray(3) = AlarmInstanceGUID
                                ValueArray(4) = Not (ALinkedDB.LogToDB) And ALinkedDB.LogToCSV
                                ValueArray(5) = ALinkedDB.PathForCSVFileName
                                ValueArray(6) = ALinkedDB.CSVFileName
                                ValueArray(7) = ALinkedDB.LogToDB
                                ValueArray(8) = CInt(ALinkedDB.DBProvider)
                                ValueArray(9) = ALinkedDB.DBServerName
                                ValueArray(10) = ALinkedDB.DatabaseName
                                ValueArray(11) = ALinkedDB.TableName
                                ValueArray(12) = ALinkedDB.UseWinNTAuthentication
                                ValueArray(13) = ALinkedDB.DBUserName
                                ValueArray(14) = ALinkedDB.DBPassword
                                ValueArray(15) = HistoryMatchingIndex
                                ValueArray(16) = StartDateTime.ToString(OASDataLog.SQLDateFormat)
                                ValueArray(17) = EndDateTime.ToString(OASDataLog.SQLDateFormat)
                                ValueArray(18) = VersionNumber
                                ' False here, where the filtered form writes True. Slots 19 to 26
                                ' are left Nothing.
                                ValueArray(27) = False
                                ValueArray(28) = ALinkedDB.MongoDBPort
                                ValueArray(29) = ALinkedDB.CassandraPort
                                ValueArray(30) = ALinkedDB.PostgreSQLPort
                                Dim DBPort As Integer = 0
                                Select Case ALinkedDB.DBProvider
                                    Case DBProviderTypes.Cassandra
                                        DBPort = ALinkedDB.CassandraPort
                                    Case DBProviderTypes.MongoDB
                                        DBPort = ALinkedDB.MongoDBPort
                                    Case DBProviderTypes.mySQL
                                        DBPort = ALinkedDB.mySQLPort
                                    Case DBProviderTypes.Oracle
                                        DBPort = ALinkedDB.OraclePort
                                    Case DBProviderTypes.PostgreSQL
                                        DBPort = ALinkedDB.PostgreSQLPort
                                    Case DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE
                                        DBPort = ALinkedDB.SQLServerPort
                                    Case DBProviderTypes.MariaDB
                                        DBPort = ALinkedDB.MariaDBPort
                                    Case DBProviderTypes.InfluxDB
                                        DBPort = ALinkedDB.InfluxDBPort
                                    Case DBProviderTypes.Redshift
                                        DBPort = ALinkedDB.RedshiftPort
                                End Select
                                ValueArray(31) = DBPort
                                ' Same web cap and offset rule as the filtered form.
                                If FromWebAlarm Then
                                    ValueArray(32) = MaxWebAlarmRecords
                                Else
                                    ValueArray(32) = Integer.MaxValue
                                End If
                                If FromWebAlarm Then
                                    ValueArray(33) = ALinkedDB.WebHistoryTimeOffset
                                Else
                                    ValueArray(33) = 0
                                End If
                                ValueArray(34) = ALinkedDB.OracleUseTNSNamesFile
                                ValueArray(35) = ALinkedDB.OracleTNSNamesFolder
                                ValueArray(36) = ALinkedDB.MongoDBSrv
                                ValueArray(37) = ALinkedDB.EnableSSL
                                ValueArray(38) = ALinkedDB.SSLCertificate
                                ValueArray(39) = ALinkedDB.SSLKey
                                ValueArray(40) = CInt(ALinkedDB.MySQLSSLMode)
                                ValueArray(41) = ALinkedDB.TrustServerCertificate
                                ValueArray(42) = ALinkedDB.InfluxDBVersion.ToString()
                                ValueArray(43) = ALinkedDB.InfluxDBUrl
                                ValueArray(44) = ALinkedDB.InfluxDBToken
                                ValueArray(45) = ALinkedDB.InfluxDBBucket
                                ValueArray(46) = ALinkedDB.InfluxDBOrg
                                ValueArray(47) = ALinkedDB.Url
                                ValueArray(48) = ALinkedDB.SecretKey
                                ValueArray(49) = ALinkedDB.Cluster
                                ValueArray(50) = ALinkedDB.AccessKey
                                ValueArray(51) = ALinkedDB.AmazonRegion

                                ' Same routing test as the other history methods. MS Access and
                                ' ODBC groups are skipped.
                                If ALinkedDB.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_ReadAlarmDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.MongoDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Cassandra _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.PostgreSQL _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.MariaDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.SQLite _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.InfluxDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Firebase _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Redshift Then
                                    ReadAlarmDBQueue_45.Enqueue(ValueArray)
                                    ReadAlarmDBToBeSent_45 = True
                                    ReadAlarmDBPendingBack_45 = True
                                ElseIf ALinkedDB.DBProvider = DBProviderTypes.MSAccess _
                                            Or ALinkedDB.DBProvider = DBProviderTypes.ODBC Then
                                    'nothing for MS Access
                                Else
                                    ReadAlarmDBQueue_Local.Enqueue(ValueArray)
                                    ReadAlarmDBToBeSent_Local = True
                                    ReadAlarmDBPendingBack_Local = True
                                End If
                            Catch ex As Exception
                                If OASLogs.m_LogErrors Then
                                    OASLogs.LogError("ClassAlarmDBs: HistoryAlarmData: Error: AlarmInstanceGUID: " + AlarmInstanceGUID + " Exception: " + ex.Message)
                                End If
                            End Try
                        End If
                    End If
                End SyncLock
            Next
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: HistoryAlarmData: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Like HistoryAlarmData but carries a caller-supplied QueryString instead of a time range and
    ''' filters, in a 42-slot array whose slot 1 holds 2 instead of 1. Validation, deduplication and
    ''' routing are the same, so only one group per connection key gets the query.
    ''' </summary>
    Public Sub HistoryAlarmDataWithCustomFields(ByVal AlarmInstanceGUID As String, ByVal QueryString As String, ByVal HistoryMatchingIndex As Integer, ByVal VersionNumber As Integer, FromWebAlarm As Boolean)
        Try
            Dim ADBName As String
            Dim ALinkedDB As ClassAlarmDB = Nothing
            Dim ObjDBNames() As String = GetDBNames()
            Dim AModifiedAlarmLoggingInstanceGUID As String
            Dim ok As Boolean
            Dim DBParametersSet As New Collections.Generic.Dictionary(Of String, Object)
            For Each ADBName In ObjDBNames
                AModifiedAlarmLoggingInstanceGUID = AlarmInstanceGUID + ADBName
                ok = True
                If colDBs.ContainsKey(ADBName) Then
                    ALinkedDB = Nothing
                    If colDBs.ContainsKey(ADBName) Then
                        ALinkedDB = CType(colDBs(ADBName), ClassAlarmDB)
                    End If
                    If Not (ALinkedDB Is Nothing) Then
                        'check it has all the information needed
                        If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                            If ALinkedDB.DBServerName = "" Then
                                ok = False
                            End If
                        End If
                        If ok Then
                            If ALinkedDB.DatabaseName = "" Then
                                If ALinkedDB.DBProvider <> DBProviderTypes.Firebase Then
                                    If ALinkedDB.DBProvider <> DBProviderTypes.InfluxDB OrElse ALinkedDB.InfluxDBVersion <> ClassOASProperties.VersionTypes.V2 Then
                                        ok = False
                                    End If
                                End If
                            End If
                        End If
                        If ok Then
                            If ALinkedDB.TableName = "" Then
                                ok = False
                            End If
                        End If
                        ' Groups sharing a connection key share the query, so the query runs once
                        ' against that connection no matter how many groups point at it.
                        If ok Then
                            If DBParametersSet.Count < 1 Then
                                If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                                    DBParametersSet.Add("Provider_" + ALinkedDB.DBProvider.ToString + "Server_" + ALinkedDB.DBServerName + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword, ADBName)
                                Else
                                    DBParametersSet.Add("Provider_" + ALinkedDB.DBProvider.ToString + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword, ADBName)
                                End If
                            Else
                                Dim tmpKey As String
                                If ALinkedDB.DBProvider = DBProviderTypes.SQLServer _
                                        Or ALinkedDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                                        Or ALinkedDB.DBProvider = DBProviderTypes.mySQL Then
                                    tmpKey = "Provider_" + ALinkedDB.DBProvider.ToString + "Server_" + ALinkedDB.DBServerName + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword
                                Else
                                    tmpKey = "Provider_" + ALinkedDB.DBProvider.ToString + "_Database_" + ALinkedDB.DatabaseName + "_Table_" + ALinkedDB.TableName + "_Authentication_" + ALinkedDB.UseWinNTAuthentication.ToString + "_DBUserName_" + ALinkedDB.DBUserName + "_DBPassword_" + ALinkedDB.DBPassword
                                End If
                                If Not (DBParametersSet.ContainsKey(tmpKey)) Then
                                    DBParametersSet.Add(tmpKey, ADBName)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Only the chosen group names go forward to the second pass.
            ReDim ObjDBNames(DBParametersSet.Count - 1)
            If DBParametersSet.Count > 0 Then
                DBParametersSet.Values.CopyTo(ObjDBNames, 0)
            End If

            For Each ADBName In ObjDBNames
                AModifiedAlarmLoggingInstanceGUID = AlarmInstanceGUID + ADBName
                ' Same re-check under the lock as the other history methods.
                SyncLock colDBs
                    If colDBs.ContainsKey(ADBName) Then
                        Try
                            SyncLock colDBs
                                ALinkedDB = CType(colDBs(ADBName), ClassAlarmDB)
                            End SyncLock
                        Catch ex As Exception
                        End Try
                        If Not (ALinkedDB Is Nothing) Then
                            Try

                                ' The layout is shifted against the other history arrays:
                                ' QueryString sits at 16, VersionNumber at 17, the ports at 18 to
                                ' 21, the web cap and offset at 22 and 23, and the remaining
                                ' connection settings from 24 to 41. Slot 1 holds 2 here and 1 in
                                ' the other two forms.
                                Dim ValueArray(41) As Object
                                ValueArray(0) = 4
                                ValueArray(1) = 2
                                ValueArray(2) = AModifiedAlarmLoggingInstanceGUID
                                ValueArray(3) = AlarmInstanceGUID
                                ValueArray(4) = Not (ALinkedDB.LogToDB) And ALinkedDB.LogToCSV
                                ValueArray(5) = ALinkedDB.PathForCSVFileName
                                ValueArray(6) = ALinkedDB.CSVFileName
                                ValueArray(7) = ALinkedDB.LogToDB
                                ValueArray(8) = CInt(ALinkedDB.DBProvider)
                                ValueArray(9) = ALinkedDB.DBServerName
                                ValueArray(10) = ALinkedDB.DatabaseName
                                ValueArray(11) = ALinkedDB.TableName
                                ValueArray(12) = ALinkedDB.UseWinNTAuthentication
                                ValueArray(13) = ALinkedDB.DBUserName
                                ValueArray(14) = ALinkedDB.DBPassword
                                ValueArray(15) = HistoryMatchingIndex
                                ' The query text is passed on as given; nothing here checks or
                                ' changes it.
                                ValueArray(16) = QueryString
                                ValueArray(17) = VersionNumber
                                ValueArray(18) = ALinkedDB.MongoDBPort
                                ValueArray(19) = ALinkedDB.CassandraPort
                                ValueArray(20) = ALinkedDB.PostgreSQLPort
                                Dim DBPort As Integer = 0
                                Select Case ALinkedDB.DBProvider
                                    Case DBProviderTypes.Cassandra
                                        DBPort = ALinkedDB.CassandraPort
                                    Case DBProviderTypes.MongoDB
                                        DBPort = ALinkedDB.MongoDBPort
                                    Case DBProviderTypes.mySQL
                                        DBPort = ALinkedDB.mySQLPort
                                    Case DBProviderTypes.Oracle
                                        DBPort = ALinkedDB.OraclePort
                                    Case DBProviderTypes.PostgreSQL
                                        DBPort = ALinkedDB.PostgreSQLPort
                                    Case DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE
                                        DBPort = ALinkedDB.SQLServerPort
                                    Case DBProviderTypes.MariaDB
                                        DBPort = ALinkedDB.MariaDBPort
                                    Case DBProviderTypes.InfluxDB
                                        DBPort = ALinkedDB.InfluxDBPort
                                    Case DBProviderTypes.Redshift
                                        DBPort = ALinkedDB.RedshiftPort
                                End Select
                                ' Slot 21 holds the provider's own port, chosen by the same Select
                                ' as in the other history methods.
                                ValueArray(21) = DBPort
                                If FromWebAlarm Then
                                    ValueArray(22) = MaxWebAlarmRecords
                                Else
                                    ValueArray(22) = Integer.MaxValue
                                End If
                                If FromWebAlarm Then
                                    ValueArray(23) = ALinkedDB.WebHistoryTimeOffset
                                Else
                                    ValueArray(23) = 0
                                End If
                                ValueArray(24) = ALinkedDB.OracleUseTNSNamesFile
                                ValueArray(25) = ALinkedDB.OracleTNSNamesFolder
                                ValueArray(26) = ALinkedDB.MongoDBSrv
                                ValueArray(27) = ALinkedDB.EnableSSL
                                ValueArray(28) = ALinkedDB.SSLCertificate
                                ValueArray(29) = ALinkedDB.SSLKey
                                ValueArray(30) = CInt(ALinkedDB.MySQLSSLMode)
                                ValueArray(31) = ALinkedDB.TrustServerCertificate
                                ValueArray(32) = ALinkedDB.InfluxDBVersion.ToString()
                                ValueArray(33) = ALinkedDB.InfluxDBUrl
                                ValueArray(34) = ALinkedDB.InfluxDBToken
                                ValueArray(35) = ALinkedDB.InfluxDBBucket
                                ValueArray(36) = ALinkedDB.InfluxDBOrg
                                ValueArray(37) = ALinkedDB.Url
                                ValueArray(38) = ALinkedDB.SecretKey
                                ValueArray(39) = ALinkedDB.Cluster
                                ValueArray(40) = ALinkedDB.AccessKey
                                ValueArray(41) = ALinkedDB.AmazonRegion

                                ' Same read routing as the other history methods, using
                                ' UseOracle45Routines_ReadAlarmDB for Oracle.
                                If ALinkedDB.DBProvider = DBProviderTypes.Oracle And UseOracle45Routines_ReadAlarmDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.MongoDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Cassandra _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.PostgreSQL _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.MariaDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.SQLite _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.InfluxDB _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Firebase _
                                    Or ALinkedDB.DBProvider = DBProviderTypes.Redshift Then
                                    ReadAlarmDBQueue_45.Enqueue(ValueArray)
                                    ReadAlarmDBToBeSent_45 = True
                                    ReadAlarmDBPendingBack_45 = True
                                ElseIf ALinkedDB.DBProvider = DBProviderTypes.MSAccess _
                                            Or ALinkedDB.DBProvider = DBProviderTypes.ODBC Then
                                    'nothing for MS Access
                                Else
                                    ReadAlarmDBQueue_Local.Enqueue(ValueArray)
                                    ReadAlarmDBToBeSent_Local = True
                                    ReadAlarmDBPendingBack_Local = True
                                End If
                            Catch ex As Exception
                                If OASLogs.m_LogErrors Then
                                    OASLogs.LogError("ClassAlarmDBs: HistoryAlarmDataWithCustomFields: Error: AlarmInstanceGUID: " + AlarmInstanceGUID + " Exception: " + ex.Message)
                                End If
                            End Try
                        End If
                    End If
                End SyncLock
            Next
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: HistoryAlarmDataWithCustomFields: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' One timer pass over all groups under the group lock. For each group it runs the group's
    ''' ProcessValuesMaster, creates and starts any newly listed network nodes when the group asks
    ''' for it, and drains the group's WriteValuesQueue. Drained rows are batched per route as a
    ''' flat [GUID, rows, GUID, rows, ...] list. After the lock is released, each non-empty _45 or
    ''' _Local batch is queued as one array and its available flag raised.
    ''' </summary>
    Friend Sub ProcessValues()
        Try
            Dim ThisDB As ClassAlarmDB
            Dim pvq_MSAccess As New List(Of Object)
            Dim pvq_45 As New List(Of Object)
            Dim pvq_Local As New List(Of Object)
            SyncLock colDBs
                ' Each group stays locked in colDBs for its whole step, so no add, remove or
                ' rename can interleave with a pass.
                Dim enumLinkedDB As IEnumerator(Of Object) = colDBs.Values.GetEnumerator
                While enumLinkedDB.MoveNext
                    ThisDB = CType(enumLinkedDB.Current(), ClassAlarmDB)
                    ThisDB.ProcessValuesMaster()
                    ' The flag is cleared before the runtime check, so a request made while the
                    ' runtime is inactive is dropped here. Those nodes are built instead by the
                    ' OPCSystemsRuntimeActive setter when the runtime starts.
                    If ThisDB.NeedsCheckOnNewNetworkNodes Then
                        ThisDB.NeedsCheckOnNewNetworkNodes = False
                        If m_OPCSystemsRuntimeActive Then
                            SyncLock colNetworkNodes
                                ' The group also receives the current runtime state here.
                                ThisDB.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                                Dim node As ClassAlarmDBNetworkNode
                                Dim NotificationNetworkNode As String
                                For Each NotificationNetworkNode In ThisDB.NetworkNodes
                                    Dim LinkedServerName As String
                                    Dim LinkedServerConfig As String = ""
                                    ' Same name parsing as the setter and AddDB: a
                                    ' "RemoteSCADAHosting." name with no separator after a
                                    ' non-empty server name is skipped.
                                    If NotificationNetworkNode.StartsWith("RemoteSCADAHosting.") Then
                                        Dim RemNetworkNodeParts As String = NotificationNetworkNode.Remove(0, 19)
                                        Dim IndexOfHost As Integer = RemNetworkNodeParts.IndexOf(".RemoteSCADAHost.")
                                        If IndexOfHost < 1 Then
                                            Continue For
                                        End If
                                        LinkedServerName = RemNetworkNodeParts.Remove(IndexOfHost)
                                        LinkedServerConfig = RemNetworkNodeParts.Remove(0, (IndexOfHost + 17))
                                    Else
                                        LinkedServerName = NotificationNetworkNode
                                        LinkedServerConfig = ""
                                    End If
                                    If Not (colNetworkNodes.ContainsKey(LinkedServerName + ".RemoteSCADAHost." + LinkedServerConfig)) Then
                                        node = New ClassAlarmDBNetworkNode(LinkedServerName, LinkedServerConfig)
                                        colNetworkNodes.Add(LinkedServerName + ".RemoteSCADAHost." + LinkedServerConfig, node)
                                        ' Started at once, like AddDB.
                                        ' UpdateNetworkNodeSubscriptions, called after this loop,
                                        ' stops it again if no logging group uses it.
                                        node.StartRuntime()
                                    End If
                                Next
                            End SyncLock
                        End If
                    End If
                    ' Locks the group's own queue so rows added from other threads are neither
                    ' lost nor taken twice between the copy and Clear.
                    SyncLock ThisDB.WriteValuesQueue
                        If ThisDB.WriteValuesQueue.Count > 0 Then
                            ' Size comes from Count read under the lock. For 3 queued rows the
                            ' array has upper bound 2 and holds all 3.
                            Dim AlarmLogData(ThisDB.WriteValuesQueue.Count - 1) As Object
                            ThisDB.WriteValuesQueue.CopyTo(AlarmLogData, 0)
                            ThisDB.WriteValuesQueue.Clear()
                            ' Same route test as RemoveDB and GetAlarmDBConnParameters. A group's
                            ' rows always go out with its DBConnInstanceGUID right before them.
                            If ThisDB.DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB _
                                Or ThisDB.DBProvider = DBProviderTypes.MongoDB _
                                Or ThisDB.DBProvider = DBProviderTypes.Cassandra _
                                Or ThisDB.DBProvider = DBProviderTypes.PostgreSQL _
                                Or ThisDB.DBProvider = DBProviderTypes.MariaDB _
                                Or ThisDB.DBProvider = DBProviderTypes.SQLite _
                                Or ThisDB.DBProvider = DBProviderTypes.InfluxDB _
                                Or ThisDB.DBProvider = DBProviderTypes.Firebase _
                                Or ThisDB.DBProvider = DBProviderTypes.Redshift Then
                                pvq_45.Add(ThisDB.DBConnInstanceGUID)
                                pvq_45.Add(AlarmLogData)
                            ElseIf ThisDB.DBProvider = DBProviderTypes.MSAccess _
                                        Or ThisDB.DBProvider = DBProviderTypes.ODBC Then
                                pvq_MSAccess.Add(ThisDB.DBConnInstanceGUID)
                                pvq_MSAccess.Add(AlarmLogData)
                            Else
                                pvq_Local.Add(ThisDB.DBConnInstanceGUID)
                                pvq_Local.Add(AlarmLogData)
                            End If
                        End If
                    End SyncLock
                End While
            End SyncLock

            ' Runs after the group lock is released; it takes colDBs again and then
            ' colNetworkNodes itself.
            UpdateNetworkNodeSubscriptions()

            ' One queue entry per pass per route, holding every group's rows. A route with no rows
            ' adds nothing and leaves its flag untouched.
            If pvq_45.Count > 0 Then
                AlarmDBConnWriteValuesQueue_45.Enqueue(pvq_45.ToArray)
                AlarmDBConnWriteValuesAvailable_45 = True
            End If
            If pvq_Local.Count > 0 Then
                AlarmDBConnWriteValuesQueue_Local.Enqueue(pvq_Local.ToArray)
                AlarmDBConnWriteValuesAvailable_Local = True
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBs: ProcessValues: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Starts each node that at least one group with LoggingActive claims through HasNetworkNode on
    ''' the node's dictionary key, and stops each running node that no such group claims. Does
    ''' nothing while the runtime is inactive. The work grows with nodes times groups on each 100 ms
    ''' tick, and the inner search stops at the first match.
    ''' </summary>
    Private Sub UpdateNetworkNodeSubscriptions()
        'We need to activate or deactivate the Network Node subscriptions based on their use
        If m_OPCSystemsRuntimeActive Then
            SyncLock colDBs
                SyncLock colNetworkNodes
                    Dim enumNetworkNode As IEnumerator(Of KeyValuePair(Of String, Object)) = colNetworkNodes.GetEnumerator
                    While enumNetworkNode.MoveNext
                        Dim node As ClassAlarmDBNetworkNode = CType(enumNetworkNode.Current.Value(), ClassAlarmDBNetworkNode)
                        Dim nodeUsed As Boolean = False
                        Dim enumDB As IEnumerator(Of KeyValuePair(Of String, Object)) = colDBs.GetEnumerator
                        While enumDB.MoveNext
                            Dim LinkedDB As ClassAlarmDB = CType(enumDB.Current.Value, ClassAlarmDB)
                            If Not (LinkedDB Is Nothing) Then
                                If LinkedDB.LoggingActive Then
                                    ' HasNetworkNode receives the "server.RemoteSCADAHost.config"
                                    ' key, so a group matches only in that combined form.
                                    If LinkedDB.HasNetworkNode(enumNetworkNode.Current.Key) Then
                                        nodeUsed = True
                                        Exit While
                                    End If
                                End If
                            End If
                        End While
                        ' InRuntime is checked in both branches, so StartRuntime and StopRuntime
                        ' are called only on a change of state.
                        If nodeUsed And Not node.InRuntime Then
                            node.StartRuntime()
                        ElseIf node.InRuntime And Not nodeUsed Then
                            node.StopRuntime()
                        End If
                    End While
                End SyncLock
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Collects every node's pending alarm data, then, unless the start-up delay is still running,
    ''' unpacks each batch into ClassAlarmLogData rows grouped by node key and hands each node's
    ''' rows to every group through ClassAlarmDB.ProcessValues. Two input forms are handled: an
    ''' Object array with columns interlaced per alarm, and a BrilaRel.Alarm_Log_Packet. Nothing
    ''' runs while the runtime is inactive.
    ''' </summary>
    Private Sub ProcessValuesFromNodes()
        If m_OPCSystemsRuntimeActive Then
            Try
                Dim AlarmDataList As New List(Of Object)
                ' The node lock is released before parsing, and colDBs is taken later on its own,
                ' so this method never holds both locks at once.
                SyncLock colNetworkNodes
                    Dim enumLinkedServer As IEnumerator(Of Object) = colNetworkNodes.Values.GetEnumerator
                    While enumLinkedServer.MoveNext
                        Dim AlarmDataArray() As ClassAlarmData = CType(enumLinkedServer.Current, ClassAlarmDBNetworkNode).GetAlarmDataQueue()
                        If AlarmDataArray.GetLength(0) > 0 Then
                            AlarmDataList.AddRange(AlarmDataArray)
                        End If
                    End While
                End SyncLock

                ' The delay test comes after GetAlarmDataQueue has been called on every node.
                ' Whatever those calls returned during the first
                ' DelayForAlarmLoggingAndNotification seconds after DateRuntimeStarted is not
                ' passed to any group; with a delay of 30, data collected in the first 30 seconds
                ' is skipped. A delay of 0 or less disables the test.
                If DelayForAlarmLoggingAndNotification > 0 Then
                    If Date.UtcNow < DateRuntimeStarted.AddSeconds(DelayForAlarmLoggingAndNotification) Then
                        Exit Sub
                    End If
                End If

                If AlarmDataList.Count > 0 Then
                    ' Array layout: slot 0 is the version, slot 3 the batch's instance tag, slot 4
                    ' the alarm count, and alarm i starts at 5 + ColumnsPerVersion * i.
                    Dim VersionStartColumnIndex As Integer = 5
                    Dim ColumnsPerVersion As Integer = 18
                    Dim i As Integer
                    Dim VersionNumber As Integer

                    Dim AlarmDataListItem As ClassAlarmData

                    Dim AlarmID As String
                    Dim AlarmType As String
                    Dim AlarmGroup As String
                    Dim AlarmPriority As String
                    Dim AlarmActive As Boolean
                    Dim AlarmAcked As Boolean
                    Dim AlarmData As Object()
                    Dim NetworkNode As String
                    Dim RemoteSCADAHostingName As String
                    Dim NextEntryKey As String

                    ' Keyed in the same "server.RemoteSCADAHost.config" form as colNetworkNodes,
                    ' so rows from several items for one node are merged into a single list.
                    Dim AlarmDataValuesForNode As New Dictionary(Of String, Object)
                    Dim ANodeAlarmList As List(Of ClassAlarmLogData)

                    For Each AlarmDataListItem In AlarmDataList
                        AlarmData = AlarmDataListItem.AlarmData
                        NetworkNode = AlarmDataListItem.NetworkNode
                        RemoteSCADAHostingName = AlarmDataListItem.RemoteSCADAHostingName
                        NextEntryKey = (NetworkNode + ".RemoteSCADAHost." + RemoteSCADAHostingName)
                        ' The list for a node key is created before the item is checked, so a node
                        ' whose batches all fail the checks ends up with an empty list, which is
                        ' skipped at the end.
                        If AlarmDataValuesForNode.ContainsKey(NextEntryKey) Then
                            ANodeAlarmList = CType(AlarmDataValuesForNode(NextEntryKey), List(Of ClassAlarmLogData))
                        Else
                            ANodeAlarmList = New List(Of ClassAlarmLogData)
                            AlarmDataValuesForNode.Add(NextEntryKey, ANodeAlarmList)
                        End If
                        If Not (AlarmData Is Nothing) Then
                            ' Arrays shorter than 5 slots are ignored. The count in slot 4 is
                            ' trusted, so an array shorter than that count implies makes indexing
                            ' throw, and the outer Catch ends the whole pass.
                            If AlarmData.GetLength(0) >= VersionStartColumnIndex Then
                                VersionNumber = CInt(AlarmData(0))
                                ' Stride per alarm by version: 1 or lower gives 13, 2 and 3 give
                                ' 14, 4 gives 15, 5 gives 18, 6 and up give 20. It is set anew for
                                ' every array. For version 6 the third alarm (i = 2) starts at 5 +
                                ' 20 * 2 = 45, so its ID is at 45, active at 50 and acked at 51.
                                If (VersionNumber > 1) Then
                                    If VersionNumber >= 4 Then
                                        If VersionNumber >= 5 Then
                                            If VersionNumber >= 6 Then
                                                ColumnsPerVersion = 20
                                            Else
                                                ColumnsPerVersion = 18
                                            End If
                                        Else
                                            ColumnsPerVersion = 15
                                        End If
                                    Else
                                        ColumnsPerVersion = 14
                                    End If
                                Else
                                    ColumnsPerVersion = 13
                                End If
                                'They come interlaced by version number
                                If CStr(AlarmData(3)) = NetworkNode + ".RemoteSCADAHost." + RemoteSCADAHostingName + InstanceGUID + "NetworkNode" Then
                                    For i = 0 To CInt(AlarmData(4)) - 1
                                        AlarmID = CStr(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 0))
                                        AlarmType = CStr(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 1))
                                        AlarmGroup = CStr(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 2))
                                        AlarmPriority = CStr(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 3))
                                        AlarmActive = CBool(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 5))
                                        AlarmAcked = CBool(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 6))
                                        ' Each alarm becomes an 18-entry list in a fixed order
                                        ' shared with the packet path below: ten entries copied
                                        ' from offsets 0 to 9, one chosen date, offsets 11 to 13,
                                        ' then four more.
                                        Dim AlarmBaseData As New List(Of Object)
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 0))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 1))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 2))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 3))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 4))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 5))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 6))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 7))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 8))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 9))
                                        ' With AlarmLogClearedDateTimeUpdatesAlarmDateTime set,
                                        ' the date entry takes offset 11 when it is not Nothing
                                        ' and falls back to offset 10; with it off, offset 10 is
                                        ' always used. Offset 11 is then added on its own as the
                                        ' next entry either way.
                                        If AlarmLogClearedDateTimeUpdatesAlarmDateTime Then
                                            If AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 11) Is Nothing Then 'for active alarms we don't have cleared date time
                                                AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 10))
                                            Else
                                                AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 11))
                                            End If
                                        Else
                                            AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 10))
                                        End If
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 11))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 12))
                                        AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 13))
                                        ' Versions below 5 have no offsets 14 to 17, so the fixed
                                        ' fill values "", 0, "", "" keep the list at 18 entries.
                                        If VersionNumber >= 5 Then
                                            AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 14))
                                            AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 15))
                                            AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 16))
                                            AlarmBaseData.Add(AlarmData(VersionStartColumnIndex + ColumnsPerVersion * i + 17))
                                        Else
                                            AlarmBaseData.Add("")
                                            AlarmBaseData.Add(0)
                                            AlarmBaseData.Add("")
                                            AlarmBaseData.Add("")
                                        End If
                                        ' CInt on the priority text throws for text that is not a
                                        ' number, which ends the pass through the outer Catch.
                                        ANodeAlarmList.Add(New ClassAlarmLogData(NetworkNode, RemoteSCADAHostingName, AlarmID, AlarmType, AlarmGroup, CInt(AlarmPriority), AlarmActive, AlarmAcked, AlarmBaseData))
                                    Next
                                End If
                            End If
                        End If
                        ' An item may carry a packet as well as, or instead of, an array; each
                        ' form present is read, and both add to the same node list.
                        If Not (AlarmDataListItem.AlarmLogPacket Is Nothing) Then
                            Dim ProtoAlarmData As BrilaRel.Alarm_Log_Packet = AlarmDataListItem.AlarmLogPacket
                            VersionNumber = ProtoAlarmData.Version
                            ' Same instance tag test as the array path, built with
                            ' ModuleCommon.InstanceGUID. A packet whose Alarms list is Nothing is
                            ' skipped.
                            If ProtoAlarmData.InstanceGUID = NetworkNode + ".RemoteSCADAHost." + RemoteSCADAHostingName + ModuleCommon.InstanceGUID + "NetworkNode" AndAlso Not ProtoAlarmData.Alarms Is Nothing Then
                                For Each Al As BrilaRel.Alarm_Log_Data In ProtoAlarmData.Alarms
                                    AlarmID = Al.AlarmID
                                    AlarmType = Al.AlarmType
                                    AlarmGroup = Al.Group
                                    AlarmPriority = CStr(Al.Priority)
                                    AlarmActive = Al.Active
                                    AlarmAcked = Al.Acked
                                    Dim AlarmBaseData As New List(Of Object)
                                    AlarmBaseData.Add(Al.AlarmID)
                                    AlarmBaseData.Add(Al.AlarmType)
                                    AlarmBaseData.Add(Al.Group)
                                    AlarmBaseData.Add(Al.Priority)
                                    AlarmBaseData.Add(Al.Text)
                                    AlarmBaseData.Add(Al.Active)
                                    AlarmBaseData.Add(Al.Acked)
                                    AlarmBaseData.Add(Al.TimeDelay)
                                    AlarmBaseData.Add(Al.AlarmValue)
                                    ' Optional values the packet marks as not included become
                                    ' Nothing, so later entries keep their positions in the
                                    ' 18-entry list.
                                    If Al.ClearedValueIncluded Then
                                        AlarmBaseData.Add(Al.ClearedValue)
                                    Else
                                        AlarmBaseData.Add(Nothing)
                                    End If
                                    ' Same date choice as the array path, decided by
                                    ' ClearedValueIncluded: with the setting on, an alarm with a
                                    ' cleared value uses ClearedDateTime, and one without uses
                                    ' AlarmDateTime.
                                    If AlarmLogClearedDateTimeUpdatesAlarmDateTime Then
                                        If Not Al.ClearedValueIncluded Then 'for active alarms we don't have cleared date time
                                            AlarmBaseData.Add(Al.AlarmDateTime)
                                        Else
                                            AlarmBaseData.Add(Al.ClearedDateTime)
                                        End If
                                    Else
                                        AlarmBaseData.Add(Al.AlarmDateTime)
                                    End If
                                    If Al.ClearedValueIncluded Then
                                        AlarmBaseData.Add(Al.ClearedDateTime)
                                    Else
                                        AlarmBaseData.Add(Nothing)
                                    End If
                                    ' The acked time is Nothing for an alarm the packet marks as
                                    ' not acknowledged, keeping the acked-time position filled.
                                    If Al.AckedDateIncluded Then
                                        AlarmBaseData.Add(Al.AckedDateTime)
                                    Else
                                        AlarmBaseData.Add(Nothing)
                                    End If
                                    AlarmBaseData.Add(Al.AckedUser)
                                    AlarmBaseData.Add(Al.Units)
                                    AlarmBaseData.Add(Al.AlarmLimit)
                                    AlarmBaseData.Add(Al.Document)
                                    AlarmBaseData.Add(Al.Comment)
                                    ANodeAlarmList.Add(New ClassAlarmLogData(NetworkNode, RemoteSCADAHostingName, AlarmID, AlarmType, AlarmGroup, CInt(AlarmPriority), AlarmActive, AlarmAcked, AlarmBaseData))
                                Next
                            End If
                        End If
                    Next
                    ' Each node key with at least one row is offered to every group in turn under
                    ' the group lock, and each group receives the node key together with the rows.
                    If AlarmDataValuesForNode.Count > 0 Then
                        For Each nvp As KeyValuePair(Of String, Object) In AlarmDataValuesForNode
                            Dim AListData As List(Of ClassAlarmLogData) = CType(nvp.Value, List(Of ClassAlarmLogData))
                            If AListData.Count > 0 Then
                                Dim ANodeEKey As String = nvp.Key
                                ' One array per node is built once and the same array is passed to
                                ' every group.
                                Dim ANodeAlarmData() As ClassAlarmLogData = AListData.ToArray
                                SyncLock colDBs
                                    Dim enumDB As IEnumerator(Of Object) = colDBs.Values.GetEnumerator
                                    While enumDB.MoveNext
                                        CType(enumDB.Current, ClassAlarmDB).ProcessValues(ANodeEKey, ANodeAlarmData)
                                    End While
                                End SyncLock
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("ClassAlarmNotifications: ProcessValuesFromNodes: Main Exception: " + ex.Message)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Timer callback that runs node intake and then the group pass, once per tick. If a pass takes
    ''' longer than 100 ms, the ticks that arrive meanwhile return at once instead of queuing, so
    ''' passes do not pile up. Both called methods catch their own exceptions, so the flag is reset
    ''' after each pass.
    ''' </summary>
    Private Sub ProcessValuesMaster(ByVal state As Object)
        If Not m_InProcessValuesMaster Then
            m_InProcessValuesMaster = True
            ' Node intake runs first, so alarm rows handed to the groups in this tick are already
            ' with them when ProcessValues runs each group's own processing and drains its write
            ' queue.
            ProcessValuesFromNodes()
            ProcessValues()
            m_InProcessValuesMaster = False
        End If
    End Sub

End Class
