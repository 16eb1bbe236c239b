''' <summary>
''' The LogType of LogSystemError: 0 is the error log, where the other Modbus and driver messages
''' go too (1 would be the communications log).
''' </summary>
Friend Enum SystemErrorMainIDs
    Modbus = 0
    DriverInterface = 0
End Enum
