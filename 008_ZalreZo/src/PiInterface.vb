' Drives GPIO pins through a System.Device.Gpio controller for a set of tags. TagConfigChange
' records which pins, modes and polling rates the tags need, WriteValue queues output requests,
' and a 30 ms timer does all the per-pin controller work. On each tick the timer first rebuilds
' pin state through SetupTagDelegatesInGroup if the tag set has changed, then writes the queued
' outputs, then reads every input pin whose polling group is due and hands the value to each tag's
' update object. Pins are opened lazily and recorded with their mode in m_PinsOpened, so a pin
' held in one mode is refused to a request for another mode. Errors are logged once when they
' first occur, and logged again as cleared on the next success or at Shutdown.
Imports System.Device.Gpio
Imports System.Text
Imports System.Threading

''' <summary>
''' Construction tries to create the controller and starts the timer at once, so TagConfigChange and
''' WriteValue can be called straight after New with no other setup.
''' </summary>
Friend Class PiInterface


    ''' <summary>
    ''' Latched error flags. A flag turns True when its error is first logged, so the same fault is
    ''' not logged again on every tick. It turns False when the matching OK message is logged on
    ''' recovery, or when Shutdown logs its closing message. In the shown code, GPIOConfig01,
    ''' Config03, Config04, Comm01 and Comm02 are the flags that get set.
    ''' </summary>
    Private m_SystemErrorGPIOConfig01 As Boolean = False
    ''' <summary>
    ''' Source name stored with the configuration 001 error, so that the later OK and Shutdown
    ''' messages reuse the same name as the failure.
    ''' </summary>
    Private m_LastNameForSystemError As String = ""
    Private m_SystemErrorGPIOConfig02 As Boolean = False
    Private m_SystemErrorConfig03 As Boolean = False
    Private m_SystemErrorConfig04 As Boolean = False
    Private m_SystemErrorConfig05 As Boolean = False
    Private m_SystemErrorConfig06 As Boolean = False
    Private m_SystemErrorConfig07 As Boolean = False
    Private m_SystemErrorConfig08 As Boolean = False
    Private m_SystemErrorConfig09 As Boolean = False
    Private m_SystemErrorComm01 As Boolean = False           'GPIO Controller Creation
    Private m_SystemErrorComm02 As Boolean = False           'Exceptions in timer routine
    Private m_SystemErrorComm03 As Boolean = False
    Private m_SystemErrorComm04 As Boolean = False
    Private m_SystemErrorComm05 As Boolean = False
    Private m_SystemErrorComm06 As Boolean = False
    Private m_SystemErrorComm07 As Boolean = False
    Private m_SystemErrorComm08 As Boolean = False
    Private m_SystemErrorComm09 As Boolean = False
    Private m_SystemErrorComm10 As Boolean = False
    Private m_SystemErrorComm11 As Boolean = False
    Private m_SystemErrorComm12 As Boolean = False
    Private m_SystemErrorComm13 As Boolean = False
    Private m_SystemErrorComm14 As Boolean = False
    Private m_SystemErrorComm15 As Boolean = False
    Private m_SystemErrorComm16 As Boolean = False

    Private m_HasBeenShutdown As Boolean

    ''' <summary>
    ''' Set by TagConfigChange once m_BCMPinList is rebuilt, and consumed by the next timer tick,
    ''' which then calls SetupTagDelegatesInGroup. Because of this, pins for new tags are opened
    ''' from the timer tick and never from the caller of TagConfigChange.
    ''' </summary>
    Private m_TagsHaveChanged As Boolean

    'Address would be pin #  limit of 64 pins GPIO ID
    Private m_AddressesAndDelegates As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Polling groups keyed by the string form of the polling rate. Each ClassPollingTime holds pin
    ''' names in KeysToPoll, so all pins that share a rate are read in the same tick. It works
    ''' together with m_AddressesAndDelegates, which maps a pin name to a dictionary of FullTagPath
    ''' to update object. SetupTagDelegatesInGroup rebuilds both from scratch, and they only ever
    ''' hold non-output pins.
    ''' </summary>
    Private m_PollingPins As New Dictionary(Of String, Object)

    Private m_DataQueue As New Concurrent.ConcurrentQueue(Of Object)

    Private m_TagsPrevAdded As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Pending writes from WriteValue. Each item is an Object array that the timer reads at index 2
    ''' (pin), index 3 (kind code, where 3 means output) and index 4 (value). The timer swaps in a
    ''' new queue under the lock instead of dequeuing, so each tick takes exactly the items present
    ''' when it copied.
    ''' </summary>
    Private m_WriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object)

    ''' <summary>
    ''' Pin-and-mode groups built by TagConfigChange, keyed by the pin name followed directly by the
    ''' mode name. Each ClassGPIOPinMode carries the lowest polling rate requested for that pin and
    ''' mode, plus the update object of every tag that uses it. SetupTagDelegatesInGroup rebuilds
    ''' the runtime state from this list.
    ''' </summary>
    Private m_BCMPinList As New Dictionary(Of String, Object)

    ''' <summary>
    ''' True only once the GpioController has been constructed. While it is False, TagConfigChange
    ''' reports every GPIO tag as failed and never schedules a rebuild.
    ''' </summary>
    Private m_ControllerReady As Boolean = False

    ''' <summary>
    ''' Creates the controller and then starts the timer. The timer starts whether or not the
    ''' controller was created. Without a controller, m_ControllerReady stays False and
    ''' TagConfigChange never requests a rebuild, so ticks find no polling groups.
    ''' </summary>
    Private Sub InitializeInstanceFields()
        Console.WriteLine("Initializing Pi API...")
        Try
            m_controller = New GpioController()

            m_ControllerReady = True

            If m_LogTransactionsGPIO = True Then
                LogTransaction("GPIO Controller Created")
            End If

            ' Clears a controller error left from an earlier failure. On a first construction the
            ' flag is still False, so nothing is logged.
            If m_SystemErrorComm01 = True Then
                m_SystemErrorComm01 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Constructor", 1, "OK", False, False, "")
            End If

        Catch ex As Exception
            ' Records the failure so that Shutdown later logs it as ended. m_ControllerReady stays
            ' False, which sends TagConfigChange down its failure path.
            m_SystemErrorComm01 = True
            LogSystemErrorWithStack(0, True, "GPIO", "GPIO", "Constructor", 1, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            If m_LogTransactionsGPIO = True Then
                LogTransaction("GPIO Controller Exception: " & ex.Message)
            End If
        End Try

        ' Due time and period are both 30 ms. The timer was built with Timeout.Infinite, so no
        ' tick can run before the controller attempt above has finished.
        localTimer.Change(30, 30)
    End Sub


    ''' <summary>
    ''' One timer tick, in a fixed order: apply a pending tag rebuild, flush the queued writes, then
    ''' read the input pins that are due. The rebuild comes first so that writes and reads see the
    ''' pin modes and delegates of the latest configuration. Any exception that escapes the steps is
    ''' logged once through the Communications 002 flag, and that flag is cleared with an OK message
    ''' on the next clean tick.
    ''' </summary>
    Private Sub TimerRoutine(ByVal State As Object)
        Try
            ' Re-entrancy guard. System.Threading.Timer can fire again on another thread while a
            ' slow tick is still running, so a new tick returns at once if the previous one has
            ' not finished. This exit happens before the flag is set, so the tick that is still
            ' running is the one that resets it.
            If m_InTimerRoutine Then Exit Sub

            Dim dtNow As Date
            ' One timestamp per tick is shared by every update in the tick, so all tags refreshed
            ' together carry the same time, in UTC or local time as TimeStampIsUTC selects.
            If TimeStampIsUTC Then
                dtNow = Date.UtcNow
            Else
                dtNow = Date.Now
            End If

            m_InTimerRoutine = True

            ' The flag is consumed before the rebuild, so a TagConfigChange that arrives during
            ' the rebuild sets it again and is picked up on the next tick.
            If m_TagsHaveChanged = True Then
                'setup new criteria
                m_TagsHaveChanged = False
                ' m_PinsOpened is held for the whole rebuild. Shutdown takes the same lock while
                ' closing pins, so closing and reopening cannot interleave.
                SyncLock m_PinsOpened
                    SetupTagDelegatesInGroup()
                End SyncLock
            End If

            ' Stays Nothing unless transaction logging is on, so every append below sits behind
            ' the same flag check.
            Dim sbInfo As StringBuilder
            If m_LogTransactionsGPIO = True Then
                sbInfo = New StringBuilder
            End If

            'Track write values
            Dim WriteValues(-1) As Object
            ' Snapshot and replace the queue under the same lock that WriteValue uses. An item
            ' therefore lands either in this tick's copy or in the fresh queue. With an empty
            ' queue the array keeps length zero and the write step is skipped.
            SyncLock m_WriteValuesQueue
                If m_WriteValuesQueue.Count > 0 Then
                    ReDim WriteValues(m_WriteValuesQueue.Count - 1)
                    m_WriteValuesQueue.CopyTo(WriteValues, 0)
                    m_WriteValuesQueue = New Concurrent.ConcurrentQueue(Of Object)
                End If
            End SyncLock

            If WriteValues.GetLength(0) > 0 Then
                'Loop thru write values
                If m_LogTransactionsGPIO = True Then
                    sbInfo.AppendLine("GPIO Values to Write:")
                End If

                For Each itm In WriteValues

                    ' Each queued item is the Object array passed to WriteValue. Index 2 is the
                    ' pin, index 3 the kind code and index 4 the requested value.
                    Dim itemData = CType(itm, Object())

                    ' Read outside the per-item Try so that both handlers can name the pin. If
                    ' this conversion throws, the outer handler ends the tick. The remaining items
                    ' of this snapshot are then not written, because the queue has already been
                    ' replaced.
                    Dim pin As BCMPins = itemData(2)

                    Try

                        ' Only kind code 3 leads to a write. An item with any other code is passed
                        ' over and discarded along with the snapshot.
                        If CInt(itemData(3)) = 3 Then       'Output

                            Try
                                'bool plcvalue at time of change
                                Dim value As Boolean = CBool(itemData(4))
                                Dim ControllerOK As Boolean = False
                                ' A pin can be open in only one mode. If a tag already holds this
                                ' pin in an input mode, the write is refused. One error is logged
                                ' for the pin, and it stays until a later write to that pin
                                ' succeeds or Shutdown runs.
                                If m_PinsOpened.ContainsKey(pin.ToString) = True Then
                                    Dim pm As PinMode = m_PinsOpened.Item(pin.ToString)
                                    If pm <> PinMode.Output Then
                                        If m_LogTransactionsGPIO = True Then
                                            sbInfo.AppendLine("Pin " & pin.ToString & " cannot be opened as Output to write to, is is already opened as " & pm.ToString & " from another Tag.")
                                        End If

                                        SyncLock m_SystemErrorPins
                                            If m_SystemErrorPins.ContainsKey(pin.ToString) = False Then
                                                m_SystemErrorPins.Add(pin.ToString, True)
                                                LogSystemErrorWithStack(0, True, "GPIO", "Write", "Pin " & pin.ToString, 1, "Pin " & pin.ToString & " cannot be opened as Output to write to, is is already opened as " & pm.ToString & " from another Tag.", False, False, "", New StackFrame(0, True))
                                            End If
                                        End SyncLock
                                    Else
                                        'all good
                                        ControllerOK = True
                                    End If
                                Else
                                    ' The first write to a pin opens it as Output and records that
                                    ' mode. The rebuild's close step leaves Output pins open, but
                                    ' a later rebuild can reopen the pin in an input mode if a tag
                                    ' requests one.
                                    If m_controller.IsPinModeSupported(pin, PinMode.Output) = True Then
                                        SyncLock m_PinsOpened
                                            m_PinsOpened.Add(pin.ToString, PinMode.Output)
                                            m_controller.OpenPin(pin, PinMode.Output)
                                        End SyncLock
                                        ControllerOK = True
                                    Else
                                        SyncLock m_SystemErrorPins
                                            If m_LogTransactionsGPIO = True Then
                                                sbInfo.AppendLine("Pin " & pin.ToString & " does not support Output mode")
                                            End If

                                            If m_SystemErrorPins.ContainsKey(pin.ToString) = False Then
                                                m_SystemErrorPins.Add(pin.ToString, True)
                                                LogSystemErrorWithStack(0, True, "GPIO", "Write", "Pin " & pin.ToString, 1, "Pin " & pin.ToString & " does not support Output mode", False, False, "", New StackFrame(0, True))
                                            End If
                                        End SyncLock
                                    End If
                                End If

                                ' True drives the pin High and False drives it Low. The level is
                                ' written every time, with no comparison against the previous
                                ' value.
                                If ControllerOK = True Then
                                    Dim pv As PinValue
                                    If value = True Then
                                        pv = PinValue.High
                                    Else
                                        pv = PinValue.Low
                                    End If
                                    m_controller.Write(pin, pv)
                                    If m_LogTransactionsGPIO = True Then
                                        sbInfo.AppendLine("Pin " & pin.ToString & " set to " & pv.ToString)
                                    End If
                                    ' A successful write removes the pin's error entry, if there
                                    ' is one, and logs it as recovered, so that the next failure
                                    ' on this pin is logged again.
                                    SyncLock m_SystemErrorPins
                                        If m_SystemErrorPins.ContainsKey(pin.ToString) = True Then
                                            m_SystemErrorPins.Remove(pin.ToString)
                                            LogSystemError(0, False, "GPIO", "Write", "Pin " & pin.ToString, 1, "Pin " & pin.ToString & " set successfully", False, False, "")
                                        End If
                                    End SyncLock
                                End If

                            Catch exw As Exception
                                ' Open or write failures for the pin are logged to the system
                                ' error log only once per pin, through m_SystemErrorPins. The
                                ' transaction log gets every occurrence.
                                If m_LogTransactionsGPIO = True Then
                                    sbInfo.AppendLine("Pin " & pin.ToString & " Exception: " & exw.Message)
                                End If

                                SyncLock m_SystemErrorPins
                                    If m_SystemErrorPins.ContainsKey(pin.ToString) = False Then
                                        m_SystemErrorPins.Add(pin.ToString, True)
                                        LogSystemErrorWithStack(0, True, "GPIO", "Write", "Pin " & pin.ToString, 1, "Pin " & pin.ToString & " Exception: " & exw.Message, False, False, "", New StackFrame(0, True))
                                    End If
                                End SyncLock

                            End Try

                        End If

                    Catch ex As Exception
                        ' Catches failures outside the inner Try, such as reading the kind code.
                        ' They are recorded under the same per-pin entry as write failures.
                        If m_LogTransactionsGPIO = True Then
                            sbInfo.AppendLine("Pin " & pin.ToString & " Exception: " & ex.Message)
                        End If

                        SyncLock m_SystemErrorPins
                            If m_SystemErrorPins.ContainsKey(pin.ToString) = False Then
                                m_SystemErrorPins.Add(pin.ToString, True)
                                LogSystemErrorWithStack(0, True, "GPIO", "Write", "Pin " & pin.ToString, 1, "Pin " & pin.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                            End If
                        End SyncLock

                    End Try

                Next
            End If

            Dim classPing As ClassPollingTime

            ' Polling phase. Each group decides from the tick time whether its rate has elapsed.
            ' Within a due group, a pin is read only when the last rebuild registered tag
            ' addresses for it.
            For Each nvp In m_PollingPins
                classPing = nvp.Value
                ' ClassPollingTime decides from dtNow whether this group's interval is due. A
                ' group that is not due is skipped entirely for this tick.
                If classPing.TimeToPoll(dtNow) = True Then
                    'Now determine if values need read from the device
                    For Each pin As BCMPins In classPing.KeysToPoll.Keys
                        ' A pin in a polling group that has no address block is not read.
                        If m_AddressesAndDelegates.ContainsKey(pin.ToString) = True Then
                            Dim AddressBlock As Dictionary(Of String, Object) = m_AddressesAndDelegates.Item(pin.ToString)
                            'doesn't matter tag type - can be readonly
                            Try
                                'Read the Pin here
                                Dim read As PinValue = m_controller.Read(pin)
                                ' High becomes True and Low becomes False. Tags receive the
                                ' Boolean's string form, "True" or "False", together with True as
                                ' the third argument.
                                Dim value As Boolean = False
                                If read = PinValue.High Then
                                    value = True
                                End If
                                If m_LogTransactionsGPIO = True Then
                                    sbInfo.AppendLine("Read Pin " & pin.ToString & " Value: " & read.ToString)
                                End If

                                ' Update objects whose UpdateValue throws are collected and
                                ' removed after the loop, because a dictionary cannot change while
                                ' it is enumerated. A removed tag gets no more values until a
                                ' later rebuild registers it again.
                                Dim dicRemoves As New List(Of Object)
                                For Each kvp In AddressBlock
                                    Dim adds As ClassDriverInterfaceGPIORuntimeAddressUpdate = kvp.Value
                                    Try
                                        adds.UpdateValue(value.ToString, dtNow, True)
                                    Catch
                                        dicRemoves.Add(kvp.Key)
                                    End Try
                                Next

                                If dicRemoves.Count > 0 Then
                                    For Each strDec In dicRemoves
                                        AddressBlock.Remove(strDec)
                                    Next
                                End If


                            Catch ex As Exception
                                ' A failed read sends Nothing and False to every tag on the pin,
                                ' instead of a value and True, and the same removal rule applies.
                                ' Every failed read is appended to the transaction log.
                                If m_LogTransactionsGPIO = True Then
                                    sbInfo.AppendLine(" Read Exception: " & ex.Message)
                                End If

                                Dim dicRemoves As New List(Of Object)
                                For Each kvp In AddressBlock
                                    Dim adds As ClassDriverInterfaceGPIORuntimeAddressUpdate = kvp.Value
                                    Try
                                        adds.UpdateValue(Nothing, dtNow, False)
                                    Catch
                                        dicRemoves.Add(kvp.Key)
                                    End Try
                                Next

                                If dicRemoves.Count > 0 Then
                                    For Each strDec In dicRemoves
                                        AddressBlock.Remove(strDec)
                                    Next
                                End If

                            End Try
                        End If
                    Next

                End If
            Next


            ' The collected text is written as one transaction entry per tick, and only if
            ' something was appended.
            If m_LogTransactionsGPIO = True Then
                If sbInfo.Length > 0 Then
                    LogTransaction(sbInfo.ToString)
                End If
            End If

            ' A clean tick clears an earlier tick failure and logs it as OK.
            If m_SystemErrorComm02 = True Then
                m_SystemErrorComm02 = False
                LogSystemError(0, False, "GPIO", "Process", "Main", 1, "OK", False, False, "")
            End If

        Catch ex As Exception
            ' Reaching here stops the rest of the tick. Items already taken into the write
            ' snapshot are not queued again.
            Console.WriteLine("{0} : {1}", "TimerRoutine", ex.Message)
            m_SystemErrorComm02 = True
            LogSystemErrorWithStack(0, True, "GPIO", "Process", "Main", 1, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

        End Try
        ' Reset outside the Try, so a failed tick does not block every later tick.
        m_InTimerRoutine = False

    End Sub

    Private m_Connected As Boolean
    Private m_InTimerRoutine As Boolean

    Private m_interrupts As Dictionary(Of Integer, Action)
    ''' <summary>
    ''' Created stopped, with Timeout.Infinite for both due time and period.
    ''' InitializeInstanceFields starts it, and the full-shutdown path of Shutdown stops it.
    ''' </summary>
    Private localTimer As Timer = New Timer(AddressOf TimerRoutine, Nothing, Timeout.Infinite, Timeout.Infinite)

    Private m_controller As GpioController     'GPIO Controller - not a thread based device

    ''' <summary>
    ''' Maps a pin name to the PinMode that pin is currently open in on the controller. Keys are
    ''' BCMPins names, so SetupTagDelegatesInGroup can parse them back to the enum. The dictionary
    ''' also serves as the lock around the rebuild and around Shutdown's close loop.
    ''' </summary>
    Private m_PinsOpened As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Pin names whose last open or write attempt failed. A key stays until a write to that pin
    ''' succeeds or Shutdown runs, and while it is present the same error is not logged again.
    ''' </summary>
    Private m_SystemErrorPins As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Read and open errors, keyed as "Pin &lt;name&gt; Mode &lt;mode&gt;". An entry is cleared
    ''' when a read in that mode succeeds, when the rebuild closes the pin, or at Shutdown.
    ''' </summary>
    Private m_SystemErrorReadPins As New Dictionary(Of String, Object)

    Private InstanceFieldsInitialized As Boolean = False

    ''' <summary>
    ''' The flag is always False on a new instance, so construction always attempts controller
    ''' creation. Exceptions are ignored here, since InitializeInstanceFields logs a controller
    ''' failure itself.
    ''' </summary>
    Friend Sub New()


        'Initialize only once:
        If InstanceFieldsInitialized = False Then
            Try
                Call InitializeInstanceFields()
                InstanceFieldsInitialized = True
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' With RestartShutdown True nothing is done: pins stay open and the timer keeps running, so a
    ''' restart reuses the same controller. A full shutdown closes every open pin and logs a
    ''' Shutdown message for each latched error, so each open error entry is paired with a closing
    ''' one. It also queues alarm entries for configuration errors 002 to 004 when
    ''' IncludeOPCErrorsInAlarms is set, and stops the timer last.
    ''' </summary>
    Friend Sub Shutdown(ByVal RestartShutdown As Boolean)

        If RestartShutdown = True Then
            'DO NOT CLOSE CONTROLLER FOR RESTART - only close in shutdown
        Else

            SyncLock m_PinsOpened
                For Each pin In m_PinsOpened.Keys
                    Try
                        ' Closing errors are ignored so that one failed pin does not leave the
                        ' others open. The dictionary is cleared afterward either way.
                        m_controller.ClosePin(pin)
                    Catch ex As Exception

                    End Try
                Next
                m_PinsOpened.Clear()
            End SyncLock

            Dim strItem As String

            ' Each pin with an open write error gets a Shutdown entry, so the error shows as
            ' ended.
            SyncLock m_SystemErrorPins
                For Each strItem In m_SystemErrorPins.Keys
                    LogSystemError(0, False, "GPIO", "Write", "Pin " & strItem, 1, "Shutdown", False, False, "")
                Next
                m_SystemErrorPins.Clear()
            End SyncLock


            ' Each pin-and-mode read error gets a Shutdown entry under the same key it was raised
            ' with.
            SyncLock m_SystemErrorReadPins
                For Each strItem In m_SystemErrorReadPins.Keys

                    LogSystemError(0, False, "GPIO", "Read", strItem, 1, "Shutdown", False, False, "")
                Next
                m_SystemErrorReadPins.Clear()
            End SyncLock

            ' m_LastNameForSystemError supplies the same source name that was used when the
            ' configuration 001 error was raised.
            If m_SystemErrorGPIOConfig01 = True Then
                m_SystemErrorGPIOConfig01 = False
                LogSystemError(0, False, "GPIO", m_LastNameForSystemError, "Configuration - 001", 1, "Shutdown", False, False, "")

            End If

            If m_SystemErrorGPIOConfig02 = True Then
                m_SystemErrorGPIOConfig02 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Configuration - 002", 2, "Shutdown", False, False, "")

                ' Alarm entries are queued only for configuration errors 002 to 004. The alarm
                ' queue is shared, so it is locked while enqueuing.
                If IncludeOPCErrorsInAlarms = True Then
                    Dim classAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-002", "OPC", "Communications", 0, "GPIO Shutdown", False, 0, Date.UtcNow, 0, False, True)
                    Else
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-002", "OPC", "Communications", 0, "GPIO Shutdown", False, 0, Date.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(classAlarm)
                    End SyncLock

                End If

            End If
            If m_SystemErrorConfig03 = True Then
                m_SystemErrorConfig03 = False
                LogSystemError(0, False, "DriverInterface", "GPIO", "Configuration - 003", 3, "Shutdown", False, False, "")

                If IncludeOPCErrorsInAlarms = True Then
                    Dim classAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-003", "OPC", "Communications", 0, "GPIO Shutdown", False, 0, Date.UtcNow, 0, False, True)
                    Else
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-003", "OPC", "Communications", 0, "GPIO Shutdown", False, 0, Date.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(classAlarm)
                    End SyncLock

                End If

            End If
            If m_SystemErrorConfig04 = True Then
                m_SystemErrorConfig04 = False
                LogSystemError(0, False, "DriverInterface", "GPIO", "Configuration - 004", 4, "Shutdown", False, False, "")

                If IncludeOPCErrorsInAlarms = True Then
                    Dim classAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-004", "OPC", "Communications", 0, "GPIO Shutdown", False, 0, Date.UtcNow, 0, False, True)
                    Else
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-004", "OPC", "Communications", 0, "GPIO Shutdown", False, 0, Date.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(classAlarm)
                    End SyncLock

                End If

            End If
            If m_SystemErrorConfig05 = True Then
                m_SystemErrorConfig05 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Configuration - 005", 5, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig06 = True Then
                m_SystemErrorConfig06 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Configuration - 006", 6, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig07 = True Then
                m_SystemErrorConfig07 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Configuration - 007", 7, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig08 = True Then
                m_SystemErrorConfig08 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Configuration - 008", 8, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig09 = True Then
                m_SystemErrorConfig09 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Configuration - 009", 9, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm01 = True Then
                m_SystemErrorComm01 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 001", 1, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm02 = True Then
                m_SystemErrorComm02 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 002", 2, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm03 = True Then
                m_SystemErrorComm03 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 003", 3, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm04 = True Then
                m_SystemErrorComm04 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 004", 4, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm05 = True Then
                m_SystemErrorComm05 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 005", 5, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm06 = True Then
                m_SystemErrorComm06 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 006", 6, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm07 = True Then
                m_SystemErrorComm07 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 007", 7, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm08 = True Then
                m_SystemErrorComm08 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 008", 8, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm09 = True Then
                m_SystemErrorComm09 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 009", 9, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm10 = True Then
                m_SystemErrorComm10 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 010", 10, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm11 = True Then
                m_SystemErrorComm11 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 011", 11, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm12 = True Then
                m_SystemErrorComm12 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 012", 12, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm13 = True Then
                m_SystemErrorComm13 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 013", 13, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm14 = True Then
                m_SystemErrorComm14 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 014", 14, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm15 = True Then
                m_SystemErrorComm15 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 015", 15, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm16 = True Then
                m_SystemErrorComm16 = False
                LogSystemError(0, False, "GPIO", "GPIO", "Communications - 016", 16, "Shutdown", False, False, "")
            End If

            ' The timer is stopped after the pins are closed. Timer.Change does not wait for a
            ' tick that is already running.
            localTimer.Change(Timeout.Infinite, Timeout.Infinite)

        End If


    End Sub

    ''' <summary>
    ''' Records the new tag set without touching the pins. Keys and values are parallel arrays
    ''' matched by index, and only entries whose DataSource is GPIO are used. On the ready path,
    ''' DriverInterfaceData holds the pin at index 1, the mode at index 2 and the polling rate at
    ''' index 3. Pins are actually opened on the next timer tick, through m_TagsHaveChanged.
    ''' </summary>
    Friend Sub TagConfigChange(DevicesForTagsKeys() As String, DevicesForTagsValues() As ClassDriverInterfaceTagAndDelegate)
        'passes in a list of tags to monitor and a list of tag data classes that can be used to change value through delegate (changes are logged to file)
        'the data classes need to be cross referenced to the keys between DevicesForTagsKeys index and DevicesForTagsValues index

        If m_HasBeenShutdown = True Then
            m_HasBeenShutdown = False
        End If

        If m_LogTransactionsGPIO = True Then
            LogTransaction("GPIO: TagConfigChange")
        End If

        Try

            ' Without a controller, each GPIO tag gets one immediate update of Nothing and False,
            ' and the method returns. m_BCMPinList and m_TagsHaveChanged are left as they were, so
            ' nothing new is polled.
            If m_ControllerReady = False Then
                Dim TimeStamp As Date
                If TimeStampIsUTC Then
                    TimeStamp = Date.UtcNow
                Else
                    TimeStamp = Date.Now
                End If

                For i = 0 To DevicesForTagsKeys.GetLength(0) - 1

                    Dim ptd As ClassDriverInterfaceTagAndDelegate = DevicesForTagsValues(i)

                    If ptd.DataSource = ClassParameter.ParameterSourceType.GPIO = True Then
                        Dim BCM As BCMPins = ptd.DriverInterfaceData(1)
                        Dim CInterval As Integer = ptd.DriverInterfaceData(2)
                        Dim PRate As Double = ptd.DriverInterfaceData(3)

                        ' A temporary update object only delivers that single update to the tag's
                        ' delegate. It is not kept anywhere.
                        Dim addupdate As New ClassDriverInterfaceGPIORuntimeAddressUpdate(BCM, ptd.FullTagPath) With {.UpdateDelegate = ptd.DelegateForValueUpdate}
                        addupdate.UpdateValue(Nothing, TimeStamp, False)

                    End If

                Next
                Exit Sub
            End If

            SyncLock m_BCMPinList
                ' The whole list is rebuilt from the passed arrays, so tags missing from this call
                ' are dropped. Holding the lock keeps SetupTagDelegatesInGroup from reading a
                ' half-built list.
                m_BCMPinList.Clear() 'Stop polling thinks

                For i = 0 To DevicesForTagsKeys.GetLength(0) - 1

                    Dim HostAndTagPath As String = DevicesForTagsKeys(i)

                    Dim ptd As ClassDriverInterfaceTagAndDelegate = DevicesForTagsValues(i)

                    If ptd.DataSource = ClassParameter.ParameterSourceType.GPIO = True Then
                        Dim BCM As BCMPins = ptd.DriverInterfaceData(1)

                        Dim Mode As PinModes = ptd.DriverInterfaceData(2)

                        Dim PRate As Double = ptd.DriverInterfaceData(3)

                        Dim OldKey As ClassGPIOPinMode
                        ' Tags that share a pin and mode share one group, and the group keeps the
                        ' smallest polling rate. For example, two Input tags on one pin with rates
                        ' 1000 and 250 give one group with rate 250 and two update objects, so
                        ' both tags are refreshed at the faster rate. The same pin with two
                        ' different modes makes two groups, and the rebuild opens only one of
                        ' them.
                        If m_BCMPinList.ContainsKey(BCM.ToString & Mode.ToString) = True Then
                            OldKey = m_BCMPinList.Item(BCM.ToString & Mode.ToString)
                            If OldKey.PollingRate > PRate Then
                                OldKey.PollingRate = PRate
                            End If
                        Else
                            OldKey = New ClassGPIOPinMode(BCM, Mode, PRate)
                            m_BCMPinList.Add(BCM.ToString & Mode.ToString, OldKey)
                        End If


                        ' Each tag gets its own update object carrying its pin, full path and
                        ' value delegate. The rebuild registers these objects by FullTagPath.
                        Dim addupdate As New ClassDriverInterfaceGPIORuntimeAddressUpdate(BCM, ptd.FullTagPath)

                        addupdate.UpdateDelegate = ptd.DelegateForValueUpdate

                        OldKey.ListOfDelegates.Add(addupdate)


                    End If

                Next
            End SyncLock

            ' Tells the timer to rebuild on its next tick. It is set only after the list is
            ' complete and the lock has been released.
            m_TagsHaveChanged = True

            ' A successful call clears an earlier configuration 001 error.
            If m_SystemErrorGPIOConfig01 = True Then
                m_SystemErrorGPIOConfig01 = False
                LogSystemError(0, False, "GPIO", m_LastNameForSystemError, "Configuration - 001", 1, "ClassDriverInterfaceGPIORuntime: TagConfigChange: OK", False, False, "")
            End If

        Catch ex As Exception
            ' The system error is logged only on the first failing call, while the transaction log
            ' records every failure.
            If m_SystemErrorGPIOConfig01 = False Then
                m_SystemErrorGPIOConfig01 = True
                m_LastNameForSystemError = "GPIO"
                LogSystemErrorWithStack(0, True, "GPIO", m_LastNameForSystemError, "Configuration - 001", 1, "ClassDriverInterfaceGPIORuntime: TagConfigChange: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            End If
            If m_LogTransactionsGPIO = True Then
                LogTransaction("*** Driver Interface: GPIO ClassDriverInterfaceGPIORuntime: TagConfigChange: Exception: " & ex.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the runtime pin state from m_BCMPinList: the polling groups, the pin-to-tag address
    ''' map and the set of open pins. For each input group it opens or reopens the pin in the
    ''' requested mode and reads it once. That first value goes to every tag in the group, so tags
    ''' do not wait for the first poll, and the tags are then registered for polling. Output groups
    ''' are skipped, and input pins no longer requested are closed at the end. The method runs on
    ''' the timer tick while m_PinsOpened is held.
    ''' </summary>
    Private Sub SetupTagDelegatesInGroup()

        ' Progress marker only. Its last value appears in the messages of both exception handlers,
        ' to show how far the rebuild got.
        Dim Step1 As Integer = 0
        Try
            Step1 = 1
            Dim sbNewStops As New StringBuilder
            If m_LogTransactionsGPIO = True Then
                sbNewStops.AppendLine("Driver Interface: GPIO SetupTagDelegatesInGroup")
            End If

            Step1 = 2

            Step1 = 5


            Step1 = 6

            Dim AddUpdate As ClassDriverInterfaceGPIORuntimeAddressUpdate
            'get next poll value
            Dim dtNow As Date
            If TimeStampIsUTC Then
                dtNow = Date.UtcNow
            Else
                dtNow = Date.Now
            End If

            ' Pins opened or confirmed during this pass, with their mode. A second group asking
            ' for the same pin is refused, and pins absent from this set at the end become
            ' candidates for closing.
            Dim NewPinsOpened As New Dictionary(Of String, Object)
            'Remove ALL Old Polled Values (dictionaries will re add when process tick are called again)
            SyncLock m_BCMPinList

                Step1 = 9

                ' Both maps are rebuilt from scratch, so a tag dropped by TagConfigChange is
                ' neither read nor updated after this pass.
                m_AddressesAndDelegates.Clear()
                m_PollingPins.Clear()


                Step1 = 10

                'setup new criteria

                Step1 = 11


                Step1 = 12

                For Each nvp In m_BCMPinList.Values
                    Dim pGroup As ClassGPIOPinMode = nvp


                    Dim setmode As System.Device.Gpio.PinMode
                    ' Maps the interface's PinModes values onto the controller's PinMode. A mode
                    ' outside these four cases leaves setmode at the enum's default.
                    Select Case pGroup.PinMode
                        Case PinModes.Input
                            setmode = System.Device.Gpio.PinMode.Input
                        Case PinModes.InputPullDown
                            setmode = System.Device.Gpio.PinMode.InputPullDown
                        Case PinModes.InputPullUp
                            setmode = System.Device.Gpio.PinMode.InputPullUp
                        Case PinModes.Output
                            setmode = System.Device.Gpio.PinMode.Output
                    End Select

                    ' A failure in one group is caught here so the remaining groups are still set
                    ' up. It raises the configuration 004 error once.
                    Try

                        Step1 = 13

                        Step1 = 14

                        ' Output groups are left out of this pass: they are not polled, opened or
                        ' added to NewPinsOpened, and their tags are not registered.
                        If pGroup.PinMode <> PinModes.Output Then

                            Dim PollGrp As ClassPollingTime
                            ' Groups are merged by the rate's string. For example, two pins with
                            ' rate 500 share one ClassPollingTime and are read in the same tick.
                            If m_PollingPins.ContainsKey(pGroup.PollingRate.ToString) = True Then
                                PollGrp = m_PollingPins.Item(pGroup.PollingRate.ToString)
                            Else
                                PollGrp = New ClassPollingTime(pGroup.PollingRate)
                                m_PollingPins.Add(pGroup.PollingRate.ToString, PollGrp)
                            End If

                            If PollGrp.KeysToPoll.ContainsKey(pGroup.BCMPin.ToString) = False Then
                                PollGrp.KeysToPoll.Add(pGroup.BCMPin.ToString, True)
                            End If


                            'Need to open ites pin some way
                            If m_LogTransactionsGPIO = True Then
                                sbNewStops.AppendLine(" Pin: " & pGroup.BCMPin.ToString & " Mode: " & pGroup.PinMode.ToString)
                            End If

                            Step1 = 32


                            Dim ControllerOK As Boolean = False
                            ' The pin can end up in one of four ways. A pin already claimed in
                            ' this pass is refused. A pin open in a different mode is closed and
                            ' reopened, if that mode is supported. A pin open in the same mode is
                            ' reused as it is. A pin not yet open is opened, if the mode is
                            ' supported. Only reuse, reopen and open set ControllerOK.
                            If NewPinsOpened.ContainsKey(pGroup.BCMPin.ToString) = False Then
                                If m_PinsOpened.ContainsKey(pGroup.BCMPin.ToString) = True Then
                                    Dim pm As PinMode = m_PinsOpened.Item(pGroup.BCMPin.ToString)
                                    If pm <> setmode Then
                                        ' If the mode is not supported, the error is logged once
                                        ' under the pin-and-mode key and the pin keeps its current
                                        ' mode.
                                        If m_controller.IsPinModeSupported(pGroup.BCMPin, setmode) = True Then

                                            Step1 = 33

                                            'close and reopen in proper mode
                                            m_controller.ClosePin(pGroup.BCMPin)
                                            m_controller.OpenPin(pGroup.BCMPin, setmode)
                                            ' Updates the recorded mode, so that writes and later
                                            ' rebuilds see the pin's new mode.
                                            m_PinsOpened.Item(pGroup.BCMPin.ToString) = setmode


                                            NewPinsOpened.Add(pGroup.BCMPin.ToString, setmode)
                                            ControllerOK = True

                                        Else
                                            SyncLock m_SystemErrorReadPins
                                                Dim strErr As String = "Pin " & pGroup.BCMPin.ToString & " Mode " & pGroup.PinMode.ToString
                                                If m_SystemErrorReadPins.ContainsKey(strErr) = False Then
                                                    m_SystemErrorReadPins.Add(strErr, True)
                                                    LogSystemErrorWithStack(0, True, "GPIO", "Read", strErr, 1, "Pin " & pGroup.BCMPin.ToString & " does not support Mode " & pGroup.PinMode.ToString & " and cannot be opened.", False, False, "", New StackFrame(0, True))
                                                End If
                                            End SyncLock
                                        End If
                                    Else
                                        'they're the same already
                                        NewPinsOpened.Add(pGroup.BCMPin.ToString, setmode)
                                        ControllerOK = True
                                    End If


                                Else

                                    ' If the mode is not supported, nothing is logged here.
                                    ' ControllerOK stays False, so the group's tags simply receive
                                    ' Nothing and False below.
                                    If m_controller.IsPinModeSupported(pGroup.BCMPin, setmode) = True Then

                                        Step1 = 34

                                        m_controller.OpenPin(pGroup.BCMPin, setmode)

                                        m_PinsOpened.Add(pGroup.BCMPin.ToString, setmode)

                                        NewPinsOpened.Add(pGroup.BCMPin.ToString, setmode)
                                        ControllerOK = True

                                    End If

                                End If
                            Else
                                'already been added ERROR - cant open as another mode
                                Dim pm As PinMode = NewPinsOpened.Item(pGroup.BCMPin.ToString)
                                ' Logged once per pin and mode. For example, if one group asks for
                                ' a pin as InputPullUp and another asks for the same pin as Input,
                                ' the group reached first in m_BCMPinList opens the pin and the
                                ' other is refused.
                                SyncLock m_SystemErrorReadPins
                                    Dim strErr As String = "Pin " & pGroup.BCMPin.ToString & " Mode " & pGroup.PinMode.ToString
                                    If m_SystemErrorReadPins.ContainsKey(strErr) = False Then
                                        m_SystemErrorReadPins.Add(strErr, True)
                                        LogSystemErrorWithStack(0, True, "GPIO", "Read", strErr, 1, "Pin " & pGroup.BCMPin.ToString & " was already opened in Mode " & pm.ToString & " cannot open as Mode " & pGroup.PinMode.ToString, False, False, "", New StackFrame(0, True))
                                    End If
                                End SyncLock

                            End If

                            ' Initial read, so tags get the current level at once instead of
                            ' waiting for their polling group to fall due. A successful read
                            ' clears any earlier read error for this pin and mode.
                            If ControllerOK = True Then
                                'Read the value
                                Dim Value As Boolean = False
                                Dim ValueB As Boolean = False
                                Dim ReadOK As Boolean = False
                                Try
                                    Dim readv As PinValue = m_controller.Read(pGroup.BCMPin)
                                    ReadOK = True
                                    If readv = PinValue.High Then
                                        ValueB = True
                                    End If
                                    SyncLock m_SystemErrorReadPins
                                        If m_SystemErrorReadPins.Count > 0 Then
                                            Dim strErr As String = "Pin " & pGroup.BCMPin.ToString & " Mode " & pGroup.PinMode.ToString
                                            If m_SystemErrorReadPins.ContainsKey(strErr) = True Then
                                                m_SystemErrorReadPins.Remove(strErr)
                                                LogSystemError(0, False, "GPIO", "Read", strErr, 1, "Pin " & pGroup.BCMPin.ToString & " Read OK", False, False, "")
                                            End If
                                        End If
                                    End SyncLock

                                Catch ex As Exception
                                    'Can't read pin - swallow this
                                    'something wrong - maybe reboot recovery required - hopfully driver doesn't crash or nothing gets reported

                                    SyncLock m_SystemErrorReadPins
                                        Dim strErr As String = "Pin " & pGroup.BCMPin.ToString & " Mode " & pGroup.PinMode.ToString
                                        If m_SystemErrorReadPins.ContainsKey(strErr) = False Then
                                            m_SystemErrorReadPins.Add(strErr, True)
                                            LogSystemErrorWithStack(0, True, "GPIO", "Read", strErr, 1, "Pin " & pGroup.BCMPin.ToString & " Read Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                        End If
                                    End SyncLock

                                End Try


                                ' Registers each tag of the group under the pin name and its
                                ' FullTagPath. A repeated path replaces the earlier entry, so each
                                ' tag path keeps a single update object per pin.
                                For Each AddUpdate In pGroup.ListOfDelegates

                                    If m_AddressesAndDelegates.ContainsKey(pGroup.BCMPin.ToString) = True Then
                                        Dim addunp As Dictionary(Of String, Object) = m_AddressesAndDelegates.Item(pGroup.BCMPin.ToString)
                                        If addunp.ContainsKey(AddUpdate.FullTagPath) = True Then
                                            'overwrite this dictionary value
                                            addunp.Item(AddUpdate.FullTagPath) = AddUpdate
                                        Else
                                            addunp.Add(AddUpdate.FullTagPath, AddUpdate)

                                        End If
                                    Else

                                        Step1 = 27


                                        Dim addunp As New Dictionary(Of String, Object)
                                        addunp.Add(AddUpdate.FullTagPath, AddUpdate)
                                        m_AddressesAndDelegates.Add(pGroup.BCMPin.ToString, addunp)
                                    End If

                                    ' Exceptions from a tag's update are ignored here. The polling
                                    ' loop in TimerRoutine instead removes a tag whose update
                                    ' throws.
                                    Try
                                        If ReadOK Then
                                            AddUpdate.UpdateValue(ValueB.ToString, dtNow, True)
                                        Else
                                            AddUpdate.UpdateValue(Nothing, dtNow, False)
                                        End If

                                    Catch
                                    End Try

                                Next
                            Else 'Else Controller Not OK (see above)
                                ' If the pin could not be opened, every tag in the group gets
                                ' Nothing and False and none is registered. They are not polled
                                ' until a later rebuild opens the pin.
                                For Each AddUpdate In pGroup.ListOfDelegates
                                    Try
                                        AddUpdate.UpdateValue(Nothing, dtNow, False)
                                    Catch
                                    End Try
                                Next
                            End If  'NotOK

                            Step1 = 24

                            Step1 = 25

                            ' A group that completed clears an earlier configuration 004 error,
                            ' and queues an OK alarm entry if alarms are enabled.
                            If m_SystemErrorConfig04 = True Then
                                m_SystemErrorConfig04 = False
                                LogSystemError(0, False, "DriverInterface", "GPIO", "Configuration - 004", 4, "SetupTagDelegatesInGroup: OK", False, False, "")

                                If IncludeOPCErrorsInAlarms = True Then
                                    Dim classAlarm As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-004", "OPC", "Communications", 0, "GPIO SetupTagDelegatesInGroup - 4: OK", False, 0, Date.UtcNow, 0, False, True)
                                    Else
                                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-004", "OPC", "Communications", 0, "GPIO SetupTagDelegatesInGroup - 4: OK", False, 0, Date.Now, 0, False, True)
                                    End If
                                    SyncLock OASAlarms.AlarmsToProcessQueue
                                        OASAlarms.AlarmsToProcessQueue.Enqueue(classAlarm)
                                    End SyncLock

                                End If

                            End If
                        End If


                    Catch axe As Exception
                        If m_SystemErrorConfig04 = False Then
                            m_SystemErrorConfig04 = True
                            Dim strErr As String = "Exception: " & axe.Message
                            ' Driver error text starting with Error 13 is replaced with
                            ' instructions for adding a device permission rule and rebooting.
                            If strErr.StartsWith("Exception: Error 13 initializing the Gpio driver") Then
                                strErr = "See OAS Knowledge Base - GPIO to add oas-gpio.rules to etc/udev/rules.d/" & Chr(13) & Chr(10) & "SUBSYSTEM==""gpio*"", PROGRAM=""/bin/sh -c 'chown -R root:oasuser3 /dev/gpiomem && chmod -R 660 /dev/gpiomem'""" & Chr(13) & Chr(10) & "Reboot after file is added."
                            End If
                            LogSystemErrorWithStack(0, True, "DriverInterface", "GPIO", "Configuration - 004", 4, "SetupTagDelegatesInGroup: Pin: " & pGroup.BCMPin.ToString & " Step: " & Step1.ToString & Chr(13) & Chr(10) & strErr, False, False, "", New StackFrame(0, True))

                            If IncludeOPCErrorsInAlarms = True Then
                                Dim classAlarm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    classAlarm = New ClassAlarmToProcess("GPIO_Configuration-004", "OPC", "Communications", 0, "GPIO SetupTagDelegatesInGroup - 4: Step: " & Step1.ToString & " Exception: " & axe.Message, True, 0, Date.UtcNow, 0, False, True)
                                Else
                                    classAlarm = New ClassAlarmToProcess("GPIO_Configuration-004", "OPC", "Communications", 0, "GPIO SetupTagDelegatesInGroup - 4: Step: " & Step1.ToString & " Exception: " & axe.Message, True, 0, Date.Now, 0, False, True)
                                End If
                                SyncLock OASAlarms.AlarmsToProcessQueue
                                    OASAlarms.AlarmsToProcessQueue.Enqueue(classAlarm)
                                End SyncLock

                            End If

                        End If
                        If m_LogTransactionsGPIO = True Then
                            LogTransaction("*** Driver Interface: GPIO SetupTagDelegatesInGroup: Pin: " & pGroup.BCMPin.ToString & " Step: " & Step1.ToString & " Exception: " & axe.Message)
                        End If

                    End Try

                Next

                Step1 = 28
            End SyncLock

            Step1 = 29

            'remove any pins open but not read to anymore in NewPinsOpened
            Dim listToRemove As New List(Of Object)


            ' Close step. Any pin still recorded as open, but neither opened nor confirmed in this
            ' pass, is closed. Output pins are the exception: they were opened by writes and stay
            ' open. Keys are parsed back to BCMPins for ClosePin, and pins to close are collected
            ' first because m_PinsOpened cannot change while it is being enumerated.
            For Each kvp In m_PinsOpened
                Dim pin As BCMPins = System.Enum.Parse(GetType(BCMPins), kvp.Key)
                If NewPinsOpened.ContainsKey(pin.ToString) = False Then
                    If CType(kvp.Value, PinMode) <> PinMode.Output Then
                        listToRemove.Add(pin)
                    End If
                End If
            Next

            ' Closing a pin also clears its read errors. Every entry starting with "Pin <name>
            ' Mode" is removed and logged as closed, since the pin is no longer polled.
            SyncLock m_SystemErrorReadPins
                For Each lpin As BCMPins In listToRemove
                    Try
                        If m_LogTransactionsGPIO = True Then
                            sbNewStops.AppendLine("Closing Pin " & lpin.ToString & " in SetupTagDelegatesInGroup because ")
                        End If

                        m_controller.ClosePin(lpin)

                        m_PinsOpened.Remove(lpin.ToString)


                        Dim remove As New List(Of Object)
                        If m_SystemErrorReadPins.Count > 0 Then
                            For Each kvp In m_SystemErrorReadPins
                                Dim strerr As String = kvp.Key
                                If strerr.StartsWith("Pin " & lpin.ToString & " Mode") Then
                                    remove.Add(strerr)
                                End If

                            Next
                        End If
                        For Each strr In remove
                            If m_SystemErrorReadPins.ContainsKey(strr) = True Then
                                'remove the error value since this pin shouldn't be polled anymore
                                m_SystemErrorReadPins.Remove(strr)
                                LogSystemError(0, False, "GPIO", "Read", strr, 1, strr & " removed and closed.", False, False, "")
                            End If
                        Next

                    Catch
                    End Try
                Next
            End SyncLock


            ' All rebuild details go into a single transaction entry.
            If m_LogTransactionsGPIO = True Then
                If sbNewStops.Length > 0 Then
                    LogTransaction(sbNewStops.ToString)
                End If
            End If

            ' A full pass with no outer exception clears an earlier configuration 003 error.
            If m_SystemErrorConfig03 = True Then
                m_SystemErrorConfig03 = False
                LogSystemError(0, False, "DriverInterface", "GPIO", "Configuration - 003", 3, "SetupTagDelegatesInGroup: OK", False, False, "")

                If IncludeOPCErrorsInAlarms = True Then
                    Dim classAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-003", "OPC", "Communications", 0, "GPIO SetupTagDelegatesInGroup - 3: OK", False, 0, Date.UtcNow, 0, False, True)
                    Else
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-003", "OPC", "Communications", 0, "GPIO SetupTagDelegatesInGroup - 3: OK", False, 0, Date.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(classAlarm)
                    End SyncLock

                End If
            End If


        Catch ex As Exception
            ' Failures outside the per-group handler, such as those in the close step, raise
            ' configuration 003 once.
            If m_SystemErrorConfig03 = False Then
                m_SystemErrorConfig03 = True
                Dim strEx = "Exception: " & ex.Message
                If strEx.StartsWith("Exception: Error 13 initializing the Gpio driver") = True Then
                    strEx = "See OAS Knowledge Base - GPIO to add oas-gpio.rules to etc/udev/rules.d/" & Chr(13) & Chr(10) & "SUBSYSTEM==""gpio*"", PROGRAM=""/bin/sh -c 'chown -R root:oasuser3 /dev/gpiomem && chmod -R 660 /dev/gpiomem'""" & Chr(13) & Chr(10) & "Reboot after file is added."
                End If
                LogSystemErrorWithStack(0, True, "DriverInterface", "GPIO", "Configuration - 003", 3, "SetupTagDelegatesInGroup: Step: " & Step1.ToString & " " & strEx, False, False, "", New StackFrame(0, True))

                If IncludeOPCErrorsInAlarms = True Then
                    Dim classAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-003", "OPC", "Communications", 0, "GPIO SetupTagDelegatesInGroup - 3: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, True)
                    Else
                        classAlarm = New ClassAlarmToProcess("GPIO_Configuration-003", "OPC", "Communications", 0, "GPIO SetupTagDelegatesInGroup - 3: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0, Date.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(classAlarm)
                    End SyncLock

                End If
            End If
            ' The transaction message always appends the permission instructions, whatever the
            ' exception was.
            If m_LogTransactionsGPIO = True Then
                LogTransaction("*** Driver Interface: GPIO SetupTagDelegatesInGroup: Step: " & Step1.ToString & " Exception: " & ex.Message & Chr(13) & Chr(10) & "See OAS Knowledge Base - GPIO to add oas-gpio.rules to etc/udev/rules.d/" & Chr(13) & Chr(10) & "SUBSYSTEM==""gpio*"", PROGRAM=""/bin/sh -c 'chown -R root:oasuser3 /dev/gpiomem && chmod -R 660 /dev/gpiomem'""" & Chr(13) & Chr(10) & "Reboot after file is added.")
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Only queues the request; the write happens on a later timer tick, and errors go to the error
    ''' log, not to the caller. DriverSpecificInfo must follow the layout the timer reads: the pin
    ''' at index 2, kind code 3 at index 3 for an output write, and the Boolean value at index 4.
    ''' </summary>
    Friend Sub WriteValue(DriverSpecificInfo() As Object)
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)

        End SyncLock

    End Sub

End Class
