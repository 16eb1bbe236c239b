' Receives alarm acknowledgements, comments and latch resets, checks the caller's security group,
' and queues the work for batch processing instead of applying it right away. The local ack paths
' put ClassAlarmIDsWithUser items on colAlarmAcksQueue. Acks and latch resets meant for redundant
' services go on the two to-remote queues, which ProcessAlarmAcksToRemoteServices drains as
' batches and sends to every configured endpoint. ProcessAlarmComments drains
' colAlarmCommentsQueue into the live alarm collections, queues matching inactive alarms for
' deletion, and passes pending OPC UA AE comments to the AE servers. Every producer locks the same
' queue field that its consumer locks.
Imports System.Collections.Concurrent

Partial Friend Class OASAlarms

    ''' <summary>
    ''' Sends one batch of pending acks and latch resets to each endpoint in
    ''' ModuleCommon.NetworkNodesToAckRedudantServices. The Object parameter fits a timer or
    ''' thread-pool callback signature and is never read. A batch is removed from its queue before
    ''' any endpoint is contacted, so an endpoint that fails is not retried with those items on a
    ''' later call.
    ''' </summary>
    Private Shared Sub ProcessAlarmAcksToRemoteServices(state As Object)
        ' Re-entry guard: a call that starts while a previous one is still running returns at
        ' once, and the pending items stay queued for the next call. The flag is cleared on every
        ' exit path below.
        If m_InProcessAlarmAcksToRemoteServices = True Then Exit Sub
        m_InProcessAlarmAcksToRemoteServices = True
        OASProcess.ThreadCountProcessAlarmAcksToRemoteServices += 1
        Try
            ' Starts as a zero-length array, so the emptiness test below works when nothing was
            ' queued.
            Dim AckAlarmsWithUserArray(-1) As ClassAlarmIDsAndUser
            SyncLock m_AckAlarmsWithUserToRemoteServicesQueue
                If m_AckAlarmsWithUserToRemoteServicesQueue.Count > 0 Then
                    ReDim AckAlarmsWithUserArray(m_AckAlarmsWithUserToRemoteServicesQueue.Count - 1)
                    m_AckAlarmsWithUserToRemoteServicesQueue.CopyTo(AckAlarmsWithUserArray, 0)
                    ' The queue is copied and the copied items are then dequeued while its lock is
                    ' held, so each item is sent in exactly one batch. Every enqueuer locks this
                    ' same field before adding, which keeps the copy and the removal atomic
                    ' against them.
                    For ackIndex As Integer = 0 To AckAlarmsWithUserArray.Length - 1
                        ' The loop runs once per copied item, so it removes exactly the items that
                        ' were copied and nothing enqueued later.
                        Dim removedAck As Object = Nothing
                        m_AckAlarmsWithUserToRemoteServicesQueue.TryDequeue(removedAck)
                    Next
                End If
            End SyncLock

            Dim LatchResetsArray(-1) As Object
            SyncLock m_LatchResetsToRemoteServicesQueue
                If m_LatchResetsToRemoteServicesQueue.Count > 0 Then
                    ReDim LatchResetsArray(m_LatchResetsToRemoteServicesQueue.Count - 1)
                    m_LatchResetsToRemoteServicesQueue.CopyTo(LatchResetsArray, 0)
                    ' Pending latch resets are taken as one batch by copying them and putting an
                    ' empty queue in place of the old one. Each item is the two-string array
                    ' {FullTagPath, AlarmLatchType} built by AddAlarmIDToLatchReset.
                    m_LatchResetsToRemoteServicesQueue = New ConcurrentQueue(Of Object)
                End If
            End SyncLock

            ' Returns when both batches are empty, so no remote connection is opened.
            If AckAlarmsWithUserArray.GetLength(0) < 1 And LatchResetsArray.GetLength(0) < 1 Then
                m_InProcessAlarmAcksToRemoteServices = False
                Exit Sub
            End If

            ' With no endpoints configured, the batches already taken from the queues are dropped
            ' and not requeued.
            If ModuleCommon.NetworkNodesToAckRedudantServices.GetLength(0) < 1 Then
                m_InProcessAlarmAcksToRemoteServices = False
                Exit Sub
            End If

            Dim remoteOasService As BrilaRel.IOPCWCF
            Dim RemoteService As String
            Dim LDCHost As String = ""
            ' Each endpoint has its own Try, so a failing endpoint is logged and the loop moves on
            ' to the next one with the same batches.
            For Each WCFEndpoint As String In ModuleCommon.NetworkNodesToAckRedudantServices
                Try
                    Select Case WCFEndpoint.ToUpper
                        ' The comparison uses the upper-cased endpoint, so any casing of
                        ' "localhost" is skipped and nothing is sent to it.
                        Case "LOCALHOST"
                        Case Else
                            ' An endpoint may name a routed host after ".RemoteSCADAHost.", which
                            ' is 17 characters long. For example, "NodeA.RemoteSCADAHost.NodeB"
                            ' gives position 5, so RemoteService becomes "NodeA" and LDCHost
                            ' becomes "NodeB".
                            Dim position As Integer = WCFEndpoint.IndexOf(".RemoteSCADAHost.")
                            ' A result below 1 covers both "not found" (-1) and a marker at the
                            ' very start. In both cases the whole string is used as the service
                            ' and no routing host is set.
                            If position < 1 Then
                                RemoteService = WCFEndpoint
                                LDCHost = ""
                            Else
                                RemoteService = WCFEndpoint.Remove(position)
                                LDCHost = WCFEndpoint.Remove(0, position + 17)
                            End If
                            ' When this returns Nothing, the endpoint is skipped without an error
                            ' being logged.
                            remoteOasService = OASNetwork.GetWCFZalreZo(RemoteService, LDCHost, False)
                            If remoteOasService IsNot Nothing Then
                                For Each ackItem As ClassAlarmIDsAndUser In AckAlarmsWithUserArray
                                    ' Each ack item is sent in its own call. The remote service's
                                    ' UseProtobuf decides between the protobuf packet format and
                                    ' the older object-array format.
                                    If remoteOasService.UseProtobuf Then
                                        Dim strmMethod As New IO.MemoryStream
                                        Dim PBArg As New BrilaRel.Ver_User_Pass_String_Strings_Bool
                                        PBArg.Version = 2
                                        'OLD compatibility - Do not change
                                        PBArg.UserName = ackItem.SecUserName
                                        PBArg.EncryptedPassword = ackItem.SecPasswordEncrypted
                                        ' Services below version 311 get the plain user name and
                                        ' encrypted password. For newer services reached through a
                                        ' routed host, the user name is blanked and the password
                                        ' field holds the ComputeABAsString result. Newer services
                                        ' reached directly keep the values set just above.
                                        If remoteOasService.OASVersion < 311 Then
                                            PBArg.UserName = ackItem.SecUserName
                                            PBArg.EncryptedPassword = ackItem.SecPasswordEncrypted
                                        ElseIf LDCHost <> "" Then
                                            PBArg.UserName = ""
                                            PBArg.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(ackItem.SecUserName, ackItem.SecPasswordEncrypted)
                                        End If
                                        ' BoolValue is True for every forwarded ack.
                                        PBArg.StringValues = ackItem.AlarmIDs
                                        PBArg.StringValue = ackItem.User
                                        PBArg.BoolValue = True

                                        ' The argument is serialized first, and those bytes then
                                        ' become DataAsBytes of an outer OASPacket, which is
                                        ' serialized again for sending.
                                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Ver_User_Pass_String_Strings_Bool)(strmMethod, PBArg)
                                        Dim ArgBytes() As Byte = strmMethod.ToArray

                                        Dim strmPacket As New IO.MemoryStream
                                        Dim PBPacket As New BrilaRel.OASPacket
                                        ' A routed send sets packet Version 2 with LDCMode 1 and
                                        ' the host name. A direct send uses Version 1 with no
                                        ' routing fields.
                                        If LDCHost <> "" Then
                                            PBPacket.Version = 2
                                            PBPacket.LDCMode = 1
                                            PBPacket.LDCHost = LDCHost
                                        Else
                                            PBPacket.Version = 1
                                        End If
                                        ' Acks use command number 342, and the latch-reset packet
                                        ' below uses 343, with the same packet layout.
                                        PBPacket.CommandNumber = 342
                                        PBPacket.DataAsBytes = ArgBytes
                                        ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(strmPacket, PBPacket)
                                        Dim PacketBytes() As Byte = strmPacket.ToArray

                                        ' Each ack is sent with the credentials stored on that ack
                                        ' item. The last argument tells the call whether the
                                        ' packet is routed.
                                        remoteOasService.SecureBrilaRel(PacketBytes, ackItem.SecUserName, ackItem.SecPasswordEncrypted, LDCHost <> "")
                                    Else
                                        ' The legacy payload names the remote method
                                        ' "SecureAckAlarmsWithUser". A routed call adds the prefix
                                        ' {2, 1, LDCHost, ""}, while a direct call starts with 1.
                                        If LDCHost <> "" Then
                                            remoteOasService.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, LDCHost, "", "SecureAckAlarmsWithUser", New Object() {2, ackItem.SecUserName, ackItem.SecPasswordEncrypted, ackItem.AlarmIDs, ackItem.User, True}}))
                                        Else
                                            remoteOasService.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "SecureAckAlarmsWithUser", New Object() {2, ackItem.SecUserName, ackItem.SecPasswordEncrypted, ackItem.AlarmIDs, ackItem.User, True}}))
                                        End If
                                    End If
                                Next
                                ' Latch resets go once per endpoint, after that endpoint's acks,
                                ' as a single message holding the whole batch.
                                If LatchResetsArray.GetLength(0) > 0 Then
                                    If remoteOasService.UseProtobuf Then
                                        Dim strmLatches As New IO.MemoryStream
                                        ' Each queued two-string item is wrapped in its own
                                        ' Strings_Array so that the batch serializes as an array
                                        ' of string arrays.
                                        Dim PBArg(LatchResetsArray.Length - 1) As BrilaRel.Strings_Array
                                        For ii As Integer = 0 To LatchResetsArray.Length - 1
                                            Dim SA As New BrilaRel.Strings_Array
                                            SA.theStrings = LatchResetsArray(ii)
                                            PBArg(ii) = SA
                                        Next
                                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Strings_Array())(strmLatches, PBArg)
                                        Dim ArgBytes() As Byte = strmLatches.ToArray

                                        Dim strmPacket As New IO.MemoryStream
                                        Dim PBPacket As New BrilaRel.OASPacket
                                        If LDCHost <> "" Then
                                            PBPacket.Version = 2
                                            PBPacket.LDCMode = 1
                                            PBPacket.LDCHost = LDCHost
                                        Else
                                            PBPacket.Version = 1
                                        End If
                                        PBPacket.CommandNumber = 343
                                        PBPacket.DataAsBytes = ArgBytes
                                        ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(strmPacket, PBPacket)
                                        Dim PacketBytes() As Byte = strmPacket.ToArray

                                        ' Unlike acks, latch resets are sent with the service
                                        ' account credentials, not per-user ones.
                                        remoteOasService.SecureBrilaRel(PacketBytes, ModuleCommon.ServiceUserName, ModuleCommon.EncryptedServicePassword, LDCHost <> "")
                                    Else
                                        If LDCHost <> "" Then
                                            ' The legacy form sends the raw object array under
                                            ' "SecureLatchResets", which on the receiving side
                                            ' matches SecureLatchResets below.
                                            remoteOasService.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, LDCHost, "", "SecureLatchResets", New Object() {2, LatchResetsArray}}))
                                        Else
                                            remoteOasService.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "SecureLatchResets", New Object() {2, LatchResetsArray}}))
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                Catch ex As Exception
                    ' Only the endpoint is logged, not the exception message.
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessAlarmAcksToRemoteServices: Remote Service was not acknolwedeged: " & WCFEndpoint)
                End Try
            Next
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessAlarmAcksToRemoteServices: Main Exception: " & ex.Message)
        End Try
        ' Runs after both the normal path and the outer catch, so an exception never leaves the
        ' guard set.
        m_InProcessAlarmAcksToRemoteServices = False
    End Sub
    ''' <summary>
    ''' Checks the request and the caller's ack rights, then queues the IDs for local
    ''' acknowledgement with an empty user name. Success returns the one-element array {"Success"},
    ''' and every failure returns {"Error", reason}.
    ''' </summary>
    Private Shared Function localAckAlarms(SecUserName As String, SecPasswordEncrypted As String, AlarmIDs() As String, localMasterOverride As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            If AlarmIDs Is Nothing Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "No Alarms were specified to acknowledged"
                Return ReturnStrings
            End If
            ' An array with no elements is rejected the same way as Nothing.
            If AlarmIDs.GetLength(0) < 1 Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "No Alarms were specified to acknowledged"
                Return ReturnStrings
            End If
            Dim Security As Boolean = False
            Dim AlarmAckGroupsDisableAll As Boolean
            Dim AlarmAckGroupsIncludeList() As String
            Dim AlarmAckGroupsDisableList() As String
            Dim AlarmAckMinPriority As Integer
            Dim AlarmAckMaxPriority As Integer
            ' Security is looked up only when there is no local master override and security is
            ' not globally disabled. Otherwise Security stays False and the priority range and
            ' group lists keep their defaults (0 and Nothing).
            If localMasterOverride = False And ModuleCommon.SecurityEnableAll = False Then
                Try
                    Dim sec As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                    If sec Is Nothing Then
                        ReturnStrings(0) = "Error"
                        ReturnStrings(1) = "Could not obtain Security Group to determine access rights"
                        Return ReturnStrings
                    Else
                        ' Filtering is turned on when the group lacks EnableAll or when the
                        ' security subsystem is not yet Ready. Only then are the group's priority
                        ' range and group lists copied for the ack processor to apply.
                        Security = Not sec.EnableAll Or Not OASSecurity.Securities.Ready
                        If Security Then
                            AlarmAckGroupsDisableAll = sec.AlarmAckGroupsDisableAll
                            AlarmAckGroupsIncludeList = sec.AlarmAckGroupsIncludeList
                            AlarmAckGroupsDisableList = sec.AlarmAckGroupsDisableList
                            AlarmAckMinPriority = sec.AlarmAckMinPriority
                            AlarmAckMaxPriority = sec.AlarmAckMaxPriority
                        End If
                    End If
                Catch ex As Exception
                    ReturnStrings(0) = "Error"
                    ReturnStrings(1) = "Could not obtain Security Group to determine access rights"
                    Return ReturnStrings
                End Try
            End If
            ' The limits are stored with the queued item, so they are checked when
            ' colAlarmAcksQueue is processed, not here. The call returns Success even if later
            ' filtering skips some IDs.
            Dim ackedAlarm As New ClassAlarmIDsWithUser(AlarmIDs, "", Security, AlarmAckMinPriority, AlarmAckMaxPriority, AlarmAckGroupsDisableAll, AlarmAckGroupsIncludeList, AlarmAckGroupsDisableList)
            SyncLock colAlarmAcksQueue
                colAlarmAcksQueue.Enqueue(ackedAlarm)
            End SyncLock
            ReturnStrings = New String() {"Success"}
            Return ReturnStrings
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAckAlarms: Main Exception: " & ex.Message)
            ReturnStrings = New String() {"Error", "Error Acknowledging Alarms"}
        End Try
        Return ReturnStrings
    End Function
    ''' <summary>
    ''' Forwards a single alarm ID to the redundant services. The service account's credentials are
    ''' used, and its name is also the acknowledging user.
    ''' </summary>
    Private Shared Sub AddAlarmIDToAckRemoteServices(AlarmIDToAck As String)
        Dim strArray As String() = New String() {AlarmIDToAck}
        SyncLock m_AckAlarmsWithUserToRemoteServicesQueue
            m_AckAlarmsWithUserToRemoteServicesQueue.Enqueue(New ClassAlarmIDsAndUser(ModuleCommon.ServiceUserName, ModuleCommon.EncryptedServicePassword, strArray, ModuleCommon.ServiceUserName))
        End SyncLock
    End Sub
    ''' <summary>
    ''' Works like localAckAlarms but records a user name on the acknowledgement and can also queue
    ''' the request for redundant services.
    ''' </summary>
    Private Shared Function localAckAlarmsWithUser(SecUserName As String, SecPasswordEncrypted As String, AlarmIDs() As String, User As String, ResendFromRemoteService As Boolean, localMasterOverride As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            ' When ResendFromRemoteService is True, the ack is applied only locally and is not
            ' queued again for the remote endpoints. The enqueue happens before the checks below,
            ' so it does not depend on them.
            If ResendFromRemoteService = False Then
                'Add to the Queue for processing later
                SyncLock m_AckAlarmsWithUserToRemoteServicesQueue
                    m_AckAlarmsWithUserToRemoteServicesQueue.Enqueue(New ClassAlarmIDsAndUser(SecUserName, SecPasswordEncrypted, AlarmIDs, User))
                End SyncLock
            End If

            Dim UserName As String
            ' An empty User falls back to the login name, so the ack always records someone.
            If User = "" Then UserName = SecUserName Else UserName = User
            If AlarmIDs Is Nothing Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "No Alarms were specified to acknowledged"
                Return ReturnStrings
            End If
            If AlarmIDs.GetLength(0) < 1 Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "No Alarms were specified to acknowledged"
                Return ReturnStrings
            End If
            Dim Security As Boolean = False
            Dim AlarmAckGroupsDisableAll As Boolean
            Dim AlarmAckGroupsIncludeList() As String
            Dim AlarmAckGroupsDisableList() As String
            Dim AlarmAckMinPriority As Integer
            Dim AlarmAckMaxPriority As Integer
            If localMasterOverride = False And ModuleCommon.SecurityEnableAll = False Then
                Try
                    Dim sec As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                    If sec Is Nothing Then
                        ReturnStrings(0) = "Error"
                        ReturnStrings(1) = "Could not obtain Security Group to determine access rights"
                        Return ReturnStrings
                    Else
                        Security = Not sec.EnableAll Or Not OASSecurity.Securities.Ready
                        If Security Then
                            AlarmAckGroupsDisableAll = sec.AlarmAckGroupsDisableAll
                            AlarmAckGroupsIncludeList = sec.AlarmAckGroupsIncludeList
                            AlarmAckGroupsDisableList = sec.AlarmAckGroupsDisableList
                            AlarmAckMinPriority = sec.AlarmAckMinPriority
                            AlarmAckMaxPriority = sec.AlarmAckMaxPriority
                        End If
                    End If
                Catch ex As Exception
                    ReturnStrings(0) = "Error"
                    ReturnStrings(1) = "Could not obtain Security Group to determine access rights"
                    Return ReturnStrings
                End Try
            End If
            ' The resolved UserName is stored with the queued ack. This is where it differs from
            ' localAckAlarms, which passes an empty user.
            Dim ackedAlarm As New ClassAlarmIDsWithUser(AlarmIDs, UserName, Security, AlarmAckMinPriority, AlarmAckMaxPriority, AlarmAckGroupsDisableAll, AlarmAckGroupsIncludeList, AlarmAckGroupsDisableList)
            SyncLock colAlarmAcksQueue
                colAlarmAcksQueue.Enqueue(ackedAlarm)
            End SyncLock
            ReturnStrings = New String() {"Success"}
            Return ReturnStrings
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAckAlarmsWithUser: Main Exception: " & ex.Message)
            ReturnStrings = New String() {"Error", "Error Acknowledging Alarms"}
        End Try
        Return ReturnStrings
    End Function
    Friend Shared Function SecureAckAlarms(SecUserName As String, SecPasswordEncrypted As String, AlarmIDs() As String, localMasterOverride As Boolean) As String()
        Return localAckAlarms(SecUserName, SecPasswordEncrypted, AlarmIDs, localMasterOverride)
    End Function
    ''' <summary>
    ''' Chooses the acknowledging user the same way the callee does, then delegates. An exception in
    ''' this wrapper returns its message in the second element.
    ''' </summary>
    Friend Shared Function SecureAckAlarmsWithUser(SecUserName As String, SecPasswordEncrypted As String, AlarmIDs() As String, User As String, ResendFromRemoteService As Boolean, localMasterOverride As Boolean) As String()
        Try
            Dim UserName As String
            If User = "" Then UserName = SecUserName Else UserName = User
            Return localAckAlarmsWithUser(SecUserName, SecPasswordEncrypted, AlarmIDs, UserName, ResendFromRemoteService, localMasterOverride)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAckAlarmsWithUser: Main Exception: " & ex.Message)
            Return {"Error", "SecureAckAlarmsWithUser error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Only enqueues the raw group string without parsing or checking it. The same holds for the
    ''' ID-based methods below, each of which has its own queue.
    ''' </summary>
    Friend Shared Sub AckAlarms(AlarmGroups As String)
        SyncLock AlarmGroupsToAckQueue
            AlarmGroupsToAckQueue.Enqueue(AlarmGroups)
        End SyncLock
    End Sub
    Friend Shared Sub AckAlarmIDs(AlarmIDs As String)
        SyncLock AlarmIDsToAckQueue
            AlarmIDsToAckQueue.Enqueue(AlarmIDs)
        End SyncLock
    End Sub

    Friend Shared Sub AckNotKeepAlarmIDs(AlarmIDs As String)
        SyncLock AlarmIDsToAckNotKeepQueue
            AlarmIDsToAckNotKeepQueue.Enqueue(AlarmIDs)
        End SyncLock
    End Sub

    Friend Shared Sub UnAckAlarmIDs(AlarmIDs As String)
        SyncLock AlarmIDsToUnAckQueue
            AlarmIDsToUnAckQueue.Enqueue(AlarmIDs)
        End SyncLock
    End Sub
    Friend Shared Sub RemoveAckAlarmIDs(AlarmIDs As String)
        SyncLock AlarmIDsToRemoveAckQueue
            AlarmIDsToRemoveAckQueue.Enqueue(AlarmIDs)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies queued comments to the alarms in colAlarms, then sends pending OPC UA AE comments to
    ''' the AE servers. Changed alarms are written to the alarm log and put into colNewAlarms,
    ''' replacing any earlier entry under the same key.
    ''' </summary>
    Private Shared Sub ProcessAlarmComments()
        Try
            ' Outside runtime, the queued comments are thrown away by putting an empty queue in
            ' place of the old one.
            If OASRuntime.m_InRuntime = False Then
                SyncLock colAlarmCommentsQueue
                    colAlarmCommentsQueue = New ConcurrentQueue(Of Object)
                End SyncLock
                Exit Sub
            End If
            Dim AddAlarmsToDelete As New List(Of Object)
            ' Removal by comment text is active only when the configured text is not empty.
            Dim CheckRemove As Boolean = ModuleCommon.RemoveAlarmsWithCommentContaining <> ""
            SyncLock colAlarmCommentsQueue
                ' Exit Sub inside SyncLock still releases the lock, because SyncLock frees its
                ' lock on every exit path.
                If colAlarmCommentsQueue.Count < 1 Then Exit Sub

                ' The whole queue is drained while the lock is held, so localCommentAlarm callers
                ' wait until this batch is done.
                While (colAlarmCommentsQueue.Count > 0)
                    Dim dequeuedItem As Object = Nothing
                    colAlarmCommentsQueue.TryDequeue(dequeuedItem)
                    Dim NextComment As ClassAlarmComment = dequeuedItem
                    Dim AlarmID As String = NextComment.AlarmID
                    Dim Alarm As ClassAlarm = Nothing
                    If colAlarms.ContainsKey(AlarmID) Then Alarm = colAlarms(AlarmID)
                    If ModuleCommon.RetainAllRealtimeAlarms Then
                        'Search key may not have Alarm Number. Check with that as well
                        If Alarm IsNot Nothing Then
                            ' SetComment gets the add and edit rights captured when the comment
                            ' was queued. The log and the new-alarms collection are updated only
                            ' when it returns True.
                            If Alarm.SetComment(NextComment.Comment, NextComment.AllowAddComment, NextComment.AllowEditComment, NextComment.User) Then
                                Call OASAlarmLog.UpdateAlarmLogData(Alarm)
                                If colNewAlarms.ContainsKey(AlarmID) = True Then
                                    colNewAlarms(AlarmID) = Alarm
                                Else
                                    colNewAlarms.Add(AlarmID, Alarm)
                                End If
                            End If
                        Else
                            Try
                                ' The fallback lookup drops the last 18 characters of the ID. An
                                ' ID shorter than that throws, and the empty Catch skips that
                                ' comment. From here on the shorter ID is used as the key for
                                ' colNewAlarms and for deletion.
                                AlarmID = AlarmID.Remove(AlarmID.Length - 18)
                                Alarm = Nothing
                                If colAlarms.ContainsKey(AlarmID) Then Alarm = colAlarms(AlarmID)
                                If Alarm IsNot Nothing Then
                                    If Alarm.SetComment(NextComment.Comment, NextComment.AllowAddComment, NextComment.AllowEditComment, NextComment.User) Then
                                        Call OASAlarmLog.UpdateAlarmLogData(Alarm)
                                        If colNewAlarms.ContainsKey(AlarmID) = True Then
                                            colNewAlarms(AlarmID) = Alarm
                                        Else
                                            colNewAlarms.Add(AlarmID, Alarm)
                                        End If
                                    End If
                                End If
                            Catch
                            End Try
                        End If
                    Else
                        If Alarm IsNot Nothing Then
                            If Alarm.SetComment(NextComment.Comment, NextComment.AllowAddComment, NextComment.AllowEditComment, NextComment.User) Then
                                Call OASAlarmLog.UpdateAlarmLogData(Alarm)
                                If colNewAlarms.ContainsKey(AlarmID) = True Then
                                    colNewAlarms(AlarmID) = Alarm
                                Else
                                    colNewAlarms.Add(AlarmID, Alarm)
                                End If
                            End If
                        End If
                    End If
                    If Alarm IsNot Nothing Then
                        ' An alarm is queued for deletion only when it is inactive and its comment
                        ' contains the configured text. For example, with the text "clear", an
                        ' inactive alarm commented "clear me" is removed.
                        If CheckRemove = True AndAlso Alarm.Active = False AndAlso Alarm.Comment.Contains(ModuleCommon.RemoveAlarmsWithCommentContaining) Then
                            AddAlarmsToDelete.Add(AlarmID)
                        End If
                    End If
                End While
            End SyncLock
            If AddAlarmsToDelete.Count > 0 Then
                ' IDs are collected during the drain and enqueued afterwards, so the comments lock
                ' and the delete-queue lock are never held together.
                SyncLock colAlarmToDeleteQueue
                    For Each AlarmIDToDelete As String In AddAlarmsToDelete
                        colAlarmToDeleteQueue.Enqueue(AlarmIDToDelete)
                    Next
                End SyncLock
            End If
            Dim aryAlarmIDsToCommentInOPCUAAE As New List(Of String)
            Dim aryCommentsToCommentInOPCUAAE As New List(Of String)
            ' Pending AE comments are copied into parallel ID and comment lists and the dictionary
            ' is cleared under its lock, so entries added later wait for the next call.
            SyncLock ModuleCommon.AlarmIDsToCommentInOPCUAAE
                If ModuleCommon.AlarmIDsToCommentInOPCUAAE.Count > 0 Then
                    For Each AlarmIDComment In ModuleCommon.AlarmIDsToCommentInOPCUAAE
                        aryAlarmIDsToCommentInOPCUAAE.Add(AlarmIDComment.Key)
                        aryCommentsToCommentInOPCUAAE.Add(CStr(AlarmIDComment.Value))
                    Next
                    ModuleCommon.AlarmIDsToCommentInOPCUAAE.Clear()
                End If
            End SyncLock
            If aryAlarmIDsToCommentInOPCUAAE.Count > 0 Then
                ' If runtime has not started, the entries already cleared above are not restored.
                If ModuleCommon.RuntimeStarted Then
                    SyncLock ModuleCommon.AEOPCServers
                        If ModuleCommon.AEOPCServers.Count > 0 Then
                            For Each AEServer As ClassAEOPCServer In ModuleCommon.AEOPCServers.Values
                                ' Only AE servers whose ClassicOPC is False receive the comments.
                                If AEServer.ClassicOPC = False Then
                                    AEServer.SetAlarmIDsToComment(aryAlarmIDsToCommentInOPCUAAE.ToArray, aryCommentsToCommentInOPCUAAE.ToArray)
                                End If
                            Next
                        End If
                    End SyncLock
                End If
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessAlarmComments: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Adds or replaces an entry, so only the most recent comment for an alarm ID is passed to the
    ''' AE servers.
    ''' </summary>
    Friend Shared Sub AddAlarmIDForAEComment(AlarmID As String, Comment As String)
        SyncLock ModuleCommon.AlarmIDsToCommentInOPCUAAE
            If ModuleCommon.AlarmIDsToCommentInOPCUAAE.ContainsKey(AlarmID) Then
                ModuleCommon.AlarmIDsToCommentInOPCUAAE(AlarmID) = Comment
            Else
                ModuleCommon.AlarmIDsToCommentInOPCUAAE.Add(AlarmID, Comment)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks the caller's rights to add or edit comments and queues the comment for
    ''' ProcessAlarmComments, passing along which of the two rights the caller has. Only an empty
    ''' AlarmID is rejected up front. Whether the alarm exists is checked later, when the queue is
    ''' processed.
    ''' </summary>
    Private Shared Function localCommentAlarm(SecUserName As String, SecPasswordEncrypted As String, AlarmID As String, Comment As String, localMasterOverride As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            If AlarmID = "" Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "No Alarms were specified to Comment"
                Return ReturnStrings
            End If
            Dim EditAllowed As Boolean = False
            Dim AddAllowed As Boolean = False
            ' Global security off or a local master override grants both add and edit rights.
            If ModuleCommon.SecurityEnableAll = True Or localMasterOverride = True Then
                EditAllowed = True
                AddAllowed = True
            Else
                Try
                    Dim sec As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                    If sec Is Nothing Then
                        ReturnStrings(0) = "Error"
                        ReturnStrings(1) = "Could not obtain Security Group to determine access rights"
                        Return ReturnStrings
                    Else
                        ' A group with EnableAll gets both rights only while security is Ready.
                        ' Otherwise the two feature flags decide.
                        If sec.EnableAll And OASSecurity.Securities.Ready = True Then
                            EditAllowed = True
                            AddAllowed = True
                        Else
                            ' Having either feature is enough to queue the comment. For example,
                            ' add-only access queues it with AddAllowed True and EditAllowed
                            ' False, and SetComment applies those flags later.
                            If sec.GetEnableFeature("AddAlarmComments") = False And sec.GetEnableFeature("EditAlarmComments") = False Then
                                ReturnStrings(0) = "Error"
                                ReturnStrings(1) = "Invalid Security Access to Comment Alarm"
                                Return ReturnStrings
                            Else
                                EditAllowed = sec.GetEnableFeature("EditAlarmComments")
                                AddAllowed = sec.GetEnableFeature("AddAlarmComments")
                            End If
                        End If
                    End If
                Catch ex2 As Exception
                    ReturnStrings(0) = "Error"
                    ReturnStrings(1) = "Could not obtain Security Group to determine access rights"
                    Return ReturnStrings
                End Try
            End If
            SyncLock colAlarmCommentsQueue
                ' The login name is stored as the commenting user.
                colAlarmCommentsQueue.Enqueue(New ClassAlarmComment(AlarmID, Comment, AddAllowed, EditAllowed, SecUserName))
            End SyncLock
            ReturnStrings = New String() {"Success"}
            Return ReturnStrings
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localCommentAlarm: Main Exception: " & ex.Message)
            ReturnStrings = New String() {"Error", "Error Deleting Alarm"}
        End Try
        Return ReturnStrings
    End Function
    ''' <summary>
    ''' Entry point for comments. It never uses the local master override, so security is always
    ''' checked unless it is globally disabled.
    ''' </summary>
    Friend Shared Function SecureCommentAlarm(SecUserName As String, SecPasswordEncrypted As String, AlarmID As String, Comment As String) As String()
        Try
            Return localCommentAlarm(SecUserName, SecPasswordEncrypted, AlarmID, Comment, False)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureCommentAlarm: Main Exception: " & ex.Message)
            Return {"Error", "SecureCommentAlarm error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Queues a latch reset as {FullTagPath, AlarmLatchType}, the two-string shape that
    ''' ProcessAlarmAcksToRemoteServices expects when it sends batches to the redundant services.
    ''' </summary>
    Friend Shared Sub AddAlarmIDToLatchReset(FullTagPath As String, AlarmLatchType As String)
        Dim strArray As String() = New String() {FullTagPath, AlarmLatchType}
        SyncLock m_LatchResetsToRemoteServicesQueue
            m_LatchResetsToRemoteServicesQueue.Enqueue(strArray)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Receives a batch of latch resets from another service and queues the whole array as one
    ''' item. Any exception is silently ignored.
    ''' </summary>
    Friend Shared Sub SecureLatchResets(ByVal ArrayOfLatchResets() As Object)
        Try
            SyncLock m_LatchResetsFromRemoteServicesQueue
                m_LatchResetsFromRemoteServicesQueue.Enqueue(ArrayOfLatchResets)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Passes the call straight to localSyncRefreshAlarmDataWithUser with unchanged arguments.
    ''' </summary>
    Friend Shared Sub SecureSyncRefreshAlarmDataWithUser(SecUserName As String, SecPasswordEncrypted As String, AlarmInstanceGUID As String)
        localSyncRefreshAlarmDataWithUser(SecUserName, SecPasswordEncrypted, AlarmInstanceGUID)
    End Sub
    ''' <summary>
    ''' Passes every argument straight to localSyncRefreshAlarmDataWithUserAndFilter without
    ''' checking any of them.
    ''' </summary>
    Friend Shared Sub SecureSyncRefreshAlarmDataWithUserAndFilter(
                    SecUserName As String, SecPasswordEncrypted As String, AlarmInstanceGUID As String,
                    AlarmGroups() As String, MinPriority As Integer, MaxPriority As Integer, AlarmTypes() As String,
                    IncludeActive As Boolean, IncludeActiveAcked As Boolean, IncludeNotActive As Boolean, IncludeNotActiveAcked As Boolean,
                    Version As Integer, UseProtobuf As Boolean, localMasterOverride As Boolean, FromREST As Boolean
                    )
        localSyncRefreshAlarmDataWithUserAndFilter(SecUserName, SecPasswordEncrypted, AlarmInstanceGUID, AlarmGroups, MinPriority, MaxPriority, AlarmTypes, IncludeActive, IncludeActiveAcked, IncludeNotActive, IncludeNotActiveAcked, Version, UseProtobuf, localMasterOverride, FromREST)
    End Sub

End Class
