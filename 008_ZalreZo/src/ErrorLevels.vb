''' <summary>
''' The MessageID of LogSystemError, which keys the previous-error history.
''' </summary>
Friend Enum ErrorLevels
    Info = 1
    Warning = 2
End Enum
