Public Class ClassClientTagDataWithServiceTime
    Friend TagName As String 'BASE tags are always of format !<CommName>~<DeviceName>~<ParameterName> or just tag name without dimensions or dimension only, if it is a tag without parameter name in Communication tags
    'no DIMENSIONS in case of tags
    Friend Value As Object
    Friend Quality As Boolean
    Friend TimeStamp As DateTime
    Friend OPCQuality As Short
    ''' <summary>
    ''' ServiceTime is kept apart from TimeStamp; the caller supplies both, and nothing here
    ''' compares them or reads the clock.
    ''' </summary>
    Friend ServiceTime As DateTime

    Public Sub New(ByVal localTagName As String, ByVal localValue As Object, ByVal localQuality As Boolean, ByVal localTimeStamp As DateTime, ByVal localOPCQuality As Short, ByVal localServiceTime As DateTime)
        TagName = localTagName
        Value = localValue
        Quality = localQuality
        TimeStamp = localTimeStamp
        OPCQuality = localOPCQuality
        ServiceTime = localServiceTime
    End Sub
End Class
