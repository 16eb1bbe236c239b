''' <summary>
''' Sparkplug B metric datatype codes (Payload.Metric.datatype), as the MQTT channel writes them:
''' 4 for the Int64 bdSeq, 11 for a Boolean.
''' </summary>
Friend Enum MetricDataType As UInteger
    Unknown = 0
    Int8 = 1
    Int16 = 2
    Int32 = 3
    Int64 = 4
    UInt8 = 5
    UInt16 = 6
    UInt32 = 7
    UInt64 = 8
    Float = 9
    [Double] = 10
    [Boolean] = 11
    [String] = 12
    DateTime = 13
    Text = 14
End Enum
