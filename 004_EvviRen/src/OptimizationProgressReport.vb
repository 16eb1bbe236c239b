''' <summary>
''' Plain data holder with settable properties for one report: a timestamp, three integer rates, a
''' tag count, three double measures and a message.
''' </summary>
Public Class OptimizationProgressReport
    Public Property Timestamp As DateTime
    Public Property GroupRateMs As Integer
    Public Property OldRateMs As Integer
    Public Property NewRateMs As Integer
    Public Property TagCount As Integer
    Public Property Efficiency As Double
    Public Property Ratio As Double
    Public Property TagsPerSecond As Double
    Public Property Message As String
End Class
