Imports ProtoBuf
''' <summary>
''' One program or tag found by browsing an Allen-Bradley Logix controller.
''' </summary>
<Serializable, ProtoContract>
Friend Class AB_Browse_Tag
    <ProtoMember(1)> Friend Property ProgramAndTag As String
    <ProtoMember(2)> Friend Property Tag As String
    <ProtoMember(3)> Friend Property LogixType As String
End Class

''' <summary>
''' Reply to an Allen-Bradley browse: the programs or tags found, or why the browse failed.
''' </summary>
<Serializable, ProtoContract>
Friend Class AB_Browse_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property ABTags As AB_Browse_Tag()
End Class
