Imports ProtoBuf
''' <summary>
''' One configuration property of a tag or configuration item, as ClassOASProperties fills it.
''' Members 1 to 8 follow the order of the legacy object array (name, description, help, type,
''' value, input type, binding, units).
''' </summary>
<Serializable, ProtoContract>
Friend Class OAS_Property
    <ProtoMember(1)> Friend Property Name As String
    <ProtoMember(2)> Friend Property Description As String
    <ProtoMember(3)> Friend Property Help As String
    <ProtoMember(4)> Friend Property PropertyType As String
    <ProtoMember(5)> Friend Property OASValue As OAS_Value
    <ProtoMember(6)> Friend Property InputType As Integer
    <ProtoMember(7)> Friend Property Binding As String
    <ProtoMember(8)> Friend Property Units As String
End Class
