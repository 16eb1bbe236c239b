''' <summary>
''' Polling group interface representing a collection of tags with the same polling rate
''' Provides efficient polling, bulk read optimization, and integrated quality management
''' </summary>
Public Interface IPollingGroup

    ' ========================================
    ' POLLING CONFIGURATION
    ' ========================================

    ''' <summary>
    ''' Polling rate in milliseconds for all tags in this group
    ''' </summary>
    ReadOnly Property PollingRate As Integer

    ''' <summary>
    ''' Number of tags currently assigned to this polling group
    ''' </summary>
    ReadOnly Property TagCount As Integer

    ''' <summary>
    ''' Time when last poll cycle completed
    ''' </summary>
    ReadOnly Property LastPollTime As DateTime

    ''' <summary>
    ''' Number of tags processed per second in this group (aggregated)
    ''' </summary>
    ReadOnly Property TagsPerSecond As Double

    ''' <summary>
    ''' Whether this polling group is currently active
    ''' </summary>
    ReadOnly Property IsRunning As Boolean

    ''' <summary>
    ''' Number of good (working) tags in this polling group
    ''' </summary>
    ReadOnly Property GoodTagCount As Integer

    ''' <summary>
    ''' Number of quarantined (bad) tags in this polling group
    ''' </summary>
    ReadOnly Property QuarantinedTagCount As Integer

    ''' <summary>
    ''' Success rate percentage for this polling group
    ''' </summary>
    ReadOnly Property QualitySuccessRate As Double

    ''' <summary>
    ''' Get comprehensive quality statistics for this polling group
    ''' </summary>
    ''' <returns>Current quality statistics</returns>
    Function GetQualityStatistics() As QualityStatistics

    ''' <summary>
    ''' Get tags grouped by quality status
    ''' </summary>
    ''' <param name="quality">Quality level to filter by</param>
    ''' <returns>Collection of tag names with the specified quality</returns>
    Function GetTagsByQuality(quality As TagQuality) As List(Of String)

    ' ========================================
    ' TAG MANAGEMENT
    ' ========================================

    ''' <summary>
    ''' Add tag to this polling group
    ''' </summary>
    ''' <param name="tagRequest">Tag to add</param>
    ''' <returns>Success if tag was added successfully</returns>
    Function AddTag(tagRequest As TagRequest) As Task(Of Boolean)

    ''' <summary>
    ''' Remove tag from this polling group
    ''' </summary>
    ''' <param name="tagName">Tag name to remove</param>
    ''' <returns>Success if tag was removed successfully</returns>
    Function RemoveTag(tagName As String) As Task(Of Boolean)

    ''' <summary>
    ''' Start polling for this group
    ''' </summary>
    ''' <returns>Task representing the start operation</returns>
    Function StartPolling() As Task

    ''' <summary>
    ''' Stop polling for this group
    ''' </summary>
    ''' <returns>Task representing the stop operation</returns>
    Function StopPolling() As Task


    ''' <summary>
    ''' Test connection without changing current state
    ''' </summary>
    ''' <returns>True if connection test succeeded</returns>
    Function TestConnection() As Task(Of Boolean)

    ''' <summary>
    ''' Event raised when tag values are updated in a batch
    ''' </summary>
    Event TagValuesBatchUpdated(batch As TagValueBatch)

    ''' <summary>
    ''' Event raised when a tag's quality status changes
    ''' </summary>
    Event TagQualityChanged(tagName As String, quality As TagQuality)

    ''' <summary>
    ''' Event raised when polling group completes a quality summary
    ''' </summary>
    Event BatchQualitySummary(summary As BatchQualitySummaryEventArgs)

    ' ========================================
    ' DIAGNOSTIC EVENTS
    ' ========================================

    ''' <summary>
    ''' Event raised for informational messages (setup, lifecycle events)
    ''' </summary>
    Event Info(message As String)

    ''' <summary>
    ''' Event raised for debug messages (detailed operation tracing)
    ''' </summary>
    Event Debug(message As String)

    ''' <summary>
    ''' Event raised for warning conditions (recoverable issues)
    ''' </summary>
    Event Warning(message As String)

    ''' <summary>
    ''' Event raised for error conditions with exception details
    ''' </summary>
    Event [Error](message As String, ex As Exception)

End Interface
