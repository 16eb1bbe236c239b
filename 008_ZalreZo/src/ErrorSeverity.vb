''' <summary>
''' The MessageID of LogSystemError, which keys the previous-error history; the other database
''' connections pass 1 for the exception of a method.
''' </summary>
Friend Enum ErrorSeverity
    OK = 0
    Severe = 1
End Enum
