Imports ProtoBuf

' Messages of a client node that reads tag values from another node (ClassClientNetworkNode,
' ClassClientTagsHostData).

''' <summary>
''' Asks a node for its version, the packet rate for clients and the client's numeric ID.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_Version_And_Client_Packet_Rate
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property ClientIDGUID As String
End Class

''' <summary>
''' Reply to Get_Version_And_Client_Packet_Rate. OASVersion below 1 means no usable reply.
''' </summary>
<Serializable, ProtoContract>
Friend Class Response_GetVersionAndClientPacketRate
    <ProtoMember(1)> Friend Property OASVersion As Integer
    <ProtoMember(2)> Friend Property ClientPacketRate As Integer
    <ProtoMember(3)> Friend Property ClientID As Integer
End Class

''' <summary>
''' A client instance with a flag.
''' </summary>
<Serializable, ProtoContract>
Friend Class Version_GUID_Bool
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property GUID As String
    <ProtoMember(3)> Friend Property BoolVal As Boolean
End Class

''' <summary>
''' A client polls its tag values by numeric client ID.
''' </summary>
<Serializable, ProtoContract>
Friend Class Version_Int_Version
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property IntVal As Integer
    <ProtoMember(3)> Friend Property ClientVersion As Integer
End Class

''' <summary>
''' A client polls its tag values by instance ID.
''' </summary>
<Serializable, ProtoContract>
Friend Class Version_GUID_Version
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property InstanceGUID As String
    <ProtoMember(3)> Friend Property ClientVersion As Integer
End Class

''' <summary>
''' The tag values queued for one client. The client checks ClientIDAsNumber or InstanceGUID.
''' </summary>
<Serializable, ProtoContract>
Friend Class Client_Tag_Data
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property LicenseNumber As Integer
    <ProtoMember(3)> Friend Property PacketType As Integer
    <ProtoMember(4)> Friend Property InstanceGUID As String
    <ProtoMember(5)> Friend Property ClientIDAsNumber As Integer
    <ProtoMember(6)> Friend Property OASTagValues As OAS_Tag_Value()
End Class

''' <summary>
''' A client registers the tags it reads.
''' </summary>
<Serializable, ProtoContract>
Friend Class Refresh_Client_Tag_Data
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
    <ProtoMember(3)> Friend Property InstanceGUID As String
    <ProtoMember(4)> Friend Property Tags As String()
    <ProtoMember(5)> Friend Property WatchDogRate As Integer
    <ProtoMember(6)> Friend Property RefreshAll As Boolean
    <ProtoMember(7)> Friend Property ClientVersion As Integer
End Class

''' <summary>
''' Values to write, at the same index as their tag names.
''' </summary>
<Serializable, ProtoContract>
Friend Class Write_Tag_Values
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
    <ProtoMember(3)> Friend Property TagNames As String()
    <ProtoMember(4)> Friend Property OASValues As OAS_Value()
End Class
