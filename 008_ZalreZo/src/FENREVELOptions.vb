Imports System.Collections.Concurrent

Partial Class OASOptions

    'options file error flags
    Friend Shared SystemErrorLoadOptions01 As Boolean 'indicates that stored options dictionary does not contain a required value
    Friend Shared SystemErrorLoadOptions02 As Boolean 'indicates invalid values for frequency and duration timers
    Friend Shared FileDataSourcePathChanged As Boolean = False 'internal flag set whenever user chooses new path for file data sources
    Friend Shared FileDataSourceFileNameChanged As Boolean = False 'internal flag set whenever user chooses a new data source for file data source; can use in options form
    ''' <summary>
    ''' Flags without an initializer start out False, like the others in this group.
    ''' </summary>
    Friend Shared SystemErrorFileDataSourcePath As Boolean
    Friend Shared SystemErrorFileDataSourceFileName As Boolean
    Friend Shared SystemErrorSaveOptions01 As Boolean
    Friend Shared SystemErrorSaveOptions02 As Boolean
    ''' <summary>
    ''' Private, so only code in this class, including its other partial files, can read or set it.
    ''' </summary>
    Private Shared m_SystemErrorNetworkNodesFile As Boolean

    Friend Shared m_OptionsTracking As Boolean = False 'used internally to indicate that code is in the process of reading and tracking changes to options
    ''' <summary>
    ''' ConcurrentQueue allows enqueue and dequeue from several threads without extra locking; items
    ''' are typed Object, so readers must cast them back.
    ''' </summary>
    Friend Shared m_OptionsTrackingQueue As New ConcurrentQueue(Of Object) 'used internally to hold algorithm changes from options file during tracking 

#Region "Statistic Calculation Options"
    Friend Shared StatisticCalculationsFrequency As Double = 1.0
#End Region

#Region "oBIX Server Options"
    ''' <summary>
    ''' ReadOnly fixes only the array reference; its elements can still be reassigned, and because
    ''' the array is Shared such a change would be seen everywhere. The last name lacks the
    ''' "oBIXServer" prefix, so find option names through this array rather than by prefix.
    ''' </summary>
    Friend Shared ReadOnly oBIXServerOptionNames As String() = {"oBIXServerEnable",
                                                             "oBIXServerPortNumber",
                                                             "oBIXServerSSLPortNumber",
                                                             "oBIXServerCertFile",
                                                             "oBIXServerCertPassword",
                                                             "oBIXServerAllowAnonymous",
                                                             "oBIXServerAllowWrites",
                                                             "oBIXServerRootGroup",
                                                             "oBIXServerExposeAlarms",
                                                             "oBIXServerExposeAlarmLogs",
                                                             "oBIXServerExposeHistories",
                                                             "oBIXServerMaxWatches",
                                                             "oBIXServerMaxWatchItems",
                                                             "oBIXServerMaxLease",
                                                             "oBIXServerMaxBatchItems",
                                                             "oBIXServerMaxBufferDelay",
                                                             "LogTransactionsoBIXServer"}
    ''' <summary>
    ''' Parallel to oBIXServerOptionNames: the label at each index belongs to the option name at the
    ''' same index, and both arrays hold 17 entries. Add, remove or reorder entries in both arrays
    ''' together, or labels will attach to the wrong options.
    ''' </summary>
    Friend Shared ReadOnly oBIXServerOptionLabels As String() = {"oBIX Server Enable",
                                                             "oBIX Server Port Number",
                                                             "oBIX Server SSL Port Number",
                                                             "oBIX Server Certificate File",
                                                             "oBIX Server Certificate Password",
                                                             "oBIX Server Allow Anonymous",
                                                             "oBIX Server Allow Writes",
                                                             "oBIX Server Root Group",
                                                             "oBIX Server Expose Alarms",
                                                             "oBIX Server Expose Alarm Logs",
                                                             "oBIX Server Expose Histories",
                                                             "oBIX Server Max Watches",
                                                             "oBIX Server Max Watch Items",
                                                             "oBIX Server Max Lease",
                                                             "oBIX Server Max Batch Items",
                                                             "oBIX Server Max Buffer Delay",
                                                             "Log oBIX Server Communications"}

#End Region

End Class
