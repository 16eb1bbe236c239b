''' <summary>
''' Pairs a time frame with a sample rate; Name is built once in the constructor by ChartDataName,
''' sample rate passed first.
''' </summary>
Public Class ClassTrendTimeFrameSampleRate
    Friend Name As String
    Friend TimeFrame As Double
    Friend SampleRate As Double


    Public Sub New(newTimeFrame As Double, newSampleRate As Double)
        Name = ChartDataName(newSampleRate, newTimeFrame)
        TimeFrame = newTimeFrame
        SampleRate = newSampleRate
    End Sub


End Class
