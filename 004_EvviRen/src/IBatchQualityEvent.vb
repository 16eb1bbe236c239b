''' <summary>
''' Interface for batch-based quality summary events
''' Provides batch-specific quality tracking for a polling group
''' </summary>
Public Interface IBatchQualityEvent

    ''' <summary>
    ''' Polling group identifier (e.g., rate in milliseconds)
    ''' </summary>
    Property PollingGroup As Integer

    ''' <summary>
    ''' Timestamp when batch quality was assessed
    ''' </summary>
    Property Timestamp As DateTime

    ''' <summary>
    ''' Total tags in this poll batch
    ''' </summary>
    Property TotalTags As Integer

    ''' <summary>
    ''' Number of tags with Good quality in this batch
    ''' </summary>
    Property GoodTags As Integer

    ''' <summary>
    ''' Number of tags with Bad quality in this batch
    ''' </summary>
    Property BadTags As Integer

    ''' <summary>
    ''' Number of tags with Uncertain quality in this batch
    ''' </summary>
    Property UncertainTags As Integer

    ''' <summary>
    ''' List of tags with quality issues in this poll
    ''' </summary>
    Property QualityIssues As List(Of String)

End Interface
