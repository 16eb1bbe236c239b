' Request message serialized with protobuf-net, carrying a version, a credentials object in UEP
' and a reference group under tags 1, 2 and 3. UserName and EncryptedPassword have no tag and only
' read or write through UEP.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class Get_Groups_Extended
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
            If (UEP Is Nothing) Then Return ""
            Return UEP.UserName
        End Get
        Set(ByVal value As String)
            ' The first write builds UEP with an empty password, and a later EncryptedPassword
            ' write then fills that same object.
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
#End Region
End Class
