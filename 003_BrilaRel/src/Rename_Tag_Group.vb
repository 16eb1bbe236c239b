' Carries a request to rename a tag group from OldGroupName to NewGroupName under ReferenceGroup,
' with Version and UEP as numbered protobuf-net fields. UserName and EncryptedPassword are
' untagged and delegate to UEP.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Rename_Tag_Group
    Public Sub New()
    End Sub
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property OldGroupName As String
    <ProtoMember(4)> Friend Property NewGroupName As String
    <ProtoMember(5)> Friend Property ReferenceGroup As String

    Friend Property UserName As String
        Get
            ' An unset UEP makes both credential getters return an empty string.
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
            ' Setting the password before any user name creates UEP with an empty user name
            ' argument.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class
