Option Strict Off
Option Explicit On

Namespace BACnetDriver

    ' The two kinds of exchange failure the client reports, kept distinct so the driver may
    ' treat each correctly.
    Public Enum BACnetFailureKind
        ''' <summary>
        ''' Timeout is 0 and is therefore the default for a failure kind that was never set.
        ''' </summary>
        Timeout
        Rejected
    End Enum

End Namespace
