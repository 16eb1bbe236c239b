''' <summary>
''' Interface for IQualityManager
''' Defines the contract for quality management functionality
''' </summary>
''' <remarks>
''' Purpose: Assesses tag quality from read results and tracks quality history
''' </remarks>
Public Interface IQualityManager

    ' ========================================
    ' QUALITY DECISION INTERFACES
    ' ========================================

    ''' <summary>
    ''' Assess quality for a tag based on read result
    ''' </summary>
    ''' <param name="tagName">Name of tag to assess</param>
    ''' <param name="hasValue">Whether tag has valid value</param>
    ''' <param name="quality">Current PLC data quality</param>
    ''' <returns>Quality decision with transition and action</returns>
    Function AssessTagQuality(tagName As String, hasValue As Boolean, quality As TagQualityLevel) As TagQualityDecision

    ''' <summary>
    ''' Get tag quality history
    ''' </summary>
    ''' <param name="tagName">Tag name to get history for</param>
    ''' <returns>List of quality events for the tag</returns>
    Function GetTagQualityHistory(tagName As String) As List(Of TagQualityEvent)

    ''' <summary>
    ''' Get quality statistics summary
    ''' </summary>
    ''' <returns>Quality statistics object</returns>
    Function GetQualityStatistics() As QualityStatistics

    ''' <summary>
    ''' Remove tag from quality tracking
    ''' </summary>
    ''' <param name="tagName">Name of tag to remove</param>
    Sub RemoveTag(tagName As String)

    ' ========================================
    ' QUALITY CHANGE NOTIFICATION
    ' ========================================

    ''' <summary>
    ''' Event raised when tag quality state changes
    ''' </summary>
    Event TagQualityChanged(tagName As String, decision As TagQualityDecision)

End Interface
