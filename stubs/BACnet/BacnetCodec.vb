' Stands in for the ASN.1 tag encoding of the System.IO.BACnet library: the BACnet application
' and context tags (ASHRAE 135 clause 20.2) the services of BacnetClient put on and read off the wire.

Imports System.Collections.Generic
Imports System.Text

Namespace System.IO.BACnet

    ''' <summary>Appends BACnet tags and values to a growing buffer.</summary>
    Friend NotInheritable Class ApduEncoder
        Private ReadOnly m_Buffer As New List(Of Byte)

        Public Function ToArray() As Byte()
            Return m_Buffer.ToArray()
        End Function

        Public Sub Add(ParamArray bytes As Byte())
            m_Buffer.AddRange(bytes)
        End Sub

        Public Sub Tag(tagNumber As Integer, context As Boolean, length As Integer)
            Dim first As Integer = If(context, 8, 0)
            Dim extra As New List(Of Byte)
            If tagNumber <= 14 Then
                first = first Or (tagNumber << 4)
            Else
                first = first Or &HF0
                extra.Add(CByte(tagNumber))
            End If
            If length <= 4 Then
                first = first Or length
            Else
                first = first Or 5
                If length <= 253 Then
                    extra.Add(CByte(length))
                ElseIf length <= 65535 Then
                    extra.Add(254) : extra.Add(CByte(length >> 8)) : extra.Add(CByte(length And &HFF))
                Else
                    extra.Add(255)
                    For s As Integer = 24 To 0 Step -8
                        extra.Add(CByte((length >> s) And &HFF))
                    Next
                End If
            End If
            m_Buffer.Add(CByte(first))
            m_Buffer.AddRange(extra)
        End Sub

        Public Sub Opening(tagNumber As Integer)
            If tagNumber <= 14 Then m_Buffer.Add(CByte((tagNumber << 4) Or &HE)) Else m_Buffer.Add(&HFE) : m_Buffer.Add(CByte(tagNumber))
        End Sub

        Public Sub Closing(tagNumber As Integer)
            If tagNumber <= 14 Then m_Buffer.Add(CByte((tagNumber << 4) Or &HF)) Else m_Buffer.Add(&HFF) : m_Buffer.Add(CByte(tagNumber))
        End Sub

        Private Shared Function UnsignedBytes(v As ULong) As Byte()
            Dim n As Integer = 1
            While n < 8 AndAlso (v >> (8 * n)) <> 0UL
                n += 1
            End While
            Dim b(n - 1) As Byte
            For i As Integer = 0 To n - 1
                b(n - 1 - i) = CByte((v >> (8 * i)) And &HFFUL)
            Next
            Return b
        End Function

        Private Shared Function SignedBytes(v As Long) As Byte()
            Dim n As Integer = 1
            While n < 8 AndAlso Not (v >= -(1L << (8 * n - 1)) AndAlso v < (1L << (8 * n - 1)))
                n += 1
            End While
            Dim b(n - 1) As Byte
            For i As Integer = 0 To n - 1
                b(n - 1 - i) = CByte((v >> (8 * i)) And &HFFL)
            Next
            Return b
        End Function

        Public Sub Primitive(tagNumber As Integer, context As Boolean, content As Byte())
            Tag(tagNumber, context, content.Length)
            m_Buffer.AddRange(content)
        End Sub

        Public Sub ContextUnsigned(tagNumber As Integer, v As ULong)
            Primitive(tagNumber, True, UnsignedBytes(v))
        End Sub

        Public Sub ContextObjectId(tagNumber As Integer, id As BacnetObjectId)
            Primitive(tagNumber, True, ObjectIdBytes(id))
        End Sub

        Public Sub ContextBoolean(tagNumber As Integer, v As Boolean)
            Primitive(tagNumber, True, New Byte() {CByte(If(v, 1, 0))})
        End Sub

        Public Sub AppEnumerated(v As ULong)
            Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, False, UnsignedBytes(v))
        End Sub

        Public Shared Function ObjectIdBytes(id As BacnetObjectId) As Byte()
            Dim v As UInteger = (CUInt(id.Type) << 22) Or (id.Instance And &H3FFFFFUI)
            Return New Byte() {CByte(v >> 24), CByte((v >> 16) And &HFF), CByte((v >> 8) And &HFF), CByte(v And &HFF)}
        End Function

        ''' <summary>Encodes one value with its application tag.</summary>
        Public Sub AppValue(v As BacnetValue)
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Select Case v.Tag
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL
                    m_Buffer.Add(0)
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN
                    m_Buffer.Add(CByte(&H10 Or If(Convert.ToBoolean(v.Value, inv), 1, 0)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED
                    Primitive(CInt(v.Tag), False, UnsignedBytes(Convert.ToUInt64(v.Value, inv)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT, False, SignedBytes(Convert.ToInt64(v.Value, inv)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL
                    Dim b = BitConverter.GetBytes(Convert.ToSingle(v.Value, inv))
                    If BitConverter.IsLittleEndian Then Array.Reverse(b)
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL, False, b)
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE
                    Dim b = BitConverter.GetBytes(Convert.ToDouble(v.Value, inv))
                    If BitConverter.IsLittleEndian Then Array.Reverse(b)
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE, False, b)
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_OCTET_STRING
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_OCTET_STRING, False, DirectCast(v.Value, Byte()))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING
                    Dim text = Encoding.UTF8.GetBytes(Convert.ToString(v.Value, inv))
                    Dim b(text.Length) As Byte
                    b(0) = 0 ' ANSI X3.4 / UTF-8
                    Array.Copy(text, 0, b, 1, text.Length)
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, False, b)
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING
                    Dim bs = DirectCast(v.Value, BacnetBitString)
                    Dim used As Integer = (bs.bits_used + 7) \ 8
                    Dim b(used) As Byte
                    b(0) = CByte(used * 8 - bs.bits_used)
                    If used > 0 Then Array.Copy(bs.value, 0, b, 1, used)
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING, False, b)
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE
                    Dim d As BacnetDate
                    If TypeOf v.Value Is BacnetDate Then
                        d = DirectCast(v.Value, BacnetDate)
                    Else
                        Dim dt = Convert.ToDateTime(v.Value, inv)
                        ' BACnet weekday: Monday = 1 .. Sunday = 7
                        d = New BacnetDate(CByte(dt.Year - 1900), CByte(dt.Month), CByte(dt.Day), CByte(If(dt.DayOfWeek = DayOfWeek.Sunday, 7, CInt(dt.DayOfWeek))))
                    End If
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE, False, New Byte() {d.year, d.month, d.day, d.wday})
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_TIME
                    Dim t As BacnetTime
                    If TypeOf v.Value Is BacnetTime Then
                        t = DirectCast(v.Value, BacnetTime)
                    Else
                        Dim dt = Convert.ToDateTime(v.Value, inv)
                        t = New BacnetTime(CByte(dt.Hour), CByte(dt.Minute), CByte(dt.Second), CByte(dt.Millisecond \ 10))
                    End If
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_TIME, False, New Byte() {t.hour, t.minute, t.second, t.hundredths})
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID
                    Primitive(BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID, False, ObjectIdBytes(DirectCast(v.Value, BacnetObjectId)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_CONTEXT_SPECIFIC_ENCODED
                    m_Buffer.AddRange(DirectCast(v.Value, Byte()))
                Case Else
                    Throw New NotSupportedException("BACnet " & v.Tag.ToString() & " values cannot be encoded")
            End Select
        End Sub
    End Class

    ''' <summary>One tag header read off the wire.</summary>
    Friend Structure TagHeader
        Public Number As Integer
        Public Context As Boolean
        Public Opening As Boolean
        Public Closing As Boolean
        ''' <summary>Content length; for an application BOOLEAN the value itself.</summary>
        Public Length As Integer
    End Structure

    ''' <summary>Reads BACnet tags and values from a received APDU.</summary>
    Friend NotInheritable Class ApduDecoder
        Private ReadOnly m_Buffer As Byte()
        Private ReadOnly m_End As Integer
        Public Position As Integer

        Public Sub New(buffer As Byte(), offset As Integer, length As Integer)
            m_Buffer = buffer
            Position = offset
            m_End = offset + length
        End Sub

        Public ReadOnly Property AtEnd As Boolean
            Get
                Return Position >= m_End
            End Get
        End Property

        Private Function NextByte() As Byte
            If Position >= m_End Then Throw New InvalidDataException("BACnet APDU ends early")
            Dim b = m_Buffer(Position)
            Position += 1
            Return b
        End Function

        Public Function ReadTag() As TagHeader
            Dim first = NextByte()
            Dim h As New TagHeader With {.Number = first >> 4, .Context = (first And 8) <> 0}
            If h.Number = 15 Then h.Number = NextByte()
            Dim lvt As Integer = first And 7
            If h.Context AndAlso lvt = 6 Then
                h.Opening = True
            ElseIf h.Context AndAlso lvt = 7 Then
                h.Closing = True
            ElseIf lvt = 5 Then
                Dim n As Integer = NextByte()
                If n = 254 Then
                    n = (CInt(NextByte()) << 8) Or NextByte()
                ElseIf n = 255 Then
                    n = 0
                    For i As Integer = 1 To 4
                        n = (n << 8) Or NextByte()
                    Next
                End If
                h.Length = n
            Else
                h.Length = lvt
            End If
            Return h
        End Function

        Public Function PeekTag() As TagHeader
            Dim saved = Position
            Try
                Return ReadTag()
            Finally
                Position = saved
            End Try
        End Function

        ''' <summary>True when the next tag is the context tag (primitive, opening or closing) asked for.</summary>
        Public Function IsContext(tagNumber As Integer, Optional opening As Boolean = False, Optional closing As Boolean = False) As Boolean
            If AtEnd Then Return False
            Dim h = PeekTag()
            Return h.Context AndAlso h.Number = tagNumber AndAlso h.Opening = opening AndAlso h.Closing = closing
        End Function

        Public Sub Expect(tagNumber As Integer, opening As Boolean, closing As Boolean)
            Dim h = ReadTag()
            If Not (h.Context AndAlso h.Number = tagNumber AndAlso h.Opening = opening AndAlso h.Closing = closing) Then
                Throw New InvalidDataException("BACnet APDU: context tag " & tagNumber & If(opening, " (opening)", If(closing, " (closing)", "")) & " expected")
            End If
        End Sub

        Public Function Bytes(n As Integer) As Byte()
            If Position + n > m_End Then Throw New InvalidDataException("BACnet APDU ends early")
            Dim b(n - 1) As Byte
            Array.Copy(m_Buffer, Position, b, 0, n)
            Position += n
            Return b
        End Function

        Public Function UnsignedContent(n As Integer) As ULong
            Dim v As ULong = 0
            For i As Integer = 1 To n
                v = (v << 8) Or NextByte()
            Next
            Return v
        End Function

        Public Function SignedContent(n As Integer) As Long
            If n = 0 Then Return 0
            Dim v As Long = CSByte(If(m_Buffer(Position) > 127, CInt(m_Buffer(Position)) - 256, CInt(m_Buffer(Position))))
            Position += 1
            For i As Integer = 2 To n
                v = (v << 8) Or NextByte()
            Next
            Return v
        End Function

        ''' <summary>Reads a context-tagged unsigned with the tag number asked for.</summary>
        Public Function ContextUnsigned(tagNumber As Integer) As ULong
            Dim h = ReadTag()
            If Not h.Context OrElse h.Number <> tagNumber OrElse h.Opening OrElse h.Closing Then Throw New InvalidDataException("BACnet APDU: context tag " & tagNumber & " expected")
            Return UnsignedContent(h.Length)
        End Function

        Public Function ContextObjectId(tagNumber As Integer) As BacnetObjectId
            Dim h = ReadTag()
            If Not h.Context OrElse h.Number <> tagNumber OrElse h.Length <> 4 Then Throw New InvalidDataException("BACnet APDU: object identifier [" & tagNumber & "] expected")
            Return ObjectIdFrom(CUInt(UnsignedContent(4)))
        End Function

        Public Shared Function ObjectIdFrom(v As UInteger) As BacnetObjectId
            Return New BacnetObjectId(CType(CInt(v >> 22), BacnetObjectTypes), v And &H3FFFFFUI)
        End Function

        ''' <summary>Reads one application-tagged value; an application tag is expected.</summary>
        Public Function AppValue() As BacnetValue
            Dim h = ReadTag()
            If h.Context Then Throw New InvalidDataException("BACnet APDU: application tag expected")
            Return AppContent(h)
        End Function

        Private Function AppContent(h As TagHeader) As BacnetValue
            Dim tag = CType(h.Number, BacnetApplicationTags)
            Select Case h.Number
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL
                    Return New BacnetValue(tag, Nothing)
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN
                    Return New BacnetValue(tag, h.Length <> 0)
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED
                    Dim u = UnsignedContent(h.Length)
                    Return New BacnetValue(tag, If(u <= UInteger.MaxValue, CObj(CUInt(u)), CObj(u)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT
                    Dim s = SignedContent(h.Length)
                    Return New BacnetValue(tag, If(s >= Integer.MinValue AndAlso s <= Integer.MaxValue, CObj(CInt(s)), CObj(s)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL
                    Dim b = Bytes(4)
                    If BitConverter.IsLittleEndian Then Array.Reverse(b)
                    Return New BacnetValue(tag, BitConverter.ToSingle(b, 0))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE
                    Dim b = Bytes(8)
                    If BitConverter.IsLittleEndian Then Array.Reverse(b)
                    Return New BacnetValue(tag, BitConverter.ToDouble(b, 0))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_OCTET_STRING
                    Return New BacnetValue(tag, Bytes(h.Length))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING
                    Return New BacnetValue(tag, CharacterString(Bytes(h.Length)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING
                    Dim b = Bytes(h.Length)
                    Dim bs As New BacnetBitString() With {.value = New Byte() {}}
                    If b.Length > 0 Then
                        bs.value = New Byte(b.Length - 2) {}
                        Array.Copy(b, 1, bs.value, 0, b.Length - 1)
                        bs.bits_used = CByte((b.Length - 1) * 8 - b(0))
                    End If
                    Return New BacnetValue(tag, bs)
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE
                    Dim b = Bytes(4)
                    Return New BacnetValue(tag, New BacnetDate(b(0), b(1), b(2), b(3)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_TIME
                    Dim b = Bytes(4)
                    Return New BacnetValue(tag, New BacnetTime(b(0), b(1), b(2), b(3)))
                Case BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID
                    Return New BacnetValue(tag, ObjectIdFrom(CUInt(UnsignedContent(4))))
                Case Else
                    Return New BacnetValue(tag, Bytes(h.Length))
            End Select
        End Function

        ''' <summary>
        ''' Character sets 1 (IBM/Microsoft DBCS) and 2 (JIS X 0208), which ASHRAE 135 also defines,
        ''' are not told apart here: like any other unlisted code they fall to the UTF-8 branch.
        ''' </summary>
        Private Shared Function CharacterString(b As Byte()) As String
            If b.Length = 0 Then Return ""
            Select Case b(0)
                Case 4 ' UCS-2 big endian
                    Return Encoding.BigEndianUnicode.GetString(b, 1, b.Length - 1)
                Case 3 ' UCS-4 big endian
                    Return New UTF32Encoding(True, False).GetString(b, 1, b.Length - 1)
                Case 5 ' ISO 8859-1
                    Return Encoding.Latin1.GetString(b, 1, b.Length - 1)
                Case Else ' 0: ANSI X3.4 / UTF-8
                    Return Encoding.UTF8.GetString(b, 1, b.Length - 1)
            End Select
        End Function

        ''' <summary>
        ''' Reads the values up to the closing tag of <paramref name="closingTag"/> (which is
        ''' consumed). A context-tagged part that is no application value is kept raw.
        ''' </summary>
        Public Function ValuesUntilClosing(closingTag As Integer, Optional propertyId As UInteger = UInteger.MaxValue) As List(Of BacnetValue)
            Dim values As New List(Of BacnetValue)
            Do
                Dim h = PeekTag()
                If h.Context AndAlso h.Closing AndAlso h.Number = closingTag Then
                    ReadTag()
                    Return values
                End If
                If Not h.Context Then
                    values.Add(AppValue())
                ElseIf propertyId = CUInt(BacnetPropertyIds.PROP_ACTIVE_COV_SUBSCRIPTIONS) AndAlso h.Opening AndAlso h.Number = 0 Then
                    values.Add(New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_COV_SUBSCRIPTION, CovSubscription()))
                Else
                    values.Add(New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CONTEXT_SPECIFIC_ENCODED, RawElement()))
                End If
            Loop
        End Function

        ''' <summary>One context-tagged element (primitive, or opening to its closing tag) as raw bytes.</summary>
        Private Function RawElement() As Byte()
            Dim start = Position
            Dim h = ReadTag()
            If h.Opening Then
                Dim depth As Integer = 1
                While depth > 0
                    Dim inner = ReadTag()
                    If inner.Opening Then
                        depth += 1
                    ElseIf inner.Closing Then
                        depth -= 1
                    ElseIf inner.Context OrElse inner.Number <> BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN Then
                        Position += inner.Length
                    End If
                End While
            Else
                Position += h.Length
            End If
            Dim raw(Position - start - 1) As Byte
            Array.Copy(m_Buffer, start, raw, 0, raw.Length)
            Return raw
        End Function

        ''' <summary>BACnetCOVSubscription (clause 21).</summary>
        Private Function CovSubscription() As BacnetCOVSubscription
            Dim s As New BacnetCOVSubscription()
            Expect(0, True, False)              ' recipient: BACnetRecipientProcess
            Expect(0, True, False)              ' recipient: BACnetRecipient
            ' A recipient given as a device keeps only an empty address of type None in this stub:
            ' the device identifier read on the next line is dropped, so the subscription does not
            ' record which device subscribed.
            If IsContext(0) Then
                Dim device = ContextObjectId(0)
                s.Recipient = New BacnetAddress(BacnetAddressTypes.None, 0, Nothing)
            Else
                Expect(1, True, False)
                Dim net = AppValue()
                Dim mac = AppValue()
                s.Recipient = New BacnetAddress(BacnetAddressTypes.IP, CUShort(net.Value), TryCast(mac.Value, Byte()))
                Expect(1, False, True)
            End If
            Expect(0, False, True)
            s.subscriptionProcessIdentifier = CUInt(ContextUnsigned(1))
            Expect(0, False, True)
            Expect(1, True, False)              ' monitoredPropertyReference
            s.monitoredObjectIdentifier = ContextObjectId(0)
            s.monitoredProperty.propertyIdentifier = CUInt(ContextUnsigned(1))
            s.monitoredProperty.propertyArrayIndex = If(IsContext(2), CUInt(ContextUnsigned(2)), UInteger.MaxValue)
            Expect(1, False, True)
            Dim flag = ReadTag()
            s.IssueConfirmedNotifications = UnsignedContent(flag.Length) <> 0
            s.TimeRemaining = CUInt(ContextUnsigned(3))
            If IsContext(4) Then
                ReadTag()
                Dim b = Bytes(4)
                If BitConverter.IsLittleEndian Then Array.Reverse(b)
                s.COVIncrement = BitConverter.ToSingle(b, 0)
            End If
            Return s
        End Function

        ''' <summary>
        ''' A list of BACnetPropertyValue up to the closing tag of <paramref name="closingTag"/>:
        ''' [0] property, [1] index, [2] values, [3] priority.
        ''' </summary>
        Public Function PropertyValues(closingTag As Integer) As List(Of BacnetPropertyValue)
            Dim list As New List(Of BacnetPropertyValue)
            While Not IsContext(closingTag, closing:=True)
                Dim pv As New BacnetPropertyValue()
                pv.property.propertyIdentifier = CUInt(ContextUnsigned(0))
                pv.property.propertyArrayIndex = If(IsContext(1), CUInt(ContextUnsigned(1)), UInteger.MaxValue)
                Expect(2, True, False)
                pv.value = ValuesUntilClosing(2, pv.property.propertyIdentifier)
                If IsContext(3) Then pv.priority = CByte(ContextUnsigned(3))
                list.Add(pv)
            End While
            ReadTag()
            Return list
        End Function

        ''' <summary>An Error-PDU's or a property access error's class and code (two application enumerations).</summary>
        Public Function ErrorValue() As BacnetError
            Dim c = AppValue()
            Dim e = AppValue()
            Return New BacnetError(CType(CInt(Convert.ToUInt32(c.Value)), BacnetErrorClasses), CType(CInt(Convert.ToUInt32(e.Value)), BacnetErrorCodes))
        End Function
    End Class

End Namespace
