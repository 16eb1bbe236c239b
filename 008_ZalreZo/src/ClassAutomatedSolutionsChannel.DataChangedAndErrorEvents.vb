' Moves events raised by the ASComm Logix, Legacy and S7 objects into the channel's own queues and
' error state, so the event threads do little work themselves. Each data-changed handler wraps the
' sending item in a family-specific value object and appends it to that family's queue under a
' lock. The channel, device and item error handlers log the first error per flag or per tag name,
' and can queue an alarm, mark the channel offline or request a restart. WriteValue likewise only
' queues the caller's array. The queues and flags are shared with the rest of the partial class,
' which must use the same queue objects as locks.
Imports System.Collections.Concurrent

Partial Public Class ClassAutomatedSolutionsChannel
    Implements IDriverChannel

    'Channel Asset Item event driven data change processing

    'Channel Error Events

    'Error logging and notifications

    'Channel Settings

    'Channel ABLogix, ABClassic and Siemens devices references

    'Queues

    Private Sub ABLogixItem_DataChanged(sender As Object, evArgs As EventArgs)
        ' Any failure here, including a cast failure or a value object constructor that throws, is
        ' discarded by the empty Catch, so that data change is lost rather than raised back into
        ' the library's event thread.
        Try
            ' CType throws InvalidCastException if this handler is attached to something other
            ' than a Logix item, which the Catch below swallows.
            Dim myItmLx As AutomatedSolutions.ASCommStd.AB.Logix.Item = CType(sender, AutomatedSolutions.ASCommStd.AB.Logix.Item)
            Dim myABLogixValue As New ABLogixValue(myItmLx)
            ' The queue object is its own lock, so any code that dequeues must SyncLock the same
            ' instance or it can read while an event thread is enqueuing.
            SyncLock m_ABLogixDataQueue
                m_ABLogixDataQueue.Enqueue(myABLogixValue)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the Logix handler, for Legacy items and their own queue.
    ''' </summary>
    Private Sub ABClassicItem_DataChanged(sender As Object, evArgs As EventArgs)
        Try
            Dim myItmClx As AutomatedSolutions.ASCommStd.AB.Legacy.Item = CType(sender, AutomatedSolutions.ASCommStd.AB.Legacy.Item)
            Dim myABClassicValue As New ABClassicValue(myItmClx)
            SyncLock m_ABClassicDataQueue
                m_ABClassicDataQueue.Enqueue(myABClassicValue)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern again, for S7 items and the Siemens queue.
    ''' </summary>
    Private Sub SiemensItem_DataChanged(sender As Object, evArgs As EventArgs)
        Try
            Dim myItmSiemens As AutomatedSolutions.ASCommStd.SI.S7.Item = CType(sender, AutomatedSolutions.ASCommStd.SI.S7.Item)
            Dim mySiemensValue As New SiemensValue(myItmSiemens)
            SyncLock m_SiemensDataQueue
                m_SiemensDataQueue.Enqueue(mySiemensValue)
            End SyncLock
        Catch
        End Try
    End Sub

    Private Sub Channel_ErrorEvent(sender As Object, evArgs As AutomatedSolutions.ASCommStd.ChannelEventArgs)
        ' When m_DisableEventErrors is set, the event is ignored entirely, so neither the flags
        ' nor the offline state change.
        If Not m_DisableEventErrors Then
            Try
                'Used to offline on error from event handler
                'No need to activate auto offline at end of poll cycle or when a timeout error occured.
                If m_OfflineOnError AndAlso Not m_ChannelOffline Then
                    ' The Not m_ChannelOffline test means groups are deactivated and the offline
                    ' time recorded only on the first error after the channel was last online, not
                    ' on every repeated event.
                    m_ChannelOffline = True
                    m_LastChannelOfflineTime = Date.UtcNow

                    'Disable Active Items and Groups
                    If myABLogixDevice IsNot Nothing Then
                        ' Each device family is checked for Nothing separately, since a channel
                        ' may have only some of the three device references set.
                        For Each myABLogixGroup As AutomatedSolutions.ASCommStd.AB.Logix.Group In myABLogixDevice.Groups
                            myABLogixGroup.Active = False
                        Next
                    End If
                    If myABClassicDevice IsNot Nothing Then
                        For Each myABClassicGroup As AutomatedSolutions.ASCommStd.AB.Legacy.Group In myABClassicDevice.Groups
                            myABClassicGroup.Active = False
                        Next
                    End If
                    If mySiemensDevice IsNot Nothing Then
                        For Each mySiemensGroup As AutomatedSolutions.ASCommStd.SI.S7.Group In mySiemensDevice.Groups
                            mySiemensGroup.Active = False
                        Next
                    End If
                End If

                ' m_SystemErrorChannel01 limits logging and alarming to the first channel error;
                ' later errors write nothing until something clears the flag, though the offline
                ' and restart steps still run.
                If Not m_SystemErrorChannel01 Then
                    If m_LogTransactionsABandSiemens Then _
                        LogCustomString("Driver-" & m_Name, " *** Channel Error Event: Error Code: " & _
                        evArgs.ErrorCode.ToString & " Error: " & evArgs.Message)
                    m_SystemErrorChannel01 = True
                    LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Channel - 001", 1, _
                        "Channel: Error Code: " & _
                        evArgs.ErrorCode.ToString & " Error: " & evArgs.Message, False, False, "", New StackFrame(0, True))
                    'Generate an alarm error
                    If IncludeOPCErrorsInAlarms Then
                        ' The alarm id is the channel name plus a fixed suffix, e.g. a channel
                        ' named Line1 gives Line1_Channel-001, so repeated channel alarms share
                        ' one id.
                        Dim AlarmToProcess As ClassAlarmToProcess
                        ' TimeStampIsUTC picks the alarm time base; the two branches differ only
                        ' in Date.UtcNow versus Date.Now.
                        If TimeStampIsUTC Then
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Channel-001", _
                                "OPC", _
                                "Communications", 0, _
                                m_Name & " Channel: Error Code: " & _
                                evArgs.ErrorCode.ToString & " Error: " & evArgs.Message, True, 0, Date.UtcNow, 0, False, True)
                        Else
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Channel-001", _
                                "OPC", _
                                "Communications", 0, _
                                m_Name & " Channel: Error Code: " & _
                                evArgs.ErrorCode.ToString & " Error: " & evArgs.Message, True, 0, Date.Now, 0, False, True)
                        End If
                        ' AlarmsToProcessQueue is locked on itself here and in the device handler,
                        ' so both handlers enqueue through the same lock.
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                        End SyncLock
                    End If
                End If
            Catch ex As Exception
                If m_LogTransactionsABandSiemens Then _
                    LogCustomString("Driver-" & m_Name, " *** Channel Error Event: Unknown cause.")
                ' Setting the flag in the Catch also suppresses detailed logging for later channel
                ' errors, even though this one failed before its details were logged.
                m_SystemErrorChannel01 = True
                LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Channel - 001", 1, _
                    "Channel Error Event: Unknown cause.", False, False, "", New StackFrame(0, True))
            End Try

            ' Runs after the Try, so even a handler failure still marks the channel in error; the
            ' restart request is copied from FailoverAllowed only on the first transition into the
            ' error state.
            If Not m_ChannelError Then
                m_ChannelError = True
                m_NeedsChannelRestart = FailoverAllowed
            End If
        End If
    End Sub

    Private Sub Device_ErrorEvent(sender As Object, evArgs As AutomatedSolutions.ASCommStd.DeviceEventArgs)
        If Not m_DisableEventErrors Then
            Try
                ' Unlike the channel handler, the transaction log line is written on every device
                ' error, not only on the first.
                If m_LogTransactionsABandSiemens Then _
                    LogCustomString("Driver-" & m_Name, " *** Device Error Event: Error Code: " & _
                        evArgs.ErrorCode.ToString & " Error: " & evArgs.Message)
                ' The first device error goes to the system log and can raise an alarm with id
                ' name plus _Device-001; later ones are suppressed while m_SystemErrorDevice01
                ' stays set.
                If Not m_SystemErrorDevice01 Then
                    m_SystemErrorDevice01 = True
                    LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Device - 001", 1, _
                        "Device: Error Code: " & _
                        evArgs.ErrorCode.ToString & " Error: " & evArgs.Message, False, False, "", New StackFrame(0, True))
                    'Generate an alarm error
                    If IncludeOPCErrorsInAlarms Then
                        Dim AlarmToProcess As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Device-001", _
                                "OPC", _
                                "Communications", 0, _
                                m_Name & " Device: Error Code: " & _
                                evArgs.ErrorCode.ToString & " Error: " & evArgs.Message, True, 0, Date.UtcNow, 0, False, True)
                        Else
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Device-001", _
                                "OPC", _
                                "Communications", 0, _
                                m_Name & " Device: Error Code: " & _
                                evArgs.ErrorCode.ToString & " Error: " & evArgs.Message, True, 0, Date.Now, 0, False, True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                        End SyncLock
                    End If
                End If
            Catch ex As Exception
                If m_LogTransactionsABandSiemens Then _
                    LogCustomString("Driver-" & m_Name, " *** Device Error Event: Unknown cause.")
                m_SystemErrorDevice01 = True
                LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Device - 001", 1, _
                    "Device Error Event: Unkown cause", False, False, "", New StackFrame(0, True))
            End Try

            ' Device errors set m_DeviceError but, unlike channel errors, neither take the channel
            ' offline nor request a restart.
            If Not m_DeviceError Then
                m_DeviceError = True
            End If

        End If
    End Sub

    Private Sub Item_ErrorEvent(sender As Object, evArgs As AutomatedSolutions.ASCommStd.ItemEventArgs)
        If Not m_DisableEventErrors Then
            Try
                ' Senders of an unrecognised type keep this default, so all such items share one
                ' key and are logged to the system log only once together.
                Dim myTagName As String = "Unknown Item"
                If TypeOf (sender) Is AutomatedSolutions.ASCommStd.AB.Logix.Item Then
                    myTagName = CType(sender, AutomatedSolutions.ASCommStd.AB.Logix.Item).HWTagName
                End If
                If TypeOf (sender) Is AutomatedSolutions.ASCommStd.AB.Legacy.Item Then
                    myTagName = CType(sender, AutomatedSolutions.ASCommStd.AB.Legacy.Item).HWTagName
                End If
                If TypeOf (sender) Is AutomatedSolutions.ASCommStd.SI.S7.Item Then
                    myTagName = CType(sender, AutomatedSolutions.ASCommStd.SI.S7.Item).HWTagName
                End If
                ' m_SystemErrorItem01List keys on tag name, so each tag reaches the system log
                ' once, while the transaction log below records every occurrence.
                If Not m_SystemErrorItem01List.ContainsKey(myTagName) Then
                    LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, myTagName, 1, _
                        "Error Code: " & evArgs.ErrorCode.ToString & " Error: " & evArgs.Message, False, False, "", New StackFrame(0, True))
                    m_SystemErrorItem01List.Add(myTagName, True)
                End If
                If m_LogTransactionsABandSiemens Then _
                    LogCustomString("Driver-" & m_Name, "*** Item_ErrorEvent: Tagname: " & myTagName & ": Error Code: " & _
                    evArgs.ErrorCode.ToString & " Error: " & evArgs.Message)
            Catch ex As Exception
                ' A failure here only reaches the transaction log; unlike the other handlers it
                ' sets no flag and writes no system error.
                If m_LogTransactionsABandSiemens Then _
                LogCustomString("Driver-" & m_Name, "*** Item_ErrorEvent: Unkown cause.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The array is queued as given with no checks, and the method returns without performing the
    ''' write; its contents are interpreted only when the queue is read.
    ''' </summary>
    Friend Sub WriteValue(DriverSpecificInfo As Object()) Implements IDriverChannel.WriteValue

        ' The queue is locked on itself, matching the locking pattern used for the data queues.
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock

    End Sub

End Class
