' Defines one audit record as a protobuf-net contract: who acted and from where, the operation and
' its target, the values before and after, and the hash bytes of a prior entry. Strings default to
' empty, enums to Unknown and Version to 1.
Imports System
Imports System.Security.Cryptography
Imports System.Collections.Concurrent

Imports ProtoBuf

<ProtoContract>
Friend Class AuditEntry
    ''' <summary>
    ''' Protobuf identifies each value by its member number, not its name, so numbers 1 to 14 must
    ''' stay fixed once entries have been written.
    ''' </summary>
    <ProtoMember(1)>
    Public Property Version As Integer = 1
    <ProtoMember(2)>
    Public Property TimestampUtcTicks As Long
    <ProtoMember(3)>
    Public Property User As String = ""
    <ProtoMember(4)>
    Public Property Source As AuditSource = AuditSource.Unknown
    <ProtoMember(5)>
    Public Property NetworkNode As String = ""
    <ProtoMember(6)>
    Public Property RemoteSCADAHost As String = ""
    <ProtoMember(7)>
    Public Property Operation As AuditOp = AuditOp.Unknown
    <ProtoMember(8)>
    Public Property TargetType As String = ""
    <ProtoMember(9)>
    Public Property TargetName As String = ""
    <ProtoMember(10)>
    Public Property Description As String = ""
    <ProtoMember(11)>
    Public Property BeforeValue As String = ""
    <ProtoMember(12)>
    Public Property AfterValue As String = ""
    <ProtoMember(13)>
    Public Property ClientIP As String = ""
    <ProtoMember(14)>
    Public Property PriorEntryHash As Byte() = Array.Empty(Of Byte)()
End Class
