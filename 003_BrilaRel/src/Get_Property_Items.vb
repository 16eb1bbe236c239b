' Request message for protobuf-net with a version, UEP credentials, a node, the sending GUID, a
' server name, a full item path and a Boolean array under tags 1 to 7. UserName and
' EncryptedPassword are untagged, and they only read and write through UEP, creating it on first
' write.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class Get_Property_Items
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

    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String
    <ProtoBuf.ProtoMember(4)> Friend Property SendAppGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property ServerName As String
    <ProtoBuf.ProtoMember(6)> Friend Property FullItemPath As String
    ''' <summary>
    ''' This is serialized as a repeated field, and an empty array writes no elements, so a receiver
    ''' may see Nothing rather than an empty array.
    ''' </summary>
    <ProtoBuf.ProtoMember(7)> Friend Property PropertiesToReturn() As Boolean()
#End Region
End Class
