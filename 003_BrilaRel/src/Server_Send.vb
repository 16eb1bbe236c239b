Imports ProtoBuf

''' <summary>
''' Protobuf message for client send (handshake initiation)
''' </summary>
<ProtoContract>
Public Class Client_Send
    <ProtoMember(1)> Public Property Version As Integer
    <ProtoMember(2)> Public Property ClientHandshake As Integer
    <ProtoMember(3)> Public Property Handshake As Integer
    <ProtoMember(4)> Public Property Length As Integer
End Class

''' <summary>
''' Protobuf message for server response
''' </summary>
<ProtoContract>
Public Class Server_Send
    <ProtoMember(1)> Public Property Version As Integer
    <ProtoMember(2)> Public Property OASVersion As Short
    <ProtoMember(3)> Public Property Handshake As Integer
    <ProtoMember(4)> Public Property Offset As Short
    <ProtoMember(5)> Public Property Length As Integer
End Class
