' Manages the shutdown and connection edges of an MQTT driver channel: disconnecting, shutting
' down, sending Sparkplug B death messages, listing store-and-forward buffer files, and handling
' connect and subscription-failure events. Shutdown calls Disconnect first, which reports the lost
' connection, replaces the pending write queue and stops and disposes the managed client. Shutdown
' then clears simulation, confirmation and sequence state and closes each raised system-error flag
' in the log with a "Shutdown" message. Client_Connected closes communication errors 003, 005 and
' 006, while SynchronizingSubscriptionsFailed raises 006 once. HostAndClientID reports "Shutdown"
' once m_HasBeenShutdown is set, either by Shutdown or by SendSpBDeathMessages.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Text
Imports System.Threading
Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Extensions.ManagedClient
Imports System.Diagnostics
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Tasks
Imports System.Net.Mail
Imports MongoDB.Bson
Imports System.Text.Json
Imports System.Security.Cryptography
Imports System.IO
Imports Google.Protobuf
Imports Google.Protobuf.WellKnownTypes

Partial Public Class ClassMQTTChannel_45
    Implements IDriverChannel


#Region "Declarations"

    'Local Error Variables for FENREVELError Logging----------------------------------------



#End Region 'Declarations

#Region "Simulation"
    'Simulated values are stored in : m_SimulationTags as Dictionary(Of String, Object)
    'key = Topic, Object = ClassMQTTMessage
#End Region 'Simulation

    ''' <summary>
    ''' Only records the request in m_SetAllAsBad; marking tags as bad quality is left to the code
    ''' that reads that flag, so several calls have the same effect as one.
    ''' </summary>
    Private Sub SetAllAsBadQuality()
        'this is typically called when switching to simulation - only pass thread should make bad quality (and do only once)
        m_SetAllAsBad = True

    End Sub


    Friend Function HostAndClientID() As String
        ' If "Host: ..." values are null, then it stops the OPCWebAPIDriver OnDriverChannelStatus event from firing...
        ' callers should accept "Shutdown" as a vaild host value
        If m_HasBeenShutdown = True Then
            Return "Shutdown"
        Else
            Return "Host: " & m_IPAddress & " Client ID: " & m_ClientID
        End If
    End Function

    ''' <summary>
    ''' Rescans only while m_CheckBufferedState is True, and clears that flag when no files are
    ''' found, so later calls do nothing until other code sets it again. m_ResetStoreAndForward is
    ''' cleared on every call, whether or not a scan runs.
    ''' </summary>
    Private Sub GetAllBufferedFileNames(localGroupName As String)
        m_ResetStoreAndForward = False
        If m_CheckBufferedState Then
            m_CheckBufferedState = False
            Dim directory As String = ZalreZo.FENREVELStoreAndForward.StoreDataLogBufferPathToUse
            ' Example: for group "Line1" the pattern is MQTT_Line1_MQTT*.mqb, so only that group's
            ' buffer files match.
            Dim pattern As String = "MQTT_" & localGroupName & "_MQTT*.mqb"
            BufferredFileNames.Clear()
            Try
                Dim dir As New System.IO.DirectoryInfo(directory)
                Dim fileInf() As System.IO.FileInfo = dir.GetFiles(pattern)
                Dim filename As String
                For Each f As System.IO.FileInfo In fileInf
                    filename = f.FullName
                    BufferredFileNames.Add(filename)
                Next
                If BufferredFileNames.Count > 0 Then
                    m_CheckBufferedState = True
                    ' The full paths are sorted alphabetically; because every match shares the
                    ' same folder and prefix, the order follows the rest of the file name. When
                    ' m_LastInFirstOut is set, the reversal puts the last sorted file first.
                    BufferredFileNames.Sort()
                    If m_LastInFirstOut Then BufferredFileNames.Reverse()
                End If
            Catch

            End Try
            ' This runs even when the folder read throws, and reports buffering from however many
            ' names were collected.
            UpdateBufferingState(BufferredFileNames.Count > 0)

        End If

    End Sub


    ''' <summary>
    ''' localMQTTWrites is a flat list in which each nine consecutive entries form one write, and
    ''' the third entry of each group (index 2) is published as an MqttApplicationMessage. Nothing
    ''' is sent unless the driver is Sparkplug B, the list is non-empty and the client is connected.
    ''' setShutdown still marks the channel as shut down in every case.
    ''' </summary>
    Friend Sub SendSpBDeathMessages(localMQTTWrites As List(Of Object), setShutdown As Boolean)
        If setShutdown Then
            m_HasBeenShutdown = True
        End If
        If m_Driver = DriverTypes.SparkplugB Then
            If localMQTTWrites.Count > 0 Then
                If m_ClientConnected Then
                    Dim log As New System.Text.StringBuilder
                    Dim writesArr() = localMQTTWrites.ToArray
                    Dim mqttArrList As New List(Of Object)
                    ' Example: 18 entries give 18 / 9 = 2, so i runs from 0 to 1 and builds two
                    ' nine-element arrays, starting at indexes 0 and 9.
                    For i = 0 To (CInt(writesArr.GetLength(0) / 9) - 1)
                        Dim mqtt() As Object = {writesArr(i * 9), writesArr(i * 9 + 1), writesArr(i * 9 + 2), writesArr(i * 9 + 3), writesArr(i * 9 + 4), writesArr(i * 9 + 5), writesArr(i * 9 + 6), writesArr(i * 9 + 7), writesArr(i * 9 + 8)}
                        mqttArrList.Add(mqtt)
                    Next
                    ' The lock covers the whole loop, so no other thread can change the per-topic
                    ' error list between a ContainsKey check and the Add or Remove that follows
                    ' it.
                    SyncLock m_SystemErrorClientConnectedList
                        For Each item In mqttArrList
                            Dim msg As MQTTnet.MqttApplicationMessage = CType(item, Object())(2)
                            Dim topicString As String = msg.Topic
                            If FENREVELLogs.m_LogTransactionsMQTT Then
                                log.AppendLine("Publish on Death: topic: " & topicString)
                            End If
                            Try
                                Publish(msg)
                                ' A successful publish closes an earlier error for this topic by
                                ' logging it again with False. Each topic therefore logs one error
                                ' and one recovery, not one entry per attempt.
                                If m_SystemErrorClientConnectedList.ContainsKey(topicString) Then
                                    m_SystemErrorClientConnectedList.Remove(topicString)
                                    FENREVELLogs.LogSystemError(0, False, "MQTT", "Client", m_Name & " " & topicString, 1, "Publishing Topic. Client connected", False, False, "")
                                End If
                            Catch ex As Exception
                                If FENREVELLogs.m_LogTransactionsMQTT Then
                                    log.AppendLine(" Exception: " & ex.Message)
                                End If
                                ' The dictionary holds back repeat logging, so only the first
                                ' failure per topic is logged until a success or Shutdown removes
                                ' the key.
                                If Not m_SystemErrorClientConnectedList.ContainsKey(topicString) Then
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", "Client", m_Name & " " & topicString, 1, "Error Publishing Topic. Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    m_SystemErrorClientConnectedList.Add(topicString, topicString)
                                End If
                            End Try

                        Next
                    End SyncLock
                    If FENREVELLogs.m_LogTransactionsMQTT Then
                        If log.Length > 0 Then
                            FENREVELLogs.LogCustomString("Driver-" & m_Name, log.ToString)
                        End If
                    End If
                    ' Blocks the calling thread for one second after the messages are handed to
                    ' the client, before control returns to the caller.
                    Thread.Sleep(1000)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Disconnect runs first so the client is stopped before the state it uses is cleared.
    ''' m_HasBeenShutdown is set only after the error flags have been closed.
    ''' </summary>
    Friend Sub Shutdown()
        Disconnect()

        m_ConnectedCalledAtLeastOnce = False
        SyncLock m_SimulationTags
            m_SimulationTags.Clear()
        End SyncLock
        ' Only the keys this channel recorded locally are removed from the shared
        ' ModuleCommon.AddTagsConfirmations. The local lock is taken before the shared one, so
        ' other code that takes both should use the same order.
        SyncLock m_LocalAddTagsConfirmations
            If m_LocalAddTagsConfirmations.Count > 0 Then
                SyncLock ModuleCommon.AddTagsConfirmations
                    For Each key In m_LocalAddTagsConfirmations.Keys
                        If ModuleCommon.AddTagsConfirmations.ContainsKey(key) Then ModuleCommon.AddTagsConfirmations.Remove(key)
                    Next
                End SyncLock
                m_LocalAddTagsConfirmations.Clear()
            End If
        End SyncLock
        m_SpBNodeSeqReorderActivate = False
        SyncLock m_SpBNodeSeqs
            m_SpBNodeSeqs.Clear()
        End SyncLock

        If FENREVELLogs.m_LogTransactionsMQTT Then
            FENREVELLogs.LogCustomString("Driver-" & m_Name, "Shutdown")
        End If

        Try
            ' Each raised flag is reset and a matching entry is logged with False and the message
            ' "Shutdown", so errors this channel left open are closed. The Try keeps a logging
            ' failure from skipping the shutdown flag and the duplicate client ID check below.
            If m_SystemErrorMQTTLicense01 Then
                m_SystemErrorMQTTLicense01 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "License - 001", 1, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMQTTConfig01 Then
                m_SystemErrorMQTTConfig01 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 001", 1, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMQTTConfig02 Then
                m_SystemErrorMQTTConfig02 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 002", 2, "Shutdown", False, False, "")
            End If
            If m_SystemErrorABConfig03 Then
                m_SystemErrorABConfig03 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 003", 3, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig04 Then
                m_SystemErrorConfig04 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 004", 4, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig05 Then
                m_SystemErrorConfig05 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 005", 5, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig06 Then
                m_SystemErrorConfig06 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 006", 6, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMQTTComm01 Then
                m_SystemErrorMQTTComm01 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMQTTComm02 Then
                m_SystemErrorMQTTComm02 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 002", 2, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMQTTComm03 Then
                m_SystemErrorMQTTComm03 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 003", 3, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMQTTComm05 Then
                m_SystemErrorMQTTComm05 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 005", 3, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMQTTComm06 Then
                m_SystemErrorMQTTComm06 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 006", 3, "Shutdown", False, False, "")
            End If
            If m_SystemErrorSpBInvalidSeq Then
                m_SystemErrorSpBInvalidSeq = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "InvalidSeq", 1, "Shutdown", False, False, "")
            End If
            If m_SystemErrorClient_PublishArrived_Main Then
                m_SystemErrorClient_PublishArrived_Main = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Client Publish Arrived Main", 1, "Shutdown", False, False, "")
            End If
            If m_SystemErrorChannel01 Then
                m_SystemErrorChannel01 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Channel - 001", 1, "Shutdown", False, False, "")
            End If
            ' Per-item errors are closed with one log entry per key, and the key is also passed as
            ' the last argument. The list is emptied afterward.
            If m_SystemErrorItem01List.Count > 0 Then
                For Each ky In m_SystemErrorItem01List.Keys
                    FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Item - 001", 1, ky & ": Shutdown", False, True, ky)
                Next
                m_SystemErrorItem01List.Clear()
            End If
            If m_SystemErrorClientConnectedList.Count > 0 Then
                For Each ky In m_SystemErrorClientConnectedList.Keys
                    FENREVELLogs.LogSystemError(0, False, "MQTT", "Client", m_Name & " " & ky, 1, "Shutdown", False, False, "")
                Next
                m_SystemErrorClientConnectedList.Clear()
            End If
        Catch
        End Try
        ' Set after cleanup, so from here on HostAndClientID returns "Shutdown".
        m_HasBeenShutdown = True
        ' check if any other channels have this same clientID and thus will crash
        FENREVELDrivers.m_DriverInterfacesRuntimeAll.CheckForDuplicateMQTTClientIDs()
    End Sub

    Private Sub IDriverChannel_Shutdown() Implements IDriverChannel.Shutdown
        'used in the IDriverChannel Interface
        Shutdown()
    End Sub

    ''' <summary>
    ''' The parent driver interface is told of the lost connection only if the client was connected,
    ''' so repeated calls report it once. Replacing the queue discards every write still waiting to
    ''' be sent.
    ''' </summary>
    Private Sub Disconnect()
        m_OnlineTimestampSet = False
        If m_ClientConnected Then
            UpdateCommState(False)
            m_ParentDriverInterfaceRuntime.ConnectionLost()
        End If
        m_ClientConnected = False
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue = New ConcurrentQueue(Of Object)
        End SyncLock

        Try
            If Not m_client Is Nothing Then
                ' StopAsync is not awaited, so Dispose follows at once; any exception from either
                ' call is caught and ignored.
                m_client.StopAsync(False)
                m_client.Dispose()
                m_client = Nothing
            End If
        Catch ex As Exception

        End Try
        ' This entry is logged on every call, even when no client existed.
        FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Client Disconnect - 001", 1, "MQTT Client", False, False, "")

        If FENREVELLogs.m_LogTransactionsMQTT Then
            FENREVELLogs.LogCustomString("Driver-" & m_Name, "Disconnect")
        End If
    End Sub


    ''' <summary>
    ''' Event handler for the managed client connecting: it marks the channel connected and closes
    ''' communication errors 003, 005 and 006 with a connected message. It is the counterpart of
    ''' SynchronizingSubscriptionsFailed, which raises 006.
    ''' </summary>
    Private Function Client_Connected(e As MqttClientConnectedEventArgs) As Task
        m_ClientConnected = True
        UpdateCommState(True)
        If m_SystemErrorMQTTComm03 Then
            m_SystemErrorMQTTComm03 = False
            FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 003", 3, "MQTT Client Connected", False, False, "")
        End If
        If m_SystemErrorMQTTComm05 Then
            m_SystemErrorMQTTComm05 = False
            FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 005", 3, "MQTT Client Connected", False, False, "")
        End If
        If m_SystemErrorMQTTComm06 Then
            m_SystemErrorMQTTComm06 = False
            FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 006", 3, "MQTT Client Connected", False, False, "")
        End If

        If FENREVELLogs.m_LogTransactionsMQTT Then
            FENREVELLogs.LogCustomString("Driver-" & m_Name, "Client Connected Event")
        End If

        ' The flag is cleared before the setup is called, so the setup runs once per time the flag
        ' is set, not on every reconnect.
        If RunSetupTagDelegatesInGroupAsync Then
            RunSetupTagDelegatesInGroupAsync = False
            SetupTagDelegatesInGroupAsync()

        End If


        ' We dont need to remove NOT null handler because on Disconnect, the m_client is destroyed
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Because of the m_SystemErrorMQTTComm06 flag, only the first failure is logged; later
    ''' failures are ignored until Client_Connected or Shutdown clears the flag.
    ''' </summary>
    Private Function SynchronizingSubscriptionsFailed(e As ManagedProcessFailedEventArgs) As Task
        ' Note: No event sent if there is no network or the IP address is bad - just silence
        If Not m_SystemErrorMQTTComm06 Then
            Dim msg = "MQTT Client Subscription Failed"
            ' e, its Exception and the message text are each checked, so the base message is used
            ' alone whenever no detail is available.
            If Not e Is Nothing Then
                If Not e.Exception Is Nothing Then
                    If e.Exception.Message <> "" Then
                        msg = msg & ": Exception: " & e.Exception.Message
                    End If
                End If
            End If
            m_SystemErrorMQTTComm06 = True
            FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Communications - 006", 3, msg, False, False, "", New StackFrame(0, True))
            If FENREVELLogs.m_LogTransactionsMQTT Then
                FENREVELLogs.LogCustomString("Driver-" & m_Name, "Connection Failed")
            End If
        End If

        Return Task.CompletedTask
    End Function


End Class
