' Reply message for an OPC UA browse, serialized by protobuf-net: a success flag, error text and a
' version, then string arrays for folders and variables under tags 4 to 11.
Imports ProtoBuf

<ProtoBuf.ProtoContract()> _
<System.Serializable()> _
Friend Class OPC_UA_Browse_Result
#Region "Properties"
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)> Friend Property Version As Short

    ''' <summary>
    ''' Each array is a repeated field, so an empty one writes nothing and may come back as Nothing.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property FolderNames As String()
    <ProtoBuf.ProtoMember(5)> Friend Property FolderNodeIDs As String()
    <ProtoBuf.ProtoMember(6)> Friend Property VariableNames As String()
    <ProtoBuf.ProtoMember(7)> Friend Property VariableNodeIDs As String()
    <ProtoBuf.ProtoMember(8)> Friend Property VariableNamespaces As String()
    <ProtoBuf.ProtoMember(9)> Friend Property VariableDescriptions As String()
    <ProtoBuf.ProtoMember(10)> Friend Property VariableDataTypes As String()
    <ProtoBuf.ProtoMember(11)> Friend Property VariableIdTypes As String()

#End Region
End Class
