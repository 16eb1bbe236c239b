''' <summary>
''' The MessageID of LogSystemError, which keys the previous-error history.
''' </summary>
Friend Enum LogMessageType
    Information = 1
End Enum
