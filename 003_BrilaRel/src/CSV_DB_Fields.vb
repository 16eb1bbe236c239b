' Pairs one database name with its CSV strings as two protobuf-net fields.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class CSV_DB_Fields
    Public Sub New()
    End Sub
    <ProtoMember(1)> Friend Property DBName As String
    <ProtoMember(2)> Friend Property CSVStrings As String()

End Class
