' Carries a set-properties request for Name with item names, OAS_Value entries, an Adding flag,
' String1 and the changed property names as protobuf-net fields.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Config_SetProperties
    Public Sub New()
    End Sub
    <ProtoMember(1)> Friend Property Name As String
    <ProtoMember(2)> Friend Property ItemNames As String()
    <ProtoMember(3)> Friend Property OASValues() As OAS_Value()
    <ProtoMember(4)> Friend Property Adding As Boolean
    <ProtoMember(5)> Friend Property String1 As String
    <ProtoMember(6)> Friend Property ChangedPropertyNames As String()

End Class
