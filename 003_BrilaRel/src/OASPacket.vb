Imports ProtoBuf
''' <summary>
''' The envelope of every protobuf request on the binary API: the command number and its
''' serialized arguments. Version 2 adds the Live Data Cloud routing fields. Members keep the order
''' of the legacy object array: version, mode, host, GUID, command, data.
''' </summary>
<Serializable, ProtoContract>
Friend Class OASPacket
    ''' <summary>
    ''' A client asks for relaying with 1; the relaying node marks the packet SubNode or
    ''' ReturnPath. Hosting data is fetched with 4 and set with 5.
    ''' </summary>
    Friend Enum _LDCMode
        NotUsed = 0
        SubNode = 1
        ReturnPath = 2
        GetHostingData = 4
        SetHostingData = 5
    End Enum

    <ProtoMember(1)> Friend Property Version As Short
    Private m_LDCMode As Integer
    <ProtoMember(2)> Friend Property LDCMode As Integer
        Get
            Return m_LDCMode
        End Get
        Set(value As Integer)
            m_LDCMode = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property LDCHost As String
    <ProtoMember(4)> Friend Property SendingGUID As String
    <ProtoMember(5)> Friend Property CommandNumber As Integer
    <ProtoMember(6)> Friend Property DataAsBytes As Byte()
End Class
