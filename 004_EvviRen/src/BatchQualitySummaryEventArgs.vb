Imports System.Runtime.CompilerServices

''' <summary>
''' Event arguments for batch-based quality summary events
''' Implements IBatchQualityEvent for polling group completion tracking
''' </summary>
Public Class BatchQualitySummaryEventArgs
    Inherits EventArgs
    Implements IBatchQualityEvent

    ''' <summary>
    ''' Polling group identifier (e.g., rate in milliseconds)
    ''' </summary>
    Public Property PollingGroup As Integer Implements IBatchQualityEvent.PollingGroup

    ''' <summary>
    ''' Timestamp when batch quality was assessed
    ''' </summary>
    Public Property Timestamp As DateTime Implements IBatchQualityEvent.Timestamp

    ''' <summary>
    ''' Total tags in this poll batch
    ''' </summary>
    Public Property TotalTags As Integer Implements IBatchQualityEvent.TotalTags

    ''' <summary>
    ''' Number of tags with Good quality in this batch
    ''' </summary>
    Public Property GoodTags As Integer Implements IBatchQualityEvent.GoodTags

    ''' <summary>
    ''' Number of tags with Bad quality in this batch
    ''' </summary>
    Public Property BadTags As Integer Implements IBatchQualityEvent.BadTags

    ''' <summary>
    ''' Number of tags with Uncertain quality in this batch
    ''' </summary>
    Public Property UncertainTags As Integer Implements IBatchQualityEvent.UncertainTags

    ''' <summary>
    ''' List of tags with quality issues in this poll
    ''' </summary>
    Public Property QualityIssues As List(Of String) Implements IBatchQualityEvent.QualityIssues

End Class
