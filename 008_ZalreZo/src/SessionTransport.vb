Option Strict Off
Option Explicit On


' Enum for a session's transport to clarify the new WebSocket transport.
Friend Enum SessionTransport
    ''' <summary>
    ''' Unknown is 0, so a transport that was never set never reads as TCP.
    ''' </summary>
    Unknown
    TCP
    WebSocket
    REST
End Enum
