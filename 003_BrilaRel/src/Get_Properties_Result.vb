Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Get_Properties_Result
    ''' <summary>
    ''' Success and ErrorString use tags 1 and 2; a False result may carry no Names or
    ''' OASValues, which then arrive as Nothing.
    ''' </summary>
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property Names As String()
    <ProtoMember(4)> Friend Property OASValues() As OAS_Value()

End Class
