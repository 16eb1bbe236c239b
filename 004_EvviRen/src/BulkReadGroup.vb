' Describes one bulk read of a contiguous range of a controller array, or of a single tag, and
' keeps its byte size, polling rate and read statistics current. The constructor derives DataSize
' from the group type and element count. AddTagRequest collects the tag requests the group serves.
' UpdateForFallback shrinks the range and recomputes the size. RecordSuccess and RecordFailure
' update the counters behind SuccessRate and raise a Shared event, so one handler sees completions
' from every group.
Imports System.Collections.Generic

''' <summary>
''' Represents a group of tags that can be read in a single bulk read operation
''' </summary>
Public Class BulkReadGroup

    Public Property GroupType As BulkReadType

    Public Property ArrayName As String = ""

    Public Property StartIndex As Integer

    Public Property ElementCount As Integer

    Public Property TagRequests As List(Of TagRequest)

    Public Property TagString As String = ""

    Public Property DataSize As Integer

    Public Property PollingRate As Integer

    ''' <summary>
    ''' Keeps the element count given to the constructor; UpdateForFallback changes ElementCount and
    ''' CurrentChunkSize but never this.
    ''' </summary>
    Public Property OriginalElementCount As Integer

    Public Property CurrentChunkSize As Integer

    Public Property FallbackAttempts As Integer = 0

    Public Property CreatedTimestamp As DateTime

    Public Property LastReadTimestamp As DateTime

    Public Property SuccessfulReads As Long = 0

    Public Property FailedReads As Long = 0

    ''' <summary>
    ''' Both Record methods in this class pass 0 as the duration.
    ''' </summary>
    Public Shared Event GroupOperationCompleted(group As BulkReadGroup, success As Boolean, durationMs As Double)


    Public Sub New(groupType As BulkReadType, arrayName As String, startIndex As Integer, elementCount As Integer)
        Me.GroupType = groupType
        Me.ArrayName = arrayName
        Me.StartIndex = startIndex
        Me.ElementCount = elementCount
        Me.OriginalElementCount = elementCount
        Me.CurrentChunkSize = elementCount
        Me.TagRequests = New List(Of TagRequest)()
        Me.CreatedTimestamp = DateTime.UtcNow

        ' Bytes per element are 12 for a timer or counter structure and 4 for a DINT or REAL,
        ' while booleans are packed eight to a byte, so 20 BOOLs need Ceiling(2.5) = 3 bytes; an
        ' individual tag is fixed at 4.
        Select Case groupType
            Case BulkReadType.TimerStructure, BulkReadType.CounterStructure
                Me.DataSize = elementCount * 12
            Case BulkReadType.DintArray
                Me.DataSize = elementCount * 4
            Case BulkReadType.RealArray
                Me.DataSize = elementCount * 4
            Case BulkReadType.BoolArray
                Me.DataSize = CInt(Math.Ceiling(elementCount / 8.0))
            Case BulkReadType.Individual
                Me.DataSize = 4
        End Select
    End Sub


    Public Sub AddTagRequest(tagRequest As TagRequest)
        TagRequests.Add(tagRequest)


        ' Zero means unset, so the rate comes from the first added request whose own rate is
        ' nonzero, and later requests don't change it.
        If PollingRate = 0 Then
            PollingRate = tagRequest.PollingRate
        End If
    End Sub

    Public Sub UpdateForFallback(newChunkSize As Integer)
        FallbackAttempts += 1
        CurrentChunkSize = newChunkSize
        ElementCount = newChunkSize

        ' Uses the same sizing as the constructor, but there is no Individual case, so an
        ' individual group keeps its DataSize.
        Select Case GroupType
            Case BulkReadType.TimerStructure, BulkReadType.CounterStructure
                DataSize = newChunkSize * 12
            Case BulkReadType.DintArray
                DataSize = newChunkSize * 4
            Case BulkReadType.RealArray
                DataSize = newChunkSize * 4
            Case BulkReadType.BoolArray
                DataSize = CInt(Math.Ceiling(newChunkSize / 8.0))
        End Select
    End Sub
    Public Sub RecordSuccess()
        SuccessfulReads += 1
        LastReadTimestamp = DateTime.UtcNow
        RaiseEvent GroupOperationCompleted(Me, True, 0)
    End Sub
    Public Sub RecordFailure()
        FailedReads += 1
        LastReadTimestamp = DateTime.UtcNow
        RaiseEvent GroupOperationCompleted(Me, False, 0)
    End Sub
    Public ReadOnly Property SuccessRate As Double
        Get
            Dim totalReads = SuccessfulReads + FailedReads
            If totalReads = 0 Then Return 0.0
            ' Gives a percentage from 0 to 100; for example, 3 successes and 1 failure give 75.0,
            ' and no reads at all give 0 instead of dividing by zero.
            Return (CDbl(SuccessfulReads) / totalReads) * 100.0
        End Get
    End Property

    Public ReadOnly Property IsHighPerformance As Boolean
        Get
            ' Uses the current ElementCount, so a timer group that UpdateForFallback cuts below 25
            ' elements no longer counts as high performance.
            Return GroupType = BulkReadType.TimerStructure AndAlso ElementCount >= 25
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The end index is inclusive: StartIndex 10 with 5 elements prints [10..14].
        Return $"{GroupType}: {ArrayName}[{StartIndex}..{StartIndex + ElementCount - 1}] ({TagRequests.Count} requests)"
    End Function
End Class
