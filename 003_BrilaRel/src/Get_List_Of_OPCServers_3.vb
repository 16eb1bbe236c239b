' Request message serialized with protobuf-net under tags 1 to 5: the version, the UEP
' credentials, a node name, the sending application GUID and a spec version. UserName and
' EncryptedPassword are untagged views onto UEP that return an empty string while UEP is Nothing.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class Get_List_Of_OPCServers_3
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
            ' Writing a password before any name builds UEP with an empty name, so neither setter
            ' leaves UEP as Nothing.
            If (UEP Is Nothing) Then UEP = New U_EP("", value) : Return
            UEP.EncryptedPassword = value
        End Set
    End Property

    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String
    <ProtoBuf.ProtoMember(4)> Friend Property SendAppGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property SpecVersion As Integer
#End Region
End Class
