' Drains queued device readings into tag-update delegates, then runs the end-of-cycle housekeeping
' for a driver runtime: force-failover handling, failover-state and status tags, quality changes
' when the driver is disabled or disconnected, and recovery logging. TimerStep_PostDeviceRead
' handles the incoming values and watches the UDI comm counter, and TimerStep_Epilogue runs after
' it to apply enable, quality and connection changes. Both take a DriverRuntimeState that carries
' the cycle's flags and times. Class fields such as m_FailoverStateLastWritten,
' m_PreviousEnableToUse and m_AddValuesPostedAsBad remember what was last written or posted, so
' each change is written once and not on every cycle.
Imports System.Device.Gpio
Imports System.IO.Ports
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports AutomatedSolutions.ASCommStd
Imports Azure
Imports Azure.Core
Imports Azure.Identity
Imports Azure.Messaging.EventHubs
Imports Azure.Messaging.EventHubs.Producer
Imports BACnet
Imports BACnet.Event
Imports CIPLibrary.CIP
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MongoDB.Driver.Core.Authentication
Imports MTConnect.Clients
Imports MTConnect.Clients.Rest
Imports MTConnect.Devices
Imports MTConnect.Observations.Events
Imports MTConnect.Observations.Samples
Imports MTConnect.Observations.TimeSeries
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports NModbus
Imports NModbus.Base
Imports NModbus.IO
Imports NModbus.Utility
Imports ZalreZo.OPCUASecurity
Imports ZalreZo.OPCUAServerComm
Imports ProtoBuf

Partial Public Class ClassDriverInterfaceRuntime

#Region "State Machine Steps"

#Region "Post Device Read State Machine"

    ''' <summary>
    ''' Posts queued raw values to their tags, arms Modbus devices listed for a reset, then checks
    ''' on the timed check whether the UDI comm counter has stopped moving. The queue holds Object()
    ''' batches, and each element of a batch is a record of name, value array, timestamp and
    ''' quality.
    ''' </summary>
    Private Sub TimerStep_PostDeviceRead(ByVal state As DriverRuntimeState)

        state.StepNumber = 36

        ' ---------------------------------------------------------------------
        'Process any message responses -- parsing names back into tag updates
        ' ---------------------------------------------------------------------
        If m_RawValuesAvailable = True Then

            ' The flag is cleared before the queue is drained, so a flag raised while draining is
            ' still set for the next cycle.
            state.StepNumber = 37

            'ASSUMING: no other thread is also updating the m_RawValues variable

            m_RawValuesAvailable = False

            'Loop through the raw values list -- moving any items to local list
            Dim CopyOfRawValues As New List(Of Object)

            ' Each dequeued item is moved into a local list so the loop below works on a fixed set
            ' even if more items are queued meanwhile.
            Dim ValuesToPost As Object()
            While m_RawValues.TryDequeue(ValuesToPost)
                CopyOfRawValues.Add(ValuesToPost)
            End While

            Dim ValuesToPostArray As Object() = CopyOfRawValues.ToArray()

            Dim ArrayLen As Integer = ValuesToPostArray.GetLength(0)

            ' An empty queue means no log entry and no delegate calls, even though the flag was
            ' set.
            If ArrayLen > 0 Then
                'Loop through the list of values to process
                state.StepNumber = 38

                Dim LogUserDefinedTransactions As Boolean = False

                Dim StrBuilder As System.Text.StringBuilder

                ' The transaction text is built only when UDI transaction logging is switched on
                ' and this runtime is a UDI driver; otherwise StrBuilder stays unset and every
                ' append below is skipped.
                If ModuleCommon.m_LogUDITransactions = True Then
                    If m_Driver = DriverTypes.UDI Then
                        LogUserDefinedTransactions = True
                        StrBuilder = New System.Text.StringBuilder()
                        StrBuilder.AppendLine("Values Received:")
                    End If
                End If

                For Each vales_Array As Object() In ValuesToPostArray

                    ' Element layout: index 0 is the tag name, 1 the value array, 2 the timestamp
                    ' and 3 the quality, with True meaning good.
                    For Each vales_Element As Object() In vales_Array
                        'Parse the Tag Name, Tag Value List, Tag Time, Tag Quality
                        Dim TagName As String = vales_Element(0)

                        If LogUserDefinedTransactions Then
                            StrBuilder.Append(" Tag Name:")
                            StrBuilder.AppendLine(TagName)
                        End If

                        ' Subscribed tags are checked first, so a name found in both
                        ' m_TagConfigAll and m_UDIDeviceReadTags goes only to the subscription
                        ' delegate.
                        If m_TagConfigAll.ContainsKey(TagName) Then
                            'Process a tag in our subscription list
                            state.StepNumber = 45

                            Dim TagValueList() As Object = vales_Element(1)

                            Dim TagTime As Date = vales_Element(2)

                            Dim TagQuality As Boolean = vales_Element(3)

                            'Change 12.20.23
                            If LogUserDefinedTransactions = True Then

                                ' Only the first entry of the value array is logged; if it cannot
                                ' be turned into text, the exception is swallowed and the rest of
                                ' the record is still logged.
                                If TagQuality = True Then

                                    StrBuilder.AppendLine(" Quality: Good")
                                    StrBuilder.Append(" Timestamp: ")
                                    StrBuilder.AppendLine(TagTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                    Try
                                        StrBuilder.Append(" Value: ")
                                        StrBuilder.AppendLine(TagValueList(0).ToString())
                                    Catch ex As Exception

                                    End Try

                                Else
                                    StrBuilder.AppendLine(" Quality: Bad")
                                End If

                                StrBuilder.AppendLine("")

                            End If

                            'Post value update to device service
                            Dim ExistingData As ClassDriverInterfaceTagAndDelegate = m_TagConfigAll.Item(TagName)

                            ' A delegate that throws is ignored, so one failing tag does not stop
                            ' the rest of the batch from posting.
                            Try

                                ExistingData.DelegateForValueUpdate.Invoke(TagValueList, TagTime, TagQuality, False)

                            Catch ex As Exception

                            End Try

                        Else

                            state.StepNumber = 46

                            ' Names not subscribed are tried against the device-read tags, which
                            ' post through their own delegate with the same arguments.
                            If m_UDIDeviceReadTags.ContainsKey(TagName) Then
                                state.StepNumber = 47

                                Dim TagValueList() As Object = vales_Element(1)

                                Dim TagTime As Date = vales_Element(2)

                                Dim TagQuality As Boolean = vales_Element(3)

                                'Change 12.20.23
                                If LogUserDefinedTransactions = True Then

                                    If TagQuality = True Then

                                        StrBuilder.AppendLine(" Device Read")
                                        StrBuilder.AppendLine(" Quality: Good")
                                        StrBuilder.Append(" Timestamp: ")
                                        StrBuilder.AppendLine(TagTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                        Try
                                            StrBuilder.Append(" Value: ")
                                            StrBuilder.AppendLine(TagValueList(0).ToString())
                                        Catch ex As Exception

                                        End Try

                                    Else
                                        StrBuilder.AppendLine(" Quality: Bad")
                                    End If

                                    StrBuilder.AppendLine("")

                                End If

                                'Post value update to device service
                                Dim ExistingData As ClassDriverInterfaceTagAndDelegate = m_UDIDeviceReadTags.Item(TagName)

                                Try

                                    ExistingData.DelegateForValueUpdate.Invoke(TagValueList, TagTime, TagQuality, False)

                                Catch ex As Exception

                                End Try

                            Else

                                ' A name found in neither dictionary is only noted in the log and
                                ' is otherwise dropped.
                                If LogUserDefinedTransactions = True Then
                                    StrBuilder.AppendLine(" *** Tag not found in Subscription or Device Read")
                                    StrBuilder.AppendLine("")
                                End If


                            End If

                        End If

                    Next

                Next

                ' One log entry is written per drain, covering every batch taken from the queue in
                ' this call.
                If LogUserDefinedTransactions = True Then
                    OASLogs.LogUDITransaction(StrBuilder.ToString())
                End If

            End If


        End If

        'Handle devices that need to be reset on the next poll
        'Support to make sure that multiple overlapping devices are not triggered
        If state.LocalListOfModbusDevicesToResetLastPoll.Count > 0 Then

            If Not m_ModbusDriverInterface Is Nothing Then

                ' Each listed slave id that still exists in the ordered device list has every
                ' memory type and address group stamped; ids no longer present are skipped.
                For Each slaveId As Integer In state.LocalListOfModbusDevicesToResetLastPoll.Values

                    If m_ModbusDriverInterface.ModbusDevicesOrderedList.ContainsKey(slaveId) Then

                        Dim ListOfModbusTags As Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object) = m_ModbusDriverInterface.ModbusDevicesOrderedList.Item(slaveId)

                        For Each kvp As KeyValuePair(Of ClassParameterModbusTag.ModbusMemoryTypes, Object) In ListOfModbusTags

                            Dim ModbusMemoryType As ClassParameterModbusTag.ModbusMemoryTypes = kvp.Key

                            Dim ListOfDevice_Addresses As Dictionary(Of String, Object) = kvp.Value

                            For Each kvp2 As KeyValuePair(Of String, Object) In ListOfDevice_Addresses

                                'Stamp the runtime object with a current default last read time
                                Dim ModbusDriverDevice As ClassDriverInterfaceModbusRuntimeObjects = kvp2.Value

                                ' The time is set a thousand years before state.CurrentTime, far
                                ' earlier than any real poll time, so any elapsed-since-last-poll
                                ' comparison sees a huge interval.
                                ModbusDriverDevice.LastPollTime = state.CurrentTime.AddYears(-1000)

                            Next

                        Next

                    End If

                Next

            End If

        End If

        state.StepNumber = 39


        ' ----------------------------------------------------------------------
        'Handle re-initializing tags if we go stale for a large period of time
        ' ----------------------------------------------------------------------

        If state.LocalTimeForCheck = True And m_EnableToUse = True Then

            ' The comm-count watchdog runs only on the timed check while the driver is enabled to
            ' use; other drivers reset the stuck counter.
            If m_Driver = DriverTypes.UDI Then
                state.StepNumber = 40
                'We need to make sure we are getting good values - on some failures, readings are not good - the time may not update
                'So, we will track if the commcount is changing on an interval - if it gets stuck - we will fail over
                Dim CommCount As Long = OASUDI.GetUDIHolderValue(m_UDIType, m_UDIMachineName, "CommCount", False)

                ' Worked case: if CommCount reads 500 on eleven checks in a row, the first read
                ' stores 500, the next ten raise the counter to 10 and post bad quality once, and
                ' later reads push it to 11 and beyond without posting again.
                If CommCount = m_LastUDIDriverCount Then
                    'No change in comm count
                    m_UDIDriverCountIsSameCount += 1

                    If m_UDIDriverCountIsSameCount = 10 Then
                        'We set bad quality and if no failover - exit this task
                        Dim UpdatedDateTime As Date = DateTime.Now

                        ' A one-element array holding Nothing is sent with bad quality and the
                        ' current local time to every subscribed and device-read tag.
                        Dim values(0) As Object
                        For Each kvp As ClassDriverInterfaceTagAndDelegate In m_TagConfigAll.Values
                            Try
                                kvp.DelegateForValueUpdate.Invoke(values, UpdatedDateTime, False, False)
                            Catch ex As Exception
                                'And exceptions will need to be handled on the other side..
                            End Try
                        Next

                        For Each kvp As ClassDriverInterfaceTagAndDelegate In m_UDIDeviceReadTags.Values
                            Try
                                kvp.DelegateForValueUpdate.Invoke(values, UpdatedDateTime, False, False)
                            Catch ex As Exception
                                'And exceptions will need to be handled on the other side..
                            End Try
                        Next


                    End If
                Else
                    ' A moving counter is stored and the stuck count reset; the early Return only
                    ' skips the closing End Ifs, because nothing else follows in this method.
                    m_LastUDIDriverCount = CommCount
                    m_UDIDriverCountIsSameCount = 0
                    Return
                End If

            Else
                ' Non-UDI drivers keep the counter at zero, so a later switch to UDI starts a
                ' fresh count.
                m_UDIDriverCountIsSameCount = 0
            End If

        End If


    End Sub

#End Region

#Region "Epilogue"

    ''' <summary>
    ''' Runs at the end of each timer cycle in this order: force failover, failover status tag,
    ''' Kafka comm status, quality changes on enable or quality-setting changes, one-time bad
    ''' quality on disconnect, and the recovery log for system error 004.
    ''' </summary>
    Private Sub TimerStep_Epilogue(ByVal state As DriverRuntimeState)


        'Handle any force failover changes
        ApplyForceFailover()

        'Update any other failover states that must be updated each cycle
        UpdateFailoverStateForChannelDriver()

        UpdateCommStatusForKafka()

        'Handle changing enabled states -- need to apply good or bad quality to tag updates

        If Not (m_PreviousEnableToUse = m_EnableToUse) Or Not (m_PreviousGoodQualityWhenDisabled = m_GoodQualityWhenDisabled) Then
            'State changed

            'Something changed
            If m_EnableToUse = False Then

                ' UpdateEnabledState(False) runs only when the enable flag itself changed; a
                ' change to just the good-quality-when-disabled setting re-posts quality without
                ' rewriting the status tags.
                If Not m_PreviousEnableToUse = m_EnableToUse Then
                    'We are just disabled/Or enabled to use  -- all else is ok

                    UpdateEnabledState(False)
                End If


                'We are disabled -- we may or may not post good quality
                If m_GoodQualityWhenDisabled = True Then

                    'We need to post good quality and send a default value with the data
                    'Should we send reset values (possibly) to the devices??

                    For Each ExistingData As ClassDriverInterfaceTagAndDelegate In m_TagConfigAll.Values

                        Try

                            ' Worked case: going from enabled to disabled with
                            ' m_GoodQualityWhenDisabled True writes False to the status tags, then
                            ' posts Nothing with good quality to every subscribed tag; flipping
                            ' the setting later while still disabled re-posts the same with bad
                            ' quality.
                            ExistingData.DelegateForValueUpdate.Invoke(Nothing, state.CurrentTimeForUpdates, True, False)

                        Catch ex As Exception
                            'we need a way too send this error to the system though
                            'Why???
                        End Try

                    Next

                Else
                    'We need to post bad quality and send a default value with the data
                    'Should we send reset values (possibley) to the devices??

                    For Each ExistingData As ClassDriverInterfaceTagAndDelegate In m_TagConfigAll.Values

                        Try

                            ExistingData.DelegateForValueUpdate.Invoke(Nothing, state.CurrentTimeForUpdates, False, False)
                        Catch ex As Exception
                            'we need a way too send this error to the system though
                            'Why???
                        End Try

                    Next

                End If


                ' Modbus address updates have their PostedOnce flag cleared at every start address
                ' of every device, so that state starts over after the enable change.
                Select Case m_Driver

                    Case DriverTypes.Modbus

                        'Reset the device polled flag on all devices - in case this is a flapping condition
                        If Not m_ModbusDriverInterface Is Nothing Then

                            For Each PollList As KeyValuePair(Of Integer, Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object)) In m_ModbusDriverInterface.ModbusDevicesOrderedList

                                Dim ListOfModbusTags As Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object) = PollList.Value

                                For Each kvp As KeyValuePair(Of ClassParameterModbusTag.ModbusMemoryTypes, Object) In ListOfModbusTags

                                    Dim ModbusMemoryType As ClassParameterModbusTag.ModbusMemoryTypes = kvp.Key

                                    Dim ListOfDevice_Addresses As Dictionary(Of String, Object) = kvp.Value

                                    For Each kvp2 As KeyValuePair(Of String, Object) In ListOfDevice_Addresses

                                        Dim poll_address As Integer = kvp2.Key
                                        Dim ModbusDriverDevice As ClassDriverInterfaceModbusRuntimeObjects = kvp2.Value

                                        For i As Integer = 0 To ModbusDriverDevice.ListOfStartingAddressesForPoll.Count - 1

                                            Dim StartAddress As UInt16 = ModbusDriverDevice.ListOfStartingAddressesForPoll.Item(i)
                                            Dim Length As UInt16 = ModbusDriverDevice.ListOfLengthForPoll.Item(i)

                                            Dim UpdateRecord As SortedDictionary(Of Integer, List(Of Object)) = ModbusDriverDevice.ListOfUpdates.Item(i)

                                            For Each subscribeList As List(Of Object) In UpdateRecord.Values

                                                For Each _RuntimeObj As ClassDriverInterfaceModbusRuntimeAddressUpdate In subscribeList
                                                    _RuntimeObj.PostedOnce = False
                                                Next

                                            Next

                                        Next

                                    Next

                                Next

                            Next

                        End If


                End Select

            Else

                'We are enabled again -- good to go

                'We will just update again on next cycle

            End If

            ' Storing the current values makes this block run once per change rather than every
            ' cycle; re-enabling only stores them, leaving the next poll to post fresh values.
            m_PreviousEnableToUse = m_EnableToUse
            m_PreviousGoodQualityWhenDisabled = m_GoodQualityWhenDisabled

        End If

        'Check if we need to post bad quality to all addresses due to a bad connection
        If state.LocalAllValuesAreBad = True Then
            'We are disconnected
            If m_AddValuesPostedAsBad = False Then
                ' The disconnect message is logged only when Modbus logging is on for this cycle.
                If state.LogModbus = True Then
                    OASLogs.LogCustomString("Driver-" + m_Name, "All values are posted as bad")
                End If

                ' The latch is set before posting, so bad quality goes out once per disconnect;
                ' nothing in this method clears it.
                m_AddValuesPostedAsBad = True

                'Set each tag as bad quality
                Select Case m_Driver

                    Case DriverTypes.Modbus

                        If Not m_ModbusDriverInterface Is Nothing Then

                            For Each PollList As KeyValuePair(Of Integer, Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object)) In m_ModbusDriverInterface.ModbusDevicesOrderedList

                                Dim ListOfModbusTags As Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object) = PollList.Value

                                For Each kvp As KeyValuePair(Of ClassParameterModbusTag.ModbusMemoryTypes, Object) In ListOfModbusTags

                                    Dim ModbusMemoryType As ClassParameterModbusTag.ModbusMemoryTypes = kvp.Key

                                    Dim ListOfDevice_Addresses As Dictionary(Of String, Object) = kvp.Value

                                    For Each kvp2 As KeyValuePair(Of String, Object) In ListOfDevice_Addresses

                                        Dim poll_address As Integer = kvp2.Key
                                        Dim ModbusDriverDevice As ClassDriverInterfaceModbusRuntimeObjects = kvp2.Value

                                        For i As Integer = 0 To ModbusDriverDevice.ListOfStartingAddressesForPoll.Count - 1

                                            Dim StartAddress As UInt16 = ModbusDriverDevice.ListOfStartingAddressesForPoll.Item(i)
                                            Dim Length As UInt16 = ModbusDriverDevice.ListOfLengthForPoll.Item(i)

                                            Dim UpdateRecord As SortedDictionary(Of Integer, List(Of Object)) = ModbusDriverDevice.ListOfUpdates.Item(i)

                                            For Each subscribeList As List(Of Object) In UpdateRecord.Values

                                                For Each _RuntimeObj As ClassDriverInterfaceModbusRuntimeAddressUpdate In subscribeList
                                                    ' Modbus updates get Nothing with bad quality at the
                                                    ' cycle's update time; the two trailing flags are
                                                    ' passed as True and False.
                                                    _RuntimeObj.UpdateValue(Nothing, state.CurrentTimeForUpdates, False, True, False)
                                                Next

                                            Next

                                        Next

                                    Next

                                Next

                            Next

                        End If

                    ' CAN bus updates are reached through each device's index lists and get
                    ' Nothing with bad quality; drivers other than Modbus and CAN bus post nothing
                    ' here.
                    Case DriverTypes.CANBus

                        If Not m_CANBusDriverInterface Is Nothing Then

                            For Each PollList As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In m_CANBusDriverInterface.CANBusDevicesOrderedList

                                Dim ListOfDevices As Dictionary(Of String, Object) = PollList.Value

                                For Each kvp2 As KeyValuePair(Of String, Object) In ListOfDevices

                                    Dim CANBusDriverDevice As ClassDriverInterfaceCANBusRuntimeObjects = kvp2.Value

                                    For Each IndexUpdateList As List(Of Object) In CANBusDriverDevice.ListOfIndexesForUpdate.Values

                                        For Each _RuntimeObj As ClassDriverInterfaceCANBusRuntimeUpdate In IndexUpdateList
                                            _RuntimeObj.UpdateValue(Nothing, state.CurrentTimeForUpdates, False)
                                        Next

                                    Next

                                Next

                            Next

                        End If

                End Select

            End If

        End If


        ' The flag is cleared before logging, so the OK message and the alarm with value 0 are
        ' posted once each time the flag is set.
        If m_SystemError04 = True Then
            m_SystemError04 = False
            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "System - 004", 4, "ClassDriverInterfaceRuntime: TimerRoutine: OK", False, False, "")

            OASAlarms.PostAlarm("Modbus-" & m_Name & "-Config-004", "OPC", "Communications", 0, m_Name & " Modbus TimerRoutine: OK", False, 0)
        End If

    End Sub

#End Region

#End Region

#Region "SubRoutines Ordered"

#Region "Utility"

    ''' <summary>
    ''' Kafka drivers use the shared ISO 8601 formatter; other drivers use the fixed millisecond
    ''' pattern below, always ending in Z.
    ''' </summary>
    Private Function FormatDriverISO8601Timestamp(ByVal timestamp As DateTime) As String
        If m_Driver = DriverTypes.Kafka Then
            Return FormatISO8601Timestamp(timestamp)
        Else
            ' The custom pattern is formatted with the invariant culture, so ':' stays the
            ' time separator. A local time is converted to UTC before 'Z' is appended; as in
            ' FormatISO8601Timestamp, an Unspecified time is taken as UTC.
            Return If(timestamp.Kind = DateTimeKind.Local, timestamp.ToUniversalTime(), timestamp).ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "Z"
        End If
    End Function

#End Region

#Region "Connections"

    ''' <summary>
    ''' Clears every connection flag first, then closes each resource inside its own Try, so a
    ''' failure closing one does not leave the others open.
    ''' </summary>
    Private Sub Disconnect()


        ' The disconnect is logged only for Modbus drivers when no interface filter is set or the
        ' filter names this driver.
        If OASLogs.m_LogTransactionsModbus = True Then
            If m_Driver = DriverTypes.Modbus Then
                If OASLogs.m_LogTransactionsModbus_DriverInterface = "" OrElse OASLogs.m_LogTransactionsModbus_DriverInterface = m_Name Then
                    OASLogs.LogCustom("Modbus-" & m_Name, "Disconnect")
                End If
            End If
        End If

        m_ModbusIpMasterConnected = False
        m_ModbusSerialMasterConnected = False
        m_ModbusTcpSlaveConnected = False
        m_ModbusSerialSlaveConnected = False


        m_TCPClientConnected = False
        m_TCPListenerConnected = False
        m_PortConnected = False

        Try
            If m_TCPClient IsNot Nothing Then m_TCPClient.Close()
        Catch ex As Exception

        End Try
        ' The TCP slave network is disposed before its listener is stopped; both sit in one Try,
        ' so an exception while disposing skips stopping the listener.
        Try
            If m_ModbusTcpSlaveNetwork IsNot Nothing Then
                CType(m_ModbusTcpSlaveNetwork, IDisposable).Dispose()
            End If

            If m_TCPListener IsNot Nothing Then
                m_TCPListener.Stop()
            End If
        Catch ex As Exception

        End Try

        ' The serial slave listen loop is cancelled before its network is disposed.
        Try


            If m_ModbusSlaveSerialListenCts IsNot Nothing Then
                m_ModbusSlaveSerialListenCts.Cancel()
            End If

            If m_ModbusSerialSlaveNetwork IsNot Nothing Then
                CType(m_ModbusSerialSlaveNetwork, IDisposable).Dispose()
            End If

        Catch ex As Exception

        End Try

        If m_Port IsNot Nothing Then
            Try
                m_Port.Close()
                m_Port.Dispose()
            Catch ex As Exception

            End Try


        End If

        ' UDI drivers receive a Disconnect command through the holder value.
        If m_UDIType <> "" Then
            OASUDI.SetUDIHolderValue(m_UDIType, m_UDIMachineName, "Disconnect", Nothing, True)
        End If

        ' Reconnect times are set a hundred years back in UTC, so any elapsed-time check treats
        ' the next reconnect as overdue, and failover restarts from the first-connect state.
        m_LastReconnectTime = DateTime.UtcNow.AddYears(-100)
        m_LastFailoverReconnectTime = m_LastReconnectTime
        m_LastFailoverMode = FailOverState.FirstConnect

    End Sub

#End Region

#Region "Driver Monitoring"

    ''' <summary>
    ''' Writes the buffering state only when buffering monitoring is on and a buffering tag is
    ''' named.
    ''' </summary>
    Private Sub UpdateBufferingState(ByVal BufferingState As Boolean)

        If m_Comm_Buffering = True Then

            'Write value to the Buffering tag (if it exists)
            If Not m_Comm_BufferingTag = "" Then

                OASWriteTagValues.AddWriteValue(m_Comm_BufferingTag, BufferingState)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Acts only on a disable: each named status tag (bad, good, buffering, failover) is written
    ''' False; an enable writes nothing here.
    ''' </summary>
    Private Sub UpdateEnabledState(ByVal NewEnabledState As Boolean)

        If NewEnabledState = False Then

            'Write value to the Bad tag (if it exists)
            If m_Comm_Bad = True Then
                If Not m_Comm_BadTag = "" Then
                    OASWriteTagValues.AddWriteValue(m_Comm_BadTag, False)
                End If
            End If

            'Write value to the Good tag (if it exists)
            If m_Comm_Good = True Then
                If Not m_Comm_GoodTag = "" Then
                    OASWriteTagValues.AddWriteValue(m_Comm_GoodTag, False)
                End If
            End If

            'Write value to the Buffering tag (if it exists)
            If m_Comm_Buffering = True Then
                If Not m_Comm_BufferingTag = "" Then
                    OASWriteTagValues.AddWriteValue(m_Comm_BufferingTag, False)
                End If
            End If

            'Write value to the monitor Failover tag (if it exists)
            If m_MonitorFailover = True Then
                If Not m_FailoverStateTag = "" Then
                    OASWriteTagValues.AddWriteValue(m_FailoverStateTag, False)
                End If
            End If
            ' -1 can never equal the 0 or 1 computed by the failover updaters, so the next
            ' failover state is written even if it matches the value last written.
            m_FailoverStateLastWritten = -1

        End If

    End Sub

    Private Sub UpdateFailoverState()

        If m_MonitorFailover = True Then

            If Not m_FailoverStateTag = "" Then

                ' Worked case: m_FailoverStateLastWritten is -1 and the mode is Failover, so the
                ' value is 1, which differs, so True is written and 1 stored; an unchanged mode on
                ' the next cycle writes nothing.
                Dim IsFailoverState As Boolean = m_LastFailoverMode = FailOverState.Failover
                Dim FailoverStateValue As Integer = If(IsFailoverState, 1, 0)
                If FailoverStateValue <> m_FailoverStateLastWritten Then
                    OASWriteTagValues.AddWriteValue(m_FailoverStateTag, IsFailoverState)
                    m_FailoverStateLastWritten = FailoverStateValue
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads whether the driver's channel is running on its failover parameters and writes the
    ''' failover tag only when that differs from the last value written; monitoring must be on, a
    ''' tag named and the driver enabled.
    ''' </summary>
    Private Sub UpdateFailoverStateForChannelDriver()

        If m_MonitorFailover = True Then

            If Not m_FailoverStateTag = "" Then

                If m_EnableToUse = True Then

                    Dim Success As Boolean

                    Select Case m_Driver

                        Case DriverTypes.ABLogix, DriverTypes.ABClassic, DriverTypes.Siemens

                            If m_AutomatedSolutionsChannel Is Nothing Then
                                Return
                            End If

                            Success = m_AutomatedSolutionsChannel.IsUsingFailoverParameters

                        Case DriverTypes.ABSmart

                            If m_ABSmartChannel Is Nothing Then
                                Return
                            End If

                            Success = m_ABSmartChannel.IsUsingFailoverParameters

                        Case DriverTypes.SNMP

                            If m_SNMPChannel Is Nothing Then
                                Return
                            End If

                            Success = m_SNMPChannel.IsUsingFailoverParameters

                        ' Modbus and CAN bus take their failover state from m_LastFailoverMode
                        ' through UpdateFailoverState instead of a channel.
                        Case DriverTypes.Modbus, DriverTypes.CANBus

                            UpdateFailoverState()
                            Return

                        Case DriverTypes.MTConnect

                            If m_MTConnectDriver Is Nothing Then
                                Return
                            End If

                            Success = m_MTConnectDriver.IsUsingFailoverParameters

                        Case DriverTypes.AzureIoT

                            If m_AzureIoT_45 Is Nothing Then
                                Return
                            End If

                            Success = m_AzureIoT_45.IsUsingFailoverParameters

                        Case DriverTypes.MQTT, DriverTypes.SparkplugB

                            If m_MQTTChannel Is Nothing Then
                                Return
                            End If

                            Success = m_MQTTChannel.IsUsingFailoverParameters

                        Case DriverTypes.OPCUA

                            ' A Nothing result from the shared OPC UA, Kafka or AWS IoT masters
                            ' means the driver name is not known there, and the tag is left
                            ' unwritten.
                            Dim IsUsingFailover As Boolean? = ModuleCommon.OPCUAMaster.IsUsingFailover(m_Name)

                            If Not IsUsingFailover.HasValue Then
                                Return
                            End If

                            Success = IsUsingFailover.Value

                        Case DriverTypes.Kafka

                            Dim IsUsingFailover As Boolean? = ModuleCommon.Kafka_45.IsUsingFailover(m_Name)

                            If Not IsUsingFailover.HasValue Then
                                Return
                            End If

                            Success = IsUsingFailover.Value

                        Case DriverTypes.AWSIoTGateway

                            Dim IsUsingFailover As Boolean? = ModuleOPCSystems_45.AWSIoTGateway_45.IsUsingFailover(m_Name)

                            If Not IsUsingFailover.HasValue Then
                                Return
                            End If

                            Success = IsUsingFailover.Value

                        Case DriverTypes.oBIX

                            If m_oBIX_Client Is Nothing Then
                                Return
                            End If

                            Success = m_oBIX_Client.UsingFailover

                        ' Driver types not listed, and channels not yet created, return without
                        ' touching the failover tag.
                        Case Else
                            Return

                    End Select

                    'Write value to the monitor Failover tag (if it exists)
                    Dim FailoverState As Integer = If(Success, 1, 0)
                    ' The 0 or 1 form is compared with the stored value, so the tag is written
                    ' only when the state changes or after UpdateEnabledState reset it to -1.
                    If FailoverState <> m_FailoverStateLastWritten Then
                        OASWriteTagValues.AddWriteValue(m_FailoverStateTag, Success)
                        m_FailoverStateLastWritten = FailoverState
                    End If

                End If

            End If


        End If

    End Sub

#Region "Force Failover"

    ''' <summary>
    ''' True only when failover is enabled, forcing by tag is configured with a named tag, and the
    ''' tag's last value is True; if any of these is missing, both this and ForcePrimaryActive are
    ''' False.
    ''' </summary>
    Friend ReadOnly Property ForceFailoverActive As Boolean
        Get

            Return m_EnableFailover AndAlso m_ForceFailoverByTag AndAlso
                Not (m_ForceFailoverTag = "") AndAlso m_ForceFailoverTagValue = True

        End Get
    End Property

    ''' <summary>
    ''' The mirror of ForceFailoverActive: the same preconditions with the tag value False.
    ''' </summary>
    Friend ReadOnly Property ForcePrimaryActive As Boolean
        Get

            Return m_EnableFailover AndAlso m_ForceFailoverByTag AndAlso
                Not (m_ForceFailoverTag = "") AndAlso
                m_ForceFailoverTagValue = False

        End Get
    End Property

    ''' <summary>
    ''' Keeps a single event tag named from the prefix and the driver name, linked to the configured
    ''' force-failover source tag, and rebuilds it only when the name or the source changes.
    ''' </summary>
    Private Sub UpdateForceFailoverEventTag()
        Try

            Dim EnableForceFailover As Boolean = m_ForceFailoverByTag AndAlso
                Not (m_ForceFailoverTag = "")
            Dim EventTagName As String = If(EnableForceFailover,
                                                ForceFailoverEventPrefix & m_Name,
                                                "")
            ' Worked case: with forcing on and the source changed from tag A to tag B, the name is
            ' the same but the source differs, so the old event tag is removed and a new one added
            ' for B.
            If EventTagName = m_ForceFailoverEventTagName AndAlso
                    (Not EnableForceFailover OrElse
                    m_ForceFailoverEventTagSource = m_ForceFailoverTag) Then
                Return
            End If

            If Not m_ForceFailoverEventTagName = "" Then
                OASEventTags.RemoveEventTag(m_ForceFailoverEventTagName)
            End If
            m_ForceFailoverEventTagName = ""
            m_ForceFailoverEventTagSource = ""
            ' The stored tag value returns to False on every rebuild, so ForcePrimaryActive reads
            ' True once forcing is enabled, until the event tag reports a new value.
            m_ForceFailoverTagValue = False

            ' With forcing off, the old event tag is only removed and the name and source stay
            ' empty, which the early return then matches on later calls.
            If EnableForceFailover Then
                OASEventTags.AddEventTag(EventTagName, m_ForceFailoverTag)
                m_ForceFailoverEventTagName = EventTagName
                m_ForceFailoverEventTagSource = m_ForceFailoverTag
            End If

        Catch ex As Exception
            ' An error is logged under this driver's name rather than thrown, so a failure here
            ' does not stop the caller.
            OASLogs.LogError(ex, "ClassDriverInterfaceRuntime: " &
                     "UpdateForceFailoverEventTag: " &
                     m_Name)
        End Try
    End Sub

#End Region

#End Region

#End Region

End Class
