''' <summary>
''' PLC Channel interface representing a single ControlLogix connection with polling functionality
''' Combines connection management with embedded polling groups and bulk read optimization
''' </summary>
Public Interface IPlcChannel

    ' ========================================
    ' CONNECTION MANAGEMENT
    ' ========================================

    ''' <summary>
    ''' Connection configuration for this PLC channel
    ''' </summary>
    Property ConnectionConfig As PlcConnectionConfig

    ''' <summary>
    ''' Update connection configuration
    ''' </summary>
    ''' <param name="config">New connection configuration</param>
    ''' <returns>True if configuration update succeeded</returns>
    Function UpdateConnection(config As PlcConnectionConfig) As Task(Of Boolean)

    ''' <summary>
    ''' Test connection without changing current state
    ''' </summary>
    ''' <returns>True if connection test succeeded</returns>
    Function TestConnection() As Task(Of Boolean)

    ''' <summary>
    ''' Check if channel is currently connected
    ''' </summary>
    ReadOnly Property IsConnected As Boolean

    ' ========================================
    ' TAG MANAGEMENT AND POLLING GROUPS
    ' ========================================

    ''' <summary>
    ''' Add tag to appropriate polling group (creates group if needed)
    ''' </summary>
    ''' <param name="tagName">Tag name to add</param>
    ''' <param name="dataType">PLC data type</param>
    ''' <param name="pollingRate">Polling rate in milliseconds</param>
    ''' <returns>Success if tag was added successfully</returns>
    Function AddTag(tagName As String, dataType As PlcDataType, pollingRate As Integer) As Task(Of Boolean)

    ''' <summary>
    ''' Remove tag from its polling group
    ''' </summary>
    ''' <param name="tagName">Tag name to remove</param>
    ''' <returns>Success if tag was removed successfully</returns>
    Function RemoveTag(tagName As String) As Task(Of Boolean)

    ''' <summary>
    ''' Event raised when tag values are updated (batched by polling group)
    ''' </summary>
    Event TagValuesBatchUpdated(pollingGroup As Integer, batch As TagValueBatch)

    ''' <summary>
    ''' Event raised when a tag's quality status changes
    ''' </summary>
    Event TagQualityChanged(tagName As String, quality As TagQuality)

    ''' <summary>
    ''' Event raised when polling group completes a quality summary
    ''' </summary>
    Event BatchQualitySummary(pollingGroup As Integer, summary As BatchQualitySummaryEventArgs)

    ' ========================================
    ' LOGIX CONNECTION ERROR MANAGEMENT
    ' ========================================

    ''' <summary>
    ''' Event raised when PLC connection is lost
    ''' </summary>
    Event ConnectionLost(reason As String, downtime As TimeSpan)

    ''' <summary>
    ''' Event raised when reconnection attempt occurs
    ''' </summary>
    Event ReconnectionAttempt(attemptNumber As Integer)

    ''' <summary>
    ''' Event raised when connection is restored
    ''' </summary>
    Event ConnectionRestored(downtime As TimeSpan)

    ''' <summary>
    ''' Report connection health status from polling groups or other sources
    ''' </summary>
    ''' <param name="isHealthy">Whether the connection appears healthy</param>
    ''' <param name="source">Source reporting the health status</param>
    Sub ReportConnectionHealth(isHealthy As Boolean, source As String)


    ' ========================================
    ' AGGREGATED STATISTICS
    ' ========================================

    ''' <summary>
    ''' Total tags per second across all polling groups
    ''' </summary>
    ReadOnly Property TotalTagsPerSecond As Double

    ''' <summary>
    ''' Total bytes currently in flight across all polling groups
    ''' </summary>
    ReadOnly Property TotalBytesInFlight As Long

    ''' <summary>
    ''' Read-only collection of all active polling groups
    ''' </summary>
    ReadOnly Property PollingGroups As IReadOnlyDictionary(Of Integer, IPollingGroup)

    ' ========================================
    ' GOOD/BAD TAG AGGREGATION
    ' ========================================

    ''' <summary>
    ''' Total good (working) tags across all polling groups
    ''' </summary>
    ReadOnly Property TotalGoodTagCount As Integer

    ''' <summary>
    ''' Total quarantined tags across all polling groups
    ''' </summary>
    ReadOnly Property TotalQuarantinedTagCount As Integer

    ''' <summary>
    ''' Overall success rate across all polling groups
    ''' </summary>
    ReadOnly Property OverallQualitySuccessRate As Double

    ''' <summary>
    ''' Get comprehensive quality statistics for all polling groups
    ''' </summary>
    Function GetOverallQualityStatistics() As QualityStatistics

    ''' <summary>
    ''' Get tags grouped by quality status across all polling groups
    ''' </summary>
    ''' <param name="quality">Quality level to filter by</param>
    ''' <returns>Collection of tag names with the specified quality</returns>
    Function GetAllTagsByQuality(quality As TagQuality) As List(Of String)


End Interface
