#Region "Imports"
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
#End Region

''' <summary>
''' Only the notification groups are written to the serialized form; the network nodes, the per-node
''' alarm cache and the matching indexes are runtime state that is rebuilt once runtime is switched
''' on again.
''' </summary>
<Serializable()>
Friend Class ClassAlarmNotifications
    Implements ISerializable

#Region "Class Memory"

    ' ++++++++++++++++++++++++ Serializable Collection that is Saved and Loaded from a File ++++++++++++++++++++++++
    'Collection of ClassAlarmNotification
    Friend colNotifications As New Dictionary(Of String, Object) 'Master Collection of all Alarm Notifications
#End Region

#Region "Serialization"

    ' The Protected New is required for ISerializable Interface
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        'This the Class Deserialize New

        Try
            ' GetInt32 throws if the entry is absent, which lands in the Catch below and leaves
            ' the collection empty while the timers still start.
            Dim Version As Integer = info.GetInt32("AlarmNotificationsVersionNumber")

            ' Only stream version 1 has been written by GetObjectData; anything lower than 1 loads
            ' no groups at all.
            If Version >= 1 Then
                Dim loopTo As Integer
                ' The count tells how many numbered entries follow, so a count of 0 gives an empty
                ' collection without reading any item.
                Dim count As Integer = info.GetInt32("AlarmNotificationCount")

                Dim Notification As ClassAlarmNotification

                ' Field initializers run before this constructor body, so colNotifications and
                ' both timers already exist here even on the deserialization path.
                SyncLock colNotifications
                    loopTo = count - 1
                    For i = 0 To loopTo

                        ' Entries are named "AlarmNotification" plus the zero-based index with no
                        ' padding, for example "AlarmNotification0" then "AlarmNotification12",
                        ' matching what GetObjectData wrote.
                        Notification = info.GetValue("AlarmNotification" & i.ToString("0"), GetType(ClassAlarmNotification))
                        ' Groups are re-keyed by their own Name, not by the key they had when
                        ' saved; two items with the same Name make Add throw, which stops the loop
                        ' and keeps only the groups read before it.
                        colNotifications.Add(Notification.Name, Notification)
                    Next
                End SyncLock

            End If
        Catch ex As Exception
            ' A failed load is only logged, so the object is still constructed with whatever
            ' groups were added before the exception.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: New: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: New: Main Exception: " & ex.Message)
        End Try

        ' The timers are started after the Try block so processing begins even when loading
        ' failed; the first tick comes after 100 ms and repeats every 100 ms.
        ProcessValuesTimer.Change(100, 100) '10th of a second
        ' The stall monitor is started only in this deserialization constructor, so an instance
        ' built with the public New has no monitor running.
        ThreadMonitorTimer.Change(10000, 10000) '10 seconds
    End Sub

    ' The GetObjectData is called when serialized is triggered
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        'This is the Class of the Class Serialize

        Try

            Dim Version As Integer
            Dim Notification As ClassAlarmNotification

            ' The version is written first so the reader can decide how to read the rest; bump it
            ' only together with a matching branch in the deserialization constructor.
            Version = 1
            info.AddValue("AlarmNotificationsVersionNumber", Version)

            ' Holding the lock while writing both the count and the items keeps the two
            ' consistent; an add or remove during the loop would otherwise change the count or
            ' break the enumeration.
            SyncLock colNotifications
                info.AddValue("AlarmNotificationCount", colNotifications.Count)

                Dim i As Integer = 0
                For Each Dictionaryitem As KeyValuePair(Of String, Object) In colNotifications
                    Notification = Dictionaryitem.Value
                    ' The index follows dictionary enumeration order, not name order, so a reload
                    ' may change the order of groups but never their names or count.
                    info.AddValue("AlarmNotification" & i.ToString("0"), Notification, GetType(ClassAlarmNotification))
                    i += 1
                Next
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: GetObjectData: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: GetObjectData: Main Exception: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Class Properties"

    ''' <summary>
    ''' Each key is Network &amp; ".RemoteSCADAHost." &amp; Host, for example
    ''' "Plant1.RemoteSCADAHost.HostA", or "Plant1.RemoteSCADAHost." for a local node, and the value
    ''' is the ClassAlarmNotificationNetworkNode for it. No method here removes entries; one node is
    ''' shared by every group that lists it.
    ''' </summary>
    Private colNetworkNodes As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Mirrors the runtime state last set through OPCSystemsRuntimeActive; the adders and both
    ''' processing loops read it to decide whether to build nodes and pass alarms.
    ''' </summary>
    Private m_OPCSystemsRuntimeActive As Boolean = False
    ''' <summary>
    ''' Write-only switch that acts only on a real change. True creates any missing network nodes
    ''' for all groups and starts every node. False stops every node and empties the alarm cache and
    ''' the matching indexes.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive() As Boolean
        Set(ByVal value As Boolean)
            Dim StateChange As Boolean = False
            ' Setting the same value twice does nothing, so repeated writes of True never start
            ' the nodes a second time.
            If m_OPCSystemsRuntimeActive <> value Then StateChange = True
            m_OPCSystemsRuntimeActive = value
            If StateChange Then
                If m_OPCSystemsRuntimeActive Then
                    ' colNotifications is taken before colNetworkNodes, the same order used by the
                    ' adders and ProcessValues, which keeps these nested locks from deadlocking
                    ' against each other.
                    SyncLock colNotifications
                        SyncLock colNetworkNodes
                            Dim Notification As ClassAlarmNotification
                            Dim NewNode As ClassAlarmNotificationNetworkNode
                            For Each Notification In colNotifications.Values
                                If Notification IsNot Nothing Then
                                    ' Each group learns the new state before its nodes are
                                    ' collected, so a group added later inherits it through the
                                    ' same property in AddNotification.
                                    Notification.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                                    'Now Add Network nodes in the Notification to the RuntimeNetworks Array
                                    If StateChange = True And m_OPCSystemsRuntimeActive = True Then
                                        Dim NetworkNode As String
                                        Dim networksNames() As String = Notification.NetworkNodes
                                        For Each NetworkNode In networksNames
                                            Dim Network As String
                                            Dim RemoteSCADAHost As String = ""
                                            ' "RemoteSCADAHosting." is 19 characters and
                                            ' ".RemoteSCADAHost." is 17. For
                                            ' "RemoteSCADAHosting.Plant1.RemoteSCADAHost.HostA"
                                            ' the first Remove leaves
                                            ' "Plant1.RemoteSCADAHost.HostA", the marker is found
                                            ' at 6, Network becomes "Plant1" and Remove(0, 23)
                                            ' leaves "HostA".
                                            If NetworkNode.StartsWith("RemoteSCADAHosting.") Then
                                                Dim NodeName As String = NetworkNode.Remove(0, 19)
                                                Dim index As Integer = NodeName.IndexOf(".RemoteSCADAHost.")
                                                ' An index of 0 means an empty network name and -1
                                                ' means no host marker; either way the entry is
                                                ' skipped instead of creating a node with a
                                                ' malformed key.
                                                If index >= 1 Then
                                                    Network = NodeName.Remove(index)
                                                    RemoteSCADAHost = NodeName.Remove(0, index + 17)
                                                Else
                                                    Continue For
                                                End If
                                            Else
                                                Network = NetworkNode
                                                RemoteSCADAHost = ""
                                            End If
                                            ' The key is built exactly as in the adders and in
                                            ' ProcessValuesFromNodes, and it is the same key that
                                            ' packets are grouped under, so a node and its alarms
                                            ' meet under one string.
                                            If Not colNetworkNodes.ContainsKey(Network & ".RemoteSCADAHost." & RemoteSCADAHost) Then
                                                NewNode = New ClassAlarmNotificationNetworkNode(Network, RemoteSCADAHost)
                                                colNetworkNodes.Add(Network & ".RemoteSCADAHost." & RemoteSCADAHost, NewNode)
                                            End If
                                        Next
                                    End If
                                End If
                            Next

                            'Lock the Node Collection
                            SyncLock colNetworkNodes
                                'Start all NetworkNodes
                                Dim NetworkNode As ClassAlarmNotificationNetworkNode
                                ' Taking colNetworkNodes again on the same thread is allowed
                                ' because SyncLock is re-entrant. Every node in the collection is
                                ' started here, including nodes left over from an earlier active
                                ' period.
                                For Each NetworkNode In colNetworkNodes.Values
                                    NetworkNode.StartRuntime()
                                Next
                            End SyncLock
                        End SyncLock
                    End SyncLock
                Else
                    'Lock the Node Collection
                    SyncLock colNetworkNodes
                        'Stop all NetworkNodes
                        Dim NetworkNode As ClassAlarmNotificationNetworkNode
                        ' Nodes are stopped but stay in colNetworkNodes, so the next switch to
                        ' True restarts the same instances. The groups' own runtime flag is not
                        ' changed on this path.
                        For Each NetworkNode In colNetworkNodes.Values
                            NetworkNode.StopRuntime()
                        Next
                    End SyncLock

                    ' Emptying the cache means a group that asks for all alarms after a restart
                    ' gets nothing until fresh packets arrive.
                    SyncLock m_AllAlarmsFromNode
                        m_AllAlarmsFromNode.Clear()
                    End SyncLock

                    ' With no stored index, the first non-type-0 packet from each node after a
                    ' restart is treated as out of sync and triggers a full refresh from that
                    ' node.
                    SyncLock m_LastMatchingIndexes
                        m_LastMatchingIndexes.Clear()
                    End SyncLock

                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-node cache of the latest alarm state. The outer key is the Network.RemoteSCADAHost.Host
    ''' string, and each value is a Dictionary from AlarmID to the newest
    ''' ClassAlarmNotificationData. It is used to replay every alarm to a group that is new or that
    ''' asks for all alarms.
    ''' </summary>
    Private m_AllAlarmsFromNode As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds the last accepted matching index for each Network.RemoteSCADAHost.Host key, boxed as
    ''' Object. ProcessValuesFromNodes compares each incoming packet against it to find duplicates,
    ''' gaps and reordering.
    ''' </summary>
    Private m_LastMatchingIndexes As New Dictionary(Of String, Object)

#End Region

#Region "Class State Machine Control"

    ''' <summary>
    ''' Created dormant with Infinite due time and period; a constructor arms it with Change, and
    ''' every tick calls ProcessValuesMaster on a thread-pool thread.
    ''' </summary>
    Private ProcessValuesTimer As New System.Threading.Timer(AddressOf ProcessValuesMaster, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite) 'State Machine Processing
    ''' <summary>
    ''' Set while ProcessValuesMaster runs so a tick that fires during a slow cycle returns at once
    ''' instead of overlapping it.
    ''' </summary>
    Private m_InProcessValuesMaster As Boolean = False

    ''' <summary>
    ''' Created dormant like the processing timer; only the deserialization constructor arms it, at
    ''' a 10 s period.
    ''' </summary>
    Private ThreadMonitorTimer As New System.Threading.Timer(AddressOf MonitorThread, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    Private m_InThreadMonitor As Boolean = False
    ''' <summary>
    ''' Bumped once per completed processing cycle and compared by MonitorThread with
    ''' m_LastProcessValuesMasterThreadCount; m_StuckCount counts consecutive 10 s checks with no
    ''' progress.
    ''' </summary>
    Private m_ProcessValuesMasterThreadCount As Integer
    Private m_LastProcessValuesMasterThreadCount As Integer
    Private m_StuckCount As Integer

#End Region

#Region "Alarm Notification Collection Maintenance"

    ''' <summary>
    ''' Reads the count under the lock so it never races an add or remove that is in progress.
    ''' </summary>
    Friend Function NumberOfAlarmNotifications() As Integer
        Dim count As Integer = 0

        SyncLock colNotifications

            count = colNotifications.Count
        End SyncLock

        Return count
    End Function

    ''' <summary>
    ''' Adds each group whose name is not yet present. A name already in the collection is skipped
    ''' without marking failure. Returns False for an empty or Nothing collection or when any item
    ''' throws, and True otherwise.
    ''' </summary>
    Public Function AddNotifications(ByRef CollectionOfNotifications As Dictionary(Of String, Object)) As Boolean

        Try
            ' An empty input returns False before any lock is taken; a Nothing input throws here
            ' and the outer Catch returns False.
            If CollectionOfNotifications.Count < 1 Then
                Return False
            End If

            Dim Notification As ClassAlarmNotification
            Dim AllSuccess As Boolean = True


            ' Each item has its own Try, so one bad entry only clears AllSuccess and the remaining
            ' entries are still added.
            For Each Dictionaryitem As KeyValuePair(Of String, Object) In CollectionOfNotifications

                Try
                    ' The Object value is converted to ClassAlarmNotification by implicit
                    ' conversion; a value of another type throws and counts as a failed item.
                    Notification = Dictionaryitem.Value

                    SyncLock colNotifications

                        ' A duplicate name leaves the existing group in place and reports no
                        ' failure, unlike AddNotification, which returns False for the same case.
                        If Not colNotifications.ContainsKey(Notification.Name) Then
                            colNotifications.Add(Notification.Name, Notification)
                            ' The runtime flag is copied before any alarms are replayed, so the
                            ' new group can act on them straight away.
                            Notification.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                            'Now Add Network nodes in the Notification to the RuntimeNetworks Array
                            If m_OPCSystemsRuntimeActive = True Then
                                Dim NetworkNodeName As String

                                ' Replays the cached state of every node the group has, so a group
                                ' added mid-run sees current alarms at once instead of waiting for
                                ' the next change on each node.
                                SyncLock m_AllAlarmsFromNode
                                    For Each Dictionaryitem2 As KeyValuePair(Of String, Object) In m_AllAlarmsFromNode
                                        NetworkNodeName = Dictionaryitem2.Key
                                        If Notification.HasNetworkNode(NetworkNodeName) Then
                                            Dim NewAlarmsFromNode As Dictionary(Of String, Object) = Dictionaryitem2.Value
                                            If NewAlarmsFromNode.Count > 0 Then
                                                ' The values are copied into an array while
                                                ' m_AllAlarmsFromNode is locked, so the group works
                                                ' on a snapshot. A node whose cache is empty is
                                                ' skipped because a zero-length array cannot be
                                                ' declared with Count - 1 = -1.
                                                Dim AllNodeAlarms(NewAlarmsFromNode.Count - 1) As ClassAlarmNotificationData
                                                NewAlarmsFromNode.Values.CopyTo(AllNodeAlarms, 0)
                                                'Process the Alarms for this Notification and NetworkNode
                                                Notification.ProcessValues(NetworkNodeName, AllNodeAlarms)
                                            End If
                                        End If
                                    Next
                                End SyncLock

                                'Process the NetworkNodes for this new Notification
                                Dim NetworkNode As String
                                ' Nodes are created only for this group's entries that have no
                                ' node yet; the parsing and the key rules are the same as in
                                ' OPCSystemsRuntimeActive.
                                Dim networksNames() As String = Notification.NetworkNodes
                                For Each NetworkNode In networksNames
                                    Dim Network As String
                                    Dim RemoteSCADAHost As String = ""
                                    If NetworkNode.StartsWith("RemoteSCADAHosting.") Then
                                        Dim NodeName As String = NetworkNode.Remove(0, 19)
                                        Dim index As Integer = NodeName.IndexOf(".RemoteSCADAHost.")
                                        If index >= 1 Then
                                            Network = NodeName.Remove(index)
                                            RemoteSCADAHost = NodeName.Remove(0, index + 17)
                                        Else
                                            Continue For
                                        End If
                                    Else
                                        Network = NetworkNode
                                        RemoteSCADAHost = ""
                                    End If
                                    Dim NewNetworkNode As ClassAlarmNotificationNetworkNode

                                    SyncLock colNetworkNodes
                                        If Not colNetworkNodes.ContainsKey(Network & ".RemoteSCADAHost." & RemoteSCADAHost) Then
                                            'Create the New Node
                                            NewNetworkNode = New ClassAlarmNotificationNetworkNode(Network, RemoteSCADAHost)
                                            colNetworkNodes.Add(Network & ".RemoteSCADAHost." & RemoteSCADAHost, NewNetworkNode)
                                            ' The new node is started right away because runtime
                                            ' is already active; the setter's start-all loop will
                                            ' not run again until runtime is switched off and on.
                                            NewNetworkNode.StartRuntime()
                                        End If
                                    End SyncLock
                                Next
                            End If
                        End If
                    End SyncLock

                Catch ex As Exception
                    ' The exception is not logged per item; only the False result shows that at
                    ' least one entry failed.
                    AllSuccess = False
                End Try
            Next

            Return AllSuccess
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: AddNotifications: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: AddNotifications: Main Exception: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds one group under its Name and returns True on success. It returns False when the name is
    ''' blank, the name already exists, or an exception is thrown. While runtime is active it
    ''' replays the cached alarms and creates missing nodes exactly as AddNotifications does.
    ''' </summary>
    Public Function AddNotification(ByRef localNotification As ClassAlarmNotification) As Boolean

        Try
            Dim success As Boolean = True

            ' A Nothing group throws on .Name here and ends in the outer Catch, which logs and
            ' returns False.
            If localNotification.Name = "" Then Return False

            Try
                SyncLock colNotifications

                    ' The check and the Add happen under one lock, so two callers adding the same
                    ' name cannot both succeed.
                    If Not colNotifications.ContainsKey(localNotification.Name) Then
                        colNotifications.Add(localNotification.Name, localNotification)
                        localNotification.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                        'Now Add Network nodes in the Notification to the RuntimeNetworks Array
                        If m_OPCSystemsRuntimeActive = True Then
                            Dim NetworkNodeName As String

                            SyncLock m_AllAlarmsFromNode
                                For Each Dictionaryitem2 As KeyValuePair(Of String, Object) In m_AllAlarmsFromNode
                                    NetworkNodeName = Dictionaryitem2.Key
                                    If localNotification.HasNetworkNode(NetworkNodeName) Then
                                        Dim NewAlarmsFromNode As Dictionary(Of String, Object) = Dictionaryitem2.Value
                                        If NewAlarmsFromNode.Count > 0 Then
                                            Dim AllNodeAlarms(NewAlarmsFromNode.Count - 1) As ClassAlarmNotificationData
                                            NewAlarmsFromNode.Values.CopyTo(AllNodeAlarms, 0)
                                            'Process the Alarms for this Notification and NetworkNode
                                            localNotification.ProcessValues(NetworkNodeName, AllNodeAlarms)
                                        End If
                                    End If
                                Next
                            End SyncLock

                            'Process the NetworkNodes for this new Notification
                            Dim NetworkNode As String
                            Dim networksNames() As String = localNotification.NetworkNodes
                            For Each NetworkNode In networksNames
                                Dim Network As String
                                Dim RemoteSCADAHost As String = ""
                                If NetworkNode.StartsWith("RemoteSCADAHosting.") Then
                                    Dim NodeName As String = NetworkNode.Remove(0, 19)
                                    Dim index As Integer = NodeName.IndexOf(".RemoteSCADAHost.")
                                    If index >= 1 Then
                                        Network = NodeName.Remove(index)
                                        RemoteSCADAHost = NodeName.Remove(0, index + 17)
                                    Else
                                        Continue For
                                    End If
                                Else
                                    Network = NetworkNode
                                    RemoteSCADAHost = ""
                                End If
                                Dim NewNetworkNode As ClassAlarmNotificationNetworkNode

                                SyncLock colNetworkNodes
                                    If Not colNetworkNodes.ContainsKey(Network & ".RemoteSCADAHost." & RemoteSCADAHost) Then
                                        'Create the New Node
                                        NewNetworkNode = New ClassAlarmNotificationNetworkNode(Network, RemoteSCADAHost)
                                        colNetworkNodes.Add(Network & ".RemoteSCADAHost." & RemoteSCADAHost, NewNetworkNode)
                                        NewNetworkNode.StartRuntime()
                                    End If
                                End SyncLock
                            Next

                        End If
                    Else
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: Alarm Notification Group Already Exists Name: " & localNotification.Name)
                        If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: Alarm Notification Group Already Exists Name: " & localNotification.Name)
                        ' Returning from inside SyncLock still releases the lock, so the early
                        ' exit cannot leave colNotifications held.
                        Return False
                    End If
                End SyncLock

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: Error Adding Alarm Notification Group Name: " & localNotification.Name & " Exception: " & ex.Message)
                If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: Error Adding Alarm Notification Group Name: " & localNotification.Name & " Exception: " & ex.Message)
                success = False
            End Try

            Return success
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: AddNotification: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: AddNotification: Main Exception: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Shuts the named group down and removes it. Returns False for a blank or unknown name or when
    ''' Shutdown or Remove throws. Its network nodes stay in colNetworkNodes for other groups.
    ''' </summary>
    Public Function RemoveNotification(ByVal NotificationName As String) As Boolean

        If NotificationName = "" Then Return False

        Try
            Dim success As Boolean = True

            Try
                SyncLock colNotifications

                    If Not colNotifications.ContainsKey(NotificationName) Then
                        Return False
                    End If
                    ' Shutdown runs before the key is removed; if it throws, the group stays in
                    ' the collection and the result is False.
                    CType(colNotifications(NotificationName), ClassAlarmNotification).Shutdown()
                    colNotifications.Remove(NotificationName)
                End SyncLock

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: RemoveNotification: Error Removing Alarm Notification Group Name: " & NotificationName)
                If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: RemoveNotification: Error Removing Alarm Notification Group Name: " & NotificationName)
                success = False
            End Try

            ' If the outer Catch is reached instead, the function ends without a Return and yields
            ' its default value, False.
            Return success
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: RemoveNotification: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: RemoveNotification: Main Exception: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Renames a group in place. The group is looked up by the old key, shut down, given the new
    ''' Name, started again, then moved to the new key. If the new name belongs to another group,
    ''' the rename becomes a restart under the old name.
    ''' </summary>
    Public Sub ChangeNotificationName(OldNotificationName As String, NewNotificationName As String)

        Try
            SyncLock colNotifications
                Dim Notification As ClassAlarmNotification
                Try
                    ' The dictionary indexer throws for an unknown name, so a missing group is
                    ' logged by the Catch and the method exits without changes.
                    Notification = colNotifications(OldNotificationName)
                    If Notification Is Nothing Then Exit Sub
                Catch ex As Exception
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: ChangeNotificationName: Error: OldName: " & OldNotificationName & " NewName: " & NewNotificationName & " Exception: " & ex.Message)
                    If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: ChangeNotificationName: Error: OldName: " & OldNotificationName & " NewName: " & NewNotificationName & " Exception: " & ex.Message)
                    Exit Sub
                End Try

                ' Renaming to the same name is allowed and skips this check, so the group is just
                ' restarted and re-added under its key.
                If NewNotificationName <> OldNotificationName AndAlso colNotifications.ContainsKey(NewNotificationName) Then
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: ChangeNotificationName: Notification Already Exists: OldName: " & OldNotificationName & " NewName: " & NewNotificationName)
                    ' The group keeps its old name and is restarted under it.
                    NewNotificationName = OldNotificationName
                End If

                ' The group is shut down, renamed and restarted before it is re-keyed.
                Notification.Shutdown()
                Notification.Name = NewNotificationName
                Notification.Startup()

                Try
                    ' Removing the old key first means the Add below works even when the old and
                    ' new names are equal.
                    colNotifications.Remove(OldNotificationName)
                Catch ex As Exception
                End Try

                Try
                    ' Under the lock nothing else can take the new key between the collision check
                    ' and this Add, so this Catch only logs an unexpected failure.
                    colNotifications.Add(NewNotificationName, Notification)
                Catch ex As Exception
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: ChangeNotificationName: Error: OldName: " & OldNotificationName & " NewName: " & NewNotificationName & " Exception: " & ex.Message)
                    If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: ChangeNotificationName: Error: OldName: " & OldNotificationName & " NewName: " & NewNotificationName & " Exception: " & ex.Message)
                End Try
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: ChangeNotificationName: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: ChangeNotificationName: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Shuts down and removes each listed group. It returns False for an empty array, for a Nothing
    ''' array through the outer Catch, and when any name is missing or fails. It returns True only
    ''' when every name was removed.
    ''' </summary>
    Public Function RemoveNotifications(ByVal NotificationNames() As String) As Boolean

        Try
            Dim success As Boolean = True
            ' GetLength(0) is the element count of the one-dimensional array, so an empty array
            ' returns False with nothing removed.
            If NotificationNames.GetLength(0) < 1 Then Return False
            For Each name As String In NotificationNames

                ' The lock is taken per name rather than around the whole loop, so the 100 ms
                ' processing cycle can run between removals of a long list.
                SyncLock colNotifications

                    If Not colNotifications.ContainsKey(name) Then
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: RemoveNotifications: Error Removing Name: " & name)
                        If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: RemoveNotifications: Error Removing Name: " & name)
                        success = False
                    Else
                        Try
                            CType(colNotifications(name), ClassAlarmNotification).Shutdown()
                            colNotifications.Remove(name)
                        Catch ex As Exception
                            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: RemoveNotifications: Error Removing Name: " & name & " Exception: " & ex.Message)
                            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: RemoveNotifications: Error Removing Name: " & name & " Exception: " & ex.Message)
                            success = False
                        End Try
                    End If
                End SyncLock

            Next name
            Return success
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: RemoveNotifications: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: RemoveNotifications: Main Exception: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a sorted snapshot of group names, taken under the lock so later adds or removes do
    ''' not affect the returned array.
    ''' </summary>
    Public Function GetNotificationNames() As String()

        Dim currentNames As New List(Of Object)

        SyncLock colNotifications
            For Each Dictionaryitem As KeyValuePair(Of String, Object) In colNotifications
                Dim Notification As ClassAlarmNotification = Dictionaryitem.Value
                ' The name comes from each group's Name property, not the dictionary key; the two
                ' match as long as names are changed only through ChangeNotificationName.
                currentNames.Add(Notification.Name)
            Next
        End SyncLock

        ' With no groups this declares ID(-1), which is a valid zero-length array, so callers get
        ' an empty array rather than Nothing.
        Dim ID(currentNames.Count - 1) As String
        If currentNames.Count > 0 Then
            ' The list holds Object, so Sort uses the default comparer for the boxed strings;
            ' sorting happens outside the lock on the private copy.
            currentNames.Sort()
            currentNames.CopyTo(ID, 0)
        End If
        Return ID

    End Function

    ''' <summary>
    ''' Returns the live group instance, not a copy, so changes made by the caller affect the
    ''' running group; an unknown name returns Nothing.
    ''' </summary>
    Public Function GetNotification(ByVal Name As String) As ClassAlarmNotification

        SyncLock colNotifications
            If colNotifications.ContainsKey(Name) Then Return CType(colNotifications(Name), ClassAlarmNotification)
        End SyncLock
        Return Nothing

    End Function

    ''' <summary>
    ''' Runs the named group's TestEmail while holding colNotifications, so the processing cycle
    ''' waits until the test returns; a blank name returns at once and an unknown name is only
    ''' logged.
    ''' </summary>
    Public Sub TestEmail(ByVal localNotificationName As String)
        If localNotificationName = "" Then Exit Sub

        Try
            Try
                SyncLock colNotifications
                    If colNotifications.ContainsKey(localNotificationName) Then
                        CType(colNotifications(localNotificationName), ClassAlarmNotification).TestEmail()
                    Else
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestEmail: Alarm Notification Group " & localNotificationName & " does not exist")
                        If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestEmail: Alarm Notification Group " & localNotificationName & " does not exist")
                    End If
                End SyncLock

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestEmail: Error Testing Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
                If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestEmail: Error Testing Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestEmail: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestEmail: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup and locking as TestEmail, delegating to the group's TestSMS; failures are only
    ''' logged and nothing is returned to the caller.
    ''' </summary>
    Public Sub TestSMS(ByVal localNotificationName As String)
        If localNotificationName = "" Then Exit Sub

        Try
            Try
                SyncLock colNotifications
                    If colNotifications.ContainsKey(localNotificationName) Then
                        CType(colNotifications(localNotificationName), ClassAlarmNotification).TestSMS()
                    Else
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestSMS: Alarm Notification Group " & localNotificationName & " does not exist")
                        If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestSMS: Alarm Notification Group " & localNotificationName & " does not exist")
                    End If
                End SyncLock

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestSMS: Error Testing Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
                If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestSMS: Error Testing Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestSMS: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestSMS: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the group's own result array. Every failure here is reported as a two-element array
    ''' whose first element is "Error" and whose second element is the reason, so callers can read
    ''' the result the same way in all cases.
    ''' </summary>
    Public Function TestWebhook(ByVal localNotificationName As String) As String()
        If localNotificationName = "" Then Return {"Error", "Alarm Notification Group name is blank."}
        Try
            SyncLock colNotifications
                If colNotifications.ContainsKey(localNotificationName) Then
                    Return CType(colNotifications(localNotificationName), ClassAlarmNotification).TestWebhook()
                End If
                Return {"Error", "Alarm Notification Group " & localNotificationName & " does not exist."}
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestWebhook: Error Testing Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
            Return {"Error", "Error testing webhook: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Same lookup and locking as TestEmail, delegating to the group's TestVoice.
    ''' </summary>
    Public Sub TestVoice(ByVal localNotificationName As String)
        If localNotificationName = "" Then Exit Sub

        Try
            Try
                SyncLock colNotifications
                    If colNotifications.ContainsKey(localNotificationName) Then
                        CType(colNotifications(localNotificationName), ClassAlarmNotification).TestVoice()
                    Else
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestVoice: Alarm Notification Group " & localNotificationName & " does not exist")
                        If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestVoice: Alarm Notification Group " & localNotificationName & " does not exist")
                    End If
                End SyncLock

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestVoice: Error Testing Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
                If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestVoice: Error Testing Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: TestVoice: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: TestVoice: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passes ServiceType through to the named group's VerifyFromNumber and returns its array.
    ''' Blank names, unknown names and exceptions instead return the two-element {"Error", reason}
    ''' array, matching TestWebhook.
    ''' </summary>
    Public Function VerifyFromNumber(ServiceType As Integer, ByVal localNotificationName As String) As String()

        ' Dim retStr(1) declares two elements, indexes 0 and 1, which is the shape every error
        ' path fills.
        Dim retStr(1) As String
        If localNotificationName = "" Then
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: VerifyFromNumber: Alarm Notification Group Name is blank")
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: VerifyFromNumber: Alarm Notification Group Name is blank")
            retStr(0) = "Error"
            retStr(1) = "Alarm Notification Group Name is blank"
            Return retStr
        End If
        Try
            Try
                SyncLock colNotifications
                    If colNotifications.ContainsKey(localNotificationName) Then
                        ' Returning from inside SyncLock releases the lock before the caller sees
                        ' the result.
                        Return CType(colNotifications(localNotificationName), ClassAlarmNotification).VerifyFromNumber(ServiceType)
                    Else
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: VerifyFromNumber: Alarm Notification Group " & localNotificationName & " does not exist")
                        If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: VerifyFromNumber: Alarm Notification Group " & localNotificationName & " does not exist")
                        retStr(0) = "Error"
                        retStr(1) = "Alarm Notification Group " & localNotificationName & " does not exist"
                        Return retStr
                    End If
                End SyncLock

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: VerifyFromNumber: Error Verifying From Number Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
                If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: VerifyFromNumber: Error Verifying From Number Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message)
                retStr(0) = "Error"
                retStr(1) = "Error Verifying From Number Alarm Notification Group Name: " & localNotificationName & " Exception: " & ex.Message
                Return retStr
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: VerifyFromNumber: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: VerifyFromNumber: Main Exception: " & ex.Message)
            retStr(0) = "Error"
            retStr(1) = "VerifyFromNumber: Main Exception: " & ex.Message
            Return retStr
        End Try

    End Function

#End Region

#Region "Constructors"

    'New Constructor
    Public Sub New()

        'This the Class Startup aka StartUp

        ProcessValuesTimer.Change(100, 100) '10th of a second

    End Sub

#End Region

#Region "Class Runtime"

    ''' <summary>
    ''' Second half of each 100 ms cycle. Every group runs its own ProcessValuesMaster. Then any
    ''' group that has flagged new network nodes gets missing nodes created and started while
    ''' runtime is active.
    ''' </summary>
    Private Sub ProcessValues()
        Try

            Dim Notification As ClassAlarmNotification

            ' These step values, 1, 2, 3 and finally 100, are written to a shared field as
            ' progress markers, so anything reading it can tell where the last cycle stopped.
            OASAlarms.m_LastProcessAlarmCountStep131Step = 1

            SyncLock colNotifications

                OASAlarms.m_LastProcessAlarmCountStep131Step = 2

                ' The whole pass holds colNotifications, so adds, removes, renames and the test
                ' calls wait until every group has been processed.
                For Each Notification In colNotifications.Values

                    OASAlarms.m_LastProcessAlarmCountStep131Step = 3

                    'We need to check all Notifications for Assigned Network Nodes
                    'We need to have a Node Collection that holds the Node Name and a Collection of ClassAlarmNotificatioNetworkNodes

                    Notification.ProcessValuesMaster()
                    ' The flag is cleared before the runtime check, so a request raised while
                    ' runtime is inactive is consumed without creating nodes; the setter builds
                    ' them later when runtime switches on.
                    If Notification.NeedsCheckOnNewNetworkNodes Then
                        Notification.NeedsCheckOnNewNetworkNodes = False
                        If m_OPCSystemsRuntimeActive Then
                            SyncLock colNetworkNodes
                                Notification.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                                Dim NodeName As String
                                Dim networksNames() As String = Notification.NetworkNodes
                                For Each NodeName In networksNames
                                    Dim Network As String
                                    Dim RemoteSCADAHost As String = ""
                                    ' Same parsing as the property setter:
                                    ' "RemoteSCADAHosting.Plant1.RemoteSCADAHost.HostA" yields
                                    ' Network "Plant1" and host "HostA", a plain name keeps an
                                    ' empty host, and a prefix with no host marker is skipped.
                                    If NodeName.StartsWith("RemoteSCADAHosting.") Then
                                        Dim Node As String = NodeName.Remove(0, 19)
                                        Dim index As Integer = Node.IndexOf(".RemoteSCADAHost.")
                                        If index >= 1 Then
                                            Network = Node.Remove(index)
                                            RemoteSCADAHost = Node.Remove(0, index + 17)
                                        Else
                                            Continue For
                                        End If
                                    Else
                                        Network = NodeName
                                        RemoteSCADAHost = ""
                                    End If
                                    Dim NewNetworkNode As ClassAlarmNotificationNetworkNode
                                    If Not colNetworkNodes.ContainsKey(Network & ".RemoteSCADAHost." & RemoteSCADAHost) Then
                                        'Create the New Node
                                        NewNetworkNode = New ClassAlarmNotificationNetworkNode(Network, RemoteSCADAHost)
                                        colNetworkNodes.Add(Network & ".RemoteSCADAHost." & RemoteSCADAHost, NewNetworkNode)
                                        NewNetworkNode.StartRuntime()
                                    End If
                                Next
                            End SyncLock
                        End If

                    End If

                Next
            End SyncLock

            OASAlarms.m_LastProcessAlarmCountStep131Step = 100

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: ProcessValues: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: ProcessValues: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' First half of each cycle, active only while runtime is on. It collects every queued packet,
    ''' decides per packet whether to unpack, skip or request a full refresh, updates the per-node
    ''' cache, and then passes new alarms to the groups. Any exception is logged and the cycle ends.
    ''' </summary>
    Private Sub ProcessValuesFromNodes()

        If m_OPCSystemsRuntimeActive Then

            Try

                'Get the DataPoints from each Notification NetworkNode
                Dim ProcessAlarms As New List(Of Object)
                ' Each node's queue is fetched under colNetworkNodes and merged into one list, so
                ' packets from all nodes are handled in one pass with no node lock held during
                ' decoding.
                SyncLock colNetworkNodes
                    Dim AlarmDataQueue() As ClassAlarmData
                    Dim NetworkNode As ClassAlarmNotificationNetworkNode
                    For Each NetworkNode In colNetworkNodes.Values
                        AlarmDataQueue = NetworkNode.GetAlarmDataQueue()
                        If AlarmDataQueue.GetLength(0) > 0 Then
                            ProcessAlarms.AddRange(AlarmDataQueue)
                        End If
                    Next
                End SyncLock

                ' With no packets this cycle, only groups that asked for all alarms are served,
                ' from the cache, in the Else branch below.
                If ProcessAlarms.Count > 0 Then

                    ' Number of flat array slots each alarm takes in an Object-array packet; it is
                    ' reset for every packet from that packet's version.
                    Dim ArrayIncrement As Integer = 13
                    Dim AlarmNumbers As Integer
                    Dim cnt As Integer = 0

                    ' NodesToResync and NodesToDeleteData act as sets of node keys, key and value
                    ' both being the key, so a node is refreshed or purged at most once per cycle
                    ' however many packets triggered it.
                    Dim NodesToResync As New Dictionary(Of String, Object)
                    Dim NodesToDeleteData As New Dictionary(Of String, Object)

                    ' Maps each node key to the alarms unpacked for it this cycle; the list is
                    ' created on first sight of the key even if the packet ends up skipped.
                    Dim AddNeedsAllAlarms As New Dictionary(Of String, Object)

                    Dim NetworkNodeAlarms As Dictionary(Of String, Object)
                    Dim NodeName As String

                    For Each AlarmData As ClassAlarmData In ProcessAlarms

                        Dim ProcessingGood As Boolean = False

                        Dim Alarms() As Object
                        ' Object-array packets carry a header of version, matching index, packet
                        ' type and alarm count at positions 0 to 3, with the alarms from position
                        ' 5 on; protobuf packets expose the same header through AlarmPacket.
                        If AlarmData.UseAlarmDataProtobuf = False Then
                            Alarms = AlarmData.AlarmData
                        End If

                        Dim Network As String = AlarmData.NetworkNode
                        Dim RemoteSCADAHost As String = AlarmData.RemoteSCADAHostingName
                        ' Same key format as colNetworkNodes, so a resync request can find its
                        ' node by this string.
                        Dim NetworkRHKey As String = Network & ".RemoteSCADAHost." & RemoteSCADAHost

                        Dim AllNodeAlarms As List(Of Object)
                        If AddNeedsAllAlarms.ContainsKey(NetworkRHKey) Then
                            AllNodeAlarms = AddNeedsAllAlarms(NetworkRHKey)
                        Else
                            AllNodeAlarms = New List(Of Object)
                            AddNeedsAllAlarms.Add(NetworkRHKey, AllNodeAlarms)
                        End If

                        Dim IncomingDataVersion As Integer
                        Dim AlarmIndex As Integer
                        Dim PacketType As Integer
                        If AlarmData.UseAlarmDataProtobuf Then
                            IncomingDataVersion = AlarmData.AlarmPacket.Version
                            AlarmIndex = AlarmData.AlarmPacket.MatchingIndex
                            PacketType = AlarmData.AlarmPacket.PacketType
                        Else
                            IncomingDataVersion = Alarms(0)
                            AlarmIndex = Alarms(1)
                            PacketType = Alarms(2)
                        End If

                        ' Stride per version: 1 or lower gives 13, 2 or 3 gives 14, 4 gives 15, 5
                        ' gives 18, 6 or higher gives 20. For example a version 5 packet with
                        ' three alarms spans 5 + 3 * 18 = 59 slots.
                        If IncomingDataVersion > 1 Then
                            If IncomingDataVersion >= 4 Then
                                If IncomingDataVersion >= 5 Then
                                    If IncomingDataVersion >= 6 Then
                                        ArrayIncrement = 20
                                    Else
                                        ArrayIncrement = 18
                                    End If
                                Else
                                    ArrayIncrement = 15
                                End If
                            Else
                                ArrayIncrement = 14
                            End If
                        Else
                            ArrayIncrement = 13
                        End If

                        ' ProcessingGood = True means the packet is not unpacked, so packets of
                        ' type 3 never add alarms and never touch the matching indexes.
                        If PacketType = 3 Then
                            ProcessingGood = True
                        End If

                        ' For Object-array packets the count comes from header slot 3; for
                        ' protobuf packets it is the length of the Alarms array, and 0 if that
                        ' array is Nothing.
                        If ProcessingGood = False Then
                            If AlarmData.UseAlarmDataProtobuf = False Then
                                AlarmNumbers = Alarms(3)
                            Else
                                If AlarmData.AlarmPacket.Alarms IsNot Nothing Then
                                    AlarmNumbers = AlarmData.AlarmPacket.Alarms.Length
                                Else
                                    AlarmNumbers = 0
                                End If
                            End If
                        End If

                        If ProcessingGood = False Then
                            SyncLock m_LastMatchingIndexes
                                ' Type 0 resets the sequence for the node: its index becomes the
                                ' new baseline, its cache is dropped, the groups are told to
                                ' delete its data, and anything collected from it earlier this
                                ' cycle is discarded before this packet's alarms are unpacked.
                                If PacketType = 0 Then
                                    ' add clear all instruction
                                    If m_LastMatchingIndexes.ContainsKey(NetworkRHKey) Then
                                        m_LastMatchingIndexes(NetworkRHKey) = AlarmIndex
                                    Else
                                        m_LastMatchingIndexes.Add(NetworkRHKey, AlarmIndex)
                                    End If
                                    SyncLock m_AllAlarmsFromNode
                                        If m_AllAlarmsFromNode.ContainsKey(NetworkRHKey) Then
                                            m_AllAlarmsFromNode.Remove(NetworkRHKey)
                                        End If
                                    End SyncLock
                                    If Not NodesToDeleteData.ContainsKey(NetworkRHKey) Then
                                        NodesToDeleteData.Add(NetworkRHKey, NetworkRHKey)
                                    End If
                                    AllNodeAlarms.Clear()
                                ElseIf m_LastMatchingIndexes.ContainsKey(NetworkRHKey) Then
                                    ' Only a packet whose index is exactly one above the last
                                    ' accepted index passes. With last = 7, index 8 is unpacked,
                                    ' index 7 is a duplicate and skipped, and index 10 is a gap
                                    ' that asks for a full refresh.
                                    Dim LastAlarmIndex As Integer = m_LastMatchingIndexes(NetworkRHKey)
                                    If AlarmIndex > LastAlarmIndex + 1 Then
                                        ' desynchronized mark for all alarm retrieve
                                        If NodesToResync.ContainsKey(NetworkRHKey) = False Then
                                            NodesToResync.Add(NetworkRHKey, NetworkRHKey)
                                        End If
                                        AllNodeAlarms.Clear()
                                        ProcessingGood = True
                                    End If
                                    ' A repeated index is skipped without asking for a resync,
                                    ' since its alarms were already applied.
                                    If AlarmIndex = LastAlarmIndex Then
                                        ProcessingGood = True
                                    End If
                                Else
                                    ' desynchronized mark for all alarm retrieve
                                    If NodesToResync.ContainsKey(NetworkRHKey) = False Then
                                        ' A node with no stored index has not yet sent a type 0
                                        ' packet since start or since the last runtime stop, so
                                        ' its alarms are skipped and a full refresh is requested
                                        ' instead.
                                        NodesToResync.Add(NetworkRHKey, NetworkRHKey)
                                    End If
                                    AllNodeAlarms.Clear()
                                    ProcessingGood = True
                                End If

                                ' The second check handles packets older than the baseline and
                                ' advances the baseline. For a type 0 packet the index was just
                                ' stored, so it passes and the baseline stays the same.
                                If m_LastMatchingIndexes.ContainsKey(NetworkRHKey) Then
                                    Dim LastAlarmIndex As Integer = m_LastMatchingIndexes(NetworkRHKey)
                                    ' With last = 7, index 5 means packets arrived out of order,
                                    ' so the node's alarms for this cycle are dropped and a
                                    ' refresh is requested.
                                    If AlarmIndex < LastAlarmIndex Then
                                        ' desynchronized mark for all alarm retrieve
                                        If NodesToResync.ContainsKey(NetworkRHKey) = False Then
                                            NodesToResync.Add(NetworkRHKey, NetworkRHKey)
                                        End If
                                        AllNodeAlarms.Clear()
                                        ProcessingGood = True
                                    End If
                                    If ProcessingGood = False Then
                                        ' The baseline moves only when the packet is accepted;
                                        ' after a gap it stays put, so later packets from that
                                        ' node keep failing the check until a type 0 packet
                                        ' arrives.
                                        m_LastMatchingIndexes(NetworkRHKey) = AlarmIndex
                                    End If
                                Else
                                    ' desynchronized mark for all alarm retrieve
                                    If NodesToResync.ContainsKey(NetworkRHKey) = False Then
                                        NodesToResync.Add(NetworkRHKey, NetworkRHKey)
                                    End If
                                    AllNodeAlarms.Clear()
                                    ProcessingGood = True
                                End If
                            End SyncLock
                        End If

                        Dim AlarmOffset As Integer

                        If ProcessingGood = False Then

                            ' if we get here process them.

                            If PacketType = 3 Then
                                ' Type 3 packets are already excluded above, so in practice alarms
                                ' are read starting from slot 5.
                                AlarmOffset = 6
                            Else
                                AlarmOffset = 5
                            End If
                            ' Each alarm has its own Try with an empty Catch, so a short or
                            ' malformed packet loses only the alarms that fail to read and the
                            ' rest are still kept.
                            For i = 0 To AlarmNumbers - 1
                                Try
                                    ' Position of alarm i's first slot: with stride 20, alarm 0
                                    ' starts at 5, alarm 1 at 25 and alarm 2 at 45.
                                    Dim CurrentAlarm As Integer = AlarmOffset + i * ArrayIncrement
                                    Dim AlarmType As String
                                    Dim Active As Boolean
                                    Dim Acked As Boolean
                                    Dim AlarmPriority As Integer
                                    Dim AlarmGroup As String
                                    If AlarmData.UseAlarmDataProtobuf = False Then
                                        AlarmType = Alarms(CurrentAlarm + 1)
                                        Active = Alarms(CurrentAlarm + 5)
                                        Acked = Alarms(CurrentAlarm + 6)
                                        AlarmPriority = Alarms(CurrentAlarm + 3)
                                        AlarmGroup = Alarms(CurrentAlarm + 2)
                                        ' Version 6 and later also pass slots +15, +16 and +17, in
                                        ' the argument positions where the protobuf branch passes
                                        ' AlarmLimit, Document and Comment. Slots +13 and +14 are
                                        ' not read.
                                        If IncomingDataVersion >= 6 Then
                                            AllNodeAlarms.Add(New ClassAlarmNotificationData(Network,
                                                                                                 RemoteSCADAHost,
                                                                                                 Alarms(CurrentAlarm + 0),
                                                                                                 Alarms(CurrentAlarm + 1),
                                                                                                 Alarms(CurrentAlarm + 2),
                                                                                                 Alarms(CurrentAlarm + 3),
                                                                                                 Alarms(CurrentAlarm + 4),
                                                                                                 Alarms(CurrentAlarm + 5),
                                                                                                 Alarms(CurrentAlarm + 6),
                                                                                                 Alarms(CurrentAlarm + 7),
                                                                                                 Alarms(CurrentAlarm + 8),
                                                                                                 Alarms(CurrentAlarm + 9),
                                                                                                 Alarms(CurrentAlarm + 10),
                                                                                                 Alarms(CurrentAlarm + 11),
                                                                                                 Alarms(CurrentAlarm + 12),
                                                                                                 Alarms(CurrentAlarm + 15),
                                                                                                 Alarms(CurrentAlarm + 16),
                                                                                                 Alarms(CurrentAlarm + 17)))
                                        Else
                                            ' Older packets fill those last three arguments with
                                            ' 0, "" and "", so every ClassAlarmNotificationData
                                            ' has the same shape whatever the packet version.
                                            AllNodeAlarms.Add(New ClassAlarmNotificationData(Network,
                                                                                             RemoteSCADAHost,
                                                                                             Alarms(CurrentAlarm + 0),
                                                                                             Alarms(CurrentAlarm + 1),
                                                                                             Alarms(CurrentAlarm + 2),
                                                                                             Alarms(CurrentAlarm + 3),
                                                                                             Alarms(CurrentAlarm + 4),
                                                                                             Alarms(CurrentAlarm + 5),
                                                                                             Alarms(CurrentAlarm + 6),
                                                                                             Alarms(CurrentAlarm + 7),
                                                                                             Alarms(CurrentAlarm + 8),
                                                                                             Alarms(CurrentAlarm + 9),
                                                                                             Alarms(CurrentAlarm + 10),
                                                                                             Alarms(CurrentAlarm + 11),
                                                                                             Alarms(CurrentAlarm + 12),
                                                                                             0,
                                                                                             "",
                                                                                             ""))

                                        End If
                                    Else
                                        ' Protobuf alarms are indexed directly by i and need no
                                        ' stride; the named fields are passed in the same argument
                                        ' order as slots +0 to +12 of the array form.
                                        AlarmType = AlarmData.AlarmPacket.Alarms(i).AlarmType
                                        Active = AlarmData.AlarmPacket.Alarms(i).Active
                                        Acked = AlarmData.AlarmPacket.Alarms(i).Acked
                                        AlarmPriority = AlarmData.AlarmPacket.Alarms(i).Priority
                                        AlarmGroup = AlarmData.AlarmPacket.Alarms(i).Group
                                        AllNodeAlarms.Add(New ClassAlarmNotificationData(Network,
                                                                                             RemoteSCADAHost,
                                                                                             AlarmData.AlarmPacket.Alarms(i).AlarmID,
                                                                                             AlarmData.AlarmPacket.Alarms(i).AlarmType,
                                                                                             AlarmData.AlarmPacket.Alarms(i).Group,
                                                                                             AlarmData.AlarmPacket.Alarms(i).Priority,
                                                                                             AlarmData.AlarmPacket.Alarms(i).Text,
                                                                                             AlarmData.AlarmPacket.Alarms(i).Active,
                                                                                             AlarmData.AlarmPacket.Alarms(i).Acked,
                                                                                             AlarmData.AlarmPacket.Alarms(i).TimeDelay,
                                                                                             AlarmData.AlarmPacket.Alarms(i).AlarmValue,
                                                                                             AlarmData.AlarmPacket.Alarms(i).ClearedValue,
                                                                                             AlarmData.AlarmPacket.Alarms(i).AlarmDateTime,
                                                                                             AlarmData.AlarmPacket.Alarms(i).ClearedDateTime,
                                                                                             AlarmData.AlarmPacket.Alarms(i).AckedDateTime,
                                                                                             AlarmData.AlarmPacket.Alarms(i).AlarmLimit,
                                                                                             AlarmData.AlarmPacket.Alarms(i).Document,
                                                                                             AlarmData.AlarmPacket.Alarms(i).Comment))

                                    End If

                                    cnt += 1

                                Catch ex As Exception

                                End Try

                            Next

                        End If

                    Next

                    ' Each group purges its data for nodes that sent a type 0 packet this cycle.
                    ' This runs before the new alarms are handed out, so the fresh state is not
                    ' purged with the old.
                    If NodesToDeleteData.Count > 0 Then
                        Dim NodesToDelete(NodesToDeleteData.Count - 1) As String
                        NodesToDeleteData.Keys.CopyTo(NodesToDelete, 0)
                        SyncLock colNotifications
                            For Each Notification As ClassAlarmNotification In colNotifications.Values
                                Notification.DeleteDataForNodes(NodesToDelete)
                            Next
                        End SyncLock
                    End If

                    'Further Process the DataPoints

                    'Look for All Node Alarms Data loss for Each Notification needing All Node Alarms
                    'Check every Alarm Notification

                    'We need to process the Desync Collection list and determine if we need to set AllAlarms = True
                    If NodesToResync.Count > 0 Then
                        ' Only nodes still present in colNetworkNodes can be asked to refresh; a
                        ' key with no node is ignored.
                        SyncLock colNetworkNodes
                            For Each tag As String In NodesToResync.Keys
                                If colNetworkNodes.ContainsKey(tag) Then
                                    'Do a clear all alarms for this Network Node
                                    CType(colNetworkNodes(tag), ClassAlarmNotificationNetworkNode).RefreshAllAlarmDataFromNetworkNode()
                                End If
                            Next
                        End SyncLock
                    End If

                    'AddNeedsAllAlarms Is the list of NodeAlarms per NodeName - from all Network Node DataBlocks in this Process Cycle
                    If AddNeedsAllAlarms.Count > 0 Then
                        ' Nodes whose packets were all skipped have an empty list and are passed
                        ' over, so the groups only see batches that carry alarms.
                        For Each dicitem As KeyValuePair(Of String, Object) In AddNeedsAllAlarms
                            Dim NewAlarms As List(Of Object) = dicitem.Value
                            If NewAlarms.Count > 0 Then

                                Dim NetworkNodeName As String = dicitem.Key

                                ' Converted to a typed array once per node, outside the locks, and
                                ' then passed to every group.
                                Dim AddNeedsAllAlarmsData() As ClassAlarmNotificationData = NewAlarms.Cast(Of ClassAlarmNotificationData)().ToArray()
                                ' The cache is created per node on first use and keeps one entry
                                ' per AlarmID, so it always holds the latest known state of each
                                ' alarm from that node.
                                SyncLock m_AllAlarmsFromNode
                                    If m_AllAlarmsFromNode.ContainsKey(NetworkNodeName) Then
                                        NetworkNodeAlarms = m_AllAlarmsFromNode(NetworkNodeName)
                                    Else
                                        NetworkNodeAlarms = New Dictionary(Of String, Object)
                                        m_AllAlarmsFromNode.Add(NetworkNodeName, NetworkNodeAlarms)
                                    End If
                                    For Each alarmdata As ClassAlarmNotificationData In NewAlarms
                                        ' A later packet for the same AlarmID replaces the earlier
                                        ' entry; within one batch the last occurrence wins.
                                        If NetworkNodeAlarms.ContainsKey(alarmdata.AlarmID) Then
                                            NetworkNodeAlarms(alarmdata.AlarmID) = alarmdata
                                        Else
                                            NetworkNodeAlarms.Add(alarmdata.AlarmID, alarmdata)
                                        End If
                                    Next
                                End SyncLock

                                SyncLock colNotifications
                                    For Each Notification As ClassAlarmNotification In colNotifications.Values
                                        ' A group that asked for all alarms gets the full cache of
                                        ' every node it has, including the alarms just merged
                                        ' above, and its flag is cleared so this replay happens
                                        ' once.
                                        If Notification.NeedsAllAlarms Then
                                            Notification.NeedsAllAlarms = False
                                            'We need to send all Alarms data to this Notification
                                            SyncLock m_AllAlarmsFromNode
                                                For Each Dictionaryitem2 As KeyValuePair(Of String, Object) In m_AllAlarmsFromNode
                                                    NodeName = Dictionaryitem2.Key
                                                    If Notification.HasNetworkNode(NodeName) Then
                                                        NetworkNodeAlarms = Dictionaryitem2.Value
                                                        If NetworkNodeAlarms.Count > 0 Then
                                                            Dim AllNodeAlarms(NetworkNodeAlarms.Count - 1) As ClassAlarmNotificationData
                                                            NetworkNodeAlarms.Values.CopyTo(AllNodeAlarms, 0)
                                                            'Process the Alarms for this Notification and NetworkNode
                                                            Notification.ProcessValues(NodeName, AllNodeAlarms)
                                                        End If
                                                    End If
                                                Next
                                            End SyncLock
                                        End If
                                        ' The batch goes to every group without a HasNetworkNode
                                        ' check here, under the node key it came from, so each
                                        ' group must decide from that key whether the alarms
                                        ' concern it.
                                        Notification.ProcessValues(NetworkNodeName, AddNeedsAllAlarmsData)
                                    Next
                                End SyncLock
                            End If

                        Next
                    End If

                Else

                    'If there are no Data Values then
                    SyncLock colNotifications
                        ' Quiet cycle: the same replay from the cache serves groups that set
                        ' NeedsAllAlarms, so a request is answered within one cycle even when no
                        ' packets arrive.
                        Dim NetworkNodeAlarms As Dictionary(Of String, Object)
                        Dim NodeName As String
                        For Each Notification As ClassAlarmNotification In colNotifications.Values
                            If Notification.NeedsAllAlarms Then
                                Notification.NeedsAllAlarms = False
                                'We need to send all Alarms data to this Notification
                                SyncLock m_AllAlarmsFromNode
                                    For Each Dictionaryitem2 As KeyValuePair(Of String, Object) In m_AllAlarmsFromNode
                                        NodeName = Dictionaryitem2.Key
                                        If Notification.HasNetworkNode(NodeName) Then
                                            NetworkNodeAlarms = Dictionaryitem2.Value
                                            If NetworkNodeAlarms.Count > 0 Then
                                                Dim AllNodeAlarms(NetworkNodeAlarms.Count - 1) As ClassAlarmNotificationData
                                                NetworkNodeAlarms.Values.CopyTo(AllNodeAlarms, 0)
                                                'Process the Alarms for this Notification and NetworkNode
                                                Notification.ProcessValues(NodeName, AllNodeAlarms)
                                            End If
                                        End If
                                    Next
                                End SyncLock
                            End If
                        Next
                    End SyncLock
                End If

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmNotifications: ProcessValuesFromNodes: Main Exception: " & ex.Message)
                If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: ProcessValuesFromNodes: Main Exception: " & ex.Message)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Runs every 10 s and compares the processing counter with its last value. Six unchanged
    ''' checks, about 60 s, log that the loop has stopped, and the next change after that logs that
    ''' it is running again.
    ''' </summary>
    Private Sub MonitorThread(ByVal state As Object)

        'This is the Timer Callback so we make sure we can only have one executing instance
        If Not m_InThreadMonitor Then

            m_InThreadMonitor = True

            ' An unchanged counter means no processing cycle finished in the last 10 s, which can
            ' be a hang or a cycle still running after a slow call.
            If m_LastProcessValuesMasterThreadCount = m_ProcessValuesMasterThreadCount Then
                m_StuckCount += 1
                ' The test is equality rather than at least 6, so the stopped message is logged
                ' once per stall however long it lasts.
                If m_StuckCount = 6 Then
                    'If stuck is 60 seconds
                    If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotifications: ProcessValuesMaster Thread is Stopped")
                End If
            Else
                m_LastProcessValuesMasterThreadCount = m_ProcessValuesMasterThreadCount
                ' The running message is logged only when a stopped message was logged before, so
                ' short pauses of under 60 s stay silent.
                If m_StuckCount >= 6 Then
                    If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("ClassAlarmNotifications: ProcessValuesMaster Thread is Running")
                End If
                m_StuckCount = 0
            End If

            m_InThreadMonitor = False

        End If

    End Sub

    ''' <summary>
    ''' The 100 ms timer callback. It ingests node packets first, then runs the groups, so alarms
    ''' received this cycle are processed in the same tick. Ticks that arrive while a cycle is still
    ''' running are dropped.
    ''' </summary>
    Private Sub ProcessValuesMaster(ByVal state As Object)

        'This is the Timer Callback so we make sure we can only have one executing instance
        If Not m_InProcessValuesMaster Then

            ' Both callees catch their own exceptions, which is what makes sure the flag is
            ' cleared again at the end; an exception escaping them would leave it set and stop all
            ' later cycles.
            m_InProcessValuesMaster = True

            'Process Data From Datasource Nodes
            ProcessValuesFromNodes()

            ' Runs after ingestion so each group's ProcessValuesMaster sees the alarms just passed
            ' to it.
            ProcessValues()

            'Increment State machine Thread Count
            m_ProcessValuesMasterThreadCount += 1

            ' Cleared only after the counter is bumped, so MonitorThread sees progress only for
            ' cycles that ran to the end.
            m_InProcessValuesMaster = False

        End If

    End Sub

#End Region

End Class
