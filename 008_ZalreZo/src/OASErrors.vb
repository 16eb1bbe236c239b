''' <summary>
''' The engine's log codes that callers name through OASErrors (ClassOPCUABrowse imports it).
''' </summary>
Friend Class OASErrors

    ''' <summary>
    ''' The LogType of LogSystemError: 0 is the error log (1 would be the communications log).
    ''' </summary>
    Friend Enum ErrorsEnum
        ServiceOperationError = 0
    End Enum

    ''' <summary>
    ''' The MessageID of LogSystemError, which keys the previous-error history.
    ''' </summary>
    Friend Enum LogSystemError_ErrorType
        Component_Error = 1
        Communication_Error = 2
    End Enum

End Class
