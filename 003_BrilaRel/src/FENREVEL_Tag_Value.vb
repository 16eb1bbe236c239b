' Protobuf-net contract that pairs a tag name with its encoded value, a timestamp, a Boolean
' quality flag and an integer OPC quality.
Imports ProtoBuf

<Serializable, ProtoContract()> Friend Class OAS_Tag_Value
    <ProtoMember(1)> Friend Property TagName As String
    <ProtoMember(2)> Friend Property OASValue As OAS_Value
    <ProtoMember(3)> Friend Property Timestamp As Date
    <ProtoMember(4)> Friend Property Quality As Boolean
    <ProtoMember(5)> Friend Property OPCQuality As Integer
End Class
