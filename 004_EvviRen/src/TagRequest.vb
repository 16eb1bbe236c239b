' Describes one requested tag with its data type, polling rate and array or structure position,
' and tracks how its quality changes. The constructor stamps both the creation time and the
' last-change time in UTC. UpdateQuality then counts only real changes of quality.
Imports System
Imports System.Collections.Concurrent
Imports System.Text.Json

Public Class TagRequest
    Property TagName As String = ""
    Property DataType As PlcDataType
    Property PollingRate As Integer
    Property AddedTimestamp As DateTime
    Property ArrayName As String
    Property ArrayIndex As Integer
    Property StructureElement As String
    ' Quality tracking
    Public Property LastQuality As TagQuality = TagQuality.Initializing
    Public Property QualityChangeCount As Integer = 0
    Public Property LastQualityChangeTime As DateTime = DateTime.MinValue

    Public Sub New(tagName As String, dataType As PlcDataType, pollingRate As Integer)
        Me.TagName = tagName
        Me.DataType = dataType
        Me.PollingRate = pollingRate
        AddedTimestamp = DateTime.UtcNow
        LastQualityChangeTime = DateTime.UtcNow
    End Sub

    Public Sub UpdateQuality(newQuality As TagQuality)

        ' Repeated reports of the same quality leave the count and time untouched, so one change
        ' followed by two identical updates adds just 1.
        If newQuality <> LastQuality Then
            LastQuality = newQuality
            QualityChangeCount += 1
            LastQualityChangeTime = DateTime.UtcNow
        End If

    End Sub
End Class
