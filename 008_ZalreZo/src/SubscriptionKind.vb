''' <summary>
''' Names the kinds of data a subscription can cover.
''' </summary>
Friend Enum SubscriptionKind
    Alarms
    Trends
    TagData
    DataLog
    AlarmLog
End Enum
