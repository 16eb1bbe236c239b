' Request contract holding CSV database strings and per-database CSV_DB_Fields entries beside
' Version and UEP. UserName and EncryptedPassword are untagged and forward to UEP.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class CSV_DB_With_Fields
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property CSVDBStrings As String()
    <ProtoMember(4)> Friend Property CSVDBFields As CSV_DB_Fields()

    Friend Property UserName As String
        Get
            ' An absent UEP reads as an empty string rather than raising an error, so callers need
            ' no null check.
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(ByVal value As String)
            ' With no UEP yet, a new one is built from the given user name and an empty password
            ' argument.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class
