Imports ProtoBuf
''' <summary>
''' User name and encrypted password, carried as member 2 (UEP) of the request messages. The
''' EncryptedPassword is what ABFunctions.ComputeABAsString gives, or the encrypted password itself.
''' </summary>
<Serializable, ProtoContract>
Friend Class U_EP
    <ProtoMember(1)> Friend Property UserName As String
    <ProtoMember(2)> Friend Property EncryptedPassword As String

    Friend Sub New()
    End Sub

    Friend Sub New(NewUserName As String, NewEncryptedPassword As String)
        UserName = NewUserName
        EncryptedPassword = NewEncryptedPassword
    End Sub
End Class
