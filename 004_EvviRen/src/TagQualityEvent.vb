''' <summary>
''' Event data structure for individual tag quality changes.
''' </summary>
Public Class TagQualityEvent
    Implements ITagQualityEvent
    ''' <summary>Name of the tag whose quality changed</summary>
    Public Property TagName As String Implements ITagQualityEvent.TagName

    ''' <summary>Time when the quality change occurred</summary>
    Public Property Timestamp As DateTime Implements ITagQualityEvent.Timestamp

    ''' <summary>Current quality of the tag</summary>
    Public Property Quality As TagQuality Implements ITagQualityEvent.Quality

    ''' <summary>Previous quality before the change</summary>
    Public Property PreviousQuality As TagQuality Implements ITagQualityEvent.PreviousQuality

    ''' <summary>Reason for the quality change (optional details)</summary>
    Public Property ChangeReason As String Implements ITagQualityEvent.ChangeReason

    Public Sub New(tagName As String, quality As TagQuality, previousQuality As TagQuality, reason As String)
        Me.TagName = tagName
        ' The timestamp is the UTC time this object was built, not a time reported by the
        ' controller.
        Me.Timestamp = DateTime.UtcNow
        Me.Quality = quality
        Me.PreviousQuality = previousQuality
        ' The reason is stored as given and may be Nothing or empty.
        Me.ChangeReason = reason
    End Sub
End Class

''' <summary>
''' Event data structure for batch/polling group quality summary.
''' </summary>
Public Class BatchQualityEvent
    Implements IBatchQualityEvent

    ''' <summary>Polling group number this event represents</summary>
    Public Property PollingGroup As Integer Implements IBatchQualityEvent.PollingGroup

    ''' <summary>Time when quality status was aggregated</summary>
    Public Property Timestamp As DateTime Implements IBatchQualityEvent.Timestamp

    ''' <summary>Total number of tags in the polling group</summary>
    Public Property TotalTags As Integer Implements IBatchQualityEvent.TotalTags

    ''' <summary>Number of tags with GOOD quality</summary>
    Public Property GoodTags As Integer Implements IBatchQualityEvent.GoodTags

    ''' <summary>Number of tags with BAD quality</summary>
    Public Property BadTags As Integer Implements IBatchQualityEvent.BadTags

    ''' <summary>Number of tags with UNCERTAIN quality</summary>
    Public Property UncertainTags As Integer Implements IBatchQualityEvent.UncertainTags

    ''' <summary>Collection of detailed quality issues that need attention</summary>
    Public Property QualityIssues As List(Of String) Implements IBatchQualityEvent.QualityIssues

    Sub New(pollingGroup As Integer, totalTags As Integer, goodTags As Integer, badTags As Integer, uncertainTags As Integer)
        Me.PollingGroup = pollingGroup
        ' The timestamp is the UTC time of construction, so it reflects when the counts were
        ' aggregated.
        Me.Timestamp = DateTime.UtcNow
        ' The counts are not checked against each other. TotalTags may differ from the sum of
        ' good, bad and uncertain tags.
        Me.TotalTags = totalTags
        Me.GoodTags = goodTags
        Me.BadTags = badTags
        Me.UncertainTags = uncertainTags
        ' The list always starts empty and is never Nothing, so callers can add issues without a
        ' null check.
        Me.QualityIssues = New List(Of String)()
    End Sub

End Class
