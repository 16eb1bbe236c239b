' Bundles a Name with string Names and OAS_Value entries as three protobuf-net fields.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Name_Names_OASValues
    <ProtoMember(1)> Friend Property Name As String
    <ProtoMember(2)> Friend Property Names As String()
    <ProtoMember(3)> Friend Property OASValues() As OAS_Value()
End Class
