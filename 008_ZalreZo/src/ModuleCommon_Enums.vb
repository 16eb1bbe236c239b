Partial Module ModuleCommon

    ''' <summary>
    ''' The alarm limit a UnAckAlarm call names; OASAlarms passes HiHi 1, Hi 2, Lo 3, LoLo 4,
    ''' Dig 5 and ROC 6.
    ''' </summary>
    Friend Enum AlarmParameterType
        HighHigh = 1
        High = 2
        Low = 3
        LowLow = 4
        Digital = 5
        ROC = 6
    End Enum

    ''' <summary>
    ''' The result SetWriteTagsResult records: the step number of the write path, as other
    ''' callers pass it (0, 10, 14, 20, 22...).
    ''' </summary>
    Friend Enum SetWriteTagsResultStep
        Step00 = 0
        Step10 = 10
        Step14 = 14
        Step20 = 20
        Step22 = 22
    End Enum

End Module
