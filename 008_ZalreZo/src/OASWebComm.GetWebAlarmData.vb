' Serves web alarm requests by sending one request to each listed network node and merging the
' answers. A plain "localhost" node is served in-process through OASAlarms after a WebAlarm
' license check. Every other node gets a cached ClassNetworkNodeStatusAlarms object from the
' shared m_NetworkNodesForComm map, keyed by node, user and password. RefreshAllData and
' HistoryRequest register filters or queue requests, and NewData and HistoryData gather alarm
' rows. Queued requests share one GUID per call, and the method polls each node's GetResponse
' every 100 ms until all have answered. HistoryRequest bumps a shared matching index that a later
' HistoryData call uses to filter history packets.
Imports System.Collections.Concurrent
Imports System.Data.SqlTypes
Imports System.Diagnostics.Metrics
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Friend Class OASWebComm
    ''' <summary>
    ''' Returns a four-element Object array whose element 3 holds "Success", "Invalid Request Type"
    ''' or an exception message. When NewData or HistoryData succeeds, element 0 is the row count,
    ''' element 1 the current history matching index and element 2 a List(Of List(Of String)) with
    ''' one 21-column string row per alarm. RequestType must be one of the four strings matched
    ''' below. The array parameters are ByVal, so the ReDim defaults below replace only the local
    ''' references and leave the caller's arrays as they were.
    ''' </summary>
    Friend Shared Function GetWebAlarmData(localUserName As String, localEncrPassword As String, RequestType As String,
                                           localAlarmInstanceGUID As String, ByVal localNetworkNodes() As String,
                                           ByVal AlarmGroups() As String, ByVal MinPriority As Integer, ByVal MaxPriority As Integer,
                                           ByVal AlarmTypes() As String, ByVal IncludeActive As Boolean, ByVal IncludeActiveAcked As Boolean,
                                           ByVal IncludeNotActive As Boolean, ByVal IncludeNotActiveAcked As Boolean, ByVal HistoryStartDate As Date,
                                           ByVal HistoryEndDate As Date, ByVal InitCall As Boolean, ByVal FromREST As Boolean) As Object()

        ' A node list that is Nothing or empty falls back to a single "localhost" entry. Every
        ' request type therefore loops over at least one node, and by default that node is served
        ' in-process.
        If localNetworkNodes Is Nothing Then
            ReDim localNetworkNodes(0)
            localNetworkNodes(0) = "localhost"
        ElseIf localNetworkNodes.GetLength(0) < 1 Then
            ReDim localNetworkNodes(0)
            localNetworkNodes(0) = "localhost"
        End If
        ' ReDim to -1 gives a zero-length array instead of Nothing, so the group filter passed on
        ' below is always a real array. What an empty group list selects is left to the receiving
        ' alarm code.
        If AlarmGroups Is Nothing Then
            ReDim AlarmGroups(-1)
        End If
        ' When no type filter is given, the eleven type names below (indices 0 to 10) are used as
        ' the filter, so every type listed here is requested.
        If AlarmTypes Is Nothing Then
            ReDim AlarmTypes(10)
            AlarmTypes(0) = "System"
            AlarmTypes(1) = "OPC"
            AlarmTypes(2) = "Tag Client"
            AlarmTypes(3) = "High High"
            AlarmTypes(4) = "High"
            AlarmTypes(5) = "Low"
            AlarmTypes(6) = "Low Low"
            AlarmTypes(7) = "Digital"
            AlarmTypes(8) = "ROC"
            AlarmTypes(9) = "Tag Event"
            AlarmTypes(10) = "Operator Event"
        End If

        Dim logvalue As StringBuilder = New StringBuilder
        logvalue.AppendLine("GetWebAlarmData:")

        Dim funcStartTime As DateTime = DateTime.UtcNow
        ' requestID is one fresh GUID per call. Every request queued on a remote node during this
        ' call carries it, and GetResponse is later polled with the same value to pick this call's
        ' answer out of the others queued on a shared node object.
        Dim uuid As Guid = System.Guid.NewGuid()
        Dim requestID As String = uuid.ToString
        ' HasIssuedCommand is local to this call and holds one key for each node that still owes a
        ' response. The keys are the raw node strings from localNetworkNodes, which lets the wait
        ' loops rebuild each node's map key, and entries are removed as answers arrive.
        Dim HasIssuedCommand As New Dictionary(Of String, Object)

        Select Case RequestType
            ' RefreshAllData does not wait for data. It starts or refreshes the local alarm
            ' instance, registers the client filter on each remote node object, and then returns
            ' success at once.
            Case "RefreshAllData"
                For Each NetworkNode As String In localNetworkNodes
                    Dim uname As String = NetworkNode
                    ' The map key ties a cached node object to node, user and password together.
                    ' For example, node "NodeA", user "op" and password "pw" give
                    ' "NodeA_|_op_|_pw", so the same node used with other credentials gets its own
                    ' object.
                    Dim mapKey As String = uname & "_|_" & localUserName & "_|_" & localEncrPassword
                    Dim remoteSCADANetworkNode As String
                    Dim remoteSCADAHostingName As String
                    ' A hosted node is written as
                    ' "RemoteSCADAHosting.<node>.RemoteSCADAHost.<host>". The prefix is 19
                    ' characters and the separator 17. So
                    ' "RemoteSCADAHosting.NodeA.RemoteSCADAHost.HostB" leaves remainder
                    ' "NodeA.RemoteSCADAHost.HostB", idx 5, node "NodeA" and hosting name "HostB".
                    If NetworkNode.StartsWith("RemoteSCADAHosting.") Then
                        Dim remainder As String = NetworkNode.Remove(0, 19)
                        Dim idx As Integer = remainder.IndexOf(".RemoteSCADAHost.")
                        ' idx is -1 when the separator is absent and 0 when the node part is
                        ' empty. Both cases are logged and only this entry is skipped; the other
                        ' nodes in the list are still processed.
                        If idx < 1 Then
                            If OASLogs.m_LogErrors Then OASLogs.LogError("GetWebAlarmData: Invalid RemoteSCADAHosting Name")
                            Continue For
                        End If
                        remoteSCADANetworkNode = remainder.Remove(idx)
                        remoteSCADAHostingName = remainder.Remove(0, idx + 17)
                    Else
                        remoteSCADANetworkNode = NetworkNode
                        remoteSCADAHostingName = ""
                    End If
                    ' Only the exact name "localhost" with no hosting name is served in-process. A
                    ' hosted name whose node part is "localhost" still goes through a remote node
                    ' object below.
                    If remoteSCADANetworkNode = "localhost" And remoteSCADAHostingName = "" Then
                        ' RecordFirstSeen is called on every pass through a local node, before the
                        ' license is checked. It therefore runs even when the license check then
                        ' fails.
                        UsageLedger.RecordFirstSeen("WebAlarm", "license-check-OASWebComm-alarmrefresh")
                        ' Without the WebAlarm license the local node is skipped quietly. No error
                        ' is logged and the method still reports success.
                        If OASLicense.WebAlarm_License = True Then
                            Dim PasswordToUse As String = localEncrPassword
                            ' On an initial call, the password handed to OASAlarms is replaced by
                            ' the ComputeABAsString result for the user and encrypted password.
                            ' Later calls pass the encrypted password unchanged.
                            If InitCall = True Then
                                PasswordToUse = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                            End If
                            ' Creates or refreshes the in-process alarm instance named by
                            ' localAlarmInstanceGUID with this filter set. FromREST is passed
                            ' through as the last flag here, while the NewData path below passes
                            ' False in that position.
                            OASAlarms.SecureSyncRefreshAlarmDataWithUserAndFilter(localUserName, PasswordToUse, localAlarmInstanceGUID,
                                                                  AlarmGroups, MinPriority, MaxPriority, AlarmTypes,
                                                                  IncludeActive, IncludeActiveAcked, IncludeNotActive,
                                                                  IncludeNotActiveAcked, 6, False, False, FromREST)
                        End If
                        Continue For
                    End If


                    ' Look-up and creation happen under one lock on the shared map, so two
                    ' concurrent calls for the same key cannot both create an object. The first
                    ' caller's object is then reused by every later call with that key.
                    Dim networkNodeObj As ClassNetworkNodeStatusAlarms
                    SyncLock m_NetworkNodesForComm
                        If m_NetworkNodesForComm.ContainsKey(mapKey) Then
                            networkNodeObj = m_NetworkNodesForComm.Item(mapKey)
                        Else
                            ' A new node object is built with the full node string, its parsed
                            ' node and hosting parts, and the credentials of the call that first
                            ' created it.
                            networkNodeObj = New ClassNetworkNodeStatusAlarms(NetworkNode, remoteSCADANetworkNode, remoteSCADAHostingName, localUserName, localEncrPassword)
                            m_NetworkNodesForComm.Add(mapKey, networkNodeObj)
                        End If
                    End SyncLock
                    Dim CommandRequested(1) As Object
                    CommandRequested(0) = requestID

                    ' Registers this instance's filter on the remote node object. Rows collected
                    ' for it are read later through the node object's GetWebAlarmData in the
                    ' NewData path, not through a queued request and response.
                    networkNodeObj.AddWebAlarmClient(localAlarmInstanceGUID, AlarmGroups, MinPriority, MaxPriority, AlarmTypes,
                                IncludeActive, IncludeActiveAcked, IncludeNotActive, IncludeNotActiveAcked)

                Next
                ' RefreshAllData reports success with element 0 set to zero, even when some nodes
                ' were skipped for a bad name or a missing license.
                Dim keyReturn(3) As Object
                keyReturn(0) = 0
                keyReturn(3) = "Success"
                Dim funcEndTime As DateTime = DateTime.UtcNow
                Dim functionTotalTime As TimeSpan = funcEndTime.Subtract(funcStartTime)

                Return keyReturn

            ' HistoryRequest asks each node to build history for the date range and then blocks
            ' until every remote node has acknowledged. It returns no rows; the rows are fetched
            ' by a later HistoryData call with the same instance GUID.
            Case "HistoryRequest"
                ' The shared matching index is bumped once per history request and sent with it,
                ' so HistoryData can tell fresh history packets from stale ones. On reaching
                ' Integer.MaxValue it is reset to 1 in the same call, so it never overflows:
                ' 2147483646 becomes 2147483647 and is then set to 1.
                m_LastHistoryMatchingIndexForWebAlarm += 1
                If m_LastHistoryMatchingIndexForWebAlarm = Integer.MaxValue Then m_LastHistoryMatchingIndexForWebAlarm = 1
                ' Node parsing, the local "localhost" branch and the cached node objects work here
                ' exactly as they do in RefreshAllData.
                For Each NetworkNode As String In localNetworkNodes
                    Dim uname As String = NetworkNode
                    Dim mapKey As String = uname & "_|_" & localUserName & "_|_" & localEncrPassword
                    Dim remoteSCADANetworkNode As String
                    Dim remoteSCADAHostingName As String
                    If NetworkNode.StartsWith("RemoteSCADAHosting.") Then
                        Dim remainder As String = NetworkNode.Remove(0, 19)
                        Dim idx As Integer = remainder.IndexOf(".RemoteSCADAHost.")
                        If idx < 1 Then
                            If OASLogs.m_LogErrors Then OASLogs.LogError("GetWebAlarmData: Invalid RemoteSCADAHosting Name")
                            Continue For
                        End If
                        remoteSCADANetworkNode = remainder.Remove(idx)
                        remoteSCADAHostingName = remainder.Remove(0, idx + 17)
                    Else
                        remoteSCADANetworkNode = NetworkNode
                        remoteSCADAHostingName = ""
                    End If
                    If remoteSCADANetworkNode = "localhost" And remoteSCADAHostingName = "" Then
                        UsageLedger.RecordFirstSeen("WebAlarm", "license-check-OASWebComm-alarmhistory")
                        If OASLicense.WebAlarm_License = True Then
                            ' For the local history call the dates are turned into strings with
                            ' OASDataLog.SQLDateFormat. The remote request body below carries the
                            ' same dates as Date values.
                            Dim StartDateAsString As String = HistoryStartDate.ToString(OASDataLog.SQLDateFormat)
                            Dim EndDateAsString As String = HistoryEndDate.ToString(OASDataLog.SQLDateFormat)
                            Dim PasswordToUse As String = localEncrPassword
                            If InitCall = True Then
                                PasswordToUse = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                            End If
                            ' The local history call gets the new matching index so its packets
                            ' pass the HistoryData filter. It is not awaited, and the local node
                            ' never enters HasIssuedCommand here.
                            OASAlarms.SecureSyncHistoryAlarmDataWithStringsAndUserAndFilter(localUserName, PasswordToUse, localAlarmInstanceGUID,
                                                                              StartDateAsString, EndDateAsString,
                                                                              m_LastHistoryMatchingIndexForWebAlarm,
                                                                              AlarmGroups, MinPriority, MaxPriority, AlarmTypes,
                                                                              IncludeActive, IncludeActiveAcked, IncludeNotActive,
                                                                              IncludeNotActiveAcked, 6, False, True, False, False, False)

                        End If
                        Continue For
                    End If


                    Dim networkNodeObj As ClassNetworkNodeStatusAlarms
                    SyncLock m_NetworkNodesForComm
                        If m_NetworkNodesForComm.ContainsKey(mapKey) Then
                            networkNodeObj = m_NetworkNodesForComm.Item(mapKey)
                        Else
                            networkNodeObj = New ClassNetworkNodeStatusAlarms(NetworkNode, remoteSCADANetworkNode, remoteSCADAHostingName, localUserName, localEncrPassword)
                            m_NetworkNodesForComm.Add(mapKey, networkNodeObj)
                        End If
                    End SyncLock
                    ' The serialized Get_Web_Alarm_Data becomes the packet's DataAsBytes. The
                    ' packet and the ParamterArgs array are then handed to the node object
                    ' together in one ClassRequest.
                    Dim protobufStream As New IO.MemoryStream
                    Dim responseObject As New BrilaRel.Get_Web_Alarm_Data
                    responseObject.Version = 1
                    ' Credentials in the body depend on the node's VersionNumber. Below 311, the
                    ' user name and encrypted password go as given. From 311 on, only hosted nodes
                    ' get credentials: an empty user name and the ComputeABAsString result. For
                    ' example, version 310 sends the pair as is, and an unhosted version 311 node
                    ' sends neither field.
                    If networkNodeObj.VersionNumber < 311 Then
                        responseObject.UserName = localUserName
                        responseObject.EncryptedPassword = localEncrPassword
                    Else
                        If remoteSCADAHostingName <> "" Then
                            responseObject.UserName = ""
                            responseObject.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                        End If
                    End If
                    responseObject.RequestType = RequestType
                    responseObject.InstanceGUID = localAlarmInstanceGUID
                    responseObject.Groups = AlarmGroups
                    responseObject.MinPriority = MinPriority
                    responseObject.MaxPriority = MaxPriority
                    responseObject.AlarmTypes = AlarmTypes
                    responseObject.IncludeActive = IncludeActive
                    responseObject.IncludeActiveAcked = IncludeActiveAcked
                    responseObject.IncludeNotActive = IncludeNotActive
                    responseObject.IncludeNotActiveAcked = IncludeNotActiveAcked
                    responseObject.HistoryStartDate = HistoryStartDate
                    responseObject.HistoryEndDate = HistoryEndDate

                    ' protobuf-net writes the body into the memory stream, and ToArray copies out
                    ' the bytes written so far.
                    ProtoBuf.Serializer.Serialize(Of BrilaRel.Get_Web_Alarm_Data)(protobufStream, responseObject)
                    Dim commandArray As Byte() = protobufStream.ToArray

                    Dim firstByteStream As New IO.MemoryStream

                    Dim responsePacket As New BrilaRel.OASPacket
                    ' Hosted nodes get packet version 2 with LDCMode 1 and the hosting name as
                    ' LDCHost; direct nodes get version 1. This request uses command number 34,
                    ' and the later history fetch uses 367.
                    If remoteSCADAHostingName <> "" Then
                        responsePacket.Version = 2
                        responsePacket.LDCMode = 1
                        responsePacket.LDCHost = remoteSCADAHostingName
                    Else
                        responsePacket.Version = 1
                    End If
                    responsePacket.CommandNumber = 34
                    responsePacket.DataAsBytes = commandArray

                    ' ParamterArgs has two layouts. A direct node uses three slots: 2, the method
                    ' name and the argument array. A hosted node uses six: 2, 1, the hosting name,
                    ' an empty string, the method name and the argument array. getWebAlarmOBJ
                    ' holds the raw call arguments after a leading 1; slots 5 and 16 stay Nothing.
                    If remoteSCADAHostingName = "" Then
                        Dim ParamterArgs(2) As Object
                        ParamterArgs(0) = 2
                        ParamterArgs(1) = "GetWebAlarmData"
                        Dim getWebAlarmOBJ(17) As Object
                        getWebAlarmOBJ(0) = 1
                        getWebAlarmOBJ(1) = localUserName
                        getWebAlarmOBJ(2) = localEncrPassword
                        getWebAlarmOBJ(3) = RequestType
                        getWebAlarmOBJ(4) = localAlarmInstanceGUID
                        getWebAlarmOBJ(5) = Nothing
                        getWebAlarmOBJ(6) = AlarmGroups
                        getWebAlarmOBJ(7) = MinPriority
                        getWebAlarmOBJ(8) = MaxPriority
                        getWebAlarmOBJ(9) = AlarmTypes
                        getWebAlarmOBJ(10) = IncludeActive
                        getWebAlarmOBJ(11) = IncludeActiveAcked
                        getWebAlarmOBJ(12) = IncludeNotActive
                        getWebAlarmOBJ(13) = IncludeNotActiveAcked
                        getWebAlarmOBJ(14) = HistoryStartDate
                        getWebAlarmOBJ(15) = HistoryEndDate
                        getWebAlarmOBJ(17) = FromREST

                        ParamterArgs(2) = getWebAlarmOBJ
                        ' AddRequest only queues the ClassRequest on the node object; this method
                        ' sends nothing itself. It learns the outcome solely through GetResponse
                        ' with requestID in the loop below.
                        networkNodeObj.AddRequest(New ClassRequest(requestID, ParamterArgs, "GetWebAlarmData", responsePacket))
                        ' Each node is recorded once even if it is listed twice, because
                        ' Dictionary.Add would throw on a repeated key.
                        If HasIssuedCommand.ContainsKey(NetworkNode) = False Then
                            HasIssuedCommand.Add(NetworkNode, NetworkNode)
                        End If

                    Else
                        Dim ParamterArgs(5) As Object
                        ParamterArgs(0) = 2
                        ParamterArgs(1) = 1
                        ParamterArgs(2) = remoteSCADAHostingName
                        ParamterArgs(3) = ""
                        ParamterArgs(4) = "GetWebAlarmData"

                        Dim getWebAlarmOBJ(17) As Object
                        getWebAlarmOBJ(0) = 1
                        getWebAlarmOBJ(1) = localUserName
                        getWebAlarmOBJ(2) = localEncrPassword
                        getWebAlarmOBJ(3) = RequestType
                        getWebAlarmOBJ(4) = localAlarmInstanceGUID
                        getWebAlarmOBJ(5) = Nothing
                        getWebAlarmOBJ(6) = AlarmGroups
                        getWebAlarmOBJ(7) = MinPriority
                        getWebAlarmOBJ(8) = MaxPriority
                        getWebAlarmOBJ(9) = AlarmTypes
                        getWebAlarmOBJ(10) = IncludeActive
                        getWebAlarmOBJ(11) = IncludeActiveAcked
                        getWebAlarmOBJ(12) = IncludeNotActive
                        getWebAlarmOBJ(13) = IncludeNotActiveAcked
                        getWebAlarmOBJ(14) = HistoryStartDate
                        getWebAlarmOBJ(15) = HistoryEndDate
                        getWebAlarmOBJ(17) = FromREST

                        ParamterArgs(5) = getWebAlarmOBJ
                        networkNodeObj.AddRequest(New ClassRequest(requestID, ParamterArgs, "GetWebAlarmData", responsePacket))
                        If HasIssuedCommand.ContainsKey(NetworkNode) = False Then
                            HasIssuedCommand.Add(NetworkNode, NetworkNode)
                        End If
                    End If

                Next

                ' Polls every 100 ms until each remote node has answered this call's requestID or
                ' its object has left the map. The loop ends only when HasIssuedCommand is empty.
                ' The answers themselves are not used here, because only the acknowledgment
                ' matters for a history request.
                Do Until HasIssuedCommand.Count < 1
                    Dim RemoveThese As New List(Of Object)
                    SyncLock m_NetworkNodesForComm
                        ' Finished keys are gathered in RemoveThese and removed after enumeration.
                        ' Removing from a Dictionary while enumerating its keys would invalidate
                        ' the enumerator.
                        Dim ienum As Dictionary(Of String, Object).KeyCollection.Enumerator = HasIssuedCommand.Keys.GetEnumerator
                        While ienum.MoveNext
                            Dim UniqueName As String = ienum.Current
                            Dim uname As String = UniqueName
                            Dim mapKey As String = uname & "_|_" & localUserName & "_|_" & localEncrPassword
                            Dim networkNodeObj As ClassNetworkNodeStatusAlarms
                            If m_NetworkNodesForComm.ContainsKey(mapKey) Then
                                networkNodeObj = m_NetworkNodesForComm.Item(mapKey)
                                Dim callReturn As Object() = networkNodeObj.GetResponse(requestID)
                                ' GetResponse puts the status in element 0, which is turned into a
                                ' string and then into a Double. So 1, "1" and 1.0 all count as
                                ' answered, and any other value keeps the node pending for the
                                ' next pass.
                                If CDbl(CStr(callReturn(0))) = 1 Then
                                    RemoveThese.Add(UniqueName) 'remove from network nodes issued to be here because the response was received.
                                End If

                            Else
                                RemoveThese.Add(UniqueName) 'remove from network nodes issued to be here becasue not found in network node list
                            End If
                        End While
                        For Each RemoveThis As Object In RemoveThese
                            HasIssuedCommand.Remove(RemoveThis)
                        Next
                    End SyncLock

                    ' The sleep happens after the lock is released, so other callers can use the
                    ' shared node map between polls.
                    If HasIssuedCommand.Count > 0 Then System.Threading.Thread.Sleep(100)
                Loop

                ' Like RefreshAllData, HistoryRequest returns only success with zero in element 0.
                Dim keyReturn(3) As Object
                keyReturn(0) = 0
                keyReturn(3) = "Success"
                Dim funcEndTime As DateTime = DateTime.UtcNow
                Dim functionTotalTime As TimeSpan = funcEndTime.Subtract(funcStartTime)
                Return keyReturn

            ' NewData and HistoryData share one gathering pass. Local data is pulled from
            ' OASAlarms first and held in DataWebAlarms. Remote NewData rows are read straight
            ' from the node object, and remote HistoryData queues a fetch request. The wait loop
            ' then parses each pending answer, local or remote, into rows.
            Case "NewData", "HistoryData"
                Try
                    Dim IsHistoryRequest As Boolean = False
                    If RequestType = "HistoryData" Then IsHistoryRequest = True

                    Dim totalDataRowsReturned As Integer = 0
                    Dim dataInterimList As List(Of List(Of String)) = New List(Of List(Of String))
                    ' LCID 1033 is en-US. Alarm values, limits and cleared values below are
                    ' formatted with this culture instead of the thread's current culture.
                    Dim CultureToUse As IFormatProvider = New CultureInfo(1033, True)
                    ' Only one local result is kept. The wait loop wraps it as a finished answer
                    ' under the key "localhost".
                    Dim DataWebAlarms As Object() = Nothing

                    ' Node parsing, the local branch and the cached node objects follow the same
                    ' rules as the other request types.
                    For Each NetworkNode As String In localNetworkNodes
                        Dim uname As String = NetworkNode
                        Dim mapKey As String = uname & "_|_" & localUserName & "_|_" & localEncrPassword
                        Dim remoteSCADANetworkNode As String
                        Dim remoteSCADAHostingName As String
                        If NetworkNode.StartsWith("RemoteSCADAHosting.") Then
                            Dim remainder As String = NetworkNode.Remove(0, 19)
                            Dim idx As Integer = remainder.IndexOf(".RemoteSCADAHost.")
                            If idx < 1 Then
                                If OASLogs.m_LogErrors Then OASLogs.LogError("GetWebAlarmData: Invalid RemoteSCADAHosting Name")
                                Continue For
                            End If
                            remoteSCADANetworkNode = remainder.Remove(idx)
                            remoteSCADAHostingName = remainder.Remove(0, idx + 17)
                        Else
                            remoteSCADANetworkNode = NetworkNode
                            remoteSCADAHostingName = ""
                        End If
                        If remoteSCADANetworkNode = "localhost" And remoteSCADAHostingName = "" Then
                            UsageLedger.RecordFirstSeen("WebAlarm", "license-check-OASWebComm-alarmpoll")
                            If OASLicense.WebAlarm_License = True Then
                                Dim issuedLocalRequest As Boolean = False
                                ' For NewData, a local refresh is issued only when no alarm thread
                                ' instance exists yet for this GUID, so repeated polls reuse the
                                ' running instance. HistoryData never refreshes here and reads
                                ' whatever the instance already holds.
                                If RequestType = "NewData" Then
                                    SyncLock OASAlarms.m_colAlarmThreadInstanceGUIDs
                                        If OASAlarms.m_colAlarmThreadInstanceGUIDs.ContainsKey(localAlarmInstanceGUID) = False Then issuedLocalRequest = True
                                    End SyncLock
                                End If
                                If issuedLocalRequest = True Then
                                    Dim PasswordToUse As String = localEncrPassword
                                    If InitCall = True Then
                                        PasswordToUse = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                                    End If
                                    OASAlarms.SecureSyncRefreshAlarmDataWithUserAndFilter(localUserName, PasswordToUse, localAlarmInstanceGUID,
                                                                      AlarmGroups, MinPriority, MaxPriority, AlarmTypes,
                                                                      IncludeActive, IncludeActiveAcked, IncludeNotActive,
                                                                      IncludeNotActiveAcked, 6, False, False, False)

                                    Dim found As Boolean = False
                                    Dim itemCount As Integer = 0
                                    ' Waits for the new instance to register. The check runs
                                    ' before each 100 ms sleep, and the loop gives up after 51
                                    ' sleeps (about 5.1 seconds), going on to the read either way.
                                    ' The first sleep happens even when the instance is already
                                    ' present, so a new instance costs at least 100 ms.
                                    Do Until found = True
                                        SyncLock OASAlarms.m_colAlarmThreadInstanceGUIDs
                                            If OASAlarms.m_colAlarmThreadInstanceGUIDs.ContainsKey(localAlarmInstanceGUID) = True Then found = True
                                        End SyncLock
                                        System.Threading.Thread.Sleep(100)
                                        itemCount += 1
                                        If itemCount > 50 Then Exit Do
                                    Loop
                                End If

                                Dim localDrainStart As Long = System.Diagnostics.Stopwatch.GetTimestamp
                                ' SyncGetAlarmData returns the local packets in the same nested
                                ' array layout the remote answers use: element 1 is the packet
                                ' count and packets start at element 2. The read time is recorded,
                                ' and the packet count is added to the drained counter only when
                                ' the array has at least two elements.
                                DataWebAlarms = CType(OASAlarms.SyncGetAlarmData(localAlarmInstanceGUID, False), Object())
                                s_LocalAlarmDrainMs.Record(System.Diagnostics.Stopwatch.GetElapsedTime(localDrainStart).TotalMilliseconds)
                                If DataWebAlarms IsNot Nothing AndAlso DataWebAlarms.Length > 1 Then s_AlarmPacketsDrained.Add(CLng(DataWebAlarms(1)))

                                ' Marking "localhost" as pending makes the wait loop parse the
                                ' local data with the same code as remote answers. This happens
                                ' even when DataWebAlarms is Nothing; the loop then drops the
                                ' entry.
                                HasIssuedCommand.Add("localhost", "localhost")
                            End If
                            Continue For
                        End If
                        Dim networkNodeObj As ClassNetworkNodeStatusAlarms
                        SyncLock m_NetworkNodesForComm
                            If m_NetworkNodesForComm.ContainsKey(mapKey) Then
                                networkNodeObj = m_NetworkNodesForComm.Item(mapKey)
                            Else
                                networkNodeObj = New ClassNetworkNodeStatusAlarms(NetworkNode, remoteSCADANetworkNode, remoteSCADAHostingName, localUserName, localEncrPassword)
                                m_NetworkNodesForComm.Add(mapKey, networkNodeObj)
                            End If
                        End SyncLock
                        ' HistoryData fetches by instance GUID. The request body is a
                        ' Version_String with version 1 and the GUID, and the answer is parsed
                        ' later in the wait loop.
                        If IsHistoryRequest Then
                            'Make a call to Sync Get Alarm Data with History Data
                            'ParameterArgs contains AlarmGUID to use to match response to.
                            Dim protobufStream As New IO.MemoryStream
                            Dim versionObject As New BrilaRel.Version_String
                            versionObject.Version = 1
                            versionObject.TheString = localAlarmInstanceGUID
                            ProtoBuf.Serializer.Serialize(Of BrilaRel.Version_String)(protobufStream, versionObject)
                            Dim commandArray As Byte() = protobufStream.ToArray

                            Dim firstByteStream As New IO.MemoryStream

                            Dim responsePacket As New BrilaRel.OASPacket
                            If remoteSCADAHostingName <> "" Then
                                responsePacket.Version = 2
                                responsePacket.LDCMode = 1
                                responsePacket.LDCHost = remoteSCADAHostingName
                            Else
                                responsePacket.Version = 1
                            End If
                            responsePacket.CommandNumber = 367
                            responsePacket.DataAsBytes = commandArray

                            ' The direct layout here starts with 1, not the 2 used for
                            ' GetWebAlarmData. The hosted layout keeps 2 then 1. alarmGUIDArgs is
                            ' a version 1 followed by the instance GUID.
                            If remoteSCADAHostingName = "" Then
                                Dim ParamterArgs(2) As Object
                                ParamterArgs(0) = 1
                                ParamterArgs(1) = "SyncGetAlarmData"
                                Dim alarmGUIDArgs(1) As Object
                                alarmGUIDArgs(0) = 1
                                alarmGUIDArgs(1) = localAlarmInstanceGUID
                                ParamterArgs(2) = alarmGUIDArgs
                                networkNodeObj.AddRequest(New ClassRequest(requestID, ParamterArgs, "SyncGetAlarmData", responsePacket))
                                If HasIssuedCommand.ContainsKey(NetworkNode) = False Then
                                    HasIssuedCommand.Add(NetworkNode, NetworkNode)
                                End If
                            Else
                                Dim ParamterArgs(5) As Object
                                ParamterArgs(0) = 2
                                ParamterArgs(1) = 1
                                ParamterArgs(2) = remoteSCADAHostingName
                                ParamterArgs(3) = ""
                                ParamterArgs(4) = "SyncGetAlarmData"
                                Dim alarmGUIDArgs(1) As Object
                                alarmGUIDArgs(0) = 1
                                alarmGUIDArgs(1) = localAlarmInstanceGUID
                                ParamterArgs(5) = alarmGUIDArgs
                                networkNodeObj.AddRequest(New ClassRequest(requestID, ParamterArgs, "SyncGetAlarmData", responsePacket))
                                If HasIssuedCommand.ContainsKey(NetworkNode) = False Then
                                    HasIssuedCommand.Add(NetworkNode, NetworkNode)
                                End If
                            End If
                        Else
                            'NewData case:
                            Dim finishedDataRowsList As New List(Of List(Of String))
                            Dim dataRowList As New List(Of String)

                            ' Remote NewData does not wait. The node object already holds rows
                            ' collected for the registered client and returns them in element 1
                            ' when element 0 is "Success"; any other status adds nothing for this
                            ' node. These rows arrive pre-built and bypass the parsing and
                            ' de-duplication below.
                            Dim coreResponse As Object() = networkNodeObj.GetWebAlarmData(localAlarmInstanceGUID)
                            If CStr(coreResponse(0)) = "Success" Then
                                finishedDataRowsList = CType(coreResponse(1), List(Of List(Of String)))
                                For Each dataRowList In finishedDataRowsList
                                    totalDataRowsReturned += 1
                                    dataInterimList.Add(dataRowList)
                                Next
                            End If
                        End If
                    Next
                    ' Unlike the HistoryRequest loop, this one also builds rows from each finished
                    ' answer. The row building runs while the lock on the shared node map is held.
                    Do Until HasIssuedCommand.Count < 1
                        Dim RemoveThese As New List(Of Object)
                        SyncLock m_NetworkNodesForComm
                            Dim ienum As Dictionary(Of String, Object).KeyCollection.Enumerator = HasIssuedCommand.Keys.GetEnumerator
                            While ienum.MoveNext
                                Dim UniqueName As String = ienum.Current
                                Dim uname As String = UniqueName
                                Dim mapKey As String = uname & "_|_" & localUserName & "_|_" & localEncrPassword
                                Dim networkNodeObj As ClassNetworkNodeStatusAlarms

                                ' The local entry is handled without a map look-up. A remote entry
                                ' whose object has left the map is dropped without adding any
                                ' rows.
                                If UniqueName = "localhost" Or m_NetworkNodesForComm.ContainsKey(mapKey) Then
                                    Dim isLocalFuture As Boolean = (UniqueName = "localhost")
                                    Dim callReturn As Object()
                                    If isLocalFuture Then
                                        ' Local path: synthesize callReturn from DataWebAlarms
                                        ReDim callReturn(1)
                                        ' A local result of Nothing counts as failed: the entry is
                                        ' removed, and status 0 skips parsing, so the local node
                                        ' adds no rows.
                                        If DataWebAlarms IsNot Nothing Then
                                            callReturn(0) = 1
                                            callReturn(1) = DataWebAlarms
                                        Else
                                            RemoveThese.Add(UniqueName)
                                            callReturn(0) = 0
                                        End If
                                    Else
                                        networkNodeObj = m_NetworkNodesForComm.Item(mapKey)
                                        callReturn = networkNodeObj.GetResponse(requestID)
                                    End If

                                    ' Status 1 means the answer is complete. Remote nodes with any
                                    ' other status stay pending for the next 100 ms pass.
                                    If CDbl(CStr(callReturn(0))) = 1 Then
                                        RemoveThese.Add(UniqueName)

                                        'At this point, I have the data for the system to be returned.
                                        'Enumerate the data from the response object and build the return

                                        Dim protobufResponseObject As BrilaRel.Alarm_Master_Packet
                                        Dim useProtoBuf As Boolean = False
                                        Dim dataReturnedByResponse() As Object
                                        ' Remote answers arrive either as a protobuf
                                        ' Alarm_Master_Packet or as the nested Object array. The
                                        ' local answer is always the array form.
                                        If isLocalFuture Then
                                            dataReturnedByResponse = CType(callReturn(1), Object())
                                        Else
                                            Dim ReturnResponse As ClassResponse = CType(callReturn(1), ClassResponse)
                                            If ReturnResponse.UseProtobuf = True Then
                                                useProtoBuf = True
                                                protobufResponseObject = CType(ReturnResponse.ReponseObject, BrilaRel.Alarm_Master_Packet)
                                            Else
                                                dataReturnedByResponse = CType(ReturnResponse.ReponseObject, Object())
                                            End If
                                        End If

                                        'Will I be doing two incrementatal indexes. One to represent the
                                        'Data row index, and another (i) to represent the index in the values within the data row
                                        Dim CommandNetworkNode As String
                                        ' The first column of every row names the source:
                                        ' "localhost" for local data, the plain node for direct
                                        ' nodes, or the combined node and hosting name for hosted
                                        ' ones.
                                        If isLocalFuture Then
                                            CommandNetworkNode = "localhost"
                                        Else
                                            If networkNodeObj.m_RemoteSCADAHostingName = "" Then
                                                CommandNetworkNode = networkNodeObj.m_NetworkNode
                                            Else
                                                CommandNetworkNode = networkNodeObj.m_NetworkNodeAndRemoteSCADAHostingName
                                            End If
                                        End If


                                        If dataReturnedByResponse IsNot Nothing Or protobufResponseObject IsNot Nothing Then

                                            Dim HasData As Boolean = False
                                            ' A protobuf answer always counts as having data, with
                                            ' zero packets if Alarm_Packets is Nothing. An array
                                            ' answer needs at least two elements so that element
                                            ' 1, the packet count, exists.
                                            If useProtoBuf Then
                                                HasData = True
                                            Else
                                                HasData = (dataReturnedByResponse.GetLength(0) >= 2)
                                            End If
                                            If HasData Then
                                                ' Each alarm takes 18 slots in the array layout, or
                                                ' 20 from packet version 6, which adds the two
                                                ' permission flags. Once a packet of version 6 or
                                                ' above is seen, the width stays 20 for the later
                                                ' packets of the same answer.
                                                Dim NumberOfAlarmDataValues As Integer = 18
                                                Dim LoopTimes As Integer
                                                If useProtoBuf Then
                                                    If protobufResponseObject.Alarm_Packets IsNot Nothing Then
                                                        LoopTimes = protobufResponseObject.Alarm_Packets.Length
                                                    End If
                                                Else
                                                    ' For arrays, the packet count is element 1 of the
                                                    ' answer and is converted implicitly to Integer.
                                                    LoopTimes = dataReturnedByResponse(1)
                                                End If

                                                Dim rowAccumulatorStart As Long = Stopwatch.GetTimestamp
                                                Dim rowAccumulatorStartIndex As Integer = dataInterimList.Count
                                                Dim duplicatesSkipped As Long = 0
                                                ' For NewData, a first pass maps each alarm ID to
                                                ' the position of its last copy, packed as (packet
                                                ' index << 32) Or alarm index; packet 2, alarm 5
                                                ' gives 8589934597. The row pass keeps only the
                                                ' alarm at that position. The map is rebuilt for
                                                ' each node's answer, so the same ID from two nodes
                                                ' still gives two rows. HistoryData leaves it
                                                ' Nothing.
                                                Dim activeBucketByNodeAndId As Dictionary(Of String, Long) = Nothing ' bucket key -> (packetIdx << 32 | alarmIdx)
                                                If RequestType = "NewData" Then
                                                    activeBucketByNodeAndId = New Dictionary(Of String, Long)
                                                    Dim nodeCurrentFields As Integer = 18
                                                    ' Only packets the row pass can keep are indexed, so
                                                    ' type 3 packets and versions below 5 are skipped
                                                    ' here as well. Later packets overwrite earlier
                                                    ' entries, so the last copy of an ID wins.
                                                    For pidx As Integer = 0 To LoopTimes - 1
                                                        Dim packetAlarmCount As Integer = 0
                                                        Dim protoPacket As BrilaRel.Alarm_Packet = Nothing
                                                        Dim packetArray() As Object = Nothing
                                                        Dim pVer As Integer
                                                        Dim pType As Integer
                                                        If useProtoBuf Then
                                                            protoPacket = protobufResponseObject.Alarm_Packets(pidx)
                                                            pVer = protoPacket.Version
                                                            pType = protoPacket.PacketType
                                                            If protoPacket.Alarms IsNot Nothing Then packetAlarmCount = protoPacket.Alarms.Length
                                                        Else
                                                            ' Array packet layout: slot 0 is the version, 1 the
                                                            ' matching index, 2 the type and 3 the alarm count.
                                                            ' Alarms start at slot 5, or slot 6 for type 3. The
                                                            ' ID is the first slot of each alarm block, so alarm
                                                            ' 2 at width 20 sits at 5 + 40 = 45.
                                                            packetArray = CType(dataReturnedByResponse(2 + pidx), Object())
                                                            pVer = packetArray(0)
                                                            pType = packetArray(2)
                                                            packetAlarmCount = packetArray(3)
                                                        End If
                                                        If pVer >= 6 Then nodeCurrentFields = 20
                                                        If pType <> 3 And pVer >= 5 Then
                                                            For aidx As Integer = 0 To packetAlarmCount - 1
                                                                Dim aId As String
                                                                If useProtoBuf Then
                                                                    aId = protoPacket.Alarms(aidx).AlarmID
                                                                Else
                                                                    aId = CStr(packetArray(5 + (aidx * nodeCurrentFields) + 0))
                                                                End If
                                                                ' An ID of Nothing is keyed as the empty string, so
                                                                ' all alarms without an ID collapse to the last such
                                                                ' alarm.
                                                                If aId Is Nothing Then aId = ""
                                                                activeBucketByNodeAndId(aId) = (CLng(pidx) << 32) Or CLng(aidx)
                                                            Next
                                                        End If
                                                    Next
                                                End If
                                                ' The row pass walks the packets in order and turns
                                                ' each kept alarm into a 21-column string row
                                                ' appended to dataInterimList.
                                                For i As Integer = 0 To LoopTimes - 1
                                                    Dim topProtoPacket As BrilaRel.Alarm_Packet
                                                    Dim packetVersion As Integer
                                                    Dim packetFrozenIndex As Integer
                                                    Dim topArray() As Object
                                                    Dim packetType As Integer
                                                    Dim packetAlarmCount As Integer
                                                    If useProtoBuf Then
                                                        topProtoPacket = protobufResponseObject.Alarm_Packets(i)
                                                        packetVersion = topProtoPacket.Version
                                                        packetFrozenIndex = topProtoPacket.MatchingIndex
                                                        packetType = topProtoPacket.PacketType
                                                        If topProtoPacket.Alarms IsNot Nothing Then packetAlarmCount = topProtoPacket.Alarms.Length
                                                    Else
                                                        topArray = CType(dataReturnedByResponse(2 + i), Object())
                                                        packetVersion = topArray(0)
                                                        packetFrozenIndex = topArray(1)
                                                        packetType = topArray(2)
                                                        packetAlarmCount = topArray(3)
                                                    End If

                                                    If packetVersion >= 6 Then NumberOfAlarmDataValues = 20

                                                    ' HistoryData keeps only type 3 packets and NewData
                                                    ' only the other types; versions below 5 are dropped
                                                    ' for both. A type 3 packet must also carry the
                                                    ' current matching index. For example, after a
                                                    ' HistoryRequest set it to 7, a leftover packet
                                                    ' stamped 6 is ignored.
                                                    Dim skipThisPacket As Boolean = False
                                                    If RequestType = "HistoryData" Then
                                                        If packetType <> 3 Then skipThisPacket = True
                                                    Else
                                                        If packetType = 3 Then skipThisPacket = True
                                                    End If
                                                    If skipThisPacket = False Then
                                                        If packetVersion < 5 Then skipThisPacket = True
                                                    End If
                                                    If skipThisPacket = False AndAlso packetType = 3 AndAlso m_LastHistoryMatchingIndexForWebAlarm <> packetFrozenIndex Then skipThisPacket = True

                                                    If skipThisPacket = False Then
                                                        ' Type 3 packets have one more header slot, so their
                                                        ' alarms start at slot 6. Alarm j starts at startIdx
                                                        ' + j × width; for example, j = 2 at width 18 in a
                                                        ' non-history packet starts at slot 41.
                                                        Dim startIdx As Integer
                                                        If packetType = 3 Then
                                                            startIdx = 6
                                                        Else
                                                            startIdx = 5
                                                        End If
                                                        For j As Integer = 0 To packetAlarmCount - 1
                                                            Dim idx As Integer = startIdx + (j * NumberOfAlarmDataValues)
                                                            ' An alarm whose ID maps to another position is an
                                                            ' earlier copy superseded by a later one, so it is
                                                            ' counted and skipped. An ID not in the map is
                                                            ' always kept.
                                                            If activeBucketByNodeAndId IsNot Nothing Then
                                                                Dim aId As String
                                                                If useProtoBuf Then
                                                                    aId = topProtoPacket.Alarms(j).AlarmID
                                                                Else
                                                                    aId = CStr(topArray(idx + 0))
                                                                End If
                                                                If aId Is Nothing Then aId = ""
                                                                Dim goldenLoc As Long
                                                                If activeBucketByNodeAndId.TryGetValue(aId, goldenLoc) Then
                                                                    If goldenLoc <> ((CLng(i) << 32) Or CLng(j)) Then
                                                                        duplicatesSkipped += 1
                                                                        Continue For
                                                                    End If
                                                                End If
                                                            End If
                                                            ' Column order: node, ID, type, group, priority,
                                                            ' text, active, acked, time delay, value, limit,
                                                            ' cleared value, alarm time, cleared time, acked
                                                            ' time, acked user, units, document, comment and two
                                                            ' permission flags. Array slots holding Nothing
                                                            ' become empty strings. The array offsets do not
                                                            ' follow column order: the limit comes from slot 15,
                                                            ' before the cleared value from slot 9.
                                                            Dim dataRowList As New List(Of String)
                                                            dataRowList.Add(CommandNetworkNode)
                                                            Dim uniqueAlarm As BrilaRel.Alarm_Data
                                                            If useProtoBuf Then
                                                                uniqueAlarm = topProtoPacket.Alarms(j)
                                                                dataRowList.Add(uniqueAlarm.AlarmID)
                                                            Else
                                                                If topArray(idx + 0) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(CType(topArray(idx + 0), String))
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.AlarmType)
                                                            Else
                                                                If topArray(idx + 1) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(CStr(topArray(idx + 1)))
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.Group)
                                                            Else
                                                                If topArray(idx + 2) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(CStr(topArray(idx + 2)))
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.Priority.ToString)
                                                            Else
                                                                If topArray(idx + 3) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(topArray(idx + 3).ToString)
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.Text)
                                                            Else
                                                                If topArray(idx + 4) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(CType(topArray(idx + 4), String))
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.Active.ToString)
                                                            Else
                                                                If topArray(idx + 5) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(topArray(idx + 5).ToString)
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.Acked.ToString)
                                                            Else
                                                                If topArray(idx + 6) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(topArray(idx + 6).ToString)
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.TimeDelay.ToString)
                                                            Else
                                                                If topArray(idx + 7) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(topArray(idx + 7).ToString)
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                ' Value, limit and cleared value go through
                                                                ' Convert.ToString with the 1033 culture in both
                                                                ' forms, so their text does not depend on the thread
                                                                ' culture.
                                                                dataRowList.Add(Convert.ToString(uniqueAlarm.AlarmValue, CultureToUse))
                                                            Else
                                                                If topArray(idx + 8) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(Convert.ToString(topArray(idx + 8), CultureToUse))
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(Convert.ToString(uniqueAlarm.AlarmLimit, CultureToUse))
                                                            Else
                                                                If topArray(idx + 15) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(Convert.ToString(topArray(idx + 15), CultureToUse))
                                                                End If
                                                            End If
                                                            ' In protobuf form, the cleared value is shown only
                                                            ' when ClearedValueIncluded is set. Otherwise the
                                                            ' column is empty, the same as a Nothing slot in the
                                                            ' array form.
                                                            If useProtoBuf Then
                                                                If uniqueAlarm.ClearedValueIncluded = True Then
                                                                    dataRowList.Add(Convert.ToString(uniqueAlarm.ClearedValue, CultureToUse))
                                                                Else
                                                                    dataRowList.Add("")
                                                                End If
                                                            Else
                                                                If topArray(idx + 9) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(Convert.ToString(topArray(idx + 9), CultureToUse))
                                                                End If
                                                            End If

                                                            ' Per-alarm time offsets come from the protobuf
                                                            ' field, or for array packets of version 7 and above
                                                            ' from a block placed after all alarm blocks. With
                                                            ' startIdx 5, 3 alarms and width 20, the offsets for
                                                            ' alarms 0 to 2 sit in slots 65, 66 and 67. Older
                                                            ' array packets use an offset of 0.
                                                            Dim packetTimeOffset As Integer = 0
                                                            If useProtoBuf Then
                                                                packetTimeOffset = uniqueAlarm.TimeOffset
                                                            Else
                                                                If packetVersion >= 7 Then
                                                                    packetTimeOffset = topArray(startIdx + (packetAlarmCount * NumberOfAlarmDataValues) + j)
                                                                End If
                                                            End If
                                                            ' Times go out as milliseconds since OASTime.dt1970.
                                                            ' A non-zero offset shifts the date back by that
                                                            ' many hours through AddHoursToDate, except for the
                                                            ' default date with year 1; for example, offset 2
                                                            ' moves 10:00 to 08:00. Non-UTC dates are then
                                                            ' converted with ToUniversalTime before the
                                                            ' subtraction.
                                                            If useProtoBuf Then
                                                                Dim alarmDateValue As Date = uniqueAlarm.AlarmDateTime
                                                                If packetTimeOffset <> 0 AndAlso alarmDateValue.Year > 1 Then alarmDateValue = AddHoursToDate(alarmDateValue, -packetTimeOffset)
                                                                Dim JavaScriptTicks As TimeSpan
                                                                If alarmDateValue.Kind <> DateTimeKind.Utc Then
                                                                    Dim ConvertedDate As DateTime = alarmDateValue.ToUniversalTime
                                                                    JavaScriptTicks = ConvertedDate.Subtract(OASTime.dt1970)
                                                                Else
                                                                    JavaScriptTicks = alarmDateValue.Subtract(OASTime.dt1970)
                                                                End If
                                                                dataRowList.Add(JavaScriptTicks.TotalMilliseconds.ToString)
                                                            Else
                                                                If topArray(idx + 10) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    Dim JavaScriptTicks As TimeSpan
                                                                    Dim alarmDateValue As Date = CDate(topArray(idx + 10))
                                                                    If packetTimeOffset <> 0 AndAlso alarmDateValue.Year > 1 Then alarmDateValue = AddHoursToDate(alarmDateValue, -packetTimeOffset)
                                                                    If alarmDateValue.Kind <> DateTimeKind.Utc Then
                                                                        Dim ConvertedDate As DateTime = alarmDateValue.ToUniversalTime
                                                                        JavaScriptTicks = ConvertedDate.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        JavaScriptTicks = alarmDateValue.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    dataRowList.Add(JavaScriptTicks.TotalMilliseconds.ToString)
                                                                End If
                                                            End If
                                                            ' Cleared and acked times use the same conversion.
                                                            ' In protobuf form they stay empty unless
                                                            ' ClearedValueIncluded or AckedDateIncluded is set,
                                                            ' so the cleared time shares its flag with the
                                                            ' cleared value.
                                                            If useProtoBuf Then
                                                                If uniqueAlarm.ClearedValueIncluded = True Then
                                                                    Dim alarmDateValue As Date = uniqueAlarm.ClearedDateTime
                                                                    If packetTimeOffset <> 0 AndAlso alarmDateValue.Year > 1 Then alarmDateValue = AddHoursToDate(alarmDateValue, -packetTimeOffset)
                                                                    Dim JavaScriptTicks As TimeSpan
                                                                    If alarmDateValue.Kind <> DateTimeKind.Utc Then
                                                                        Dim ConvertedDate As DateTime = alarmDateValue.ToUniversalTime
                                                                        JavaScriptTicks = ConvertedDate.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        JavaScriptTicks = alarmDateValue.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    dataRowList.Add(JavaScriptTicks.TotalMilliseconds.ToString)
                                                                Else
                                                                    dataRowList.Add("")
                                                                End If
                                                            Else
                                                                If topArray(idx + 11) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    Dim JavaScriptTicks As TimeSpan
                                                                    Dim alarmDateValue As Date = CDate(topArray(idx + 11))
                                                                    If packetTimeOffset <> 0 AndAlso alarmDateValue.Year > 1 Then alarmDateValue = AddHoursToDate(alarmDateValue, -packetTimeOffset)
                                                                    If alarmDateValue.Kind <> DateTimeKind.Utc Then
                                                                        Dim ConvertedDate As DateTime = alarmDateValue.ToUniversalTime
                                                                        JavaScriptTicks = ConvertedDate.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        JavaScriptTicks = alarmDateValue.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    dataRowList.Add(JavaScriptTicks.TotalMilliseconds.ToString)
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                If uniqueAlarm.AckedDateIncluded Then
                                                                    Dim alarmDateValue As Date = uniqueAlarm.AckedDateTime
                                                                    If packetTimeOffset <> 0 AndAlso alarmDateValue.Year > 1 Then alarmDateValue = AddHoursToDate(alarmDateValue, -packetTimeOffset)
                                                                    Dim JavaScriptTicks As TimeSpan
                                                                    If alarmDateValue.Kind <> DateTimeKind.Utc Then
                                                                        Dim ConvertedDate As DateTime = alarmDateValue.ToUniversalTime
                                                                        JavaScriptTicks = ConvertedDate.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        JavaScriptTicks = alarmDateValue.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    dataRowList.Add(JavaScriptTicks.TotalMilliseconds.ToString)
                                                                Else
                                                                    dataRowList.Add("")
                                                                End If
                                                            Else
                                                                If topArray(idx + 12) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    Dim JavaScriptTicks As TimeSpan
                                                                    Dim alarmDateValue As Date = CDate(topArray(idx + 12))
                                                                    If packetTimeOffset <> 0 AndAlso alarmDateValue.Year > 1 Then alarmDateValue = AddHoursToDate(alarmDateValue, -packetTimeOffset)
                                                                    If alarmDateValue.Kind <> DateTimeKind.Utc Then
                                                                        Dim ConvertedDate As DateTime = alarmDateValue.ToUniversalTime
                                                                        JavaScriptTicks = ConvertedDate.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        JavaScriptTicks = alarmDateValue.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    dataRowList.Add(JavaScriptTicks.TotalMilliseconds.ToString)
                                                                End If
                                                            End If
                                                            ' Acked user, units, document and comment are plain
                                                            ' strings. In the array form they come from slots
                                                            ' 13, 14, 16 and 17.
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.AckedUser)
                                                            Else
                                                                If topArray(idx + 13) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(CType(topArray(idx + 13), String))
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.Units)
                                                            Else
                                                                If topArray(idx + 14) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(CType(topArray(idx + 14), String))
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.Document)
                                                            Else
                                                                If topArray(idx + 16) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(CType(topArray(idx + 16), String))
                                                                End If
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.Comment)
                                                            Else
                                                                If topArray(idx + 17) Is Nothing Then
                                                                    dataRowList.Add("")
                                                                Else
                                                                    dataRowList.Add(CType(topArray(idx + 17), String))
                                                                End If
                                                            End If
                                                            ' The permission flags exist only from packet
                                                            ' version 6 on. Older array packets and Nothing
                                                            ' slots report "False", while protobuf uses the text
                                                            ' of its own booleans.
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.OKToDeleteAlarms.ToString)
                                                            ElseIf packetVersion >= 6 Then
                                                                If topArray(idx + 18) Is Nothing Then
                                                                    dataRowList.Add("False")
                                                                Else
                                                                    dataRowList.Add(topArray(idx + 18).ToString)
                                                                End If
                                                            Else
                                                                dataRowList.Add("False")
                                                            End If
                                                            If useProtoBuf Then
                                                                dataRowList.Add(uniqueAlarm.OKToComment.ToString)
                                                            ElseIf packetVersion >= 6 Then
                                                                If topArray(idx + 19) Is Nothing Then
                                                                    dataRowList.Add("False")
                                                                Else
                                                                    dataRowList.Add(topArray(idx + 19).ToString)
                                                                End If
                                                            Else
                                                                dataRowList.Add("False")
                                                            End If

                                                            ' totalDataRowsReturned counts rows from every node,
                                                            ' including remote NewData rows added before the
                                                            ' loop, and becomes element 0 of the result.
                                                            totalDataRowsReturned += 1
                                                            dataInterimList.Add(dataRowList)
                                                        Next
                                                    End If
                                                Next
                                                ' Metrics are recorded once per node answer: the
                                                ' build time, the rows this answer added (the list
                                                ' count now minus the count before parsing), and the
                                                ' duplicates skipped when that number is non-zero.
                                                s_AlarmRowBuildMs.Record(System.Diagnostics.Stopwatch.GetElapsedTime(rowAccumulatorStart).TotalMilliseconds)
                                                s_AlarmRowsReturned.Add(CLng(dataInterimList.Count - rowAccumulatorStartIndex))
                                                If duplicatesSkipped > 0 Then s_AlarmRowsMerged.Add(duplicatesSkipped)

                                            End If

                                        End If

                                    End If
                                Else
                                    RemoveThese.Add(UniqueName) 'remove from network nodes issued to be here because not found in network node list
                                End If

                            End While
                            ' Removal again waits until enumeration is over, for the same
                            ' enumerator reason as in HistoryRequest.
                            For Each RemoveThis As Object In RemoveThese
                                HasIssuedCommand.Remove(RemoveThis)
                            Next
                        End SyncLock

                        ' The sleep happens only while remote answers are still pending and runs
                        ' outside the lock. The local entry is always removed on its first pass.
                        If HasIssuedCommand.Count > 0 Then System.Threading.Thread.Sleep(100)
                    Loop

                    ' Element 1 echoes the current value of the shared matching index, the value
                    ' that type 3 packets were filtered against in this call.
                    Dim keyReturn(3) As Object
                    keyReturn(0) = totalDataRowsReturned
                    keyReturn(1) = m_LastHistoryMatchingIndexForWebAlarm
                    keyReturn(2) = dataInterimList
                    keyReturn(3) = "Success"
                    Dim funcEndTime As DateTime = DateTime.UtcNow
                    Dim functionTotalTime As TimeSpan = funcEndTime.Subtract(funcStartTime)
                    Return keyReturn
                Catch ex As Exception
                    ' When an exception occurs during gathering, pending remote requests are
                    ' drained before returning. Each node still listed is polled until it answers
                    ' requestID or is absent from the map. No rows are built here, and the loop
                    ' ends only once every entry has been removed.
                    Do Until HasIssuedCommand.Count < 1
                        Dim RemoveThese As New List(Of Object)
                        SyncLock m_NetworkNodesForComm
                            Dim ienum As Dictionary(Of String, Object).KeyCollection.Enumerator = HasIssuedCommand.Keys.GetEnumerator
                            While ienum.MoveNext
                                Dim UniqueName As String = ienum.Current
                                Dim uname As String = UniqueName
                                Dim mapKey As String = uname & "_|_" & localUserName & "_|_" & localEncrPassword
                                Dim networkNodeObj As ClassNetworkNodeStatusAlarms
                                If m_NetworkNodesForComm.ContainsKey(mapKey) Then
                                    networkNodeObj = m_NetworkNodesForComm.Item(mapKey)
                                    Dim callReturn As Object() = networkNodeObj.GetResponse(requestID)
                                    If CDbl(CStr(callReturn(0))) = 1 Then
                                        RemoveThese.Add(UniqueName) 'remove from network nodes issued to be here because the response was received.
                                    End If
                                Else
                                    RemoveThese.Add(UniqueName) 'remove from network nodes issued to be here becasue not found in network node list
                                End If
                            End While
                        End SyncLock
                        For Each RemoveThis As Object In RemoveThese
                            HasIssuedCommand.Remove(RemoveThis)
                        Next
                    Loop
                    ' The message is logged only when error logging is on. It is returned in
                    ' element 3 with elements 0 to 2 left Nothing, so a caller can tell it apart
                    ' from "Success".
                    If OASLogs.m_LogErrors Then OASLogs.LogError("GetWebAlarmData: Exception: " & ex.Message)
                    Dim ReturnObject(3) As Object
                    ReturnObject(3) = ex.Message
                    Return ReturnObject
                End Try
            ' Any other request type returns Nothing in elements 0 to 2 and the error text in
            ' element 3, without touching any node or the shared matching index.
            Case Else
                Dim ReturnObject(3) As Object
                ReturnObject(3) = "Invalid Request Type"
                Return ReturnObject
        End Select

    End Function

End Class
