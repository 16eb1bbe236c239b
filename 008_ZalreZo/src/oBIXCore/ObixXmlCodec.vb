Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace oBIXCore

    ''' <summary>
    ''' Reads and writes the XML encoding of oBIX (see <see cref="ObixEncoding.Xml"/>).
    ''' </summary>
    ''' <remarks>
    ''' One streaming reader drives both entry points, so the in-memory and the stream case share a single
    ''' code path and the same namespace checks. The reader settings prohibit DTDs outright. That makes the
    ''' reader throw before a single node is seen, and the throw is turned into a Dtd error. Parsers must
    ''' not fetch a DTD.
    '''
    ''' Walking the tree by hand keeps memory bounded by what the caller allows while a document is still
    ''' being read. An object is built and added to its parent the moment its element is closed.
    '''
    ''' Reading is namespace-strict. An element in some other namespace is not an object at all. An element
    ''' of the oBIX namespace whose local name is no oBIX kind is skipped with its whole subtree.
    ''' </remarks>
    Public NotInheritable Class ObixXmlCodec
        Implements IObixCodec

        ''' <summary>The registered media type of the XML encoding.</summary>
        Public Const XmlMediaType As String = "text/xml"

        ' How a document is read: closed to DTDs, no resolver, whitespace and comments ignored.
        Private Shared ReadOnly ReaderSettings As XmlReaderSettings = New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .IgnoreComments = True,
            .IgnoreProcessingInstructions = True,
            .IgnoreWhitespace = True,
            .CloseInput = False
        }

        ' How a document is written: UTF-8 without a byte order mark, indented, and the stream left open.
        ' The indentation is safe because IgnoreWhitespace keeps it out of what the reader sees.
        Private Shared ReadOnly WriterSettings As XmlWriterSettings = New XmlWriterSettings() With {
            .Encoding = New UTF8Encoding(False),
            .Indent = True,
            .IndentChars = "  ",
            .CloseOutput = False
        }

        ' The whitespace that separates the members of an oBIX list.
        Private Shared ReadOnly Separators As Char() = {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}

        Public ReadOnly Property Encoding As ObixEncoding Implements IObixCodec.Encoding
            Get
                Return ObixEncoding.Xml
            End Get
        End Property

        Public ReadOnly Property MediaType As String Implements IObixCodec.MediaType
            Get
                Return XmlMediaType
            End Get
        End Property

        Public Function Decode(text As String, Optional limits As ObixReadLimits = Nothing) As ObixDocument Implements IObixCodec.Decode
            ArgumentNullException.ThrowIfNull(text, NameOf(text))
            limits = If(limits, ObixReadLimits.Default)
            limits.CheckText(text)

            Using stringReader As New StringReader(text)
                Return Read(Function() XmlReader.Create(stringReader, ReaderSettings), limits)
            End Using
        End Function

        Public Function Decode(body As Stream, Optional limits As ObixReadLimits = Nothing) As ObixDocument Implements IObixCodec.Decode
            ArgumentNullException.ThrowIfNull(body, NameOf(body))
            limits = If(limits, ObixReadLimits.Default)

            Dim guarded As Stream = limits.Guard(body)
            Return Read(Function() XmlReader.Create(guarded, ReaderSettings), limits)
        End Function

        Public Function Encode(root As ObixObject, version As ObixVersion) As String Implements IObixCodec.Encode
            Using stringWriter As New MemoryStream()
                Encode(root, version, stringWriter)
                Return System.Text.Encoding.UTF8.GetString(stringWriter.GetBuffer(), 0, CInt(stringWriter.Length))
            End Using
        End Function

        Public Sub Encode(root As ObixObject, version As ObixVersion, body As Stream) Implements IObixCodec.Encode
            ArgumentNullException.ThrowIfNull(root, NameOf(root))
            ArgumentNullException.ThrowIfNull(body, NameOf(body))

            ' A 1.0 fragment is written in the 1.0 namespace, so it is first brought inside what 1.0 defines.
            If version = ObixVersion.V1_0 Then root = DowngradeTo10(root)

            Dim ns As String = ObixVersions.NamespaceOf(version)
            Using xml As XmlWriter = XmlWriter.Create(body, WriterSettings)
                xml.WriteStartDocument()
                WriteObject(xml, root, ns)
                xml.WriteEndDocument()
            End Using
        End Sub

        ' Brings an object tree inside what oBIX 1.0 defines: dates and times become strings, an int whose
        ' value doesn't fit an Int32 becomes a real, bounds that don't fit are dropped, a ref loses its
        ' 'of' list, and no object keeps a timezone or a 'ts' list.
        Public Shared Function DowngradeTo10(root As ObixObject) As ObixObject
            ArgumentNullException.ThrowIfNull(root, NameOf(root))
            Dim builder As ObixObjectBuilder = root.ToBuilder()

            If root.Kind = ObixKind.Date OrElse root.Kind = ObixKind.Time Then
                builder.Kind = ObixKind.Str
                builder.Min = Nothing
                builder.Max = Nothing
            End If
            If root.Kind = ObixKind.Int Then
                If Not FitsInt32(builder.Val) Then
                    builder.Kind = ObixKind.Real
                Else
                    If Not FitsInt32(builder.Min) Then builder.Min = Nothing
                    If Not FitsInt32(builder.Max) Then builder.Max = Nothing
                End If
            End If
            If root.Kind = ObixKind.Ref Then builder.Of.Clear()
            builder.Tz = Nothing
            builder.Ts.Clear()

            builder.Children.Clear()
            For Each child As ObixObject In root.Children
                builder.Children.Add(DowngradeTo10(child))
            Next
            Return builder.Build()
        End Function

        Private Shared Function FitsInt32(text As String) As Boolean
            Dim value As Long? = ObixObject.ParseInt(text)
            Return Not value.HasValue OrElse (value.Value >= Integer.MinValue AndAlso value.Value <= Integer.MaxValue)
        End Function

        ''' <summary>Reads a document with the reader that <paramref name="open"/> creates, within the given limits.</summary>
        Private Shared Function Read(open As Func(Of XmlReader), limits As ObixReadLimits) As ObixDocument
            Try
                Using xml As XmlReader = open()
                    If xml.MoveToContent() <> XmlNodeType.Element Then
                        Throw New ObixFormatException(ObixFormatError.Malformed, "The document has no root element.")
                    End If

                    Dim ns As String = xml.NamespaceURI
                    Dim version As ObixVersion? = ObixVersions.FromNamespace(ns)
                    If Not version.HasValue Then
                        Throw New ObixFormatException(ObixFormatError.Namespace, $"The root element is in the namespace '{ns}', which is neither oBIX 1.1 nor 1.0.")
                    End If

                    Dim rootKind As ObixKind = Nothing
                    If Not ObixKinds.TryParse(xml.LocalName, rootKind) Then
                        Throw New ObixFormatException(ObixFormatError.Kind, $"'{xml.LocalName}' is not an oBIX object kind.")
                    End If

                    Dim root As ObixObject = ReadObjects(xml, ns, limits)
                    ' The rest of the document is read through, so that anything malformed after the root is reported.
                    Do While xml.Read()
                    Loop
                    Return New ObixDocument(root, version, ObixEncoding.Xml)
                End Using
            Catch e As XmlException
                ' The reader reports a prohibited DTD as an ordinary XML error.
                If e.Message.Contains("DtdProcessing", StringComparison.Ordinal) Then
                    Throw New ObixFormatException(ObixFormatError.Dtd, "The document has a DTD, which oBIX doesn't allow; it was refused unread.")
                End If
                Throw New ObixFormatException(ObixFormatError.Malformed, $"The document is not well-formed XML: {e.Message}")
            End Try
        End Function

        ''' <summary>Builds the object tree of the document as the tags are met. The moment an object's end
        ''' is read it is added to its parent, so only the open elements are held, bounded by MaxDepth.</summary>
        Private Shared Function ReadObjects(reader As XmlReader, ns As String, limits As ObixReadLimits) As ObixObject
            ' One entry per open element; Nothing where the element is set aside.
            Dim open As New Stack(Of ObixObjectBuilder)()
            Dim root As ObixObject = Nothing

            Do
                Select Case reader.NodeType

                    Case XmlNodeType.Element
                        If reader.Depth + 1 > limits.MaxDepth Then Throw limits.TooDeep()

                        Dim selfClosing As Boolean = reader.IsEmptyElement
                        Dim kind As ObixKind
                        Dim builder As ObixObjectBuilder = Nothing
                        ' Nothing is read inside an element that was set aside; it still nests whatever is inside it.
                        If open.Count = 0 OrElse open.Peek() IsNot Nothing Then
                            ' Only an element of the oBIX namespace whose local name is an oBIX kind is an object.
                            If reader.NamespaceURI = ns AndAlso ObixKinds.TryParse(reader.LocalName, kind) Then
                                builder = ReadAttributes(reader, kind)
                            End If
                        End If
                        If selfClosing Then
                            If builder IsNot Nothing Then root = Close(builder, open)
                        Else
                            open.Push(builder)
                        End If

                    Case XmlNodeType.EndElement
                        Dim builder As ObixObjectBuilder = open.Pop()
                        If builder IsNot Nothing Then root = Close(builder, open)
                End Select

                If open.Count = 0 AndAlso root IsNot Nothing Then Return root
            Loop While reader.Read()

            Throw New ObixFormatException(ObixFormatError.Malformed, "The document ends inside an element.")
        End Function

        ''' <summary>Builds the object just ended. It becomes the last child of its parent, if it has one, and
        ''' Nothing is returned; without a parent it is the root, and is returned.</summary>
        Private Shared Function Close(builder As ObixObjectBuilder, open As Stack(Of ObixObjectBuilder)) As ObixObject
            Dim obj As ObixObject = builder.Build()
            If open.Count = 0 Then Return obj
            open.Peek().Children.Add(obj)
            Return Nothing
        End Function

        ''' <summary>Reads the unprefixed attributes of an element into the new object.</summary>
        Private Shared Function ReadAttributes(reader As XmlReader, kind As ObixKind) As ObixObjectBuilder
            Dim builder As New ObixObjectBuilder(kind)
            Do While reader.MoveToNextAttribute()
                If reader.NamespaceURI.Length > 0 Then Continue Do
                Dim value As String = reader.Value
                Select Case reader.LocalName
                    Case "name" : builder.Name = value
                    Case "href" : builder.Href = value
                    Case "rid" : builder.Rid = value
                    Case "is" : builder.Is.AddRange(SplitList(value))
                    Case "of" : builder.Of.AddRange(SplitList(value))
                    Case "in" : builder.In.AddRange(SplitList(value))
                    Case "out" : builder.Out.AddRange(SplitList(value))
                    Case "ts" : builder.Ts.AddRange(SplitList(value))
                    Case "val" : builder.Val = value
                    Case "null" : builder.IsNull = ObixObject.ParseBool(value).GetValueOrDefault()
                    Case "display" : builder.Display = value
                    Case "displayName" : builder.DisplayName = value
                    Case "icon" : builder.Icon = value
                    Case "min" : builder.Min = value
                    Case "max" : builder.Max = value
                    Case "precision"
                        Dim digits As Integer
                        If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, digits) Then builder.Precision = digits
                    Case "range" : builder.Range = value
                    Case "status" : builder.Status = value
                    Case "tz" : builder.Tz = value
                    Case "unit" : builder.Unit = value
                    Case "writable" : builder.Writable = ObixObject.ParseBool(value)
                End Select
            Loop
            reader.MoveToElement()
            Return builder
        End Function

        Private Shared Function SplitList(value As String) As String()
            Return value.Split(Separators, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ''' <summary>Writes the object as an element in the given oBIX namespace, its children inside it.</summary>
        Private Shared Sub WriteObject(writer As XmlWriter, obj As ObixObject, ns As String)
            writer.WriteStartElement(ObixKinds.ToName(obj.Kind), ns)
            WriteAttribute(writer, "name", obj.Name)
            WriteAttribute(writer, "href", obj.Href)
            WriteAttribute(writer, "rid", obj.Rid)
            WriteList(writer, "is", obj.Is)
            WriteList(writer, "of", obj.Of)
            WriteList(writer, "in", obj.In)
            WriteList(writer, "out", obj.Out)
            ' The canonical value of a bool is 'true' / 'false', whatever the producer has written.
            Dim value As String = obj.Val
            If obj.Kind = ObixKind.Bool Then
                Dim flag As Boolean? = ObixObject.ParseBool(value)
                If flag.HasValue Then value = If(flag.Value, "true", "false")
            End If
            WriteAttribute(writer, "val", value)
            If obj.IsNull Then WriteAttribute(writer, "null", "true")
            WriteAttribute(writer, "display", obj.Display)
            WriteAttribute(writer, "displayName", obj.DisplayName)
            WriteAttribute(writer, "icon", obj.Icon)
            WriteAttribute(writer, "min", obj.Min)
            WriteAttribute(writer, "max", obj.Max)
            If obj.Precision.HasValue Then writer.WriteAttributeString("precision", obj.Precision.Value.ToString(CultureInfo.InvariantCulture))
            WriteAttribute(writer, "range", obj.Range)
            WriteAttribute(writer, "status", obj.Status)
            WriteAttribute(writer, "tz", obj.Tz)
            WriteAttribute(writer, "unit", obj.Unit)
            If obj.Writable.HasValue Then writer.WriteAttributeString("writable", If(obj.Writable.Value, "true", "false"))
            WriteList(writer, "ts", obj.Ts)

            For Each child As ObixObject In obj.Children
                WriteObject(writer, child, ns)
            Next
            writer.WriteEndElement()
        End Sub

        ' An unset attribute is written as nothing at all, not as an empty string that would mean something.
        Private Shared Sub WriteAttribute(writer As XmlWriter, name As String, value As String)
            If value Is Nothing Then Return
            writer.WriteAttributeString(name, value)
        End Sub

        ' Every list is space-delimited; an empty list is written as nothing at all.
        Private Shared Sub WriteList(writer As XmlWriter, name As String, values As IReadOnlyList(Of String))
            If values.Count > 0 Then writer.WriteAttributeString(name, String.Join(" ", values))
        End Sub

    End Class

End Namespace
