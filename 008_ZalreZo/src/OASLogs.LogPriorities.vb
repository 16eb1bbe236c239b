Partial Public Class OASLogs

    ''' <summary>
    ''' The LogType of LogSystemError: 0 is the error log (1 would be the communications log).
    ''' </summary>
    Friend Enum LogPriorities
        NoAction = 0
    End Enum

    ''' <summary>
    ''' The LogType of LogSystemError: 0 is the error log (1 would be the communications log).
    ''' </summary>
    Friend Enum LogType
        SystemIssue = 0
    End Enum

End Class
