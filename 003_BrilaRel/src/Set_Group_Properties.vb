' Request message for protobuf-net that carries a version, UEP credentials, a group path and a
' GroupInfo object under tags 1 to 4. UserName and EncryptedPassword have no tag, return an empty
' string when there is no UEP, and create UEP on first write.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class Set_Group_Properties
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

    <ProtoBuf.ProtoMember(3)> Friend Property GroupPath As String
    ''' <summary>
    ''' GroupInfo is written as a nested message, so its own members have to be serializable by
    ''' protobuf-net.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property Properties As GroupInfo
#End Region
End Class
