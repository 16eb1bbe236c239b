' Reply message serialized by protobuf-net under tags 1 to 6: a success flag, error text, an array
' of valid levels and three single level numbers.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class Valid_Isa95_Levels_Result
#Region "Properties"
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)> Friend Property ValidLevels As Integer()
    <ProtoBuf.ProtoMember(4)> Friend Property CurrentLevel As Integer
    <ProtoBuf.ProtoMember(5)> Friend Property ParentLevel As Integer
    <ProtoBuf.ProtoMember(6)> Friend Property MinLevelFromChildren As Integer
#End Region
End Class
