''' <summary>
''' Holds a fixed, inert spike-diagnostics report: detection off, zero spikes counted, empty lists,
''' no thresholds, and a message saying diagnostics are disabled.
''' </summary>
Public Class SpikeDetectionDiagnostics
    Public Property SpikeDetectionEnabled As Boolean = False
    Public Property TotalSpikesDetected As Integer = 0
    Public Property RecentSpikes As New List(Of Object)
    Public Property CurrentGroupEfficiencies As New List(Of Object)
    Public Property SpikeThresholds As Object = Nothing
    Public Property LastSpikeAnalysis As String = "Spike diagnostics disabled in balanced engine"
End Class
