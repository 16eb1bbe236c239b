' Reply contract: Success and ErrorString report the outcome, while the string and CSV_DB_Fields
' arrays carry the exported data.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class CSV_DB_With_Fields_Export
    Public Sub New()
    End Sub
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property CSVDBStrings As String()
    <ProtoMember(4)> Friend Property CSVDBFields As CSV_DB_Fields()

End Class
