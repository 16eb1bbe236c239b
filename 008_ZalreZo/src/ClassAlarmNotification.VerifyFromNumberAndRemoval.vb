' Checks that the credentials needed to verify an SMS or voice sender number are filled in, and
' clears tracked alarm state either for one alarm or for every alarm of given network nodes.
' Alarms are held in tables shared with the rest of the class: four state tables and the resend
' tables are keyed by the node-alarm ID, while the per-channel sent tables add a state prefix to
' that ID. RemoveAlarm and DeleteDataForNodes both rebuild that ID as node, optional
' ".RemoteSCADAHost." plus hosting name, then "_" and the alarm ID, so they must match the format
' used wherever keys are added. Each table is locked only while it is changed, and failures are
' logged under error numbers 44 and 45.
Partial Public Class ClassAlarmNotification
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' True after RemoveAlarm has thrown; the next call that completes logs "Main OK" under error
    ''' 44 and clears it, so recovery is reported once rather than on every call.
    ''' </summary>
    Private m_SystemError44 As Boolean
    ''' <summary>
    ''' Same one-shot recovery flag as above, used by DeleteDataForNodes under error 45.
    ''' </summary>
    Private m_SystemError45 As Boolean

    ''' <summary>
    ''' Returns a two-element array: index 0 is "Error" or "Success", index 1 the message.
    ''' ServiceType 0 checks the SMS settings and any other value checks the voice settings; the
    ''' first failing check wins.
    ''' </summary>
    Friend Function VerifyFromNumber(ByVal ServiceType As Integer) As String()
        Dim myReturnArray(1) As String
        Try
            If ServiceType = 0 Then
                ' DEMO is tested before the credentials, so a DEMO sender returns this message
                ' even when the SID and token are blank. It is reported with "Error" status, not
                ' "Success".
                If Me.m_SMSFromNumber.ToUpper = "DEMO" Then
                    myReturnArray(0) = "Error"
                    myReturnArray(1) = "From Number Validation is not required for DEMO mode"
                    Return myReturnArray
                End If

                ' The order of checks (SID, token, sender number) fixes which message the caller
                ' sees when several settings are blank at once.
                If Me.m_SMSAccountSID = "" Then
                    myReturnArray(0) = "Error"
                    myReturnArray(1) = "SMS Account SID is blank"
                    Return myReturnArray
                End If

                If Me.m_SMSAuthenticationToken = "" Then
                    myReturnArray(0) = "Error"
                    myReturnArray(1) = "SMS Authentication Token is blank"
                    Return myReturnArray
                End If

                If Me.m_SMSFromNumber = "" Then
                    myReturnArray(0) = "Error"
                    myReturnArray(1) = "SMS From Number is blank"
                    Return myReturnArray
                End If
            Else
                If Me.m_VoiceFromNumber.ToUpper = "DEMO" Then
                    myReturnArray(0) = "Error"
                    myReturnArray(1) = "From Number Validation is not required for DEMO mode"
                    Return myReturnArray
                End If

                If Me.m_VoiceAccountSID = "" Then
                    myReturnArray(0) = "Error"
                    myReturnArray(1) = "Voice Account SID is blank"
                    Return myReturnArray
                End If

                If Me.m_VoiceAuthenticationToken = "" Then
                    myReturnArray(0) = "Error"
                    myReturnArray(1) = "Voice Authentication Token is blank"
                    Return myReturnArray
                End If


                If Me.m_VoiceFromNumber = "" Then
                    myReturnArray(0) = "Error"
                    myReturnArray(1) = "Voice From Number is blank"
                    Return myReturnArray
                End If

            End If

            ' Runs only after every check for the chosen channel has passed, so the provider is
            ' set only when the credentials are present.
            If ServiceType = 0 Then
                Me.localSMSProvider = Me.SetProvider(m_SMSProvider)
            Else
                Me.localSMSProvider = Me.SetProvider(m_SMSProvider)
            End If

            ' On success the message is a help-article address for adding a verified caller ID
            ' rather than a status text.
            myReturnArray(0) = "Success"
            myReturnArray(1) = "Visit https://support.twilio.com/hc/en-us/articles/223180048-Adding-a-Verified-Phone-Number-or-Caller-ID-with-Twilio"
            Return myReturnArray
        Catch ex As Exception
            myReturnArray(0) = "Error"
            myReturnArray(1) = "Exception: " & ex.Message
            Return myReturnArray
        End Try
    End Function

    ''' <summary>
    ''' Forgets everything tracked for one alarm: its state entry, the sent markers for every
    ''' channel and state, and any pending resend.
    ''' </summary>
    Private Sub RemoveAlarm(ByVal NetworkNode As String, ByVal RemoteSCADAHostingName As String, ByVal AlarmID As String)
        Try
            Dim NetworkNodeAlarmID As String

            ' Example: NetworkNode "N1", AlarmID "7" and hosting name "H" give
            ' "N1.RemoteSCADAHost.H_7"; with a blank hosting name the result is "N1_7".
            If Not RemoteSCADAHostingName = "" Then
                NetworkNodeAlarmID = NetworkNode & ".RemoteSCADAHost." & RemoteSCADAHostingName & "_" & AlarmID
            Else
                NetworkNodeAlarmID = NetworkNode & "_" & AlarmID
            End If

            ' An ID absent from this table returns at once, so none of the other tables are
            ' touched for it.
            If m_AlarmIDPreviouslyAdded.ContainsKey(NetworkNodeAlarmID) Then
                m_AlarmIDPreviouslyAdded.Remove(NetworkNodeAlarmID)
            Else
                'The AlarmID was never added.
                Exit Sub
            End If

            SyncLock m_HashTablePreviousForCheck
                If m_HashTablePreviousForCheck.ContainsKey(NetworkNodeAlarmID) Then m_HashTablePreviousForCheck.Remove(NetworkNodeAlarmID)
            End SyncLock
            ' Only the four state tables set m_NeedsStateWrite, and only when a key was actually
            ' removed, so a later step can persist state just when it has changed.
            SyncLock m_HashTableActiveNotAcked
                If m_HashTableActiveNotAcked.ContainsKey(NetworkNodeAlarmID) Then
                    m_HashTableActiveNotAcked.Remove(NetworkNodeAlarmID)
                    m_NeedsStateWrite = True
                End If
            End SyncLock
            SyncLock m_HashTableActiveAcked
                If m_HashTableActiveAcked.ContainsKey(NetworkNodeAlarmID) Then
                    m_HashTableActiveAcked.Remove(NetworkNodeAlarmID)
                    m_NeedsStateWrite = True
                End If
            End SyncLock
            SyncLock m_HashTableNotActiveNotAcked
                If m_HashTableNotActiveNotAcked.ContainsKey(NetworkNodeAlarmID) Then
                    m_HashTableNotActiveNotAcked.Remove(NetworkNodeAlarmID)
                    m_NeedsStateWrite = True
                End If
            End SyncLock
            SyncLock m_HashTableNotActiveAcked
                If m_HashTableNotActiveAcked.ContainsKey(NetworkNodeAlarmID) Then
                    m_HashTableNotActiveAcked.Remove(NetworkNodeAlarmID)
                    m_NeedsStateWrite = True
                End If
            End SyncLock
            ' The sent tables hold one key per alarm state, formed by prepending the state name to
            ' the ID, so all four variants are removed to clear every marker.
            SyncLock m_HashTableEMailed
                If m_HashTableEMailed.ContainsKey("ActiveNotAcked_" & NetworkNodeAlarmID) Then m_HashTableEMailed.Remove("ActiveNotAcked_" & NetworkNodeAlarmID)
                If m_HashTableEMailed.ContainsKey("ActiveAcked_" & NetworkNodeAlarmID) Then m_HashTableEMailed.Remove("ActiveAcked_" & NetworkNodeAlarmID)
                If m_HashTableEMailed.ContainsKey("NotActiveNotAcked_" & NetworkNodeAlarmID) Then m_HashTableEMailed.Remove("NotActiveNotAcked_" & NetworkNodeAlarmID)
                If m_HashTableEMailed.ContainsKey("NotActiveAcked_" & NetworkNodeAlarmID) Then m_HashTableEMailed.Remove("NotActiveAcked_" & NetworkNodeAlarmID)
            End SyncLock
            SyncLock m_HashTableSMSSent
                If m_HashTableSMSSent.ContainsKey("ActiveNotAcked_" & NetworkNodeAlarmID) Then m_HashTableSMSSent.Remove("ActiveNotAcked_" & NetworkNodeAlarmID)
                If m_HashTableSMSSent.ContainsKey("ActiveAcked_" & NetworkNodeAlarmID) Then m_HashTableSMSSent.Remove("ActiveAcked_" & NetworkNodeAlarmID)
                If m_HashTableSMSSent.ContainsKey("NotActiveNotAcked_" & NetworkNodeAlarmID) Then m_HashTableSMSSent.Remove("NotActiveNotAcked_" & NetworkNodeAlarmID)
                If m_HashTableSMSSent.ContainsKey("NotActiveAcked_" & NetworkNodeAlarmID) Then m_HashTableSMSSent.Remove("NotActiveAcked_" & NetworkNodeAlarmID)
            End SyncLock
            SyncLock m_HashTableVoiceSent
                If m_HashTableVoiceSent.ContainsKey("ActiveNotAcked_" & NetworkNodeAlarmID) Then m_HashTableVoiceSent.Remove("ActiveNotAcked_" & NetworkNodeAlarmID)
                If m_HashTableVoiceSent.ContainsKey("ActiveAcked_" & NetworkNodeAlarmID) Then m_HashTableVoiceSent.Remove("ActiveAcked_" & NetworkNodeAlarmID)
                If m_HashTableVoiceSent.ContainsKey("NotActiveNotAcked_" & NetworkNodeAlarmID) Then m_HashTableVoiceSent.Remove("NotActiveNotAcked_" & NetworkNodeAlarmID)
                If m_HashTableVoiceSent.ContainsKey("NotActiveAcked_" & NetworkNodeAlarmID) Then m_HashTableVoiceSent.Remove("NotActiveAcked_" & NetworkNodeAlarmID)
            End SyncLock
            SyncLock m_HashTableWebhookSent
                If m_HashTableWebhookSent.ContainsKey("ActiveNotAcked_" & NetworkNodeAlarmID) Then m_HashTableWebhookSent.Remove("ActiveNotAcked_" & NetworkNodeAlarmID)
                If m_HashTableWebhookSent.ContainsKey("ActiveAcked_" & NetworkNodeAlarmID) Then m_HashTableWebhookSent.Remove("ActiveAcked_" & NetworkNodeAlarmID)
                If m_HashTableWebhookSent.ContainsKey("NotActiveNotAcked_" & NetworkNodeAlarmID) Then m_HashTableWebhookSent.Remove("NotActiveNotAcked_" & NetworkNodeAlarmID)
                If m_HashTableWebhookSent.ContainsKey("NotActiveAcked_" & NetworkNodeAlarmID) Then m_HashTableWebhookSent.Remove("NotActiveAcked_" & NetworkNodeAlarmID)
            End SyncLock
            ' The resend tables use the bare ID with no state prefix.
            SyncLock m_HashTableWebhookResend
                If m_HashTableWebhookResend.ContainsKey(NetworkNodeAlarmID) Then m_HashTableWebhookResend.Remove(NetworkNodeAlarmID)
            End SyncLock
            SyncLock m_HashTableEmailResend
                If m_HashTableEmailResend.ContainsKey(NetworkNodeAlarmID) Then m_HashTableEmailResend.Remove(NetworkNodeAlarmID)
            End SyncLock
            SyncLock m_HashTableSMSResend
                If m_HashTableSMSResend.ContainsKey(NetworkNodeAlarmID) Then m_HashTableSMSResend.Remove(NetworkNodeAlarmID)
            End SyncLock
            SyncLock m_HashTableVoiceResend
                If m_HashTableVoiceResend.ContainsKey(NetworkNodeAlarmID) Then m_HashTableVoiceResend.Remove(NetworkNodeAlarmID)
            End SyncLock
            ' Reached only when every removal finished without throwing.
            If m_SystemError44 Then
                m_SystemError44 = False
                LogSystemError(FENREVELLogtype.Activity, False, "AlarmNotification", m_Name, NameOf(RemoveAlarm), 44, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(FENREVELLogtype.Activity, True, "AlarmNotification", m_Name, NameOf(RemoveAlarm), 44, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError44 = True
            If m_LogTransactionsAlarmNotification Then LogTransaction("*** " & NameOf(ClassAlarmNotification) & ": " & m_Name & " " & NameOf(RemoveAlarm) & ": Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each entry is a node name, optionally followed by ".RemoteSCADAHost." and a hosting name.
    ''' Entries not found in m_NetworkNodesAsRemoteSCADAHost are skipped. For the rest, every key
    ''' with that node's prefix is removed from the four state tables.
    ''' </summary>
    Friend Sub DeleteDataForNodes(ByVal NetworkNodeAndRemoteSCADAArray() As String)
        If m_LogTransactionsAlarmNotification Then LogTransaction(NameOf(ClassAlarmNotification) & ": " & m_Name & " " & NameOf(DeleteDataForNodes))
        Try
            Dim RemoteSCADANodeID As String
            Dim RemoteSCADAHostingName As String
            Dim dotNetRemoteSCADAHostIndex As Integer
            Dim AlarmKey As String
            Dim myList As List(Of Object)
            Dim myListKey As String

            ' The outer lock is held for the whole loop, and each state table is locked inside it
            ' in turn.
            SyncLock m_NetworkNodesAsRemoteSCADAHost
                For Each RemoteSCADANodeAndID As String In NetworkNodeAndRemoteSCADAArray
                    If m_NetworkNodesAsRemoteSCADAHost.ContainsKey(RemoteSCADANodeAndID) Then
                        RemoteSCADANodeID = "localhost"
                        RemoteSCADAHostingName = NameOf(RemoteSCADAHostingName)
                        dotNetRemoteSCADAHostIndex = RemoteSCADANodeAndID.IndexOf(".RemoteSCADAHost.")
                        ' Index 0 means the separator starts the string with no node before it;
                        ' that case falls to the else branch and the whole entry is used as the
                        ' node.
                        If dotNetRemoteSCADAHostIndex >= 1 Then
                            RemoteSCADANodeID = RemoteSCADANodeAndID.Remove(dotNetRemoteSCADAHostIndex)
                            ' 17 is the length of ".RemoteSCADAHost.". Example:
                            ' "N1.RemoteSCADAHost.H" has the separator at index 2, so the node is
                            ' "N1" and removing 2 + 17 = 19 characters leaves "H".
                            RemoteSCADAHostingName = RemoteSCADANodeAndID.Remove(0, dotNetRemoteSCADAHostIndex + 17)
                        Else
                            RemoteSCADANodeID = RemoteSCADANodeAndID
                            RemoteSCADAHostingName = ""
                        End If
                        ' One list is reused for all four tables and cleared after each, so keys
                        ' found in one table are never removed from the next.
                        myList = New List(Of Object)
                        ' This rebuilds the prefix that alarm keys begin with. For a hosted entry
                        ' it equals the input string followed by "_".
                        If Not RemoteSCADAHostingName = "" Then
                            myListKey = RemoteSCADANodeID & ".RemoteSCADAHost." & RemoteSCADAHostingName & "_"
                        Else
                            myListKey = RemoteSCADANodeID & "_"
                        End If
                        SyncLock m_HashTableActiveNotAcked
                            If m_HashTableActiveNotAcked.Count > 0 Then
                                ' Matching keys are collected first and removed afterwards,
                                ' because removing entries while enumerating Keys would invalidate
                                ' the enumerator. The "_" at the end of the prefix stops "N1_"
                                ' from also matching keys of node "N10".
                                For Each AlarmKey In m_HashTableActiveNotAcked.Keys
                                    If AlarmKey.StartsWith(myListKey) Then myList.Add(AlarmKey)
                                Next AlarmKey
                            End If
                            If myList.Count > 0 Then
                                For Each AlarmKey In myList
                                    m_HashTableActiveNotAcked.Remove(AlarmKey)
                                Next AlarmKey
                                myList.Clear()
                            End If
                        End SyncLock
                        SyncLock m_HashTableActiveAcked
                            If m_HashTableActiveAcked.Count > 0 Then
                                For Each AlarmKey In m_HashTableActiveAcked.Keys
                                    If AlarmKey.StartsWith(myListKey) Then myList.Add(AlarmKey)
                                Next AlarmKey
                            End If
                            If myList.Count > 0 Then
                                For Each AlarmKey In myList
                                    m_HashTableActiveAcked.Remove(AlarmKey)
                                Next AlarmKey
                                myList.Clear()
                            End If
                        End SyncLock
                        SyncLock m_HashTableNotActiveNotAcked
                            If m_HashTableNotActiveNotAcked.Count > 0 Then
                                For Each AlarmKey In m_HashTableNotActiveNotAcked.Keys
                                    If AlarmKey.StartsWith(myListKey) Then myList.Add(AlarmKey)
                                Next AlarmKey
                            End If
                            If myList.Count > 0 Then
                                For Each AlarmKey In myList
                                    m_HashTableNotActiveNotAcked.Remove(AlarmKey)
                                Next AlarmKey
                                myList.Clear()
                            End If
                        End SyncLock
                        SyncLock m_HashTableNotActiveAcked
                            If m_HashTableNotActiveAcked.Count > 0 Then
                                For Each AlarmKey In m_HashTableNotActiveAcked.Keys
                                    If AlarmKey.StartsWith(myListKey) Then myList.Add(AlarmKey)
                                Next AlarmKey
                            End If
                            If myList.Count > 0 Then
                                For Each AlarmKey In myList
                                    m_HashTableNotActiveAcked.Remove(AlarmKey)
                                Next AlarmKey
                                myList.Clear()
                            End If
                        End SyncLock
                    End If
                Next
            End SyncLock
            If m_SystemError45 Then
                m_SystemError45 = False
                LogSystemError(FENREVELLogtype.Activity, False, "AlarmNotification", m_Name, "DeleteDataForNode", 45, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(FENREVELLogtype.Activity, True, "AlarmNotification", m_Name, "DeleteDataForNode", 45, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError45 = True
            If m_LogTransactionsAlarmNotification Then LogTransaction("*** " & NameOf(ClassAlarmNotification) & ": " & m_Name & " DeleteDataForNode: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
