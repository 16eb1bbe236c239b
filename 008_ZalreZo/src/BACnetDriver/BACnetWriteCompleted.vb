' Declares a write-completion callback that passes a BACnetWriteOutcome and a message string.
Option Strict Off
Option Explicit On

Namespace BACnetDriver

    Public Delegate Sub BACnetWriteCompleted(outcome As BACnetWriteOutcome, message As String)

End Namespace
