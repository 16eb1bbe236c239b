' Converts one oBIX object read from a server into the requested DataType, returning an ObixValue
' that is good, bad, a mismatch, or a request for an enum range. Convert rejects alarm-record tags
' and err objects, picks the value object (the addressed primitive or its named child), answers
' Status, Display and Units from facets, and otherwise passes the value on to ConvertValue.
' ConvertValue branches on the object's kind into FromText, FromLong, FromDouble or FromOrdinal,
' which fit the value to the target type or report a mismatch. Enum ordinals need a range, found
' in the same document or in the shared ObixRangeCache.
Imports ZalreZo.oBIXCore
Imports ZalreZo.ClassOASProperties
Imports Newtonsoft.Json

Namespace oBIXDriver
    ''' <summary>Turns the parsed value objects from the server to the data type the FENREVEL user asked for.</summary>
    Friend NotInheritable Class ObixValueConverter
        ''' <summary>
        ''' 2^63 and 2^64 are exact as Double, so testing a rounded Double with &gt;= against them
        ''' rejects every value that would overflow Long or ULong; Long.MaxValue and ULong.MaxValue
        ''' are not exact as Double and round up to these same values.
        ''' </summary>
        Private Const TwoTo63 As Double = 9223372036854775808.0
        Private Const TwoTo64 As Double = 18446744073709551616.0

        ''' <summary>
        ''' Ranges read from other addresses, keyed by absolute Uri; FindRange treats a key that is
        ''' present but holds Nothing as a range that could not be read.
        ''' </summary>
        Private ReadOnly _ranges As ObixRangeCache

        Friend Sub New(ranges As ObixRangeCache)
            If ranges Is Nothing Then Throw New ArgumentNullException("ranges")
            _ranges = ranges
        End Sub

        ''' <summary>Gets one value as the data type the FENREVEL user wants, from the addressed object and its document.</summary>
        Friend Function Convert(addressed As ObixObject, documentRoot As ObixObject, baseUri As Uri, field As oBIXTagFields, valueChild As String, dataType As DataType) As ObixValue
            If addressed Is Nothing Then Throw New ArgumentNullException("addressed")
            ' This check runs before the err check, so an AlarmRecord tag gives this reason even
            ' when the server answered with an err.
            If field = oBIXTagFields.AlarmRecord Then Return ObixValue.Bad("an AlarmRecord tag is fed from the alarm records, not read")
            If addressed.Kind = ObixKind.Err Then Return ObixValue.Bad(ErrText(addressed))

            ' An err child is returned as the value object so its own text reaches the caller
            ' instead of a "no value" message.
            Dim valueObject As ObixObject = FindValueObject(addressed, valueChild)
            If valueObject IsNot Nothing AndAlso valueObject.Kind = ObixKind.Err Then
                Return ObixValue.Bad(ErrText(valueObject))
            End If

            ' These three fields are answered before any value object is required, so they work on
            ' objects with no value at all; Status defaults to ok and Display to empty text.
            Select Case field
                Case oBIXTagFields.Status
                    Return FromText(If(Facet(valueObject, addressed, Function(o) o.Status), "ok"), dataType)
                Case oBIXTagFields.Display
                    Return FromText(If(Facet(valueObject, addressed, Function(o) o.Display), ""), dataType)
                Case oBIXTagFields.Units
                    ' A unit such as obix:units/celsius gives celsius; no unit on either object
                    ' gives empty text.
                    Return FromText(LastSegment(Facet(valueObject, addressed, Function(o) o.Unit)), dataType)
            End Select

            ' With no value object, the message tells a null addressed object apart from one whose
            ' valueChild was unset or did not name a primitive child.
            If valueObject Is Nothing Then
                If addressed.IsNull Then Return ObixValue.Bad(Describe(addressed) & " is null")
                Dim childClause As String = If(String.IsNullOrEmpty(valueChild), "no value child is set", "it has no value child named " & valueChild)
                Return ObixValue.Bad(Describe(addressed) & " is not a value primitive and " & childClause)
            End If

            ' Both cases are Bad rather than Mismatch: the server gave no value, as opposed to a
            ' value of the wrong shape.
            If valueObject.IsNull Then Return ObixValue.Bad("the value is null")
            If valueObject.Val Is Nothing Then Return ObixValue.Bad("the " & KindName(valueObject) & " has no val")
            If IsArray(dataType) Then Return ObixValue.Mismatch("array data types are not supported")

            ' Without a document root, internal "#" range hrefs are searched for under the
            ' addressed object.
            Dim sample As ObixValue = ConvertValue(valueObject, If(documentRoot, addressed), baseUri, dataType)
            ' Any result that is not good returns unchanged, so a failed conversion outranks the
            ' status.
            If Not sample.Good Then Return sample

            ' A converted value still turns bad when its status is exactly fault, down or
            ' disabled; the converted value stays in the sample and only Good and Reason change.
            ' Any other status, or none, leaves it good.
            Dim status As String = If(Facet(valueObject, addressed, Function(o) o.Status), "")
            If status = "fault" OrElse status = "down" OrElse status = "disabled" Then
                sample.Good = False
                sample.Reason = "the status is " & status
            End If

            Return sample
        End Function

        ''' <summary>
        ''' Ten kinds count as value primitives; any other kind, err included, is not one.
        ''' </summary>
        Friend Shared Function IsValueKind(kind As ObixKind) As Boolean
            Select Case kind
                Case ObixKind.Bool, ObixKind.Int, ObixKind.Real, ObixKind.Str, ObixKind.Enum,
                     ObixKind.Abstime, ObixKind.Reltime, ObixKind.Uri, ObixKind.Date, ObixKind.Time
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Returns the addressed object if it is a primitive, else the child named valueChild if
        ''' that child is a primitive or an err, else Nothing.
        ''' </summary>
        Friend Shared Function FindValueObject(addressed As ObixObject, valueChild As String) As ObixObject
            If IsValueKind(addressed.Kind) Then Return addressed
            If String.IsNullOrEmpty(valueChild) Then Return Nothing

            Dim value As ObixObject = addressed.Child(valueChild)
            If value Is Nothing Then Return Nothing
            If IsValueKind(value.Kind) OrElse value.Kind = ObixKind.Err Then Return value
            Return Nothing
        End Function

        ''' <summary>
        ''' The value object is read first and the addressed object is the fallback; empty text
        ''' counts as absent, so the result is non-empty or Nothing. Example: a real with no status
        ''' inside an object whose status is alarm gives alarm.
        ''' </summary>
        Private Shared Function Facet(valueObject As ObixObject, addressed As ObixObject, read As Func(Of ObixObject, String)) As String
            If valueObject IsNot Nothing Then
                Dim onValue As String = read(valueObject)
                If Not String.IsNullOrEmpty(onValue) Then Return onValue
            End If

            Dim onAddressed As String = read(addressed)
            Return If(String.IsNullOrEmpty(onAddressed), Nothing, onAddressed)
        End Function

        ''' <summary>
        ''' Trailing slashes are dropped first, so units/ gives units; a unit with no / or : is
        ''' returned whole, because LastIndexOfAny gives -1 and Substring(0) keeps everything.
        ''' </summary>
        Friend Shared Function LastSegment(unit As String) As String
            If String.IsNullOrEmpty(unit) Then Return ""
            Dim trimmed As String = unit.TrimEnd("/"c)
            Return trimmed.Substring(trimmed.LastIndexOfAny({"/"c, ":"c}) + 1)
        End Function

        ''' <summary>
        ''' Each branch parses val by kind and turns a failed parse into a Mismatch that names the
        ''' kind and quotes the text.
        ''' </summary>
        Private Function ConvertValue(obj As ObixObject, root As ObixObject, baseUri As Uri, type As DataType) As ObixValue
            Select Case obj.Kind
                Case ObixKind.Bool
                    Dim b As Boolean? = obj.BoolValue
                    If Not b.HasValue Then Return MismatchOf(obj, type)
                    Select Case type
                        ' Numeric targets take 1 for true and 0 for false through FromLong, so
                        ' true as Byte gives 1.
                        Case DataType.Boolean, DataType.Object : Return ObixValue.Ok(b.Value)
                        Case DataType.String, DataType.JSON : Return ObixValue.Ok(If(b.Value, "true", "false"))
                    End Select
                    Return FromLong(If(b.Value, 1L, 0L), type, obj)

                Case ObixKind.Int
                    Dim n As Long? = obj.IntValue
                    If Not n.HasValue Then Return MismatchOf(obj, type)
                    Return FromLong(n.Value, type, obj)

                Case ObixKind.Real
                    Dim r As Double? = obj.RealValue
                    If Not r.HasValue Then Return MismatchOf(obj, type)
                    ' String keeps the server's own text, so 21.50 stays 21.50 rather than being
                    ' reformatted from the parsed Double as 21.5.
                    If type = DataType.String Then Return ObixValue.Ok(obj.Val)
                    Return FromDouble(r.Value, type, obj)

                Case ObixKind.Str
                    ' Text is parsed as a bool, an integer or a real when a number or Boolean is
                    ' wanted.
                    Return FromText(obj.Val, type)

                Case ObixKind.Enum
                    ' Text types get the enum's name; every other type needs its ordinal, the
                    ' position of that name in the enum's range.
                    If IsText(type) Then Return TextAs(obj.Val, type)
                    Return FromOrdinal(obj, root, baseUri, type)

                Case ObixKind.Abstime
                    ' String and JSON get the text; Object gets a UTC DateTime, with a time that
                    ' has no offset taken as UTC; numeric and Boolean types are mismatches.
                    If IsText(type) AndAlso type <> DataType.Object Then Return TextAs(obj.Val, type)
                    If type <> DataType.Object Then Return MismatchOf(obj, type)
                    Dim moment As DateTimeOffset
                    If Not DateTimeOffset.TryParse(obj.Val, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal, moment) Then Return MismatchOf(obj, type)
                    Return ObixValue.Ok(moment.UtcDateTime)

                Case ObixKind.Reltime
                    ' A duration is read as xs:duration and passed on as total seconds, so PT1M30S
                    ' becomes 90; Object gets those seconds as a Double, and Boolean is refused
                    ' even though the number would convert.
                    If IsText(type) AndAlso type <> DataType.Object Then Return TextAs(obj.Val, type)
                    If type = DataType.Boolean Then Return MismatchOf(obj, type)
                    Dim seconds As Double
                    Try
                        seconds = System.Xml.XmlConvert.ToTimeSpan(obj.Val).TotalSeconds
                    Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                        Return MismatchOf(obj, type)
                    End Try
                    Return FromDouble(seconds, type, obj)

                Case Else
                    ' The remaining primitives, uri, date and time, convert only to text types.
                    If IsText(type) Then Return TextAs(obj.Val, type)
                    Return MismatchOf(obj, type)

            End Select
        End Function

        ''' <summary>
        ''' The ordinal is the zero-based index of the first range child whose name equals val
        ''' exactly, case included; for example, on in a range with children off, on gives 1.
        ''' </summary>
        Private Function FromOrdinal(obj As ObixObject, root As ObixObject, baseUri As Uri, type As DataType) As ObixValue
            ' With no range attribute no ordinal can exist, so this is a Mismatch, not Bad.
            If String.IsNullOrEmpty(obj.Range) Then
                Return ObixValue.Mismatch("the enum " & obj.Val & " has no range, so it has no ordinal for the data type " & TypeName(type))
            End If

            Dim range As ObixObject = Nothing
            ' FindRange returns Nothing on success and fills range through ByRef; any result it
            ' does return, RangeNeeded included, goes straight up to the caller.
            Dim failure As ObixValue = FindRange(obj, root, baseUri, range)
            If failure IsNot Nothing Then Return failure

            Dim items As IReadOnlyList(Of ObixObject) = range.Children
            For i As Integer = 0 To items.Count - 1
                If String.Equals(items(i).Name, obj.Val, StringComparison.Ordinal) Then
                    Return FromLong(i, type, obj)
                End If
            Next

            Return ObixValue.Mismatch("the enum " & obj.Val & " is not in its range " & obj.Range)
        End Function

        ''' <summary>Find the range of an enum object, whether it is linked by a bare URI or an internal href, or a failure.</summary>
        Friend Function FindRange(obj As ObixObject, root As ObixObject, baseUri As Uri, ByRef range As ObixObject) As ObixValue
            ' A range starting with # names an object in the same document; the match is on exact
            ' href text, without resolving against the base.
            If obj.Range.StartsWith("#", StringComparison.Ordinal) Then
                range = FindByHref(root, obj.Range)
                Return If(range Is Nothing, ObixValue.Bad("the enum's range " & obj.Range & " is not in its document"), Nothing)
            End If

            ' Any other range is resolved against the document base; no base, or a failed
            ' resolution, makes it Bad.
            Dim absolute As Uri = If(baseUri Is Nothing, Nothing, ObixHrefs.Resolve(baseUri, obj.Range))
            If absolute Is Nothing Then Return ObixValue.Bad("the enum's range " & obj.Range & " is not a URI")
            ' A cache miss returns RangeNeeded with the absolute address instead of reading the
            ' range here; a cached Nothing is reported as Bad.
            If Not _ranges.TryGet(absolute, range) Then Return ObixValue.RangeNeeded(absolute)
            Return If(range Is Nothing, ObixValue.Bad("the enum's range " & absolute.AbsoluteUri & " could not be read"), Nothing)
        End Function

        ''' <summary>
        ''' Preorder depth-first search on an explicit stack, so document depth does not grow the
        ''' call stack; children are pushed in reverse so they pop in document order and the first
        ''' match in that order wins.
        ''' </summary>
        Private Shared Function FindByHref(root As ObixObject, href As String) As ObixObject
            Dim pending As New Stack(Of ObixObject)()
            pending.Push(root)
            Do While pending.Count > 0
                Dim current As ObixObject = pending.Pop()
                If String.Equals(current.Href, href, StringComparison.Ordinal) Then Return current
                For i As Integer = current.Children.Count - 1 To 0 Step -1
                    pending.Push(current.Children(i))
                Next
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' Integers are tried before reals, so 42 keeps full Long precision through FromLong while
        ''' 42.7 goes through FromDouble and is rounded; the original text is passed on so mismatch
        ''' messages quote what the server sent.
        ''' </summary>
        Private Shared Function FromText(text As String, type As DataType) As ObixValue
            If IsText(type) Then Return TextAs(text, type)
            If IsArray(type) Then Return ObixValue.Mismatch("array data types are not supported")

            If type = DataType.Boolean Then
                Dim asBoolean As Boolean? = ObixObject.ParseBool(text)
                If asBoolean.HasValue Then Return ObixValue.Ok(asBoolean.Value)
            End If
            Dim asLong As Long? = ObixObject.ParseInt(text)
            If asLong.HasValue Then Return FromLong(asLong.Value, type, Nothing, text)
            Dim asReal As Double? = ObixObject.ParseReal(text)
            If asReal.HasValue Then Return FromDouble(asReal.Value, type, Nothing, text)
            Return ObixValue.Mismatch("the text '" & text & "' does not convert to the data type " & TypeName(type))
        End Function

        ''' <summary>
        ''' Object counts as text here, so branches that want a typed Object, such as abstime and
        ''' reltime, must test for it first.
        ''' </summary>
        Private Shared Function IsText(type As DataType) As Boolean
            Return type = DataType.String OrElse type = DataType.JSON OrElse type = DataType.Object
        End Function

        ''' <summary>
        ''' For JSON the text becomes a quoted, escaped string literal, so abc becomes "abc"; String
        ''' and Object get the text unchanged.
        ''' </summary>
        Private Shared Function TextAs(text As String, type As DataType) As ObixValue
            If type = DataType.JSON Then Return ObixValue.Ok(JsonConvert.ToString(text))
            Return ObixValue.Ok(text)
        End Function

        Friend Shared Function IsArray(type As DataType) As Boolean
            Select Case type
                Case DataType.Array_x_Double_x_Float, DataType.Array_x_Single_x_Float, DataType.Array_x_Integer, DataType.Array_x_Byte, DataType.Array_x_Boolean, DataType.Array_x_String
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Floating, Boolean, Object and text targets always succeed; integer targets go through
        ''' FitLong, so 300 as Short gives 300 but 300 as Byte is a mismatch.
        ''' </summary>
        Private Shared Function FromLong(n As Long, type As DataType, obj As ObixObject, Optional text As String = Nothing) As ObixValue
            Select Case type
                Case DataType.Double_x_Float : Return ObixValue.Ok(CDbl(n))
                Case DataType.Single_x_Float : Return ObixValue.Ok(CSng(n))
                Case DataType.Boolean : Return ObixValue.Ok(n <> 0)
                Case DataType.Object : Return ObixValue.Ok(n)
                Case DataType.String, DataType.JSON : Return ObixValue.Ok(n.ToString(Globalization.CultureInfo.InvariantCulture))
            End Select
            Dim fitted As Object = FitLong(n, type)
            If fitted Is Nothing Then Return MismatchOf(obj, type, If(text, n.ToString(Globalization.CultureInfo.InvariantCulture)))
            Return ObixValue.Ok(fitted)
        End Function

        Private Shared Function FromDouble(d As Double, type As DataType, obj As ObixObject, Optional text As String = Nothing) As ObixValue
            ' The text a mismatch message quotes: the caller's text, else the object's val, else
            ' the number in round-trip form.
            Dim shown As String = If(text, If(obj Is Nothing, d.ToString("R", Globalization.CultureInfo.InvariantCulture), obj.Val))

            Select Case type
                Case DataType.Double_x_Float, DataType.Object : Return ObixValue.Ok(d)
                ' Only finite values beyond Single's range are refused; NaN and the infinities
                ' convert to their Single counterparts.
                Case DataType.Single_x_Float : Return If(Double.IsFinite(d) AndAlso Math.Abs(d) > Single.MaxValue, MismatchOf(obj, type, shown), ObixValue.Ok(CSng(d)))
                ' NaN has no truth value; any other value, infinities included, is true when
                ' non-zero.
                Case DataType.Boolean : Return If(Double.IsNaN(d), MismatchOf(obj, type, shown), ObixValue.Ok(d <> 0))
                Case DataType.String : Return ObixValue.Ok(shown)
                ' JSON has no literal for NaN or infinity, so those are mismatches; finite values
                ' use round-trip text, so the number reads back unchanged.
                Case DataType.JSON : Return If(Double.IsFinite(d), ObixValue.Ok(d.ToString("R", Globalization.CultureInfo.InvariantCulture)), MismatchOf(obj, type, shown))
            End Select

            If Not Double.IsFinite(d) Then Return MismatchOf(obj, type, shown)

            ' Halves round away from zero, so 2.5 gives 3 and -2.5 gives -3, where the default
            ' banker's rounding would give 2 and -2.
            Dim whole As Double = Math.Round(d, MidpointRounding.AwayFromZero)

            ' ULong is checked on its own because its range goes past Long's maximum; negatives
            ' and 2^64 itself are refused.
            If type = DataType.Unsigned_x_Long_x_Integer Then
                If whole < 0 OrElse whole >= TwoTo64 Then Return MismatchOf(obj, type, shown)
                Return ObixValue.Ok(CULng(whole))
            End If

            ' These bounds keep CLng from overflowing, allowing -2^63 but not 2^63; FitLong then
            ' narrows the value, so 70000.4 rounds to 70000, which fits Integer but not Short.
            If whole < -TwoTo63 OrElse whole >= TwoTo63 Then Return MismatchOf(obj, type, shown)
            Dim fitted As Object = FitLong(CLng(whole), type)
            If fitted Is Nothing Then Return MismatchOf(obj, type, shown)
            Return ObixValue.Ok(fitted)
        End Function

        ''' <summary>
        ''' Fits a whole number to the integer type wanted, whether it lies within the range of that type, or is Nothing
        ''' </summary>
        Private Shared Function FitLong(n As Long, type As DataType) As Object
            ' Each narrower type is range-checked before its conversion, so the conversions never
            ' throw; Long passes unchanged, and every type not listed, floating types included,
            ' gives Nothing.
            Select Case type
                Case DataType.SByte
                    If n < SByte.MinValue OrElse n > SByte.MaxValue Then Return Nothing
                    Return CSByte(n)
                Case DataType.Byte
                    If n < Byte.MinValue OrElse n > Byte.MaxValue Then Return Nothing
                    Return CByte(n)
                Case DataType.Short_x_Integer
                    If n < Short.MinValue OrElse n > Short.MaxValue Then Return Nothing
                    Return CShort(n)
                Case DataType.Unsigned_x_Short_x_Integer
                    If n < UShort.MinValue OrElse n > UShort.MaxValue Then Return Nothing
                    Return CUShort(n)
                Case DataType.Integer
                    If n < Int32.MinValue OrElse n > Int32.MaxValue Then Return Nothing
                    Return CInt(n)
                Case DataType.Unsigned_x_Integer
                    If n < UInt32.MinValue OrElse n > UInt32.MaxValue Then Return Nothing
                    Return CUInt(n)
                Case DataType.Long_x_Integer
                    Return n
                Case DataType.Unsigned_x_Long_x_Integer
                    ' A Long never exceeds ULong's range, so only the sign needs checking.
                    If n < 0 Then Return Nothing
                    Return CULng(n)
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' With no object the message says "the text"; the shown text is quoted when given, else
        ''' the object's val.
        ''' </summary>
        Private Shared Function MismatchOf(obj As ObixObject, type As DataType, Optional shown As String = Nothing) As ObixValue
            Dim kindText As String = If(obj Is Nothing, "the text", "the " & KindName(obj))
            Return ObixValue.Mismatch(kindText & " '" & If(shown, obj?.Val) & "' does not convert to the data type " & TypeName(type))
        End Function

        ''' <summary>
        ''' Enum names use _x_ for a space, so Unsigned_x_Long_x_Integer reads as Unsigned Long
        ''' Integer.
        ''' </summary>
        Private Shared Function TypeName(type As DataType) As String
            Return type.ToString().Replace("_x_", " ")
        End Function

        Private Shared Function KindName(obj As ObixObject) As String
            Return ObixKinds.ToName(obj.Kind)
        End Function

        ''' <summary>
        ''' An href is preferred over a name, so the message points at an address whenever the
        ''' object has one.
        ''' </summary>
        Private Shared Function Describe(obj As ObixObject) As String
            Dim text As String = "the " & KindName(obj)
            If Not String.IsNullOrEmpty(obj.Href) Then Return text & " at " & obj.Href
            If Not String.IsNullOrEmpty(obj.Name) Then Return text & " named " & obj.Name
            Return text
        End Function

        ''' <summary>
        ''' The err's Is entries and its display text are appended only when present, so a bare err
        ''' gives just the fixed sentence.
        ''' </summary>
        Private Shared Function ErrText(err As ObixObject) As String
            Dim text As String = "the server returned an err"
            If err.Is.Count > 0 Then text &= ", " & String.Join(" ", err.Is)
            If Not String.IsNullOrEmpty(err.Display) Then text &= ": " & err.Display
            Return text
        End Function
    End Class
End Namespace
