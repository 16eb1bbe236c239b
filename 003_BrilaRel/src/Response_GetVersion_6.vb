Imports ProtoBuf
''' <summary>
''' Reply to GetVersion with argument 6: the engine's protocol version number (below 1 when the
''' reply is not usable), its assembly version and the platform it runs on.
''' </summary>
<Serializable, ProtoContract>
Friend Class Response_GetVersion_6
    <ProtoMember(1)> Friend Property OASVersion As Integer
    <ProtoMember(2)> Friend Property AssemblyVersion As String
    <ProtoMember(3)> Friend Property IsNetCore As Boolean
    <ProtoMember(4)> Friend Property LinuxOS As Boolean
    <ProtoMember(5)> Friend Property ProcessorType As String
End Class
