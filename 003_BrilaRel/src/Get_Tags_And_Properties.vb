' Request message for protobuf-net carrying a version, UEP credentials, a reference group, two
' flags and a browse type string under tags 1 to 6. UserName and EncryptedPassword have no tag and
' forward to UEP.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class Get_Tags_And_Properties
#Region "Properties"

    Private _Version As Short
    <ProtoBuf.ProtoMember(1)> Friend Property Version() As Short
        Get
            Return _Version
        End Get
        Set(ByVal value As Short)
            _Version = value
        End Set
    End Property

    <ProtoBuf.ProtoMember(2)> Friend Property UEP() As U_EP
    Friend Property UserName() As String
        Get
            ' While UEP is Nothing both getters return an empty string instead of failing, so
            ' callers can read them on a deserialized message that had no tag 2.
            If (UEP Is Nothing) Then Return ""
            Return UEP.UserName
        End Get
        Set(ByVal value As String)
            If (UEP Is Nothing) Then UEP = New U_EP(value, "") : Return
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword() As String
        Get
            If (UEP Is Nothing) Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(ByVal value As String)
            If (UEP Is Nothing) Then UEP = New U_EP("", value) : Return
            UEP.EncryptedPassword = value
        End Set
    End Property

    <ProtoBuf.ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoBuf.ProtoMember(4)> Friend Property GetAllTagNames As Boolean
    <ProtoBuf.ProtoMember(5)> Friend Property DirectCall As Boolean
    <ProtoBuf.ProtoMember(6)> Friend Property BrowseType As String
#End Region
End Class
