' Groups the core oBIX enums: wire encoding, the reasons a document fails to parse, the results of
' checking an href, value kinds, protocol version and WebSocket message kinds.
Namespace oBIXCore

    Public Enum ObixEncoding
        Xml
        Json
    End Enum

    Public Enum ObixFormatError
        Malformed
        Dtd
        Depth
        [Namespace]
        Kind
        TooLarge
    End Enum

    ''' <summary>
    ''' Ok is zero, so an unset ObixHrefCheck variable reads as Ok.
    ''' </summary>
    Public Enum ObixHrefCheck
        Ok
        DotSegment
        Backslash
        OtherServer
        OutsideRoot
        NotAUri
    End Enum

    Public Enum ObixKind
        Obj
        Bool
        Int
        Real
        Str
        [Enum]
        Abstime
        Reltime
        [Date]
        Time
        Uri
        List
        Op
        Ref
        Err
        Feed
    End Enum

    Public Enum ObixVersion
        V1_0
        V1_1
    End Enum

    Public Enum ObixWsMessageKind
        Read
        Write
        Invoke
        Response
        Update
        Lobby
    End Enum

End Namespace
