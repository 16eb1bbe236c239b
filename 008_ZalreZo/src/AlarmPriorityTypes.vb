''' <summary>
''' The priority of a parameter's alarm (ClassParameterAlarm.m_AlarmPriority, an Integer that
''' starts at 0); None is that default.
''' </summary>
Friend Enum AlarmPriorityTypes
    None = 0
End Enum
