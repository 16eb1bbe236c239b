' Declares the module-wide settings, with their defaults, and the shared collections that the
' runtime's worker code reads and writes. These cover ports, logging and transaction paths, disk
' buffering, alarms, OPC, MQTT, oBIX and process affinity, plus the concurrent queues and
' dictionaries that pass data between loops. Several are used by ProcessValuesMaster in the main
' part of this module: WebRESTRemoteTagTimeout, UserListForWebClientTagValues, colTagClientValues,
' DriverInterfaceTagsToAdd_Hashtable, TimeStampIsUTC, SaveTagConfigurationOnWriteToValues,
' resetValueDelayQueue and RuntimeStarted. The Generic.Dictionary fields are not thread-safe, and
' the code shown locks on the dictionary object itself before touching them. The ConcurrentQueue
' fields need no such lock.
Partial Module ModuleCommon

#Region " Public Variables "

    Friend OEMCode As String = ""

    'Logging
    Friend WebLogging As Boolean = False
    Friend TrendCacheLogging As Boolean = False
    Friend AlarmLogClearedDateTimeUpdatesAlarmDateTime As Boolean = False

    'Bulk logging Test
    Friend DBLogBulkInsertTimimg As Boolean = False
    Friend DBLogBulkInsertTimimg_WrittenOnce As Boolean = False

    Friend OEMCodeIsHoldTriggerValue As Boolean = False
    Friend OEMCodeIsMOVBADQUALITY As Boolean = False

    Friend m_LastStoreRetainHour As Integer = 0

    'Database 
    Friend SendDataLogBufferToDiskAndPathToDatabaseService As Boolean = False

    'Classic
    Friend LimitDiskBuffering As Boolean = False
    Friend LimitDiskBufferingTime As Double = 24
    Friend LimitDiskBufferingSet As Boolean = False
    Friend LimitDiskBufferingTimeSet As Boolean = False
    Friend BufferingDataSourceName As String = "SourceDataLogBufferQueue.dlb"
    Friend BufferingDatabaseName As String = "DataLogBufferQueue.dlb"
    Friend DeleteBufferingIndexFiles As Boolean = False
    Friend SendLimitDiskBufferingAndTime As Boolean = False

    'Network and Communications
    Friend EnableClassicTCP As Boolean = False
    ''' <summary>
    ''' Default TCP ports. They sit beside the REST (58725, 58735), MCP (58730, 58731) and oBIX
    ''' (58740, 58741) defaults below, so any change should be checked against those to avoid two
    ''' listeners on one port.
    ''' </summary>
    Friend ClientTCPPortNumber As Integer = 58727
    Friend ClientBackupPortNumber As Integer = 58737
    Friend OPCUAServerPortNumber As Integer = 58728
    ''' <summary>
    ''' 1883 and 8883 are the standard ports for plain MQTT and MQTT over TLS.
    ''' </summary>
    Friend OASMQTTBrokerPortNumber As Integer = 1883
    Friend OASMQTTBrokerSSLPortNumber As Integer = 8883
    Friend OASMQTTBrokerEnableSSL As Boolean = False
    Friend OASMQTTBrokerRetain As Boolean = False
    Friend OASMQTTBrokerDisableRetain As Boolean = False
    Friend OASMQTTBrokerMaxPendingMessages As Integer = 1000
    Friend OASMQTTBrokerAutoSizePendingMessages As Boolean = False
    Friend OASMQTTBrokerGroupMaxTagsPerMessage As Integer = 1000
    Friend OASMQTTBrokerEnable As Boolean = True 'Obsolete
    Friend OASMQTTBrokerEnableTags As Boolean = True 'Obsolete

    ''' <summary>
    ''' Starts as an empty array, not Nothing, so code can enumerate it with no Nothing check.
    ''' </summary>
    Friend NetworkNodesToAckRedudantServices() As String = {}

    Friend EnableHistoryDateFormat As Boolean = False
    ''' <summary>
    ''' .NET custom format: four-digit year, 24-hour clock, whole seconds and no fraction.
    ''' TimestampStringFormat and DateTimeStringFormat below use the same default.
    ''' </summary>
    Friend HistoryDateFormat As String = "yyyy-MM-dd HH:mm:ss"

    Friend MaxDBConnections As Integer = 100

    'Connectivity - Redundant
    Friend OverrideDataLogServerNames As Boolean = False
    Friend DataLogServerName As String = "localhost"

    Friend WebsocketUpdateRate As Integer = 100

    Friend ClientPacketRate As Integer = 30
    Friend ClientWatchDogRate As Integer = 10

    Friend IncludeOPCErrorsInAlarms As Boolean = False
    Friend ClassicRSLinxFix As Boolean = False
    Friend OPCUABrowseVariables As Boolean = False
    Friend OPCUABrowseValueOnly As Boolean = False
    Friend OPCUABrowseDirect As Boolean = True
    Friend OPCUAMaxPublishingInterval As Double = 0 'default value; no update

    Friend IncludeOPCErrorsInErrorLog As Boolean = True
    Friend IncludeTagErrorsInAlarms As Boolean = False
    Friend IncludeTagErrorsInErrorLog As Boolean = True

    Friend ServiceUserName As String = ""
    Friend EncryptedServicePassword As String = ""

    'Values and Events
    Friend UpdateAlarmStatusWithoutAlarmTimeDelay As Boolean = True
    Friend CheckForAlarmUpdateWithDelay As Boolean = False

#End Region

#Region " Start of ModuleOPCCore "

    ''' <summary>
    ''' Created when the module is first initialized, so it exists before any runtime code runs.
    ''' </summary>
    Friend OPCUAMaster As ClassDriverInterfaceOPCUAMaster = New ClassDriverInterfaceOPCUAMaster

    '+++++ CLIENTS +++++ 
    Friend UserListForWebClientTagValues As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' A concurrent queue, so producers and the consumer can use it without the locks that the
    ''' Dictionary fields around it need.
    ''' </summary>
    Friend AllClientRawValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Values are ClassTagClientValue objects. ProcessValuesMaster locks this dictionary while it
    ''' copies their SourceTagPath values for the runtime start refresh.
    ''' </summary>
    Friend colTagClientValues As New Generic.Dictionary(Of String, Object) 'NEED
    Friend colTagClientTags As New Generic.Dictionary(Of String, Object) 'NEED
    Friend colTagClientCalcs As New Generic.Dictionary(Of String, Object)
    Friend colTagClientDBEvents As New Generic.Dictionary(Of String, Object)
    Friend ListOfArrayItemsInUse As New Generic.Dictionary(Of String, Object)

    Friend colCalcUpdates As New Generic.Dictionary(Of String, Object)

    '+++++ ALARM +++++ 
    Friend colAlarmGUIDsRefresh As New Generic.Dictionary(Of String, Object)


    'Alarm History
    Friend AlarmIDsToAckInOPCUAAE As New Concurrent.ConcurrentQueue(Of Object)
    Friend AlarmIDsToCommentInOPCUAAE As New Generic.Dictionary(Of String, Object)

    'Event Tags
    Friend colEventTags As New Generic.Dictionary(Of String, Object)
    Friend EventTagNeedsProcessing As Boolean = False

    Friend RemoveEventTagsOfUnusedClassDBs As Boolean = False
    Friend RemoveEventTagsOfUnusedClassAlarmDBs As Boolean = False
    Friend RemoveEventTagsOfUnusedClassAlarmNotifications As Boolean = False
    Friend RemoveEventTagsOfUnusedClassReports As Boolean = False
    Friend RemoveEventTagsOfUnusedClassRecipes As Boolean = False
    Friend RemoveEventTagsOfUnusedClassDrivers As Boolean = False

    Friend NewStartInstanceGUID As String = ""

    Friend LicenseSerialNumber As String = ""

    Friend SessionGUIDForLicenseCode As String = ""

    'Data Log Error
    Friend SetDataLogErrorTagTo1 As Boolean = False

    'New Queue objects for Chart and Log
    Friend CalcSource_chartDataQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend CalcSource_logDataQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend CalcSource_clientTagsDataQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend CalcSource_clientTagsDataQueueHasItems As Boolean = False

    Friend chartDataFromProcessAllClientRawValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend chartDataFromProcessOPCValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend chartDataFromOtherQueue As New Concurrent.ConcurrentQueue(Of Object)

    Friend clientTagsDataFromProcessAllClientRawValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend clientTagsDataFromProcessOPCValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend clientTagsDataFromOtherQueue As New Concurrent.ConcurrentQueue(Of Object)

    ''' <summary>
    ''' Maps a tag to the UTC time set by AddResetDelayWrite. It is locked on itself, since it is a
    ''' plain Dictionary.
    ''' </summary>
    Friend resetValueDelayQueue As New Generic.Dictionary(Of String, Object)

    Friend OPCServerWatchDogRate As Integer = 60
    Friend OPCRefreshEnable As Boolean = False

    Friend MaximumDataLoggingRecords As Integer = 10000
    Friend SendMaximumDataLoggingRecords As Boolean = True
    Friend MaximumAlarmLoggingRecords As Integer = 10000
    Friend SendMaximumAlarmLoggingRecords As Boolean = True

    Friend RetainAllRealtimeAlarms As Boolean = False

    Friend KeepAlarmsWhenDisabled As Boolean = False
    Friend RemoveOldAlarmsHours As Integer = 0
    Friend DelayForAlarmLoggingAndNotification As Integer = 0
    Friend DelayToProcessAlarmsOnStartup As Integer = 0
    Friend StartupCountForDelayToProcessAlarmsOnStartup As Integer = 0
    Friend OKToProcessAlarms As Boolean = False

    Friend LongestAllowedTrendTimeFrame As Double = 86400
    Friend TrendStepped As Boolean = False
    Friend TrendNumberOfSteps As Integer = 12
    Friend LongestActualTrendTimeFrame As Double = 0

    Friend TagsToRefreshQueue As New Generic.Dictionary(Of String, Object)
    Friend TagsToRefreshFromClientsHashTable As New Generic.Dictionary(Of String, Object)
    Friend TagsToRefreshFromTrendHashTable As New Generic.Dictionary(Of String, Object)
    Friend AllPreviousClientTags As New Generic.Dictionary(Of String, Object)


    'Time
    Friend TimeStampFromOPC As Boolean = True
    Friend TimeStampFromABandSiemens As Boolean = True
    ''' <summary>
    ''' ProcessValuesMaster uses this to choose Date.UtcNow or Date.Now as the shared timestamp for
    ''' queued tag parameter updates.
    ''' </summary>
    Friend TimeStampIsUTC As Boolean = False

    'Custom Logging
    Friend EnableCustomLoggingWithName As Boolean = False
    Friend CustomLoggingName As String = ""

#End Region

#Region " OEM Switches "

    Friend OEM_ZALDETOR As Boolean = False
    Friend OEM_DisableTagClientNetworkAlarm As Boolean = False
    Friend OEM_SetNaNToZero As Boolean = False
    Friend OEM_RemoteFile As Boolean = False
    Friend WEBTrendHistoryReturnAllValues As Boolean = False
    Friend OEM_FakeABBrowse As Boolean = False
    Friend SpBStateSend As Boolean = False

#End Region

#Region " Alarm Grouping "

    Friend colAlarmGroups As New Generic.Dictionary(Of String, Object)

#End Region

#Region " Runtime and Security "

    'Start Time

    Friend DateRuntimeStarted As Date = Date.UtcNow

    ''' <summary>
    ''' Default REST port. When RESTWebUseSSL is set, the certificate comes from either the Windows
    ''' store name or the file path below.
    ''' </summary>
    Friend RESTWebPortNumber As Integer = 58725
    Friend RESTWebUseSSL As Boolean = False
    Friend RESTWebCertWin As String = ""
    Friend RESTWebCertFile As String = ""
    Friend RESTWebConfigSecurePort As Integer = 58735
    Friend RESTWebAutoTrustLocalCert As Boolean = True

    Friend MCPPortNumber As Integer = 58730
    Friend SecureMcpPort As Integer = 58731

    'oBIX
    Friend oBIXServerEnable As Boolean = False
    Friend oBIXServerPortNumber As Integer = 58740
    Friend oBIXServerSSLPortNumber As Integer = 58741
    Friend oBIXServerCertFile As String = ""
    Friend oBIXServerCertPassword As String = ""
    Friend oBIXServerAllowAnonymous As Boolean = False
    Friend oBIXServerAllowWrites As Boolean = False
    Friend oBIXServerRootGroup As String = ""
    Friend oBIXServerExposeAlarms As Boolean = True
    Friend oBIXServerExposeAlarmLogs As Boolean = True
    Friend oBIXServerExposeHistories As Boolean = True
    Friend oBIXServerMaxWatches As Integer = 100
    Friend oBIXServerMaxWatchItems As Integer = 5000
    Friend oBIXServerMaxLease As Integer = 3600
    Friend oBIXServerMaxBatchItems As Integer = 500
    Friend oBIXServerMaxBufferDelay As Integer = 10000

    Friend MQTTCertFile As String = ""
    Friend MQTTPrivateKeyPassword As String = ""
    Friend OASMQTTBrokerID As String = "OAS"
    Friend CertExpiryWarnDays As Integer = 30
    Friend MQTTClientUsername As String = ""
    Friend MQTTClientPassword As String = ""
    ''' <summary>
    ''' Empty array default, so topic and tag lookups can enumerate it before any configuration is
    ''' loaded.
    ''' </summary>
    Friend MQTTBroker_Topics_And_Tags() As ClassTagNamesWithAlias = {}
    Friend MQTTBrokerTopicAliases As New Generic.Dictionary(Of String, Object)
    Friend MQTTBrokerTagAliases As New Generic.Dictionary(Of String, Object)


    ''' <summary>
    ''' Joins a literal "\Log" with the platform separator, so on Windows it reads
    ''' \Log\OASTransactions. The UDI transactions path below is built the same way.
    ''' </summary>
    Friend m_LogTransactionsPath As String = "\Log" & System.IO.Path.DirectorySeparatorChar & "OASTransactions"
    Friend SendLogTransactionsPath As Boolean = True
    Friend DeleteLogTransactionsDays As Integer = 7

    Friend m_LogUDITransactionsPath As String = "\Log" & System.IO.Path.DirectorySeparatorChar & "OASUDITransactions"
    Friend DeleteLogUDITransactionsDays As Integer = 7

    Friend SendLogRecipesPath As Boolean = True

    'Clear Alarms
    Friend ClearHiAndLoAlarms As Boolean = False

    '++++++++++++ Should these be in Read and Write parameters by HOST ++++++++++++++++++++++++++++++ 
    Friend WriteWhenBad As Boolean = True
    Friend IncludeQualityWithWrites As Boolean = False
    Friend WriteFrequencyWhenBad As Integer = 10
    Friend RemoveAlarmsWithCommentContaining As String = "" 'To remove Alarms with COMM: - AlarmComment.Contains("COMM: "))
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++  

    'CSV Delimiter
    Friend CSVDelimiter As String = ","
    Friend ArrayDelimiter As String = ","

    ''' <summary>
    ''' 2147483647 is Int32.MaxValue, the largest size this field can hold.
    ''' </summary>
    Friend WebHMI_WCF_HTTP_MaxRequestSize As Integer = 2147483647

    Friend HoldLastGoodValueOnNetworkTags As Boolean = False

    Friend WebHMISessionTimeout As Double = 30
    Friend RESTAPISessionTimeout As Double = 30
    ''' <summary>
    ''' Measured in seconds, compared against TotalSeconds in ProcessValuesMaster. A web client node
    ''' unseen for longer is pruned together with its tag subscriptions, and zero or less disables
    ''' pruning.
    ''' </summary>
    Friend WebRESTRemoteTagTimeout As Double = 300

    Friend MaxDriverInterfaceThreads As Integer = 100

    Friend OASDataServiceCommRate As Integer = 100 'This is in milliseconds.
    Friend NeedOASDataServiceCommRateUpdate As Boolean = True

    Friend OASDatabaseServiceCommRate As Integer = 100 'This is in milliseconds.
    Friend NeedOASDatabaseServiceCommRateUpdate As Boolean = True

    Friend UTCDateTimeStringAsISO8601 As Boolean = False

    Friend CustomTimestampString As Boolean = False
    Friend TimestampStringFormat As String = "yyyy-MM-dd HH:mm:ss"

    Friend CustomDateTimeString As Boolean = False
    Friend DateTimeStringFormat As String = "yyyy-MM-dd HH:mm:ss"

    Friend SetAlarmDateAndTimeWithTimeDelay As Boolean = False

    Friend ResetASCOMMOnChannelError As Boolean = True
    Friend ResetASCOMMOnDeviceError As Boolean = False
    Friend RetryASCOMMTime As Integer = 60
    Friend SiemensOptimizedPolling As Boolean = True

    'Alarms
    Friend MaxWebAlarmRecords As Integer = 100

    'Drivers
    Friend ThreadControlForDriverInterfaces As Boolean = False
    Friend AllDriverInterfacesAllowedToRun As Boolean = True

    Friend IgnoreOPCQualityFlags As Boolean = False
    Friend ReadValuesAfterWrite As Boolean = False
    Friend ReadValuesAfterWriteTimeDelay As Integer = 0
    Friend NeedToSendReadValuesAfterWriteTimeDelay As Boolean = True
    Friend WaitForDeviceReadAndWriteCallbacks As Boolean = False

    'Backup Values Logging
    Friend BufferLoggingDataOnRemoteServiceShutdown As Boolean = False

    'Buffer driver iot publish
    Friend BufferDriverIoTPublish As Boolean = False

    ''' <summary>
    ''' When False, ProcessValuesMaster still clears NeedSaveTagFile without saving. A write
    ''' therefore triggers a configuration save only while this is True.
    ''' </summary>
    Friend SaveTagConfigurationOnWriteToValues As Boolean = False
    Friend RemoveCRLFFromAlarms As Boolean = False
    Friend EnableAllWritesAsOperatorEvents As Boolean = False

    'Set Process Affinity
    Friend SetProcessAffinity As Boolean = False
    ''' <summary>
    ''' The default 65535 has the low 16 bits set. The Data and Database masks below use the same
    ''' default.
    ''' </summary>
    Friend ProcessAffinityMask As Long = 65535

    Friend SetProcessAffinityData As Boolean = False
    Friend ProcessAffinityMaskData As Long = 65535

    Friend SetProcessAffinityDatabase As Boolean = False
    Friend ProcessAffinityMaskDatabase As Long = 65535

    'User level security Enable All
    Friend SecurityEnableAll As Boolean = False

#End Region

#Region "DB Changed"

    ''Preparation

    Friend DBConnParameterHasChanged_45 As Boolean = False
    Friend DBConnParameterHasChanged_Local As Boolean = False

    Friend SendAllDBConnParameters_45 As Boolean = False
    Friend SendAllDBConnParameters_Local As Boolean = False


    Friend DBConnWriteValuesQueue_45 As New Concurrent.ConcurrentQueue(Of Object)
    Friend DBConnWriteValuesQueue_Local As New Concurrent.ConcurrentQueue(Of Object)


    Friend DBConnWriteValuesAvailable_45 As Boolean = False
    Friend DBConnWriteValuesAvailable_Local As Boolean = False


    Friend NeedsSendOfDBsToBeRunning_45 As Boolean = False
    Friend NeedsSendOfDBsToBeRunning_Local As Boolean = False

    Friend RecipeConnsTurnOff_45 As New Generic.Dictionary(Of String, Object)
    Friend RecipeConnsTurnOff_Local As New Generic.Dictionary(Of String, Object)
    Friend ThereIsARecipeConnToTurnOff_45 As Boolean = False
    Friend ThereIsARecipeConnToTurnOff_Local As Boolean = False

    ''' Alarm DB

    Friend AlarmDBConnParameterHasChanged_45 As Boolean = False
    Friend AlarmDBConnParameterHasChanged_Local As Boolean = False

    Friend SendAllAlarmDBConnParameters_45 As Boolean = False
    Friend SendAllAlarmDBConnParameters_Local As Boolean = False


    Friend AlarmDBConnWriteValuesQueue_45 As New Concurrent.ConcurrentQueue(Of Object)
    Friend AlarmDBConnWriteValuesQueue_Local As New Concurrent.ConcurrentQueue(Of Object)


    Friend AlarmDBConnWriteValuesAvailable_45 As Boolean = False
    Friend AlarmDBConnWriteValuesAvailable_Local As Boolean = False

    Friend AlarmDBConnsTurnOff_45 As New Generic.Dictionary(Of String, Object)
    Friend AlarmDBConnsTurnOff_Local As New Generic.Dictionary(Of String, Object)

    Friend ThereIsAAlarmDBConnToTurnOff_45 As Boolean = False
    Friend ThereIsAAlarmDBConnToTurnOff_Local As Boolean = False

    Friend NewRecipeDataToSend_45 As Boolean = False
    Friend NewRecipeDataToSend_Local As Boolean = False


#End Region

#Region "Server Monitoring and Statistics"

    Friend CountOfNumberOfOPCServerWatchdogEvents As Long = 0
    Friend LargeNumberOfContLoggingGroups As Boolean = False
    Friend OldTagFileLoaded As Boolean = False
    Friend NeedsRegularRefresh As Boolean = False
#End Region

#Region "Driver Interface Tags With Driver DLL"

    Friend ListOfTagsToAddDriverInterfaceItems As New Generic.Dictionary(Of String, Object)
    Friend ListOfTagsToRemoveDriverInterfaceItems As New Generic.Dictionary(Of String, Object)
    Friend ListOfTagsToCheckToAddDriverInterfaceItems As New Generic.Dictionary(Of String, Object)
    Friend ListOfTagsToAddDynamicDriver As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Keyed map of pending driver-interface tag enables and disables. ProcessValuesMaster copies
    ''' its values and clears it under its own lock on every 11th pass, then sends the removals
    ''' before the additions.
    ''' </summary>
    Friend DriverInterfaceTagsToAdd_Hashtable As New Generic.Dictionary(Of String, Object)
    Friend DeviceReadDriverInterfaceItems As New Concurrent.ConcurrentQueue(Of Object)
    Friend MQTTValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend KafkaValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend AWSIoTGatewayValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend AzureIoTValuesQueue As New Concurrent.ConcurrentQueue(Of Object)

    'Special case for Failover of OPCClient to OPCDA
    Friend OPCServerFailOver As New Generic.Dictionary(Of String, Object)
    Friend SendOPCServerFailOver As Boolean = False

#End Region

#Region " Runtime "

    ''' <summary>
    ''' Set to True by ProcessValuesMaster once the one-time start sequence has issued its client
    ''' and value refreshes.
    ''' </summary>
    Friend RuntimeStarted As Boolean = False
#End Region

#Region " Database Read Values "

    Friend ReadDBQueue_45 As New Concurrent.ConcurrentQueue(Of Object)
    Friend ReadDBQueue_Local As New Concurrent.ConcurrentQueue(Of Object)

    Friend ReadDBToBeSent_45 As Boolean = False
    Friend ReadDBToBeSent_Local As Boolean = False


    Friend ReadAlarmDBQueue_45 As New Concurrent.ConcurrentQueue(Of Object)
    Friend ReadAlarmDBQueue_Local As New Concurrent.ConcurrentQueue(Of Object)

    Friend ReadAlarmDBToBeSent_45 As Boolean = False
    Friend ReadAlarmDBToBeSent_Local As Boolean = False
    Friend ReadAlarmDBPendingBack_45 As Boolean = False
    Friend ReadAlarmDBPendingBack_Local As Boolean = False

#End Region

#Region " UDP "
    Friend UDPDataValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend LastUDPReceiveTime As Date = Date.UtcNow
#End Region


#Region " OPCItems Values Response "
    Friend ReadOPCItemsValuesResponseQueue As New Concurrent.ConcurrentQueue(Of Object)
#End Region

    Friend LogHostDataExists As Boolean = False

#Region " Add Drivers "
    Friend ListOfTagsForDrivers As New Generic.Dictionary(Of String, Object)
#End Region

#Region " System Error "
    Friend SystemErrorHasOccurredAndNotRead As Boolean = False
    Friend SystemErrorExists As Boolean = False
#End Region


#Region " History Broker "

#End Region

    Friend colCleanTagNames As New Generic.Dictionary(Of String, Object)

#Region " Process Client HOstRequests"

    Friend ClientHostProcessRequestFlag As Boolean = False
    Friend OKToProcessClientHostRequestsFlag As Boolean = False

    ''' <summary>
    ''' Both events start unset. They pair with the two flags above in the same request-flag,
    ''' OK-flag and Set/Clear event layout that ProcessValuesMaster uses for its own handshakes.
    ''' </summary>
    Friend m_Ev_ClntHstSet As New System.Threading.ManualResetEventSlim(False)
    Friend m_Ev_ClntHstClr As New System.Threading.ManualResetEventSlim(False)

#End Region

#Region "Driver Interface Config Queue"


    Friend DriverInterfaceConfigRequest As Boolean = False
    Friend OKToDriverInterfaceConfig As Boolean = False

#End Region

    Friend Enum CleanDBFieldTypes
        Complete
        CompleteWithoutEndCharCheck
        CleanWithoutWrap
        CleanAsWrapped
    End Enum

    ''' <summary>
    ''' Choice of client channel. CommChannel defaults to Auto.
    ''' </summary>
    Friend Enum CommunicationsChannel
        Auto
        ForceTCP
        ForceWCF
    End Enum
End Module
