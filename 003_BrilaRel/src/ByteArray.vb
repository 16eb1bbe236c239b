Imports ProtoBuf

''' <summary>
''' Class used to house byte array. This information is sent back from server to client.
''' </summary>
<Serializable>
<ProtoContract>
Friend Class ByteArray
    ''' <summary>
    ''' The data to be sent back.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ProtoMember(1)>
    Friend Property DataAsBytes() As Byte()

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Constructor used to convert the data to send over as byte array.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New(TheByteArray As Byte())
        DataAsBytes = TheByteArray
    End Sub
End Class
