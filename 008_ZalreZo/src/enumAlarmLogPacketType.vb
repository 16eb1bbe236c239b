''' <summary>
''' The packet type of an alarm log packet (element 2 of the legacy array). As in the alarm and
''' client tag packets, 0 restarts the receiver's data and 1 adds to it.
''' </summary>
Friend Enum enumAlarmLogPacketType
    AddAlarm = 1
End Enum
