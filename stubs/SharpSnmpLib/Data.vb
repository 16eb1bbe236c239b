' Stands in for the data types of the Lextm.SharpSnmpLib library (namespace Lextm.SharpSnmpLib):
' SnmpType, ErrorCode, VersionCode, Levels, ISnmpData and the SMI values (INTEGER, OCTET STRING,
' OBJECT IDENTIFIER, IpAddress, Counter32/64, Gauge32, TimeTicks, Null and the v2 exceptions),
' Variable, each with its BER encoding.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace Lextm.SharpSnmpLib

    ''' <summary>The BER tags of SNMP values and PDUs.</summary>
    Public Enum SnmpType As Byte
        EndMarker = &H0
        Integer32 = &H2
        OctetString = &H4
        Null = &H5
        ObjectIdentifier = &H6
        Sequence = &H30
        IPAddress = &H40
        IP = &H40
        Counter32 = &H41
        Gauge32 = &H42
        TimeTicks = &H43
        Opaque = &H44
        Counter64 = &H46
        NoSuchObject = &H80
        NoSuchInstance = &H81
        EndOfMibView = &H82
        GetRequestPdu = &HA0
        GetNextRequestPdu = &HA1
        ResponsePdu = &HA2
        SetRequestPdu = &HA3
        TrapV1Pdu = &HA4
        GetBulkRequestPdu = &HA5
        InformRequestPdu = &HA6
        TrapV2Pdu = &HA7
        ReportPdu = &HA8
    End Enum

    ''' <summary>SNMP error-status values (RFC 3416).</summary>
    Public Enum ErrorCode
        NoError = 0
        TooBig = 1
        NoSuchName = 2
        BadValue = 3
        [ReadOnly] = 4
        GenError = 5
        NoAccess = 6
        WrongType = 7
        WrongLength = 8
        WrongEncoding = 9
        WrongValue = 10
        NoCreation = 11
        InconsistentValue = 12
        ResourceUnavailable = 13
        CommitFailed = 14
        UndoFailed = 15
        AuthorizationError = 16
        NotWritable = 17
        InconsistentName = 18
    End Enum

    ''' <summary>The msgVersion field: 0 for v1, 1 for v2c, 3 for v3.</summary>
    Public Enum VersionCode
        V1 = 0
        V2 = 1
        V3 = 3
    End Enum

    ''' <summary>SNMPv3 msgFlags.</summary>
    <Flags>
    Public Enum Levels
        None = 0
        Authentication = 1
        Privacy = 2
        Reportable = 4
    End Enum

    ''' <summary>Generic trap codes of an SNMPv1 trap.</summary>
    Public Enum GenericCode
        ColdStart = 0
        WarmStart = 1
        LinkDown = 2
        LinkUp = 3
        AuthenticationFailure = 4
        EgpNeighborLoss = 5
        EnterpriseSpecific = 6
    End Enum

    ''' <summary>An SNMP value.</summary>
    Public Interface ISnmpData
        ''' <summary>
        ''' ISnmpData here carries only TypeCode and ToBytes, while SharpSnmpLib's interface also
        ''' declares AppendBytesTo for writing the encoding to a stream.
        ''' </summary>
        ReadOnly Property TypeCode As SnmpType
        ''' <summary>The value's whole BER encoding (tag, length, content).</summary>
        Function ToBytes() As Byte()
    End Interface

    Public NotInheritable Class Integer32
        Implements ISnmpData
        Private ReadOnly m_Value As Integer

        Public Sub New(value As Integer)
            m_Value = value
        End Sub

        Public Function ToInt32() As Integer
            Return m_Value
        End Function

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpData.TypeCode
            Get
                Return SnmpType.Integer32
            End Get
        End Property

        Public Function ToBytes() As Byte() Implements ISnmpData.ToBytes
            Return Tlv(SnmpType.Integer32, SignedContent(m_Value))
        End Function

        Public Overrides Function ToString() As String
            Return m_Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, Integer32)
            Return o IsNot Nothing AndAlso o.m_Value = m_Value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return m_Value
        End Function
    End Class

    ''' <summary>The unsigned 32-bit application types share this shape.</summary>
    Public MustInherit Class Unsigned32Data
        Implements ISnmpData
        Private ReadOnly m_Value As UInteger
        Private ReadOnly m_Type As SnmpType

        Friend Sub New(type As SnmpType, value As UInteger)
            m_Type = type
            m_Value = value
        End Sub

        Public Function ToUInt32() As UInteger
            Return m_Value
        End Function

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpData.TypeCode
            Get
                Return m_Type
            End Get
        End Property

        Public Function ToBytes() As Byte() Implements ISnmpData.ToBytes
            Return Tlv(m_Type, UnsignedContent(m_Value))
        End Function

        Public Overrides Function ToString() As String
            Return m_Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, Unsigned32Data)
            Return o IsNot Nothing AndAlso o.m_Type = m_Type AndAlso o.m_Value = m_Value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return m_Value.GetHashCode()
        End Function
    End Class

    Public NotInheritable Class Counter32
        Inherits Unsigned32Data
        Public Sub New(value As UInteger)
            MyBase.New(SnmpType.Counter32, value)
        End Sub
    End Class

    Public NotInheritable Class Gauge32
        Inherits Unsigned32Data
        Public Sub New(value As UInteger)
            MyBase.New(SnmpType.Gauge32, value)
        End Sub
    End Class

    ''' <summary>Hundredths of a second.</summary>
    Public NotInheritable Class TimeTicks
        Inherits Unsigned32Data
        Public Sub New(value As UInteger)
            MyBase.New(SnmpType.TimeTicks, value)
        End Sub
    End Class

    ''' <summary>
    ''' Counter64 overrides neither Equals nor GetHashCode in this stub, so two counters with the
    ''' same count compare by reference, unlike SharpSnmpLib, which compares their values.
    ''' </summary>
    Public NotInheritable Class Counter64
        Implements ISnmpData
        Private ReadOnly m_Value As ULong

        Public Sub New(value As ULong)
            m_Value = value
        End Sub

        Public Function ToUInt64() As ULong
            Return m_Value
        End Function

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpData.TypeCode
            Get
                Return SnmpType.Counter64
            End Get
        End Property

        Public Function ToBytes() As Byte() Implements ISnmpData.ToBytes
            Return Tlv(SnmpType.Counter64, UnsignedContent(m_Value))
        End Function

        Public Overrides Function ToString() As String
            Return m_Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public NotInheritable Class OctetString
        Implements ISnmpData
        Private ReadOnly m_Raw As Byte()

        Public Shared ReadOnly Empty As New OctetString(Array.Empty(Of Byte)())

        ''' <summary>
        ''' A null array becomes an empty string in this stub, where SharpSnmpLib throws
        ''' ArgumentNullException.
        ''' </summary>
        Public Sub New(raw As Byte())
            m_Raw = If(raw, Array.Empty(Of Byte)())
        End Sub

        ''' <summary>The text as UTF-8 octets.</summary>
        Public Sub New(content As String)
            ' A null string becomes an empty octet string in this stub, where SharpSnmpLib throws
            ' ArgumentNullException.
            m_Raw = Encoding.UTF8.GetBytes(If(content, ""))
        End Sub

        Public Function GetRaw() As Byte()
            Return m_Raw
        End Function

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpData.TypeCode
            Get
                Return SnmpType.OctetString
            End Get
        End Property

        Public Function ToBytes() As Byte() Implements ISnmpData.ToBytes
            Return Tlv(SnmpType.OctetString, m_Raw)
        End Function

        Public Overrides Function ToString() As String
            Return Encoding.UTF8.GetString(m_Raw)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, OctetString)
            Return o IsNot Nothing AndAlso o.m_Raw.AsSpan().SequenceEqual(m_Raw)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim h As New HashCode()
            h.AddBytes(m_Raw)
            Return h.ToHashCode()
        End Function
    End Class

    Public NotInheritable Class ObjectIdentifier
        Implements ISnmpData
        Private ReadOnly m_Parts As UInteger()

        ''' <summary>Dotted text such as "1.3.6.1.2.1.1.3.0" (a leading dot is allowed).</summary>
        Public Sub New(text As String)
            If String.IsNullOrWhiteSpace(text) Then Throw New ArgumentException("An OID needs at least two parts.")
            m_Parts = text.Trim().TrimStart("."c).Split("."c).Select(Function(p) UInteger.Parse(p, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture)).ToArray()
            Check()
        End Sub

        Public Sub New(parts As UInteger())
            m_Parts = CType(parts.Clone(), UInteger())
            Check()
        End Sub

        Private Sub Check()
            If m_Parts.Length < 2 OrElse m_Parts(0) > 2 OrElse (m_Parts(0) < 2 AndAlso m_Parts(1) > 39) Then Throw New ArgumentException("Not a valid OID: " & String.Join(".", m_Parts))
        End Sub

        Public Function ToNumerical() As UInteger()
            Return CType(m_Parts.Clone(), UInteger())
        End Function

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpData.TypeCode
            Get
                Return SnmpType.ObjectIdentifier
            End Get
        End Property

        Public Function ToBytes() As Byte() Implements ISnmpData.ToBytes
            Dim content As New List(Of Byte)
            Base128(content, CULng(m_Parts(0)) * 40UL + m_Parts(1))
            For i = 2 To m_Parts.Length - 1
                Base128(content, m_Parts(i))
            Next
            Return Tlv(SnmpType.ObjectIdentifier, content.ToArray())
        End Function

        Private Shared Sub Base128(content As List(Of Byte), value As ULong)
            Dim groups As New List(Of Byte) From {CByte(value And &H7FUL)}
            value >>= 7
            Do While value > 0
                groups.Insert(0, CByte((value And &H7FUL) Or &H80UL))
                value >>= 7
            Loop
            content.AddRange(groups)
        End Sub

        Friend Shared Function Decode(content As Byte()) As ObjectIdentifier
            Dim parts As New List(Of UInteger)
            Dim v As ULong = 0
            For Each b In content
                v = (v << 7) Or CULng(b And &H7F)
                If (b And &H80) = 0 Then
                    If parts.Count = 0 Then
                        Dim first = Math.Min(2UL, v \ 40UL)
                        parts.Add(CUInt(first))
                        parts.Add(CUInt(v - first * 40UL))
                    Else
                        parts.Add(CUInt(v))
                    End If
                    v = 0
                End If
            Next
            If parts.Count < 2 Then Throw New InvalidDataException("Empty OBJECT IDENTIFIER.")
            Return New ObjectIdentifier(parts.ToArray())
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(".", m_Parts)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, ObjectIdentifier)
            Return o IsNot Nothing AndAlso o.m_Parts.AsSpan().SequenceEqual(m_Parts)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function
    End Class

    ''' <summary>An IPv4 address (IpAddress, 4 octets).</summary>
    Public NotInheritable Class IP
        Implements ISnmpData
        ''' <summary>
        ''' IP overrides neither Equals nor GetHashCode in this stub, so two instances holding the
        ''' same address compare by reference, unlike SharpSnmpLib, which compares the addresses.
        ''' </summary>
        Private ReadOnly m_Raw As Byte()

        Public Sub New(raw As Byte())
            If raw Is Nothing OrElse raw.Length <> 4 Then Throw New ArgumentException("An SNMP IpAddress is 4 octets.")
            m_Raw = CType(raw.Clone(), Byte())
        End Sub

        Public Function ToIPAddress() As IPAddress
            Return New IPAddress(m_Raw)
        End Function

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpData.TypeCode
            Get
                Return SnmpType.IP
            End Get
        End Property

        Public Function ToBytes() As Byte() Implements ISnmpData.ToBytes
            Return Tlv(SnmpType.IP, m_Raw)
        End Function

        Public Overrides Function ToString() As String
            Return ToIPAddress().ToString()
        End Function
    End Class

    ''' <summary>Null, and the v2 exception values noSuchObject, noSuchInstance, endOfMibView, and
    ''' any other value kept as its tag and raw content.</summary>
    Friend NotInheritable Class TaggedData
        Implements ISnmpData
        Private ReadOnly m_Type As SnmpType
        Private ReadOnly m_Raw As Byte()

        Friend Sub New(type As SnmpType, raw As Byte())
            m_Type = type
            m_Raw = raw
        End Sub

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpData.TypeCode
            Get
                Return m_Type
            End Get
        End Property

        Public Function ToBytes() As Byte() Implements ISnmpData.ToBytes
            Return Tlv(m_Type, m_Raw)
        End Function

        Public Overrides Function ToString() As String
            Select Case m_Type
                Case SnmpType.Null : Return "Null"
                Case SnmpType.NoSuchObject, SnmpType.NoSuchInstance, SnmpType.EndOfMibView : Return m_Type.ToString()
                Case Else : Return Convert.ToHexString(m_Raw)
            End Select
        End Function
    End Class

    Friend Module DataFactory
        Friend ReadOnly NullData As ISnmpData = New TaggedData(SnmpType.Null, Array.Empty(Of Byte)())

        ''' <summary>Decodes a value from its tag and content.</summary>
        Friend Function Create(tag As Byte, content As Byte()) As ISnmpData
            Select Case CType(tag, SnmpType)
                Case SnmpType.Integer32 : Return New Integer32(CInt(ToSigned(content)))
                Case SnmpType.OctetString : Return New OctetString(content)
                Case SnmpType.ObjectIdentifier : Return ObjectIdentifier.Decode(content)
                Case SnmpType.IP : Return New IP(content)
                Case SnmpType.Counter32 : Return New Counter32(CUInt(ToUnsigned(content, 4)))
                Case SnmpType.Gauge32 : Return New Gauge32(CUInt(ToUnsigned(content, 4)))
                Case SnmpType.TimeTicks : Return New TimeTicks(CUInt(ToUnsigned(content, 4)))
                Case SnmpType.Counter64 : Return New Counter64(ToUnsigned(content, 8))
                Case Else : Return New TaggedData(CType(tag, SnmpType), content)
            End Select
        End Function
    End Module

    ''' <summary>A variable binding: an OID and its value (Null when none is given).</summary>
    Public NotInheritable Class Variable
        Public ReadOnly Property Id As ObjectIdentifier
        Public ReadOnly Property Data As ISnmpData

        Public Sub New(id As ObjectIdentifier)
            Me.New(id, Nothing)
        End Sub

        Public Sub New(id As ObjectIdentifier, data As ISnmpData)
            If id Is Nothing Then Throw New ArgumentNullException(NameOf(id))
            Me.Id = id
            Me.Data = If(data, NullData)
        End Sub

        Friend Function ToBytes() As Byte()
            Return Constructed(SnmpType.Sequence, Id.ToBytes(), Data.ToBytes())
        End Function

        Friend Shared Function ListToBytes(variables As IEnumerable(Of Variable)) As Byte()
            Return Constructed(SnmpType.Sequence, If(variables, Enumerable.Empty(Of Variable)()).Select(Function(v) v.ToBytes()).ToArray())
        End Function

        Friend Shared Function ListFrom(content As Byte()) As IList(Of Variable)
            Dim list As New List(Of Variable)
            Dim r As New BerReader(content)
            Do Until r.AtEnd
                Dim inner As New BerReader(r.Expect(SnmpType.Sequence))
                Dim id = ObjectIdentifier.Decode(inner.Expect(SnmpType.ObjectIdentifier))
                Dim tag As Byte
                Dim value = inner.Read(tag)
                list.Add(New Variable(id, Create(tag, value)))
            Loop
            Return list
        End Function

        Public Overrides Function ToString() As String
            Return Id.ToString() & "; " & Data.TypeCode.ToString() & ": " & Data.ToString()
        End Function
    End Class

End Namespace
