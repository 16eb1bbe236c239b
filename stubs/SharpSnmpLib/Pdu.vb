' Stands in for the PDU types of the Lextm.SharpSnmpLib library: ISnmpPdu, ResponsePdu and
' ReportPdu, and the other PDUs (get, get-next, get-bulk, set, inform, v1/v2 trap) the messages
' carry, with their BER encoding (RFC 1157, RFC 3416).
Imports System.IO
Imports System.Net

Namespace Lextm.SharpSnmpLib

    Public Interface ISnmpPdu
        ReadOnly Property TypeCode As SnmpType
        ReadOnly Property RequestId As Integer32
        ''' <summary>error-status (non-repeaters in a get-bulk).</summary>
        ReadOnly Property ErrorStatus As Integer32
        ''' <summary>error-index (max-repetitions in a get-bulk).</summary>
        ReadOnly Property ErrorIndex As Integer32
        ReadOnly Property Variables As IList(Of Variable)
        Function ToBytes() As Byte()
    End Interface

    ''' <summary>Every PDU but the v1 trap: request-id, two integers, variable bindings.</summary>
    Public Class GenericPdu
        Implements ISnmpPdu

        Friend Sub New(type As SnmpType, requestId As Integer, field2 As Integer, field3 As Integer, variables As IList(Of Variable))
            TypeCode = type
            Me.RequestId = New Integer32(requestId)
            ErrorStatus = New Integer32(field2)
            ErrorIndex = New Integer32(field3)
            ' A null variables list becomes an empty list here, whereas the library's PDU
            ' constructors throw ArgumentNullException for null variables.
            Me.Variables = If(variables, New List(Of Variable))
        End Sub

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpPdu.TypeCode
        Public ReadOnly Property RequestId As Integer32 Implements ISnmpPdu.RequestId
        Public ReadOnly Property ErrorStatus As Integer32 Implements ISnmpPdu.ErrorStatus
        Public ReadOnly Property ErrorIndex As Integer32 Implements ISnmpPdu.ErrorIndex
        Public ReadOnly Property Variables As IList(Of Variable) Implements ISnmpPdu.Variables

        Public Function ToBytes() As Byte() Implements ISnmpPdu.ToBytes
            Return Constructed(TypeCode, RequestId.ToBytes(), ErrorStatus.ToBytes(), ErrorIndex.ToBytes(), Variable.ListToBytes(Variables))
        End Function

        Friend Shared Function Decode(type As SnmpType, content As Byte()) As ISnmpPdu
            Dim r As New BerReader(content)
            If type = SnmpType.TrapV1Pdu Then Return TrapV1Pdu.Decode(r)
            Dim id = r.ReadInteger(), f2 = r.ReadInteger(), f3 = r.ReadInteger()
            Return New GenericPdu(type, id, f2, f3, Variable.ListFrom(r.Expect(SnmpType.Sequence)))
        End Function
    End Class

    Public NotInheritable Class ResponsePdu
        Inherits GenericPdu

        Public Sub New(requestId As Integer, errorStatus As ErrorCode, errorIndex As Integer, variables As IList(Of Variable))
            MyBase.New(SnmpType.ResponsePdu, requestId, errorStatus, errorIndex, variables)
        End Sub
    End Class

    Public NotInheritable Class ReportPdu
        Inherits GenericPdu

        Public Sub New(requestId As Integer, errorStatus As ErrorCode, errorIndex As Integer, variables As IList(Of Variable))
            MyBase.New(SnmpType.ReportPdu, requestId, errorStatus, errorIndex, variables)
        End Sub
    End Class

    ''' <summary>The SNMPv1 Trap-PDU: enterprise, agent-addr, generic-trap, specific-trap,
    ''' time-stamp, variable bindings.</summary>
    Friend NotInheritable Class TrapV1Pdu
        Implements ISnmpPdu

        ''' <summary>
        ''' These members and the class are Friend, and only Decode builds an instance; the
        ''' library's TrapV1Pdu is a public class with a public constructor and read-only
        ''' properties.
        ''' </summary>
        Friend Enterprise As ObjectIdentifier
        Friend AgentAddress As IPAddress
        Friend Generic As GenericCode
        Friend Specific As Integer
        Friend TimeStamp As UInteger
        Private m_Variables As IList(Of Variable)

        Friend Shared Function Decode(r As BerReader) As TrapV1Pdu
            Dim p As New TrapV1Pdu
            p.Enterprise = ObjectIdentifier.Decode(r.Expect(SnmpType.ObjectIdentifier))
            p.AgentAddress = New IPAddress(r.Expect(SnmpType.IP))
            p.Generic = CType(r.ReadInteger(), GenericCode)
            p.Specific = r.ReadInteger()
            p.TimeStamp = CUInt(ToUnsigned(r.Expect(SnmpType.TimeTicks), 4))
            p.m_Variables = Variable.ListFrom(r.Expect(SnmpType.Sequence))
            Return p
        End Function

        Public ReadOnly Property TypeCode As SnmpType Implements ISnmpPdu.TypeCode
            Get
                Return SnmpType.TrapV1Pdu
            End Get
        End Property
        ''' <summary>
        ''' RequestId, ErrorStatus and ErrorIndex read as zero here, whereas the library's TrapV1Pdu
        ''' throws NotSupportedException from all three, since a v1 trap carries none of them.
        ''' </summary>
        Public ReadOnly Property RequestId As Integer32 = New Integer32(0) Implements ISnmpPdu.RequestId
        Public ReadOnly Property ErrorStatus As Integer32 = New Integer32(0) Implements ISnmpPdu.ErrorStatus
        Public ReadOnly Property ErrorIndex As Integer32 = New Integer32(0) Implements ISnmpPdu.ErrorIndex
        Public ReadOnly Property Variables As IList(Of Variable) Implements ISnmpPdu.Variables
            Get
                Return m_Variables
            End Get
        End Property

        Public Function ToBytes() As Byte() Implements ISnmpPdu.ToBytes
            Return Constructed(SnmpType.TrapV1Pdu, Enterprise.ToBytes(), New IP(AgentAddress.GetAddressBytes()).ToBytes(),
                               IntegerTlv(Generic), IntegerTlv(Specific), New TimeTicks(TimeStamp).ToBytes(), Variable.ListToBytes(m_Variables))
        End Function
    End Class

End Namespace
