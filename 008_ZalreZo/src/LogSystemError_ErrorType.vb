''' <summary>
''' The MessageID of LogSystemError, which keys the previous-error history.
''' </summary>
Friend Enum LogSystemError_ErrorType
    Component_Error = 1
    Communication_Error = 2
End Enum
