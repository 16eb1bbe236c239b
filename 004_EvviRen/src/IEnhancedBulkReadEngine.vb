''' <summary>
''' Enhanced bulk read engine interface with built-in quality management
''' Provides bulk reads with automatic quality tracking
''' </summary>
Public Interface IEnhancedBulkReadEngine


    ''' <summary>
    ''' Execute bulk reads on allocated tags and return results
    ''' </summary>
    ''' <param name="allTags">All tags that need to be read</param>
    ''' <returns>TagValueBatch containing comprehensive results</returns>
    Function ExecuteBulkReadsWithQuality(allTags As List(Of TagRequest)) As Task(Of TagValueBatch)

    ' Quality tracking properties
    ReadOnly Property GoodTagCount As Integer
    ''' <summary>
    ''' Counts for good and quarantined tags are exposed separately. The contract does not
    ''' require them to add up to the number of tags passed in.
    ''' </summary>
    ReadOnly Property QuarantinedTagCount As Integer

    ''' <summary>
    ''' Get comprehensive quality statistics for this engine instance
    ''' </summary>
    ''' <returns>Current quality statistics</returns>
    Function GetQualityStatistics() As QualityStatistics

    ' Performance counters
    ReadOnly Property TotalReadsExecuted As Long
    ''' <summary>
    ''' These counters are Long so that long-running polling cannot overflow the Int32 limit of
    ''' about 2.1 billion.
    ''' </summary>
    ReadOnly Property SuccessfulReads As Long
    ReadOnly Property FailedReads As Long
    ''' <summary>
    ''' This is a rate, so it is Double and can be fractional.
    ''' </summary>
    ReadOnly Property TagsPerSecond As Double

End Interface
