Option Strict Off
Option Explicit On

Namespace BACnetDriver

    ''' <summary>
    ''' A member added after Offline without an explicit value would become 24.
    ''' </summary>
    Public Enum BACnetWriteOutcome
        Success = 0     ' write completed without exception
        Failed = 20     ' exception thrown while writing
        Offline = 23    ' device not in device list while writing
    End Enum

End Namespace
