' Saves the service's option settings to one binary file as a version integer followed by a long,
' fixed sequence of individually serialized values, with no names or tags between them. The method
' first picks a target folder, creating the configuration directory when it is missing. It then
' opens the file, writes every section in order, closes the stream and saves the secure
' credentials store. The shared flags SystemErrorLoadOptions01 and SystemErrorSaveOptions02
' remember an earlier failure, so a follow-up message is logged once when the folder reappears or
' a later save succeeds. Collections are written as a count followed by their entries, under a
' lock.
#Region "Imports"

Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports ToolboxVB.ASCIIStd
Imports BrateRa
Imports System.Runtime.InteropServices
Imports ToolboxVB.ASCIIOperators
Imports BrateRa.Logging
Imports ZalreZo.OPCUALibraries
Imports ASCommStd

#End Region

Partial Friend Class OASOptions

#Region "Options Save and Load"

    ''' <summary>
    ''' Takes no arguments and returns nothing. Every value comes from shared fields of this class
    ''' and of other option classes, and failures reach the caller only through the system error log
    ''' and SystemErrorSaveOptions02, never as an exception.
    ''' </summary>
    Friend Shared Sub localSaveOptions()
        Try
            ' Declared before the inner Try so the inner catch can still close the stream if
            ' serialization fails partway. It stays Nothing if the FileStream constructor itself
            ' throws.
            Dim bFileStream As FileStream = Nothing
            ' Set to True only on Windows, once the configuration directory is confirmed to exist.
            ' On other systems it stays False, and the save path is chosen by the second WinOS
            ' test further down.
            Dim configPathExists As Boolean = False
            If OASSystem.WinOS Then
                ' On Windows a missing directory is created and then checked again, so
                ' configPathExists reflects whether the folder really exists, not merely whether
                ' CreateDirectory returned without an exception.
                If Not Directory.Exists(OASSystem.configFilesDir) Then
                    Try
                        Directory.CreateDirectory(OASSystem.configFilesDir)
                        If Directory.Exists(OASSystem.configFilesDir) Then
                            configPathExists = True
                        End If
                    Catch
                    End Try
                Else
                    ' An existing folder counts as usable without any write test; a folder that
                    ' can't be written to only fails later, when the FileStream is opened.
                    configPathExists = True
                End If
                ' While the folder is still missing, the error is logged on every save attempt.
                ' The flag is raised so that the next call that does find the folder logs the
                ' "found" message.
                If configPathExists = False Then
                    LogSystemErrorWithStack(OASErrors.ErrorsEnum.ServiceOperationError, True, "Service", "Options", "Save", 1, "The directory " & OASSystem.configFilesDir & " was not found and could not be created to save " & OEM_OptionsFile & " file.", , , , New StackFrame(0, True))
                    SystemErrorLoadOptions01 = True
                Else
                    ' Clearing the flag before logging makes the recovery message one-shot: a
                    ' later call with the folder present sees False and logs nothing.
                    If SystemErrorLoadOptions01 Then
                        SystemErrorLoadOptions01 = False
                        LogSystemError(OASErrors.ErrorsEnum.ServiceOperationError, False, "Service", "Options", "Save", 1, "The directory " & OASSystem.configFilesDir & " was found.")
                    End If
                End If
            Else
                ' On non-Windows systems a failed creation is swallowed here. If the folder still
                ' doesn't exist, opening the file below throws and the inner catch treats it as a
                ' failed save.
                If Not Directory.Exists(OASSystem.configFilesDir) Then 'Need to create configuration directory
                    Try
                        Directory.CreateDirectory(OASSystem.configFilesDir)
                    Catch
                        'Continue Runtime
                    End Try
                End If
            End If

            Try

                ' There are three outcomes. When the folder was confirmed on Windows, the file
                ' goes to configFilesDir, a separator and OEM_OptionsFile. When the folder is
                ' missing on Windows, it falls back to baseDir. Any non-Windows system always
                ' writes into configFilesDir.
                If configPathExists Then
                    If m_LogTransactionsOptionsConfig Then
                        ' The logged path is built exactly as the path opened on the following
                        ' line, so the transaction log names the file actually written.
                        LogTransaction("Saving Options to " & OASSystem.configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile)
                    End If
                    ' FileMode.Create truncates an existing options file or creates a new one, so
                    ' the previous contents are replaced as soon as the stream opens.
                    bFileStream = New FileStream(OASSystem.configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile, FileMode.Create)
                Else
                    If OASSystem.WinOS Then
                        If m_LogTransactionsOptionsConfig Then
                            LogTransaction("Saving Options to " & OASSystem.baseDir & OEM_OptionsFile)
                        End If
                        ' baseDir is joined to the file name with no separator inserted, so it has
                        ' to end with one already; otherwise the file name is glued onto the
                        ' folder's last path segment.
                        bFileStream = New FileStream(OASSystem.baseDir & OEM_OptionsFile, FileMode.Create)
                    Else
                        If m_LogTransactionsOptionsConfig Then
                            LogTransaction("Saving Options to " & OASSystem.configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile)
                        End If
                        bFileStream = New FileStream(OASSystem.configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile, FileMode.Create)
                    End If
                End If
                ' One formatter is reused for every value, and each Serialize call appends one
                ' self-contained object graph to the same stream at its current position.
                Dim formatter As New BinaryFormatter With {
                .Binder = TypeOnlyBinder.Default 'this allows the load to be loaded in a new assembly with different file version numbers
                }
                ' The layout version goes out first, ahead of every option, as a fixed literal.
                ' Any change to the order, count or types of the values below changes the format
                ' this number labels.
                Dim optionFileVersionNumber As Integer = 145
                formatter.Serialize(bFileStream, optionFileVersionNumber)

                '#1\ Option File 6.x
                formatter.Serialize(bFileStream, m_LoadDefaultTagConfiguration)
                ' From here on, position alone identifies each value. A reader has to call
                ' Deserialize the same number of times, in the same order, and cast each result to
                ' the type written here. Inserting, removing or reordering any line shifts every
                ' later value.
                formatter.Serialize(bFileStream, m_TagConfigurationFilePath)
                ' Members of other modules are read at the moment each line runs. No snapshot of
                ' the whole option set is taken, so the file holds each value as it stood when its
                ' own Serialize call executed.
                formatter.Serialize(bFileStream, OASDataLog.m_LoadDefaultDBConfiguration)
                formatter.Serialize(bFileStream, OASDataLog.m_DBConfigurationFilePath)
                formatter.Serialize(bFileStream, OASAlarmLog.m_LoadDefaultAlarmDBConfiguration)
                formatter.Serialize(bFileStream, OASAlarmLog.m_AlarmDBConfigurationFilePath)
                formatter.Serialize(bFileStream, OASRuntime.m_AutoRuntime)
                formatter.Serialize(bFileStream, OPCServerWatchDogRate)
                formatter.Serialize(bFileStream, TimeStampFromOPC)

                '#7\
                formatter.Serialize(bFileStream, OASReports.m_LoadDefaultReportConfiguration)
                formatter.Serialize(bFileStream, m_ReportConfigurationFilePath)
                formatter.Serialize(bFileStream, OASRuntime.m_StartRuntimeDelay)

                '#10\
                formatter.Serialize(bFileStream, OASLogs.m_LogErrors)
                formatter.Serialize(bFileStream, OASLogs.m_LogErrorsPath)
                formatter.Serialize(bFileStream, OneOrMoreTransactionLogsEnabled) 'This is now the globalLogTransactions option
                formatter.Serialize(bFileStream, m_LogTransactionsPath)

                '#11\
                formatter.Serialize(bFileStream, m_LoadDefaultRecipeConfiguration)
                formatter.Serialize(bFileStream, m_RecipeConfigurationFilePath)
                formatter.Serialize(bFileStream, OPCRefreshEnable)
                formatter.Serialize(bFileStream, MaximumDataLoggingRecords)
                formatter.Serialize(bFileStream, MaximumAlarmLoggingRecords)
                formatter.Serialize(bFileStream, ClearHiAndLoAlarms)
                formatter.Serialize(bFileStream, WriteWhenBad)

                '#6.1\
                formatter.Serialize(bFileStream, OASAlarmNotification.m_LoadDefaultAlarmNotificationConfiguration)
                formatter.Serialize(bFileStream, m_AlarmNotificationConfigurationFilePath)
                formatter.Serialize(bFileStream, RetainAllRealtimeAlarms)
                formatter.Serialize(bFileStream, RemoveOldAlarmsHours)
                formatter.Serialize(bFileStream, DelayForAlarmLoggingAndNotification)
                formatter.Serialize(bFileStream, OEMCode)
                formatter.Serialize(bFileStream, OASTimeOnAndCounts.EnableTimeOnAndCountFile)
                formatter.Serialize(bFileStream, OASTimeOnAndCounts.TimeOnAndCountFilePath)
                formatter.Serialize(bFileStream, OASTrends.EnableRetainTrendsFile)
                formatter.Serialize(bFileStream, OASTrends.RetainTrendsFilePath)
                formatter.Serialize(bFileStream, OASAlarms.EnableRetainAlarmsFile)
                formatter.Serialize(bFileStream, OASAlarms.RetainAlarmsFilePath)
                formatter.Serialize(bFileStream, OASStoreAndForward.StoreDataLogBufferToDisk)
                formatter.Serialize(bFileStream, OASStoreAndForward.StoreDataLogBufferPath)
                formatter.Serialize(bFileStream, LimitDiskBuffering)
                formatter.Serialize(bFileStream, LimitDiskBufferingTime)
                formatter.Serialize(bFileStream, OASLogs.DeleteLogErrors)
                formatter.Serialize(bFileStream, OASLogs.DeleteLogErrorsDays)

                '#8.1\
                formatter.Serialize(bFileStream, True)
                ' The constant True written just before this path fills the slot ahead of the
                ' security configuration path, whatever the current settings are.
                formatter.Serialize(bFileStream, OASSecurity.m_SecurityConfigurationFilePath)

                '#46\
                formatter.Serialize(bFileStream, ClientPacketRate)
                formatter.Serialize(bFileStream, IncludeOPCErrorsInAlarms)
                formatter.Serialize(bFileStream, IncludeOPCErrorsInErrorLog)
                formatter.Serialize(bFileStream, IncludeTagErrorsInAlarms)
                formatter.Serialize(bFileStream, IncludeTagErrorsInErrorLog)
                formatter.Serialize(bFileStream, ServiceUserName)
                ' The service password goes out in the form already held in
                ' EncryptedServicePassword. This method applies no transformation of its own.
                formatter.Serialize(bFileStream, EncryptedServicePassword)
                formatter.Serialize(bFileStream, TimeStampIsUTC)
                formatter.Serialize(bFileStream, ReadValuesAfterWrite)
                formatter.Serialize(bFileStream, ReadValuesAfterWriteTimeDelay)
                formatter.Serialize(bFileStream, DeleteLogTransactions)
                formatter.Serialize(bFileStream, DeleteLogTransactionsDays)
                formatter.Serialize(bFileStream, m_LogRecipes)

                '#54\
                formatter.Serialize(bFileStream, m_LogTransactionsPath)
                ' The transaction-log path, delete flag and retention days written here repeat
                ' values already written in the '#10 and '#46 sections. Both copies are written on
                ' every save so that each position stays filled.
                formatter.Serialize(bFileStream, DeleteLogTransactions)
                formatter.Serialize(bFileStream, DeleteLogTransactionsDays)

                '#54.2
                formatter.Serialize(bFileStream, OASUDPBroadcast.m_LoadDefaultUDPBroadcastConfiguration)
                formatter.Serialize(bFileStream, OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath)

                '#54.3
                formatter.Serialize(bFileStream, OASUDPReceive.m_LoadDefaultUDPReceiveConfiguration)
                formatter.Serialize(bFileStream, OASUDPReceive.m_UDPReceiveConfigurationFilePath)

                '#54.4\
                formatter.Serialize(bFileStream, WaitForDeviceReadAndWriteCallbacks)

                '#55\
                formatter.Serialize(bFileStream, BufferLoggingDataOnRemoteServiceShutdown)

                '#56\
                formatter.Serialize(bFileStream, OASRetainValues.EnableRetainValuesFile)
                formatter.Serialize(bFileStream, OASRetainValues.RetainValuesFilePath)

                '#57\Placeholder because there is a problem with UnivDriversMonitorPort and UnivDriversServicePort being missing in the compiled version of V11. 
                formatter.Serialize(bFileStream, 0) 'UnivDriversMonitorPort)
                formatter.Serialize(bFileStream, 0) 'UnivDriversServicePort)

                '#57.2
                formatter.Serialize(bFileStream, ClientWatchDogRate)
                formatter.Serialize(bFileStream, False) 'EnableRegistryUpdates no longer used, needed for Windows OCX2.0

                '#57.4 
                formatter.Serialize(bFileStream, UpdateAlarmStatusWithoutAlarmTimeDelay)

                '#57.6
                formatter.Serialize(bFileStream, BufferingDataSourceName)
                formatter.Serialize(bFileStream, BufferingDatabaseName)
                formatter.Serialize(bFileStream, DeleteBufferingIndexFiles)

                'IGNORE 'no longer used after V15
                '#57.7
                formatter.Serialize(bFileStream, False)
                formatter.Serialize(bFileStream, 58724) 'remoteOPCOASPooledInterfacePort

                '#57.8
                formatter.Serialize(bFileStream, True)
                ' The '#57.7 and '#57.8 slots are filled with fixed literals (Booleans and a port
                ' number) instead of live settings, so the program's current state has no effect
                ' on these positions.
                formatter.Serialize(bFileStream, False)
                formatter.Serialize(bFileStream, 58724) 'SCADAHostingServicePort

                '#57.9
                formatter.Serialize(bFileStream, OASLDC.m_LoadDefaultRemoteSCADAHostServersConfiguration)
                formatter.Serialize(bFileStream, OASLDC.m_RemoteSCADAHostServersConfigurationFilePath)
                formatter.Serialize(bFileStream, OASLDC.DisableRemoteSCADAHosting)

                '#6.2 Core SCADA Hosting in V12)
                formatter.Serialize(bFileStream, False) ' no longer EnableSecureHosting)
                formatter.Serialize(bFileStream, 58726) 'no longer SecureSCADAHostingServicePort)
                ' Another constant True completes the '#6.2 block, directly before the list of
                ' allowed host names.
                formatter.Serialize(bFileStream, True)

                ' Only the keys of AllowedRemoteSCADAHostingNames are saved, preceded by their
                ' count. With two names the stream gets the Integer 2 and then two strings; with
                ' none it gets just 0.
                SyncLock OASLDC.AllowedRemoteSCADAHostingNames
                    ' The count is taken inside the lock, so code that locks the same dictionary
                    ' can't change it between this line and the enumeration. Such a change would
                    ' make the count disagree with the strings written, or make the For Each
                    ' throw.
                    Dim count As Integer = OASLDC.AllowedRemoteSCADAHostingNames.Count
                    formatter.Serialize(bFileStream, count)
                    For Each item As KeyValuePair(Of String, Object) In OASLDC.AllowedRemoteSCADAHostingNames
                        formatter.Serialize(bFileStream, item.Key)
                    Next
                End SyncLock

                '#8.2 Data Format
                formatter.Serialize(bFileStream, EnableHistoryDateFormat)
                formatter.Serialize(bFileStream, HistoryDateFormat)

                'IGNORE 'no longer used after V15
                '#57.7 Files
                formatter.Serialize(bFileStream, OASFileDataSource.FileDataSourcePath)
                formatter.Serialize(bFileStream, OASFileDataSource.FileDataSourceFileName)
                formatter.Serialize(bFileStream, OASFileDataSource.FileDataSourceAlarmGroup)

                '#9.1 OASW options
                formatter.Serialize(bFileStream, SaveTagConfigurationOnWriteToValues)

                '#8.3 Other new options
                formatter.Serialize(bFileStream, MaxDBConnections)

                '#8.4\
                formatter.Serialize(bFileStream, OverrideDataLogServerNames)
                formatter.Serialize(bFileStream, DataLogServerName)

                '#56
                formatter.Serialize(bFileStream, DelayToProcessAlarmsOnStartup)

                '#58 
                formatter.Serialize(bFileStream, OASLogs.m_LogOPCErrors)
                formatter.Serialize(bFileStream, OASLogs.m_LogOPCErrorsPath)
                formatter.Serialize(bFileStream, OASLogs.DeleteLogOPCErrors)
                formatter.Serialize(bFileStream, OASLogs.DeleteLogOPCErrorsDays)

                'V8.6.5
                formatter.Serialize(bFileStream, KeepAlarmsWhenDisabled)
                formatter.Serialize(bFileStream, RemoveCRLFFromAlarms)
                formatter.Serialize(bFileStream, IncludeQualityWithWrites)

                'V8.7.6
                formatter.Serialize(bFileStream, LongestAllowedTrendTimeFrame)

                'V9.0.1
                formatter.Serialize(bFileStream, OASAEOPC.m_LoadDefaultAEOPCServersConfiguration)
                formatter.Serialize(bFileStream, OASAEOPC.m_AEOPCServersConfigurationFilePath)
                formatter.Serialize(bFileStream, ClassicRSLinxFix)
                formatter.Serialize(bFileStream, EnableAllWritesAsOperatorEvents)

                'V9.0.2
                formatter.Serialize(bFileStream, NetworkNodesToAckRedudantServices)

                'V10 
                formatter.Serialize(bFileStream, SetProcessAffinity)
                ' The affinity settings are written as three pairs of a Boolean switch and its
                ' mask: main process, data, then database, six values in that order.
                formatter.Serialize(bFileStream, ProcessAffinityMask)
                formatter.Serialize(bFileStream, SetProcessAffinityData)
                formatter.Serialize(bFileStream, ProcessAffinityMaskData)
                formatter.Serialize(bFileStream, SetProcessAffinityDatabase)
                formatter.Serialize(bFileStream, ProcessAffinityMaskDatabase)
                formatter.Serialize(bFileStream, IgnoreOPCQualityFlags)
                formatter.Serialize(bFileStream, WriteFrequencyWhenBad)
                formatter.Serialize(bFileStream, RemoveAlarmsWithCommentContaining)
                formatter.Serialize(bFileStream, WebHMI_WCF_HTTP_MaxRequestSize)
                formatter.Serialize(bFileStream, HoldLastGoodValueOnNetworkTags)
                formatter.Serialize(bFileStream, WebHMISessionTimeout)

                'V10.5
                formatter.Serialize(bFileStream, RESTAPISessionTimeout)

                'V11
                formatter.Serialize(bFileStream, MaxDriverInterfaceThreads)
                formatter.Serialize(bFileStream, 100) 'placeholder: MaxProcessWriteValueItemThreads as the module no longer exists in V10.7.3
                formatter.Serialize(bFileStream, OASDataServiceCommRate)
                formatter.Serialize(bFileStream, OASDatabaseServiceCommRate)
                formatter.Serialize(bFileStream, UTCDateTimeStringAsISO8601)
                formatter.Serialize(bFileStream, SetAlarmDateAndTimeWithTimeDelay)
                formatter.Serialize(bFileStream, ResetASCOMMOnChannelError)
                formatter.Serialize(bFileStream, ResetASCOMMOnDeviceError)
                formatter.Serialize(bFileStream, RetryASCOMMTime)
                formatter.Serialize(bFileStream, SiemensOptimizedPolling)
                ' This writes a string built at save time from the platform's separator, not a
                ' stored option. On Windows it is "\Universal Drivers\", and on systems using "/"
                ' the same text is wrapped in slashes.
                formatter.Serialize(bFileStream, Path.DirectorySeparatorChar & "Universal Drivers" & Path.DirectorySeparatorChar)

                'V11.1
                formatter.Serialize(bFileStream, TCPPortNumber)
                formatter.Serialize(bFileStream, ClientTCPPortNumber)
                formatter.Serialize(bFileStream, m_LogUDITransactions)
                formatter.Serialize(bFileStream, m_LogUDITransactionsPath)
                formatter.Serialize(bFileStream, DeleteLogUDITransactions)
                formatter.Serialize(bFileStream, DeleteLogUDITransactionsDays)

                'V11.2 
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsDriverInterface)
                ' The per-area transaction-log switches from OASLogs follow one after another.
                ' Their order is part of the format, so a new switch has to be added in a later
                ' section rather than slotted in here.
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsOPC)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsOPCUA)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsOPCUAE)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsABandSiemens)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsCANBus)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsDataRoute)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsAWS)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsAzureIoT)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsDataLog)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsAlarmLog)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsReports)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsAlarmNotification)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsAlarming)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsTrending)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsTagConfig)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsOptionsConfig)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsSystemStartup)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsSystemRuntime)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsNetworking)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsUDP)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsMQTT)
                formatter.Serialize(bFileStream, RESTWebPortNumber)
                formatter.Serialize(bFileStream, RESTWebUseSSL)
                formatter.Serialize(bFileStream, RESTWebCertWin)
                formatter.Serialize(bFileStream, RESTWebCertFile)
                formatter.Serialize(bFileStream, 58725) 'webSocketPort
                formatter.Serialize(bFileStream, TimeStampFromABandSiemens)
                formatter.Serialize(bFileStream, MaxWebAlarmRecords)
                formatter.Serialize(bFileStream, BrowseNetworkNodes)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsMTConnect)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsRESTAPI)

                'V11.3
                formatter.Serialize(bFileStream, OPCUAServerPortNumber)
                formatter.Serialize(bFileStream, False) 'OneOrMoreIoTDriverEnabled)

                'V112
                formatter.Serialize(bFileStream, "OPCClientUser") 'ClientOPCAEUsername)
                formatter.Serialize(bFileStream, CSVDelimiter)

                'V11.5
                formatter.Serialize(bFileStream, ArrayDelimiter)

                'V11.6
                formatter.Serialize(bFileStream, OASMQTTBrokerPortNumber)
                formatter.Serialize(bFileStream, OASMQTTBrokerSSLPortNumber)
                formatter.Serialize(bFileStream, OASMQTTBrokerEnableSSL)
                formatter.Serialize(bFileStream, "") 'ClientMQTTPortNumber)
                formatter.Serialize(bFileStream, MQTTCertFile)
                formatter.Serialize(bFileStream, OASMQTTBrokerID)
                formatter.Serialize(bFileStream, MQTTClientUsername)
                formatter.Serialize(bFileStream, MQTTClientPassword)
                formatter.Serialize(bFileStream, MQTTPrivateKeyPassword)

                'V11.7
                formatter.Serialize(bFileStream, WebRESTRemoteTagTimeout)

                'V11.7.9
                SyncLock OPCServerFailOver
                    ' Fail-over entries keep both key and value: the count first, then key and
                    ' value alternately. Two entries therefore produce the Integer 2 followed by
                    ' four objects. Each Value is serialized as whatever object it holds, so it
                    ' has to be a serializable type, or BinaryFormatter throws and the save ends
                    ' in the inner catch.
                    Dim count As Integer = OPCServerFailOver.Count
                    formatter.Serialize(bFileStream, count)
                    For Each item As KeyValuePair(Of String, Object) In OPCServerFailOver
                        formatter.Serialize(bFileStream, item.Key)
                        formatter.Serialize(bFileStream, item.Value)
                    Next
                End SyncLock

                'V11.8
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsGPIO)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsConfig)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsOPCUABrowse)

                'V11.9
                formatter.Serialize(bFileStream, False)
                ' Together with the False before it, these two empty strings are fixed fillers for
                ' the V11.9 section. They take three positions whatever the configuration holds.
                formatter.Serialize(bFileStream, "")
                formatter.Serialize(bFileStream, "")

                'V12.1
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsReadDB)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsModbus)
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsModbus_DriverInterface)

                'V12.2
                formatter.Serialize(bFileStream, CustomTimestampString)
                formatter.Serialize(bFileStream, TimestampStringFormat)

                'V12.3 
                formatter.Serialize(bFileStream, 300) 'backlogMonitoringRate)
                formatter.Serialize(bFileStream, OPCUABrowseValueOnly)
                formatter.Serialize(bFileStream, EnableClassicTCP)
                formatter.Serialize(bFileStream, False) 'OneOrMoreCoreTagsWriteOnly)

                'V12.6
                formatter.Serialize(bFileStream, BackupPortNumber)
                formatter.Serialize(bFileStream, ClientBackupPortNumber)

                'V12.8.1
                formatter.Serialize(bFileStream, TrendStepped)
                formatter.Serialize(bFileStream, TrendNumberOfSteps)

                'V12.9
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsKafka)

                'V12.6.7
                formatter.Serialize(bFileStream, OPCUABrowseVariables)

                '13
                formatter.Serialize(bFileStream, WebsocketUpdateRate)
                formatter.Serialize(bFileStream, OASTotals.EnableRetainTotals)
                formatter.Serialize(bFileStream, OASTotals.TotalsFilePath)
                formatter.Serialize(bFileStream, OASRetainValues.RetainValuesFrequency)
                formatter.Serialize(bFileStream, OASTimeOnAndCounts.RetainTimeOnAndCountFrequency)
                formatter.Serialize(bFileStream, OASTotals.RetainTotalsFrequency)
                formatter.Serialize(bFileStream, OASTrends.RetainTrendsFrequency)
                formatter.Serialize(bFileStream, OASAlarms.RetainAlarmsFrequency)

                '13.5.3
                formatter.Serialize(bFileStream, OASDataRoute.m_LoadDefaultDataRouteConfiguration)
                formatter.Serialize(bFileStream, OASDataRoute.m_DataRouteConfigurationFilePath)

                '13.5.10
                SyncLock MQTTBrokerTopicAliases
                    ' The array length is read while the MQTTBrokerTopicAliases lock is held. A
                    ' length of 3 writes 3 followed by six strings, tag name then alias for
                    ' indexes 0 to 2. A length of 0 writes only the count, because the loop is
                    ' skipped. A Nothing array makes Length throw, and the save ends in the inner
                    ' catch.
                    Dim arrayLength As Integer = MQTTBroker_Topics_And_Tags.Length
                    formatter.Serialize(bFileStream, arrayLength)
                    If arrayLength > 0 Then
                        Dim arrayLength1 As Integer = arrayLength - 1
                        For i As Integer = 0 To arrayLength1
                            formatter.Serialize(bFileStream, MQTTBroker_Topics_And_Tags(i).TagName)
                            formatter.Serialize(bFileStream, MQTTBroker_Topics_And_Tags(i).AliasName)
                        Next
                    End If
                End SyncLock

                '13.5.10
                formatter.Serialize(bFileStream, OPCUAMaxPublishingInterval)

                '13.8
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsCalcs)
                formatter.Serialize(bFileStream, BufferDriverIoTPublish)

                '13.9.5
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsDatabase)

                '13.9.7
                formatter.Serialize(bFileStream, OASMQTTBrokerEnable)
                formatter.Serialize(bFileStream, OASMQTTBrokerEnableTags)
                formatter.Serialize(bFileStream, OASMQTTBrokerRetain)

                '13.9.12
                formatter.Serialize(bFileStream, CustomDateTimeString)
                formatter.Serialize(bFileStream, DateTimeStringFormat)
                formatter.Serialize(bFileStream, StatisticCalculationsFrequency)

                '13.9.16
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsDataLog_Group)

                '13.10.2
                formatter.Serialize(bFileStream, AuditOptions.Enabled)
                ' The audit settings are written field by field, nine values in this fixed order,
                ' rather than as one AuditOptions object.
                formatter.Serialize(bFileStream, AuditOptions.TimestampUseUtc)
                formatter.Serialize(bFileStream, AuditOptions.RetentionDays)
                formatter.Serialize(bFileStream, AuditOptions.AuditConfigCrud)
                formatter.Serialize(bFileStream, AuditOptions.AuditSaveLoad)
                formatter.Serialize(bFileStream, AuditOptions.AuditCsvImport)
                formatter.Serialize(bFileStream, AuditOptions.AuditCsvExport)
                formatter.Serialize(bFileStream, AuditOptions.AuditTagValueWrites)
                formatter.Serialize(bFileStream, AuditOptions.AuditEngineLifecycle)

                'V14: Config secure web port for mTLS config changes
                formatter.Serialize(bFileStream, RESTWebConfigSecurePort)

                'V15: Secure binary protocol (mTLS) options
                formatter.Serialize(bFileStream, SecureBinaryEnabled)
                formatter.Serialize(bFileStream, SecureTCPPortNumber)
                formatter.Serialize(bFileStream, SecureBackupPortNumber)
                formatter.Serialize(bFileStream, SecureBinaryMTLS)
                formatter.Serialize(bFileStream, RequireSecureBinary)

                'V15: Secure MCP Server options
                formatter.Serialize(bFileStream, SecureMcpEnabled)
                formatter.Serialize(bFileStream, SecureMcpPort)

                'V15: Client-facing protocol security
                formatter.Serialize(bFileStream, RequireSecureMCP)
                formatter.Serialize(bFileStream, RequireSecureREST)

                '13.13.15
                formatter.Serialize(bFileStream, OPCUABrowseDirect)

                '13.13.16
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsSnowflake)

                '13.13.17
                formatter.Serialize(bFileStream, OASRetainShelves.EnableRetainShelvesFile)

                'V14: NorbeTec Gateway options
                formatter.Serialize(bFileStream, NorbeTecGatewayOptions.ToPersistString())
                ' The gateway options are flattened into one string by ToPersistString, so they
                ' take a single slot however many settings they hold. The gateway's own
                ' transaction-log switch follows.
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsNorbeTecGateway)

                '14.1.66
                'Serialize MQTT Broker extended options
                formatter.Serialize(bFileStream, OASMQTTBrokerDisableRetain)
                ' The extended MQTT broker settings follow in a fixed order of four:
                ' disable-retain flag, maximum pending messages, auto-size flag and group maximum
                ' tags per message.
                formatter.Serialize(bFileStream, OASMQTTBrokerMaxPendingMessages)
                formatter.Serialize(bFileStream, OASMQTTBrokerAutoSizePendingMessages)
                formatter.Serialize(bFileStream, OASMQTTBrokerGroupMaxTagsPerMessage)

                '14.34: oBIX Server options
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsoBIX)
                ' No count precedes these values. One value is written per entry in
                ' oBIXServerOptionNames, in that list's order, so the number of slots depends on
                ' the list at save time, and a reader has to walk the same list to stay in step.
                For Each name As String In oBIXServerOptionNames
                    formatter.Serialize(bFileStream, GetoBIXServerOption(name))
                Next

                '14.36: BACnet Server options
                formatter.Serialize(bFileStream, OASLogs.m_LogTransactionsBACnet)

                'close the file stream
                bFileStream.Close()

                ' Save secure credentials store
                SecComStore.Save()

                ' Reached only after the stream is closed and SecComStore.Save has returned. A
                ' save that follows a failed one clears the flag and logs a single success
                ' message, while routine successes log nothing.
                If SystemErrorSaveOptions02 Then
                    SystemErrorSaveOptions02 = False
                    LogSystemError(OASErrors.ErrorsEnum.ServiceOperationError, False, "Service", "Options", "Save", 2, "Options saved successfully.")
                End If

            Catch ex As Exception
                ' Any exception while opening, writing or closing the file, or saving the
                ' credential store, lands here. SecComStore.Save is skipped when the failure comes
                ' earlier in the block, and the raised flag makes the next good save log its
                ' success message.
                LogSystemErrorWithStack(OASErrors.ErrorsEnum.ServiceOperationError, True, "Service", "Options", "Save", 2, "Options not saved. Exception", , , , New StackFrame(0, True))
                SystemErrorSaveOptions02 = True
                'in case the Stream is held open
                Try
                    ' The stream is Nothing when the failure came from the FileStream constructor;
                    ' otherwise the handle is released here. Exceptions from Close are swallowed
                    ' so the failure already logged stays the reported one.
                    If bFileStream IsNot Nothing Then
                        bFileStream.Close()
                    End If
                Catch
                End Try
            End Try

        Catch ex As Exception
            ' Catches exceptions thrown outside the inner Try, such as from the directory checks
            ' or from the inner handler's own logging. It logs the same message and raises the
            ' same flag.
            LogSystemErrorWithStack(OASErrors.ErrorsEnum.ServiceOperationError, True, "Service", "Options", "Save", 2, "Options not saved. Exception", , , , New StackFrame(0, True))
            SystemErrorSaveOptions02 = True
        End Try
    End Sub


#End Region

End Class
