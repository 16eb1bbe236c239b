' Carries a group-name request as protobuf-net fields: Version, UEP, a reference group, a browse
' type and a GetAllGroupNames flag. UserName and EncryptedPassword are untagged, so they never
' travel themselves and only reach the wire through UEP.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Get_Group_Names
    Public Sub New()
    End Sub
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoMember(4)> Friend Property BrowseType As String
    <ProtoMember(5)> Friend Property GetAllGroupNames As Boolean


    Friend Property UserName As String
        Get
            ' Reading either credential before UEP exists yields an empty string, not an error.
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
            ' Setting the password first creates UEP with an empty user name argument; a later
            ' UserName set then updates that same instance.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class
