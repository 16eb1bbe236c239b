' Declares the driver-side oBIX result codes: connect errors, failure categories and the kind of a
' received socket message.
Namespace oBIXDriver

    ''' <summary>
    ''' In both error enums None is zero, so an unset value means no error.
    ''' </summary>
    Friend Enum ObixConnectError
        None
        Request
        NotALobby
        Version
        Encoding
    End Enum

    Friend Enum ObixFailure
        None
        Connect
        Tls
        Timeout
        Authentication
        HttpStatus
        Decode
        Err
        Refused
    End Enum

    Friend Enum ObixSocketMessageKind
        Text
        Binary
        TooLarge
        Closed
    End Enum

End Namespace
