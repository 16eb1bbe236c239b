''' <summary>
''' The Priority of PostAlarm; communication alarms are posted with priority 0.
''' </summary>
Friend Enum AlarmSeverity
    Info = 0
End Enum
