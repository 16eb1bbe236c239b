''' <summary>
''' Driver factory interface for managing multiple PLC channels
''' Provides centralized channel creation and management capabilities
''' </summary>
Public Interface IDriverFactory

    ' ========================================
    ' CHANNEL MANAGEMENT
    ' ========================================

    ''' <summary>
    ''' Create a new PLC channel
    ''' </summary>
    ''' <param name="channelId">Unique identifier for the channel</param>
    ''' <param name="config">Connection configuration for the channel</param>
    ''' <returns>Created PLC channel instance</returns>
    Function CreateChannel(channelId As String, config As PlcConnectionConfig) As Task(Of IPlcChannel)

    ''' <summary>
    ''' Get an existing PLC channel by ID
    ''' </summary>
    ''' <param name="channelId">Channel identifier</param>
    ''' <returns>PLC channel instance or Nothing if not found</returns>
    Function GetChannel(channelId As String) As IPlcChannel

    ''' <summary>
    ''' Remove a PLC channel and dispose of it
    ''' </summary>
    ''' <param name="channelId">Channel identifier to remove</param>
    ''' <returns>True if channel was removed successfully</returns>
    Function RemoveChannel(channelId As String) As Task(Of Boolean)

    ''' <summary>
    ''' Event raised when any channel's connection status changes
    ''' </summary>
    Event ChannelStatusChanged(channelId As String, isConnected As Boolean)

    ''' <summary>
    ''' Event raised when a channel's quality statistics are updated
    ''' </summary>
    Event ChannelQualityChanged(channelId As String, qualityStats As QualityStatistics)

    ' ========================================
    ' CHANNEL QUERIES
    ' ========================================

    ''' <summary>
    ''' Get all active channels by ID
    ''' </summary>
    ReadOnly Property Channels As IReadOnlyDictionary(Of String, IPlcChannel)

    ' ========================================
    ' QUALITY AND PERFORMANCE MONITORING
    ' ========================================

    ''' <summary>
    ''' Get comprehensive quality statistics for the factory
    ''' </summary>
    Function GetFactoryQualityStatistics() As QualityStatistics

    ''' <summary>
    ''' Get quality statistics for a specific channel
    ''' </summary>
    Function GetChannelQualityStatistics(channelId As String) As QualityStatistics


End Interface
