''' <summary>
''' The Priority of PostAlarm; communication alarms are posted with priority 0.
''' </summary>
Friend Enum AlarmSubTypes
    Device = 0
End Enum
