''' <summary>
''' Holds one tag's value, Boolean quality, timestamp and OPC quality code together with a hold
''' time; the constructor sets all six, while Released starts False and is left for other code to
''' set.
''' </summary>
Friend Class ClassHoldValue
    Friend TagName As String
    Friend Value As Object
    Friend Quality As Boolean
    Friend TimeStamp As DateTime
    Friend OPCQuality As Short
    Friend HoldTime As DateTime
    Friend Released As Boolean = False

    Sub New(ByVal localTagName As String,
            ByVal localValue As Object,
            ByVal localQuality As Boolean,
            ByVal localTimeStamp As DateTime,
            ByVal localOPCQuality As Short,
            ByVal localHoldTime As DateTime)

        TagName = localTagName
        Value = localValue
        Quality = localQuality
        TimeStamp = localTimeStamp
        OPCQuality = localOPCQuality
        HoldTime = localHoldTime

    End Sub
End Class
