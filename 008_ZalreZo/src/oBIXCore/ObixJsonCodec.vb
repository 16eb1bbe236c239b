Imports System.Text
Imports System.Text.Json
Imports System.Text.Encodings.Web
Imports System.Text.RegularExpressions
Imports System.Text.Unicode

Namespace oBIXCore

    'The JSON encoding of oBIX 1.1 (§6.3). Each object is a JSON object holding its
    'members as name/value pairs, with "obix" naming the kind and a nested object's kind
    'carried on that object's "obix" member. A contract-bearing scalar's value sits under
    '"val". The list names - "is", "of", "in", "out", "ts" - hold a single
    'space-separated string. The codec reads with JsonDocument / JsonElement and writes
    'with Utf8JsonWriter.
    Public NotInheritable Class ObixJsonCodec : Implements IObixCodec

        '''<summary>The IANA media type for the JSON encoding.</summary>
        Public Const JsonMediaType As String = "application/json"

        'Text output is indented. The encoder admits every Unicode range, so non-ASCII
        'text is written as it is rather than as \uXXXX escapes.
        Private Shared ReadOnly WriterOptions As New JsonWriterOptions With {
            .Indented = True,
            .Encoder = JavaScriptEncoder.Create(UnicodeRanges.All)
        }

        'What the space-separated list names are split on.
        Private Shared ReadOnly Separators As Char() =
            New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}

        'A strict JSON number per RFC 8259 — no leading zeros, an optional sign, a
        'mandatory integer part, an optional fraction and an optional exponent. A scalar's
        'Val matching this is copied as it is as a bare JSON number; a Val that parses but
        'does not match is written through WriteNumberValue.
        Private Shared ReadOnly JsonNumber As New Regex(
            "^-?(0|[1-9][0-9]*)(\.[0-9]+)?([eE][+-]?[0-9]+)?$",
            RegexOptions.CultureInvariant)

        Public ReadOnly Property Encoding As ObixEncoding Implements IObixCodec.Encoding
            Get
                Return ObixEncoding.Json
            End Get
        End Property

        Public ReadOnly Property MediaType As String Implements IObixCodec.MediaType
            Get
                Return JsonMediaType
            End Get
        End Property

        Public Function Decode(text As String, Optional limits As ObixReadLimits = Nothing) As ObixDocument Implements IObixCodec.Decode
            ArgumentNullException.ThrowIfNull(text)
            limits = If(limits, ObixReadLimits.Default)
            ' The limits are checked on the text before its UTF-8 copy is made.
            limits.CheckText(text)

            Return Read(System.Text.Encoding.UTF8.GetBytes(text), limits)
        End Function

        Public Function Decode(body As IO.Stream, Optional limits As ObixReadLimits = Nothing) As ObixDocument Implements IObixCodec.Decode
            ArgumentNullException.ThrowIfNull(body)
            limits = If(limits, ObixReadLimits.Default)
            ' The copy below reads through the guarded stream, not body, so whatever the guard
            ' enforces applies while buffering.
            Dim guarded As IO.Stream = limits.Guard(body)

            Using buffer As New IO.MemoryStream()
                guarded.CopyTo(buffer)
                ' The whole body is held in memory, because JsonDocument parses from a single
                ' block.
                Return Read(buffer.ToArray(), limits)
            End Using
        End Function

        Public Function Encode(root As ObixObject, version As ObixVersion) As String Implements IObixCodec.Encode
            Using bytes As New IO.MemoryStream()
                Encode(root, version, bytes)
                ' GetBuffer can be longer than the data written, so only Length bytes are decoded.
                ' Without the count, unused buffer bytes would appear in the text.
                Return System.Text.Encoding.UTF8.GetString(bytes.GetBuffer(), 0, CInt(bytes.Length))
            End Using
        End Function

        Public Sub Encode(root As ObixObject, version As ObixVersion,
                          body As IO.Stream) Implements IObixCodec.Encode
            ArgumentNullException.ThrowIfNull(root)
            ArgumentNullException.ThrowIfNull(body)

            ' A V1_0 request is rejected here rather than written in an encoding that version
            ' lacks.
            If version <> ObixVersion.V1_1 Then
                Throw New ArgumentException("JSON is a 1.1 encoding only.", NameOf(version))
            End If

            ' Disposing the writer flushes it into body. The string form of Encode reads the
            ' stream only after that flush.
            Using writer As New Utf8JsonWriter(body, WriterOptions)
                WriteObject(writer, root)
            End Using
        End Sub

        '''<summary>Validates and parses the bytes of a JSON document under the configured
        '''limits, returning the root object. Parse and decode failures become
        '''ObixFormatException; a nesting-depth breach is converted to its specific
        '''<see cref="ObixReadLimits.TooDeep"/>.</summary>
        Private Shared Function Read(utf8 As Byte(), limits As ObixReadLimits) As ObixDocument
            'A byte order mark, if present, is not part of the document.
            Dim start As Integer = If(utf8.Length >= 3 AndAlso utf8(0) = &HEF AndAlso
                utf8(1) = &HBB AndAlso utf8(2) = &HBF, 3, 0)
            ' With a BOM, the slice starts at byte 3; otherwise it covers the whole array.
            Dim data As New ReadOnlyMemory(Of Byte)(utf8, start, utf8.Length - start)

            'JsonDocument rejects nesting beyond MaxDepth. Each nested oBIX object is a JSON
            'object inside its parent's "children" array, so the depth is doubled. A parse
            'failure on a document nested past that depth is converted to TooDeep below.
            Dim depth As Integer = JsonDepthFor(limits)

            Try
                Using document As JsonDocument = JsonDocument.Parse(data,
                        New JsonDocumentOptions With {.MaxDepth = depth})
                    ' JsonElements are invalid once the document is disposed, so the whole tree
                    ' must be built inside this Using.
                    Return New ObixDocument(ReadObjects(document.RootElement, limits),
                        Nothing, ObixEncoding.Json)
                End Using
            Catch e As JsonException
                ' The raw bytes are rescanned only after a parse failure. A document nested past
                ' the limit reports TooDeep even if it is also malformed elsewhere.
                If NestingOf(utf8, start) > depth Then
                    Throw limits.TooDeep()
                End If
                Throw New ObixFormatException(ObixFormatError.Malformed, e.Message)
            Catch e As InvalidOperationException
                ' Any InvalidOperationException raised while reading is reported as a malformed
                ' document, like a parse error.
                Throw New ObixFormatException(ObixFormatError.Malformed, e.Message)
            End Try
        End Function

        'The JsonDocument depth setting for an oBIX depth limit — doubled to account for
        'the parent/child token nesting, clamped to Integer.MaxValue.
        Private Shared Function JsonDepthFor(limits As ObixReadLimits) As Integer
            ' For example, a MaxDepth of 32 gives 65. The Long arithmetic keeps a MaxDepth near
            ' Integer.MaxValue from overflowing before the clamp.
            Return CInt(Math.Min(Integer.MaxValue, 2L * limits.MaxDepth + 1))
        End Function

        'The deepest JSON nesting in the document, scanning the raw bytes while skipping
        'string contents — so a bracket character inside a string, or inside an escaped
        'double-quote sequence, is not mistaken for nesting.
        Private Shared Function NestingOf(utf8 As Byte(), start As Integer) As Integer
            Dim depth As Integer = 0
            Dim deepest As Integer = 0
            Dim inString As Boolean = False

            Const DQuote As Byte = 34
            Const Backslash As Byte = 92
            Const LBrace As Byte = 123
            Const RBrace As Byte = 125
            Const LBracket As Byte = 91
            Const RBracket As Byte = 93

            Dim i As Integer = start
            While i < utf8.Length
                Dim code As Byte = utf8(i)
                If inString Then
                    If code = Backslash Then
                        ' This skips the escaped byte, so \" does not end the string. Multi-byte
                        ' UTF-8 bytes are all 0x80 or above and never match these ASCII codes.
                        i += 1
                    ElseIf code = DQuote Then
                        inString = False
                    End If
                ElseIf code = DQuote Then
                    inString = True
                ElseIf code = LBrace OrElse code = LBracket Then
                    depth += 1
                    If depth > deepest Then deepest = depth
                ElseIf code = RBrace OrElse code = RBracket Then
                    ' A stray closer can drive depth below zero; only the maximum reached is
                    ' returned.
                    depth -= 1
                End If
                i += 1
            End While

            ' Braces and brackets both count, matching how JsonDocument measures MaxDepth.
            Return deepest
        End Function

        '''<summary>Reads every object of the document. The tree of an object and the
        '''objects nested beneath it are built iteratively, so nesting depth is bounded by
        '''the configured limit rather than by .NET's recursion limit.</summary>
        Private Shared Function ReadObjects(root As JsonElement,
                                            limits As ObixReadLimits) As ObixObject
            Dim stack As New Stack(Of Frame)()
            ' The root is pushed without a check and counts as depth 1.
            stack.Push(ReadMembers(root))

            Do
                Dim frame As Frame = stack.Peek()
                If frame.Index < frame.Items.Length Then
                    Dim item As JsonElement = frame.Items(frame.Index)
                    ' Frame is a class, so advancing Index through Peek's reference updates the
                    ' stacked entry.
                    frame.Index += 1
                    ' Count is the current depth. With MaxDepth 3, root, child and grandchild are
                    ' read, and a great-grandchild throws.
                    If stack.Count + 1 > limits.MaxDepth Then Throw limits.TooDeep()
                    stack.Push(ReadMembers(item))
                    Continue Do
                End If

                stack.Pop()
                ' A frame is popped only after all its items are read, so every child is built and
                ' added before its parent's Build runs, in document order.
                Dim built As ObixObject = frame.Builder.Build()
                If stack.Count = 0 Then Return built
                stack.Peek().Builder.Children.Add(built)
            Loop
        End Function

        '''<summary>Reads one object's members from its JSON object — scalar members set
        '''the corresponding property, list members their list, and "children" the nested
        '''elements. The nested elements are returned, not read; the caller reads them in
        '''order and adds each built child to this object.</summary>
        Private Shared Function ReadMembers(element As JsonElement) As Frame
            If element.ValueKind <> JsonValueKind.Object Then
                Throw New ObixFormatException(ObixFormatError.Malformed,
                    "An oBIX object must be a JSON object.")
            End If

            'An object declares its kind with its "obix" member, or failing that its "tag"
            'member. An object with neither is rejected as an object without a kind.
            Dim kind As String = Nothing
            ' If both "obix" and "tag" are present, "obix" wins. For a repeated member name, the
            ' last scalar wins, while repeated list members append.
            Dim rootKind As String = Nothing
            Dim builder As New ObixObjectBuilder(ObixKind.Obj)
            Dim frame As New Frame With {.Builder = builder, .Items = Array.Empty(Of JsonElement)()}

            For Each member As JsonProperty In element.EnumerateObject()
                Dim value As JsonElement = member.Value

                Select Case member.Name
                    Case "obix" : rootKind = KindText(value)
                    Case "tag" : kind = KindText(value)
                    Case "name" : builder.Name = Scalar(member)
                    Case "href" : builder.Href = Scalar(member)
                    Case "rid" : builder.Rid = Scalar(member)
                    Case "is" : ReadList(member, builder.Is)
                    Case "of" : ReadList(member, builder.Of)
                    Case "in" : ReadList(member, builder.In)
                    Case "out" : ReadList(member, builder.Out)
                    Case "ts" : ReadList(member, builder.Ts)
                    Case "val" : builder.Val = Scalar(member)
                    ' A JSON null or an unparseable value leaves the flag false.
                    Case "null" : builder.IsNull = ObixObject.ParseBool(Scalar(member)).GetValueOrDefault()
                    Case "display" : builder.Display = Scalar(member)
                    Case "displayName" : builder.DisplayName = Scalar(member)
                    Case "icon" : builder.Icon = Scalar(member)
                    Case "min" : builder.Min = Scalar(member)
                    Case "max" : builder.Max = Scalar(member)
                    Case "precision"
                        Dim precision As Integer
                        ' A value that is not a plain integer, such as "3.0", is ignored and
                        ' leaves Precision unset.
                        If Integer.TryParse(Scalar(member), Globalization.NumberStyles.Integer,
                                Globalization.CultureInfo.InvariantCulture, precision) Then
                            builder.Precision = precision
                        End If
                    Case "range" : builder.Range = Scalar(member)
                    Case "status" : builder.Status = Scalar(member)
                    Case "tz" : builder.Tz = Scalar(member)
                    Case "unit" : builder.Unit = Scalar(member)
                    ' An unparseable value leaves Writable unset rather than false.
                    Case "writable" : builder.Writable = ObixObject.ParseBool(Scalar(member))
                    Case "children"
                        Select Case value.ValueKind
                            Case JsonValueKind.Array
                                ' Children are only collected here; ReadObjects reads them so that
                                ' depth stays checked.
                                frame.Items = value.EnumerateArray().ToArray()
                            Case JsonValueKind.Null
                                'A null children array is an empty one.
                            Case Else
                                Throw Malformed(member, "an array")
                        End Select
                End Select
            Next member

            Dim declared As String = If(rootKind, kind)
            ' A non-string kind yields "", which is not Nothing. It passes this check, fails
            ' TryParse below, and also blocks a valid "tag".
            If declared Is Nothing Then
                Throw New ObixFormatException(ObixFormatError.Kind,
                    "An object has no ""obix"" member naming its kind.")
            End If
            Dim entity As ObixKind
            If Not ObixKinds.TryParse(declared, entity) Then
                Throw New ObixFormatException(ObixFormatError.Kind,
                    String.Format("""{0}"" is not an oBIX kind.", declared))
            End If
            builder.Kind = entity

            Return frame
        End Function

        'The text of the object-type member — only a string names a kind; anything else
        'yields an empty name, which names no kind.
        Private Shared Function KindText(value As JsonElement) As String
            If value.ValueKind <> JsonValueKind.String Then Return ""
            Return value.GetString()
        End Function

        'Reads the text of a scalar member — a JSON string is the token as-is; a number
        'is its raw text; a boolean its literal; a null member has no text.
        Private Shared Function Scalar(member As JsonProperty) As String
            Dim value As JsonElement = member.Value
            Select Case value.ValueKind
                Case JsonValueKind.String : Return value.GetString()
                ' The raw text keeps the number as written, so 1.50 stays "1.50" and 1e3 stays
                ' "1e3".
                Case JsonValueKind.Number : Return value.GetRawText()
                Case JsonValueKind.True : Return "true"
                Case JsonValueKind.False : Return "false"
                Case JsonValueKind.Null : Return Nothing
                Case Else
                    ' Objects and arrays are not scalars.
                    Throw Malformed(member, "a string, number or boolean")
            End Select
        End Function

        'Reads a space-separated list member — a JSON string is split on whitespace. An
        'array's string items are each split the same way. Anything else is malformed.
        Private Shared Sub ReadList(member As JsonProperty, list As List(Of String))
            Dim value As JsonElement = member.Value
            Select Case value.ValueKind
                Case JsonValueKind.String
                    list.AddRange(value.GetString().Split(Separators, StringSplitOptions.RemoveEmptyEntries))
                Case JsonValueKind.Array
                    For Each item As JsonElement In value.EnumerateArray()
                        If item.ValueKind <> JsonValueKind.String Then
                            Throw Malformed(member, "a string or an array of strings")
                        End If
                        list.AddRange(item.GetString().Split(Separators, StringSplitOptions.RemoveEmptyEntries))
                    Next item
                Case JsonValueKind.Null
                    'A null list member is empty — leave the list untouched.
                Case Else
                    Throw Malformed(member, "a string or an array of strings")
            End Select
        End Sub

        Private Shared Function Malformed(member As JsonProperty,
                                          expected As String) As ObixFormatException
            Return New ObixFormatException(ObixFormatError.Malformed,
                String.Format("""{0}"" must be {1}.", member.Name, expected))
        End Function

        Private Shared Sub WriteObject(writer As Utf8JsonWriter, obj As ObixObject)
            writer.WriteStartObject()
            ' "obix" is always written first, but the reader accepts members in any order.
            writer.WriteString("obix", ObixKinds.ToName(obj.Kind))

            WriteMember(writer, "name", obj.Name)
            WriteMember(writer, "href", obj.Href)
            WriteRid(writer, obj.Rid)
            WriteList(writer, "is", obj.Is)
            WriteList(writer, "of", obj.Of)
            WriteList(writer, "in", obj.In)
            WriteList(writer, "out", obj.Out)
            WriteVal(writer, obj)

            'An explicit null is written as "null": "true" — absent otherwise.
            If obj.IsNull Then WriteMember(writer, "null", "true")

            WriteMember(writer, "display", obj.Display)
            WriteMember(writer, "displayName", obj.DisplayName)
            WriteMember(writer, "icon", obj.Icon)
            WriteMember(writer, "min", obj.Min)
            WriteMember(writer, "max", obj.Max)
            If obj.Precision.HasValue Then
                WriteMember(writer, "precision", obj.Precision.Value.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            WriteMember(writer, "range", obj.Range)
            WriteMember(writer, "status", obj.Status)
            WriteMember(writer, "tz", obj.Tz)
            WriteMember(writer, "unit", obj.Unit)
            If obj.Writable.HasValue Then
                WriteMember(writer, "writable", If(obj.Writable.Value, "true", "false"))
            End If
            WriteList(writer, "ts", obj.Ts)

            ' An empty children list is omitted; the reader treats a missing list as empty, so the
            ' object round-trips.
            If obj.Children.Count > 0 Then
                writer.WriteStartArray("children")
                For Each child As ObixObject In obj.Children
                    WriteObject(writer, child)
                Next child
                writer.WriteEndArray()
            End If

            writer.WriteEndObject()
        End Sub

        'A contract-bearing scalar's value is written under "val" by its kind, falling back
        'to the string form for anything the kind does not admit as a native JSON value.
        'A Bool is written as a JSON boolean; an Int or a finite Real as a JSON number,
        'copied verbatim when its text is already a valid JSON number token. A Real that is
        'not finite is no JSON number and keeps its text as a string.
        Private Shared Sub WriteVal(writer As Utf8JsonWriter, obj As ObixObject)
            Dim text As String = obj.Val
            If text Is Nothing Then Return

            Select Case obj.Kind
                Case ObixKind.Bool
                    Dim parsed As Boolean? = ObixObject.ParseBool(text)
                    If parsed.HasValue Then
                        writer.WriteBoolean("val", parsed.Value)
                        Return
                    End If
                Case ObixKind.Int
                    Dim parsed As Long? = ObixObject.ParseInt(text)
                    If parsed.HasValue Then
                        writer.WritePropertyName("val")
                        If JsonNumber.IsMatch(text) Then
                            ' Passing False keeps the writer's own validation of the raw text.
                            writer.WriteRawValue(text, False)
                            Return
                        End If
                        ' Text that ParseInt accepts beyond the strict JSON form is written
                        ' normalized from the parsed value.
                        writer.WriteNumberValue(parsed.Value)
                        Return
                    End If
                Case ObixKind.Real
                    Dim parsed As Double? = ObixObject.ParseReal(text)
                    ' Utf8JsonWriter throws on NaN or Infinity by default, so non-finite values
                    ' must take the string path.
                    If parsed.HasValue AndAlso Double.IsFinite(parsed.Value) Then
                        writer.WritePropertyName("val")
                        If JsonNumber.IsMatch(text) Then
                            writer.WriteRawValue(text, False)
                            Return
                        End If
                        writer.WriteNumberValue(parsed.Value)
                        Return
                    End If
            End Select

            'The string fallback — a string kind, a val that does not parse as its
            'kind, or a non-finite Real.
            writer.WriteString("val", text)
        End Sub

        'A reference-id is written as a JSON number when it is an Integer's plain invariant
        'text, as a string otherwise.
        Private Shared Sub WriteRid(writer As Utf8JsonWriter, rid As String)
            If rid Is Nothing Then Return
            Dim [integer] As Integer
            ' Only a leading sign is allowed. Text with spaces, a thousands separator or a value
            ' outside Integer range stays a string.
            If Integer.TryParse(rid, Globalization.NumberStyles.AllowLeadingSign,
                    Globalization.CultureInfo.InvariantCulture, [integer]) AndAlso
                    [integer].ToString(Globalization.CultureInfo.InvariantCulture) = rid Then
                writer.WriteNumber("rid", [integer])
            Else
                writer.WriteString("rid", rid)
            End If
        End Sub

        'Writes a string member, omitted when the value is Nothing.
        Private Shared Sub WriteMember(writer As Utf8JsonWriter, name As String, value As String)
            If value IsNot Nothing Then writer.WriteString(name, value)
        End Sub

        Private Shared Sub WriteList(writer As Utf8JsonWriter, name As String,
                                     values As IReadOnlyList(Of String))
            ' An empty list is omitted. Entries are joined with single spaces and split on
            ' whitespace when read, so an entry containing a separator returns as several.
            If values.Count > 0 Then writer.WriteString(name, String.Join(" ", values))
        End Sub

        '''<summary>One stack entry of the iterative object reader — the object being built
        '''and the JSON elements of its nested children, of which Index is the next not yet
        '''read.</summary>
        Private NotInheritable Class Frame
            Public Builder As ObixObjectBuilder
            Public Items As JsonElement()
            Public Index As Integer
        End Class

    End Class

End Namespace
