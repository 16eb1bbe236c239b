' Carries out an alarm action (acknowledge, delete or comment) for a user, either against the
' local alarm service or by queuing a packet for another node. The NetworkNode string picks the
' route: Nothing or empty becomes "localhost", a
' "RemoteSCADAHosting.<host>.RemoteSCADAHost.<name>" string is split into a host and a name, and
' any other value is used as the host. Local requests call the matching OASAlarms Secure method
' and return its result. Remote requests get or create a ClassNetworkNodeStatusAlarms in the
' shared m_NetworkNodesForComm cache under a lock, wrap a protobuf Update_Web_Alarm_Data in an
' OASPacket, and queue it without waiting for a reply. Errors and unknown request types return
' "Error" in the first slot and a message in the second.
Partial Class OASWebComm

    ''' <summary>
    ''' InitCall only matters on the local route, where it decides whether the password goes through
    ''' ComputeABAsString before OASAlarms sees it. The remote route does not read InitCall.
    ''' </summary>
    Friend Shared Function UpdateWebAlarmData(localUserName As String, localEncrPassword As String, RequestType As String, NetworkNode As String, AlarmID As String, Comment As String, InitCall As Boolean) As Object()
        ' Two slots: slot 0 holds "Success" or "Error" and slot 1 holds the error message. The
        ' local branches replace this whole array with the OASAlarms result.
        Dim RetObj(1) As Object
        ' A new GUID for each call identifies the queued request. Remote calls use it; local calls
        ' ignore it.
        Dim RequestID As String = Guid.NewGuid.ToString
        Dim tempObj As ClassNetworkNodeStatusAlarms
        Try

            ' Nothing and "" both become "localhost", so both go down the local route below.
            If IsNothing(NetworkNode) Then
                NetworkNode = "localhost"
            ElseIf NetworkNode = "" Then
                NetworkNode = "localhost"
            End If

            Dim Key As String = NetworkNode
            ' The cache key holds the user name and password as well as the node. Two users on the
            ' same node therefore get separate ClassNetworkNodeStatusAlarms objects.
            Dim ClassKey As String = Key & "_|_" & localUserName & "_|_" & localEncrPassword
            Dim RSCADAHost As String
            Dim RSCADAHostLDCName As String
            Dim RSCADAHostHostAddressPort As String
            Dim delimterindex As Integer

            ' Example: "RemoteSCADAHosting.hostA.RemoteSCADAHost.Plant1" loses its 19-character
            ' prefix and becomes "hostA.RemoteSCADAHost.Plant1". IndexOf returns 5, so RSCADAHost
            ' is "hostA". Removing 5 + 17 = 22 characters leaves "Plant1" as the name.
            If Key.StartsWith("RemoteSCADAHosting.") Then
                'A call is being made to this OAS via a RemoteSCADAHost
                RSCADAHostHostAddressPort = Key.Remove(0, "RemoteSCADAHosting.".Length)
                delimterindex = RSCADAHostHostAddressPort.IndexOf(".RemoteSCADAHost.")
                ' A result below 1 rejects a missing delimiter (-1) and also an empty host part
                ' (0).
                If delimterindex < 1 Then
                    RetObj(0) = "Error"
                    RetObj(1) = "RemoteSCADAHosting is invalid format"
                    Return RetObj
                End If
                RSCADAHost = RSCADAHostHostAddressPort.Remove(delimterindex)
                RSCADAHostLDCName = RSCADAHostHostAddressPort.Remove(0, delimterindex + ".RemoteSCADAHost.".Length)
            Else
                ' Without the prefix the whole key is the host, and the empty name marks a direct
                ' connection rather than one relayed through a remote host.
                RSCADAHost = Key
                RSCADAHostLDCName = ""
            End If

            ' Only "Ack", "Delete" and "Comment" are handled. The three branches share the same
            ' remote steps and differ only in their local OASAlarms call.
            Select Case RequestType
                Case "Ack"
                    ' The local route needs the host to be exactly "localhost" and the name to be
                    ' empty. "RemoteSCADAHosting.localhost.RemoteSCADAHost.X" still goes to the
                    ' remote route.
                    If RSCADAHost = "localhost" And RSCADAHostLDCName = "" Then


                        ' SecureAckAlarmsWithUser takes a list of instance IDs, so the single ID
                        ' is wrapped in a one-element array.
                        Dim ListAlarmInstanceIDs(0) As String
                        ListAlarmInstanceIDs(0) = AlarmID

                        ' On an initial call, the user name and password are combined through
                        ' ComputeABAsString before the acknowledge. Otherwise localEncrPassword is
                        ' passed unchanged.
                        If InitCall = True Then
                            'do not alarm the full password as plain text

                            Dim EncrPasswordToShare As String = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)

                            RetObj = OASAlarms.SecureAckAlarmsWithUser(localUserName, EncrPasswordToShare, ListAlarmInstanceIDs, localUserName, False, False)

                        Else
                            RetObj = OASAlarms.SecureAckAlarmsWithUser(localUserName, localEncrPassword, ListAlarmInstanceIDs, localUserName, False, False)
                        End If

                    Else
                        ' The lock makes the lookup and Add one step. Without it, two concurrent
                        ' first calls could both miss the key, and the second Add would throw on
                        ' the duplicate key, which ends up as an "Error" result.
                        SyncLock (m_NetworkNodesForComm)
                            If (m_NetworkNodesForComm.ContainsKey(ClassKey)) Then
                                tempObj = CType(m_NetworkNodesForComm(ClassKey), ClassNetworkNodeStatusAlarms)
                            Else
                                tempObj = New ClassNetworkNodeStatusAlarms(Key, RSCADAHost, RSCADAHostLDCName, localUserName, localEncrPassword)
                                m_NetworkNodesForComm.Add(ClassKey, tempObj)
                            End If
                        End SyncLock

                        ' IDs may be prefixed with the node name and a backslash. For example,
                        ' node "hostB" turns "hostB\Tank.Level" into "Tank.Level". Replace removes
                        ' every occurrence, not only a leading one. On the relayed route the text
                        ' removed is "<host>.RemoteSCADAHost.<name>\", without the
                        ' "RemoteSCADAHosting." lead.
                        Dim ClassRemoteSCADAHostName As String = NetworkNode
                        If RSCADAHostLDCName <> "" Then
                            'We need to address the alarm via the RemoteSCADAHost actual class object name
                            ClassRemoteSCADAHostName = RSCADAHost & ".RemoteSCADAHost." & RSCADAHostLDCName
                        End If

                        If ClassRemoteSCADAHostName <> "" Then
                            ' A Nothing AlarmID throws here, and the Catch turns it into an
                            ' "Error" result.
                            AlarmID = AlarmID.Replace(ClassRemoteSCADAHostName & "\", "")
                        End If
                        Dim streamForMessage As New System.IO.MemoryStream()
                        Dim ORM_Obj_AckAlarm As New BrilaRel.Update_Web_Alarm_Data
                        ORM_Obj_AckAlarm.Version = 1
                        ' Nodes reporting a version below 311 get the raw user name and password
                        ' in the payload. At 311 or above a direct request leaves both fields
                        ' unset, and a relayed request sends an empty user name with the
                        ' ComputeABAsString value.
                        If tempObj.VersionNumber < 311 Then
                            ORM_Obj_AckAlarm.UserName = localUserName
                            ORM_Obj_AckAlarm.EncryptedPassword = localEncrPassword
                        ElseIf RSCADAHostLDCName <> "" Then
                            'If we are making a call via a Remote SCADA Host to another OAS/OAC, then we need to specify the password directly
                            ORM_Obj_AckAlarm.UserName = ""
                            ORM_Obj_AckAlarm.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                        End If
                        ' The payload always names "localhost", so the receiving side treats the
                        ' alarm as its own.
                        ORM_Obj_AckAlarm.NetworkNode = "localhost"
                        ORM_Obj_AckAlarm.RequestType = RequestType
                        ORM_Obj_AckAlarm.AlarmID = AlarmID
                        ORM_Obj_AckAlarm.Comment = Comment
                        ' The serialized bytes become the packet payload.
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Update_Web_Alarm_Data)(streamForMessage, ORM_Obj_AckAlarm)
                        Dim arrBytesForMessage As Byte() = streamForMessage.ToArray

                        Dim memstream As New System.IO.MemoryStream()
                        Dim respPacket As New BrilaRel.OASPacket

                        ' A relayed request goes out as a version 2 packet with LDCMode 1 and
                        ' LDCHost set to the target name behind the remote host. A direct request
                        ' uses version 1.
                        If RSCADAHostLDCName <> "" Then
                            'We need to send a Version 1 Alarms request down the pipe in a version 2 packet
                            respPacket.Version = 2
                            respPacket.LDCMode = 1
                            respPacket.LDCHost = RSCADAHostLDCName
                        Else
                            respPacket.Version = 1
                        End If

                        ' All three actions use command 36; RequestType inside the payload tells
                        ' them apart.
                        respPacket.CommandNumber = 36
                        respPacket.DataAsBytes = arrBytesForMessage

                        If RSCADAHostLDCName = "" Then
                            ' The request is only queued, so "Success" means accepted for sending,
                            ' not applied on the remote node. The relayed form inserts 2, 1, the
                            ' name and an empty string ahead of the method name and arguments.
                            tempObj.AddRequestWithoutResponse(New ClassRequest(RequestID, New Object() {1, "UpdateWebAlarmData", New Object() {1, localUserName, localEncrPassword, "localhost", RequestType, AlarmID, Comment}}, "UpdateWebAlarmData", respPacket))
                            RetObj(0) = "Success"
                        Else
                            tempObj.AddRequestWithoutResponse(New ClassRequest(RequestID, New Object() {2, 1, RSCADAHostLDCName, "", "UpdateWebAlarmData", New Object() {1, localUserName, localEncrPassword, "localhost", RequestType, AlarmID, Comment}}, "UpdateWebAlarmData", respPacket))
                            RetObj(0) = "Success"
                        End If

                    End If

                ' Same flow as "Ack". The only difference is that the local call deletes a single
                ' alarm ID directly instead of taking a list.
                Case "Delete"
                    If RSCADAHost = "localhost" And RSCADAHostLDCName = "" Then


                        ' On an initial call the password goes through ComputeABAsString with the
                        ' user name before the local delete, as in the acknowledge branch.
                        If InitCall = True Then
                            'do not alarm the full password as plain text
                            Dim EncrPasswordToShare As String = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                            RetObj = OASAlarms.SecureDeleteAlarm(localUserName, EncrPasswordToShare, AlarmID, False)
                        Else
                            RetObj = OASAlarms.SecureDeleteAlarm(localUserName, localEncrPassword, AlarmID, False)
                        End If

                    Else
                        ' Same locked get-or-create on the shared cache as in the acknowledge
                        ' branch, with the same protection against a duplicate Add.
                        SyncLock (m_NetworkNodesForComm)
                            If (m_NetworkNodesForComm.ContainsKey(ClassKey)) Then
                                tempObj = CType(m_NetworkNodesForComm(ClassKey), ClassNetworkNodeStatusAlarms)
                            Else
                                tempObj = New ClassNetworkNodeStatusAlarms(Key, RSCADAHost, RSCADAHostLDCName, localUserName, localEncrPassword)
                                m_NetworkNodesForComm.Add(ClassKey, tempObj)
                            End If
                        End SyncLock

                        Dim ClassRemoteSCADAHostName As String = NetworkNode
                        If RSCADAHostLDCName <> "" Then
                            'We need to address the alarm via the RemoteSCADAHost actual class object name
                            ClassRemoteSCADAHostName = RSCADAHost & ".RemoteSCADAHost." & RSCADAHostLDCName
                        End If

                        If ClassRemoteSCADAHostName <> "" Then
                            AlarmID = AlarmID.Replace(ClassRemoteSCADAHostName & "\", "")
                        End If
                        Dim streamForMessage As New System.IO.MemoryStream()
                        Dim ORM_Obj_DeleteAlarm As New BrilaRel.Update_Web_Alarm_Data
                        ORM_Obj_DeleteAlarm.Version = 1
                        ' Same credential rules as the acknowledge branch: raw credentials below
                        ' version 311, unset fields for a direct request at 311 or above, and the
                        ' ComputeABAsString value for a relayed one.
                        If tempObj.VersionNumber < 311 Then
                            ORM_Obj_DeleteAlarm.UserName = localUserName
                            ORM_Obj_DeleteAlarm.EncryptedPassword = localEncrPassword
                        ElseIf RSCADAHostLDCName <> "" Then
                            'If we are making a call via a Remote SCADA Host to another OAS/OAC, then we need to specify the password directly
                            ORM_Obj_DeleteAlarm.UserName = ""
                            ORM_Obj_DeleteAlarm.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                        End If
                        ORM_Obj_DeleteAlarm.NetworkNode = "localhost"
                        ORM_Obj_DeleteAlarm.RequestType = RequestType
                        ORM_Obj_DeleteAlarm.AlarmID = AlarmID
                        ORM_Obj_DeleteAlarm.Comment = Comment
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Update_Web_Alarm_Data)(streamForMessage, ORM_Obj_DeleteAlarm)
                        Dim arrBytesForMessage As Byte() = streamForMessage.ToArray

                        Dim memstream As New System.IO.MemoryStream()
                        Dim respPacket As New BrilaRel.OASPacket

                        If RSCADAHostLDCName <> "" Then
                            'We need to send a Version 1 Alarms request down the pipe in a version 2 packet
                            respPacket.Version = 2
                            respPacket.LDCMode = 1
                            respPacket.LDCHost = RSCADAHostLDCName
                        Else
                            respPacket.Version = 1
                        End If

                        respPacket.CommandNumber = 36
                        respPacket.DataAsBytes = arrBytesForMessage

                        If RSCADAHostLDCName = "" Then
                            ' The delete request is queued without waiting for a reply, so
                            ' "Success" reports only that it was queued.
                            tempObj.AddRequestWithoutResponse(New ClassRequest(RequestID, New Object() {1, "UpdateWebAlarmData", New Object() {1, localUserName, localEncrPassword, "localhost", RequestType, AlarmID, Comment}}, "UpdateWebAlarmData", respPacket))
                            RetObj(0) = "Success"
                        Else
                            tempObj.AddRequestWithoutResponse(New ClassRequest(RequestID, New Object() {2, 1, RSCADAHostLDCName, "", "UpdateWebAlarmData", New Object() {1, localUserName, localEncrPassword, "localhost", RequestType, AlarmID, Comment}}, "UpdateWebAlarmData", respPacket))
                            RetObj(0) = "Success"
                        End If

                    End If

                ' Same flow again. Locally the comment text is passed to SecureCommentAlarm;
                ' remotely it travels in the payload's Comment field, which the other two actions
                ' also fill.
                Case "Comment"
                    If RSCADAHost = "localhost" And RSCADAHostLDCName = "" Then


                        ' On an initial call the password goes through ComputeABAsString before
                        ' the local comment call, matching the other two branches.
                        If InitCall = True Then
                            'do not alarm the full password as plain text
                            Dim EncrPasswordToShare As String = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                            RetObj = OASAlarms.SecureCommentAlarm(localUserName, EncrPasswordToShare, AlarmID, Comment)
                        Else
                            RetObj = OASAlarms.SecureCommentAlarm(localUserName, localEncrPassword, AlarmID, Comment)
                        End If

                    Else
                        ' The cache entry found or created here is shared with the acknowledge and
                        ' delete branches, because they all use the same ClassKey.
                        SyncLock (m_NetworkNodesForComm)
                            If (m_NetworkNodesForComm.ContainsKey(ClassKey)) Then
                                tempObj = CType(m_NetworkNodesForComm(ClassKey), ClassNetworkNodeStatusAlarms)
                            Else
                                tempObj = New ClassNetworkNodeStatusAlarms(Key, RSCADAHost, RSCADAHostLDCName, localUserName, localEncrPassword)
                                m_NetworkNodesForComm.Add(ClassKey, tempObj)
                            End If
                        End SyncLock

                        Dim ClassRemoteSCADAHostName As String = NetworkNode
                        If RSCADAHostLDCName <> "" Then
                            'We need to address the alarm via the RemoteSCADAHost actual class object name
                            ClassRemoteSCADAHostName = RSCADAHost & ".RemoteSCADAHost." & RSCADAHostLDCName
                        End If

                        If ClassRemoteSCADAHostName <> "" Then
                            AlarmID = AlarmID.Replace(ClassRemoteSCADAHostName & "\", "")
                        End If
                        Dim streamForMessage As New System.IO.MemoryStream()
                        Dim ORM_Obj_CommentAlarm As New BrilaRel.Update_Web_Alarm_Data
                        ORM_Obj_CommentAlarm.Version = 1
                        ' The node's reported version decides which credentials the comment
                        ' payload carries, using the same 311 threshold as the other branches.
                        If tempObj.VersionNumber < 311 Then
                            ORM_Obj_CommentAlarm.UserName = localUserName
                            ORM_Obj_CommentAlarm.EncryptedPassword = localEncrPassword
                        ElseIf RSCADAHostLDCName <> "" Then
                            'If we are making a call via a Remote SCADA Host to another OAS/OAC, then we need to specify the password directly
                            ORM_Obj_CommentAlarm.UserName = ""
                            ORM_Obj_CommentAlarm.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                        End If
                        ORM_Obj_CommentAlarm.NetworkNode = "localhost"
                        ORM_Obj_CommentAlarm.RequestType = RequestType
                        ORM_Obj_CommentAlarm.AlarmID = AlarmID
                        ORM_Obj_CommentAlarm.Comment = Comment
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Update_Web_Alarm_Data)(streamForMessage, ORM_Obj_CommentAlarm)
                        Dim arrBytesForMessage As Byte() = streamForMessage.ToArray

                        Dim memstream As New System.IO.MemoryStream()
                        Dim respPacket As New BrilaRel.OASPacket

                        If RSCADAHostLDCName <> "" Then
                            'We need to send a Version 1 Alarms request down the pipe in a version 2 packet
                            respPacket.Version = 2
                            respPacket.LDCMode = 1
                            respPacket.LDCHost = RSCADAHostLDCName
                        Else
                            respPacket.Version = 1
                        End If

                        respPacket.CommandNumber = 36
                        respPacket.DataAsBytes = arrBytesForMessage

                        If RSCADAHostLDCName = "" Then
                            ' The comment request is queued like the others; any failure on the
                            ' remote side is not reported back through this return value.
                            tempObj.AddRequestWithoutResponse(New ClassRequest(RequestID, New Object() {1, "UpdateWebAlarmData", New Object() {1, localUserName, localEncrPassword, "localhost", RequestType, AlarmID, Comment}}, "UpdateWebAlarmData", respPacket))
                            RetObj(0) = "Success"
                        Else
                            tempObj.AddRequestWithoutResponse(New ClassRequest(RequestID, New Object() {2, 1, RSCADAHostLDCName, "", "UpdateWebAlarmData", New Object() {1, localUserName, localEncrPassword, "localhost", RequestType, AlarmID, Comment}}, "UpdateWebAlarmData", respPacket))
                            RetObj(0) = "Success"
                        End If

                    End If

                ' An unknown request type returns at once, before any cache entry is created or
                ' anything is queued.
                Case Else
                    RetObj(0) = "Error"
                    RetObj(1) = "Invalid Request Type"
                    Return RetObj
            End Select

            ' Local branches return whatever OASAlarms produced. Remote branches return "Success"
            ' with slot 1 left as Nothing.
            Return RetObj

        Catch ex As Exception
            ' Any exception becomes "Error" with its message, including a parse failure, a Nothing
            ' alarm ID on the remote route, or a duplicate cache Add, so callers never see it
            ' thrown.
            RetObj(0) = "Error"
            RetObj(1) = ex.Message
            Return RetObj
        End Try

    End Function
End Class
