' Writes one value to a named parameter of a tag and reports the outcome in two ways: an OPC UA
' write-complete callback when the options ask for one, and SetWriteTagsResult with a numeric
' code. The parameter name picks the target: the tag's main value, a JSON path inside that value,
' an alarm limit's value, or a configuration property that WriteValueForProperty handles and
' finishes at once. For value writes, string input may first become a toggled Boolean, a typed
' array or an edited JSON document. The write is then routed by the parameter's data source to the
' driver interface or to a direct value write. Unwritable sources and exceptions are recorded once
' per tag path in the shared m_SystemErrorWriteTagFailList under SyncLock, and a later write that
' passes routing for that path removes the entry again.
Imports Spiral = ZalreZo.GlobalData.Spiral
Imports ZalreZo.ModuleCommon_ReadPoll
Imports ZalreZo.ModuleCommon_WritePoll
Imports ZalreZo.Utility
Imports NormeTra.UaServer
Imports Newtonsoft.Json.Linq

Partial Class FENREVELWriteTagValues

    ''' <summary>
    ''' Write a value to a tag's parameter.
    ''' </summary>
    ''' <param name="Parameter">The name of the parameter to write too.</param>
    ''' <param name="Value">The value to write to the parameter.</param>
    ''' <param name="ValueTime">The time to send with the write command.</param>
    Private Shared Sub WriteTag_Parameter_ValueWithGuid(ByVal Parameter As String, ByVal Value As Object, ByRef Tag As ClassTag, ByVal ValueTime As Date, ByVal opts As WriteTagOptions)

        ' The options object is unpacked into locals once, so every exit path below reports with
        ' the same flags, index and guid.
        Dim LockDriverInterfaceWriteQueue As Boolean = opts.LockDriverInterfaceWriteQueue
        Dim LockListOfDirectOPCWrites As Boolean = opts.LockListOfDirectOPCWrites
        Dim UseGuid As Boolean = opts.UseGuid
        ' When the options carry no write data, a new ClassOPCUAWriteData is used instead, so the
        ' okToUse checks before each callback never dereference Nothing.
        Dim locOPCUAWriteData As ClassOPCUAWriteData = If(opts.locOPCUAWriteData IsNot Nothing, opts.locOPCUAWriteData, New ClassOPCUAWriteData)

        ' On every early exit these three go straight to SetWriteTagsResult. On the driver and
        ' direct-value paths this method makes no result or callback call of its own; it passes
        ' them on, with UseGuid and locOPCUAWriteData, to the parameter's write method.
        Dim UseWriteTagsResult As Boolean = opts.UseWriteTagsResult
        Dim writeTagsIndex As Integer = opts.writeTagsIndex
        Dim writeTagsGuid As String = opts.writeTagsGuid

        ' UseValueTime matters only on the direct-value path, where it chooses ValueTime over
        ' ModuleCommon.ProcessValuesDate; the driver path uses ProcessValuesDate in every case.
        Dim UseValueTime As Boolean = opts.UseValueTime

        Try

            ' m_WriteTag_Parameter_Value_Index is a shared field this method sets to step numbers
            ' as it goes (1 to 29, then 38 to 42), so its last value shows how far the most recent
            ' call got.
            m_WriteTag_Parameter_Value_Index = 1

            Dim locP As ClassParameter

            ' UseJson and JsonPath are set only for parameters named JSON- followed by a path.
            ' They make the value path edit one part of the tag's JSON value instead of replacing
            ' the whole value.
            Dim UseJson As Boolean = False
            Dim JsonPath As String = ""

            ' Main-value and JSON-path writes go straight to Tag.Value. They skip both the
            ' property Select and the Nothing check that follows it.
            If Parameter = "Value" Then
                locP = Tag.Value
            ElseIf Parameter.StartsWith("JSON-") Then
                locP = Tag.Value
                UseJson = True
                ' Remove(0, 5) strips the five-character JSON- prefix, so JSON-$.motor.speed
                ' yields the path $.motor.speed for SelectTokens.
                JsonPath = Parameter.Remove(0, 5)
            Else

                ' Errors raised while choosing or writing a named parameter are caught here and
                ' reported as BadInternalError with code 10. This is separate from the value-write
                ' errors caught further down.
                Try

                    Select Case Parameter
                        Case "Value"
                            m_WriteTag_Parameter_Value_Index = 2
                            locP = Tag.Value
                        ' For the six alarm-limit names, the limit's own parameter becomes the
                        ' write target and control falls through to the value path below. Limit
                        ' values therefore get the same string conversion and data-source routing
                        ' as the tag's main value.
                        Case "HighHighAlarmLimit"
                            ' The Is...AlarmLimit flag is tested first, and CheckIf...AlarmLimit
                            ' is called with ValueTime only when the flag is False, before the
                            ' limit object is read. Each of the six limit cases repeats this
                            ' pattern.
                            If Not Tag.IsHighHighAlarmLimit Then Tag.CheckIfHighHighAlarmLimit(ValueTime)
                            m_WriteTag_Parameter_Value_Index = 3
                            locP = Tag.HighHighAlarmLimit
                        Case "HighAlarmLimit"
                            If Not Tag.IsHighAlarmLimit Then Tag.CheckIfHighAlarmLimit(ValueTime)
                            m_WriteTag_Parameter_Value_Index = 4
                            locP = Tag.HighAlarmLimit
                        Case "LowAlarmLimit"
                            If Not Tag.IsLowAlarmLimit Then Tag.CheckIfLowAlarmLimit(ValueTime)
                            m_WriteTag_Parameter_Value_Index = 5
                            locP = Tag.LowAlarmLimit
                        Case "LowLowAlarmLimit"
                            If Not Tag.IsLowLowAlarmLimit Then Tag.CheckIfLowLowAlarmLimit(ValueTime)
                            m_WriteTag_Parameter_Value_Index = 6
                            locP = Tag.LowLowAlarmLimit
                        Case "DigitalAlarmLimit"
                            If Not Tag.IsDigitalAlarmLimit Then Tag.CheckIfDigitalAlarmLimit(ValueTime)
                            m_WriteTag_Parameter_Value_Index = 7
                            locP = Tag.DigitalAlarmLimit
                        Case "ROCAlarmLimit"
                            If Not Tag.IsROCAlarmLimit Then Tag.CheckIfROCAlarmLimit(ValueTime)
                            m_WriteTag_Parameter_Value_Index = 8
                            locP = Tag.ROCAlarmLimit

                        ' Tag-level property names are passed to Tag.Value.WriteValueForProperty
                        ' with the parameter name, value and time. This branch never reaches the
                        ' data-source routing and ends the call itself.
                        Case "Total_Enable", "Total_Active", "Total_Active_By_Tag", "Total_Active_Tag", "Total_Sample_Rate", "Total_Gain", "Total_Gain_By_Tag", "Total_Gain_Tag", "Total_Initial", "Total_Reset_Daily", "Total_Reset_Monthly", "Total_Reset_Hour", "Total_Reset_Minute", "Total_Reset_By_Tag", "Total_Reset_Tag", "Quality_ResetCountsAndTime",
                             "Description", "TrimAtFirstNull", "ResetValue", "ResetTimeDelay", "TrendPoint", "Timestamp", "EnableBitmask", "BitmaskCompress", "Bitmask", "Gain", "SimulationRate", "SimulationType", "Offset", "HighRange", "LowRange", "ReadOnlyValue", "WriteOnlyValue", "DataSource", "Calculation", "KeysAndTags", "OPCItem", "Tag", "UDPClientTag", "DataType", "SourceWhenBad", "DefaultValueWhenBad", "DefaultValueDataTypeWhenBad", "OPCUpdateRate", "JSONStructure", "JSONStructureFromTag", "JSONStructureTag", "OPCItemKeepOnScan", "OverrideOPCQualityWhenBad", "OPCDeviceRead", "OPCDeviceReadTag", "ABAddress", "SiemensAddress", "OPCEnableComm", "OPCEnableCommTag", "OPCEnumerate", "OPCEnumerateStrings", "TargetEnableOPCItem", "TargetEnable", "TargetOPCItem", "TargetOPCUpdateRate", "TargetFloatDeadband", "TargetWriteContinuously", "TargetWriteContinuouslyFrequency", "Units", "Document", "TagID", "TimeOnAndCountsEnable", "TimeOnAndCountsDailyResetHour", "TimeOnAndCountsDailyResetMinute", "TimeOnAndCountsPeriod1", "TimeOnAndCountsPeriod2", "TimeOnAndCountsResetEnable", "TimeOnAndCountsResetTag", "TimeOnUnits", "AcknowledgeAlarmsEnable", "AcknowledgeAlarmsGroups", "UseEnumeratedIndex", "EnumeratedIndex", "LimitWrites", "AlarmsDailyTimeRangeDisable", "AlarmsDailyTimeRangeDisableStartHour", "AlarmsDailyTimeRangeDisableStartMinute", "AlarmsDailyTimeRangeDisableEndHour", "AlarmsDailyTimeRangeDisableEndMinute", "AlarmsDateRangeDisable", "AlarmsDateRangeDisableStart", "AlarmsDateRangeDisableStartString", "AlarmsDateRangeDisableEnd", "AlarmsDateRangeDisableEndString", "TimeOnAndCountsReset"

                            ' If WriteValueForProperty throws, the index is left at 9 and the
                            ' Catch below reports code 10.
                            m_WriteTag_Parameter_Value_Index = 9

                            ' The write is declared successful as soon as WriteValueForProperty
                            ' returns without throwing.
                            Tag.Value.WriteValueForProperty(Parameter, Value, ValueTime)

                            m_WriteTag_Parameter_Value_Index = 10

                            ' The OPC UA completion casts the transaction to TransactionHandle and
                            ' its Callback to WriteCompleteEventHandler, then invokes it with the
                            ' operation handle, the callback data and a status code. The empty
                            ' Catch keeps a failing callback from skipping the SetWriteTagsResult
                            ' call that follows. Every other callback block in this method has the
                            ' same shape with a different status.
                            If UseGuid = True Then
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                    End If
                                Catch
                                End Try
                            End If

                            ' Code 0 is the success result. The other codes used here are 9,
                            ' paired with BadNodeIdUnknown or BadNotWritable, and 10, paired with
                            ' BadInternalError.
                            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                            ' Exit Sub is needed because locP is never assigned in this branch.
                            ' Falling through would hit the locP Nothing check and send a second,
                            ' failing status after the Good one.
                            Exit Sub

                        ' Property names with the HighHighAlarm prefix go to the
                        ' HighHighAlarmLimit parameter's WriteValueForProperty, which receives the
                        ' full prefixed name. The High, Low, LowLow, Digital and ROC groups below
                        ' repeat this with their own limit and step numbers.
                        Case "HighHighAlarmText", "HighHighAlarmEnable", "HighHighAlarmLatchEnable", "HighHighAlarmGroup", "HighHighAlarmPriority", "HighHighAlarmDeadband", "HighHighAlarmTimeDelay", "HighHighAlarmTrendPoint", "HighHighAlarmTimestamp", "HighHighAlarmGain", "HighHighAlarmOffset", "HighHighAlarmHighRange", "HighHighAlarmLowRange", "HighHighAlarmOutOfRange", "HighHighAlarmReadOnlyValue", "HighHighAlarmDataSource", "HighHighAlarmCalculation", "HighHighAlarmOPCItem", "HighHighAlarmTag", "HighHighAlarmUDPClientTag", "HighHighAlarmSourceWhenBad", "HighHighAlarmDefaultValueWhenBad", "HighHighAlarmDefaultValueDataTypeWhenBad", "HighHighAlarmOPCUpdateRate", "HighHighAlarmOverrideOPCQualityWhenBad", "HighHighAlarmOPCDeviceRead", "HighHighAlarmOPCEnableComm", "HighHighAlarmOPCEnableCommTag", "HighHighAlarmEnableWithTag", "HighHighAlarmEnableTag", "HighHighAlarmOPCDeviceReadTag", "HighHighAlarmABAddress", "HighHighAlarmSiemensAddress", "HighHighAlarmUnits", "HighHighAlarmDocument", "HighHighAlarmTagID", "HighHighAlarmTimeOnAndCountsEnable", "HighHighAlarmTimeOnAndCountsDailyResetHour", "HighHighAlarmTimeOnAndCountsDailyResetMinute", "HighHighAlarmTimeOnAndCountsPeriod1", "HighHighAlarmTimeOnAndCountsPeriod2", "HighHighAlarmTimeOnAndCountsResetEnable", "HighHighAlarmTimeOnAndCountsResetTag", "HighHighAlarmDynamicAlarmText", "HighHighAlarmDynamicAlarmTextTag", "HighHighAlarmLogAsEvent", "HighHighAlarmTimeStampOffset", "HighHighAlarmDailyTimeRangeDisable", "HighHighAlarmDailyTimeRangeDisableStartHour", "HighHighAlarmDailyTimeRangeDisableStartMinute", "HighHighAlarmDailyTimeRangeDisableEndHour", "HighHighAlarmDailyTimeRangeDisableEndMinute", "HighHighAlarmDateRangeDisable", "HighHighAlarmDateRangeDisableStart", "HighHighAlarmDateRangeDisableStartString", "HighHighAlarmDateRangeDisableEnd", "HighHighAlarmDateRangeDisableEndString", "HighHighAlarmSimulationRate", "HighHighAlarmSimulationType", "HighHighAlarmAcknowledge", "HighHighAlarmLatchReset", "HighHighAlarmTimeOnUnits", "HighHighAlarmLimitWrites", "HighHighAlarmTimeOnAndCountsReset"

                            m_WriteTag_Parameter_Value_Index = 11

                            ' Unlike the limit-value cases above, CheckIfHighHighAlarmLimit is
                            ' called here with no time argument; each alarm-property group below
                            ' does the same.
                            If Not Tag.IsHighHighAlarmLimit Then Tag.CheckIfHighHighAlarmLimit()

                            m_WriteTag_Parameter_Value_Index = 12

                            Tag.HighHighAlarmLimit.WriteValueForProperty(Parameter, Value, ValueTime)

                            m_WriteTag_Parameter_Value_Index = 13

                            If UseGuid = True Then
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                    End If
                                Catch
                                End Try
                            End If

                            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                            Exit Sub

                        ' High alarm properties follow the same sequence as the HighHigh group and
                        ' mark steps 14 to 16.
                        Case "HighAlarmText", "HighAlarmEnable", "HighAlarmLatchEnable", "HighAlarmGroup", "HighAlarmPriority", "HighAlarmDeadband", "HighAlarmTimeDelay", "HighAlarmTrendPoint", "HighAlarmTimestamp", "HighAlarmGain", "HighAlarmOffset", "HighAlarmHighRange", "HighAlarmLowRange", "HighAlarmOutOfRange", "HighAlarmReadOnlyValue", "HighAlarmDataSource", "HighAlarmCalculation", "HighAlarmOPCItem", "HighAlarmTag", "HighAlarmUDPClientTag", "HighAlarmSourceWhenBad", "HighAlarmDefaultValueWhenBad", "HighAlarmDefaultValueDataTypeWhenBad", "HighAlarmOPCUpdateRate", "HighAlarmOverrideOPCQualityWhenBad", "HighAlarmOPCDeviceRead", "HighAlarmOPCEnableComm", "HighAlarmOPCEnableCommTag", "HighAlarmEnableWithTag", "HighAlarmEnableTag", "HighAlarmOPCDeviceReadTag", "HighAlarmABAddress", "HighAlarmSiemensAddress", "HighAlarmUnits", "HighAlarmDocument", "HighAlarmTagID", "HighAlarmTimeOnAndCountsEnable", "HighAlarmTimeOnAndCountsDailyResetHour", "HighAlarmTimeOnAndCountsDailyResetMinute", "HighAlarmTimeOnAndCountsPeriod1", "HighAlarmTimeOnAndCountsPeriod2", "HighAlarmTimeOnAndCountsResetEnable", "HighAlarmTimeOnAndCountsResetTag", "HighAlarmDynamicAlarmText", "HighAlarmDynamicAlarmTextTag", "HighAlarmLogAsEvent", "HighAlarmTimeStampOffset", "HighAlarmDailyTimeRangeDisable", "HighAlarmDailyTimeRangeDisableStartHour", "HighAlarmDailyTimeRangeDisableStartMinute", "HighAlarmDailyTimeRangeDisableEndHour", "HighAlarmDailyTimeRangeDisableEndMinute", "HighAlarmDateRangeDisable", "HighAlarmDateRangeDisableStart", "HighAlarmDateRangeDisableStartString", "HighAlarmDateRangeDisableEnd", "HighAlarmDateRangeDisableEndString", "HighAlarmSimulationRate", "HighAlarmSimulationType", "HighAlarmAcknowledge", "HighAlarmLatchReset", "HighAlarmTimeOnUnits", "HighAlarmLimitWrites", "HighAlarmTimeOnAndCountsReset"

                            m_WriteTag_Parameter_Value_Index = 14

                            If Not Tag.IsHighAlarmLimit Then Tag.CheckIfHighAlarmLimit()

                            m_WriteTag_Parameter_Value_Index = 15

                            Tag.HighAlarmLimit.WriteValueForProperty(Parameter, Value, ValueTime)

                            m_WriteTag_Parameter_Value_Index = 16

                            If UseGuid = True Then
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                    End If
                                Catch
                                End Try
                            End If

                            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                            Exit Sub

                        ' Low alarm properties follow the same sequence and mark steps 17 to 19.
                        Case "LowAlarmText", "LowAlarmEnable", "LowAlarmLatchEnable", "LowAlarmGroup", "LowAlarmPriority", "LowAlarmDeadband", "LowAlarmTimeDelay", "LowAlarmTrendPoint", "LowAlarmTimestamp", "LowAlarmGain", "LowAlarmOffset", "LowAlarmHighRange", "LowAlarmLowRange", "LowAlarmOutOfRange", "LowAlarmReadOnlyValue", "LowAlarmDataSource", "LowAlarmCalculation", "LowAlarmOPCItem", "LowAlarmTag", "LowAlarmUDPClientTag", "LowAlarmSourceWhenBad", "LowAlarmDefaultValueWhenBad", "LowAlarmDefaultValueDataTypeWhenBad", "LowAlarmOPCUpdateRate", "LowAlarmOverrideOPCQualityWhenBad", "LowAlarmOPCDeviceRead", "LowAlarmOPCEnableComm", "LowAlarmOPCEnableCommTag", "LowAlarmEnableWithTag", "LowAlarmEnableTag", "LowAlarmOPCDeviceReadTag", "LowAlarmABAddress", "LowAlarmSiemensAddress", "LowAlarmUnits", "LowAlarmDocument", "LowAlarmTagID", "LowAlarmTimeOnAndCountsEnable", "LowAlarmTimeOnAndCountsDailyResetHour", "LowAlarmTimeOnAndCountsDailyResetMinute", "LowAlarmTimeOnAndCountsPeriod1", "LowAlarmTimeOnAndCountsPeriod2", "LowAlarmTimeOnAndCountsResetEnable", "LowAlarmTimeOnAndCountsResetTag", "LowAlarmDynamicAlarmText", "LowAlarmDynamicAlarmTextTag", "LowAlarmLogAsEvent", "LowAlarmTimeStampOffset", "LowAlarmDailyTimeRangeDisable", "LowAlarmDailyTimeRangeDisableStartHour", "LowAlarmDailyTimeRangeDisableStartMinute", "LowAlarmDailyTimeRangeDisableEndHour", "LowAlarmDailyTimeRangeDisableEndMinute", "LowAlarmDateRangeDisable", "LowAlarmDateRangeDisableStart", "LowAlarmDateRangeDisableStartString", "LowAlarmDateRangeDisableEnd", "LowAlarmDateRangeDisableEndString", "LowAlarmSimulationRate", "LowAlarmSimulationType", "LowAlarmAcknowledge", "LowAlarmLatchReset", "LowAlarmTimeOnUnits", "LowAlarmLimitWrites", "LowAlarmTimeOnAndCountsReset"

                            m_WriteTag_Parameter_Value_Index = 17

                            If Not Tag.IsLowAlarmLimit Then Tag.CheckIfLowAlarmLimit()

                            m_WriteTag_Parameter_Value_Index = 18

                            Tag.LowAlarmLimit.WriteValueForProperty(Parameter, Value, ValueTime)

                            m_WriteTag_Parameter_Value_Index = 19

                            If UseGuid = True Then
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                    End If
                                Catch
                                End Try
                            End If

                            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                            Exit Sub

                        ' LowLow alarm properties follow the same sequence and mark steps 20 to
                        ' 22.
                        Case "LowLowAlarmText", "LowLowAlarmEnable", "LowLowAlarmLatchEnable", "LowLowAlarmGroup", "LowLowAlarmPriority", "LowLowAlarmDeadband", "LowLowAlarmTimeDelay", "LowLowAlarmTrendPoint", "LowLowAlarmTimestamp", "LowLowAlarmGain", "LowLowAlarmOffset", "LowLowAlarmHighRange", "LowLowAlarmLowRange", "LowLowAlarmOutOfRange", "LowLowAlarmReadOnlyValue", "LowLowAlarmDataSource", "LowLowAlarmCalculation", "LowLowAlarmOPCItem", "LowLowAlarmTag", "LowLowAlarmUDPClientTag", "LowLowAlarmSourceWhenBad", "LowLowAlarmDefaultValueWhenBad", "LowLowAlarmDefaultValueDataTypeWhenBad", "LowLowAlarmOPCUpdateRate", "LowLowAlarmOverrideOPCQualityWhenBad", "LowLowAlarmOPCDeviceRead", "LowLowAlarmOPCEnableComm", "LowLowAlarmOPCEnableCommTag", "LowLowAlarmEnableWithTag", "LowLowAlarmEnableTag", "LowLowAlarmOPCDeviceReadTag", "LowLowAlarmABAddress", "LowLowAlarmSiemensAddress", "LowLowAlarmUnits", "LowLowAlarmDocument", "LowLowAlarmTagID", "LowLowAlarmTimeOnAndCountsEnable", "LowLowAlarmTimeOnAndCountsDailyResetHour", "LowLowAlarmTimeOnAndCountsDailyResetMinute", "LowLowAlarmTimeOnAndCountsPeriod1", "LowLowAlarmTimeOnAndCountsPeriod2", "LowLowAlarmTimeOnAndCountsResetEnable", "LowLowAlarmTimeOnAndCountsResetTag", "LowLowAlarmDynamicAlarmText", "LowLowAlarmDynamicAlarmTextTag", "LowLowAlarmLogAsEvent", "LowLowAlarmTimeStampOffset", "LowLowAlarmDailyTimeRangeDisable", "LowLowAlarmDailyTimeRangeDisableStartHour", "LowLowAlarmDailyTimeRangeDisableStartMinute", "LowLowAlarmDailyTimeRangeDisableEndHour", "LowLowAlarmDailyTimeRangeDisableEndMinute", "LowLowAlarmDateRangeDisable", "LowLowAlarmDateRangeDisableStart", "LowLowAlarmDateRangeDisableStartString", "LowLowAlarmDateRangeDisableEnd", "LowLowAlarmDateRangeDisableEndString", "LowLowAlarmSimulationRate", "LowLowAlarmSimulationType", "LowLowAlarmAcknowledge", "LowLowAlarmLatchReset", "LowLowAlarmTimeOnUnits", "LowLowAlarmLimitWrites", "LowLowAlarmTimeOnAndCountsReset"

                            m_WriteTag_Parameter_Value_Index = 20

                            If Not Tag.IsLowLowAlarmLimit Then Tag.CheckIfLowLowAlarmLimit()

                            m_WriteTag_Parameter_Value_Index = 21

                            Tag.LowLowAlarmLimit.WriteValueForProperty(Parameter, Value, ValueTime)

                            m_WriteTag_Parameter_Value_Index = 22

                            If UseGuid = True Then
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                    End If
                                Catch
                                End Try
                            End If

                            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                            Exit Sub

                        ' The Digital list has no Deadband, OutOfRange or LimitWrites entry, so
                        ' those Digital names fall through to Case Else and are reported as
                        ' unknown.
                        Case "DigitalAlarmText", "DigitalAlarmEnable", "DigitalAlarmLatchEnable", "DigitalAlarmGroup", "DigitalAlarmPriority", "DigitalAlarmTimeDelay", "DigitalAlarmTrendPoint", "DigitalAlarmTimestamp", "DigitalAlarmGain", "DigitalAlarmOffset", "DigitalAlarmHighRange", "DigitalAlarmLowRange", "DigitalAlarmReadOnlyValue", "DigitalAlarmDataSource", "DigitalAlarmCalculation", "DigitalAlarmOPCItem", "DigitalAlarmTag", "DigitalAlarmUDPClientTag", "DigitalAlarmSourceWhenBad", "DigitalAlarmDefaultValueWhenBad", "DigitalAlarmDefaultValueDataTypeWhenBad", "DigitalAlarmOPCUpdateRate", "DigitalAlarmOverrideOPCQualityWhenBad", "DigitalAlarmOPCDeviceRead", "DigitalAlarmOPCEnableComm", "DigitalAlarmOPCEnableCommTag", "DigitalAlarmEnableWithTag", "DigitalAlarmEnableTag", "DigitalAlarmOPCDeviceReadTag", "DigitalAlarmABAddress", "DigitalAlarmSiemensAddress", "DigitalAlarmUnits", "DigitalAlarmDocument", "DigitalAlarmTagID", "DigitalAlarmTimeOnAndCountsEnable", "DigitalAlarmTimeOnAndCountsDailyResetHour", "DigitalAlarmTimeOnAndCountsDailyResetMinute", "DigitalAlarmTimeOnAndCountsPeriod1", "DigitalAlarmTimeOnAndCountsPeriod2", "DigitalAlarmTimeOnAndCountsResetEnable", "DigitalAlarmTimeOnAndCountsResetTag", "DigitalAlarmDynamicAlarmText", "DigitalAlarmDynamicAlarmTextTag", "DigitalAlarmLogAsEvent", "DigitalAlarmTimeStampOffset", "DigitalAlarmDailyTimeRangeDisable", "DigitalAlarmDailyTimeRangeDisableStartHour", "DigitalAlarmDailyTimeRangeDisableStartMinute", "DigitalAlarmDailyTimeRangeDisableEndHour", "DigitalAlarmDailyTimeRangeDisableEndMinute", "DigitalAlarmDateRangeDisable", "DigitalAlarmDateRangeDisableStart", "DigitalAlarmDateRangeDisableStartString", "DigitalAlarmDateRangeDisableEnd", "DigitalAlarmDateRangeDisableEndString", "DigitalAlarmSimulationRate", "DigitalAlarmSimulationType", "DigitalAlarmAcknowledge", "DigitalAlarmLatchReset", "DigitalAlarmTimeOnUnits", "DigitalAlarmTimeOnAndCountsReset"

                            m_WriteTag_Parameter_Value_Index = 23

                            If Not Tag.IsDigitalAlarmLimit Then Tag.CheckIfDigitalAlarmLimit()

                            m_WriteTag_Parameter_Value_Index = 24

                            Tag.DigitalAlarmLimit.WriteValueForProperty(Parameter, Value, ValueTime)

                            m_WriteTag_Parameter_Value_Index = 25

                            If UseGuid = True Then
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                    End If
                                Catch
                                End Try
                            End If

                            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                            Exit Sub

                        ' The ROC list adds SampleRate and Type but has no TimeDelay or OutOfRange
                        ' entry, so ROCAlarmTimeDelay and ROCAlarmOutOfRange reach Case Else.
                        Case "ROCAlarmText", "ROCAlarmEnable", "ROCAlarmLatchEnable", "ROCAlarmGroup", "ROCAlarmPriority", "ROCAlarmDeadband", "ROCAlarmSampleRate", "ROCAlarmTrendPoint", "ROCAlarmTimestamp", "ROCAlarmGain", "ROCAlarmOffset", "ROCAlarmHighRange", "ROCAlarmLowRange", "ROCAlarmReadOnlyValue", "ROCAlarmDataSource", "ROCAlarmCalculation", "ROCAlarmOPCItem", "ROCAlarmTag", "ROCAlarmUDPClientTag", "ROCAlarmSourceWhenBad", "ROCAlarmDefaultValueWhenBad", "ROCAlarmDefaultValueDataTypeWhenBad", "ROCAlarmOPCUpdateRate", "ROCAlarmOverrideOPCQualityWhenBad", "ROCAlarmOPCDeviceRead", "ROCAlarmOPCEnableComm", "ROCAlarmOPCEnableCommTag", "ROCAlarmEnableWithTag", "ROCAlarmEnableTag", "ROCAlarmOPCDeviceReadTag", "ROCAlarmABAddress", "ROCAlarmSiemensAddress", "ROCAlarmUnits", "ROCAlarmDocument", "ROCAlarmTagID", "ROCAlarmTimeOnAndCountsEnable", "ROCAlarmTimeOnAndCountsDailyResetHour", "ROCAlarmTimeOnAndCountsDailyResetMinute", "ROCAlarmTimeOnAndCountsPeriod1", "ROCAlarmTimeOnAndCountsPeriod2", "ROCAlarmTimeOnAndCountsResetEnable", "ROCAlarmTimeOnAndCountsResetTag", "ROCAlarmDynamicAlarmText", "ROCAlarmDynamicAlarmTextTag", "ROCAlarmLogAsEvent", "ROCAlarmTimeStampOffset", "ROCAlarmDailyTimeRangeDisable", "ROCAlarmDailyTimeRangeDisableStartHour", "ROCAlarmDailyTimeRangeDisableStartMinute", "ROCAlarmDailyTimeRangeDisableEndHour", "ROCAlarmDailyTimeRangeDisableEndMinute", "ROCAlarmDateRangeDisable", "ROCAlarmDateRangeDisableStart", "ROCAlarmDateRangeDisableStartString", "ROCAlarmDateRangeDisableEnd", "ROCAlarmDateRangeDisableEndString", "ROCAlarmType", "ROCAlarmSimulationRate", "ROCAlarmSimulationType", "ROCAlarmAcknowledge", "ROCAlarmLatchReset", "ROCAlarmTimeOnUnits", "ROCAlarmLimitWrites", "ROCAlarmTimeOnAndCountsReset"

                            m_WriteTag_Parameter_Value_Index = 26

                            If Not Tag.IsROCAlarmLimit Then Tag.CheckIfROCAlarmLimit()

                            m_WriteTag_Parameter_Value_Index = 27

                            Tag.ROCAlarmLimit.WriteValueForProperty(Parameter, Value, ValueTime)

                            m_WriteTag_Parameter_Value_Index = 28

                            If UseGuid = True Then
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                    End If
                                Catch
                                End Try
                            End If

                            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                            Exit Sub

                        Case Else

                            ' No point to this area of code.  Intent is to get an error
                            ' message when we try to use a non-existent parameter.
                            ' However, this is all handled before here when checking
                            ' if the tag has the parameter.

                            If UseGuid = True Then
                                ' An unmatched name completes the OPC UA write with
                                ' BadNodeIdUnknown and is reported with code 9.
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadNodeIdUnknown, False)
                                    End If
                                Catch
                                End Try
                            End If

                            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 9)
                            Exit Sub

                    End Select

                Catch ex As Exception

                    ' The error is logged only when OASLogs.m_LogErrors is set; the callback and
                    ' the result code are sent either way.
                    If ZalreZo.OASLogs.m_LogErrors = True Then ZalreZo.OASLogs.LogError("WriteTag_Parameter_Value: Exception: " & ex.Message)

                    If UseGuid = True Then
                        Try
                            If locOPCUAWriteData.okToUse Then
                                CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadInternalError, False)
                            End If
                        Catch
                        End Try
                    End If

                    SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 10)
                    ' Exit Sub keeps a failed property lookup from continuing into the value path
                    ' with locP unset.
                    Exit Sub

                End Try

                ' Only the Else branch reaches this check. An alarm limit that is still Nothing
                ' after its CheckIf call is reported as an unknown node with code 9, rather than
                ' failing later on a null reference.
                If locP Is Nothing Then

                    If UseGuid = True Then
                        Try
                            If locOPCUAWriteData.okToUse Then
                                CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadNodeIdUnknown, False)
                            End If
                        Catch
                        End Try
                    End If

                    SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 9)
                    Exit Sub

                End If

            End If

            ' From here every path writes locP's value. Exceptions inside this block are reported
            ' as BadInternalError with code 10 and added to the shared failure list; the outer
            ' Catch handles only errors outside it.
            Try

                ' A string value may be a toggle command or a bracketed list of comma-separated values for an array.
                If Value IsNot Nothing AndAlso Value.GetType() Is GetType(String) Then

                    ' Only Value is replaced, never locP.Value, so the conversions below change
                    ' what gets written and not the stored value.
                    Dim ValueString As String = CStr(Value)

                    ' The match on toggle is case-sensitive. When the current value is Boolean the
                    ' new value is its opposite, so a current True writes False. For any other
                    ' current type, Value stays the string toggle and is written as such. A
                    ' Nothing current value makes GetType throw, which the Catch below reports
                    ' with code 10.
                    If ValueString = "toggle" Then

                        If locP.Value.GetType() Is GetType(Boolean) Then
                            If CBool(locP.Value) Then
                                Value = False
                            Else
                                Value = True
                            End If
                        End If

                    ElseIf ValueString.StartsWith("[") AndAlso ValueString.EndsWith("]") Then

                        ' Remove the first and last characters
                        ValueString = ValueString.Remove(0, 1)
                        ' After both removals, [1,2,3] has become 1,2,3. A bare [] leaves an empty
                        ' string, which Split turns into one empty element.
                        ValueString = ValueString.Remove((ValueString.Length - 1), 1)

                        ' Convert into a string array of values
                        Dim arrayValues() As String = ValueString.Split(",", StringSplitOptions.None)

                        ' The conversion target follows locP.DataType, not the text. For example,
                        ' [1,0,1] becomes the Integer array 1, 0, 1 for ArrayInteger but fails for
                        ' ArrayBool. For non-array data types no case matches, and Value keeps the
                        ' original bracketed string.
                        Select Case locP.DataType

                            Case ClassParameter.DataTypeTypes.ArrayBool

                                Dim i As Integer

                                ' Create an array of the same size.
                                Dim arrayValues2(arrayValues.Length - 1) As Boolean

                                'Step through the array and convert each value.
                                For i = 0 To arrayValues2.Length - 1
                                    ' Each element must read true or false, in any letter case and
                                    ' with surrounding white space allowed. Anything else,
                                    ' including 1 or an empty element, throws FormatException, and
                                    ' the whole write fails with code 10.
                                    arrayValues2(i) = Convert.ToBoolean(arrayValues(i))
                                Next

                                Value = arrayValues2

                            Case ClassParameter.DataTypeTypes.ArrayByte

                                Dim i As Integer

                                ' Create an array of the same size.
                                Dim arrayValues2(arrayValues.Length - 1) As Byte

                                'Step through the array and convert each value.
                                For i = 0 To arrayValues2.Length - 1
                                    ' Convert.ToByte throws OverflowException outside 0 to 255, so
                                    ' [255,256] fails the write rather than wrapping.
                                    arrayValues2(i) = Convert.ToByte(arrayValues(i))
                                Next

                                Value = arrayValues2

                            Case ClassParameter.DataTypeTypes.ArrayDouble

                                Dim i As Integer

                                ' Create an array of the same size.
                                Dim arrayValues2(arrayValues.Length - 1) As Double

                                'Step through the array and convert each value.
                                For i = 0 To arrayValues2.Length - 1
                                    arrayValues2(i) = Convert.ToDouble(arrayValues(i))
                                Next

                                Value = arrayValues2

                            Case ClassParameter.DataTypeTypes.ArrayInteger

                                Dim i As Integer

                                ' Create an array of the same size.
                                Dim arrayValues2(arrayValues.Length - 1) As Integer

                                'Step through the array and convert each value.
                                For i = 0 To arrayValues2.Length - 1
                                    ' Convert.ToInt32 rejects fractional text, so [1.5] throws and
                                    ' the write reports code 10.
                                    arrayValues2(i) = Convert.ToInt32(arrayValues(i))
                                Next

                                Value = arrayValues2

                            Case ClassParameter.DataTypeTypes.ArraySingle

                                Dim i As Integer

                                ' Create an array of the same size.
                                Dim arrayValues2(arrayValues.Length - 1) As Single

                                'Step through the array and convert each value.
                                For i = 0 To arrayValues2.Length - 1
                                    ' Singles are parsed under the same culture rules as the
                                    ' Double case.
                                    arrayValues2(i) = Convert.ToSingle(arrayValues(i))
                                Next

                                Value = arrayValues2

                            Case ClassParameter.DataTypeTypes.ArrayString

                                Dim i As Integer

                                ' Create an array of the same size.
                                Dim arrayValues2(arrayValues.Length - 1) As String

                                'Step through the array and copy each value.
                                For i = 0 To arrayValues2.Length - 1
                                    ' String elements are copied as they are, so [a, b] yields a
                                    ' and b with a leading space; no trimming or quote handling is
                                    ' done.
                                    arrayValues2(i) = arrayValues(i)
                                Next

                                Value = arrayValues2

                        End Select

                    End If

                End If

                m_WriteTag_Parameter_Value_Index = 29

                '----------------------------------------

                If UseJson Then

                    ' A JSON-path write edits the tag's current value: locP.Value is parsed as an
                    ' object, the selected tokens are replaced, and the whole document becomes the
                    ' value to write. If the current value is not a JSON object, Parse throws and
                    ' the write ends in the Catch with code 10.
                    Dim o As JObject = JObject.Parse(locP.Value)

                    Dim source As JToken

                    ' The incoming value is taken as text here; the parse attempt below decides
                    ' which token type it becomes.
                    Dim jvSource As String = Value

                    Dim returnTokens As IEnumerable(Of JToken)

                    Try
                        ' Valid JSON text keeps its JSON type, so 5 becomes a number and {"a":1}
                        ' an object.
                        source = JToken.Parse(jvSource)
                    Catch
                        ' Text that isn't valid JSON falls back in order. First, true or false in
                        ' any letter case becomes a Boolean. Next, anything Double.TryParse
                        ' accepts becomes a number. Otherwise the raw text becomes a JSON string,
                        ' so hello is written as "hello".
                        If jvSource.ToLower = "true" OrElse jvSource.ToLower = "false" Then
                            source = Boolean.Parse(jvSource.ToLower)
                        Else
                            Dim result As Double = 0.0
                            If Double.TryParse(jvSource, result) Then
                                source = result
                            Else
                                source = jvSource
                            End If
                        End If
                    End Try

                    ' SelectTokens may match zero, one or many tokens. With zero matches the
                    ' document is written back unchanged; with several, as with $.pumps[*].speed,
                    ' each match receives the same new value.
                    returnTokens = o.SelectTokens(JsonPath)

                    For Each token As JToken In returnTokens
                        token.Replace(source)
                    Next

                    ' ToString produces indented JSON, so the written text can differ in layout
                    ' from the stored text even when no token changed.
                    Value = o.ToString

                    '----------------------------------------

                End If

                '----------------------------------------

                Dim WriteNotValid As Boolean = False

                '----------------------------------------
                ' Handle Direct_OPC writes here

                If locP.ParameterSource = ClassParameter.ParameterSourceType.OPCItem Then

                    m_WriteTag_Parameter_Value_Index = 38

                    '----------------------------------------
                ElseIf locP.ParameterSourceIsDriverInterface() Then

                    Dim WriteFlag As Boolean

                    ' WriteFlag is False only when Value is Nothing, and it is passed along with
                    ' the value to WriteDriverInterfaceValue.
                    If Value Is Nothing Then
                        WriteFlag = False
                    Else
                        WriteFlag = True
                    End If

                    If locP.UseGainOffset Then

                        Try

                            ' Gain and offset are undone before sending, using (Value - Offset) /
                            ' Gain, so Gain 2 and Offset 10 turn a write of 30 into 10. A zero
                            ' gain skips the step. A value CDbl cannot convert is sent unchanged,
                            ' because the empty Catch drops the error.
                            If locP.Gain <> 0.0 Then
                                Value = (CDbl(Value) - locP.Offset) / locP.Gain
                            End If

                        Catch
                        End Try

                    End If

                    ' The driver write is stamped with ModuleCommon.ProcessValuesDate rather than
                    ' ValueTime. It receives the queue lock flag plus all OPC UA and result data;
                    ' this method sends no status of its own for this path.
                    locP.WriteDriverInterfaceValue(Value, ModuleCommon.ProcessValuesDate, WriteFlag, LockDriverInterfaceWriteQueue, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, False)

                    '----------------------------------------
                ElseIf locP.ParameterSource = ClassParameter.ParameterSourceType.Value Or
                       locP.ParameterSource = ClassParameter.ParameterSourceType.JSON Or
                       locP.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or
                       locP.ParameterSource = ClassParameter.ParameterSourceType.FileText Or
                       locP.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then

                    ' Value, JSON and file sources are written straight to the parameter rather
                    ' than through a driver.
                    m_WriteTag_Parameter_Value_Index = 39

                    Dim VTime As Date
                    ' ValueTime is stamped only when the options ask for it; otherwise the common
                    ' processing date is used.
                    If UseValueTime Then
                        VTime = ValueTime
                    Else
                        VTime = ModuleCommon.ProcessValuesDate
                    End If

                    ' As on the driver path, the OPC UA write data and result fields are handed to
                    ' WriteValueWithCommonDate, and no callback or result is sent here.
                    locP.WriteValueWithCommonDate(Value, VTime, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid)

                    m_WriteTag_Parameter_Value_Index = 40

                Else
                    ' Else can't write to this data source.

                    If UseGuid = True Then
                        ' Any other data source cannot be written by this method. The write
                        ' completes as BadNotWritable with code 9 and is flagged for the failure
                        ' log below.
                        Try
                            If locOPCUAWriteData.okToUse Then
                                CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadNotWritable, False)
                            End If
                        Catch
                        End Try
                    End If

                    SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 9)

                    m_WriteTag_Parameter_Value_Index = 41

                    ' WriteNotValid is set only in this branch, and it selects which of the two
                    ' logging branches below runs.
                    WriteNotValid = True

                End If

                '----------------------------------------

                If WriteNotValid = True Then

                    Dim tagpath As String
                    ' The key includes the reference path when one is set. ReferencePath Area1,
                    ' tag Pump and parameter Value give Area1.Pump.Value; without a reference path
                    ' the key is Pump.Value.
                    If Tag.ReferencePath <> "" Then
                        tagpath = Tag.ReferencePath & "." & Tag.Name & "." & Parameter
                    Else
                        tagpath = Tag.Name & "." & Parameter
                    End If

                    ' The dictionary is shared, so the lookup and any change to it are made under
                    ' SyncLock on the dictionary itself.
                    SyncLock m_SystemErrorWriteTagFailList

                        ' A path is logged as a system error only when it is first added. Repeated
                        ' failed writes to the same parameter therefore produce one log entry
                        ' until a later write clears it.
                        If m_SystemErrorWriteTagFailList.ContainsKey(tagpath) = False Then
                            m_SystemErrorWriteTagFailList.Add(tagpath, 0)
                            ZalreZo.OASLogs.LogSystemError(0, True, "Write", "Failure", tagpath, 1, "Write Failure to Tag: Data Source " & locP.ParameterSource.ToString & " is not valid to write to.", False, False, "")
                        End If

                    End SyncLock

                ElseIf m_SystemErrorWriteTagFailList.Count > 0 Then

                    Dim tagpath As String
                    If Tag.ReferencePath <> "" Then
                        tagpath = Tag.ReferencePath & "." & Tag.Name & "." & Parameter
                    Else
                        tagpath = Tag.Name & "." & Parameter
                    End If

                    SyncLock m_SystemErrorWriteTagFailList

                        ' Any write that passed routing, whatever the called method does with it
                        ' afterwards, removes the path and logs the error as cleared, with the
                        ' second argument False. The Count test before the lock skips this work
                        ' when no failures are recorded.
                        If m_SystemErrorWriteTagFailList.ContainsKey(tagpath) = True Then
                            m_SystemErrorWriteTagFailList.Remove(tagpath)
                            ZalreZo.OASLogs.LogSystemError(0, False, "Write", "Failure", tagpath, 1, "Write to Tag: Data Source " & locP.ParameterSource.ToString & " is valid to write to.", False, False, "")
                        End If

                    End SyncLock

                End If

            Catch ex2 As Exception

                ' Exceptions from conversion, JSON handling or the write calls complete the OPC UA
                ' write with BadInternalError and code 10.
                If UseGuid = True Then
                    Try
                        If locOPCUAWriteData.okToUse Then
                            CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadInternalError, False)
                        End If
                    Catch
                    End Try
                End If

                SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 10)

                ' Step 42 marks that this handler ran.
                m_WriteTag_Parameter_Value_Index = 42

                ' Recording the failure has its own empty Try, so a problem while logging cannot
                ' escape this handler.
                Try
                    Dim tagpath As String
                    If Tag.ReferencePath <> "" Then
                        tagpath = Tag.ReferencePath & "." & Tag.Name & "." & Parameter
                    Else
                        tagpath = Tag.Name & "." & Parameter
                    End If

                    SyncLock m_SystemErrorWriteTagFailList

                        ' The same one-entry-per-path rule applies as for unwritable sources, here
                        ' with the exception message in the log. A later write that passes routing
                        ' for the same path clears it through the removal branch above.
                        If m_SystemErrorWriteTagFailList.ContainsKey(tagpath) = False Then
                            m_SystemErrorWriteTagFailList.Add(tagpath, 0)
                            ZalreZo.OASLogs.LogSystemError(0, True, "Write", "Failure", tagpath, 1, "Write Failure to Tag: Exception: " & ex2.Message, False, False, "")
                        End If

                    End SyncLock

                Catch

                End Try

            End Try

        Catch exMain As Exception

            ' The outermost handler covers code outside the inner Try blocks and reports the same
            ' way they do. Its log line depends on m_LogErrors.
            If UseGuid = True Then
                Try
                    If locOPCUAWriteData.okToUse Then
                        CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadInternalError, False)
                    End If
                Catch
                End Try
            End If

            SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 10)

            If ZalreZo.OASLogs.m_LogErrors = True Then ZalreZo.OASLogs.LogError("ModuleCommon: WriteTag_Parameter_Value: Main Exception: " & exMain.Message)

        End Try

    End Sub

End Class
