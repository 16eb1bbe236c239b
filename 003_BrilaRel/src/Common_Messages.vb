Imports ProtoBuf

' Requests and results shared by several calls of the binary API.

''' <summary>
''' A request with no arguments besides the credentials.
''' </summary>
<Serializable, ProtoContract>
Friend Class Ver_User_Pass
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
End Class

''' <summary>
''' A request with one string.
''' </summary>
<Serializable, ProtoContract>
Friend Class Ver_User_Pass_String
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property StringValue As String
End Class

''' <summary>
''' A request with one string (an instance ID).
''' </summary>
<Serializable, ProtoContract>
Friend Class Version_String
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property TheString As String
End Class

''' <summary>
''' An engine update sent to a node: the engine and update archives and their folder names.
''' </summary>
<Serializable, ProtoContract>
Friend Class Update_Version
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property OASBytes As Byte()
    <ProtoMember(4)> Friend Property UpdateBytes As Byte()
    <ProtoMember(5)> Friend Property EngineZipSubDirectory As String
    <ProtoMember(6)> Friend Property UpdateZipSubDirectory As String
End Class

''' <summary>
''' A string result ("Success" or an error) with a flag.
''' </summary>
<Serializable, ProtoContract>
Friend Class String_Bool
    <ProtoMember(1)> Friend Property StringValue As String
    <ProtoMember(2)> Friend Property BoolValue As Boolean
End Class

''' <summary>
''' A list of strings.
''' </summary>
<Serializable, ProtoContract>
Friend Class Strings_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property theStrings As String()
End Class

''' <summary>
''' Two lists of strings indexed together.
''' </summary>
<Serializable, ProtoContract>
Friend Class Strings_2_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property Strings1 As String()
    <ProtoMember(4)> Friend Property Strings2 As String()
End Class

''' <summary>
''' A string (a database connection instance) with values.
''' </summary>
<Serializable, ProtoContract>
Friend Class String_OASValues
    <ProtoMember(1)> Friend Property theString As String
    <ProtoMember(2)> Friend Property OASValues As OAS_Value()
End Class

''' <summary>
''' A legacy object-array call carried in a protobuf packet.
''' </summary>
<Serializable, ProtoContract>
Friend Class Classic_Wrapped
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property DataBytes As Byte()
End Class

''' <summary>
''' The remote SCADA hosting nodes connected to a node.
''' </summary>
<Serializable, ProtoContract>
Friend Class Connected_Nodes
    <ProtoMember(1)> Friend Property Result As String
    <ProtoMember(2)> Friend Property Nodes As String()
End Class

''' <summary>
''' One tag with its type, trend flag, alarm limit flags and range.
''' </summary>
<Serializable, ProtoContract>
Friend Class Tag_And_Properties
    <ProtoMember(1)> Friend Property TagName As String
    <ProtoMember(2)> Friend Property DataType As String
    <ProtoMember(3)> Friend Property IsTrendPoint As Boolean
    <ProtoMember(4)> Friend Property IsHighHighAlarmLimit As Boolean
    <ProtoMember(5)> Friend Property IsHighAlarmLimit As Boolean
    <ProtoMember(6)> Friend Property IsLowAlarmLimit As Boolean
    <ProtoMember(7)> Friend Property IsLowLowAlarmLimit As Boolean
    <ProtoMember(8)> Friend Property IsDigitalAlarmLimit As Boolean
    <ProtoMember(9)> Friend Property IsROCAlarmLimit As Boolean
    <ProtoMember(10)> Friend Property HighRange As Double
    <ProtoMember(11)> Friend Property LowRange As Double
End Class

''' <summary>
''' The tags of a group with their properties; Result is "Success" or "Error".
''' </summary>
<Serializable, ProtoContract>
Friend Class Tags_And_Properties
    <ProtoMember(1)> Friend Property Result As String
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property TagsAndProps As Tag_And_Properties()
End Class

''' <summary>
''' A web request for the tags of a group forwarded to a node.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_Web_Tags_And_Properties
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoMember(4)> Friend Property GetAllTagNames As Boolean
    <ProtoMember(5)> Friend Property VersionForCall As Integer
End Class
