' Carries a remote SCADA hosting setting as protobuf-net fields: an EnableHosting flag, the server
' node name and the hosting name, plus Version and UEP. UserName and EncryptedPassword have no
' ProtoMember tag and work only through UEP.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Remote_SCADA_Host_Server
    Public Sub New()
    End Sub
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property EnableHosting As Boolean
    <ProtoMember(4)> Friend Property ServerNodeName As String
    <ProtoMember(5)> Friend Property RemoteSCADAHostingName As String

    Friend Property UserName As String
        Get
            ' Returns an empty string when UEP was never set, such as in a freshly constructed
            ' object.
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(ByVal value As String)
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
            ' The password alone creates UEP with an empty user name argument; otherwise only the
            ' existing instance's password changes.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class
