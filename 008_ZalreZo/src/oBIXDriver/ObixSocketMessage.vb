Namespace oBIXDriver

    ''' <summary>
    ''' One whole message received on a WebSocket, or the close that ended the connection.
    ''' </summary>
    Friend NotInheritable Class ObixSocketMessage

        Public Property Kind As ObixSocketMessageKind

        ''' <summary>The bytes of the message; empty for a close, and for a message over the limit
        ''' the bytes read before the limit was passed.</summary>
        Public Property Bytes As Byte() = Array.Empty(Of Byte)()

        ''' <summary>The close status the server sent; Nothing when it sent none.</summary>
        Public Property CloseStatus As Integer?

        ''' <summary>The close reason the server sent.</summary>
        Public Property CloseReason As String

    End Class

End Namespace
