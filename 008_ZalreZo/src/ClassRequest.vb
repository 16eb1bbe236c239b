Imports BrilaRel

''' <summary>
''' Class that holds the information about the Form Request and RequestObject
''' </summary>
Friend Class ClassRequest

    ''' <summary>
    ''' Holds the GUID of the Request Object
    ''' </summary>
    Friend GUID As String

    ''' <summary>
    ''' Holds the Request Object the Form made
    ''' </summary>
    Friend RequestObject As Object

    ''' <summary>
    ''' Holds the Request Type
    ''' </summary>
    Friend RequestType As String

    ''' <summary>
    ''' Holds the Protobuf packet if it was sent with the Request
    ''' </summary>
    Friend ProtobufPacket As OASPacket


    ' Constructor
    Friend Sub New(ByVal NewGUID As String,
                   ByVal NewRequestObject As Object,
                   ByVal NewRequestType As String,
                   ByVal NewProtobufPacket As OASPacket)

        ' All four values are stored as given, with no checks on GUID or request type.
        GUID = NewGUID
        RequestObject = NewRequestObject
        RequestType = NewRequestType
        ' ProtobufPacket may be Nothing when the request carried no packet, so check before use.
        ProtobufPacket = NewProtobufPacket

    End Sub

End Class
