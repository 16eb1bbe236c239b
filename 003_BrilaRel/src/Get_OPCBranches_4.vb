' Request message for protobuf-net holding a version, UEP credentials, a node, the sending GUID, a
' server name and a reference path under tags 1 to 6. Only UEP carries the credentials on the
' wire, since UserName and EncryptedPassword have no tag and forward to it.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class Get_OPCBranches_4
#Region "Properties"

    Private _Version As Short
    ''' <summary>
    ''' Tag numbers are the wire identity of each field, so renumbering or reusing one breaks
    ''' reading data written with the old numbers.
    ''' </summary>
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
    <ProtoBuf.ProtoMember(6)> Friend Property ReferencePath As String
#End Region
End Class
