''' <summary>
''' The LogType of LogSystemError: 0 is the error log (1 would be the communications log).
''' </summary>
Friend Enum LogLevels
    Normal = 0
End Enum
