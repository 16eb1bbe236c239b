' Applies a write request to a parameter and reports the outcome where a caller asked for it. A
' read-only flag and an optional low/high range check can reject the request first. Otherwise the
' value goes through UpdateValue, with a quality chosen from whether the value is Nothing and from
' the parameter's source type. WriteValueWithCommonDate reports a status to the UA server
' transaction callback and a code to SetWriteTagsResult on rejection, on exception, and on success
' for file-backed sources. WriteValue applies the same checks and value rules but reports nothing
' and drops rejected values silently.
Imports System.Security
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports MongoDB.Driver
Imports Newtonsoft.Json

Partial Friend Class ClassParameter
    Implements ISerializable

    ''' <summary>
    ''' CUInt widens the value directly, so 100 gives 100; a negative input is outside UInt32's
    ''' range and raises an OverflowException unless integer overflow checks are turned off for the
    ''' project.
    ''' </summary>
    Public Function int16_to_uint32(ByVal input As Int16) As UInt32
        Return CUInt(input)
    End Function


    ''' <summary>
    ''' UseGuid decides whether the UA transaction in locOPCUAWriteData gets a completion callback.
    ''' The three write-tags arguments route a result code to SetWriteTagsResult: 11 for read-only,
    ''' 12 for out of range or unconvertible, 10 for an unexpected exception, 0 for a file-source
    ''' success. For non-file sources the same completion arguments are passed into UpdateValue, and
    ''' this method sends no success report of its own.
    ''' </summary>
    Friend Sub WriteValueWithCommonDate(
                                    ByVal Value As Object,
                                    ByVal TimeStamp As DateTime,
                                    ByVal UseGuid As Boolean,
                                    ByVal locOPCUAWriteData As ClassOPCUAWriteData,
                                    ByVal UseWriteTagsResult As Boolean,
                                    ByVal writeTagsIndex As Integer,
                                    ByVal writeTagsGuid As String)
        ' Rejects before any quality or value field is touched, so a write to a read-only
        ' parameter leaves its current state unchanged.
        If m_ReadOnlyValue Then
            If UseGuid Then
                ' Swallows any exception from the casts or the callback, including one caused by
                ' locOPCUAWriteData being Nothing, so the write-tags result and write quality
                ' below are still recorded.
                Try
                    If locOPCUAWriteData.okToUse Then
                        CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, 2151350272UI, False)
                    End If
                Catch
                End Try
            End If
            ModuleCommon_Utils.SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 11)
            UpdateWriteQuality(False)
            Return
        End If
        ' The range check applies only to numeric-like parameters. Value parameters skip it for
        ' array, JSON, LogicalDiscrete and TextString types, and other parameters skip it only
        ' when they are digital.
        If m_LimitWrites Then
            Dim locLimit As Boolean = False
            If isValueParam Then
                If m_DataType <> DataTypeTypes.ArrayBool _
                    And m_DataType <> DataTypeTypes.ArrayByte _
                    And m_DataType <> DataTypeTypes.ArrayDouble _
                    And m_DataType <> DataTypeTypes.ArrayInteger _
                    And m_DataType <> DataTypeTypes.ArraySingle _
                    And m_DataType <> DataTypeTypes.ArrayString _
                    And m_DataType <> DataTypeTypes.JSON _
                    And m_DataType <> DataTypeTypes.LogicalDiscrete _
                    And m_DataType <> DataTypeTypes.TextString Then
                    locLimit = True
                End If
            Else
                If isDigitalParam = False Then
                    locLimit = True
                End If
            End If
            If locLimit Then
                Try
                    ' CDbl accepts numbers and numeric strings. With m_LowRange 0 and m_HighRange
                    ' 100, a write of "150" converts to 150, exceeds the high limit, and is
                    ' rejected with code 12. A write of 100 passes because both bounds are
                    ' inclusive.
                    If CDbl(Value) < m_LowRange Or CDbl(Value) > m_HighRange Then
                        If UseGuid Then
                            Try
                                If locOPCUAWriteData.okToUse Then
                                    CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, 2151415808UI, False)
                                End If
                            Catch
                            End Try
                        End If
                        ModuleCommon_Utils.SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 12)
                        UpdateWriteQuality(False)
                        Return
                    End If
                Catch ex As Exception
                    If UseGuid Then
                        Try
                            If locOPCUAWriteData.okToUse Then
                                CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, 2151415808UI, False)
                            End If
                        Catch
                        End Try
                    End If
                    ModuleCommon_Utils.SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 12)
                    UpdateWriteQuality(False)
                    Return
                End Try
            End If
        End If
        ' Any exception from here down skips localQualityClientUpdate and is reported as a failure
        ' with code 10.
        Try
            ' When a last timestamp has been recorded, stored sources (Value, JSON and the three
            ' file kinds) use the incoming TimeStamp. All other sources are updated with
            ' m_LastTimeStamp instead.
            If m_LastTimeStampSet Then
                If m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.JSON Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    ' A Nothing value marks both quality fields bad. What is written then follows
                    ' m_SourceValuesOnBadQuality; any policy other than these three leaves the
                    ' value unwritten but the quality still bad.
                    If Value Is Nothing Then
                        m_ActualQuality = False
                        m_OPCQuality = 0
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                            ' Substitutes the configured default and passes True as the fourth
                            ' argument. That argument is True wherever a usable value is written
                            ' and False wherever Value is Nothing.
                            UpdateValue(m_DefaultValue, TimeStamp, False, True, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                        End If
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                            ' Passes the Nothing value itself with the bad-quality flag, leaving
                            ' UpdateValue to decide what is kept.
                            UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                        End If
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                            ' Uses the stored tag value with its own stored timestamp only once
                            ' one has been set. Until then it falls back to the same bad-quality
                            ' call as the hold policy.
                            If m_LastTagForSourceOnBadQualityValueSet Then
                                UpdateValue(m_LastTagForSourceOnBadQualityValue, m_LastTagForSourceOnBadQualityValueTimeStamp, False, True, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                            Else
                                UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                            End If
                        End If
                    Else
                        ' A non-Nothing value is accepted as good quality, with m_OPCQuality set
                        ' to 192 on this path.
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        UpdateValue(Value, TimeStamp, False, True, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                    End If
                    ' JSON sources also keep the written text as the structure to use and flag it
                    ' as changed. This happens even after a Nothing write, because the check sits
                    ' outside the null branch.
                    If m_ParameterSource = ParameterSourceType.JSON Then
                        m_JSONStructureToUse = CStr(Value)
                        m_JSONStructureChanged = True
                    End If
                    ' File sources persist the value through WriteFileValue and then report
                    ' success with status 0 and code 0. This also happens when Value was Nothing.
                    If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                        WriteFileValue(Value, TimeStamp, True, "Value")
                        If UseGuid Then
                            Try
                                If locOPCUAWriteData.okToUse Then
                                    CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, 0UI, False)
                                End If
                            Catch
                            End Try
                        End If
                        ModuleCommon_Utils.SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                        UpdateWriteQuality(True)
                    End If
                    ' JSON is left out of this list, so only Value and file sources mark the tag
                    ' file as needing a save. On this path the flag is set whether or not Value
                    ' was Nothing.
                    If ModuleCommon.SaveTagConfigurationOnWriteToValues Then
                        If (m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                            FENREVELTags.NeedSaveTagFile = True
                        End If
                    End If
                Else
                    ' For sources that are not stored locally, m_OPCQuality is left alone for
                    ' OPCItem sources and set to 0 or 192 for the rest. The timestamp used is
                    ' m_LastTimeStamp, not the TimeStamp argument.
                    If Value Is Nothing Then
                        m_ActualQuality = False
                        If m_ParameterSource <> ParameterSourceType.OPCItem Then
                            m_OPCQuality = 0
                        End If
                        UpdateValue(Value, m_LastTimeStamp, False, False, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                    Else
                        m_ActualQuality = True
                        If m_ParameterSource <> ParameterSourceType.OPCItem Then
                            m_OPCQuality = 192
                        End If
                        UpdateValue(Value, m_LastTimeStamp, False, True, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                    End If
                End If
            Else
                ' Without a recorded last timestamp, every source uses the incoming TimeStamp.
                ' JSON sources fall into the generic branch here, so no structure update happens
                ' on this path.
                If Value Is Nothing Then
                    If m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                        m_ActualQuality = False
                        m_OPCQuality = 0
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                            UpdateValue(m_DefaultValue, TimeStamp, False, True, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                        End If
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                            UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                        End If
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                            If m_LastTagForSourceOnBadQualityValueSet Then
                                UpdateValue(m_LastTagForSourceOnBadQualityValue, m_LastTagForSourceOnBadQualityValueTimeStamp, False, True, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                            Else
                                UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                            End If
                        End If
                        ' The file write and success report mirror the path above, again even for
                        ' a Nothing value.
                        If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                            WriteFileValue(Value, TimeStamp, True, "Value")
                            If UseGuid Then
                                Try
                                    If locOPCUAWriteData.okToUse Then
                                        CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, 0UI, False)
                                    End If
                                Catch
                                End Try
                            End If
                            ModuleCommon_Utils.SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                            UpdateWriteQuality(True)
                        End If
                    Else
                        ' Sources outside the stored set simply record a bad-quality update, with
                        ' no default or substitution policy applied.
                        m_ActualQuality = False
                        If m_ParameterSource <> ParameterSourceType.OPCItem Then
                            m_OPCQuality = 0
                        End If
                        UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                    End If
                Else
                    m_ActualQuality = True
                    If m_ParameterSource <> ParameterSourceType.OPCItem Then
                        m_OPCQuality = 192
                    End If
                    UpdateValue(Value, TimeStamp, False, True, UpdateValueTypes.FromOther, UseGuid, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid, True)
                    ' Success is reported here only for file sources. Other sources rely on the
                    ' UpdateValue call above for completion.
                    If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                        WriteFileValue(Value, TimeStamp, True, "Value")
                        If UseGuid Then
                            Try
                                If locOPCUAWriteData.okToUse Then
                                    CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, 0UI, False)
                                End If
                            Catch
                            End Try
                        End If
                        ModuleCommon_Utils.SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)
                        UpdateWriteQuality(True)
                    End If
                    ' On this path the tag file is flagged only after a non-Nothing write, unlike
                    ' the path with a recorded last timestamp.
                    If ModuleCommon.SaveTagConfigurationOnWriteToValues Then
                        If (m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                            FENREVELTags.NeedSaveTagFile = True
                        End If
                    End If
                End If
            End If
            ' Runs only when the whole block above completes without an exception.
            localQualityClientUpdate()
        Catch ex As Exception
            ' The failure status goes to the UA callback and code 10 goes to the write-tags slot.
            ' Logging happens only when error logging is enabled.
            If UseGuid Then
                Try
                    If locOPCUAWriteData.okToUse Then
                        CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, 2147614720UI, False)
                    End If
                Catch
                End Try
            End If
            ModuleCommon_Utils.SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 10)
            UpdateWriteQuality(False)
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameter: WriteValueWithCommonDate: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Internal write with no transaction or write-tags reporting: UpdateValue receives False,
    ''' Nothing, False, 0 and an empty identifier for those arguments. The incoming TimeStamp is
    ''' always used, and the last-timestamp and JSON handling of WriteValueWithCommonDate are not
    ''' applied.
    ''' </summary>
    Friend Sub WriteValue(
                                    ByVal Value As Object,
                                    ByVal TimeStamp As DateTime)
        ' Read-only parameters ignore the write with no error and no quality change.
        If m_ReadOnlyValue Then
            Return
        End If
        If m_LimitWrites Then
            Dim locLimit As Boolean = False
            If isValueParam Then
                If m_DataType <> DataTypeTypes.ArrayBool _
                    And m_DataType <> DataTypeTypes.ArrayByte _
                    And m_DataType <> DataTypeTypes.ArrayDouble _
                    And m_DataType <> DataTypeTypes.ArrayInteger _
                    And m_DataType <> DataTypeTypes.ArraySingle _
                    And m_DataType <> DataTypeTypes.ArrayString _
                    And m_DataType <> DataTypeTypes.JSON _
                    And m_DataType <> DataTypeTypes.LogicalDiscrete _
                    And m_DataType <> DataTypeTypes.TextString Then
                    locLimit = True
                End If
            Else
                If isDigitalParam = False Then
                    locLimit = True
                End If
            End If
            ' Uses the same type rules and inclusive bounds as WriteValueWithCommonDate. Here an
            ' out-of-range or unconvertible value is simply dropped.
            If locLimit Then
                Try
                    If CDbl(Value) < m_LowRange Or CDbl(Value) > m_HighRange Then
                        Return
                    End If
                Catch ex As Exception
                    Return
                End Try
            End If
        End If
        Try
            ' A Nothing value on a stored source follows the bad-quality policy. Any other source
            ' just records a bad-quality update.
            If Value Is Nothing Then
                If m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    m_ActualQuality = False
                    m_OPCQuality = 0
                    If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                        UpdateValue(m_DefaultValue, TimeStamp, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", True)
                    End If
                    If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                        UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", True)
                    End If
                    If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                        If m_LastTagForSourceOnBadQualityValueSet Then
                            UpdateValue(m_LastTagForSourceOnBadQualityValue, m_LastTagForSourceOnBadQualityValueTimeStamp, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", True)
                        Else
                            UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", True)
                        End If
                    End If
                    ' File sources still persist the value, even when it is Nothing, but no
                    ' success is signalled to anyone.
                    If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                        WriteFileValue(Value, TimeStamp, True, "Value")
                    End If
                Else
                    m_ActualQuality = False
                    If m_ParameterSource <> ParameterSourceType.OPCItem Then
                        m_OPCQuality = 0
                    End If
                    UpdateValue(Value, TimeStamp, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", True)
                End If
            Else
                m_ActualQuality = True
                If m_ParameterSource <> ParameterSourceType.OPCItem Then
                    m_OPCQuality = 192
                End If
                UpdateValue(Value, TimeStamp, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", True)
                If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                    WriteFileValue(Value, TimeStamp, True, "Value")
                End If
                ' JSON is excluded here as well, and the save flag is raised only after a
                ' non-Nothing write.
                If ModuleCommon.SaveTagConfigurationOnWriteToValues Then
                    If (m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                        FENREVELTags.NeedSaveTagFile = True
                    End If
                End If
            End If
            ' Skipped when an exception occurs; the exception is then only logged, if error
            ' logging is on.
            localQualityClientUpdate()
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameter: WriteValue: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

End Class
