Option Strict Off
Option Explicit On

' Site of the operation. Supplied by each boundary at the call.
Friend Enum AuditSource
    ''' <summary>
    ''' Unknown = 0 is what a source that was never set reads as; ConfigApp is 1.
    ''' </summary>
    Unknown = 0
    ConfigApp ' OAS_Configuration.exe
    REST      ' /api/clients
    DotNetAPI ' software integration.
    LDC       ' Local driver channel
    SystemEvent ' calls from the System Events.
    WebConfig ' Package Driver save, for example.
End Enum
