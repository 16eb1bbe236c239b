' Carries alarm records from the program to polling alarm-log subscribers, and saves or loads the
' AlarmDBs configuration file. UpdateAlarmLogData queues a copy of each alarm in
' alarmLogDataQueue. ProcessAlarmLogValues, run from the program loop, hands each queued alarm to
' every ClassAlarmLogHostData in colAlarmLogHostData. Packets passed to BroadcastAlarmLogData go
' onto the queueSyncMessages of a ClassAlarmLogSendThread in m_colAlarmLogThreadInstanceGUIDs, and
' SyncGetAlarmLogData drains that queue for the poller. Both collections are keyed by instance
' GUID concatenated with logging group; locks are taken queue-before-host-data and
' thread-collection-before-message-queue. Configuration save and load run either on the caller's
' thread or through m_AlarmDBConfigQueue, with the caller polling m_AlarmDBConfigResponses.
Imports System.Collections.Concurrent
Imports System.Diagnostics.Metrics
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Threading
Imports AutomatedSolutions.ASCommStd
Imports CIPLibrary
Imports Microsoft.Azure.Devices
Imports Microsoft.Azure.Devices.Client
Imports Microsoft.VisualBasic.CompilerServices
Imports MQTTnet
Imports MQTTnet.Protocol
Imports Newtonsoft.Json
Imports OAS_ControlLogixDriver
Imports BrateRa
Imports ProtoBuf
Imports SparkplugBLibrary
Imports ToolboxVB

Partial Friend Class OASAlarmLog

    ''' <summary>
    ''' Handles a subscriber's refresh. It makes sure a send-thread entry exists for the key, marks
    ''' it connected and empties its backlog. It then reads the user's alarm filters and registers
    ''' or updates the host data through RefreshAlarmLog. Each way out except an exception records
    ''' an outcome tag on the AlarmLogRefreshes counter.
    ''' </summary>
    Private Shared Sub localSyncRefreshAlarmLogDataWithUser(SecUserName As String, SecPasswordEncrypted As String, NetworkNode_OPCSystemsInstanceGUID As String, LoggingGroup As String, Version As Integer, UseProtobuf As Boolean, localMasterOverride As Boolean)
        Try
            ' Until the startup delay counter reaches its target the refresh is refused with
            ' outcome "start-delay", and no entries are created for the key. SyncGetAlarmLogData
            ' then returns nothing for that subscriber.
            If OASRuntime.StartDelayCount < OASRuntime.StartDelayTarget Then
                AlarmLogRefreshes.Add(1, New KeyValuePair(Of String, Object)("outcome", "start-delay"))
                Exit Sub
            End If

            ' The key is the plain concatenation of GUID and group with no separator, e.g. "abc" &
            ' "G1" gives "abcG1". RefreshAlarmLog, SyncGetAlarmLogData and
            ' RemoveAlarmLogBroadcasts build the same string.
            SyncLock (m_colAlarmLogThreadInstanceGUIDs)
                Dim localAlarmLogSendThread As ClassAlarmLogSendThread = Nothing
                If (m_colAlarmLogThreadInstanceGUIDs.ContainsKey(NetworkNode_OPCSystemsInstanceGUID & LoggingGroup)) Then
                    localAlarmLogSendThread = m_colAlarmLogThreadInstanceGUIDs(NetworkNode_OPCSystemsInstanceGUID & LoggingGroup)
                End If
                If localAlarmLogSendThread Is Nothing Then
                    localAlarmLogSendThread = New ClassAlarmLogSendThread()
                    m_colAlarmLogThreadInstanceGUIDs.Add(NetworkNode_OPCSystemsInstanceGUID & LoggingGroup, localAlarmLogSendThread)
                End If

                If (localAlarmLogSendThread IsNot Nothing) Then
                    ' SyncConnection must be True before SafeInvokeAlarmLogDataEvent will queue
                    ' packets or SyncGetAlarmLogData will drain them. Clearing the queue discards
                    ' packets left from before this refresh. The queue lock is nested inside the
                    ' collection lock, the same order the other methods use.
                    localAlarmLogSendThread.SyncConnection = True
                    SyncLock (localAlarmLogSendThread.queueSyncMessages)
                        localAlarmLogSendThread.queueSyncMessages.Clear()
                    End SyncLock
                End If
            End SyncLock
            'Find Security Settings for this User
            Dim EnableAll = False
            Dim AlarmRealTimeGroupsDisableAll As Boolean = False
            Dim AlarmRealTimeGroupsIncludeList() As String = Nothing
            Dim AlarmRealTimeGroupsDisableList() As String = Nothing
            Dim AlarmRealTimeMinPriority As Integer = 0
            Dim AlarmRealTimeMaxPriority As Integer = 0
            Dim version1Request As Integer
            ' With the master override, or when SecurityEnableAll is set, no user lookup happens.
            ' EnableAll stays False and the priority and group filters keep their zero or Nothing
            ' defaults.
            If localMasterOverride = False Then
                If ModuleCommon.SecurityEnableAll = False Then
                    ' Any exception from the security lookup is swallowed, and the refresh goes on
                    ' with whatever filter values were set before the failure.
                    Try
                        Dim localSecUser As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                        ' A missing security group ends the refresh before host data is created.
                        ' The send-thread entry made above stays in place with an empty queue.
                        If localSecUser Is Nothing Then
                            AlarmLogRefreshes.Add(1, New KeyValuePair(Of String, Object)("outcome", "no-security-group"))
                            Exit Sub
                        End If
                        ' The flag is True when the user's group lacks EnableAll or the security
                        ' module is not ready. Only then are the group's priority range and group
                        ' lists copied. The flag reaches RefreshAlarmLog as localCheckForSecurity.
                        EnableAll = (localSecUser.EnableAll = False) Or (OASSecurity.Securities.Ready() = False)
                        If EnableAll Then
                            AlarmRealTimeGroupsDisableAll = localSecUser.AlarmRealTimeGroupsDisableAll
                            AlarmRealTimeGroupsIncludeList = localSecUser.AlarmRealTimeGroupsIncludeList
                            AlarmRealTimeGroupsDisableList = localSecUser.AlarmRealTimeGroupsDisableList
                            AlarmRealTimeMinPriority = localSecUser.AlarmRealTimeMinPriority
                            AlarmRealTimeMaxPriority = localSecUser.AlarmRealTimeMaxPriority
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
            ' Versions 5 and higher pass through unchanged, and anything lower is requested as 2.
            ' For example, Version 1, 3 or 4 gives 2, and Version 6 gives 6.
            If Version >= 5 Then
                version1Request = Version
            Else
                version1Request = 2
            End If
            RefreshAlarmLog(NetworkNode_OPCSystemsInstanceGUID, LoggingGroup, version1Request, EnableAll, AlarmRealTimeMinPriority, AlarmRealTimeMaxPriority, AlarmRealTimeGroupsDisableAll, AlarmRealTimeGroupsIncludeList, AlarmRealTimeGroupsDisableList, UseProtobuf)
            AlarmLogRefreshes.Add(1, New KeyValuePair(Of String, Object)("outcome", "ok"))
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncRefreshAlarmLogDataWithUser: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The first refresh for a key creates the host data with every argument, including
    ''' VersionNumber. Later refreshes only call SetNewSecuritySettings, so a different
    ''' VersionNumber on a later call is not applied to the existing entry.
    ''' </summary>
    Private Shared Sub RefreshAlarmLog(NetworkNode_OPCSystemsInstanceGUID As String, LoggingGroup As String, VersionNumber As Integer, localCheckForSecurity As Boolean, localMinPriority As Integer, localMaxPriority As Integer, localGroupsDisableAll As Boolean, localGroupsIncludeList() As String, localGroupsDisableList() As String, UseProtobuf As Boolean)
        Try
            Dim localHostKey As String = NetworkNode_OPCSystemsInstanceGUID & LoggingGroup
            SyncLock (colAlarmLogHostData)
                Dim localAlarmLogHostData As ClassAlarmLogHostData = Nothing
                If colAlarmLogHostData.ContainsKey(localHostKey) Then localAlarmLogHostData = colAlarmLogHostData(localHostKey)
                If localAlarmLogHostData Is Nothing Then
                    localAlarmLogHostData = New ClassAlarmLogHostData(NetworkNode_OPCSystemsInstanceGUID, LoggingGroup, VersionNumber, localCheckForSecurity, localMinPriority, localMaxPriority, localGroupsDisableAll, localGroupsIncludeList, localGroupsDisableList, UseProtobuf)
                    colAlarmLogHostData.Add(localHostKey, localAlarmLogHostData)
                Else
                    localAlarmLogHostData.SetNewSecuritySettings(localCheckForSecurity, localMinPriority, localMaxPriority, localGroupsDisableAll, localGroupsIncludeList, localGroupsDisableList, UseProtobuf)
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: RefreshAlarmLog: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the producer side for each alarm change. The work stays cheap here: one enqueue
    ''' under the queue lock. Distribution to the host data is left to ProcessAlarmLogValues.
    ''' </summary>
    Friend Shared Sub UpdateAlarmLogData(localAlarm As ClassAlarm)
        Try
            'Test to Delete 08/26/2019
            If localAlarm.Text = "DELETEALARM" Then
                Exit Sub
            End If

            ' With no registered host data nothing is queued. Alarms raised while no subscriber is
            ' registered are not replayed when one appears later.
            If colAlarmLogHostData.Count = 0 Then Exit Sub
            ' A separate ClassAlarm is built from the field values as they are now and queued,
            ' rather than the caller's own instance.
            Dim newAlarm As New ClassAlarm(localAlarm.AlarmID, localAlarm.AlarmType, localAlarm.Group, localAlarm.Priority, localAlarm.Text, localAlarm.Units,
                                      localAlarm.Active, localAlarm.AlarmValue, localAlarm.AlarmDateTime, localAlarm.TimeDelay, localAlarm.Acked, localAlarm.ClearedValue, localAlarm.ClearedDateTime,
                                      localAlarm.AckedDateTime, localAlarm.AckedUser, localAlarm.AdditionalAlarmLogDataInteger01, localAlarm.AdditionalAlarmLogDataInteger02, localAlarm.AdditionalAlarmLogDataInteger03,
                                      localAlarm.AdditionalAlarmLogDataInteger04, localAlarm.AdditionalAlarmLogDataInteger05, localAlarm.AdditionalAlarmLogDataInteger06, localAlarm.AdditionalAlarmLogDataInteger07,
                                      localAlarm.AdditionalAlarmLogDataInteger08, localAlarm.TagName, localAlarm.TagReference, localAlarm.TagParameter, localAlarm.AlarmLimit, localAlarm.Document, localAlarm.Comment,
                                      localAlarm.TimeOffset)
            SyncLock (alarmLogDataQueue)
                alarmLogDataQueue.Enqueue(newAlarm)
            End SyncLock
            AlarmLogAlarmsQueued.Add(1)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: UpdateAlarmLogData: Main Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Drains the subscriber's message queue into one reply. In protobuf mode the reply is the
    ''' serialized bytes of a master packet holding every dequeued Alarm_Log_Packet. Otherwise it is
    ''' an object array of 1, the delivered count, and then each queued logData array. For example,
    ''' three queued arrays give {1, 3, a, b, c}. With no entry or SyncConnection False the object
    ''' array is empty, or the protobuf master packet has no alarm packets.
    ''' </summary>
    Friend Shared Function SyncGetAlarmLogData(NetworkNode_OPCSystemsInstanceGUID As String, LoggingGroup As String, UseProtobuf As Boolean) As Object
        Dim localSendThread As ClassAlarmLogSendThread = Nothing
        Try
            Dim localCollection As New List(Of Object)
            Dim localPacketsDelivered As Integer = 0
            Dim localData() As Object
            'New Variables
            Dim localLogMasterPacket As New BrilaRel.Alarm_Log_Master_Packet
            ' The master packet version is set to 1 whatever version the subscriber refreshed
            ' with.
            localLogMasterPacket.Version = 1
            Dim localLogPacketList As New List(Of BrilaRel.Alarm_Log_Packet)

            Dim localHostKey As String = NetworkNode_OPCSystemsInstanceGUID & LoggingGroup
            ' The first pass swallows its own exceptions. The second pass below then retries under
            ' a fresh lock, so a failure midway still returns the packets dequeued so far plus any
            ' that remain.
            Try
                SyncLock (m_colAlarmLogThreadInstanceGUIDs)
                    If m_colAlarmLogThreadInstanceGUIDs.ContainsKey(localHostKey) Then localSendThread = DirectCast(m_colAlarmLogThreadInstanceGUIDs(localHostKey), ClassAlarmLogSendThread)
                    If localSendThread IsNot Nothing Then
                        If localSendThread.SyncConnection Then
                            If Not UseProtobuf Then
                                ' The two header slots go in first; the second holds 0 as a
                                ' placeholder until the count is written back before returning.
                                localCollection.Add(1)
                                localCollection.Add(localPacketsDelivered)
                            End If
                            SyncLock (localSendThread.queueSyncMessages)
                                ' Loops until the queue reports empty, so packets enqueued while
                                ' it runs are also taken, since producers need the same queue lock
                                ' to add.
                                Do While localSendThread.queueSyncMessages.Count > 0
                                    If UseProtobuf Then
                                        Dim localOBJ As Object
                                        localSendThread.queueSyncMessages.TryDequeue(localOBJ)
                                        localLogPacketList.Add(localOBJ)
                                    Else
                                        Dim localOBJ As Object = Nothing
                                        localSendThread.queueSyncMessages.TryDequeue(localOBJ)
                                        localData = localOBJ
                                        localCollection.Add(localData)
                                    End If
                                    localPacketsDelivered += 1
                                Loop
                            End SyncLock
                        End If
                    End If
                End SyncLock
            Catch ex As Exception

            End Try
            SyncLock (m_colAlarmLogThreadInstanceGUIDs)
                If m_colAlarmLogThreadInstanceGUIDs.ContainsKey(localHostKey) Then localSendThread = m_colAlarmLogThreadInstanceGUIDs(localHostKey)
                If localSendThread IsNot Nothing Then
                    Try
                        If localSendThread.SyncConnection Then
                            ' The header is added here only if the first pass never added it, so
                            ' the non-protobuf reply starts with exactly one header pair. In
                            ' protobuf mode the collection stays empty.
                            If localCollection.Count < 1 Then
                                'Always include the Packeting Capability in the first two Elements
                                If Not UseProtobuf Then
                                    localCollection.Add(1)
                                    localCollection.Add(localPacketsDelivered)
                                End If
                            End If
                            SyncLock (localSendThread.queueSyncMessages)
                                Do While localSendThread.queueSyncMessages.Count > 0
                                    If UseProtobuf Then
                                        Dim localOBJ As Object
                                        localSendThread.queueSyncMessages.TryDequeue(localOBJ)
                                        localLogPacketList.Add(localOBJ)
                                    Else
                                        Dim localOBJ As Object = Nothing
                                        localSendThread.queueSyncMessages.TryDequeue(localOBJ)
                                        localData = localOBJ
                                        localCollection.Add(localData)
                                    End If
                                    localPacketsDelivered += 1
                                Loop
                            End SyncLock
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End SyncLock

            ' The metric adds the packets from both passes.
            AlarmLogPacketsPolled.Add(localPacketsDelivered)

            If UseProtobuf Then
                localLogMasterPacket.Alarm_Packets = localLogPacketList.ToArray
                Dim localMemStream As New System.IO.MemoryStream
                Serializer.Serialize(Of BrilaRel.Alarm_Log_Master_Packet)(localMemStream, localLogMasterPacket)
                Return localMemStream.ToArray
            Else
                ' An empty collection gets no count written back, so an unconnected subscriber
                ' receives a zero-length array.
                If localCollection.Count > 1 Then
                    localCollection(1) = localPacketsDelivered                                          'Update this Value (Update the Number of Data Packets Actually Delivered (May be different than Collected)
                End If
                Return localCollection.ToArray
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SyncGetAlarmLogData: Main Exception: " & ex.Message)
            Return Nothing
        End Try
    End Function
    'This is called from the Program Loop
    Friend Shared Sub ProcessAlarmLogValues()
        Try
            ' Both locks are held for the whole drain, in the order queue then host data. Each
            ' alarm goes to every host data entry in dequeue order, and UpdateAlarmLogData and
            ' RefreshAlarmLog wait until the queue is empty.
            SyncLock (alarmLogDataQueue)
                SyncLock (colAlarmLogHostData)
                    Do While alarmLogDataQueue.Count > 0
                        Dim newData As Object = Nothing
                        alarmLogDataQueue.TryDequeue(newData)
                        ' Only ClassAlarm instances are enqueued, by UpdateAlarmLogData, so the
                        ' cast matches what the queue holds.
                        Dim newAlarm As ClassAlarm = newData
                        For Each localHostData As ClassAlarmLogHostData In colAlarmLogHostData.Values
                            If localHostData IsNot Nothing Then
                                localHostData.UpdateValue(newAlarm)
                            End If
                        Next
                    Loop
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: ProcessAlarmLogValues: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' GUIDToRemove is looked up directly, so the caller must pass the combined GUID-plus-group
    ''' key. The host data and the send-thread entry are removed independently, and the counter only
    ''' counts host data removals.
    ''' </summary>
    Friend Shared Sub RemoveAlarmLogBroadcasts(GUIDToRemove As String, RefreshConnections As Boolean)
        Try
            SyncLock (colAlarmLogHostData)
                If colAlarmLogHostData.ContainsKey(GUIDToRemove) Then
                    CountOfRemoveAlarmLogBroadcasts += 1
                    colAlarmLogHostData.Remove(GUIDToRemove)
                End If
            End SyncLock
            SyncLock (m_colAlarmLogThreadInstanceGUIDs)
                If m_colAlarmLogThreadInstanceGUIDs.ContainsKey(GUIDToRemove) Then
                    m_colAlarmLogThreadInstanceGUIDs.Remove(GUIDToRemove)
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RemoveAlarmLogBroadcasts: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Public entry point for producers; all the logic is in SafeInvokeAlarmLogDataEvent.
    ''' </summary>
    Friend Shared Function BroadcastAlarmLogData(logData() As Object, localAlarm_Log_Packet As BrilaRel.Alarm_Log_Packet, UseProtobuf As Boolean) As Boolean
        Return SafeInvokeAlarmLogDataEvent(logData, localAlarm_Log_Packet, UseProtobuf)
    End Function

    ''' <summary>
    ''' Returns True when a connected subscriber was found for the packet, including when that
    ''' subscriber is dropped for overflow. It also returns True for a non-protobuf array shorter
    ''' than five elements, so the caller treats it as handled. It returns False when no entry
    ''' exists, SyncConnection is False, or an unexpected error occurs.
    ''' </summary>
    Private Shared Function SafeInvokeAlarmLogDataEvent(logData() As Object, localAlarm_Log_Packet As BrilaRel.Alarm_Log_Packet, UseProtobuf As Boolean) As Boolean
        Try
            Dim localDeliveryCheck As Boolean = False
            Dim MinArraySize As Integer = 5
            Dim InstanceGUID As String
            CountOfSafeInvokeAlarmLogDataEvent += 1
            If UseProtobuf Then
                InstanceGUID = localAlarm_Log_Packet.InstanceGUID
            Else
                ' Non-protobuf arrays must hold at least five elements; element 3 carries the
                ' subscriber key used for the lookup.
                If logData.GetLength(0) < MinArraySize Then
                    'Error in Code or Corrupted Data
                    Return True
                End If
                InstanceGUID = logData(3)
            End If
            SyncLock (m_colAlarmLogThreadInstanceGUIDs)
                Dim localAlarmLogSendThread As ClassAlarmLogSendThread = Nothing
                If (m_colAlarmLogThreadInstanceGUIDs.ContainsKey(InstanceGUID)) Then
                    localAlarmLogSendThread = m_colAlarmLogThreadInstanceGUIDs(InstanceGUID)
                End If

                If (localAlarmLogSendThread IsNot Nothing) Then
                    Try
                        If localAlarmLogSendThread.SyncConnection Then
                            SyncLock (localAlarmLogSendThread.queueSyncMessages)
                                ' Backpressure check. A queue holding more than
                                ' MaximumAlarmLoggingRecords removes the subscriber's entry
                                ' instead of adding the packet. With a maximum of 1000, the packet
                                ' arriving at 1000 queued is still added (making 1001), and the
                                ' next one drops the subscriber. The subscriber receives nothing
                                ' more until a refresh creates a new entry; its host data stays
                                ' registered.
                                If localAlarmLogSendThread.queueSyncMessages.Count > ModuleCommon.MaximumAlarmLoggingRecords Then
                                    Try
                                        m_colAlarmLogThreadInstanceGUIDs.Remove(InstanceGUID)
                                    Catch ex As Exception

                                    End Try
                                    AlarmLogSubscribersDropped.Add(1)
                                Else
                                    If UseProtobuf Then
                                        localAlarmLogSendThread.queueSyncMessages.Enqueue(localAlarm_Log_Packet)
                                    Else
                                        localAlarmLogSendThread.queueSyncMessages.Enqueue(logData)
                                    End If
                                    AlarmLogPacketsDelivered.Add(1)
                                End If
                            End SyncLock
                            ' Set whenever the subscriber was connected, whether the packet was
                            ' queued or the subscriber was dropped.
                            localDeliveryCheck = True
                        End If
                    Catch ex As Exception
                        ' Any failure while queuing also removes the subscriber, and errors from
                        ' that removal are ignored.
                        Try
                            m_colAlarmLogThreadInstanceGUIDs.Remove(InstanceGUID)
                        Catch ex2 As Exception

                        End Try
                    End Try
                End If
            End SyncLock
            Return localDeliveryCheck
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SafeInvokeAlarmLogDataEvent: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a two-element {"Error", message} array on any refusal or failure; otherwise it
    ''' returns whatever localSaveAlarmDBConfiguration returns. The path is normalized first, then
    ''' the user is checked. The save is refused if SetConfigFilePath would change the normalized
    ''' path.
    ''' </summary>
    Friend Shared Function SecureSaveAlarmDBConfiguration(SecUserName As String, SecPasswordEncrypted As String, ConfigurationFilePath As String, CallDirectly As Boolean) As String()
        Dim localStringArray(1) As String
        Dim localFilePath As String
        Try
            If ConfigurationFilePath = "" Then
                localStringArray(0) = "Error"
                localStringArray(1) = "Cannot Save Alarm Logging Configuration, File Name is Blank"
                Return localStringArray
            End If
            If ConfigurationFilePath = "ConfigFiles" Then
                localStringArray(0) = "Error"
                localStringArray(1) = "Cannot Save Alarm Logging Configuration, File Name is not specified"
                Return localStringArray
            End If
            'New Code to Handle UNC Paths and Paths specified with Base Directory
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ' Twelve characters is the length of the "ConfigFiles\" or "ConfigFiles/" prefix.
                ' For example, "ConfigFiles/Plant1.AlarmLog" becomes configFilesDir, a separator,
                ' then "Plant1.AlarmLog".
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            'This would only be with an absolute local path and the primary service partition letter
            'Needs to handle a remote system with a UNC path and Not a Partition Letter
            If ConfigurationFilePath.StartsWith("\") Then
                If Not ConfigurationFilePath.StartsWith("\\") Then
                    ' A single leading backslash is replaced by the base directory, e.g.
                    ' "\Data\a.AlarmLog" becomes baseDir & "Data\a.AlarmLog". A double backslash
                    ' (UNC path) is left as given.
                    ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If

            ' The normalized path is kept before SetConfigFilePath runs, so the comparison below
            ' can detect any rewrite.
            localFilePath = ConfigurationFilePath

            ConfigurationFilePath = OASConvert.SetConfigFilePath(ConfigurationFilePath, ".AlarmLog")

            Dim localErrorText As String = ""

            'Validate Security Access
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveAlarmLoggingConfiguration", localErrorText, False) = False Then
                localStringArray(0) = "Error"
                localStringArray(1) = "Invalid Security Access for Saving Alarm Logging Configuration" & vbCrLf & vbCrLf & localErrorText
                Return localStringArray
            End If

            ' The comparison ignores case. Any difference between the caller's normalized path and
            ' the path from SetConfigFilePath refuses the save rather than silently writing
            ' elsewhere.
            If localFilePath.ToLower <> ConfigurationFilePath.ToLower Then
                localStringArray(0) = "Error"
                localStringArray(1) = "File must be saved to " & OASSystem.configFilesDir & " directory with file extension .AlarmLog"
                Return localStringArray
            End If
            Return localSaveAlarmDBConfiguration(ConfigurationFilePath, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSaveAlarmDBConfiguration: Main Exception: " & ex.Message)
            localStringArray(0) = "Error"
            localStringArray(1) = "Error Saving Alarm Logging Configuration"
            Return localStringArray
        End Try
    End Function
    ''' <summary>
    ''' Runs the save on the caller's thread when CallDirectly is set or the runtime is stopped.
    ''' Otherwise it queues a request tagged with a new GUID and checks every 50 ms for a response
    ''' with that id. It then removes the response and returns its Value. The wait loop has no time
    ''' limit, so the caller blocks until a matching response is stored.
    ''' </summary>
    Private Shared Function localSaveAlarmDBConfiguration(ConfigurationFilePath As String, CallDirectly As Boolean) As String()
        Dim localStringArray(1) As String

        Try
            If CallDirectly = True Or OASRuntime.m_Stopped Then
                Return localSaveAlarmDBConfigurationProcess(ConfigurationFilePath)
            Else
                Dim NameAndObjectID As String = Guid.NewGuid().ToString
                SyncLock (m_AlarmDBConfigQueue)
                    ' The request carries the operation name, the path and the id that the
                    ' response is looked up by.
                    m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSaveAlarmDBConfiguration", ConfigurationFilePath, NameAndObjectID))
                End SyncLock
                Do
                    Thread.Sleep(50)
                Loop While m_AlarmDBConfigResponses.ContainsKey(NameAndObjectID) = False
                Dim localReturnValue As ClassNameAndObject = m_AlarmDBConfigResponses(NameAndObjectID)
                m_AlarmDBConfigResponses.Remove(NameAndObjectID)
                Return localReturnValue.Value
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSaveAlarmDBConfiguration: Main Exception: " & ex.Message)
            Return {"Error", "Error saving alarm logging configuration"}
        End Try
    End Function
    ''' <summary>
    ''' Writes the whole AlarmDBs object with BinaryFormatter and TypeOnlyBinder.Default.
    ''' FileMode.Create replaces any existing file of that name. Success returns a one-element
    ''' {"Success"} array and errors return two elements, so callers should test element 0 rather
    ''' than the length.
    ''' </summary>
    Private Shared Function localSaveAlarmDBConfigurationProcess(ConfigurationFilePath As String) As String()
        Dim localStringArray(1) As String
        Try
            Try
                Using file As New FileStream(ConfigurationFilePath, FileMode.Create)
                Dim bin As New BinaryFormatter() With {
                .Binder = TypeOnlyBinder.Default
            }
                bin.Serialize(file, AlarmDBs)
                file.Close()
                ' The last-used path is recorded only after serialization finished without
                ' throwing.
                m_LastUsedAlarmDBConfigurationFilePath = ConfigurationFilePath
                End Using

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("SaveAlarmDBConfiguration: Exception: " & ex.Message)
                localStringArray(0) = "Error"
                localStringArray(1) = "Error Saving Alarm Logging Configuration"
                Return localStringArray
            End Try
            localStringArray = New String(0) {}
            localStringArray(0) = "Success"
            Return localStringArray
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSaveAlarmDBConfiguration: Main Exception")
            localStringArray = New String(1) {}
            localStringArray(0) = "Error"
            localStringArray(1) = "Error saving alarm logging configuration"
            Return localStringArray
        End Try
    End Function

    ''' <summary>
    ''' The master override skips the user check here. In localLoadAlarmDBConfiguration it also
    ''' skips the ConfigFiles directory restriction, so internal callers can load from any path.
    ''' </summary>
    Friend Shared Function SecureLoadAlarmDBConfiguration(SecUserName As String, SecPasswordEncrypted As String, ConfigurationFilePath As String, CallDirectly As Boolean, localMasterOverride As Boolean) As String()
        Dim localStringArray(1) As String
        Try
            Dim localErrorText As String = ""
            'Validate Security Access
            If localMasterOverride = False Then
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadAlarmLoggingConfiguration", localErrorText, False) = False Then
                    localStringArray(0) = "Error"
                    localStringArray(1) = "Invalid Security Access for Loading Alarm Logging Configuration" & vbCrLf & vbCrLf & localErrorText
                    Return localStringArray
                End If
            End If
            Return localLoadAlarmDBConfiguration(ConfigurationFilePath, CallDirectly, localMasterOverride)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureLoadAlarmDBConfiguration: Main Exception: " & ex.Message)
            localStringArray(0) = "Error"
            localStringArray(1) = "Error Loading Alarm Logging Configuration"
            Return localStringArray
        End Try
    End Function
    ''' <summary>
    ''' Normalizes the path as the save does, with two more steps: a name without a directory
    ''' separator goes under configFilesDir, and ".AlarmLog" is appended unless it is already there,
    ''' ignoring case. For example, "Plant1" becomes configFilesDir &amp; separator &amp;
    ''' "Plant1.AlarmLog". It then dispatches directly or through the request queue, like the save.
    ''' </summary>
    Private Shared Function localLoadAlarmDBConfiguration(ConfigurationFilePath As String, CallDirectly As Boolean, localMasterOverride As Boolean) As String()
        Dim localStringArray(1) As String
        Try
            If ConfigurationFilePath = "" Then
                localStringArray(0) = "Error"
                localStringArray(1) = "Cannot Load Alarm Logging Configuration, File Name is Blank"
                Return localStringArray
            End If
            If ConfigurationFilePath = "ConfigFiles" Then
                localStringArray(0) = "Error"
                localStringArray(1) = "Cannot Load Alarm Logging Configuration, File Name is not specified"
                Return localStringArray
            End If
            'New Code to Handle UNC Paths and Paths specified with Base Directory
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            'This would only be with an absolute local path and the primary service partition letter
            'Needs to handle a remote system with a UNC path and Not a Partition Letter
            If ConfigurationFilePath.StartsWith("\") Then
                If Not ConfigurationFilePath.StartsWith("\\") Then
                    ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If
            ' Only the platform's DirectorySeparatorChar is tested, so a name already containing
            ' that separator is treated as carrying its own directory.
            If ConfigurationFilePath.LastIndexOf(Path.DirectorySeparatorChar) < 0 Then ConfigurationFilePath = OASSystem.configFilesDir & Path.DirectorySeparatorChar & ConfigurationFilePath

            If ConfigurationFilePath.ToLower.EndsWith(".alarmlog") = False Then ConfigurationFilePath &= ".AlarmLog"
            ' As a save, a load asked by a user reads only a file of the ConfigFiles directory.
            If Not localMasterOverride AndAlso ConfigurationFilePath.ToLower <> OASConvert.SetConfigFilePath(ConfigurationFilePath, ".AlarmLog").ToLower Then
                localStringArray(0) = "Error"
                localStringArray(1) = "File must be loaded from " & OASSystem.configFilesDir & " directory with file extension .AlarmLog"
                Return localStringArray
            End If

            ' The dispatch and the unbounded 50 ms polling wait are the same as in
            ' localSaveAlarmDBConfiguration, with the load operation name.
            If CallDirectly = True Or OASRuntime.m_Stopped Then
                Return localLoadAlarmDBConfigurationProcess(ConfigurationFilePath)
            Else
                Dim NameAndObjectID As String = Guid.NewGuid().ToString
                SyncLock (m_AlarmDBConfigQueue)
                    m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localLoadAlarmDBConfiguration", ConfigurationFilePath, NameAndObjectID))
                End SyncLock
                Do
                    Thread.Sleep(50)
                Loop While m_AlarmDBConfigResponses.ContainsKey(NameAndObjectID) = False
                Dim localReturnValue As ClassNameAndObject = m_AlarmDBConfigResponses(NameAndObjectID)
                m_AlarmDBConfigResponses.Remove(NameAndObjectID)
                Return localReturnValue.Value
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localLoadAlarmDBConfiguration: Main Exception: " & ex.Message)
            localStringArray = New String(1) {}
            localStringArray(0) = "Error"
            localStringArray(1) = "Error loading alarm logging configuration"
            Return localStringArray
        End Try
    End Function
    ''' <summary>
    ''' Deserializes a new ClassAlarmDBs and swaps it in for OASAlarmLog.AlarmDBs. If
    ''' deserialization throws, the current configuration is left untouched and an error is
    ''' returned.
    ''' </summary>
    Private Shared Function localLoadAlarmDBConfigurationProcess(ConfigurationFilePath As String) As String()
        Dim localStringArray(1) As String
        Try
            Try
                Using file As New FileStream(ConfigurationFilePath, FileMode.Open, FileAccess.Read)
                Dim bin As New BinaryFormatter() With {
                .Binder = TypeOnlyBinder.Default
            }
                Dim localAlarmDBs As ClassAlarmDBs = bin.Deserialize(file)
                Dim RetiredAlarmDBs As ClassAlarmDBs = OASAlarmLog.AlarmDBs
                ' The outgoing configuration's network nodes are retired before the new object
                ' replaces it.
                If RetiredAlarmDBs IsNot Nothing Then RetiredAlarmDBs.RetireNetworkNodes()
                OASAlarmLog.AlarmDBs = localAlarmDBs
                ' A newly loaded object takes its runtime-active flag from the current runtime
                ' state, not from the file.
                OASAlarmLog.AlarmDBs.OPCSystemsRuntimeActive = OASRuntime.m_InRuntime
                ' The stream is closed before the optional re-save below, which opens the same
                ' path with FileMode.Create.
                file.Close()
                m_LastUsedAlarmDBConfigurationFilePath = ConfigurationFilePath
                ' When defaults older than provider numbering 22 are being loaded and the file was
                ' flagged as using the old numbers, it is rewritten in place at once. The save's
                ' result array is ignored, so a failed rewrite does not fail the load.
                If ProviderNumbersBefore22.LoadingDefaultsFromBefore22 = True Then
                    If localAlarmDBs.LoadedWithProviderNumbersBefore22 Then
                        localSaveAlarmDBConfigurationProcess(ConfigurationFilePath)
                    End If
                End If
                End Using

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("LoadAlarmDBConfiguration: Exception")
                localStringArray(0) = "Error"
                localStringArray(1) = "Error Loading Alarm Logging Configuration"
                Return localStringArray
            End Try
            ' Success is a one-element array, matching the save's success reply.
            localStringArray = New String(0) {}
            localStringArray(0) = "Success"
            Return localStringArray
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localLoadAlarmDBConfiguration: Main Exception")
            localStringArray = New String(1) {}
            localStringArray(0) = "Error"
            localStringArray(1) = "Error loading alarm logging configuration"
            Return localStringArray
        End Try
    End Function



End Class
