' Carries a get-properties request for Name with a ConvertPropertiesVersion number and a ReturnAll
' flag, plus Version and UEP. UserName and EncryptedPassword are untagged, so they are not
' serialized and only delegate to UEP.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Get_Properties
    Public Sub New()
    End Sub
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property Name As String
    ''' <summary>
    ''' Stored as a plain integer field; its meaning depends on the receiving side.
    ''' </summary>
    <ProtoMember(4)> Friend Property ConvertPropertiesVersion As Integer
    <ProtoMember(5)> Friend Property ReturnAll As Boolean

    Friend Property UserName As String
        Get
            ' A missing UEP reads as an empty user name rather than failing.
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
            ' Without UEP, the password is stored in a new instance whose user name argument is
            ' empty.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class
