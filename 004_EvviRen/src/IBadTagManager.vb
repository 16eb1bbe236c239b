''' <summary>
''' Bad Tag Manager interface for centralized tag failure tracking and quarantine management
''' Provides methods for managing quarantined tags, monitoring recovery attempts, and binary quality states
''' </summary>
Public Interface IBadTagManager

    ' ========================================
    ' QUARANTINE MANAGEMENT  
    ' ========================================

    ''' <summary>
    ''' Add a tag to quarantine when it consistently fails to read
    ''' </summary>
    ''' <param name="tagName">Name of tag to quarantine</param>
    ''' <param name="errorMessage">Error message for quarantine reason</param>
    Sub AddBadTag(tagName As String, errorMessage As String)

    ''' <summary>
    ''' Remove a tag from quarantine when it's manually removed from the polling group
    ''' </summary>
    ''' <param name="tagName">Name of tag to remove from quarantine</param>
    Sub RemoveTag(tagName As String)

    ''' <summary>
    ''' Check if a tag is currently quarantined
    ''' </summary>
    ''' <param name="tagName">Name of tag to check</param>
    ''' <returns>True if tag is quarantined</returns>
    Function IsTagBad(tagName As String) As Boolean

    ''' <summary>
    ''' Get count of currently quarantined tags
    ''' </summary>
    ''' <returns>Number of tags in quarantine</returns>
    ReadOnly Property BadTagCount As Integer

    ' ========================================
    ' BINARY QUALITY STATE MANAGEMENT
    ' ========================================

    ''' <summary>
    ''' Get all bad tags with their error information
    ''' </summary>
    ''' <returns>Collection of bad tag information</returns>
    Function GetBadTags() As List(Of BadTagInfo)

    ' ========================================
    ' RECOVERY MONITORING STATISTICS  
    ' ========================================

    ''' <summary>
    ''' Get recovery success rate statistics
    ''' </summary>
    ''' <returns>Recovery statistics information</returns>
    Function GetRecoveryStatistics() As RecoveryStatistics

    ''' <summary>
    ''' Get tags that have been bad the longest
    ''' </summary>
    ''' <param name="count">Number of longest-failing tags to return</param>
    ''' <returns>List of tags by failure duration</returns>
    Function GetLongestQuarantinedTags(count As Integer) As List(Of BadTagInfo)

    ' ========================================
    ' DIAGNOSTIC AND MONITORING
    ' ========================================

    ''' <summary>
    ''' Start automatic recovery polling for quarantined tags
    ''' </summary>
    Sub StartRecoveryPolling()

    ''' <summary>
    ''' Stop automatic recovery polling
    ''' </summary>
    Sub StopRecoveryPolling()

    ''' <summary>
    ''' Event raised when a quarantined tag recovers
    ''' </summary>
    Event TagRecovered(tagName As String)

    ''' <summary>
    ''' Event raised when recovery attempt fails
    ''' </summary>
    Event TagFailedRecovery(tagName As String, attemptCount As Integer)

    ''' <summary>
    ''' Event raised when recovery statistics are updated
    ''' </summary>
    Event RecoveryStatistics(stats As RecoveryStatistics)

End Interface
