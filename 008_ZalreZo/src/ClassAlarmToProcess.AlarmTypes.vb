Partial Class ClassAlarmToProcess

    ''' <summary>
    ''' The Priority of the alarm; communication alarms are posted with priority 0.
    ''' </summary>
    Friend Enum AlarmTypes
        Alarm = 0
    End Enum

End Class
