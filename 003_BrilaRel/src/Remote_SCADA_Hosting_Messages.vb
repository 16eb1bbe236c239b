Imports ProtoBuf

' Messages of a remote SCADA hosting connection (ClassRemoteSCADAHostServer): the hosted node fetches
' the calls queued for it and returns their replies.

''' <summary>
''' A queued call: ForceOld runs it as a legacy call.
''' </summary>
<Serializable, ProtoContract>
Friend Class GUID_And_Bytes_Force_Old
    <ProtoMember(1)> Friend Property GUID As String
    <ProtoMember(2)> Friend Property DataAsBytes As Byte()
    <ProtoMember(3)> Friend Property ForceOld As Boolean
End Class

''' <summary>
''' Fetches the calls queued for a hosted instance.
''' </summary>
<Serializable, ProtoContract>
Friend Class Request_GetRemoteSCADAHostingData
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property InstanceGUID As String
End Class

''' <summary>
''' The calls queued for a hosted instance.
''' </summary>
<Serializable, ProtoContract>
Friend Class Response_GetRemoteSCADAHostingData
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property GUIDBytesForceOld As GUID_And_Bytes_Force_Old()
End Class

''' <summary>
''' The replies to the fetched calls, under the same GUIDs.
''' </summary>
<Serializable, ProtoContract>
Friend Class Request_SetRemoteSCADAHostingData
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property GUIDAndBytes As GUID_And_Bytes()
End Class
