' Publishes one part of a DateTime as this parameter's value, with the part chosen by
' m_ParameterSource: a local or universal year, month, day, hour, minute, second, seconds since
' midnight, weekday number, weekday name, or a formatted date-time string. The numeric cases all
' take the same path: read the part, do nothing if it equals m_PreviousDateTimeValue, otherwise
' set the quality fields, run the optional bit mask stage, then the optional gain and offset
' stage, and hand the result and a timestamp to UpdateValue. The two weekday-name cases skip
' masking and instead shift the time by the offset in seconds before formatting. The two string
' cases have no change test and publish on every call. The single field m_PreviousDateTimeValue is
' shared by every part case and is written only as the last step of a case, after UpdateValue has
' returned.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.Serialization

Partial Friend Class ClassParameter
    Implements ISerializable

    '===============================================================================================================
    '================= T H I S   I S   A   P A R T I A L   C L A S S ================================================
    '===============================================================================================================


    Friend Sub UpdateDateTimeValue(ByVal Value As DateTime)
        ' Any exception thrown by a case is caught by the one Catch at the end of the method. This
        ' covers a throwing UpdateValue and a format pattern that ToString rejects. The error is
        ' logged when logging is enabled and never reaches the caller. Each case stores its new
        ' previous value only as its final statement, so a case that throws leaves
        ' m_PreviousDateTimeValue unchanged, and the same part is tried again on the next call.
        Try
            ' The branch is chosen from m_ParameterSource on every call. A source type with no
            ' matching Case falls through End Select and the call does nothing. All part cases
            ' compare against and write the same field, so m_PreviousDateTimeValue can hold a
            ' year, a month, a weekday number or a count of seconds, depending on which case last
            ' wrote it.
            Select Case m_ParameterSource
                Case ParameterSourceType.Year
                    ' When the year is unchanged nothing at all happens: the quality fields are
                    ' not touched and UpdateValue is not called. The comparison uses the raw year,
                    ' not the masked or scaled result. Two different years that mask to the same
                    ' number are therefore both published, and a year that masks to a new number
                    ' is still skipped if the raw year matches.
                    If m_PreviousDateTimeValue <> Value.Year Then 'only update value if year has changed
                        ' Quality is set before the value is computed, and
                        ' localQualityClientUpdate runs straight away. The quality change has
                        ' therefore already happened even if a later step in this case throws and
                        ' no value is published.
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        ' iValue is the working value through both optional stages. It starts as
                        ' the year read from Value exactly as received, with no time zone
                        ' conversion. Only the timestamp handed to UpdateValue below may be
                        ' converted.
                        Dim iValue As Integer = Value.Year 'local time
                        ' The mask stage runs only when masking is switched on and the UInt64 form
                        ' of the mask has been marked valid. If either flag is False, the raw part
                        ' goes straight to the gain and offset stage.
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'reset if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            ' Compress mode works on binary text. It keeps only the source digits
                            ' that sit under a 1 in the mask text and packs them together into a
                            ' new, smaller number. The longer of the two strings is first trimmed
                            ' from the left so that both are right-aligned. After trimming, index
                            ' i in each string refers to the same bit weight.
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    ' When the source is longer than the mask, its high digits lie
                                    ' above every mask bit and can never be selected, so they are
                                    ' cut. Example: a source of 45 (101101) with mask text 11 is
                                    ' trimmed to 01.
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    ' When the mask is longer than the source, the source's
                                    ' missing high digits are zeros. Those extra mask bits could
                                    ' only add leading zeros to the result, so they are dropped
                                    ' without changing the number. Example: source 1101 (13) with
                                    ' mask text 111000 leaves the mask as 1000.
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                ' After trimming, both arrays have the same length, so chars(i) is
                                ' always in range. Each position whose mask character is 1 copies
                                ' the source digit in order, which closes the gaps between
                                ' selected bits. Example: source 1101 (13) with mask 0110 appends
                                ' the digits at positions 1 and 2, giving 10.
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                ' An empty builder means no mask position was 1 after trimming,
                                ' and the result is set to 0 without parsing. Otherwise the
                                ' selected digits are parsed as binary; in the example above, 10
                                ' becomes 2.
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then
                                ' Compress mode is requested but the mask text is empty, so no
                                ' digit can be selected. The masked value is 0 whatever the part
                                ' is.
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' Plain mode keeps bits at their own weight: the part is ANDed
                                    ' with the UInt64 mask and narrowed back to Integer. If the
                                    ' mask text and the UInt64 mask both stand for 110, a part of
                                    ' 13 gives 4 here, where compress mode gives 2 because it
                                    ' shifts the selected bits down. If the conversion throws, the
                                    ' empty Catch leaves iValue as the raw part.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            ' The flag is set whenever the mask stage ran. That includes the
                            ' compress-with-empty-mask case and a plain AND that threw and left
                            ' the raw part in iValue.
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            ' tValue starts as the masked integer. If the scaling line throws, the
                            ' Catch leaves this unscaled value, which is still published as a
                            ' Double.
                            Dim tValue As Double = iValue
                            Try
                                ' The masked value is scaled linearly and boxed below as a Double.
                                ' Consumers therefore receive a Double whenever this stage is on,
                                ' even with a gain of 1 and an offset of 0. Example: year part 5
                                ' after masking, with gain 3 and offset 1, gives 16.
                                tValue = (iValue * m_Gain) + m_Offset
                                ' The scaling flag is set only when the line above completed
                                ' without throwing.
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            ' With UTC timestamps on, this case converts whenever Kind is not Utc.
                            ' An Unspecified value is therefore also passed through
                            ' ToUniversalTime, which treats it as local time. The Month to Second
                            ' cases convert only values whose Kind is Local and pass Unspecified
                            ' ones unchanged. With UTC timestamps off, Value is passed exactly as
                            ' received.
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind <> DateTimeKind.Utc Then
                                    ' Every UpdateValue call in this method passes the same
                                    ' trailing arguments. Only the value object and the timestamp
                                    ' differ from one call to the next.
                                    Call UpdateValue(CType(tValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            ' Without gain and offset, the masked part is published as an Integer.
                            ' The timestamp follows the same rules as in the scaled branch above.
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind <> DateTimeKind.Utc Then
                                    Call UpdateValue(CType(iValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The raw year is stored, so the next comparison is made on the unmasked,
                        ' unscaled part. Reaching this line means UpdateValue returned without
                        ' throwing.
                        m_PreviousDateTimeValue = Value.Year
                    End If
                Case ParameterSourceType.Month
                    ' Same flow as the year case, applied to the month 1 to 12 of Value as
                    ' received. A month fits in four binary digits, so a longer compress mask is
                    ' trimmed. Example: month 9 (1001) with mask text 001100 keeps mask 1100,
                    ' selects the digits 1 and 0, and gives 2.
                    If m_PreviousDateTimeValue <> Value.Month Then 'only update value if month has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        ' The month comes from Value in whatever Kind it carries; only the
                        ' timestamp below is ever converted. With a Local Value near the end of a
                        ' month, the published month and a UTC timestamp can therefore fall in
                        ' different months.
                        Dim iValue As Integer = Value.Month
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range 
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' Plain mode for month 9 (1001) and a UInt64 mask of 12 (1100)
                                    ' gives 8. The kept bit stays at its weight of 8, whereas
                                    ' compress mode would give 2.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                ' Example: month 6 with gain 10 and offset 0.5 gives 60.5, which
                                ' is published as a Double.
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                ' From this case on, only a Kind of Local triggers the conversion.
                                ' Utc and Unspecified values are passed to UpdateValue unchanged
                                ' as the timestamp.
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(tValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(iValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The raw month is stored, so changing the gain, offset or mask does not
                        ' by itself cause a new value to be published. The next publication waits
                        ' until the month part itself changes.
                        m_PreviousDateTimeValue = Value.Month
                    End If
                Case ParameterSourceType.Day
                    ' The day of month, 1 to 31, is read from Value as received and compared raw
                    ' against the stored value. The parameter is therefore republished once per
                    ' change of day number, and a call that lands on the same day number as the
                    ' last stored one does nothing.
                    If m_PreviousDateTimeValue <> Value.Day Then 'only update value if day has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = Value.Day
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range 
                            m_PreviousBitmaskRawValue = iValue
                            ' A day needs at most five binary digits (31 is 11111). Example: day
                            ' 22 (10110) with mask text 111 trims the source to 110, selects all
                            ' three digits, and gives 6. That is the same result as 22 And 7,
                            ' because the mask bits are the lowest ones.
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' Plain mode for day 22 (10110) with a UInt64 mask of 16 gives
                                    ' 16. The selected bit keeps its weight instead of being
                                    ' shifted to the bottom.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                ' Example: day 22 with gain 2 and offset -1 gives 43, which is
                                ' published as a Double rather than the Integer 22.
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(tValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(iValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The day is stored only after publishing. The first call carrying a new
                        ' day number publishes it, and later calls with that same day do nothing
                        ' until the day changes again.
                        m_PreviousDateTimeValue = Value.Day
                    End If
                Case ParameterSourceType.Hour
                    ' The hour, 0 to 23, is read from Value as received. With a Local Value this
                    ' is the local hour, even when the timestamp below is converted to UTC.
                    If m_PreviousDateTimeValue <> Value.Hour Then 'only update value if hour has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = Value.Hour
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            ' Example: hour 23 (10111) with mask text 1100 trims the source to
                            ' 0111. The first two digits, 0 and 1, are selected, giving 01, which
                            ' is 1.
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' Plain mode for the same hour 23 with a UInt64 mask of 12
                                    ' gives 4, because the one set bit under the mask keeps its
                                    ' weight of 4.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            Try
                                ' Example: hour 13 with gain 60 and offset 0 gives 780, which is
                                ' published as a Double.
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(tValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(iValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The raw hour is stored. A later Value whose hour is unchanged but whose
                        ' minute has moved publishes nothing.
                        m_PreviousDateTimeValue = Value.Hour
                    End If
                Case ParameterSourceType.Minute
                    ' The minute, 0 to 59, is read from Value as received and needs at most six
                    ' binary digits; 59 is 111011.
                    If m_PreviousDateTimeValue <> Value.Minute Then 'only update value if minute has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = Value.Minute
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            ' Example: minute 37 (100101) with mask text 000111 needs no trimming.
                            ' The last three digits, 101, are selected, giving 5.
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' If the UInt64 mask is 7, plain mode also gives 5 for minute
                                    ' 37. When the mask bits are contiguous at the low end, the
                                    ' two modes agree.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                ' Example: minute 30 with gain 2 and offset 0.5 gives 60.5. If the
                                ' calculation throws, the masked minute is published as a Double.
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(tValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    ' iValue is boxed as an Integer, matching the other
                                    ' parts when gain and offset are off.
                                    Call UpdateValue(CType(iValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The raw minute is stored for the next comparison. Neither the masked nor
                        ' the scaled value is kept in this field.
                        m_PreviousDateTimeValue = Value.Minute
                    End If
                Case ParameterSourceType.Second
                    ' The second, 0 to 59, is read from Value as received. Since Second is a whole
                    ' number, milliseconds play no part in the change test.
                    If m_PreviousDateTimeValue <> Value.Second Then 'only update value if second has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = Value.Second
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            ' Example: second 45 (101101) with mask text 11 drops the four high
                            ' digits, leaving 01, which gives 1.
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' Plain mode on second 45 with a UInt64 mask of 3 also gives
                                    ' 1. The mask bits are already the lowest ones, so there is
                                    ' nothing to shift.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            Try
                                ' Example: second 45 with gain 1 and offset 0 publishes 45 as a
                                ' Double, not as the Integer that the unscaled branch would
                                ' publish.
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(tValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(iValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The raw second is stored, so the next call publishes only when the
                        ' whole-second part differs.
                        m_PreviousDateTimeValue = Value.Second
                    End If
                Case ParameterSourceType.SecondsToday
                    ' TotalSeconds includes the fraction of a second. CInt rounds to the nearest
                    ' whole number, and exact halves go to the even neighbour. So 01:00:00.6
                    ' (3600.6) becomes 3601 and 12.5 becomes 12. In the last half second of the
                    ' day the result can reach 86400.
                    Dim tValue As Integer = CInt(Value.TimeOfDay.TotalSeconds)
                    ' The change test uses the rounded count, which is computed once into tValue.
                    ' The published count therefore moves at about the half-second mark rather
                    ' than exactly on each whole second.
                    If m_PreviousDateTimeValue <> tValue Then 'only update value if seconds today has changed 
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = tValue
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            ' The seconds of the day need up to 17 binary digits (86400 is
                            ' 10101000110000000). A short compress mask therefore keeps only the
                            ' low digits, after the high source digits are trimmed away.
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            ' The scaled result goes into fValue because tValue already holds the
                            ' rounded count, which must stay intact for the store at the end.
                            ' fValue starts at the masked count, so a failed scaling publishes
                            ' that count as a Double.
                            Dim fValue As Double = iValue
                            Try
                                fValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(fValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(fValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(fValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(iValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The rounded, unmasked count is stored for the next comparison, not the
                        ' masked or scaled value.
                        m_PreviousDateTimeValue = tValue
                    End If
                Case ParameterSourceType.Weekday
                    ' CInt of DayOfWeek gives 0 for Sunday through 6 for Saturday, which is at
                    ' most three binary digits. Example: Saturday is 6 (110). Compress mask text 1
                    ' leaves only its last digit, 0, and gives 0.
                    If m_PreviousDateTimeValue <> CInt(Value.DayOfWeek) Then 'only update value if weekday has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = CInt(Value.DayOfWeek)
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' Example: Friday is 5. With a UInt64 mask of 1 the result is
                                    ' 1, so the published number separates odd from even weekday
                                    ' numbers.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim fValue As Double = iValue
                            Try
                                ' Example: Wednesday is 3. With gain 10 and offset 0 it is
                                ' published as 30, as a Double.
                                fValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(fValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(fValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(fValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(iValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The raw weekday number is stored. The value is republished once per
                        ' weekday change, no matter how many calls arrive during the day.
                        m_PreviousDateTimeValue = CInt(Value.DayOfWeek)
                    End If
                Case ParameterSourceType.WeekdayName
                    ' The change test uses the weekday number of Value as received. The published
                    ' value, however, is a day name string, so no numeric mask stage is applied in
                    ' this case.
                    If m_PreviousDateTimeValue <> CInt(Value.DayOfWeek) Then 'only update value if day has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        ' In this case the offset is treated as a number of seconds added to the
                        ' time before formatting. The gain is not used at all, and
                        ' m_PreviousGainOffsetUpdate is not set.
                        If m_UseGainOffset Then
                            ' AddSeconds throws when the shifted time would leave the DateTime
                            ' range. In that case the Catch leaves actTime equal to Value, and the
                            ' unshifted name is published.
                            Dim actTime As Date = Value
                            Try
                                actTime = Value.AddSeconds(m_Offset)
                            Catch ex As Exception

                            End Try
                            ' "dddd" formats the full day name in the current culture. A call that
                            ' does publish formats the shifted time: an offset of 3600 turns a
                            ' Monday 23:30 into Tuesday 00:30. Whether a call publishes at all is
                            ' still decided by the unshifted weekday tested above.
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(actTime.ToString("dddd"), Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(actTime.ToString("dddd"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(actTime.ToString("dddd"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            ' Without gain and offset, the name of Value itself is formatted and
                            ' published as text. The timestamp rules are the same as in the
                            ' shifted branch.
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(Value.ToString("dddd"), Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(Value.ToString("dddd"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(Value.ToString("dddd"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The number of the unshifted weekday is stored, matching the test above,
                        ' even when a shifted name was published.
                        m_PreviousDateTimeValue = CInt(Value.DayOfWeek)
                    End If
                Case ParameterSourceType.DateTimeString
                    ' There is no change test here and m_PreviousDateTimeValue is not updated.
                    ' Every call sets quality and publishes a freshly formatted string.
                    m_ActualQuality = True
                    m_OPCQuality = 192
                    localQualityClientUpdate()
                    If m_UseGainOffset Then
                        ' The offset shifts the time by m_Offset seconds before formatting. If the
                        ' shift would leave the DateTime range, the Catch keeps actTime unshifted
                        ' and leaves m_PreviousGainOffsetUpdate unset.
                        Dim actTime As Date = Value
                        Try
                            actTime = actTime.AddSeconds(m_Offset)
                            m_PreviousGainOffsetUpdate = True
                        Catch ex As Exception

                        End Try
                        ' With CustomDateTimeString, DateTimeStringFormat is used as a .NET format
                        ' string. A pattern that ToString rejects throws into the outer Catch, so
                        ' nothing is published, although quality has already been set.
                        If CustomDateTimeString Then
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(actTime.ToString(DateTimeStringFormat), Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(actTime.ToString(DateTimeStringFormat), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(actTime.ToString(DateTimeStringFormat), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            ' The default text is the current culture's short date, a space, and a
                            ' 24-hour time. A time of 7:05:09 in the evening appears as 19:05:09
                            ' after the date.
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(actTime.ToShortDateString & " " & actTime.ToString("HH:mm:ss"), Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(actTime.ToShortDateString & " " & actTime.ToString("HH:mm:ss"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(actTime.ToShortDateString & " " & actTime.ToString("HH:mm:ss"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                    Else
                        ' The string shows Value's own clock time, whatever its Kind. Only the
                        ' timestamp handed to UpdateValue is converted when UTC timestamps are on.
                        If CustomDateTimeString Then
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(Value.ToString(DateTimeStringFormat), Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(Value.ToString(DateTimeStringFormat), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(Value.ToString(DateTimeStringFormat), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                If Value.Kind = DateTimeKind.Local Then
                                    Call UpdateValue(CType(Value.ToShortDateString & " " & Value.ToString("HH:mm:ss"), Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                Else
                                    Call UpdateValue(CType(Value.ToShortDateString & " " & Value.ToString("HH:mm:ss"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Else
                                Call UpdateValue(CType(Value.ToShortDateString & " " & Value.ToString("HH:mm:ss"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                    End If
                Case ParameterSourceType.UTCYear
                    ' The universal cases convert only a Value whose Kind is Local. A Utc or
                    ' Unspecified Value is taken as already universal. newValue supplies both the
                    ' part and, when UTC timestamps are on, the timestamp.
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' The comparison uses the universal year. Near the turn of a year, the local
                    ' and universal year parameters therefore change at different instants.
                    If m_PreviousDateTimeValue <> newValue.Year Then 'only update value if year has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = newValue.Year
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' Plain mode works here as in the local cases. The universal
                                    ' year is ANDed with the UInt64 mask, and on an exception the
                                    ' raw year is kept.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            ' No Kind test is needed here because newValue is already the
                            ' converted time. With UTC timestamps off, the Value as received is
                            ' passed instead.
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(tValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(iValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        m_PreviousDateTimeValue = newValue.Year
                    End If
                Case ParameterSourceType.UTCMonth
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' This is the month of the universal time. For a Local Value close to the end
                    ' of a month it can already be the next month.
                    If m_PreviousDateTimeValue <> newValue.Month Then 'only update value if month has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = newValue.Month
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(tValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(iValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The universal month is stored. A later call with the same universal
                        ' month is skipped even if the local month has already moved on.
                        m_PreviousDateTimeValue = newValue.Month
                    End If
                Case ParameterSourceType.UTCDay
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' This is the day of the universal time. For a Local Value in a zone ahead of
                    ' UTC, this part changes at the local moment that matches universal midnight,
                    ' not at local midnight.
                    If m_PreviousDateTimeValue <> newValue.Day Then 'only update value if day has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = newValue.Day
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    ' Example: universal day 31 (11111) with a UInt64 mask of 16
                                    ' gives 16. The same mask as text 10000 in compress mode would
                                    ' give 1.
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(tValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(iValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        m_PreviousDateTimeValue = newValue.Day
                    End If
                Case ParameterSourceType.UTCHour
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' This is the universal hour, 0 to 23. When the local offset is a whole number
                    ' of hours, the local and universal hour parameters change on the same calls
                    ' but carry different numbers.
                    If m_PreviousDateTimeValue <> newValue.Hour Then 'only update value if hour has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = newValue.Hour
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            ' Example: universal hour 18 (10010) with mask text 10001 selects the
                            ' first and last digits, 1 and 0, giving 10, which is 2.
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(tValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(iValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        m_PreviousDateTimeValue = newValue.Hour
                    End If
                Case ParameterSourceType.UTCMinute
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' As in the local Minute case, the universal minute goes through the bit mask
                    ' stage as well.
                    If m_PreviousDateTimeValue <> newValue.Minute Then 'only update value if minute has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        ' This is the universal minute. It equals the local minute in zones whose
                        ' offset is a whole number of hours and differs in zones offset by a half
                        ' or quarter hour.
                        Dim iValue As Integer = newValue.Minute
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(tValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(iValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        m_PreviousDateTimeValue = newValue.Minute
                    End If
                Case ParameterSourceType.UTCSecond
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' The universal second is read from newValue. For a Local Value the timestamp,
                    ' when UTC timestamps are on, is the same converted time the second was read
                    ' from.
                    If m_PreviousDateTimeValue <> newValue.Second Then 'only update value if second has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = newValue.Second
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            'process gain and offset
                            Try
                                ' Example: universal second 30 with gain -1 and offset 59 gives
                                ' 29, a count down toward the next minute, published as a Double.
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(tValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(iValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        m_PreviousDateTimeValue = newValue.Second
                    End If
                Case ParameterSourceType.UTCSecondsToday
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' The universal seconds since midnight are rounded with CInt, as in the local
                    ' case. tValue is the value compared and stored, and iValue below recomputes
                    ' the same expression to serve as the working value for masking and scaling.
                    Dim tValue As Integer = CInt(newValue.TimeOfDay.TotalSeconds)
                    If m_PreviousDateTimeValue <> tValue Then 'only update value if seconds today has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = CInt(newValue.TimeOfDay.TotalSeconds)
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            ' fValue holds the scaled result because tValue must keep the rounded
                            ' count for the store at the end of this case.
                            Dim fValue As Double = iValue
                            Try
                                fValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(fValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(fValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(iValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' tValue is stored rather than iValue, so the next comparison sees the
                        ' raw, unmasked count.
                        m_PreviousDateTimeValue = tValue
                    End If
                Case ParameterSourceType.UTCWeekday
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' This is the universal weekday, 0 for Sunday to 6 for Saturday. For a Local
                    ' Value it can differ from the local weekday during the hours between local
                    ' and universal midnight.
                    If m_PreviousDateTimeValue <> CInt(newValue.DayOfWeek) Then 'only update value if weekday has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        Dim iValue As Integer = CInt(newValue.DayOfWeek)
                        If m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then 'if valid bit mask use bitmask
                            'resets if bits are no longer in range
                            m_PreviousBitmaskRawValue = iValue
                            If m_BitmaskCompress AndAlso m_BitmaskAsBinaryString.Length > 0 Then 'compress bits, eliminating leading zeros in bitmask
                                'convert bitmask to string
                                'get source value as string
                                Dim tmpSourceValue As String = Convert.ToString(iValue, 2)
                                Dim tmpBitmask As String = m_BitmaskAsBinaryString
                                'test for greater than 1 bit
                                If tmpSourceValue.Length > tmpBitmask.Length Then 'eliminate leading bits
                                    tmpSourceValue = tmpSourceValue.Remove(0, tmpSourceValue.Length - tmpBitmask.Length)
                                ElseIf tmpSourceValue.Length < tmpBitmask.Length Then 'eliminate leading bits
                                    tmpBitmask = tmpBitmask.Remove(0, tmpBitmask.Length - tmpSourceValue.Length)
                                End If
                                Dim chars() As Char = tmpSourceValue.ToCharArray()
                                Dim mask() As Char = tmpBitmask.ToCharArray()
                                Dim sb As New System.Text.StringBuilder()
                                For i As Integer = 0 To mask.Length - 1
                                    If mask(i) = "1" Then sb.Append(chars(i))
                                Next
                                If sb.Length > 0 Then
                                    iValue = CInt(Convert.ToInt64(sb.ToString(), 2))
                                Else
                                    iValue = 0
                                End If
                            ElseIf m_BitmaskCompress Then 'empty mask
                                iValue = 0
                            Else
                                'test new value 
                                Try
                                    iValue = CInt(Convert.ToUInt64(iValue) And m_BitmaskAsUInt64)
                                Catch ex As Exception

                                End Try
                            End If
                            m_PreviousBitmaskUpdate = True
                        End If
                        'process gain and offset
                        If m_UseGainOffset Then
                            Dim tValue As Double = iValue
                            Try
                                tValue = (iValue * m_Gain) + m_Offset
                                m_PreviousGainOffsetUpdate = True
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(tValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(tValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(iValue, Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(iValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        ' The universal weekday number is stored. A change of local weekday alone
                        ' does not trigger a publication in this case.
                        m_PreviousDateTimeValue = CInt(newValue.DayOfWeek)
                    End If
                Case ParameterSourceType.UTCWeekdayName
                    Dim newValue As DateTime
                    If Value.Kind = DateTimeKind.Local Then
                        newValue = Value.ToUniversalTime
                    Else
                        newValue = Value
                    End If
                    ' As in the local name case, the change test uses the weekday number of
                    ' newValue, while the published value is the day name text.
                    If m_PreviousDateTimeValue <> CInt(newValue.DayOfWeek) Then 'only update value if weekday has changed
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        localQualityClientUpdate()
                        If m_UseGainOffset Then
                            ' The offset shifts the universal time by that many seconds, and the
                            ' gain is not used. If the shift would leave the DateTime range,
                            ' actTime stays at newValue.
                            Dim actTime As Date = newValue
                            Try
                                actTime = newValue.AddSeconds(m_Offset)
                            Catch ex As Exception

                            End Try
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                Call UpdateValue(CType(actTime.ToString("dddd"), Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(actTime.ToString("dddd"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        Else
                            If TimeStampIsUTC Then ' update time stamps if enabled
                                ' The full day name of the universal time is formatted in the
                                ' current culture. With UTC timestamps off, the timestamp is still
                                ' the Value as received.
                                Call UpdateValue(CType(newValue.ToString("dddd"), Object), newValue, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                Call UpdateValue(CType(newValue.ToString("dddd"), Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                        m_PreviousDateTimeValue = CInt(newValue.DayOfWeek)
                    End If
                Case ParameterSourceType.UTCDateTimeString
                    ' Like the local string case, this case publishes on every call. It has no
                    ' change test and does not write m_PreviousDateTimeValue.
                    m_ActualQuality = True
                    m_OPCQuality = 192
                    localQualityClientUpdate()
                    ' newValue collects the text built by the branches below, so the same single
                    ' publish block at the end serves every format.
                    Dim newValue As String = ""
                    If m_UseGainOffset Then
                        Dim actTime As Date
                        ' The gain branch converts a Local Value into actTime but leaves Value
                        ' itself as received. The timestamp logic at the end therefore still sees
                        ' the original Kind.
                        If Value.Kind = DateTimeKind.Local Then
                            actTime = Value.ToUniversalTime
                        Else
                            actTime = Value
                        End If
                        Try
                            actTime = actTime.AddSeconds(m_Offset)
                        Catch ex As Exception

                        End Try
                        ' The ISO form takes precedence over a custom pattern when both are
                        ' switched on. The T in the pattern is copied as a literal, and a Z is
                        ' appended even when an Unspecified time was formatted as it stands.
                        If UTCDateTimeStringAsISO8601 Then
                            newValue = actTime.ToString("yyyy-MM-ddTHH:mm:ss") & "Z"
                        ElseIf CustomDateTimeString Then
                            newValue = actTime.ToString(DateTimeStringFormat)
                        Else
                            newValue = actTime.ToShortDateString & " " & actTime.ToString("HH:mm:ss")
                        End If
                    Else
                        ' Without gain, Value itself is replaced by its universal form when its
                        ' Kind is Local. Value is a ByVal copy, so this does not affect the
                        ' caller. From here on its Kind is Utc, both for the formatting and for
                        ' the timestamp below.
                        If UTCDateTimeStringAsISO8601 Then
                            If Value.Kind = DateTimeKind.Local Then Value = Value.ToUniversalTime
                            newValue = Value.ToString("yyyy-MM-ddTHH:mm:ss") & "Z"
                        Else
                            If Value.Kind = DateTimeKind.Local Then Value = Value.ToUniversalTime
                            If CustomDateTimeString Then
                                newValue = Value.ToString(DateTimeStringFormat)
                            Else
                                ' The default layout is the same as in the local string case: the
                                ' current culture's short date, a space, and a 24-hour time, here
                                ' taken from the universal time.
                                newValue = Value.ToShortDateString & " " & Value.ToString("HH:mm:ss")
                            End If
                        End If
                    End If
                    ' On the gain path Value still carries its original Kind, so a Local Value is
                    ' converted here; on the other path it was already converted above. With UTC
                    ' timestamps off, the gain path passes the Value as received, while the other
                    ' path passes the converted one.
                    If TimeStampIsUTC Then ' update time stamps if enabled
                        If Value.Kind = DateTimeKind.Local Then
                            Call UpdateValue(CType(newValue, Object), Value.ToUniversalTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        Else
                            Call UpdateValue(CType(newValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If
                    Else
                        Call UpdateValue(CType(newValue, Object), Value, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    End If
            End Select
        Catch ex As Exception
            ' Errors are swallowed in every case. With m_LogErrors off, a failed update leaves no
            ' record, and the quality fields may already have been set by the case that failed.
            If m_LogErrors Then LogError("ClassParameter: UpdateDateTimeValue: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
