' Feeds a parameter from two kinds of source: values pushed in by a tag client, and values and
' alarm settings read from binary, text or XML files. TagClientValueUpdate applies bad-quality
' policy, bitmask and gain/offset to an incoming tag value, hands the result to UpdateValue, and
' queues a single alarm each time tag-client quality changes state. For file sources, each
' parameter owns one ClassFileDataSource in a shared hashtable for its file kind, keyed by full
' tag path plus parameter type. That data source calls back into UpdateFileValue through a
' delegate. UpdateFileValueFromParameter and WriteFileValue push values out through the same
' entry, under the hashtable's lock.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Timers
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Partial Class ClassParameter
    Implements ISerializable

#Region "Local Variables"

    'bitmask items

#End Region

#Region "TagClient Updates"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' TagClientValueUpdate updates this parameter with data from a tag client.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Sub TagClientValueUpdate(ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean)
        Try
            ' Only parameters whose source is a tag react; for any other source, a value from a
            ' tag client is ignored without touching quality or alarms.
            If Not m_ParameterSource = ParameterSourceType.Tag Then Exit Sub

            m_ActualQuality = TagQuality
            If m_ActualQuality = True Then
                ' 192 is stored as the OPC-style quality for good and 0 for bad, kept alongside
                ' the Boolean m_ActualQuality.
                m_OPCQuality = 192
            Else
                m_OPCQuality = 0
            End If
            If TagQuality = False Then
                'handle setting the parameter to default values based on source tag failure
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                    ' Setting TagQuality to True here also changes what follows: UpdateReadQuality
                    ' gets True, and the alarm section takes its good branch. So a parameter set
                    ' to use defaults never raises the tag-client bad alarm.
                    TagQuality = True
                    Value = m_DefaultValue
                End If
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                    ' The stored substitute value is used only once one has been recorded. Until
                    ' then the bad value and bad quality pass through unchanged to UpdateValue
                    ' below.
                    If m_LastTagForSourceOnBadQualityValueSet = True Then
                        TagQuality = True
                        Value = m_LastTagForSourceOnBadQualityValue
                        TimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
                    End If
                End If
                ' HoldToLastGoodValue skips UpdateValue entirely, so the previous value and its
                ' timestamp stay in place. Quality is still updated below.
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                    'do nothing
                Else
                    ' This also runs for any bad-quality mode other than the three named ones,
                    ' passing the raw value with bad quality.
                    UpdateValue(Value, TimeStamp, False, TagQuality, UpdateValueTypes.FromTag, False, Nothing, False, 0, "", False)
                End If
            Else
                Dim GoodToGo As Boolean = True
                If m_UseBitmask = True Then
                    If m_BitmaskAsUInt64IsValid = True Then
                        ' The raw value is kept before masking, so the unmasked source value stays
                        ' available after Value is replaced.
                        m_PreviousBitmaskRawValue = Value
                        If m_BitmaskCompress = True Then
                            If m_BitmaskAsBinaryString.Length > 0 Then
                                ' Int64 converted in base 2 gives no leading zeros, and negative
                                ' values give the 64-character two's-complement form.
                                Dim SourceValueString As String = System.Convert.ToString(System.Convert.ToInt64(Value), 2)
                                Dim BitMaskString As String = m_BitmaskAsBinaryString
                                ' The longer of the two binary strings loses leading characters so
                                ' both are aligned on their least significant bit. Example: value
                                ' 5 is "101" and mask "1100" becomes "100".
                                If SourceValueString.Length > BitMaskString.Length Then
                                    SourceValueString = SourceValueString.Remove(0, SourceValueString.Length - BitMaskString.Length)
                                ElseIf SourceValueString.Length < BitMaskString.Length Then
                                    BitMaskString = BitMaskString.Remove(0, BitMaskString.Length - SourceValueString.Length)
                                End If
                                Dim SourceValueCharArray As Char() = SourceValueString.ToCharArray()
                                Dim BitMaskCharArray As Char() = BitMaskString.ToCharArray()
                                Dim localStringBuilder As New StringBuilder
                                ' Compress mode keeps only the source bits under mask 1s and packs
                                ' them together. Example: value 13 ("1101") with mask "0110" picks
                                ' index 1 ('1') and index 2 ('0'), giving "10", which is 2.
                                For LCVa As Integer = 0 To BitMaskCharArray.Length - 1
                                    If CStr(BitMaskCharArray(LCVa)) = "1" Then
                                        localStringBuilder.Append(SourceValueCharArray(LCVa))
                                    End If
                                Next
                                If localStringBuilder.Length > 0 Then
                                    Value = System.Convert.ToInt64(localStringBuilder.ToString(), 2)
                                Else
                                    ' A mask with no 1 bits after alignment selects nothing, and
                                    ' the result is 0.
                                    Value = 0
                                End If
                            Else
                                ' An empty mask string also yields 0 rather than the unmasked
                                ' value.
                                Value = 0
                            End If
                            m_PreviousBitmaskUpdate = True
                        Else
                            Try
                                ' Non-compress mode keeps bits in place with a bitwise And.
                                ' Example: 13 And 6 is 4. A value that cannot convert to UInt64,
                                ' such as a negative number, clears GoodToGo.
                                Value = System.Convert.ToUInt64(Value) And m_BitmaskAsUInt64
                                m_PreviousBitmaskUpdate = True
                            Catch exRec As Exception
                                ' A failed conversion leaves GoodToGo False, so the parameter is
                                ' updated with Nothing and bad quality instead of an unmasked
                                ' value.
                                GoodToGo = False
                            End Try
                        End If
                    Else
                        'if bitmask value is not valid then do not update with good value
                        GoodToGo = False
                    End If
                End If
                If GoodToGo = True Then
                    If m_UseGainOffset = True Then
                        Try
                            ' The scaling is value times gain plus offset. Example: 2 with gain
                            ' 1.5 and offset 10 gives 13. If the value is not numeric the
                            ' exception is swallowed, and the value goes on unscaled without
                            ' setting m_PreviousGainOffsetUpdate.
                            Dim InGain As Double = CDbl(Value) * m_Gain
                            Dim InGainOffset As Double = InGain + m_Offset
                            m_PreviousGainOffsetUpdate = True
                            Value = InGainOffset
                        Catch exRec As Exception
                        End Try
                    End If
                    ' Masking runs before gain/offset, so the gain applies to the masked or packed
                    ' number.
                    UpdateValue(Value, TimeStamp, False, TagQuality, UpdateValueTypes.FromTag, False, Nothing, False, 0, "", False)
                Else
                    ' This path is reached only when masking failed. The parameter gets Nothing
                    ' with bad quality, but TagQuality is still True, so read quality and the
                    ' alarm section treat the tag client as good.
                    UpdateValue(Nothing, TimeStamp, False, False, UpdateValueTypes.FromTag, False, Nothing, False, 0, "", False)
                End If
            End If
            ' Read quality and the client-quality notification run for every update that reaches
            ' here, including the HoldToLastGoodValue case.
            UpdateReadQuality(TagQuality)
            localQualityClientUpdate()

            'use below code to generate alarms and error logs for tag client quality changes
            If TagQuality Then
                ' m_TagClientFailure makes the alarms edge-triggered. A return-to-good alarm is
                ' queued only when the last recorded state was a failure, and repeated good
                ' updates queue nothing.
                If m_TagClientFailure Then
                    If CType(IncludeTagErrorsInAlarms, Boolean) = True Then
                        Dim LocalClassAlarmToProcess As ClassAlarmToProcess
                        ' The alarm carries the parameter's current value as a Double. If
                        ' m_ValueToUse cannot be converted, for example text or Nothing, 0 is
                        ' sent.
                        Dim localDoubleValue As Double = 0
                        Try
                            localDoubleValue = System.Convert.ToDouble(m_ValueToUse)
                        Catch exRecErr As Exception
                        End Try
                        ' The two constructor calls differ only in the third argument: the tag
                        ' path when OEM_ZALDETOR is set, the fixed text "Tag Client" otherwise.
                        If OEM_ZALDETOR = True Then
                            LocalClassAlarmToProcess = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & m_TagClientItem & " is Good", False, localDoubleValue, TimeStamp, 0, False, False)
                        Else
                            LocalClassAlarmToProcess = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & m_TagClientItem & " is Good", False, localDoubleValue, TimeStamp, 0, False, False)
                        End If
                        ' AlarmsToProcessQueue is shared, so it is locked for each enqueue.
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(LocalClassAlarmToProcess)
                        End SyncLock
                    End If
                    ' The flag is cleared even when tag errors are excluded from alarms, so
                    ' turning the setting on later does not raise a stale return-to-good alarm.
                    m_TagClientFailure = False
                End If
            Else
                ' Only the first bad update after a good one raises the alarm and log entry; later
                ' bad updates are silent until quality recovers.
                If Not m_TagClientFailure Then
                    If CType(IncludeTagErrorsInAlarms, Boolean) = True Then
                        Dim LocalClassAlarmToProcess As ClassAlarmToProcess
                        Dim localDoubleValue As Double = 0
                        Try
                            localDoubleValue = System.Convert.ToDouble(m_ValueToUse)
                        Catch exRecErr As Exception
                        End Try
                        If OEM_ZALDETOR = True Then
                            ' The bad alarm differs from the good one in its True flag and the
                            ' value 5 passed after the timestamp, where the good alarm passes
                            ' False and 0.
                            LocalClassAlarmToProcess = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & m_TagClientItem & " is Bad", True, localDoubleValue, TimeStamp, 5, False, False)
                        Else
                            LocalClassAlarmToProcess = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & m_TagClientItem & " is Bad", True, localDoubleValue, TimeStamp, 5, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(LocalClassAlarmToProcess)
                        End SyncLock
                    End If
                    ' Logging has two gates: the global IncludeTagErrorsInErrorLog setting and
                    ' this parameter's m_LogErrors.
                    If CType(IncludeTagErrorsInErrorLog, Boolean) = True Then
                        'use OASLogs for exceptions
                        If m_LogErrors Then LogError("ClassParameter: TagClientValueUpdate : Tag " & m_FullTagPath & " Tag " & m_FullTagPath & " has Tag Client Quality Failure from " & m_TagClientItem)
                    End If
                    ' The flag is set whether or not any alarm or log was produced, so it always
                    ' tracks the last seen tag-client state.
                    m_TagClientFailure = True
                End If
            End If
        Catch exOuter As Exception
            'use OASLogs for exceptions
            If m_LogErrors Then LogError("ClassParameter: TagClientValueUpdate: Main Exception: " & exOuter.Message)
        End Try
    End Sub

#End Region

#Region "File Updates"

    ''' <summary>
    ''' This is the callback target handed to each ClassFileDataSource as DelegateToUpdateTagValue.
    ''' PropertyName chooses between updating the value and setting one of the alarm-disable
    ''' settings.
    ''' </summary>
    Friend Sub UpdateFileValue(ByVal Value As Object, ByVal SourceFromFileType As ParameterSourceType, ByVal TimeStamp As Date, ByVal PropertyName As String)
        Try
            ' The And chain is True only when the source is none of the three file kinds, so
            ' non-file parameters exit here.
            If Not m_ParameterSource = ParameterSourceType.FileBinary And Not m_ParameterSource = ParameterSourceType.FileText And Not m_ParameterSource = ParameterSourceType.FileXML Then Exit Sub
            ' The caller's file kind must match this parameter's source. A data source of another
            ' kind cannot update this parameter.
            If Not SourceFromFileType = m_ParameterSource Then Exit Sub

            Dim localNewValue As Object = Nothing
            Try
                ' Any PropertyName not listed falls through and is ignored.
                Select Case PropertyName
                    Case "Value"
                        ' The incoming value is converted to the parameter's declared data type
                        ' before UpdateValue. A data type not listed here leaves localNewValue as
                        ' Nothing.
                        Select Case m_DataType
                            Case DataTypeTypes.DoubleFloat
                                localNewValue = System.Convert.ToDouble(Value)
                            Case DataTypeTypes.IntegerNumber
                                localNewValue = System.Convert.ToInt32(Value)
                            Case DataTypeTypes.LogicalDiscrete
                                Try
                                    localNewValue = System.Convert.ToBoolean(Value)
                                Catch exRec As Exception
                                    ' If Boolean conversion fails, for example on "1" as text, the
                                    ' value is read as an integer and any nonzero number means
                                    ' True.
                                    If System.Convert.ToInt32(Value) <> 0 Then
                                        localNewValue = True
                                    Else
                                        localNewValue = False
                                    End If
                                End Try
                            Case DataTypeTypes.LongInteger
                                localNewValue = System.Convert.ToInt64(Value)
                            Case DataTypeTypes.ByteInteger
                                localNewValue = System.Convert.ToByte(Value)
                            Case DataTypeTypes.SByteInteger
                                localNewValue = System.Convert.ToSByte(Value)
                            Case DataTypeTypes.ShortInteger
                                localNewValue = System.Convert.ToInt16(Value)
                            Case DataTypeTypes.SingleFloat
                                localNewValue = System.Convert.ToSingle(Value)
                            Case DataTypeTypes.TextString, DataTypeTypes.JSON
                                localNewValue = System.Convert.ToString(Value)
                            Case DataTypeTypes.UIntegerNumber
                                localNewValue = System.Convert.ToUInt32(Value)
                            Case DataTypeTypes.ULongInteger
                                localNewValue = System.Convert.ToUInt64(Value)
                            Case DataTypeTypes.UShortInteger
                                localNewValue = System.Convert.ToUInt16(Value)
                            Case DataTypeTypes.ObjectType
                                ' Object and array types are passed through as-is, with no check
                                ' of element type.
                                localNewValue = Value
                            Case DataTypeTypes.ArrayBool
                                localNewValue = Value
                            Case DataTypeTypes.ArrayByte
                                localNewValue = Value
                            Case DataTypeTypes.ArrayDouble
                                localNewValue = Value
                            Case DataTypeTypes.ArrayInteger
                                localNewValue = Value
                            Case DataTypeTypes.ArraySingle
                                localNewValue = Value
                            Case DataTypeTypes.ArrayString
                                localNewValue = Value
                        End Select
                        ' The existing Quality is passed on unchanged, since a file value carries
                        ' no quality of its own.
                        UpdateValue(localNewValue, TimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    Case "AlarmEnable"
                        ' The alarm and time-range settings are applied only when isValueParam is
                        ' False; on value parameters these property names are ignored.
                        If isValueParam = False Then
                            AlarmEnable = CType(Value, Boolean)
                        End If
                    Case "DailyTimeRangeDisable"
                        If isValueParam = False Then
                            DailyTimeRangeDisable = CType(Value, Boolean)
                        End If
                    Case "DailyTimeRangeDisableStartHour"
                        If isValueParam = False Then
                            DailyTimeRangeDisableStartHour = CType(Value, Integer)
                        End If
                    Case "DailyTimeRangeDisableStartMinute"
                        If isValueParam = False Then
                            DailyTimeRangeDisableStartMinute = CType(Value, Integer)
                        End If
                    Case "DailyTimeRangeDisableEndHour"
                        If isValueParam = False Then
                            DailyTimeRangeDisableEndHour = CType(Value, Integer)
                        End If
                    Case "DailyTimeRangeDisableEndMinute"
                        If isValueParam = False Then
                            DailyTimeRangeDisableEndMinute = CType(Value, Integer)
                        End If
                    Case "DateRangeDisable"
                        If isValueParam = False Then
                            DateRangeDisable = CType(Value, Boolean)
                        End If
                    Case "DateRangeDisableStart"
                        If isValueParam = False Then
                            DateRangeDisableStart = CType(Value, Date)
                        End If
                    Case "DateRangeDisableEnd"
                        If isValueParam = False Then
                            DateRangeDisableEnd = CType(Value, Date)
                        End If
                End Select
            Catch exRec As Exception
            End Try
        Catch ex As Exception
            'use OASLogs for exceptions
            If m_LogErrors Then LogError("ClassParameter: FileValueUpdate: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The first call for a key creates the data source with the new value and stores it. Later
    ''' calls forward the value and ForceWrite to the existing entry. On the first call ForceWrite
    ''' is not passed on, because the constructor takes only value, timestamp, type and property
    ''' name.
    ''' </summary>
    Private Sub UpdateFileValueFromParameter(ByVal NewValue As Object, ByVal NewTimeStamp As Date, ByVal PropertyName As String, ByVal ForceWrite As Boolean)
        Dim localClassFileDataSource As ClassFileDataSource
        If m_ParameterSource = ParameterSourceType.FileBinary Then
            SyncLock hashTableOfUpdateFileBinaryValue
                ' The key is the full tag path, a dot, and the parameter type, so each parameter
                ' type of a tag gets its own entry in each hashtable.
                If hashTableOfUpdateFileBinaryValue.ContainsKey(m_FullTagPath & "." & m_ParameterType) = False Then
                    localClassFileDataSource = New ClassFileDataSource(NewValue, NewTimeStamp, m_ParameterType, PropertyName)
                    ' Registering UpdateFileValue as the delegate lets the data source push file
                    ' contents back into this parameter.
                    localClassFileDataSource.DelegateToUpdateTagValue = New DelegateUpdateFileValue(AddressOf UpdateFileValue)
                    ' FileTypeToUse comes from the ParameterSource property. UpdateFileValue
                    ' compares it with m_ParameterSource when the data source calls back.
                    localClassFileDataSource.FileTypeToUse = ParameterSource
                    hashTableOfUpdateFileBinaryValue.Add(m_FullTagPath & "." & m_ParameterType, localClassFileDataSource)
                Else
                    localClassFileDataSource = hashTableOfUpdateFileBinaryValue.Item(m_FullTagPath & "." & m_ParameterType)
                    localClassFileDataSource.UpdateValueFromTagParamter(NewValue, NewTimeStamp, PropertyName, ForceWrite)
                End If
            End SyncLock
        End If
        ' At most one of the three blocks matches the single source kind. A parameter with a
        ' non-file source passes through all three without effect.
        If m_ParameterSource = ParameterSourceType.FileText Then
            SyncLock hashTableOfUpdateFileTextValue
                If hashTableOfUpdateFileTextValue.ContainsKey(m_FullTagPath & "." & m_ParameterType) = False Then
                    localClassFileDataSource = New ClassFileDataSource(NewValue, NewTimeStamp, m_ParameterType, PropertyName)
                    localClassFileDataSource.DelegateToUpdateTagValue = New DelegateUpdateFileValue(AddressOf UpdateFileValue)
                    localClassFileDataSource.FileTypeToUse = ParameterSource
                    hashTableOfUpdateFileTextValue.Add(m_FullTagPath & "." & m_ParameterType, localClassFileDataSource)
                Else
                    localClassFileDataSource = hashTableOfUpdateFileTextValue.Item(m_FullTagPath & "." & m_ParameterType)
                    localClassFileDataSource.UpdateValueFromTagParamter(NewValue, NewTimeStamp, PropertyName, ForceWrite)
                End If
            End SyncLock
        End If
        If m_ParameterSource = ParameterSourceType.FileXML Then
            SyncLock hashTableOfUpdateFileXMLValue
                If hashTableOfUpdateFileXMLValue.ContainsKey(m_FullTagPath & "." & m_ParameterType) = False Then
                    localClassFileDataSource = New ClassFileDataSource(NewValue, NewTimeStamp, m_ParameterType, PropertyName)
                    localClassFileDataSource.DelegateToUpdateTagValue = New DelegateUpdateFileValue(AddressOf UpdateFileValue)
                    localClassFileDataSource.FileTypeToUse = ParameterSource
                    hashTableOfUpdateFileXMLValue.Add(m_FullTagPath & "." & m_ParameterType, localClassFileDataSource)
                Else
                    localClassFileDataSource = hashTableOfUpdateFileXMLValue.Item(m_FullTagPath & "." & m_ParameterType)
                    localClassFileDataSource.UpdateValueFromTagParamter(NewValue, NewTimeStamp, PropertyName, ForceWrite)
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Unlike UpdateFileValueFromParameter, this always calls UpdateValueFromTagParamterWrite, even
    ''' right after creating the entry. The timestamp passed on is the TimeStamp member, not the
    ''' localTime argument.
    ''' </summary>
    Private Sub WriteFileValue(ByVal ValueToWrite As Object, ByVal localTime As DateTime, ByVal WriteIfDoesNotExist As Boolean, ByVal PropertyName As String)
        If Not m_ParameterSource = ParameterSourceType.FileBinary And Not m_ParameterSource = ParameterSourceType.FileText And Not m_ParameterSource = ParameterSourceType.FileXML Then Exit Sub

        Dim localClassFileDataSource As ClassFileDataSource
        If m_ParameterSource = ParameterSourceType.FileBinary Then
            SyncLock hashTableOfUpdateFileBinaryValue
                If hashTableOfUpdateFileBinaryValue.ContainsKey(m_FullTagPath & "." & m_ParameterType) = False Then
                    localClassFileDataSource = New ClassFileDataSource(ValueToWrite, TimeStamp, m_ParameterType, PropertyName)
                    localClassFileDataSource.DelegateToUpdateTagValue = New DelegateUpdateFileValue(AddressOf UpdateFileValue)
                    localClassFileDataSource.FileTypeToUse = ParameterSource
                    hashTableOfUpdateFileBinaryValue.Add(m_FullTagPath & "." & m_ParameterType, localClassFileDataSource)
                Else
                    localClassFileDataSource = hashTableOfUpdateFileBinaryValue.Item(m_FullTagPath & "." & m_ParameterType)
                End If
                ' The write call stays inside the SyncLock, so it is serialised with every other
                ' access to the same hashtable.
                localClassFileDataSource.UpdateValueFromTagParamterWrite(ValueToWrite, TimeStamp, PropertyName)
            End SyncLock
        End If
        If m_ParameterSource = ParameterSourceType.FileText Then
            SyncLock hashTableOfUpdateFileTextValue
                If hashTableOfUpdateFileTextValue.ContainsKey(m_FullTagPath & "." & m_ParameterType) = False Then
                    localClassFileDataSource = New ClassFileDataSource(ValueToWrite, TimeStamp, m_ParameterType, PropertyName)
                    localClassFileDataSource.DelegateToUpdateTagValue = New DelegateUpdateFileValue(AddressOf UpdateFileValue)
                    localClassFileDataSource.FileTypeToUse = ParameterSource
                    hashTableOfUpdateFileTextValue.Add(m_FullTagPath & "." & m_ParameterType, localClassFileDataSource)
                Else
                    localClassFileDataSource = hashTableOfUpdateFileTextValue.Item(m_FullTagPath & "." & m_ParameterType)
                End If
                ' Same lookup-or-create and write as the binary branch, using the text-file
                ' hashtable and its lock.
                localClassFileDataSource.UpdateValueFromTagParamterWrite(ValueToWrite, TimeStamp, PropertyName)
            End SyncLock
        End If
        If m_ParameterSource = ParameterSourceType.FileXML Then
            SyncLock hashTableOfUpdateFileXMLValue
                If hashTableOfUpdateFileXMLValue.ContainsKey(m_FullTagPath & "." & m_ParameterType) = False Then
                    localClassFileDataSource = New ClassFileDataSource(ValueToWrite, TimeStamp, m_ParameterType, PropertyName)
                    localClassFileDataSource.DelegateToUpdateTagValue = New DelegateUpdateFileValue(AddressOf UpdateFileValue)
                    localClassFileDataSource.FileTypeToUse = ParameterSource
                    hashTableOfUpdateFileXMLValue.Add(m_FullTagPath & "." & m_ParameterType, localClassFileDataSource)
                Else
                    localClassFileDataSource = hashTableOfUpdateFileXMLValue.Item(m_FullTagPath & "." & m_ParameterType)
                End If
                ' Same lookup-or-create and write as the binary branch, using the XML-file
                ' hashtable and its lock.
                localClassFileDataSource.UpdateValueFromTagParamterWrite(ValueToWrite, TimeStamp, PropertyName)
            End SyncLock
        End If
    End Sub

#End Region

End Class
