' Converts one incoming reading for a parameter to its configured data type, settles its quality,
' and passes the result on to the rest of the program. UpdateValue first rolls the last time stamp
' and value into the previous ones. For bad readings it either substitutes a configured default or
' skips conversion. Good readings are marked bad for NaN or infinite floats, invalid JSON, failed
' enumeration lookups, unsupported arrays or conversion exceptions. It then reports the write
' outcome, derives m_OPCQuality, and queues or posts chart, log and client-tag data by source.
' Exceptions report failure and log errorIndex.
Option Compare Binary
Option Explicit On
Option Strict On

Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.Json
Imports System.Xml.Serialization
Imports AScomm
Imports MTConnect.protobuf
Imports Newtonsoft.Json.Linq
Imports NModbus
Imports ZalreZo.ModuleCommon
Imports NormeTra.UaBase
Imports NormeTra.UaServer

Partial Friend Class ClassParameter

    ''' <summary>
    ''' Updates the value and quality of the parameter
    ''' </summary>
    Private Sub UpdateValue _
        (Value As Object,
         CurrentTimeValue As DateTime,
         AlarmStatusPoint As Boolean,
         Quality As Boolean,
         fromType As UpdateValueTypes,
         Optional UseGuid As Boolean = False,
         Optional locOPCUAWriteData As ClassOPCUAWriteData = Nothing,
         Optional UseWriteTagsResult As Boolean = False,
         Optional writeTagsIndex As Integer = 0,
         Optional writeTagsGuid As String = "",
         Optional UpdateWriteCount As Boolean = False)

        ' Progress marker rather than an error code. Each stage below sets it before running, and
        ' the outer Catch writes it into the log. For example, a logged ErrorIndex of 142 means
        ' the failure came after the client tag data was built for an OPC source but before it was
        ' queued. Values 3 and 141 to 146 are set inside nested blocks, so a new stage needs a
        ' number that is not already in use.
        Dim errorIndex As Integer
        Dim eqPosition As Integer

        ' Runs before the Try block, so an exception thrown by this counter reaches the caller
        ' directly and skips the failure reporting and logging at the end of this Sub. Every call
        ' is counted here, whatever the incoming quality.
        Call TestInstrumentation.IncrementTagUpdate(m_FullTagPath)

        errorIndex = 0
        Try

            errorIndex = 1
            'move the last time stamp and value to the previous time stamp and value
            If m_LastTimeStampSet = True Then
                ' The previous value receives m_ValueToUse, the converted value from the last
                ' call, not the raw m_Value, so it holds the last converted form. This copy must
                ' happen before the new time stamp and the conversion below overwrite the current
                ' state, or the previous pair would equal the new one.
                m_PreviousTimeStamp = m_LastTimeStamp
                m_PreviousValue = m_ValueToUse
            Else
                ' On the very first update there is no earlier sample, so the previous time stamp
                ' is set equal to the current one and m_PreviousValue is left as it was; after
                ' this call both time stamps match.
                m_PreviousTimeStamp = CurrentTimeValue
            End If

            'set the time value
            m_LastTimeStamp = CurrentTimeValue
            ' The string copy is built once per update. It uses a 24-hour clock (HH) and seven
            ' fractional-second digits (fffffff), the full 100-nanosecond tick resolution of
            ' DateTime. Two updates within the same millisecond therefore still produce different
            ' strings when their ticks differ.
            m_LastTimeStampAsString = m_LastTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fffffff")
            ' Both time-stamp client updates run after the new time stamp is stored but before the
            ' value is converted, so they see the new m_LastTimeStamp even if conversion later
            ' marks the reading bad. The first runs only when isValueParam is set; the polled one
            ' runs for every parameter.
            If isValueParam Then
                Call localTimeStampClientUpdate()
            End If
            Call localTimeStampPolledClientUpdate()
            ' Set only after the time stamp and its string are in place, so the next call takes
            ' the branch that copies this time stamp and converted value into the previous ones.
            m_LastTimeStampSet = True

            'if the quality is bad set the quality and convert the data to the default value
            If Quality = False AndAlso m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                ' With SetToDefaults, a bad reading is replaced by m_DefaultValue and treated as
                ' good from here on. The default then goes through the same type conversion as a
                ' real reading, and every consumer below sees good quality. Any other setting
                ' leaves Quality False, which skips the conversion block entirely. The Value
                ' argument itself is replaced, which matters for the enumeration lookups below
                ' that read Value rather than m_Value.
                Value = m_DefaultValue
                Quality = True
            End If

            ' m_Value first holds the raw input, or the substituted default. Each conversion
            ' branch below overwrites it with the converted object, so after a good reading
            ' m_Value and m_ValueToUse normally refer to the same converted value.
            m_Value = Value
            errorIndex = 2
            ' Conversion runs only for good readings. For a bad reading m_ValueToUse is not
            ' touched here, so it keeps the converted value from the last good update, except for
            ' JSON-sourced parameters handled in the Else branch.
            If Quality = True Then
                ' This inner Try catches any exception thrown by a conversion below, such as an
                ' OverflowException or FormatException from the Convert calls. Its Catch clears
                ' both bit-write flags, sets m_ValueToUse to Nothing and marks quality bad. The
                ' rest of the Sub then continues with that bad quality instead of taking the outer
                ' exception path.
                Try
                    'convert the parameter to the correct data type for the value
                    Select Case m_DataType
                        ' Only the integer data types set one of the two bit-write flags.
                        ' Floating, boolean, text and array types clear both, so an integer left
                        ' over from an earlier update is not treated as ready for a bit write.
                        Case DataTypeTypes.DoubleFloat
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            If m_Value Is Nothing Then
                                ' A missing value becomes 0.0 of type Double while quality stays
                                ' good. The other scalar numeric branches follow the same pattern
                                ' with a zero of their own type, and the boolean branch uses
                                ' False.
                                m_ValueToUse = CDbl(0)
                                m_Value = m_ValueToUse
                            Else
                                If m_Value.GetType Is GetType(Double) Then
                                    m_ValueToUse = m_Value
                                    m_Value = m_ValueToUse
                                Else
                                    m_ValueToUse = Convert.ToDouble(m_Value)
                                    m_Value = m_ValueToUse
                                End If

                                'if the value has Infinity or NaN
                                'then set it to a bad value
                                Dim value2 As Double = CDbl(m_Value)
                                ' The value is kept but flagged. For example, a reading of 1.0/0
                                ' converts to PositiveInfinity, which stays in m_ValueToUse while
                                ' Quality becomes False. Consumers below receive it as a
                                ' bad-quality sample, with Nothing as the chart and log value.
                                If Double.IsInfinity(value2) OrElse Double.IsNaN(value2) Then
                                    Quality = False
                                End If
                            End If
                        ' Convert.ToInt32 rounds non-integral numbers to the nearest even integer,
                        ' so 2.5 becomes 2 and 3.5 becomes 4, while values outside the Int32 range
                        ' throw into the conversion Catch. A string must hold a whole number, so
                        ' the text "2.5" also throws.
                        Case DataTypeTypes.IntegerNumber
                            If m_Value Is Nothing Then
                                m_ValueToUse = 0
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(Integer) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                m_ValueToUse = Convert.ToInt32(m_Value)
                                m_Value = m_ValueToUse
                            End If
                            ' Integer types keep a widened copy for bit writes. Signed types use
                            ' LastInt64ForBitWrite and set only the signed ready flag; unsigned
                            ' types use LastUInt64ForBitWrite and set only the unsigned flag.
                            ' After a good integer update exactly one of the two flags is True.
                            LastInt64ForBitWrite = Convert.ToInt64(m_ValueToUse)
                            LastInt64ForBitWriteReady = True
                            LastUInt64ForBitWriteReady = False
                        ' Convert.ToBoolean accepts booleans, numbers (non-zero is True) and the
                        ' words True or False in any letter case. It rejects strings such as "1"
                        ' or "0", which go to the numeric fallback below.
                        Case DataTypeTypes.LogicalDiscrete
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            If m_Value Is Nothing Then
                                m_ValueToUse = False
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(Boolean) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                Try
                                    m_ValueToUse = Convert.ToBoolean(m_Value)
                                    m_Value = m_ValueToUse
                                Catch
                                    ' Fallback for text that Convert.ToBoolean rejects: the text
                                    ' is read as an Int32, so "5" gives True and "0" gives False.
                                    ' Text that is neither a boolean word nor a whole number
                                    ' throws again and ends in the outer conversion Catch.
                                    If Convert.ToInt32(m_Value) <> 0 Then
                                        m_ValueToUse = True
                                        m_Value = m_ValueToUse
                                    Else
                                        m_ValueToUse = False
                                        m_Value = m_ValueToUse
                                    End If
                                End Try
                            End If
                        ' Same pattern for Int64: a typed zero for Nothing, a direct copy when the
                        ' value is already Int64, and otherwise Convert.ToInt64 with the same
                        ' rounding and overflow rules as the Integer branch. The result is then
                        ' recorded as a signed bit-write source.
                        Case DataTypeTypes.LongInteger
                            If m_Value Is Nothing Then
                                m_ValueToUse = CLng(0)
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(Int64) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                m_ValueToUse = Convert.ToInt64(m_Value)
                                m_Value = m_ValueToUse
                            End If
                            LastInt64ForBitWrite = CLng(m_ValueToUse)
                            LastInt64ForBitWriteReady = True
                            LastUInt64ForBitWriteReady = False
                        ' Byte accepts only 0 to 255. For example, 256 or -1 throws
                        ' OverflowException into the conversion Catch, and 12.5 rounds to 12. As
                        ' an unsigned type it feeds LastUInt64ForBitWrite.
                        Case DataTypeTypes.ByteInteger
                            If m_Value Is Nothing Then
                                m_ValueToUse = CByte(0)
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(Byte) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                m_ValueToUse = Convert.ToByte(m_Value)
                                m_Value = m_ValueToUse
                            End If
                            LastUInt64ForBitWrite = Convert.ToUInt64(m_ValueToUse)
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = True
                        ' SByte accepts -128 to 127 and is widened to Int64 for bit writes, so a
                        ' reading of -1 is stored for bit writes as the Int64 value -1, not as
                        ' 255.
                        Case DataTypeTypes.SByteInteger
                            If m_Value Is Nothing Then
                                m_ValueToUse = CSByte(0)
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(SByte) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                m_ValueToUse = Convert.ToSByte(m_Value)
                                m_Value = m_ValueToUse
                            End If
                            LastInt64ForBitWrite = Convert.ToInt64(m_ValueToUse)
                            LastInt64ForBitWriteReady = True
                            LastUInt64ForBitWriteReady = False
                        ' Int16 accepts -32768 to 32767; anything outside that range throws into
                        ' the conversion Catch.
                        Case DataTypeTypes.ShortInteger
                            If m_Value Is Nothing Then
                                m_ValueToUse = CShort(0)
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(Int16) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                m_ValueToUse = Convert.ToInt16(m_Value)
                                m_Value = m_ValueToUse
                            End If
                            LastInt64ForBitWrite = Convert.ToInt64(m_ValueToUse)
                            LastInt64ForBitWriteReady = True
                            LastUInt64ForBitWriteReady = False
                        ' Single follows the Double branch. Nothing becomes 0, and NaN or infinity
                        ' keep the value but mark it bad. It is not an integer type, so both
                        ' bit-write flags are cleared after the conversion.
                        Case DataTypeTypes.SingleFloat
                            If m_Value Is Nothing Then
                                m_ValueToUse = CSng(0)
                                m_Value = m_ValueToUse
                            Else
                                If m_Value.GetType Is GetType(Single) Then
                                    m_ValueToUse = m_Value
                                    m_Value = m_ValueToUse
                                Else
                                    ' Convert.ToSingle from a Double casts without a range check.
                                    ' A reading beyond Single.MaxValue, such as 1E+39, therefore
                                    ' becomes PositiveInfinity and is marked bad by the check
                                    ' below instead of throwing.
                                    m_ValueToUse = Convert.ToSingle(m_Value)
                                    m_Value = m_ValueToUse
                                End If

                                'if the value has Infinity or NaN
                                'then set it to a bad value
                                Dim value2 As Single = CSng(m_Value)
                                If Single.IsInfinity(value2) OrElse Single.IsNaN(value2) Then
                                    Quality = False
                                End If

                            End If
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                        ' JSON values are stored as text. Non-string inputs are turned into
                        ' strings, null characters are handled as in the TextString branch, and
                        ' the result is only validated, never kept as a parsed object.
                        Case DataTypeTypes.JSON
                            LastInt64ForBitWriteReady = False
                            If m_Value Is Nothing Then
                                m_Value = ""
                            End If
                            If m_Value.GetType() Is GetType(String) Then
                                Dim strTemp As String = CStr(m_Value)
                                'if trim at null is true remove all characters in the string until the first null character
                                If m_TrimAtFirstNull Then
                                    Dim searchChar As String = Chr(0)
                                    ' InStr is 1-based and returns 0 when there is no null
                                    ' character. For "ab" & Chr(0) & "cd" it returns 3, and Left
                                    ' keeps the first 2 characters, "ab". Without
                                    ' m_TrimAtFirstNull, the Replace below would give "abcd"
                                    ' instead.
                                    eqPosition = InStr(strTemp, searchChar)
                                    If eqPosition > 0 Then
                                        strTemp = Left(strTemp, eqPosition - 1)
                                    End If
                                End If
                                'remove all the null characters and set the value
                                m_Value = strTemp.Replace(Convert.ToChar(0), "")
                                m_ValueToUse = m_Value
                            Else
                                ' Non-string inputs are rendered with Convert.ToString, so for
                                ' example an Integer 42 becomes "42". They then get the same
                                ' null-character handling as string inputs.
                                m_ValueToUse = Convert.ToString(m_Value)
                                Dim strTemp As String = CStr(m_ValueToUse)
                                'if trim at null is true remove all characters in the string until the first null character
                                If m_TrimAtFirstNull Then
                                    Dim searchChar As String = Chr(0)
                                    eqPosition = InStr(strTemp, searchChar)
                                    If eqPosition > 0 Then
                                        strTemp = Left(strTemp, eqPosition - 1)
                                    End If
                                End If
                                'remove all the null characters and set the value
                                m_ValueToUse = strTemp.Replace(Convert.ToChar(0), "")
                                m_Value = m_ValueToUse
                            End If
                            Try
                                ' The parsed token is discarded; the call only checks that the
                                ' text is well-formed JSON. Text that fails to parse stays in
                                ' m_ValueToUse, but the update is marked bad, and the JSON
                                ' sub-item lookup further down runs only for good quality.
                                JToken.Parse(CStr(m_ValueToUse))
                            Catch ex As Exception
                                Quality = False
                            End Try
                        Case DataTypeTypes.TextString
                            LastInt64ForBitWriteReady = False
                            If m_Value Is Nothing Then
                                m_Value = ""
                            End If

                            ' Enumerated OPC items turn a numeric reading into its text label
                            ' before the string cleanup below. Both lookups read the Value
                            ' argument (the raw reading or the substituted default), not a
                            ' converted copy.
                            If OPCEnumerated Then

                                ' Lookup by code: the reading is compared numerically with each
                                ' entry of m_EnumeratedIndex, and the position of the first match
                                ' selects the label. For example, with m_EnumeratedIndex {10, 20,
                                ' 30}, a reading of 20 matches position 1 and takes
                                ' m_OPCEnumeratedValues(1). A reading of 25 matches nothing and
                                ' marks the update bad.
                                If UseEnumeratedIndex Then
                                    'get the index from the enumerated index
                                    Try
                                        Dim index As Integer
                                        If m_ParameterOPCItem.m_EnumeratedIndex Is Nothing Then
                                            Quality = False
                                        Else
                                            Dim foundIndex As Boolean = False
                                            ' The loop exits on the first match, so if a code
                                            ' appears twice in m_EnumeratedIndex the earlier
                                            ' position always wins.
                                            For i As Integer = 0 To m_ParameterOPCItem.m_EnumeratedIndex.GetLength(0) - 1
                                                If CDbl(Value) = m_ParameterOPCItem.m_EnumeratedIndex(i) Then
                                                    index = i
                                                    foundIndex = True
                                                    Exit For
                                                End If
                                            Next
                                            If foundIndex Then
                                                ' Codes and labels are separate arrays, so a code
                                                ' whose position lies past the end of the label
                                                ' table is treated as bad rather than indexed.
                                                If index < m_ParameterOPCItem.m_OPCEnumeratedValues.GetLength(0) Then
                                                    m_Value = m_ParameterOPCItem.m_OPCEnumeratedValues(index)
                                                Else
                                                    Quality = False
                                                End If
                                            Else
                                                Quality = False
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' Reached when CDbl cannot turn the reading into a number,
                                        ' or when a table access fails. A reading that is already
                                        ' a string, such as a label supplied directly, keeps good
                                        ' quality and passes through unchanged as the text value.
                                        ' Nothing and any non-string type are marked bad.
                                        If Value Is Nothing Then
                                            Quality = False
                                        Else
                                            If Value.GetType IsNot GetType(String) Then
                                                Quality = False
                                            End If
                                        End If
                                    End Try
                                Else
                                    'use the index directly
                                    Try
                                        ' Direct lookup: the reading is the label's position, so 2
                                        ' selects m_OPCEnumeratedValues(2). Nothing converts to 0
                                        ' and selects the first label. A position at or beyond the
                                        ' table length is marked bad.
                                        Dim index As Integer = Convert.ToInt32(Value)
                                        If m_ParameterOPCItem.m_OPCEnumeratedValues Is Nothing Then
                                            Quality = False
                                        ElseIf index >= m_ParameterOPCItem.m_OPCEnumeratedValues.GetLength(0) Then
                                            Quality = False
                                        Else
                                            m_Value = m_ParameterOPCItem.m_OPCEnumeratedValues(index)
                                        End If
                                    Catch ex As Exception
                                        ' A string reading that is not a whole number, such as a
                                        ' label already in text form, keeps good quality and is
                                        ' used as the text value. Other types that fail are marked
                                        ' bad. For example, an Integer -1 passes the length check,
                                        ' but its array access throws and lands here.
                                        If Value.GetType IsNot GetType(String) Then
                                            Quality = False
                                        End If
                                    End Try
                                End If
                            End If
                            ' Whatever came out of the lookup, or the original reading if the
                            ' parameter is not enumerated, gets the same null-character trimming
                            ' and removal as the JSON branch. m_Value and m_ValueToUse end up
                            ' holding the same string.
                            If m_Value.GetType() Is GetType(String) Then
                                Dim strTemp As String = CStr(m_Value)
                                'if trim at null is true remove all characters in the string until the first null character
                                If m_TrimAtFirstNull Then
                                    Dim searchChar As String = Chr(0)
                                    eqPosition = InStr(strTemp, searchChar)
                                    If eqPosition > 0 Then
                                        strTemp = Left(strTemp, eqPosition - 1)
                                    End If
                                End If
                                'remove all the null characters and set the value
                                m_Value = strTemp.Replace(Convert.ToChar(0), "")
                                m_ValueToUse = m_Value
                            Else
                                m_ValueToUse = Convert.ToString(m_Value)
                                Dim strTemp As String = CStr(m_ValueToUse)
                                'if trim at null is true remove all characters in the string until the first null character
                                If m_TrimAtFirstNull Then
                                    Dim searchChar As String = Chr(0)
                                    eqPosition = InStr(strTemp, searchChar)
                                    If eqPosition > 0 Then
                                        strTemp = Left(strTemp, eqPosition - 1)
                                    End If
                                End If
                                'remove all the null characters and set the value
                                m_ValueToUse = strTemp.Replace(Convert.ToChar(0), "")
                                m_Value = m_ValueToUse
                            End If
                        ' UInt32 accepts 0 to 4294967295, and negative readings throw into the
                        ' conversion Catch. Like Byte and the other unsigned types, it records an
                        ' unsigned bit-write source.
                        Case DataTypeTypes.UIntegerNumber
                            If m_Value Is Nothing Then
                                m_ValueToUse = CUInt(0)
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(UInt32) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                m_ValueToUse = Convert.ToUInt32(m_Value)
                                m_Value = m_ValueToUse
                            End If
                            LastUInt64ForBitWrite = Convert.ToUInt64(m_ValueToUse)
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = True
                        ' UInt64 is the widest unsigned type, so its bit-write copy is the value
                        ' itself; negative inputs still throw.
                        Case DataTypeTypes.ULongInteger
                            If m_Value Is Nothing Then
                                m_ValueToUse = CULng(0)
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(UInt64) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                m_ValueToUse = Convert.ToUInt64(m_Value)
                                m_Value = m_ValueToUse
                            End If
                            LastUInt64ForBitWrite = Convert.ToUInt64(m_ValueToUse)
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = True
                        ' UInt16 accepts 0 to 65535 and, like the other unsigned types, feeds
                        ' LastUInt64ForBitWrite.
                        Case DataTypeTypes.UShortInteger
                            If m_Value Is Nothing Then
                                m_ValueToUse = CType(0, UInt16)
                                m_Value = m_ValueToUse
                            ElseIf m_Value.GetType Is GetType(UInt16) Then
                                m_ValueToUse = m_Value
                                m_Value = m_ValueToUse
                            Else
                                m_ValueToUse = Convert.ToUInt16(m_Value)
                                m_Value = m_ValueToUse
                            End If
                            LastUInt64ForBitWrite = Convert.ToUInt64(m_ValueToUse)
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = True
                        ' Object parameters pass through untouched, including Nothing, with no
                        ' type check, so quality stays good whatever the object is.
                        Case DataTypeTypes.ObjectType
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            m_ValueToUse = m_Value
                        ' Array types accept either a bracketed, delimited string or an actual
                        ' array. For the string form, ArrayDelimiter splits the inner text. For
                        ' example, with a comma delimiter "[true,0,5]" becomes {True, False,
                        ' True}.
                        Case DataTypeTypes.ArrayBool
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            If m_Value Is Nothing = False AndAlso m_Value.GetType Is GetType(String) Then
                                Dim csv As String = CStr(m_Value)
                                If csv <> "" AndAlso csv.StartsWith("[") AndAlso csv.EndsWith("]") Then
                                    ' Removes exactly one character from each end, the brackets.
                                    ' Items are not trimmed, so any spacing around delimiters is
                                    ' left for the per-item conversion to accept or reject.
                                    csv = csv.Substring(startIndex:=1, length:=csv.Length - 2)
                                    Dim stringItems As String()
                                    stringItems = csv.Split(ArrayDelimiter)
                                    Dim itemValues As Boolean()
                                    ReDim itemValues(stringItems.GetLength(0) - 1)
                                    For i As Integer = 0 To stringItems.GetLength(0) - 1
                                        Dim itemValue As Boolean
                                        Try
                                            itemValue = Convert.ToBoolean(stringItems(i))
                                        Catch ex As Exception
                                            ' Item-level fallback, as in the scalar boolean
                                            ' branch: "0" gives False and "5" gives True. Text
                                            ' that is neither a boolean word nor a whole number
                                            ' throws into the conversion Catch and rejects the
                                            ' whole array.
                                            If Convert.ToInt32(stringItems(i)) <> 0 Then
                                                itemValue = True
                                            Else
                                                itemValue = False
                                            End If
                                        End Try
                                        itemValues(i) = itemValue
                                    Next
                                    m_Value = itemValues
                                    m_ValueToUse = m_Value
                                End If
                            ElseIf m_Value Is Nothing = False Then
                                ' Actual arrays are dispatched on the exact runtime type name.
                                ' Only single-dimension arrays of the listed element types and
                                ' JArray are recognised; a List or an array of any other element
                                ' type falls to Case Else.
                                Select Case m_Value.GetType.ToString
                                    Case "System.Boolean[]"
                                        m_ValueToUse = m_Value
                                    Case "System.Int32[]"
                                        Dim array1 As Integer() = CType(m_Value, Integer())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            ' Numeric elements follow Convert.ToBoolean, so zero
                                            ' is False and any other value is True. For example,
                                            ' {0, 5, -1} becomes {False, True, True}.
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Object[]"
                                        Dim array1 As Object() = CType(m_Value, Object())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "Newtonsoft.Json.Linq.JArray"
                                        Dim array1 As JArray = CType(m_Value, JArray)
                                        Dim newArray(array1.Count - 1) As Boolean
                                        For i As Integer = 0 To array1.Count - 1
                                            Dim item As JToken
                                            item = array1(i)
                                            ' JArray elements are converted through their text. A
                                            ' JSON true gives the text True, which
                                            ' Convert.ToBoolean accepts.
                                            newArray(i) = Convert.ToBoolean(item.ToString)
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Double[]"
                                        Dim array1 As Double() = CType(m_Value, Double())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Single[]"
                                        Dim array1 As Single() = CType(m_Value, Single())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.SByte[]"
                                        Dim array1 As SByte() = CType(m_Value, SByte())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Byte[]"
                                        Dim array1 As Byte() = CType(m_Value, Byte())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int16[]"
                                        Dim array1 As Int16() = CType(m_Value, Int16())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt16[]"
                                        Dim array1 As UInt16() = CType(m_Value, UInt16())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt32[]"
                                        Dim array1 As UInt32() = CType(m_Value, UInt32())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int64[]"
                                        Dim array1 As Int64() = CType(m_Value, Int64())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt64[]"
                                        Dim array1 As UInt64() = CType(m_Value, UInt64())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.String[]"
                                        Dim array1 As String() = CType(m_Value, String())
                                        Dim newArray(array1.Length - 1) As Boolean
                                        For i As Integer = 0 To array1.Length - 1
                                            ' String elements must be boolean words such as True
                                            ' or false. An element such as "1" is not accepted by
                                            ' Convert.ToBoolean and throws into the conversion
                                            ' Catch.
                                            newArray(i) = Convert.ToBoolean(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case Else
                                        ' An unsupported element type leaves the parameter with no
                                        ' value and marks the update bad.
                                        m_ValueToUse = Nothing
                                        m_Value = m_ValueToUse
                                        Quality = False
                                End Select
                            End If
                        ' Byte arrays use the same two input forms. Every element must fit 0 to
                        ' 255, so an Int32 array {10, 300} throws on 300 and the whole update
                        ' becomes bad. Fractional elements round to even, so 2.5 gives 2.
                        Case DataTypeTypes.ArrayByte
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            If m_Value Is Nothing = False AndAlso m_Value.GetType Is GetType(String) Then
                                Dim csv As String = CStr(m_Value)
                                If csv <> "" AndAlso csv.StartsWith("[") AndAlso csv.EndsWith("]") Then
                                    csv = csv.Substring(startIndex:=1, length:=csv.Length - 2)
                                    Dim stringItems As String()
                                    stringItems = csv.Split(ArrayDelimiter)
                                    Dim itemValues As Byte()
                                    ReDim itemValues(stringItems.GetLength(0) - 1)
                                    For i As Integer = 0 To stringItems.GetLength(0) - 1
                                        ' Each bracketed item is parsed as whole-number text from
                                        ' 0 to 255. An item such as "1.5" or "256" throws and
                                        ' marks the whole update bad.
                                        Dim itemValue As Byte = Convert.ToByte(stringItems(i))
                                        itemValues(i) = itemValue
                                    Next
                                    m_Value = itemValues
                                    m_ValueToUse = m_Value
                                    m_Value = m_ValueToUse
                                End If
                            ElseIf m_Value Is Nothing = False Then
                                Select Case m_Value.GetType.ToString
                                    Case "System.Byte[]"
                                        m_ValueToUse = m_Value
                                        m_Value = m_ValueToUse
                                    Case "System.Object[]"
                                        Dim array1 As Object() = CType(m_Value, Object())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "Newtonsoft.Json.Linq.JArray"
                                        Dim array1 As JArray = CType(m_Value, JArray)
                                        Dim newArray(array1.Count - 1) As Byte
                                        For i As Integer = 0 To array1.Count - 1
                                            Dim item As JToken
                                            item = array1(i)
                                            newArray(i) = Convert.ToByte(item.ToString)
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Double[]"
                                        Dim array1 As Double() = CType(m_Value, Double())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Single[]"
                                        Dim array1 As Single() = CType(m_Value, Single())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Boolean[]"
                                        Dim array1 As Boolean() = CType(m_Value, Boolean())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            ' Booleans are mapped explicitly to 1 and 0.
                                            If array1(i) = True Then
                                                newArray(i) = 1
                                            Else
                                                newArray(i) = 0
                                            End If
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.SByte[]"
                                        Dim array1 As SByte() = CType(m_Value, SByte())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int32[]"
                                        Dim array1 As Integer() = CType(m_Value, Integer())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int16[]"
                                        Dim array1 As Int16() = CType(m_Value, Int16())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt16[]"
                                        Dim array1 As UInt16() = CType(m_Value, UInt16())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt32[]"
                                        Dim array1 As UInt32() = CType(m_Value, UInt32())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int64[]"
                                        Dim array1 As Int64() = CType(m_Value, Int64())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt64[]"
                                        Dim array1 As UInt64() = CType(m_Value, UInt64())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.String[]"
                                        Dim array1 As String() = CType(m_Value, String())
                                        Dim newArray(array1.Length - 1) As Byte
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToByte(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case Else
                                        LastInt64ForBitWriteReady = False
                                        LastUInt64ForBitWriteReady = False
                                        m_ValueToUse = Nothing
                                        Quality = False
                                End Select
                            End If
                        ' Double arrays follow the same two input forms. Every numeric element
                        ' widens to Double without loss of range, so only unparsable text or an
                        ' unsupported element type fails here.
                        Case DataTypeTypes.ArrayDouble
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            If m_Value Is Nothing = False AndAlso m_Value.GetType Is GetType(String) Then
                                Dim csv As String = CStr(m_Value)
                                If csv <> "" AndAlso csv.StartsWith("[") AndAlso csv.EndsWith("]") Then
                                    csv = csv.Substring(startIndex:=1, length:=csv.Length - 2)
                                    Dim stringItems As String()
                                    stringItems = csv.Split(ArrayDelimiter)
                                    Dim itemValues As Double()
                                    ReDim itemValues(stringItems.GetLength(0) - 1)
                                    For i As Integer = 0 To stringItems.GetLength(0) - 1
                                        ' Each item is parsed with the current culture's number
                                        ' format; one unparsable item throws and the whole array
                                        ' is rejected.
                                        Dim itemValue As Double = Convert.ToDouble(stringItems(i))
                                        itemValues(i) = itemValue
                                    Next
                                    m_Value = itemValues
                                    m_ValueToUse = m_Value
                                End If
                            ElseIf m_Value Is Nothing = False Then
                                Select Case m_Value.GetType.ToString
                                    Case "System.Double[]"
                                        m_ValueToUse = m_Value
                                    Case "System.Object[]"
                                        Dim array1 As Object() = CType(m_Value, Object())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "Newtonsoft.Json.Linq.JArray"
                                        Dim array1 As JArray = CType(m_Value, JArray)
                                        Dim newArray(array1.Count - 1) As Double
                                        For i As Integer = 0 To array1.Count - 1
                                            Dim item As JToken
                                            item = array1(i)
                                            newArray(i) = Convert.ToDouble(item.ToString)
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Byte[]"
                                        Dim array1 As Byte() = CType(m_Value, Byte())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Single[]"
                                        Dim array1 As Single() = CType(m_Value, Single())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Boolean[]"
                                        Dim array1 As Boolean() = CType(m_Value, Boolean())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            If array1(i) = True Then
                                                newArray(i) = 1
                                            Else
                                                newArray(i) = 0
                                            End If
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.SByte[]"
                                        Dim array1 As SByte() = CType(m_Value, SByte())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int32[]"
                                        Dim array1 As Integer() = CType(m_Value, Integer())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int16[]"
                                        Dim array1 As Int16() = CType(m_Value, Int16())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt16[]"
                                        Dim array1 As UInt16() = CType(m_Value, UInt16())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt32[]"
                                        Dim array1 As UInt32() = CType(m_Value, UInt32())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int64[]"
                                        Dim array1 As Int64() = CType(m_Value, Int64())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt64[]"
                                        Dim array1 As UInt64() = CType(m_Value, UInt64())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.String[]"
                                        Dim array1 As String() = CType(m_Value, String())
                                        Dim newArray(array1.Length - 1) As Double
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToDouble(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case Else
                                        LastInt64ForBitWriteReady = False
                                        LastUInt64ForBitWriteReady = False
                                        m_ValueToUse = Nothing
                                        Quality = False
                                End Select
                            End If
                        ' Integer arrays round each element to the nearest even integer and throw
                        ' on values outside the Int32 range. For example, a UInt32 element of
                        ' 3000000000 throws and marks the whole update bad.
                        Case DataTypeTypes.ArrayInteger
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            If m_Value Is Nothing = False AndAlso m_Value.GetType Is GetType(String) Then
                                Dim csv As String = CStr(m_Value)
                                If csv <> "" AndAlso csv.StartsWith("[") AndAlso csv.EndsWith("]") Then
                                    csv = csv.Substring(startIndex:=1, length:=csv.Length - 2)
                                    Dim stringItems As String()
                                    stringItems = csv.Split(ArrayDelimiter)
                                    Dim itemValues As Integer()
                                    ReDim itemValues(stringItems.GetLength(0) - 1)
                                    For i As Integer = 0 To stringItems.GetLength(0) - 1
                                        ' Items must be whole-number text within the Int32 range;
                                        ' text such as "1.5" throws instead of rounding.
                                        Dim itemValue As Integer = Convert.ToInt32(stringItems(i))
                                        itemValues(i) = itemValue
                                    Next
                                    m_Value = itemValues
                                    m_ValueToUse = m_Value
                                End If
                            ElseIf m_Value Is Nothing = False Then
                                Select Case m_Value.GetType.ToString
                                    Case "System.Int32[]"
                                        m_ValueToUse = m_Value
                                    Case "System.Object[]"
                                        Dim array1 As Object() = CType(m_Value, Object())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "Newtonsoft.Json.Linq.JArray"
                                        Dim array1 As JArray = CType(m_Value, JArray)
                                        Dim newArray(array1.Count - 1) As Integer
                                        For i As Integer = 0 To array1.Count - 1
                                            Dim item As JToken
                                            item = array1(i)
                                            newArray(i) = Convert.ToInt32(item.ToString)
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Double[]"
                                        Dim array1 As Double() = CType(m_Value, Double())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Single[]"
                                        Dim array1 As Single() = CType(m_Value, Single())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Boolean[]"
                                        Dim array1 As Boolean() = CType(m_Value, Boolean())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            If array1(i) = True Then
                                                newArray(i) = 1
                                            Else
                                                newArray(i) = 0
                                            End If
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.SByte[]"
                                        Dim array1 As SByte() = CType(m_Value, SByte())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Byte[]"
                                        Dim array1 As Byte() = CType(m_Value, Byte())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int16[]"
                                        Dim array1 As Int16() = CType(m_Value, Int16())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt16[]"
                                        Dim array1 As UInt16() = CType(m_Value, UInt16())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt32[]"
                                        Dim array1 As UInt32() = CType(m_Value, UInt32())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int64[]"
                                        Dim array1 As Int64() = CType(m_Value, Int64())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt64[]"
                                        Dim array1 As UInt64() = CType(m_Value, UInt64())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.String[]"
                                        Dim array1 As String() = CType(m_Value, String())
                                        Dim newArray(array1.Length - 1) As Integer
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToInt32(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case Else
                                        LastInt64ForBitWriteReady = False
                                        LastUInt64ForBitWriteReady = False
                                        m_ValueToUse = Nothing
                                        Quality = False
                                End Select
                            End If
                        ' Single arrays convert each element with Convert.ToSingle. In the string
                        ' form, each item must parse as a number in the current culture's format.
                        Case DataTypeTypes.ArraySingle
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            If m_Value Is Nothing = False AndAlso m_Value.GetType Is GetType(String) Then
                                Dim csv As String = CStr(m_Value)
                                If csv <> "" AndAlso csv.StartsWith("[") AndAlso csv.EndsWith("]") Then
                                    csv = csv.Substring(startIndex:=1, length:=csv.Length - 2)
                                    Dim stringItems As String()
                                    stringItems = csv.Split(ArrayDelimiter)
                                    Dim itemValues As Single()
                                    ReDim itemValues(stringItems.GetLength(0) - 1)
                                    For i As Integer = 0 To stringItems.GetLength(0) - 1
                                        Dim itemValue As Single = Convert.ToSingle(stringItems(i))
                                        itemValues(i) = itemValue
                                    Next
                                    m_Value = itemValues
                                    m_ValueToUse = m_Value
                                End If
                            ElseIf m_Value Is Nothing = False Then
                                Select Case m_Value.GetType.ToString
                                    Case "System.Single[]"
                                        m_ValueToUse = m_Value
                                    Case "System.Object[]"
                                        Dim array1 As Object() = CType(m_Value, Object())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "Newtonsoft.Json.Linq.JArray"
                                        Dim array1 As JArray = CType(m_Value, JArray)
                                        Dim newArray(array1.Count - 1) As Single
                                        For i As Integer = 0 To array1.Count - 1
                                            Dim item As JToken
                                            item = array1(i)
                                            newArray(i) = Convert.ToSingle(item.ToString)
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Double[]"
                                        Dim array1 As Double() = CType(m_Value, Double())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int32[]"
                                        Dim array1 As Integer() = CType(m_Value, Integer())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Boolean[]"
                                        Dim array1 As Boolean() = CType(m_Value, Boolean())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            If array1(i) = True Then
                                                newArray(i) = CSng(1)
                                            Else
                                                newArray(i) = CSng(0)
                                            End If
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.SByte[]"
                                        Dim array1 As SByte() = CType(m_Value, SByte())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Byte[]"
                                        Dim array1 As Byte() = CType(m_Value, Byte())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int16[]"
                                        Dim array1 As Int16() = CType(m_Value, Int16())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt16[]"
                                        Dim array1 As UInt16() = CType(m_Value, UInt16())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt32[]"
                                        Dim array1 As UInt32() = CType(m_Value, UInt32())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int64[]"
                                        Dim array1 As Int64() = CType(m_Value, Int64())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt64[]"
                                        Dim array1 As UInt64() = CType(m_Value, UInt64())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.String[]"
                                        Dim array1 As String() = CType(m_Value, String())
                                        Dim newArray(array1.Length - 1) As Single
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToSingle(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case Else
                                        LastInt64ForBitWriteReady = False
                                        LastUInt64ForBitWriteReady = False
                                        m_ValueToUse = Nothing
                                        Quality = False
                                End Select
                            End If
                        ' String arrays from the bracketed form are the split items as they are,
                        ' with no null-character handling. For example, with a comma delimiter
                        ' "[a, b]" gives {"a", " b"}, keeping the leading space.
                        Case DataTypeTypes.ArrayString
                            LastInt64ForBitWriteReady = False
                            LastUInt64ForBitWriteReady = False
                            If m_Value Is Nothing = False AndAlso m_Value.GetType Is GetType(String) Then
                                Dim csv As String = CStr(m_Value)
                                If csv <> "" AndAlso csv.StartsWith("[") AndAlso csv.EndsWith("]") Then
                                    csv = csv.Substring(startIndex:=1, length:=csv.Length - 2)
                                    Dim stringItems As String()
                                    ' The split items are stored directly as the String array. No
                                    ' per-item conversion happens, so a bracketed string cannot
                                    ' fail in this branch.
                                    stringItems = csv.Split(ArrayDelimiter)
                                    m_Value = stringItems
                                    m_ValueToUse = m_Value
                                End If
                            ElseIf m_Value Is Nothing = False Then
                                Select Case m_Value.GetType.ToString
                                    Case "System.String[]"
                                        m_ValueToUse = m_Value
                                    Case "System.Object[]"
                                        Dim array1 As Object() = CType(m_Value, Object())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "Newtonsoft.Json.Linq.JArray"
                                        Dim array1 As JArray = CType(m_Value, JArray)
                                        Dim newArray(array1.Count - 1) As String
                                        For i As Integer = 0 To array1.Count - 1
                                            Dim item As JToken
                                            item = array1(i)
                                            ' For a JSON string element, ToString returns the text
                                            ' without quotes; nested arrays or objects come back
                                            ' as their JSON text.
                                            newArray(i) = item.ToString
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Double[]"
                                        Dim array1 As Double() = CType(m_Value, Double())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int32[]"
                                        Dim array1 As Integer() = CType(m_Value, Integer())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Boolean[]"
                                        Dim array1 As Boolean() = CType(m_Value, Boolean())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            ' Booleans become the strings "True" and "False".
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.SByte[]"
                                        Dim array1 As SByte() = CType(m_Value, SByte())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Byte[]"
                                        Dim array1 As Byte() = CType(m_Value, Byte())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int16[]"
                                        Dim array1 As Int16() = CType(m_Value, Int16())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt16[]"
                                        Dim array1 As UInt16() = CType(m_Value, UInt16())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt32[]"
                                        Dim array1 As UInt32() = CType(m_Value, UInt32())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Int64[]"
                                        Dim array1 As Int64() = CType(m_Value, Int64())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.UInt64[]"
                                        Dim array1 As UInt64() = CType(m_Value, UInt64())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case "System.Single[]"
                                        Dim array1 As Single() = CType(m_Value, Single())
                                        Dim newArray(array1.Length - 1) As String
                                        For i As Integer = 0 To array1.Length - 1
                                            newArray(i) = Convert.ToString(array1(i))
                                        Next
                                        m_ValueToUse = newArray
                                        m_Value = m_ValueToUse
                                    Case Else
                                        LastInt64ForBitWriteReady = False
                                        LastUInt64ForBitWriteReady = False
                                        m_ValueToUse = Nothing
                                        Quality = False
                                End Select
                            End If
                    End Select
                Catch ex As Exception
                    ' Any conversion failure lands here. The value is cleared and quality set bad,
                    ' but execution continues, so the reporting stages below still run and report
                    ' the update as bad rather than as an exception.
                    errorIndex = 3
                    LastInt64ForBitWriteReady = False
                    LastUInt64ForBitWriteReady = False
                    m_ValueToUse = Nothing
                    Quality = False
                End Try

            Else
                ' Bad readings skip conversion. For JSON-sourced parameters, the raw m_Value is
                ' still exposed as m_ValueToUse. For every other source, m_ValueToUse keeps its
                ' previous converted value.
                If m_ParameterSource = ParameterSourceType.JSON Then
                    m_ValueToUse = m_Value
                End If
            End If

            errorIndex = 4
            ' From here on m_Quality is the settled quality, after default substitution and any
            ' downgrade during conversion. Every consumer below reads it rather than the Quality
            ' argument.
            m_Quality = Quality
            If Quality Then
                If UseGuid Then
                    Try
                        ' When the update came from an OPC UA write, the stored write-complete
                        ' callback is told the outcome, with status 0 for a good update. The cast
                        ' and the call are wrapped in an empty Catch, so a callback that fails
                        ' cannot turn a good update into the exception path.
                        If locOPCUAWriteData.okToUse Then
                            DirectCast(locOPCUAWriteData.transaction.Callback, WriteCompleteEventHandler) _
                                        .Invoke _
                                        (locOPCUAWriteData.operationHandle,
                                         locOPCUAWriteData.transaction.CallbackData,
                                         CType(0UI, NormeTra.UaBase.StatusCode),
                                         False)
                        End If
                    Catch
                    End Try
                End If

                ' Passes this write's result code to SetWriteTagsResult: 0 here, 13 in the bad
                ' branch and 10 in the exception path, together with writeTagsGuid and
                ' writeTagsIndex.
                Call SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 0)

                If UpdateWriteCount Then
                    ' Only updates that ask for it adjust the write quality here. The exception
                    ' path below calls UpdateWriteQuality(False) whether or not UpdateWriteCount
                    ' was set.
                    Call UpdateWriteQuality(True)
                End If

            Else
                ' A bad quality reports &H80000000 to the same callback. This differs from the
                ' &H80020000 used when an exception escapes the main block.
                If UseGuid Then
                    Try
                        If locOPCUAWriteData.okToUse Then
                            DirectCast(locOPCUAWriteData.transaction.Callback, WriteCompleteEventHandler) _
                                        .Invoke _
                                        (locOPCUAWriteData.operationHandle,
                                         locOPCUAWriteData.transaction.CallbackData,
                                         CType(&H80000000UI, NormeTra.UaBase.StatusCode),
                                         False)
                        End If
                    Catch
                    End Try
                End If

                Call SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 13)

                If UpdateWriteCount Then
                    Call UpdateWriteQuality(False)
                End If
            End If

            'set the OPC quality if not from the OPC server
            If (m_ParameterSource = ParameterSourceType.OPCItem) = False And (m_ParameterSource = ParameterSourceType.UDPClientTag) = False Then
                ' m_OPCQuality is derived from m_Quality for every source except OPC items and UDP
                ' client tags, which keep whatever m_OPCQuality was set elsewhere. The value
                ' chosen here, 192 or 0, is passed with the client-tag updates below.
                If m_Quality Then
                    m_OPCQuality = 192
                Else
                    m_OPCQuality = 0
                End If
            End If

            errorIndex = 5
            ' CheckTargetWrite runs after the quality is settled and before any chart, log or
            ' client data is produced.
            CheckTargetWrite(True)

            'set the value in the chart data queue
            errorIndex = 6
            ' chartValue stays Nothing unless the reading is good and the parameter is a trend
            ' point, so bad samples reach the trend path with no value.
            Dim chartValue As Object
            chartValue = Nothing
            If m_Quality Then
                If m_IsTrendPoint Then
                    If m_DataType = DataTypeTypes.LogicalDiscrete Then
                        ' Booleans are charted as 1 and 0, so the trend always receives a number
                        ' for them.
                        If CBool(m_ValueToUse) Then
                            chartValue = 1
                        Else
                            chartValue = 0
                        End If
                    Else
                        Try
                            chartValue = Convert.ToDouble(m_ValueToUse)
                        Catch ex As Exception
                            chartValue = m_ValueToUse
                        End Try
                    End If
                End If
            End If

            errorIndex = 7
            ' Alarm-acknowledge parameters act on edges of their boolean value, not on its level.
            ' A rising edge, or True on the first good sample, acknowledges. A falling edge, or
            ' False on the first good sample, can release. Repeated True or repeated False samples
            ' do nothing.
            If m_ParameterAlarm IsNot Nothing Then
                errorIndex = 8
                If m_ParameterAlarm.m_EnableAlarmAck Then
                    errorIndex = 9
                    Try
                        If m_Quality Then
                            If Convert.ToBoolean(m_ValueToUse) = True And ((m_PreviousBoolValue = False) Or (m_PreviousBoolValueSet = False)) Then
                                ' The prefix is matched regardless of letter case and removed by
                                ' length: 12 characters for ACKALARMIDS: and 14 for
                                ' UNACKALARMIDS:. For example, AckAlarmIDs:5,7 passes 5,7 to
                                ' AckAlarmIDs. A setting with neither prefix is passed whole to
                                ' AckAlarms.
                                If m_ParameterAlarm.m_AlarmAckGroups.ToUpper.StartsWith("ACKALARMIDS:") Then
                                    Call FENREVELAlarms.AckAlarmIDs(m_ParameterAlarm.m_AlarmAckGroups.Remove(0, 12))
                                ElseIf m_ParameterAlarm.m_AlarmAckGroups.ToUpper.StartsWith("UNACKALARMIDS:") Then
                                    Call FENREVELAlarms.UnAckAlarmIDs(m_ParameterAlarm.m_AlarmAckGroups.Remove(0, 14))
                                Else
                                    Call FENREVELAlarms.AckAlarms(m_ParameterAlarm.m_AlarmAckGroups)
                                End If
                            End If
                            ' On a falling edge, only the two ID-list forms have an action; a
                            ' setting without either prefix needs nothing when the value returns
                            ' to False.
                            If Convert.ToBoolean(m_ValueToUse) = False And ((m_PreviousBoolValue = True) Or (m_PreviousBoolValueSet = False)) Then
                                If m_ParameterAlarm.m_AlarmAckGroups.ToUpper.StartsWith("ACKALARMIDS:") Then
                                    Call FENREVELAlarms.RemoveAckAlarmIDs(m_ParameterAlarm.m_AlarmAckGroups.Remove(0, 12))
                                End If
                                If m_ParameterAlarm.m_AlarmAckGroups.ToUpper.StartsWith("UNACKALARMIDS:") Then
                                    Call FENREVELAlarms.AckNotKeepAlarmIDs(m_ParameterAlarm.m_AlarmAckGroups.Remove(0, 14))
                                End If
                            End If
                            ' The edge state is updated only for good samples, so a bad sample
                            ' between two True readings does not create a new rising edge. If the
                            ' value cannot be read as a boolean, the empty Catch below leaves the
                            ' state unchanged.
                            m_PreviousBoolValue = Convert.ToBoolean(m_ValueToUse)
                            m_PreviousBoolValueSet = True
                        End If
                    Catch
                    End Try
                End If
            End If

            errorIndex = 10
            If m_IsTrendPoint Then
                errorIndex = 11
                ' Trend samples from OPC and calculation sources are queued as ClassTagData, one
                ' queue per source. Every other source updates the trend directly with the same
                ' tag path, value, time and quality.
                If fromType = UpdateValueTypes.FromOPC Then
                    'get the tag data
                    Dim tagData As ClassTagData
                    tagData = New ClassTagData(m_FullTagPathWithParameter, chartValue, m_Quality, CurrentTimeValue)
                    OPCSource_chartDataQueue.Enqueue(tagData)
                ElseIf fromType = UpdateValueTypes.FromCalc Then
                    'get the tag data
                    Dim tagData As ClassTagData
                    tagData = New ClassTagData(m_FullTagPathWithParameter, chartValue, m_Quality, CurrentTimeValue)
                    CalcSource_chartDataQueue.Enqueue(tagData)
                Else
                    Call FENREVELTrends.UpdateTrendData(m_FullTagPathWithParameter, chartValue, CurrentTimeValue, m_Quality)
                End If
            End If

            errorIndex = 12
            ' Logging uses the same routing as trending but logs the converted value itself rather
            ' than the chart form, and Nothing for a bad sample. It runs for every parameter,
            ' trend point or not, whenever LogHostDataExists is set.
            If LogHostDataExists Then
                Dim logValue As Object
                logValue = Nothing
                If m_Quality Then
                    logValue = m_ValueToUse
                End If
                If fromType = UpdateValueTypes.FromOPC Then
                    'get the tag data
                    Dim tagData As ClassLogDataSource
                    tagData = New ClassLogDataSource(m_FullTagPathWithParameter, logValue, m_Quality, CurrentTimeValue)
                    OPCSource_logDataQueue.Enqueue(tagData)
                ElseIf fromType = UpdateValueTypes.FromCalc Then
                    'get the tag data
                    Dim tagData As ClassLogDataSource
                    tagData = New ClassLogDataSource(m_FullTagPathWithParameter, logValue, m_Quality, CurrentTimeValue)
                    CalcSource_logDataQueue.Enqueue(tagData)
                Else
                    Call FENREVELDataLog.UpdateLogData(m_FullTagPathWithParameter, logValue, CurrentTimeValue, m_Quality)
                End If
            End If

            'update the client tag
            errorIndex = 13
            ' Client-tag posting also routes by source. The OPC queue is filled under a SyncLock
            ' on the queue object. The calculation queue is filled and then
            ' CalcSource_clientTagsDataQueueHasItems is raised. Other sources post directly, and
            ' all three carry m_OPCQuality as derived above.
            If CheckForNeedsPosting(m_ParameterType) Then
                errorIndex = 14
                If fromType = UpdateValueTypes.FromOPC Then
                    errorIndex = 141
                    Dim clientTagData As New ClassClientTagDataSource(m_FullTagPathWithParameter, m_ValueToUse, m_Quality, CurrentTimeValue, m_OPCQuality)
                    errorIndex = 142
                    SyncLock OPCSource_clientTagsDataQueue
                        OPCSource_clientTagsDataQueue.Enqueue(clientTagData)
                    End SyncLock
                ElseIf fromType = UpdateValueTypes.FromCalc Then
                    errorIndex = 143
                    Dim clientTagData As New ClassClientTagDataSource(m_FullTagPathWithParameter, m_ValueToUse, m_Quality, CurrentTimeValue, m_OPCQuality)
                    errorIndex = 144
                    CalcSource_clientTagsDataQueue.Enqueue(clientTagData)
                    CalcSource_clientTagsDataQueueHasItems = True
                Else
                    errorIndex = 145
                    Call FENREVELClientTags.UpdateClientTagData(m_FullTagPathWithParameter, m_ValueToUse, CurrentTimeValue, m_Quality, m_OPCQuality)
                End If
                errorIndex = 146
            End If

            If isValueParam Then
                ' UpdateNVQT is called only when its quality flag changes or has never been sent.
                ' Outside runtime the flag is always True. In runtime it follows m_Quality, so a
                ' good-to-bad change sends False once and further bad samples send nothing.
                If ((m_Quality = True) Or (FENREVELRuntime.m_InRuntime = False)) <> m_LastNVQTQuality OrElse m_LastNVQTSet = False Then
                    Call FENREVELTags.UpdateNVQT(m_FullTagPath, m_ShortTagName, m_Quality = True Or FENREVELRuntime.m_InRuntime = False, m_GroupNames)
                    m_LastNVQTSet = True
                    m_LastNVQTQuality = (m_Quality = True Or FENREVELRuntime.m_InRuntime = False)
                End If
            End If

            ' Each registered JSON client item names a client tag under m_FullTagPath. Dropping
            ' its first five characters gives the path that ExtractJSONValue looks up in the JSON
            ' text. A sub-item is bad when the parent is bad or the lookup returns Nothing, and it
            ' is stamped with m_LastTimeStamp, which equals CurrentTimeValue.
            If m_JSON_Set Then
                If m_JSONClientItemsHashSet IsNot Nothing Then
                    For Each item As String In m_JSONClientItemsHashSet
                        'get the value
                        Dim subItem As String
                        subItem = item.Remove(0, 5)
                        Dim subItemValue As Object
                        Dim subItemQuality As Boolean
                        subItemQuality = m_Quality
                        If m_Quality Then
                            'get the value in the JSON
                            If subItem <> "" Then
                                subItemValue = ExtractJSONValue(CStr(m_ValueToUse), subItem)
                            End If
                            If subItemValue Is Nothing Then
                                subItemQuality = False
                            End If
                        End If
                        'write the value
                        Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & "." & item, subItemValue, m_LastTimeStamp, subItemQuality, m_OPCQuality)
                    Next
                End If
            End If

            ' Reset parameters act as pulses. A True boolean value schedules a write of False back
            ' to the same tag path and parameter; a False value schedules nothing. For example, a
            ' tag Line1 with parameter Value is reset through the path Line1.Value. Any failure to
            ' read the value as a boolean is swallowed.
            If m_ResetValue Then
                errorIndex = 15
                If m_DataType = DataTypeTypes.LogicalDiscrete Then
                    Try
                        If Convert.ToBoolean(m_ValueToUse) Then
                            ' A positive delay hands the write to AddResetDelayWrite with
                            ' m_ResetTimeDelay. A delay of zero or less writes False straight away
                            ' through FENREVELWriteTagValues.
                            If m_ResetTimeDelay > 0 Then
                                Call AddResetDelayWrite(m_FullTagPath & "." & m_ParameterType, m_ResetTimeDelay)
                            Else
                                Call FENREVELWriteTagValues.AddWriteValue(m_FullTagPath & "." & m_ParameterType, False)
                            End If
                        End If
                    Catch
                    End Try
                End If
            End If

            errorIndex = 16
            ' Updates flagged as alarm status points skip the parent tag's alarm and time-on
            ' processing entirely.
            If AlarmStatusPoint = False Then
                errorIndex = 17
                ' Alarm limits are evaluated on the parent tag with this update's time stamp, and
                ' only when the parent has an alarm limit.
                If Me.m_ParentTag IsNot Nothing Then
                    'process the alarm
                    If Me.m_ParentTag.HasAnAlarmLimit Then
                        errorIndex = 18
                        Call Me.m_ParentTag.ProcessAlarms(CurrentTimeValue, "", False)
                    End If
                    'update the time on and count
                    If Me.m_ParameterTimeOnAndCount IsNot Nothing Then
                        errorIndex = 19
                        ' Time-on counting is driven only by the parameter named Value. A bad
                        ' sample counts as off, and a value that cannot be read as a boolean is
                        ' ignored by the empty Catch.
                        If Me.m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable And m_ParameterType = "Value" Then
                            Try
                                Dim timeOnValue As Boolean
                                timeOnValue = Convert.ToBoolean(m_ValueToUse)
                                If m_Quality = False Then
                                    timeOnValue = False
                                End If
                                Call Me.m_ParentTag.SetValueTimeOnPoint(timeOnValue)
                            Catch
                            End Try
                        End If
                    End If
                End If
            End If

            'write the retain value back to the driver
            If m_Quality AndAlso fromType = UpdateValueTypes.FromRetainFile AndAlso m_ParameterSource = ParameterSourceType.Modbus Then
                ' Restoring from the retain file pushes a good Modbus value back to its driver.
                ' The dictionary check and the write both happen while holding the lock on
                ' m_DriverInterfaces, so code taking the same lock cannot remove the interface in
                ' between.
                SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                    If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(m_DriverInterface) Then
                        ' The stored interface is cast to ClassDriverInterface to read its Modbus
                        ' type. Only slaves receive the retained value, written with m_Value and
                        ' the restored time stamp.
                        If DirectCast(DriverInterfaceManager.Instance.m_DriverInterfaces(m_DriverInterface), ClassDriverInterface).ModbusType = ModbusTypes.Slave Then
                            'set the value
                            Call WriteDriverInterfaceValue(m_Value, m_LastTimeStamp, m_Quality, False, False, New ClassOPCUAWriteData(), False, 0, "", True)
                        End If
                    End If
                End SyncLock
            End If
            ' Marks a complete pass through every stage; errorIndex is only written to the log
            ' when an exception occurs.
            errorIndex = 20

        Catch ex As Exception

            ' Exception path: the caller still gets an outcome. An OPC UA write receives status
            ' &H80020000, the write-tags result is code 10, and the write quality is set to False.
            ' m_Quality and the consumers above stay as the stages before the failure left them.
            If UseGuid Then
                Try
                    If locOPCUAWriteData.okToUse Then
                        DirectCast(locOPCUAWriteData.transaction.Callback, WriteCompleteEventHandler) _
                                    .Invoke _
                                    (locOPCUAWriteData.operationHandle,
                                     locOPCUAWriteData.transaction.CallbackData,
                                     CType(&H80020000UI, NormeTra.UaBase.StatusCode),
                                     False)
                    End If
                Catch
                End Try
            End If
            Call SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 10)
            Call UpdateWriteQuality(False)
            If FENREVELLogs.m_LogErrors Then
                Try
                    ' The tag path and errorIndex identify the failing parameter and stage. If
                    ' this call throws, the second call retries without the tag path, and an
                    ' exception from that second call leaves this Sub.
                    LogError("ClassParameter: UpdateValue: Main Exception: Tag: " & m_FullTagPathWithParameter & " ErrorIndex: " & errorIndex.ToString & " Exception: " & ex.Message)
                Catch ex1 As Exception
                    LogError("ClassParameter: UpdateValue: Main Exception: ErrorIndex: " & errorIndex.ToString & " Exception: " & ex.Message)
                End Try
            End If
        End Try

    End Sub

End Class
