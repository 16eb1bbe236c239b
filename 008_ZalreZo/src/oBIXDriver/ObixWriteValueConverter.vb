' Turns a value the engine writes into the val text of an oBIX value object whose kind comes from
' the target object, the shape. Convert first rejects a shape of no value kind and a missing
' value. For a JSON tag it unwraps the JSON text, and it maps through the tag's own enumeration.
' It then hands the value to exactly one To method, chosen by the shape's kind. Each outcome is an
' ObixWriteValue: Ready with the kind and text, Failed with result Failure or OutOfRange, or
' RangeNeeded when an enum's range must be read first. ToEnum is the only instance method, because
' it finds ranges through the ObixValueConverter built on the shared range cache.
Imports System.Globalization
Imports System.Numerics
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ZalreZo.ClassOASProperties
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ''' <summary>
    ''' Turns a value the engine writes into the val of an oBIX value object of the kind the
    ''' server's object (the shape) has - the way back of <see cref="ObixValueConverter"/>. An enum
    ''' takes a name of its range, or the name at an ordinal of it; a tag's own enumeration turns
    ''' numbers into names and names into numbers. The shape's min and max bound numbers (and the
    ''' length of a str), and a value outside them fails with result 12, out of range.
    ''' </summary>
    Friend NotInheritable Class ObixWriteValueConverter

        ''' <summary>The write result of a value outside the bounds of its object.</summary>
        Friend Const OutOfRange As Integer = 12

        ''' <summary>
        ''' 2 to the power 63, held exactly as a Double. Long.MaxValue converted to Double rounds up
        ''' to this value, so ToInt rejects with &gt;= here and &lt; its negative. That keeps New
        ''' BigInteger from getting a value Long can't hold, while still letting -2^63,
        ''' Long.MinValue, through.
        ''' </summary>
        Private Const TwoTo63 As Double = 9223372036854775808.0

        ''' <summary>
        ''' FFFFFFF writes only the significant fraction digits, so half a second is written as .5
        ''' and a whole second has no fraction. zzz writes the offset as +hh:mm or -hh:mm. This is
        ''' the same pattern ObixAlarmRecordTag uses for rendered times.
        ''' </summary>
        Private Const AbstimeFormat As String = "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz"

        ' Finds enum ranges the way reads do, from the same cache.
        Private ReadOnly m_Read As ObixValueConverter

        ''' <summary>
        ''' The reading converter is built once here on the given cache, so writes resolve enum
        ''' ranges exactly as reads do. A Nothing cache throws.
        ''' </summary>
        Friend Sub New(ranges As ObixRangeCache)
            ArgumentNullException.ThrowIfNull(ranges, NameOf(ranges))
            m_Read = New ObixValueConverter(ranges)
        End Sub

        ''' <summary>The text of an oBIX abstime: an xs:dateTime with its offset.</summary>
        Friend Shared Function AbstimeText(time As DateTimeOffset) As String
            ' Invariant culture keeps the date and time separators fixed whatever the process
            ' culture is.
            Return time.ToString(AbstimeFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Turns a value for the object <paramref name="shape"/>.</summary>
        ''' <param name="value">The value written.</param>
        ''' <param name="dataType">The tag's data type; a JSON tag writes JSON text.</param>
        ''' <param name="shape">The value object the value is written to, or one of the kind wanted.</param>
        ''' <param name="root">The root of the shape's document, where an internal range is looked for.</param>
        ''' <param name="baseUri">The base the shape's range resolves against.</param>
        ''' <param name="localEnum">The tag's own enumeration, or Nothing.</param>
        ''' <returns>The value to send, or why it can't be sent, or the range to read first.</returns>
        Friend Function Convert(value As Object, dataType As DataType, shape As ObixObject, root As ObixObject, baseUri As Uri, localEnum As ObixLocalEnum) As ObixWriteValue
            ' The kind comes from the shape, not from the value, so the same value can be sent as
            ' a bool, an int or a str depending on the target. Kinds that IsValueKind rejects fail
            ' before the value is even looked at.
            ArgumentNullException.ThrowIfNull(shape, NameOf(shape))
            Dim kind As ObixKind = shape.Kind
            If Not ObixValueConverter.IsValueKind(kind) Then Return ObixWriteValue.Failed("a " & ObixKinds.ToName(kind) & " takes no value")
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ObixWriteValue.Failed("there is no value to write")

            ' Only a JSON tag holding a String is unwrapped. For example, the text 12 becomes a
            ' number, the text "abc" in quotes becomes abc, and plain abc is not JSON and stays as
            ' written. JSON null fails here. An object or array fails with the problem FromJson
            ' set.
            If dataType = DataType.JSON AndAlso TypeOf value Is String Then
                Dim problem As String = Nothing
                value = FromJson(CStr(value), problem)
                If problem IsNot Nothing Then Return ObixWriteValue.Failed(problem)
                If value Is Nothing Then Return ObixWriteValue.Failed("the JSON value is null")
            End If

            ' The tag's own enumeration only applies to enum, str, int and real shapes. Other
            ' kinds get the value unchanged.
            If localEnum IsNot Nothing Then
                Dim number As Double
                ' For names Off and On with no index, writing 1 to an enum or str shape sends On.
                ' Numeric text such as "1" also counts as a number here, since TryNumber parses
                ' strings. A number with no name fails with OutOfRange.
                If (kind = ObixKind.Enum OrElse kind = ObixKind.Str) AndAlso TryNumber(value, number) Then
                    Dim name As String = Nothing
                    If Not localEnum.TryName(number, name) Then Return ObixWriteValue.Failed(OutOfRange, "the value " & Shown(value) & " is not in the tag's enumeration")
                    value = name
                ElseIf (kind = ObixKind.Int OrElse kind = ObixKind.Real) AndAlso TypeOf value Is String AndAlso Not TryNumber(value, number) Then
                    Dim code As Long
                    If Not localEnum.TryNumber(CStr(value), code) Then Return ObixWriteValue.Failed(OutOfRange, "the value " & Shown(value) & " is not in the tag's enumeration")
                    value = code
                End If
            End If

            ' Every value kind other than those listed here falls to ToUri.
            Select Case kind
                Case ObixKind.Bool : Return ToBool(value)
                Case ObixKind.Int : Return ToInt(value, shape)
                Case ObixKind.Real : Return ToReal(value, shape)
                Case ObixKind.Str : Return ToStr(value, shape)
                Case ObixKind.Enum : Return ToEnum(value, shape, root, baseUri)
                Case ObixKind.Abstime : Return ToAbstime(value)
                Case ObixKind.Reltime : Return ToReltime(value)
                Case ObixKind.Date : Return ToDate(value)
                Case ObixKind.Time : Return ToTime(value)
                Case Else : Return ToUri(value)
            End Select
        End Function

#Region "Kinds"

        ''' <summary>
        ''' ParseBool is tried first, then Boolean.TryParse, so the oBIX spellings win. After that,
        ''' any number, including numeric text, is true when not zero: -2 gives true and 0.0 gives
        ''' false. NaN gives no truth value and ends in a mismatch.
        ''' </summary>
        Private Shared Function ToBool(value As Object) As ObixWriteValue
            Dim flag As Boolean? = Nothing
            If TypeOf value Is Boolean Then
                flag = CBool(value)
            ElseIf TypeOf value Is String Then
                Dim text As String = CStr(value).Trim()
                flag = ObixObject.ParseBool(text)
                Dim parsed As Boolean
                If Not flag.HasValue AndAlso Boolean.TryParse(text, parsed) Then flag = parsed
            End If
            Dim number As Double
            If Not flag.HasValue AndAlso TryNumber(value, number) AndAlso Not Double.IsNaN(number) Then flag = (number <> 0)
            If Not flag.HasValue Then Return Mismatch(value, ObixKind.Bool)
            Return ObixWriteValue.Ready(ObixKind.Bool, If(flag.Value, "true", "false"))
        End Function

        ''' <summary>
        ''' Integer types go through invariant text into BigInteger, so a UInt64 above Long.MaxValue
        ''' reaches the range check rather than overflowing. A string is first tried as an exact
        ''' int, and only then as a real.
        ''' </summary>
        Private Shared Function ToInt(value As Object, shape As ObixObject) As ObixWriteValue
            Dim whole As BigInteger
            If TypeOf value Is Boolean Then
                whole = If(CBool(value), BigInteger.One, BigInteger.Zero)
            ElseIf TypeOf value Is BigInteger Then
                whole = CType(value, BigInteger)
            ElseIf IsInteger(value) Then
                whole = BigInteger.Parse(System.Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
            Else
                Dim text As String = If(TypeOf value Is String, CStr(value), Nothing)
                Dim exact As Long? = ObixObject.ParseInt(text)
                If exact.HasValue Then
                    whole = exact.Value
                Else
                    Dim number As Double
                    If Not TryNumber(value, number) OrElse Not Double.IsFinite(number) Then Return Mismatch(value, ObixKind.Int)
                    ' Halves round away from zero, as reads round a real for an integer tag.
                    Dim rounded As Double = Math.Round(number, MidpointRounding.AwayFromZero)
                    If rounded < -TwoTo63 OrElse rounded >= TwoTo63 Then Return ObixWriteValue.Failed(OutOfRange, "the value " & Shown(value) & " is beyond the range of an int")
                    whole = New BigInteger(rounded)
                End If
            End If
            ' This catches both a BigInteger input and a large UInt64. For example,
            ' UInt64.MaxValue fails here with OutOfRange.
            If whole < Long.MinValue OrElse whole > Long.MaxValue Then Return ObixWriteValue.Failed(OutOfRange, "the value " & Shown(value) & " is beyond the range of an int")
            Dim n As Long = CLng(whole)
            ' A min or max that ParseInt gives no value for is not checked. Both bounds are
            ' inclusive: with min 0, writing -1 fails and writing 0 is sent.
            Dim min As Long? = ObixObject.ParseInt(shape.Min)
            Dim max As Long? = ObixObject.ParseInt(shape.Max)
            If min.HasValue AndAlso n < min.Value Then Return Below(n.ToString(CultureInfo.InvariantCulture), shape.Min)
            If max.HasValue AndAlso n > max.Value Then Return Above(n.ToString(CultureInfo.InvariantCulture), shape.Max)
            Return ObixWriteValue.Ready(ObixKind.Int, n.ToString(CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' Decimal and integer inputs keep their own exact text for the val, while bounds compare
        ''' the Double. So Decimal 0.1 is sent as 0.1, and a large UInt64 keeps all its digits.
        ''' Other values go through TryNumber and RealText.
        ''' </summary>
        Private Shared Function ToReal(value As Object, shape As ObixObject) As ObixWriteValue
            Dim number As Double
            Dim text As String
            If TypeOf value Is Boolean Then
                number = If(CBool(value), 1, 0)
                text = If(CBool(value), "1", "0")
            ElseIf TypeOf value Is Decimal Then
                number = CDbl(CDec(value))
                text = CDec(value).ToString(CultureInfo.InvariantCulture)
            ElseIf IsInteger(value) OrElse TypeOf value Is BigInteger Then
                number = System.Convert.ToDouble(value, CultureInfo.InvariantCulture)
                text = System.Convert.ToString(value, CultureInfo.InvariantCulture)
            Else
                If Not TryNumber(value, number) Then Return Mismatch(value, ObixKind.Real)
                text = RealText(number)
            End If
            Dim min As Double? = ObixObject.ParseReal(shape.Min)
            Dim max As Double? = ObixObject.ParseReal(shape.Max)
            ' Since any comparison with NaN is false, a NaN passes both bounds and is sent as NaN.
            If min.HasValue AndAlso number < min.Value Then Return Below(text, shape.Min)
            If max.HasValue AndAlso number > max.Value Then Return Above(text, shape.Max)
            Return ObixWriteValue.Ready(ObixKind.Real, text)
        End Function

        ''' <summary>
        ''' Length is String.Length, counted in UTF-16 code units. For example, with max 8 the
        ''' 11-character text temperature fails with OutOfRange. Non-string values are first turned
        ''' into text by TextOf.
        ''' </summary>
        Private Shared Function ToStr(value As Object, shape As ObixObject) As ObixWriteValue
            Dim text As String = TextOf(value)
            ' A str's min and max bound its length.
            Dim min As Long? = ObixObject.ParseInt(shape.Min)
            Dim max As Long? = ObixObject.ParseInt(shape.Max)
            If min.HasValue AndAlso text.Length < min.Value Then Return ObixWriteValue.Failed(OutOfRange, "the text is shorter than the " & shape.Min & " characters the str needs")
            If max.HasValue AndAlso text.Length > max.Value Then Return ObixWriteValue.Failed(OutOfRange, "the text is longer than the " & shape.Max & " characters the str takes")
            Return ObixWriteValue.Ready(ObixKind.Str, text)
        End Function

        Private Function ToEnum(value As Object, shape As ObixObject, root As ObixObject, baseUri As Uri) As ObixWriteValue
            Dim number As Double
            ' Strings are always treated as names, even 2, and any other numeric value is treated
            ' as an ordinal. A Boolean is neither, so it becomes the name true or false.
            Dim ordinal As Boolean = Not (TypeOf value Is String) AndAlso TryNumber(value, number)
            ' Without a range no member list exists to check against, so any name is sent as
            ' written. An ordinal, though, fails with the default Failure result.
            If String.IsNullOrEmpty(shape.Range) Then
                If ordinal Then Return ObixWriteValue.Failed("the enum has no range, so the number " & Shown(value) & " names none of its members")
                Return ObixWriteValue.Ready(ObixKind.Enum, TextOf(value))
            End If

            Dim range As ObixObject = Nothing
            ' When root is Nothing the shape itself is searched for an internal range. A failure
            ' that carries NeedsRange becomes RangeNeeded, so the caller can read that range and
            ' convert again. Any other failure keeps the reason FindRange gave.
            Dim failure As ObixValue = m_Read.FindRange(shape, If(root, shape), baseUri, range)
            If failure IsNot Nothing Then
                If failure.NeedsRange IsNot Nothing Then Return ObixWriteValue.RangeNeeded(failure.NeedsRange)
                Return ObixWriteValue.Failed(failure.Reason)
            End If

            Dim items As IReadOnlyList(Of ObixObject) = range.Children
            If ordinal Then
                ' The ordinal is the zero-based position among the range's children, as reads give it.
                If number <> Math.Floor(number) OrElse number < 0 OrElse number >= items.Count Then
                    Return ObixWriteValue.Failed(OutOfRange, "the range " & shape.Range & " has no member at " & Shown(value))
                End If
                Return ObixWriteValue.Ready(ObixKind.Enum, items(CInt(number)).Name)
            End If
            Dim name As String = TextOf(value)
            ' Names match ordinally and case-sensitively, so A does not match a. The first
            ' matching child is enough.
            For Each item As ObixObject In items
                If String.Equals(item.Name, name, StringComparison.Ordinal) Then Return ObixWriteValue.Ready(ObixKind.Enum, name)
            Next
            Return ObixWriteValue.Failed(OutOfRange, "the name " & name & " is not in the range " & shape.Range)
        End Function

        ''' <summary>
        ''' A Local or Utc Date keeps the offset its kind implies. Strings are parsed exactly as
        ''' ObixAlarmRecord.ReadTime parses abstime text, so a written text reads back as the same
        ''' moment. Any other type is a mismatch.
        ''' </summary>
        Private Shared Function ToAbstime(value As Object) As ObixWriteValue
            Dim moment As DateTimeOffset
            If TypeOf value Is DateTimeOffset Then
                moment = CType(value, DateTimeOffset)
            ElseIf TypeOf value Is Date Then
                Dim time As Date = CDate(value)
                ' An unspecified time is taken as UTC, as reads take a time without an offset.
                moment = If(time.Kind = DateTimeKind.Unspecified, New DateTimeOffset(time, TimeSpan.Zero), New DateTimeOffset(time))
            ElseIf Not (TypeOf value Is String AndAlso DateTimeOffset.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, moment)) Then
                Return Mismatch(value, ObixKind.Abstime)
            End If
            Return ObixWriteValue.Ready(ObixKind.Abstime, AbstimeText(moment))
        End Function

        Private Shared Function ToReltime(value As Object) As ObixWriteValue
            Dim span As TimeSpan
            If TypeOf value Is TimeSpan Then
                span = CType(value, TimeSpan)
            Else
                Dim parsed As Boolean = False
                If TypeOf value Is String Then
                    Try
                        ' XmlConvert reads xs:duration text such as PT1M30S. Bad text or overflow
                        ' is caught here, so the number fallback below still gets a chance.
                        span = XmlConvert.ToTimeSpan(CStr(value).Trim())
                        parsed = True
                    Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                    End Try
                End If
                If Not parsed Then
                    ' A number is a count of seconds, as reads give a reltime to a numeric tag.
                    Dim seconds As Double
                    If Not TryNumber(value, seconds) OrElse Not Double.IsFinite(seconds) OrElse
                       Math.Abs(seconds) >= TimeSpan.MaxValue.TotalSeconds Then Return Mismatch(value, ObixKind.Reltime)
                    span = TimeSpan.FromSeconds(seconds)
                End If
            End If
            Return ObixWriteValue.Ready(ObixKind.Reltime, XmlConvert.ToString(span))
        End Function

        ''' <summary>
        ''' The date is taken as the value's own clock date, with no time-zone conversion. A
        ''' DateTimeOffset uses the date at its own offset, and any time of day is dropped.
        ''' </summary>
        Private Shared Function ToDate(value As Object) As ObixWriteValue
            Dim day As Date
            If TypeOf value Is Date Then
                day = CDate(value)
            ElseIf TypeOf value Is DateTimeOffset Then
                day = CType(value, DateTimeOffset).DateTime
            ElseIf Not (TypeOf value Is String AndAlso Date.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None, day)) Then
                Return Mismatch(value, ObixKind.Date)
            End If
            Return ObixWriteValue.Ready(ObixKind.Date, day.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' A TimeSpan or parsed text may be negative or a day or longer. For example, 1.02:00
        ''' parses as one day and two hours and is then refused with OutOfRange.
        ''' </summary>
        Private Shared Function ToTime(value As Object) As ObixWriteValue
            Dim clock As TimeSpan
            If TypeOf value Is Date Then
                clock = CDate(value).TimeOfDay
            ElseIf TypeOf value Is DateTimeOffset Then
                clock = CType(value, DateTimeOffset).TimeOfDay
            ElseIf TypeOf value Is TimeSpan Then
                clock = CType(value, TimeSpan)
            ElseIf Not (TypeOf value Is String AndAlso TimeSpan.TryParse(CStr(value), CultureInfo.InvariantCulture, clock)) Then
                Return Mismatch(value, ObixKind.Time)
            End If
            If clock < TimeSpan.Zero OrElse clock >= TimeSpan.FromDays(1) Then Return ObixWriteValue.Failed(OutOfRange, "the time " & Shown(value) & " is not a time of day")
            ' Adding the clock to Date.MinValue allows a clock-style format. For example, 08:15:00
            ' is written as 08:15:00 and 08:15:00.25 as 08:15:00.25.
            Return ObixWriteValue.Ready(ObixKind.Time, Date.MinValue.Add(clock).ToString("HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture).TrimEnd("."c))
        End Function

        ''' <summary>
        ''' The text is sent as given, not resolved against any base. Text that
        ''' IsWellFormedUriString rejects, such as one with a space, is a mismatch.
        ''' </summary>
        Private Shared Function ToUri(value As Object) As ObixWriteValue
            Dim text As String = TextOf(value)
            If Not Uri.IsWellFormedUriString(text, UriKind.RelativeOrAbsolute) Then Return Mismatch(value, ObixKind.Uri)
            Return ObixWriteValue.Ready(ObixKind.Uri, text)
        End Function

#End Region

#Region "Helpers"

        ''' <summary>The value a JSON text stands for: a string, a number or a truth value.</summary>
        Private Shared Function FromJson(text As String, ByRef problem As String) As Object
            ' Only a reader error counts as not JSON, and in that case the text is returned with
            ' problem left as Nothing.
            Dim token As JToken
            Try
                token = JToken.Parse(text)
            Catch ex As JsonReaderException
                ' Text that is no JSON is written as it stands.
                Return text
            End Try
            Select Case token.Type
                Case JTokenType.Object, JTokenType.Array
                    problem = "a JSON " & token.Type.ToString().ToLowerInvariant() & " can't be written to an oBIX value"
                    Return Nothing
                ' Null comes back without a problem, and Convert reports it as a null JSON value.
                Case JTokenType.Null, JTokenType.Undefined
                    Return Nothing
                Case Else
                    ' A JValue's Value is the primitive Newtonsoft read. For example, an integer
                    ' too large for Long arrives as a BigInteger, which ToInt and TryNumber
                    ' accept.
                    Return CType(token, JValue).Value
            End Select
        End Function

        ''' <summary>
        ''' Decimal, Double, Single and BigInteger are excluded here, so ToInt and ToReal handle
        ''' them on their own branches.
        ''' </summary>
        Private Shared Function IsInteger(value As Object) As Boolean
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16,
                     TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>The value as a number: numeric types as they are, a numeric text as oBIX reads
        ''' one; a truth value or other text is no number.</summary>
        Private Shared Function TryNumber(value As Object, ByRef number As Double) As Boolean
            number = 0
            ' A Boolean is never a number here, so true never turns into 1 by accident. ToBool,
            ' ToInt and ToReal check Boolean before they call this.
            If value Is Nothing OrElse TypeOf value Is Boolean Then Return False
            If TypeOf value Is BigInteger Then
                ' A BigInteger beyond Double's precision is rounded to the nearest Double.
                number = CDbl(CType(value, BigInteger))
                Return True
            End If
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    number = System.Convert.ToDouble(value, CultureInfo.InvariantCulture)
                    Return True
                ' Numeric text is parsed with oBIX's real syntax, so it may yield NaN or an
                ' infinity. Callers that need a finite number check for it themselves.
                Case TypeCode.String
                    Dim parsed As Double? = ObixObject.ParseReal(CStr(value))
                    If Not parsed.HasValue Then Return False
                    number = parsed.Value
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>The oBIX text of a real: INF, -INF and NaN for the values that are no number.</summary>
        Private Shared Function RealText(number As Double) As String
            If Double.IsNaN(number) Then Return "NaN"
            If Double.IsPositiveInfinity(number) Then Return "INF"
            If Double.IsNegativeInfinity(number) Then Return "-INF"
            ' R writes the shortest text that parses back to the same Double, for example 0.1 as
            ' 0.1.
            Return number.ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The value as text, numbers and times in the invariant oBIX forms.</summary>
        Private Shared Function TextOf(value As Object) As String
            ' The order of checks matters. Boolean gives lowercase true or false rather than True
            ' or False. Double and Single use the oBIX spellings of the special values. Dates take
            ' the abstime form, with an unspecified Date read as UTC as in ToAbstime. Everything
            ' else, such as Decimal 1.50, uses invariant Convert.ToString text.
            If TypeOf value Is String Then Return CStr(value)
            If TypeOf value Is Boolean Then Return If(CBool(value), "true", "false")
            If TypeOf value Is Double OrElse TypeOf value Is Single Then Return RealText(System.Convert.ToDouble(value, CultureInfo.InvariantCulture))
            If TypeOf value Is DateTimeOffset Then Return AbstimeText(CType(value, DateTimeOffset))
            If TypeOf value Is Date Then
                Dim time As Date = CDate(value)
                Return AbstimeText(If(time.Kind = DateTimeKind.Unspecified, New DateTimeOffset(time, TimeSpan.Zero), New DateTimeOffset(time)))
            End If
            Return System.Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Shown(value As Object) As String
            Return "'" & TextOf(value) & "'"
        End Function

        ''' <summary>
        ''' A mismatch carries the default Failure result, not OutOfRange, because the value has no
        ''' form of the wanted kind at all.
        ''' </summary>
        Private Shared Function Mismatch(value As Object, kind As ObixKind) As ObixWriteValue
            Return ObixWriteValue.Failed("the value " & Shown(value) & " does not convert to an oBIX " & ObixKinds.ToName(kind))
        End Function

        ''' <summary>
        ''' Below and Above both use OutOfRange. Their text is the value as it would have been sent,
        ''' and the bound as the shape wrote it.
        ''' </summary>
        Private Shared Function Below(text As String, min As String) As ObixWriteValue
            Return ObixWriteValue.Failed(OutOfRange, "the value " & text & " is below the minimum " & min)
        End Function

        Private Shared Function Above(text As String, max As String) As ObixWriteValue
            Return ObixWriteValue.Failed(OutOfRange, "the value " & text & " is above the maximum " & max)
        End Function

#End Region

    End Class

End Namespace
