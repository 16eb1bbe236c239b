Imports ProtoBuf
''' <summary>
''' Outcome of a command that returns no data: Success, or the reason it failed.
''' </summary>
<Serializable, ProtoContract>
Friend Class Result_And_ErrorString
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
End Class
