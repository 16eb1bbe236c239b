''' <summary>
''' One poll's results for a polling group: the value and the quality of every tag read, keyed by
''' tag name, with the timing of the read. The counts are worked out from TagQualities.
''' </summary>
Public Class TagValueBatch

    Public Property PollingGroup As Integer
    Public Property Timestamp As DateTime = DateTime.UtcNow
    Public Property TagValues As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
    Public Property TagQualities As Dictionary(Of String, TagQuality) = New Dictionary(Of String, TagQuality)()
    ''' <summary>Whole bulk read, in milliseconds.</summary>
    Public Property ResponseTimeMs As Double
    ''' <summary>Time spent in native reads, in milliseconds.</summary>
    Public Property NetworkResponseTimeMs As Double

    Public Sub New(pollingGroup As Integer)
        Me.PollingGroup = pollingGroup
    End Sub

    Public ReadOnly Property TotalTagCount As Integer
        Get
            Return TagQualities.Count
        End Get
    End Property

    Public ReadOnly Property GoodTagCount As Integer
        Get
            Return TagQualities.Values.Where(Function(q) q = TagQuality.Good).Count()
        End Get
    End Property

    Public ReadOnly Property BadTagCount As Integer
        Get
            Return TagQualities.Values.Where(Function(q) q = TagQuality.Bad).Count()
        End Get
    End Property

    Public ReadOnly Property UncertainTagCount As Integer
        Get
            Return TagQualities.Values.Where(Function(q) q = TagQuality.Uncertain).Count()
        End Get
    End Property

    ''' <summary>Percentage of Good tags; 0 for an empty batch.</summary>
    Public ReadOnly Property SuccessRate As Double
        Get
            Return If(TotalTagCount = 0, 0.0, GoodTagCount / TotalTagCount * 100.0)
        End Get
    End Property

End Class
