' Tears down a driver channel and reports the system errors it still holds. Shutdown first marks
' teardown as under way, stops localTimer and disposes the ABLogix, ABClassic and Siemens
' channels. On a full shutdown, each raised error flag is then cleared, logged and, when
' IncludeOPCErrorsInAlarms is set, turned into a communications alarm queued on
' AlarmsToProcessQueue. On a restart shutdown the flags stay raised and only their field names are
' appended to m_ListOfErrorsOnRestart. Per-item errors are logged and emptied on both paths. The
' three nested classes wrap a driver item together with a timestamp chosen once, either from the
' item or from the local clock.
Imports System.Collections.Concurrent
Imports System.Threading
Imports AutomatedSolutions.ASCommStd
Imports AutomatedSolutions.ASCommStd.SI

Partial Public Class ClassAutomatedSolutionsChannel

    Implements IDriverChannel

    ''' <summary>
    ''' Pairs an ABLogix item with the time its value is recorded. TimeStampFromABandSiemens is read
    ''' only in the constructor, so changing it later does not alter timestamps already taken.
    ''' </summary>
    Private Class ABLogixValue
        ''' <summary>
        ''' Assigned only in the constructor in the shown code. The wrapper adds a timestamp to the
        ''' item and holds no other state.
        ''' </summary>
        Friend TheItem As AutomatedSolutions.ASCommStd.AB.Logix.Item
        ''' <summary>
        ''' Holds either the item's own Timestamp or DateTime.Now, whose Kind is Local. This choice
        ''' never consults TimeStampIsUTC, unlike the alarm times queued in Shutdown.
        ''' </summary>
        Friend TheTimestamp As DateTime
        ''' <summary>
        ''' With TimeStampFromABandSiemens True, a Nothing item throws a NullReferenceException when
        ''' its Timestamp is read. With the flag False, a Nothing item is stored without error.
        ''' </summary>
        Sub New(ByVal newItem As AutomatedSolutions.ASCommStd.AB.Logix.Item)
            ' Stored before the timestamp choice, because the True branch reads Timestamp from
            ' this field rather than from the parameter.
            TheItem = newItem
            ' True keeps the timestamp carried by the item. False takes the local clock at
            ' construction time, not the time of the read.
            If TimeStampFromABandSiemens Then
                ' The item's Timestamp at construction is copied. DateTime is a value type, so a
                ' later change to the item's Timestamp does not reach TheTimestamp.
                TheTimestamp = TheItem.Timestamp
            Else
                ' Each wrapper reads the clock on its own. Two wrappers built one after the other
                ' can carry different times even when their items came from the same read.
                TheTimestamp = DateTime.Now
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Same rule as ABLogixValue, for legacy AB items.
    ''' </summary>
    Private Class ABClassicValue
        ''' <summary>
        ''' Same shape as ABLogixValue, for a Legacy item. A Nothing item behaves the same way in
        ''' the constructor.
        ''' </summary>
        Friend TheItem As AutomatedSolutions.ASCommStd.AB.Legacy.Item
        Friend TheTimestamp As DateTime
        Sub New(ByVal newItem As AutomatedSolutions.ASCommStd.AB.Legacy.Item)
            TheItem = newItem
            If TimeStampFromABandSiemens Then
                TheTimestamp = TheItem.Timestamp
            Else
                TheTimestamp = DateTime.Now
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Same rule as ABLogixValue, for S7 items.
    ''' </summary>
    Private Class SiemensValue
        ''' <summary>
        ''' Siemens S7 counterpart of the two classes above. Only the item type differs.
        ''' </summary>
        Friend TheItem As AutomatedSolutions.ASCommStd.SI.S7.Item
        Friend TheTimestamp As DateTime
        Sub New(ByVal newItem As AutomatedSolutions.ASCommStd.SI.S7.Item)
            TheItem = newItem
            If TimeStampFromABandSiemens Then
                TheTimestamp = TheItem.Timestamp
            Else
                TheTimestamp = DateTime.Now
            End If
        End Sub
    End Class


    ''' <summary>
    ''' RestartShutdown False means a full shutdown, in which raised flags are cleared, logged and
    ''' optionally alarmed. True leaves every flag raised and records the names of the raised ones
    ''' for later. Callers can tell that teardown finished from m_HasBeenShutdown, which is set
    ''' whichever path is taken.
    ''' </summary>
    Friend Sub Shutdown(ByVal RestartShutdown As Boolean)

        ' Set first, so it is already True while the timer stops and the channels are disposed.
        ' Code that reads it during teardown sees that shutdown is under way.
        m_DisableEventErrors = True

        ' An exception from any step here, such as one Dispose, skips the remaining steps of this
        ' block and is ignored. The error handling below runs either way.
        Try
            ' If LogCustomString itself throws, the catch skips straight past the timer and
            ' channel steps, so nothing in this block is stopped or disposed.
            If m_LogTransactionsABandSiemens Then
                ' The log category is "Driver-" plus the channel name. For example, channel
                ' "Line1" logs under "Driver-Line1".
                LogCustomString("Driver-" & m_Name, "Driver Interface: " & m_Name & " Shutdown")
            End If
            ' Change with Infinite stops future callbacks but does not dispose the timer. A
            ' callback that is already running can still be executing while the channels below are
            ' disposed.
            If Not localTimer Is Nothing Then localTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            ' The fields keep their references after Dispose. The Nothing checks let a channel
            ' type that was never created be skipped.
            If Not myABLogixChannel Is Nothing Then myABLogixChannel.Dispose()
            If Not myABClassicChannel Is Nothing Then myABClassicChannel.Dispose()
            If Not mySiemensChannel Is Nothing Then mySiemensChannel.Dispose()
        Catch ex As Exception
        End Try

        ' These dictionaries must exist before Shutdown runs. A Nothing list, or a dictionary
        ' changed while its Keys are enumerated, throws here, and the catch ends the whole block
        ' without a message.
        Try

            ' Only a full shutdown clears the error flags. Each flag is reset before it is logged.
            ' If a log call or alarm throws, that flag is already False, and the catch below
            ' silently skips every remaining check, including the item list.
            If Not RestartShutdown Then
                ' The license blocks pass error number 1 and log under source ABLogix, ABClassic
                ' or Siemens. The flag is cleared first, so a later full shutdown does not report
                ' it again.
                If m_SystemErrorABLogixLicense01 = True Then
                    m_SystemErrorABLogixLicense01 = False
                    ' The False second argument matches the recovery logging in RemoveAlarm ("Main
                    ' OK"), where exceptions instead pass True. The first argument here is 0 in
                    ' every call in Shutdown.
                    LogSystemError(0, False, "ABLogix", m_Name, "License - 001", 1, "Shutdown", False, False, "")
                    ' The alarm is sent only when IncludeOPCErrorsInAlarms is set. Otherwise the
                    ' flag is still cleared and logged, but nothing is queued.
                    If IncludeOPCErrorsInAlarms Then

                        ' Declared inside each block so every error type builds its own alarm. In
                        ' every block the constructor arguments are the same except for the name
                        ' suffix and which clock is read. AlarmTypes.Alarm is 0.
                        Dim myAlarm As ClassAlarmToProcess
                        ' TimeStampIsUTC decides the alarm time. The two branches differ only in
                        ' DateTime.UtcNow versus DateTime.Now.
                        If TimeStampIsUTC Then
                            ' The alarm name is the channel name plus the error code. For example,
                            ' channel "Line1" gives "Line1_License-001".
                            myAlarm = New ClassAlarmToProcess(m_Name + "_License-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            ' The clock is read at this point. Alarms queued later in the same
                            ' Shutdown therefore carry times equal to or later than this one.
                            myAlarm = New ClassAlarmToProcess(m_Name + "_License-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        ' Locks on the queue object itself. This excludes only other code that
                        ' locks the same object around its own access to the queue.
                        SyncLock AlarmsToProcessQueue
                            ' Alarms are enqueued in the order the blocks run: the Logix, Classic
                            ' and Siemens licenses, then Configuration 001 to 005, then
                            ' Communications 001 to 003, then Channel and Device.
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If

                ' Builds the same alarm name as the ABLogix license block. Only the logged source,
                ' ABClassic, tells the two apart.
                If m_SystemErrorABClassicLicense01 = True Then
                    m_SystemErrorABClassicLicense01 = False
                    LogSystemError(0, False, "ABClassic", m_Name, "License - 001", 1, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        ' Example: channel "Line1" with both the Logix and Classic license flags
                        ' raised queues two alarms, each named "Line1_License-001", one after the
                        ' other.
                        Dim myAlarm As ClassAlarmToProcess
                        ' Same clock choice as the Logix block. Each block reads the clock afresh,
                        ' so two alarms queued back to back can differ by a few milliseconds.
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_License-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_License-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If

                ' The Siemens license alarm also uses "_License-001", the same name as the other
                ' two license alarms.
                If m_SystemErrorSiemensLicense01 = True Then
                    m_SystemErrorSiemensLicense01 = False
                    ' When all three license flags are raised, three log entries result. With
                    ' alarms enabled, three same-named alarms are queued in Logix, Classic,
                    ' Siemens order.
                    LogSystemError(0, False, "Siemens", m_Name, "License - 001", 1, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_License-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_License-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If

                ' Configuration errors log under source DriverInterface, and the numeric argument
                ' follows the code: Configuration - 002 passes 2, and so on up to Configuration -
                ' 005, which passes 5.
                If m_SystemErrorABConfig01 = True Then
                    ' Configuration 001 to 003 use field names containing "AB", and 004 and 005 do
                    ' not. The restart list at the end of Shutdown uses the same spellings.
                    m_SystemErrorABConfig01 = False
                    ' Example: channel "Line1" logs "Configuration - 001" with number 1 and queues
                    ' an alarm named "Line1_Configuration-001".
                    LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                If m_SystemErrorABConfig02 = True Then
                    m_SystemErrorABConfig02 = False
                    LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-002",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-002",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                If m_SystemErrorABConfig03 = True Then
                    m_SystemErrorABConfig03 = False
                    LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-003",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-003",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                ' m_SystemErrorConfig04 lacks "AB" in its name but follows the same clear, log and
                ' alarm steps as the three blocks above.
                If m_SystemErrorConfig04 = True Then
                    m_SystemErrorConfig04 = False
                    LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-004",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-004",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                If m_SystemErrorConfig05 = True Then
                    m_SystemErrorConfig05 = False
                    ' Last of the configuration blocks. The write-item logs follow it, and then
                    ' the communications flags.
                    LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-005",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Configuration-005",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                '
                If m_SystemErrorABLogixWriteItemList.Count > 0 Then
                    'Write Item Errors
                    For Each myKey As String In m_SystemErrorABLogixWriteItemList.Keys
                        ' Each write error is logged as "Write-" plus its key. For example, key
                        ' "N7:0" gives "Write-N7:0". No alarm is queued, the dictionary is not
                        ' cleared here, and these errors are not saved on restart.
                        LogSystemError(0, False, "ABLogix", m_Name, "Write-" + myKey, 1, m_Name + " Shutdown", False, False, "")
                    Next
                End If
                '
                If m_SystemErrorABClassicWriteItemList.Count > 0 Then
                    'Write Item Errors
                    For Each myKey As String In m_SystemErrorABClassicWriteItemList.Keys
                        ' Same pattern for legacy AB write errors, logged under source ABClassic.
                        LogSystemError(0, False, "ABClassic", m_Name, "Write-" + myKey, 1, m_Name + " Shutdown", False, False, "")
                    Next
                End If
                '
                If m_SystemErrorSiemensWriteItemList.Count > 0 Then
                    'Write Item Errors
                    For Each myKey As String In m_SystemErrorSiemensWriteItemList.Keys
                        ' Same pattern for Siemens write errors, logged under source Siemens.
                        LogSystemError(0, False, "Siemens", m_Name, "Write-" + myKey, 1, m_Name + " Shutdown", False, False, "")
                    Next
                End If

                ' The communications blocks pass the number from their code (001 passes 1, 002
                ' passes 2) and build names such as "Line1_Communications-001".
                If m_SystemErrorABComm01 = True Then
                    m_SystemErrorABComm01 = False
                    ' The source is DriverInterface and not a driver family, so this log entry
                    ' does not show which of the three channel types raised the error.
                    LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Communications-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Communications-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                If m_SystemErrorABComm02 = True Then
                    m_SystemErrorABComm02 = False
                    LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Communications-002",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Communications-002",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                ' Cleared and logged like Communications 001 and 002, with number 3 and the code
                ' "Communications - 003".
                If m_SystemErrorABComm03 = True Then
                    m_SystemErrorABComm03 = False
                    LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then
                        ' Written as one expression instead of the two-branch form. The ternary If
                        ' reads only the clock that TimeStampIsUTC selects, so the alarm matches
                        ' the other blocks. Example: channel "Line1" gives
                        ' "Line1_Communications-003".
                        Dim myAlarm As New ClassAlarmToProcess(m_Name + "_Communications-003", "OPC", "Communications", ClassAlarmToProcess.AlarmTypes.Alarm, m_Name + " Shutdown", False, 0, If(TimeStampIsUTC, DateTime.UtcNow, DateTime.Now), 0, False, True)
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                '
                If m_SystemErrorChannel01 = True Then
                    ' Cleared before logging, like the other flags, so a failure further on still
                    ' leaves it False.
                    m_SystemErrorChannel01 = False
                    ' Logged with source DriverInterface and code "Channel - 001". For channel
                    ' "Line1" the alarm below is named "Line1_Channel-001".
                    LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Channel-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Channel-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
                If m_SystemErrorDevice01 = True Then
                    m_SystemErrorDevice01 = False
                    ' The last flag checked on a full shutdown. For channel "Line1" the alarm is
                    ' named "Line1_Device-001". The per-item list that follows runs on a restart
                    ' too.
                    LogSystemError(0, False, "DriverInterface", m_Name, "Device - 001", 1, "Shutdown", False, False, "")
                    If IncludeOPCErrorsInAlarms Then

                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Device-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.UtcNow,
                                                                 0,
                                                                 False,
                                                                 True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Device-001",
                                                                 "OPC",
                                                                 "Communications",
                                                                 ClassAlarmToProcess.AlarmTypes.Alarm,
                                                                 m_Name + " Shutdown",
                                                                 False,
                                                                 0,
                                                                 DateTime.Now,
                                                                 0,
                                                                 False,
                                                                 True)
                        End If
                        ' The alarm is only queued here. Shutdown does not wait for anything to
                        ' process it before going on.
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
            End If

            ' This check is outside the restart test, so per-item errors are logged and emptied on
            ' both kinds of shutdown. They are never carried into m_ListOfErrorsOnRestart.
            If m_SystemErrorItem01List.Count > 0 Then
                'Item Errors
                For Each myKey As String In m_SystemErrorItem01List.Keys
                    ' The key itself is passed as the error code, with no prefix, unlike the write
                    ' keys above.
                    LogSystemError(0, False, "DriverInterface", m_Name, myKey, 1, "Shutdown", False, False, "")
                Next
                ' Emptied after logging, so a later Shutdown does not report the same item errors
                ' again.
                m_SystemErrorItem01List.Clear()
            End If
        Catch ex As Exception
        End Try

        ' Always reached, whether or not either block above threw, because both blocks swallow
        ' their exceptions.
        m_HasBeenShutdown = True

        ' Runs only for a restart shutdown, and that path skipped the clearing above, so every
        ' flag still True here was active when the channel stopped. The flags stay True; only
        ' their names are recorded. This block is outside any Try, so if m_ListOfErrorsOnRestart
        ' is Nothing the exception leaves Shutdown after m_HasBeenShutdown is already set.
        If RestartShutdown = True Then
            'Save Error Items so they can be sent later

            'Configuration Errors
            If m_SystemErrorABConfig01 = True Then
                ' Entries are the field names as literal strings. Renaming a field leaves the old
                ' text here, so whatever reads the list must match these exact spellings.
                m_ListOfErrorsOnRestart.Add("m_SystemErrorABConfig01")
            End If
            ' Names are recorded in configuration, channel, device, communications and then
            ' license order, which differs from the clearing order used on a full shutdown.
            If m_SystemErrorABConfig02 = True Then
                ' Add runs once per raised flag on each restart shutdown. Nothing in Shutdown
                ' removes names left by an earlier restart.
                m_ListOfErrorsOnRestart.Add("m_SystemErrorABConfig02")
            End If
            If m_SystemErrorABConfig03 = True Then
                m_ListOfErrorsOnRestart.Add("m_SystemErrorABConfig03")
            End If
            ' Recorded under its own spelling without "AB", the same as the field name.
            If m_SystemErrorConfig04 = True Then
                m_ListOfErrorsOnRestart.Add("m_SystemErrorConfig04")
            End If
            If m_SystemErrorConfig05 = True Then
                m_ListOfErrorsOnRestart.Add("m_SystemErrorConfig05")
            End If

            'Channel Error
            If m_SystemErrorChannel01 = True Then
                ' A raised channel flag adds exactly the text "m_SystemErrorChannel01".
                m_ListOfErrorsOnRestart.Add("m_SystemErrorChannel01")
            End If

            'Device Error
            If m_SystemErrorDevice01 = True Then
                m_ListOfErrorsOnRestart.Add("m_SystemErrorDevice01")
            End If

            'Communications Errors
            If m_SystemErrorABComm01 = True Then
                ' Communications flags follow the device flag in this list, although on a full
                ' shutdown they are handled before it.
                m_ListOfErrorsOnRestart.Add("m_SystemErrorABComm01")
            End If
            If m_SystemErrorABComm02 = True Then
                m_ListOfErrorsOnRestart.Add("m_SystemErrorABComm02")
            End If
            If m_SystemErrorABComm03 = True Then
                m_ListOfErrorsOnRestart.Add("m_SystemErrorABComm03")
            End If

            ' License flags come last here, although they come first in the clearing order above.
            ' Example: with Config02 and SiemensLicense01 raised, the list gains
            ' "m_SystemErrorABConfig02" and then "m_SystemErrorSiemensLicense01".
            If m_SystemErrorABLogixLicense01 = True Then
                m_ListOfErrorsOnRestart.Add("m_SystemErrorABLogixLicense01")
            End If

            If m_SystemErrorABClassicLicense01 = True Then
                m_ListOfErrorsOnRestart.Add("m_SystemErrorABClassicLicense01")
            End If

            If m_SystemErrorSiemensLicense01 = True Then
                ' The final check of a restart shutdown. After it, every flag keeps the value it
                ' had when Shutdown was called.
                m_ListOfErrorsOnRestart.Add("m_SystemErrorSiemensLicense01")
            End If

        End If

    End Sub

End Class
