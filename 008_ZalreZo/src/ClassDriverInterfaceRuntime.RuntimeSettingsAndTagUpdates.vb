' Holds the runtime entry points that feed this driver instance from outside. Tag add and remove
' requests, tag config upserts, raw and UDI values, write arrays and publish rows are placed into
' shared dictionaries, lists or queues, and a matching flag (m_Run, m_RawValuesAvailable,
' m_TagsHaveBeenAdded and so on) is raised for the timer side to consume. It also builds NModbus
' masters over the shared m_TCPClient with clamped retry timing. The ApplyConnProp, ApplyPubProp
' and ApplySpBPubProp helpers record property changes as dirty flags. DBEventTagUpdate routes
' event-tag values to the publish trigger, forced failover, enable-by-tag and counter reset logic.
Imports System.Collections.Concurrent
Imports NModbus
Imports NModbus.IO

Partial Public Class ClassDriverInterfaceRuntime

#Region "Private Properties and Configs"

    ''' <summary>
    ''' Forty-one characters long; DBEventTagUpdate treats everything past the first 41 characters
    ''' of an event name as the device name, so this prefix plus m_Name is the exact failover event
    ''' name.
    ''' </summary>
    Private Const ForceFailoverEventPrefix As String = "OPCSystemsClassDriver_ForceFailoverXXXXX_"
    ''' <summary>
    ''' Records whether ProcessTagValueForExecute last registered or removed the publish trigger
    ''' event tag for this instance.
    ''' </summary>
    Private m_WelreZoClassDriver_TagForPublishEvent_Added As Boolean

#End Region 'Private Properties

#Region "Runtime related Settings"

#Region "ModuleDrivers"
    ''' <summary>
    ''' Removal is done in two separately locked steps: the paths leave m_TagsAdded, then are
    ''' recorded once each in m_TagsRemoved, so a path passed twice or already pending removal is
    ''' not added again.
    ''' </summary>
    Friend Sub RemoveTags(ByVal localFullTagPaths As String())
        Try
            Dim LocalDateTimeNow As DateTime
            If (ModuleCommon.TimeStampIsUTC) Then
                LocalDateTimeNow = DateTime.UtcNow
            Else
                LocalDateTimeNow = DateTime.Now
            End If
            Dim localFullTagPath As String
            SyncLock m_TagsAdded
                For Each localFullTagPath In localFullTagPaths
                    m_TagsAdded.Remove(localFullTagPath)
                Next
            End SyncLock
            SyncLock m_TagsRemoved
                For Each localFullTagPath In localFullTagPaths
                    If Not (m_TagsRemoved.ContainsKey(localFullTagPath)) Then m_TagsRemoved.Add(localFullTagPath, localFullTagPath)
                Next
            End SyncLock
            ' Raised after both locks are released, so a reader that sees the flag finds the paths
            ' already in m_TagsRemoved.
            m_TagsHaveBeenRemoved = True
        Catch ex As Exception
            ' Failures are only logged when error logging is on; the flag above is not set if an
            ' exception occurs first.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassDriverInterfaceRuntime: RemoveTags: Main Exception: " & ex.Message)
        End Try
    End Sub
    'We need to update configs because someone may have reset some of the values in the configs: tagConfig.GroupNameSP, tagConfig.IsReadable tagConfig.IsWriteable, tagConfig.TagDescription, tagConfig.TagUnits, tagConfig.UpdatePriorityValue, tagConfig.LimitHighHigh, tagConfig.LimitHigh, tagConfig.LimitLow, tagConfig.LimitLowLow, tagConfig.Deadband, and tagConfig.TagConfigEngineeringUnits
    Friend Sub UpdateTagConfigs(ByVal localHashtableOfTagConfigs As System.Collections.Generic.Dictionary(Of String, Object), ByVal DynamicTags As Boolean)
        ' Each entry is upserted: an existing key gets its config object replaced and a new key is
        ' added, so a repeated path keeps only the last value passed.
        Try
            If DynamicTags Then
                SyncLock m_DyncamicTagsAdded
                    For Each de As KeyValuePair(Of String, Object) In localHashtableOfTagConfigs
                        If m_DyncamicTagsAdded.ContainsKey(de.Key) Then
                            m_DyncamicTagsAdded(de.Key) = de.Value
                        Else
                            m_DyncamicTagsAdded.Add(de.Key, de.Value)
                        End If
                    Next
                    ' Set inside the lock so the consumer cannot see the flag before the
                    ' dictionary holds the new entries.
                    m_DynamicTagsHaveBeenAdded = True
                End SyncLock
            Else
                SyncLock m_TagsAdded
                    For Each de As KeyValuePair(Of String, Object) In localHashtableOfTagConfigs
                        If m_TagsAdded.ContainsKey(de.Key) Then
                            m_TagsAdded(de.Key) = de.Value
                        Else
                            m_TagsAdded.Add(de.Key, de.Value)
                        End If
                    Next
                    m_TagsHaveBeenAdded = True
                End SyncLock
            End If
            ' m_SystemError03 latches the error state: the first failure logs and raises the alarm
            ' once, and the next successful call clears the latch and posts an OK alarm. For
            ' example, a failure followed by two successes gives exactly one error and one OK, not
            ' repeated messages.
            If m_SystemError03 = True Then
                m_SystemError03 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "System - 003", 3, "ClassDriverInterfaceRuntime: UpdateTagConfigs: Main OK", False, False, "")
                FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-Config-003", "OPC", "Communications", 0, m_Name & " Modbus UpdateTagConfigs: OK", False, 0)
            End If
        Catch ex As Exception
            If m_SystemError03 = False Then
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "System - 003", 3, "ClassDriverInterfaceRuntime: UpdateTagConfigs: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True)) '(AppSettingErrorNumber, LogStackTrace, ServiceComponentMoudule, ,ConnectionName,ErrorCode, ErrorString, EventLog, PostAlarm, TagPath, stackframe)
                FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-Config-003", "OPC", "Communications", 0, m_Name & " Modbus UpdateTagConfigs: Main Exception: " & ex.Message, True, 0)
                m_SystemError03 = True
            End If
        End Try
    End Sub
    'This is just a copy of the information that is in Drivers. This information is looked at by the subscribers, so that they can split out the read values made from a read device item.
    Friend Sub UpdateDeviceReadItems(ByVal localArrayOfItems() As ClassDriverInterfaceTagAndDelegate)
        ' Items are appended, not replaced, so calling this twice with the same array leaves each
        ' item in the list twice.
        SyncLock m_DeviceReadItems
            m_DeviceReadItems.AddRange(localArrayOfItems)
        End SyncLock
        ' Wakes the run loop and signals that device read items are present for the subscribers.
        m_Run = True
        m_DeviceReadItemsAvailable = True
    End Sub
    'UpdateUDIValues
    Friend Sub UpdateUDIValues(ByVal DriverTypeFromDriver As String, ByVal MachineNameFromDriver As String, ByVal AllNewValues() As Object)
        ' Values are accepted only when both the driver type and the machine name match this
        ' instance's UDI settings; anything else is dropped silently.
        If DriverTypeFromDriver = m_UDIType AndAlso MachineNameFromDriver = m_UDIMachineName Then
            m_RawValues.Enqueue(AllNewValues)
            m_Run = True
            m_RawValuesAvailable = True
        End If
    End Sub
    'This is going to update a row into m_RawValues that then can be looked at by the subscriber to output the value.
    Friend Sub UpdateValues(ByVal AllNewValues() As Object)
        ' Each call enqueues the whole array as one row, so rows reach the consumer in the order
        ' they were passed.
        m_RawValues.Enqueue(AllNewValues)
        m_Run = True
        m_RawValuesAvailable = True
    End Sub

    Friend Sub UpdateWriteValues(ByVal ArrayOfWriteArrays() As Object)
        ' Queued as one entry per call, then m_Run and m_WriteValuesAvailable are raised so the
        ' run loop picks it up.
        m_WriteValuesQueue.Enqueue(ArrayOfWriteArrays)
        m_Run = True
        m_WriteValuesAvailable = True
    End Sub

    Friend Sub AzureWriteValues(ByVal ArrayOfDriverSpecificInfoRows As List(Of Object))
        ' Unlike the other enqueue methods, no availability flag or m_Run is set here.
        m_AzureWriteValuesQueue.Enqueue(ArrayOfDriverSpecificInfoRows)
    End Sub

    Friend Sub EnableToRun()
        ' The flag must be set before TimerRoutine is called directly here, so the first pass runs
        ' on the calling thread already allowed to run.
        m_AllowedToRun = True
        TimerRoutine()
    End Sub
    'This updates the values that need to be published to the cloud.
    Friend Sub UpdatePublishValues(ByVal values() As Object)
        ' A Nothing array is ignored, so the publish queue never holds a null row.
        If values Is Nothing Then
            Exit Sub
        Else
            m_PublishDataQueue.Enqueue(values)
        End If
    End Sub

    Friend Sub ProcessTagValueForExecute()
        ' The trigger event tag is only registered for event-driven publishing with a trigger tag
        ' set, and only when selected tags are published or the driver is Snowflake; in every
        ' other case the same event name is removed, so a config change that turns publishing off
        ' also unregisters it.
        If (m_Publish_Selected_Tags Or
            m_Driver = DriverTypes.Snowflake) And
        m_Publish_Type = ClassFENREVELProperties.PublishTypes.Event_x_Driven And
            m_Publish_Trigger_Tag <> "" Then

            ' This name is the one matched by the first Case in DBEventTagUpdate.
            FENREVELEventTags.AddEventTag("WelreZoClassDriver_TagForPublishEvent_" & m_Name, m_Publish_Trigger_Tag)
            m_WelreZoClassDriver_TagForPublishEvent_Added = True
        Else
            FENREVELEventTags.RemoveEventTag("WelreZoClassDriver_TagForPublishEvent_" & m_Name)
            m_WelreZoClassDriver_TagForPublishEvent_Added = False
        End If
    End Sub

#End Region 'ModuleDrivers
#Region "Modbus"
    Private Sub CreateModbusTCPMaster()
        ' Assumes m_TCPClient already exists; socket and transport timeouts both use m_Timeout.
        m_TCPClient.ReceiveTimeout = m_Timeout
        m_TCPClient.SendTimeout = m_Timeout
        Dim factory = New ModbusFactory()
        m_ModbusIpMaster = factory.CreateMaster(m_TCPClient)
        m_ModbusIpMaster.Transport.ReadTimeout = m_Timeout
        m_ModbusIpMaster.Transport.WriteTimeout = m_Timeout
        m_ModbusIpMaster.Transport.Retries = m_NumberOfRetries
        ' m_ModbusDelayBetweenPackets is in seconds and the retry wait is in milliseconds with a
        ' 250 ms floor: 0.1 gives 100 ms, which becomes 250, while 0.5 gives 500 ms.
        If (m_ModbusDelayBetweenPackets * 1000) > 250 Then
            m_ModbusIpMaster.Transport.WaitToRetryMilliseconds = CInt(m_ModbusDelayBetweenPackets * 1000)
        Else
            m_ModbusIpMaster.Transport.WaitToRetryMilliseconds = 250
        End If
        m_ModbusIpMasterConnected = True
    End Sub

    ''' <summary>
    ''' Same setup as the TCP master, but RTU framing is sent over the TCP socket through
    ''' TcpClientAdapter and stored in m_ModbusSerialMaster.
    ''' </summary>
    Private Sub CreateModbusRTUTCPMaster()
        Dim factory = New ModbusFactory
        m_ModbusSerialMaster = factory.CreateRtuMaster(New TcpClientAdapter(m_TCPClient))
        m_ModbusSerialMaster.Transport.ReadTimeout = m_Timeout
        m_ModbusSerialMaster.Transport.WriteTimeout = m_Timeout
        m_ModbusSerialMaster.Transport.Retries = m_NumberOfRetries
        ' Same seconds-to-milliseconds conversion with the 250 ms floor as in
        ' CreateModbusTCPMaster.
        If (m_ModbusDelayBetweenPackets * 1000) > 250 Then
            m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = CInt(m_ModbusDelayBetweenPackets * 1000)
        Else
            m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = 250
        End If
        m_ModbusSerialMasterConnected = True
    End Sub

    ''' <summary>
    ''' ASCII framing over TCP, sharing m_ModbusSerialMaster and its connected flag with the RTU
    ''' variant, so whichever was created last is the active serial master.
    ''' </summary>
    Private Sub CreateModbusASCIITCPMaster()
        Dim factory = New ModbusFactory
        m_ModbusSerialMaster = factory.CreateAsciiMaster(New TcpClientAdapter(m_TCPClient))
        m_ModbusSerialMaster.Transport.ReadTimeout = m_Timeout
        m_ModbusSerialMaster.Transport.WriteTimeout = m_Timeout
        m_ModbusSerialMaster.Transport.Retries = m_NumberOfRetries
        If (m_ModbusDelayBetweenPackets * 1000) > 250 Then
            m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = CInt(m_ModbusDelayBetweenPackets * 1000)
        Else
            m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = 250
        End If
        m_ModbusSerialMasterConnected = True
    End Sub
#End Region 'Modbus
    Friend Sub ConnectionLost()
        ' Marks the SpB publish settings as changed so they are applied again after the connection
        ' drops.
        m_OneOfPublishSpBPropertiesHasChanged = True
    End Sub
    'We only care about the state of the host tag if we are running as an edge node.
    Friend Sub HostTagChanged()
        If m_SpBMode = ClassFENREVELProperties.SpBModes.Edge_x_Node Then
            m_HostTagChanged = True
        End If
    End Sub
    '------------------ APPLY CONNECTION PRIVATE PROPERTIES -----------------------
    Private Sub ApplyConnProp(Of T)(ByRef field As T, value As T)
        ' Uses the type's default equality; only a real change updates the field and raises the
        ' connection-changed flag.
        If Not EqualityComparer(Of T).Default.Equals(field, value) Then
            field = value
            m_OneOfTheConnectionPropertiesHasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Chosen over the generic overload for String arguments; VB string comparison treats Nothing
    ''' and "" as equal, so switching between them is not counted as a change.
    ''' </summary>
    Private Sub ApplyConnProp(ByRef field As String, value As String)
        If field <> value Then
            field = value
            m_OneOfTheConnectionPropertiesHasChanged = True
        End If
    End Sub

    Private Sub ApplyConnPropText(ByRef field As String, value As String)
        ' A null or empty value is ignored, so a text setting can never be cleared through this
        ' path.
        If Not String.IsNullOrEmpty(value) Then ApplyConnProp(field, value)
    End Sub

    Private Sub ApplyConnPropEnum(Of T As Structure)(ByRef field As T, value As String)
        Dim e As T
        ' Parsing ignores case, and text that does not parse leaves the field untouched.
        ' Enum.TryParse also accepts numeric text, so "5" is applied even if no member has that
        ' value.
        If Not String.IsNullOrEmpty(value) AndAlso [Enum].TryParse(Of T)(value, True, e) Then ApplyConnProp(Of T)(field, e)
    End Sub

    'Same but for Pub changes
    Private Function ApplyPubProp(Of T)(ByRef field As T, value As T) As Boolean
        If EqualityComparer(Of T).Default.Equals(field, value) Then
            Return False
        Else
            field = value
            m_OneOfPublishPropertiesHasChanged = True
            Return True
        End If
    End Function

    Private Function ApplyPubProp(ByRef field As String, value As String) As Boolean
        ' String overload with VB equality, so Nothing and "" count as equal and return False.
        If field = value Then
            Return False
        Else
            field = value
            m_OneOfPublishPropertiesHasChanged = True
            Return True
        End If
    End Function

    Private Function ApplySpBPubProp(ByRef field As String, value As String) As Boolean
        ' Like ApplyPubProp for strings, but marks the SpB publish settings as changed instead.
        If field = value Then Return False
        field = value
        m_OneOfPublishSpBPropertiesHasChanged = True
        Return True
    End Function

#End Region ' Runtime related settings

    '------------------ TAG VALUE UPDATES -----------------------
    Friend Sub DBEventTagUpdate(ByVal TargetName As String, ByVal Value As Object, ByVal TagQuality As Boolean, ByVal TimeStamp As Date)
        Try
            'Make sure that the device name in the event name is the same as the name stored on this instance of the class.
            If TargetName.Length < 42 Then Exit Sub
            Dim ShortName As String = TargetName.Substring(41)
            If ShortName <> m_Name Then Exit Sub
            ' Bad-quality values are discarded, except that a bad failover event clears the forced
            ' failover value so a stale True is not kept.
            If TagQuality = False Then
                If TargetName = ForceFailoverEventPrefix & ShortName Then m_ForceFailoverTagValue = False
                Exit Sub
            End If
            Try
                Select Case TargetName
                    Case "WelreZoClassDriver_TagForPublishEvent_" & ShortName
                        ' Repeats the registration test from ProcessTagValueForExecute, so a value
                        ' arriving after publishing was reconfigured off is ignored.
                        If m_Publish_Type = ClassFENREVELProperties.PublishTypes.Event_x_Driven And m_Publish_Trigger_Tag <> "" AndAlso (m_Publish_Selected_Tags Or
            m_Driver = DriverTypes.Snowflake) Then
                            Dim TriggerTheEvent As Boolean = False
                            Try
                                ' The first sample after start, with no stored previous value and
                                ' not flagged as previously off, only seeds
                                ' m_PreviousEventDrivenTagValue as a Boolean or Long.
                                If m_PreviousEventDrivenTagValue Is Nothing And m_PreviouslyOff = False Then
                                    If Value.GetType Is GetType(Boolean) Then
                                        TriggerTheEvent = Convert.ToBoolean(Value)
                                        m_PreviousEventDrivenTagValue = TriggerTheEvent
                                    Else
                                        Try
                                            Dim tempIntCompare As Long = Convert.ToInt64(Value)
                                            m_PreviousEventDrivenTagValue = tempIntCompare
                                            If tempIntCompare = 0 Then 'I only don't trigger if it is first read and it's a number that is 0.
                                                'do nothing
                                            Else
                                                TriggerTheEvent = True
                                            End If
                                        Catch ex As Exception
                                            'This means the value is not a boolean or a integer and hence doesn't trigger events
                                        End Try
                                    End If
                                    ' Forces the first sample never to trigger a publish, whatever
                                    ' was computed above.
                                    TriggerTheEvent = False
                                Else
                                    If Value.GetType Is GetType(Boolean) Then
                                        ' After an off period the baseline is reset to False, so a
                                        ' False-to-True edge is detected against that baseline.
                                        If m_PreviouslyOff Then
                                            m_PreviousEventDrivenTagValue = False
                                            m_PreviouslyOff = False
                                        End If
                                        Dim ValueAsBooleanCompare As Boolean = Convert.ToBoolean(Value)
                                        ' Edge detection when the previous value was Boolean. For
                                        ' example, with False_x_to_x_True, a previous False and a
                                        ' current True triggers, while True after True does not;
                                        ' Both triggers on any change.
                                        If m_PreviousEventDrivenTagValue.GetType Is GetType(Boolean) Then
                                            Select Case m_Publish_Digital_Trigger_Type
                                                Case ClassFENREVELProperties.EventPublishTypes.False_x_to_x_True
                                                    TriggerTheEvent = ValueAsBooleanCompare And (Not CBool(m_PreviousEventDrivenTagValue))
                                                Case ClassFENREVELProperties.EventPublishTypes.True_x_to_x_False
                                                    TriggerTheEvent = (Not ValueAsBooleanCompare) And CBool(m_PreviousEventDrivenTagValue)
                                                Case ClassFENREVELProperties.EventPublishTypes.Both
                                                    TriggerTheEvent = ValueAsBooleanCompare <> CBool(m_PreviousEventDrivenTagValue)
                                            End Select
                                        Else
                                            ' When the previous value was not Boolean, such as a
                                            ' Long from earlier samples, there is no edge to
                                            ' compare, so the current level alone decides.
                                            Select Case m_Publish_Digital_Trigger_Type
                                                Case ClassFENREVELProperties.EventPublishTypes.False_x_to_x_True
                                                    TriggerTheEvent = ValueAsBooleanCompare
                                                Case ClassFENREVELProperties.EventPublishTypes.True_x_to_x_False
                                                    TriggerTheEvent = (Not ValueAsBooleanCompare)
                                                Case ClassFENREVELProperties.EventPublishTypes.Both
                                                    TriggerTheEvent = True
                                            End Select
                                        End If
                                        m_PreviousEventDrivenTagValue = ValueAsBooleanCompare
                                    Else
                                        Try
                                            Dim tempIntCompare As Long = Convert.ToInt64(Value)
                                            If m_PreviouslyOff Then
                                                m_PreviousEventDrivenTagValue = 0
                                                m_PreviouslyOff = False
                                            End If
                                            If m_PreviousEventDrivenTagValue.GetType Is GetType(Long) Then
                                                ' Integer triggers fire when the value changes to a
                                                ' non-zero number: 3 then 5 triggers, 5 then 5 does
                                                ' not, and 5 then 0 does not. Non-numeric values
                                                ' fall into the Catch and leave the previous value
                                                ' unchanged.
                                                If CStr(tempIntCompare) <> CStr(m_PreviousEventDrivenTagValue) AndAlso tempIntCompare <> 0 Then
                                                    TriggerTheEvent = True
                                                End If
                                            Else
                                                ' A non-Long previous value, such as a Boolean,
                                                ' means any non-zero number triggers.
                                                If tempIntCompare <> 0 Then
                                                    TriggerTheEvent = True
                                                End If
                                            End If
                                            m_PreviousEventDrivenTagValue = tempIntCompare
                                        Catch ex As Exception
                                            'This means the value is not a boolean or a integer and hence doesn't trigger events
                                        End Try
                                    End If 'Bool or integer
                                End If 'was null or not
                            Catch ex As Exception
                                'Do Nothing
                            End Try
                            If TriggerTheEvent = True Then
                                ' Timestamps of unspecified kind are stamped as UTC or local
                                ' according to ModuleCommon.TimeStampIsUTC; timestamps that
                                ' already carry a kind pass through unchanged.
                                If TimeStamp.Kind = DateTimeKind.Unspecified Then
                                    If ModuleCommon.TimeStampIsUTC Then
                                        m_PublishEventTimestamp = DateTime.SpecifyKind(TimeStamp, DateTimeKind.Utc)
                                    Else
                                        m_PublishEventTimestamp = DateTime.SpecifyKind(TimeStamp, DateTimeKind.Local)
                                    End If
                                Else
                                    m_PublishEventTimestamp = TimeStamp
                                End If
                                ' Only sets the flag; the publish itself happens elsewhere, using
                                ' m_PublishEventTimestamp.
                                m_NeedsPublish = True
                            End If
                        End If
                    Case ForceFailoverEventPrefix & ShortName
                        'The flag is set with the last value received. If not failover, then this is reset to false in TimerRoutine
                        If m_ForceFailoverByTag = True AndAlso m_ForceFailoverTag <> "" Then
                            Try
                                m_ForceFailoverTagValue = CBool(Value)
                            Catch ex As Exception
                                m_ForceFailoverTagValue = False
                            End Try
                        End If
                    Case "WelreZoClassDriver_EnableByTagXXXXXXX_" & ShortName
                        ' Only a real change of m_EnableToUse raises the connection-changed flag,
                        ' so repeated identical values do not force a reconnect cycle.
                        If m_EnableByTag And m_EnableTag <> "" Then
                            Try
                                Dim oldEnable As Boolean = m_EnableToUse
                                m_EnableToUse = CBool(Value)
                                If oldEnable <> m_EnableToUse Then
                                    m_OneOfTheConnectionPropertiesHasChanged = True
                                End If
                            Catch ex As Exception
                                'Allow trigger if it is not a boolean
                            End Try
                        End If
                    Case "WelreZoClassDriver_Comm_CountResetXXX_" & ShortName
                        If m_Comm_CountReset And m_Comm_CountResetTag <> "" Then
                            Try
                                ' A True value resets all eight quality counters and restarts the
                                ' quality time base. Each counter that has an output tag
                                ' configured gets its zero written back, so displays reflect the
                                ' reset; a False value is ignored.
                                If CBool(Value) = True Then ' if True Then reset counters, if False then ignore, the value is written back by client
                                    m_Quality_LastTime = FENREVELTime.UTCTime

                                    m_Quality_BadCount = 0
                                    If m_Comm_BadCount AndAlso m_Comm_BadCountTag <> "" Then FENREVELWriteTagValues.AddWriteValue(m_Comm_BadCountTag, m_Quality_BadCount)

                                    m_Quality_BadReadCount = 0
                                    If m_Comm_BadReadCount AndAlso m_Comm_BadReadCountTag <> "" Then FENREVELWriteTagValues.AddWriteValue(m_Comm_BadReadCountTag, m_Quality_BadReadCount)

                                    m_Quality_BadTime = 0
                                    If m_Comm_BadTime AndAlso m_Comm_BadTimeTag <> "" Then FENREVELWriteTagValues.AddWriteValue(m_Comm_BadTimeTag, m_Quality_BadTime)

                                    m_Quality_BadWriteCount = 0
                                    If m_Comm_BadWriteCount AndAlso m_Comm_BadWriteCountTag <> "" Then FENREVELWriteTagValues.AddWriteValue(m_Comm_BadWriteCountTag, m_Quality_BadWriteCount)

                                    m_Quality_GoodCount = 0
                                    If m_Comm_GoodCount AndAlso m_Comm_GoodCountTag <> "" Then FENREVELWriteTagValues.AddWriteValue(m_Comm_GoodCountTag, m_Quality_GoodCount)

                                    m_Quality_GoodReadCount = 0
                                    If m_Comm_GoodReadCount AndAlso m_Comm_GoodReadCountTag <> "" Then FENREVELWriteTagValues.AddWriteValue(m_Comm_GoodReadCountTag, m_Quality_GoodReadCount)

                                    m_Quality_GoodTime = 0
                                    If m_Comm_GoodTime AndAlso m_Comm_GoodTimeTag <> "" Then FENREVELWriteTagValues.AddWriteValue(m_Comm_GoodTimeTag, m_Quality_GoodTime)

                                    m_Quality_GoodWriteCount = 0
                                    If m_Comm_GoodWriteCount AndAlso m_Comm_GoodWriteCountTag <> "" Then FENREVELWriteTagValues.AddWriteValue(m_Comm_GoodWriteCountTag, m_Quality_GoodWriteCount)
                                End If
                            Catch ex As Exception
                                'ok if cannot convert
                            End Try
                        End If
                End Select
            Catch ex As Exception
                'Nothing
            End Try
        Catch ex As Exception
            'Nothing
        End Try
    End Sub

End Class
