''' <summary>
''' Same shape as ClassClientTagData but keyed by ParameterPath instead of TagName; the constructor
''' copies each argument unchanged with no checks.
''' </summary>
Public Class ClassClientTagDataSource
    Friend ParameterPath As String 'BASE tags are always of format !<CommName>~<DeviceName>~<ParameterName> or just tag name without dimensions or dimension only, if it is a tag without parameter name in Communication tags
    'no DIMENSIONS in case of tags
    Friend Value As Object
    Friend Quality As Boolean
    Friend TimeStamp As DateTime
    Friend OPCQuality As Short

    Public Sub New(ByVal NewParameterPath As String, ByVal NewValue As Object, ByVal NewQuality As Boolean, ByVal NewTimeStamp As DateTime, ByVal NewOPCQuality As Short)
        ParameterPath = NewParameterPath
        Value = NewValue
        Quality = NewQuality
        TimeStamp = NewTimeStamp
        OPCQuality = NewOPCQuality
    End Sub
End Class
