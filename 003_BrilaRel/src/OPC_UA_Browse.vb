' Request message for protobuf-net describing an OPC UA browse: the server URL and endpoint,
' security and certificate flags, a domain name override, the starting node ID, filtering flags
' and an OPC UA username and password, under tags 3 to 13 after the version and UEP. Two separate
' credential sets travel here: UEP, reached through the untagged UserName and EncryptedPassword
' properties, and the tagged OPCUAUsername and OPCUAPassword strings.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class OPC_UA_Browse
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
            ' Creating UEP here with an empty password means a later EncryptedPassword write
            ' updates this object instead of replacing it.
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

    <ProtoBuf.ProtoMember(3)> Friend Property ServerURL As String
    <ProtoBuf.ProtoMember(4)> Friend Property EndPoint As String
    <ProtoBuf.ProtoMember(5)> Friend Property UseSecurtiy As Boolean
    <ProtoBuf.ProtoMember(6)> Friend Property DomainNameSecurityOverride As String
    <ProtoBuf.ProtoMember(7)> Friend Property StartingNodeID As String
    <ProtoBuf.ProtoMember(8)> Friend Property GetOnlyVariables As Boolean
    <ProtoBuf.ProtoMember(9)> Friend Property UseUsername As Boolean
    <ProtoBuf.ProtoMember(10)> Friend Property OPCUAUsername As String
    <ProtoBuf.ProtoMember(11)> Friend Property OPCUAPassword As String
    <ProtoBuf.ProtoMember(12)> Friend Property GetAllItems As Boolean
    <ProtoBuf.ProtoMember(13)> Friend Property AllowInvalidCertificate As Boolean

#End Region
End Class
