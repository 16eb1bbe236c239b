' Responds to value changes on helper tags tied to a parameter. Each Update method receives the
' tag's value, timestamp and quality, and acts only when the matching feature is configured.
' Alarm-enable updates feed the parent tag's alarm processing. Time-on-and-count and totalizer
' updates change state held in m_ParameterTimeOnAndCount and m_ParameterTotal, and a bad-quality
' source tag supplies substitute values pushed through UpdateValue. A good-quality True on the
' device-read tag builds a driver interface request, packs its source details into an object array
' laid out per source type, and enqueues it on DeviceReadDriverInterfaceItems with
' DriverInterfaceValueUpdate as its delegate.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports Confluent.Kafka
Imports Newtonsoft.Json
Imports OAS.RestAPI
Imports OASIPC
Imports ZalreZo.OASProperties


Partial Friend Class ClassParameter
    Implements ISerializable

#Region "Properties Alarm, Totalizer, and TimeOnAndCount"

    'Alarm Properties
    'Time On And Count
    'TotalizerProperty


    Friend Sub UpdateAlarmEnableWithTag(ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean)
        ' Records from the alarm-enable tag whether alarms may run, then asks the parent tag to
        ' reprocess alarms. UseTag starts False and any failed precondition flips it to True, so a
        ' missing alarm object or a disabled feature still leads straight to ProcessAlarms. Only a
        ' bad-quality value, or one Convert.ToBoolean rejects, skips reprocessing and leaves the
        ' stored enable state unchanged.
        Try
            Dim UseTag As Boolean = False

            'Verify Parameter Alarm exists and AlarmEnableWithTag is true and AlarmEnableTag is set.
            If m_ParameterAlarm Is Nothing Then
                UseTag = True
            End If

            If UseTag = False Then
                If Not m_ParameterAlarm.m_AlarmEnableWithTag Then
                    ' Clearing the Set flag marks the stored enable state as no longer coming from
                    ' a tag whenever the feature is off.
                    m_ParameterAlarm.m_LastAlarmEnableWithTagSet = False
                    UseTag = True
                End If
            End If

            If UseTag = False Then
                ' An empty tag name counts as not configured and is handled the same way as the
                ' feature being turned off.
                If m_ParameterAlarm.m_AlarmEnableTag = "" Then
                    m_ParameterAlarm.m_LastAlarmEnableWithTagSet = False
                    UseTag = True
                End If
            End If

            'Verify Value and TimeStamp passed in are from good quality.

            If UseTag = False Then
                ' The inner Try makes a value that can't be converted to Boolean end quietly, with
                ' UseTag still False, so alarms are not reprocessed.
                Try
                    'Get Value of Tag
                    If TagQuality = True Then
                        Dim ReadyToProcess As Boolean = Convert.ToBoolean(Value)
                        ' Inverts the sense for tags that enable on False: with
                        ' AlarmEnableWithTagOnFalse set, a tag value of False gives ReadyToProcess
                        ' True, and True gives False.
                        If m_ParameterAlarm.m_AlarmEnableWithTagOnFalse Then
                            'Value false means ready to process
                            ReadyToProcess = Not ReadyToProcess
                        End If
                        m_ParameterAlarm.m_LastAlarmEnableWithTag = ReadyToProcess
                        ' Set together with the value so a tag-derived enable state can be told
                        ' apart from one never received.
                        m_ParameterAlarm.m_LastAlarmEnableWithTagSet = True
                        UseTag = True
                    End If
                Catch ex As Exception

                End Try
            End If

            If UseTag = True Then
                ' Alarms are reprocessed at the current clock time, in the same UTC or local form
                ' the parameter uses for timestamps, rather than at the time the tag update
                ' carries.
                Dim TimeStampForProcess As Date
                If TimeStampIsUTC = True Then
                    TimeStampForProcess = DateTime.UtcNow
                Else
                    TimeStampForProcess = DateTime.Now
                End If
                m_ParentTag.ProcessAlarms(TimeStampForProcess, "", False)
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateAlarmEnableWithTag: Main Exception: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Properties ValueOnBadQuality and SourceTagBasedOnQuality"

    'Source for the value based on bad quality
    'Source Quality Tag - If set, Bad Data from tag will cause the value to use this tag as the valule source
    'The last tag's value, quality, and timestamp. Good quality will set the LastTagForSourceOnBadQualityValueSet to true and the value for the parameter for the security when the quality is bad. 

    Friend Sub UpdateSourceTagValueForBadQuality(ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean)
        ' Holds the latest good value of the bad-quality source tag. When the parameter is set to
        ' take that tag's value and its own quality is bad, it pushes the substitute at once. An
        ' empty tag name means the feature is off and nothing happens.
        If m_TagForSourceOnBadQuality <> "" Then
            Try
                If TagQuality Then
                    'Update Tag Values to hold
                    m_LastTagForSourceOnBadQualityValue = Value
                    m_LastTagForSourceOnBadQualityValueTimeStamp = TimeStamp
                    m_LastTagForSourceOnBadQualityValueSet = True
                Else
                    ' On bad quality the held value stays in place but is marked unusable, while
                    ' its timestamp still moves to this update's time, so a later substitution
                    ' uses the parameter's own value instead.
                    m_LastTagForSourceOnBadQualityValueSet = False
                    m_LastTagForSourceOnBadQualityValueTimeStamp = TimeStamp
                End If

                'Check for special processing.
                If m_SourceValuesOnBadQuality <> ValuesOnBadQualityTypes.SetToTagValue Then
                    Return
                End If
                ' With the parameter's own quality good no substitution is made; the stored value
                ' waits until quality goes bad.
                If m_ActualQuality Then Return
                UpdateValueWhenBadAndSourceFromTag()

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateSourceTagValueForBadQuality: Main Exception: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pushes a value for the parameter while its own quality is bad, choosing by source type. In
    ''' each branch that calls UpdateValue, a held good value from the bad-quality source tag is
    ''' passed with its own timestamp and True as the fourth argument. Without one, the fourth
    ''' argument is False.
    ''' </summary>
    Private Sub UpdateValueWhenBadAndSourceFromTag()
        If m_ActualQuality = False Then
            Try
                Dim UseTag As Boolean
                Dim ValueToUse As Object = Nothing
                Dim ValueTimeStamp As Date
                Select Case m_ParameterSource
                    ' Value and file sources, like the Case Else branch, fall back to the
                    ' parameter's current Value and TimeStamp when no good substitute is held.
                    Case ParameterSourceType.Value, ParameterSourceType.FileBinary, ParameterSourceType.FileText, ParameterSourceType.FileXML
                        'Get Config Value
                        If m_LastTagForSourceOnBadQualityValueSet Then
                            UpdateValue(m_LastTagForSourceOnBadQualityValue, m_LastTagForSourceOnBadQualityValueTimeStamp, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        Else
                            UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If
                    ' Without a held value this branch sends Nothing with the current TimeStamp
                    ' and False, rather than the current Value.
                    Case ParameterSourceType.OPCItem
                        If m_LastTagForSourceOnBadQualityValueSet Then
                            UseTag = True
                            ValueToUse = m_LastTagForSourceOnBadQualityValue
                            ValueTimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
                        Else
                            UseTag = False
                            ValueTimeStamp = TimeStamp
                        End If
                        ' If UpdateValue throws for the held value, the call is repeated with
                        ' Nothing so the parameter still receives an update at the same timestamp.
                        Try
                            UpdateValue(ValueToUse, ValueTimeStamp, False, UseTag, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        Catch ex As Exception
                            UpdateValue(Nothing, ValueTimeStamp, False, UseTag, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End Try
                    ' Works like the OPC item branch but without the retry; UseTag keeps its
                    ' default False when nothing is held.
                    Case ParameterSourceType.Tag
                        If m_LastTagForSourceOnBadQualityValueSet Then
                            UseTag = True
                            ValueToUse = m_LastTagForSourceOnBadQualityValue
                            ValueTimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
                        Else
                            ValueTimeStamp = TimeStamp
                        End If
                        UpdateValue(ValueToUse, ValueTimeStamp, False, UseTag, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)



                    Case ParameterSourceType.UDPClientTag
                        If m_LastTagForSourceOnBadQualityValueSet Then
                            UseTag = True
                            ValueToUse = m_LastTagForSourceOnBadQualityValue
                            ValueTimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
                        Else
                            ValueTimeStamp = TimeStamp
                        End If
                        ' Under HoldToLastGoodValue this source gets no update here, leaving its
                        ' last value in place.
                        If m_SourceValuesOnBadQuality <> ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                            UpdateValue(ValueToUse, ValueTimeStamp, False, UseTag, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If

                    Case Else
                        'Get Config Value
                        If m_LastTagForSourceOnBadQualityValueSet Then
                            UpdateValue(m_LastTagForSourceOnBadQualityValue, m_LastTagForSourceOnBadQualityValueTimeStamp, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        Else
                            UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If
                End Select
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateValueWhenBadAndSourceFromTag: Main Exception: " & ex.Message)
            End Try
        End If

    End Sub

#End Region

#Region "Properties Source: OPCItem, Value, Tag. Scaled, and Math, File, UDPGroup, Modbus, and Siemens Quality "

    ''' <summary>
    ''' Lets a good-quality value from the reset tag drive the parent tag's time-on-and-count reset.
    ''' The converted Boolean, True or False alike, is handed to ResetTimeOnAndCount along with
    ''' m_ParameterType. Does nothing when the feature is absent, disabled or has no tag, or when
    ''' the value won't convert.
    ''' </summary>
    Friend Sub UpdateResetTimeOnAndCount(ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean)
        Try
            If m_ParameterTimeOnAndCount Is Nothing Then Return
            If m_ParameterTimeOnAndCount.m_ResetTimeOnAndCount = False Then Return
            If m_ParameterTimeOnAndCount.m_ResetTimeOnAndCountTag = "" Then Return
            Try
                If TagQuality Then
                    Dim ExecuteTimeOnAndCountReset As Boolean = Convert.ToBoolean(Value)
                    m_ParentTag.ResetTimeOnAndCount(ExecuteTimeOnAndCountReset, m_ParameterType)
                End If
            Catch ex As Exception
                'Do Nothing
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateResetTimeOnAndCount: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resets time on and count through the parent tag without any tag value, as long as this
    ''' parameter has time-on-and-count settings; errors from the parent are swallowed.
    ''' </summary>
    Friend Sub TimeOnAndCountReset()
        Try
            If m_ParameterTimeOnAndCount Is Nothing Then Return
            Try
                m_ParentTag.ResetTimeOnAndCount(m_ParameterType)
            Catch ex As Exception
                'Do Nothing
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: ResetTimeOnAndCount: Main Exception: " & ex.Message)
        End Try
    End Sub

   


#End Region

#Region "Properties Total Active, Total Gain, Total Reset, Totalize Value, Execute Device Read, TotalizeRequestProcessingQueue"

    ''' <summary>
    ''' Turns totalizing on or off from a tag's good-quality value. Switching off clears
    ''' Last_Sample_Time_Set, so the sample time recorded before the pause no longer counts as set.
    ''' </summary>
    Friend Sub UpdateTotalActive(ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean)
        Try
            If m_ParameterTotal Is Nothing Then Return
            If m_ParameterTotal.m_Active_By_Tag = False Then Return
            If m_ParameterTotal.m_Active_Tag = "" Then Return

            Try
                If TagQuality Then
                    ' A value Convert.ToBoolean can't handle, such as a non-numeric string, throws
                    ' and is caught below, leaving IsActive as it was.
                    Dim UseTag As Boolean = Convert.ToBoolean(Value)
                    m_ParameterTotal.IsActive = UseTag
                    If m_ParameterTotal.IsActive = False Then
                        m_ParameterTotal.Last_Sample_Time_Set = False
                    End If
                End If
            Catch ex As Exception
                'Do Nothing
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateTotalActive: Main Exception: " & ex.Message)
        End Try
    End Sub

    Friend Sub UpdateTotalGain(ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean)
        Try
            If m_ParameterTotal Is Nothing Then Return
            If m_ParameterTotal.m_Gain_By_Tag = False Then Return
            If m_ParameterTotal.m_Gain_Tag = "" Then Return

            Try
                If TagQuality Then
                    Dim UseTag As Double = Convert.ToDouble(Value)
                    m_ParameterTotal.Gain = UseTag
                    m_ParameterTotal.Gain_Set = True
                End If
            Catch ex As Exception
                'Do Nothing
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateTotalGain: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the total whenever a good-quality update converts to True. False is ignored, and each
    ''' further True update resets again, not only the first change.
    ''' </summary>
    Friend Sub UpdateTotalReset(ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean)
        Try
            If m_ParameterTotal Is Nothing Then Return
            If m_ParameterTotal.m_Reset_By_Tag = False Then Return
            If m_ParameterTotal.m_Reset_Tag = "" Then Return

            Try
                If TagQuality Then
                    Dim UseTag As Boolean = Convert.ToBoolean(Value)
                    If UseTag Then
                        ResetTotal()
                    End If
                End If
            Catch ex As Exception
                'Do Nothing
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateTotalReset: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rolls the current total into the previous slots, restarts it at m_Initial, and posts the
    ''' affected values to clients. Any exception here is swallowed without logging.
    ''' </summary>
    Private Sub ResetTotal()
        Try
            Dim ResetTime As Date
            If TimeStampIsUTC Then
                ResetTime = Date.UtcNow
            Else
                ResetTime = Date.Now
            End If


            If m_ParameterTotal Is Nothing Then Return

            ' NeedsReset is cleared first, marking the reset as carried out.
            m_ParameterTotal.NeedsReset = False
            ' Previous values are copied before Total and TotalSamples are overwritten; swapping
            ' these steps would lose the finished period. For example, Total 50 from 4 samples
            ' with m_Initial 0 becomes TotalPrevious 50, TotalPreviousSamples 4, Total 0 and
            ' TotalSamples 0.
            m_ParameterTotal.TotalPrevious = m_ParameterTotal.Total
            m_ParameterTotal.Total = m_ParameterTotal.m_Initial
            m_ParameterTotal.TotalPreviousSamples = m_ParameterTotal.TotalSamples
            m_ParameterTotal.TotalSamples = 0
            ' Both timestamps get the same reset time, so the new period starts exactly where the
            ' previous one is recorded as ending.
            m_ParameterTotal.TotalTimestamp = ResetTime
            m_ParameterTotal.TotalPreviousTimestamp = ResetTime

            ' Each value is posted only when CheckForNeedsPosting approves its name, under the tag
            ' path plus a suffix, with True and 192 as the last two arguments.
            If CheckForNeedsPosting("Total") Then UpdateClientTagData(m_FullTagPath & ".Total", m_ParameterTotal.Total, m_ParameterTotal.TotalTimestamp, True, 192)
            If CheckForNeedsPosting("TotalSamples") Then UpdateClientTagData(m_FullTagPath & ".TotalSamples", m_ParameterTotal.TotalSamples, m_ParameterTotal.TotalTimestamp, True, 192)
            If CheckForNeedsPosting("TotalAverage") Then
                Dim TempTotalAverage As Double = 0
                ' TotalSamples was just set to 0, so this guard keeps the posted average at 0
                ' instead of dividing by zero.
                If m_ParameterTotal.TotalSamples > 0 Then TempTotalAverage = m_ParameterTotal.Total / (m_ParameterTotal.TotalSamples)
                UpdateClientTagData(m_FullTagPath & ".TotalAverage", TempTotalAverage, m_ParameterTotal.TotalTimestamp, True, 192)
            End If
            If CheckForNeedsPosting("TotalPrevious") Then UpdateClientTagData(m_FullTagPath & ".TotalPrevious", m_ParameterTotal.TotalPrevious, m_ParameterTotal.TotalPreviousTimestamp, True, 192)
            If CheckForNeedsPosting("TotalPreviousSamples") Then UpdateClientTagData(m_FullTagPath & ".TotalPreviousSamples", m_ParameterTotal.TotalPreviousSamples, m_ParameterTotal.TotalPreviousTimestamp, True, 192)
            If CheckForNeedsPosting("TotalPreviousAverage") Then
                Dim TempTotalAverage As Double = 0
                ' In the example above, TotalPreviousAverage is 50 / 4 = 12.5; with zero previous
                ' samples it is posted as 0.
                If m_ParameterTotal.TotalPreviousSamples > 0 Then TempTotalAverage = m_ParameterTotal.TotalPrevious / (m_ParameterTotal.TotalPreviousSamples)
                UpdateClientTagData(m_FullTagPath & ".TotalPreviousAverage", TempTotalAverage, m_ParameterTotal.TotalPreviousTimestamp, True, 192)
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' On a good-quality True from the device-read tag, queues a one-off read request for this
    ''' parameter's driver interface source. Bad quality, False, or a value that won't convert to
    ''' Boolean all return with no effect.
    ''' </summary>
    Friend Sub UpdateExecuteDeviceRead(ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean)
        If TagQuality Then
            Try
                Try
                    If Not Convert.ToBoolean(Value) Then Return
                Catch ex As Exception
                    Return
                End Try

                Select Case m_ParameterSource
                    ' Every source type lands here, and ParameterSourceIsDriverInterface decides
                    ' whether a request is built.
                    Case Else
                        If ParameterSourceIsDriverInterface() Then
                            'If parameter source is a driver interface item, check for no driver interface item source (m_DriverInterface = "") or check for no source (case Else). Exit Sub if either true.
                            If m_DriverInterface = "" Then Return
                            ' A request needs a driver interface name, driver interface tag
                            ' settings with device read enabled, and a device-read tag name; if
                            ' any is missing the call ends quietly.
                            If m_ParameterDriverInterfaceTag Is Nothing Then Return
                            If m_ParameterDriverInterfaceTag.m_EnableDeviceRead = False Then Return
                            If m_ParameterDriverInterfaceTag.m_DeviceReadTag = "" Then Return

                            Try
                                'Now, enqueue the driver interface request so the value updates.
                                'If the parameter source is MQTT, Sparkplug B, Kafka, Then return since these were processed in the client passthrough.  They are not really Driver Interface items.
                                If ParameterSource = ParameterSourceType.MQTT Or ParameterSource = ParameterSourceType.SparkplugB Or ParameterSource = ParameterSourceType.Kafka Or ParameterSource = ParameterSourceType.AWSIoTGateway Or ParameterSource = ParameterSourceType.AzureIoT Then Return

                                ' Starts empty and is filled only for the sources matched below,
                                ' each hand-built layout holding the source type at index 0; any
                                ' other driver source is queued with the empty array.
                                Dim ParameterSourceDetails() As Object = {}
                                If ParameterSource = ParameterSourceType.UDI Then
                                    ReDim ParameterSourceDetails(1)
                                    ParameterSourceDetails(0) = ParameterSource
                                    ParameterSourceDetails(1) = UDIPropertyList()
                                End If
                                If ParameterSource = ParameterSourceType.Modbus Then
                                    ' Modbus packs eleven entries, indices 0 to 10, in a fixed
                                    ' positional order.
                                    ReDim ParameterSourceDetails(10)
                                    ParameterSourceDetails(0) = ParameterSource
                                    ParameterSourceDetails(1) = ModbusDeviceAddress
                                    ParameterSourceDetails(2) = ModbusMemoryType
                                    ParameterSourceDetails(3) = ModbusAddress
                                    ParameterSourceDetails(4) = ModbusDataType
                                    ParameterSourceDetails(5) = ModbusNumberOfWordsForString
                                    ' Bit memory types take the bit limit per packet, and word
                                    ' memory types take the word limit.
                                    If ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus Or ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.InputStatus Then
                                        ParameterSourceDetails(6) = ModbusMaxBitsPerPacket
                                    Else
                                        ' At a word limit of exactly 125, the 64-bit data types
                                        ' get 2 fewer, so 125 becomes 123. Any other limit, such
                                        ' as 100, passes unchanged, as does 125 for every other
                                        ' data type.
                                        If ModbusMaxWordsPerPacket = 125 Then
                                            If ModbusDataType = ClassParameterModbusTag.ModbusDataTypes.Float64Bit Or ModbusDataType = ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean Or ModbusDataType = ClassParameterModbusTag.ModbusDataTypes.SignedInteger64Bit Then
                                                ParameterSourceDetails(6) = ModbusMaxWordsPerPacket - 2
                                            Else
                                                ParameterSourceDetails(6) = ModbusMaxWordsPerPacket
                                            End If
                                        Else
                                            ParameterSourceDetails(6) = ModbusMaxWordsPerPacket
                                        End If
                                    End If
                                    ' Index 7 is filled with 0, as are fixed slots in the CANBus,
                                    ' SNMP, AB, Siemens and OPCUA layouts.
                                    ParameterSourceDetails(7) = 0
                                    ParameterSourceDetails(8) = ModbusZeroBasedAddressing
                                    ParameterSourceDetails(9) = ModbusWordSwap
                                    ParameterSourceDetails(10) = ModbusByteSwap

                                End If
                                If ParameterSource = ParameterSourceType.CANBus Then
                                    ReDim ParameterSourceDetails(4)
                                    ParameterSourceDetails(0) = ParameterSource
                                    ParameterSourceDetails(1) = CANBusBlockNumber
                                    ParameterSourceDetails(2) = CANBusBlockType
                                    ParameterSourceDetails(3) = CANBusIndex
                                    ParameterSourceDetails(4) = 0
                                End If
                                If ParameterSource = ParameterSourceType.SNMP Then
                                    ReDim ParameterSourceDetails(3)
                                    ParameterSourceDetails(0) = ParameterSource
                                    ParameterSourceDetails(1) = SNMPOid
                                    ParameterSourceDetails(2) = SNMPWriteType
                                    ParameterSourceDetails(3) = 0
                                End If
                                ' The three AB source types share one six-entry layout.
                                If ParameterSource = ParameterSourceType.ABLogix Or ParameterSource = ParameterSourceType.ABSmart Or ParameterSource = ParameterSourceType.ABClassic Then
                                    ReDim ParameterSourceDetails(5)
                                    ParameterSourceDetails(0) = ParameterSource
                                    ParameterSourceDetails(1) = ABLogixDataType
                                    ParameterSourceDetails(2) = ABLogixAddress
                                    ParameterSourceDetails(3) = 0
                                    ParameterSourceDetails(4) = ArrayLength
                                    ParameterSourceDetails(5) = DataType
                                End If
                                If ParameterSource = ParameterSourceType.Siemens Then
                                    ReDim ParameterSourceDetails(6)
                                    ParameterSourceDetails(0) = ParameterSource
                                    ParameterSourceDetails(1) = SiemensDataType
                                    ParameterSourceDetails(2) = SiemensAddress
                                    ParameterSourceDetails(3) = 0
                                    ParameterSourceDetails(4) = SiemensStringLength
                                    ParameterSourceDetails(5) = ArrayLength
                                    ParameterSourceDetails(6) = DataType
                                End If

                                If ParameterSource = ParameterSourceType.OPCUA Then
                                    ReDim ParameterSourceDetails(4)
                                    ParameterSourceDetails(0) = ParameterSource
                                    ParameterSourceDetails(1) = OPCUANodeID
                                    ParameterSourceDetails(2) = OPCUANamespace
                                    ParameterSourceDetails(3) = OPCUAIdType
                                    ParameterSourceDetails(4) = 0
                                End If
                                If ParameterSource = ParameterSourceType.BACnet Then
                                    ' BACnet builds its own details array, which replaces the
                                    ' empty one.
                                    ParameterSourceDetails = BACnetDriverInterfaceTagDetails(True)
                                End If

                                If ParameterSource = ParameterSourceType.Database Then
                                    ReDim ParameterSourceDetails(6)
                                    ParameterSourceDetails(0) = ParameterSource
                                    ParameterSourceDetails(1) = TableNameToUse(False)
                                    ParameterSourceDetails(2) = FieldName
                                    ParameterSourceDetails(3) = FieldDataType
                                    ParameterSourceDetails(4) = WhereStringToUse(False)
                                    ParameterSourceDetails(5) = OrderByStringToUse(False)
                                    ParameterSourceDetails(6) = DataType
                                End If


                                ' The request carries the source type, full tag path with
                                ' parameter, driver interface name and details, plus a delegate
                                ' bound to DriverInterfaceValueUpdate; this method only enqueues
                                ' it and sends nothing itself.
                                Dim NewDriverInterfaceTagDetails As New ClassDriverInterfaceTagAndDelegate(ParameterSource, m_FullTagPathWithParameter, DriverInterface, 0, ParameterSourceDetails)
                                Dim NewDriverDelegate As New DelegateDriverInterfaceUpdateValues(AddressOf DriverInterfaceValueUpdate)
                                NewDriverInterfaceTagDetails.DelegateForValueUpdate = NewDriverDelegate
                                DeviceReadDriverInterfaceItems.Enqueue(NewDriverInterfaceTagDetails)
                            Catch ex As Exception
                                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateExecuteDeviceRead: Error Setting Driver Interface properties. Exception: " & ex.Message)

                            End Try
                        End If
                End Select
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateExecuteDeviceRead: Main Exception: " & ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The UDI properties of this parameter as its custom driver gets them: TagName (the full tag
    ''' path with parameter) first, then the tag properties of its UDI type.
    ''' </summary>
    Friend Function UDIPropertyList() As BrilaRel.UDI_Property()
        'Add the FullTagPathWithParameter and the UDI properties 
        Dim FullTagPath As New BrilaRel.UDI_Property
        ' TagName always comes first, carrying m_FullTagPathWithParameter as a string property.
        FullTagPath.Name = "TagName"
        FullTagPath.Description = ""
        FullTagPath.Help = ""
        FullTagPath.PropertyType = ConvertTypeToString(GetType(String))
        FullTagPath.OASValue = New BrilaRel.OAS_Value(m_FullTagPathWithParameter)
        FullTagPath.InputType = BrilaRel.UDI_PropertyInputType.String
        Dim AllPropertiesList As New List(Of BrilaRel.UDI_Property)
        AllPropertiesList.Add(FullTagPath)
        ' The parallel lists of m_UDIDriverSDK are read under a lock on m_AllDriversConfig, and
        ' every list is indexed by the same PropertyIndex.
        SyncLock m_UDIDriverSDK.m_AllDriversConfig
            For PropertyIndex As Integer = 0 To m_UDIDriverSDK.AllTagUDIPropertyNamesList.Count - 1
                ' Only entries whose driver name with spaces equals m_UDIType are included, in
                ' list order.
                If CStr(m_UDIDriverSDK.AllTagUDIDriverNamesWithSpacesList(PropertyIndex)) = m_UDIType Then
                    Dim NewValue As Object
                    ' The value comes from UDIProperties when it holds the property's name as a
                    ' key, otherwise from the default raw value; a missing dictionary means
                    ' defaults for all.
                    If UDIProperties Is Nothing Then
                        NewValue = m_UDIDriverSDK.AllTagUDIPropertyDefaultRawValuesList(PropertyIndex)
                    Else
                        If UDIProperties.ContainsKey(CStr(m_UDIDriverSDK.AllTagUDIPropertyNamesList(PropertyIndex))) Then
                            NewValue = UDIProperties(CStr(m_UDIDriverSDK.AllTagUDIPropertyNamesList(PropertyIndex)))
                        Else
                            NewValue = m_UDIDriverSDK.AllTagUDIPropertyDefaultRawValuesList(PropertyIndex)
                        End If
                    End If
                    Dim NewProperty As New BrilaRel.UDI_Property
                    ' The output uses the original name, while the lookup above keyed on the entry
                    ' from AllTagUDIPropertyNamesList.
                    NewProperty.Name = CStr(m_UDIDriverSDK.AllTagUDIPropertyOriginalNamesList(PropertyIndex))
                    NewProperty.Description = CStr(m_UDIDriverSDK.AllTagUDIPropertyDescList(PropertyIndex))
                    NewProperty.Help = CStr(m_UDIDriverSDK.AllTagUDIPropertyHelpList(PropertyIndex))
                    NewProperty.PropertyType = ConvertTypeToString(CType(m_UDIDriverSDK.AllTagUDIPropertyTypeList(PropertyIndex), Type))
                    NewProperty.OASValue = New BrilaRel.OAS_Value(NewValue)
                    ' InputType is taken from the list entry through Convert.ToInt32.
                    NewProperty.InputType = Convert.ToInt32(m_UDIDriverSDK.AllTagUDIPropertyInputTypeList(PropertyIndex))
                    AllPropertiesList.Add(NewProperty)
                End If
            Next
        End SyncLock
        ' When m_UDIType matches no entry, the array holds only the TagName property.
        Return AllPropertiesList.ToArray
    End Function

#End Region

    'New for driver interface

End Class
