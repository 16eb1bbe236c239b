''' <summary>
''' Holds one tag reading (name, value, boolean quality flag, timestamp and short quality code),
''' each filled from the matching constructor argument without validation.
''' </summary>
Class ClassClientTagData
    Friend TagName As String
    Friend Value As Object
    Friend Quality As Boolean
    Friend TimeStamp As DateTime
    Friend OPCQuality As Short
    Public Sub New(ByVal localTagName As String, ByVal localValue As Object, ByVal localQuality As Boolean, ByVal localTimeStamp As DateTime, ByVal localOPCQuality As Short)
        TagName = localTagName
        Value = localValue
        Quality = localQuality
        TimeStamp = localTimeStamp
        OPCQuality = localOPCQuality
    End Sub
End Class
