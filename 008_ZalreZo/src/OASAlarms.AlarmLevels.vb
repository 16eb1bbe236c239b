Partial Friend Class OASAlarms

    ''' <summary>
    ''' The Priority of PostAlarm; communication alarms are posted with priority 0.
    ''' </summary>
    Friend Enum AlarmLevels
        NoAction = 0
    End Enum

End Class
