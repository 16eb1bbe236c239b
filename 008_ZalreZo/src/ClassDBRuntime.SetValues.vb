' Applies a positional runtime configuration array to one data-logging connection instance. Each
' element is copied into its backing field, and the tag bookkeeping that depends on those settings
' is then rebuilt. SetValues first decides which refresh flags and "changed but not yet set"
' markers to raise, and the first call after construction forces all of them. It then derives a
' few values: update-queue use, a Linux authentication error latch, the two data-change CSV
' columns and the daily logging schedule. When logging is active, or a continuous log has already
' run, it prunes stale cached tag values and registers the needed tags with OASDataLog under
' DBConnInstanceGUID, changing shared tables only inside SyncLock blocks on the tables themselves.
Imports System.Text.Json.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ClassDBRuntime

#Region "Functions and Subs: Internal Functions"

    ''' <summary>
    ''' Expects at least 131 elements in a fixed order: index 0 is the refresh trigger, 1 a
    ''' full-refresh trigger, 3 and 4 the data-change-tag and field change markers, and 5 onward the
    ''' settings in the order assigned below. If the array is shorter or an element has the wrong
    ''' type, the exception is thrown inside the Try. Fields before the failing index then keep
    ''' their new values and later ones keep their old values.
    ''' </summary>
    Friend Sub SetValues(ByVal localArray() As Object)
        Try
            'if any cause for refresh is true we set the RefreshAllLogData true
            Dim RefreshAllLogCause01Local As Boolean = CBool(localArray(0))

            ' The first call, while m_SetValuesCalledOnce is still False, is treated like a
            ' requested refresh, so a freshly created instance always rebuilds its log data.
            ' RefreshAllLogCause02 records that the refresh came from the first call rather than
            ' from element 0. These flags are only raised in this method, never lowered.
            If (RefreshAllLogCause01Local) Or (m_SetValuesCalledOnce = False) Then
                If RefreshAllLogCause01Local Then
                    RefreshAllLogCause01 = True
                End If
                If (m_SetValuesCalledOnce = False) Then
                    RefreshAllLogCause02 = True
                End If
                RefreshAllLogDataNeeded = True
            End If

            'causes that will refresh all data
            If (CBool(localArray(1))) Or (m_SetValuesCalledOnce = False) Then
                ' Element 1 or the first call asks for a full refresh, which is tracked apart from
                ' the ordinary refresh flag set above.
                RefreshAllLogDataFullRefreshNeeded = True
            End If

            ' Each marker is OR-ed with the first-call test and can only set its member flag to
            ' True. A False element leaves an earlier change pending until the tag-handling block
            ' below consumes it, and that happens only when the block's logging condition holds.
            Dim DataChangeTagsWithAliasChangedButNotYetSetLocal As Boolean = CBool(localArray(3)) Or (m_SetValuesCalledOnce = False)
            Dim FieldsChangedButNotYetSetLocal As Boolean = CBool(localArray(4)) Or (m_SetValuesCalledOnce = False)

            If DataChangeTagsWithAliasChangedButNotYetSetLocal Then m_DataChangeTagsWithAliasChangedButNotYetSet = True
            If FieldsChangedButNotYetSetLocal Then m_FieldsChangedButNotYetSet = True

            ' From here the settings are plain copies. CBool, CInt and CDbl turn a Nothing element
            ' into False or 0, and CType to String leaves Nothing as Nothing.
            m_Name = CType(localArray(5), String)
            m_DBFieldsArray = CType(localArray(6), ClassDBField())
            m_LoggingType = CType(localArray(7), LoggingTypeTypes)
            m_LoggingRate = CDbl(localArray(8))
            ' Guards against a rate that is zero or negative: a configured 0 or -5 is stored as 1.
            If m_LoggingRate <= 0 Then m_LoggingRate = 1
            m_SnapshotTime = CDbl(localArray(9))
            m_PerformOPCDeviceRead = CBool(localArray(10))
            m_LoggingActive = CBool(localArray(11))
            m_TagForEventDrivenLogging = CType(localArray(12), String)
            m_EventDrivenDigitalLogType = CType(localArray(13), EventDrivenDigitalLogTypes)
            m_DateTimeFieldName = CType(localArray(14), String)
            m_IncludeTimeField = CBool(localArray(15))
            m_TimeFieldName = CType(localArray(16), String)
            m_UseMilliSecondFieldName = CBool(localArray(17))
            m_MilliSecondFieldName = CType(localArray(18), String)
            m_UseMicroSecondFieldName = CBool(localArray(19))
            m_MicroSecondFieldName = CType(localArray(20), String)
            m_UseNanoSecondFieldName = CBool(localArray(21))
            m_NanoSecondFieldName = CType(localArray(22), String)
            m_DataChangeTagFieldName = CType(localArray(23), String)
            m_DataChangeValueFieldName = CType(localArray(24), String)
            m_DataChangeValueDataType = CType(localArray(25), ClassDBRuntime.DataTypeTypes)
            m_DataChangeValueTextLength = CInt(localArray(26))
            m_DataChangeTagsWithAlias = CType(localArray(27), ClassTagNamesWithAlias())
            m_DataChangeDeadband = CDbl(localArray(28))
            m_DisableNewTimeStampCheck = CBool(localArray(29))
            m_CreatePrimaryIndexForEventLogging = CBool(localArray(30))
            m_KeepItemsOnScanWhenDisabled = CBool(localArray(31))
            m_DisableLoggingInitialValuesOnActive = CBool(localArray(32))
            m_DoNotBufferWhenNullsAreNotAllowedInDatabase = CBool(localArray(33))
            m_DoNotBufferOnError = CBool(localArray(34))
            m_WriteDataImmediately = CBool(localArray(35))
            m_DoNotBufferOnPrimaryIndexFailure = CBool(localArray(36))
            m_EnableTransactionIDProcessing = CBool(localArray(37))
            m_WriteSingleAfterMultipleWriteFail = CBool(localArray(38))
            m_StoredProcedureLogging = CBool(localArray(39))
            m_MultipleWriteWithTableLock = CBool(localArray(40))
            m_MultipleWriteWithFireEvents = CBool(localArray(41))
            m_BulkCopyBatchSize = CInt(localArray(42))
            m_MultipleWriteLimit = CInt(localArray(43))
            m_UseGetAppLock = CBool(localArray(44))
            m_CreateOnlyOneRecord = CBool(localArray(45))
            ' A missing time of day becomes a zero TimeSpan, i.e. midnight, instead of failing the
            ' cast.
            m_TimeOfDayToLogData = CType(If(localArray(46) Is Nothing, New TimeSpan, CType(localArray(46), TimeSpan)), TimeSpan)
            m_SetDateAndTimeToPreviousDay = CBool(localArray(47))
            m_RemoveOldData = CBool(localArray(48))
            m_RemoveOldDataDays = CInt(localArray(49))
            m_UseDateAndTimeField = CBool(localArray(50))
            m_UpdateWithQueryString = CBool(localArray(51))
            m_InsertIfQueryRecordsDoNotExist = CBool(localArray(52))
            m_QueryString = CType(localArray(53), String)
            m_UseTagValueForQueryString = CBool(localArray(54))
            m_TagForQueryString = CType(localArray(55), String)
            m_CreateAndVerifyTable = CBool(localArray(56))
            m_LogToCSV = CBool(localArray(57))
            m_AppendYearToCSVFileName = CBool(localArray(58))
            m_AppendMonthToCSVFileName = CBool(localArray(59))
            m_AppendDayToCSVFileName = CBool(localArray(60))
            m_AppendDateToCSVFileName = CBool(localArray(61))
            m_AppendHourToCSVFileName = CBool(localArray(62))
            m_AppendMinuteToCSVFileName = CBool(localArray(63))
            m_PathForCSVFileName = CType(localArray(64), String)
            m_CSVFileName = CType(localArray(65), String)
            m_CSVSeparatorCharacter = CType(localArray(66), String)
            m_IncludeCSVHeader = CBool(localArray(67))
            m_CSVFileNameExtension = CType(localArray(68), String)
            m_LogToDB = CBool(localArray(69))
            m_DBProvider = CType(localArray(70), DBProviderTypes)
            m_DBServerName = CType(localArray(71), String)
            m_DatabaseName = CType(localArray(72), String)
            ' AndAlso means the server name is only examined for the Oracle provider. The suffix
            ' test runs on the lower-cased name, so mixed-case server names also match. A match
            ' replaces element 72 with the fixed database name "DATABASE".
            If m_DBProvider = DBProviderTypes.Oracle AndAlso m_DBServerName.ToLower.EndsWith("amazonaws.com") Then
                m_DatabaseName = "DATABASE"
            End If
            m_TableName = CType(localArray(73), String)
            m_UseWinNTAuthentication = CBool(localArray(74))
            m_DBUserName = CType(localArray(75), String)
            m_DBPassword = CType(localArray(76), String)
            m_UseTagValueForConfirmation = CBool(localArray(77))
            m_TagForConfirmation = CType(localArray(78), String)
            m_UseTagValueForErrors = CBool(localArray(79))
            m_TagForErrors = CType(localArray(80), String)
            m_ConfirmWithSuccessWhenWrittenToBuffer = CBool(localArray(81))
            m_TimeStampOffsetHours = CInt(localArray(82))
            m_MongoDBPort = CInt(localArray(83))
            m_CassandraPort = CInt(localArray(84))
            m_PostgreSQLPort = CInt(localArray(85))
            m_SQLServerPort = CInt(localArray(86))
            m_OraclePort = CInt(localArray(87))
            m_mySQLPort = CInt(localArray(88))
            m_MariaDBPort = CInt(localArray(89))
            m_IncrementTimeWhenMultipleTagsPerField = CDbl(localArray(90))
            m_DateTimeFieldHighRes = CBool(localArray(91))
            m_ConvertTimestampsToUTC = CBool(localArray(92))
            m_ConvertTimestampsToLocalTime = CBool(localArray(93))
            m_InfluxDBPort = CInt(localArray(94))
            m_InfluxDBIndexedFields = CType(localArray(95), String)
            m_InfluxDBRetentionTime = CType(localArray(96), String)
            m_ConnectTimeout = CType(localArray(97), Integer)
            m_CSVOverwriteFile = CBool(localArray(98))
            m_InfluxDBVersion = CType(localArray(99), ClassOASProperties.VersionTypes)
            m_InfluxDBBucket = CType(localArray(100), String)
            m_InfluxDBOrg = CType(localArray(101), String)
            m_InfluxDBUrl = CType(localArray(102), String)
            m_InfluxDBToken = CType(localArray(103), String)
            m_OracleUseTNSNamesFile = CType(localArray(104), Boolean)
            m_OracleTNSNamesFolder = CType(localArray(105), String)
            m_LogBooleanTrueAs1 = CType(localArray(106), Boolean)
            m_Cluster = CType(localArray(107), String)
            m_AccessKey = CType(localArray(108), String)
            m_SecretKey = CType(localArray(109), String)
            m_RedshiftPort = CType(localArray(110), Integer)
            m_AmazonRegion = CType(localArray(111), String)
            m_Url = CType(localArray(112), String)
            m_RemoveOldCSVFiles = CBool(localArray(113))
            m_RemoveOldCSVFilesDays = CType(localArray(114), Integer)
            m_WithTimeZone = CType(localArray(115), Boolean)
            m_LogWithTimeZone = CType(localArray(116), Boolean)
            m_BulkCopyTimeout = CType(localArray(117), Integer)
            m_Timeout = CType(localArray(118), Integer)
            m_NumberOfRetries = CType(localArray(119), Integer)
            m_ReconnectTime = CType(localArray(120), Integer)
            m_RetryWaitTime = CType(localArray(121), Double)
            m_DisableLoggingNullValues = CType(localArray(122), Boolean)
            m_MongoDBSrv = CType(localArray(123), Boolean)
            m_EnableSSL = CType(localArray(124), Boolean)
            m_SSLCertificate = CType(localArray(125), String)
            m_SSLKey = CType(localArray(126), String)
            m_MySQLSSLMode = CType(localArray(127), ClassOASProperties.MySQLSSLModes)
            m_TrustServerCertificate = CType(localArray(128), Boolean)
            m_Date_Format = CType(localArray(129), String)
            m_Time_Format = CType(localArray(130), String)
            ' Any one of the three settings turns on the update queue. For example,
            ' UpdateWithQueryString False and no tag, but a non-empty query string, still gives
            ' True. In VB a Nothing string compares equal to "", so a missing query string counts
            ' as empty.
            m_UseUpdateQueue = (m_UpdateWithQueryString) Or (m_UseTagValueForQueryString) Or (m_QueryString <> "")
            ' Applies to a Linux host using Windows authentication with either SQL Server provider
            ' type. The error is logged on every call while that combination persists.
            ' m_SystemErrorLinux01 latches it, so the "Log In correctly specified." message is
            ' logged only once, on the first call after the combination is gone.
            If (OASSystem.LinuxOS) And (m_UseWinNTAuthentication) And ((m_DBProvider = DBProviderTypes.SQLServer) Or (m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                m_SystemErrorLinux01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Linux", 1, "Windows Authentication cannot be used on Linux", False, False, "", New StackFrame(0, True))
            Else
                If m_SystemErrorLinux01 Then
                    m_SystemErrorLinux01 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Linux", 1, "Log In correctly specified.", False, False, "")
                End If
            End If

            'end more runtime parameters

            'Add the DataChangeTag and DataChangeValue fields to the CSVFields array
            'Note the array index is ZERO BASED so the last array index will be 1

            m_DataChangeCSVFieldsArray(0) = New ClassDBField(
                m_DataChangeTagFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.StringData, 255, False)

            ' Both columns are rebuilt on every call, so the CSV output follows renamed fields or
            ' a changed value type. The value column takes the configured data type and text
            ' length, while the tag column is fixed at 255-character string data.
            ' m_DataChangeCSVFieldsArray must already hold at least two slots.
            m_DataChangeCSVFieldsArray(1) = New ClassDBField(
                m_DataChangeValueFieldName, Nothing,
                CType(m_DataChangeValueDataType, ClassOASProperties.DataTypeDBTypes), m_DataChangeValueTextLength, False)

            '**********
            'End add the DataChangeTag and DataChangeValue fields to the CSVFields
            '**********

            'Begin change time for logging data

            Dim TimeSpanDifference As TimeSpan = m_LastTimeOfDayToLogData.Subtract(m_TimeOfDayToLogData)
            ' Example: moving the scheduled time from 08:00 to 09:00 gives a difference of -3600
            ' seconds, which is non-zero, so both day trackers go back to 0. Both branches store
            ' the new time, so an unchanged time leaves the trackers as they were.
            If TimeSpanDifference.TotalSeconds <> 0 Then
                'the time of day to log data differs from the last one, so the last logged day is reset
                m_LastDayLogged = 0
                m_LastDayLocked = 0
                m_LastTimeOfDayToLogData = m_TimeOfDayToLogData
            Else
                m_LastTimeOfDayToLogData = m_TimeOfDayToLogData
            End If

            'end change time for logging data

            m_TagsNotArray.Clear()

            ' Recomputed from scratch on every call, together with the insert-only set, so tags
            ' removed from the fields no longer count.
            m_OneOrMoreLocalTags = False
            m_InsertOnlyTagsHashtable.Clear()

            ' Empty tag names are skipped. Any tag that neither starts with "\\" nor contains
            ' "RemoteSCADAHosting." counts as local: "Ramp.Value" sets m_OneOrMoreLocalTags, while
            ' "\\Server1\Ramp.Value" does not. Insert-only tags are keyed by their own name, so a
            ' tag used by several insert-only fields is stored once.
            For Each DBField As ClassDBField In m_DBFieldsArray
                For Each TagName_Local As String In DBField.Tags

                    If TagName_Local <> "" Then
                        If (((Not (TagName_Local.StartsWith("\\"))) And
                            (Not (TagName_Local.Contains("RemoteSCADAHosting."))))) Then

                            m_OneOrMoreLocalTags = True
                        End If
                        If (DBField.InsertOnly) AndAlso (Not (m_InsertOnlyTagsHashtable.ContainsKey(TagName_Local))) Then
                            m_InsertOnlyTagsHashtable.Add(TagName_Local, TagName_Local)
                        End If
                    End If
                Next TagName_Local
            Next DBField

            'Loading it to the internal configuration for Logging Parameters
            '**************************************
            'Start Loading the configuration data to the OPC Groups and Tags of the DB Generic

            If (m_LoggingActive) Or ((m_RuntimeHasBeenStartAtLeastOnce) And
            ((m_LoggingType = LoggingTypeTypes.Continuous) Or (m_LoggingType = LoggingTypeTypes.ContinuousNarrow))) Then

                ' Reached when logging is active, or when a continuous or continuous-narrow log
                ' has started before. Because this flag stays True, later calls for such a log
                ' keep entering this block after logging is deactivated.
                m_RuntimeHasBeenStartAtLeastOnce = True

                ' Consumes the fields marker. Cached row values whose tag is no longer referenced
                ' by any field are removed, then a refresh is requested with cause 03.
                If m_FieldsChangedButNotYetSet Then
                    'we remove the values of the tags that are no longer used by any field
                    m_FieldsChangedButNotYetSet = False
                    Dim DeleteList As New List(Of Object)
                    ' The pruning runs under the lock on the table itself, so any code that also
                    ' locks this object sees either the old or the pruned contents.
                    SyncLock m_DataChangeRowTagValuesHashtable

                        If m_DataChangeRowTagValuesHashtable.Count > 0 Then
                            Dim FieldsHastable As New Dictionary(Of String, Object)

                            'create a hashtable with all current fields
                            For Each DBField As ClassDBField In m_DBFieldsArray
                                For Each TagName_Local As String In DBField.Tags
                                    ' Every tag of every field goes into the lookup set, including
                                    ' empty names. The set is only built when the cache has
                                    ' entries.
                                    If Not (FieldsHastable.ContainsKey(TagName_Local)) Then FieldsHastable.Add(TagName_Local, TagName_Local)
                                Next TagName_Local
                            Next DBField

                            'we iterate for each key but we are going to delete from the hashtable
                            'so we check first if the key is not in FieldsHashTable to save it on the DeleteList
                            For Each KeyString As String In m_DataChangeRowTagValuesHashtable.Keys
                                ' Example: if the fields now use tags A and B and the cache holds
                                ' keys A and C, only C goes on the delete list.
                                If Not (FieldsHastable.ContainsKey(KeyString)) Then
                                    DeleteList.Add(KeyString)
                                End If
                            Next KeyString

                            ' Removing from a dictionary or hashtable while enumerating its Keys
                            ' throws InvalidOperationException, which is why the keys are
                            ' collected first.
                            If DeleteList.Count > 0 Then
                                'deletion is done outside the enumeration
                                'throughout the keys of the hashtable
                                'precisely to avoid that issue of dual access
                                For Each KeyString As String In DeleteList
                                    m_DataChangeRowTagValuesHashtable.Remove(KeyString)
                                Next KeyString
                            End If

                        End If
                    End SyncLock
                    RefreshAllLogCause03 = True
                    RefreshAllLogDataNeeded = True
                End If

                ' Consumes the data-change-tag marker. Stored values are discarded, the
                ' tag-to-alias table is rebuilt, the tags are registered for monitoring, and a
                ' refresh is requested with cause 04.
                If m_DataChangeTagsWithAliasChangedButNotYetSet Then 'change of items or deadband
                    'we clear the old values and rebuild the data change tags
                    m_DataChangeTagsWithAliasChangedButNotYetSet = False
                    Dim TagsHastable As New Dictionary(Of String, Object)
                    Dim DeleteList As New List(Of Object)
                    ' TagsHastable is created empty just above and nothing is added to it, so
                    ' every key lands on DeleteList and the whole value table is emptied. Removal
                    ' again happens after the enumeration ends.
                    SyncLock m_DataChangeTagValuesHashtable
                        'collect the keys that are not in the tags hashtable
                        For Each KeyString As String In m_DataChangeTagValuesHashtable.Keys
                            If Not (TagsHastable.ContainsKey(KeyString)) Then
                                DeleteList.Add(KeyString)
                            End If
                        Next
                        If DeleteList.Count > 0 Then
                            'iterate throughout the tags as we clean not existing tags
                            For Each KeyString As String In DeleteList
                                m_DataChangeTagValuesHashtable.Remove(KeyString)
                            Next
                        End If
                    End SyncLock

                    ' The lock is held across the rebuild and the registration call, so code
                    ' locking the same object never finds the tag-to-alias table partly filled.
                    SyncLock m_DataChangeTagsHashTable
                        m_DataChangeTagsHashTable.Clear()

                        Dim AllTagsList As New List(Of String)
                        Dim NetworkRemoteSCADAHostTagsHashtable As New Dictionary(Of String, Object)

                        For Each TagName_Local As ClassTagNamesWithAlias In m_DataChangeTagsWithAlias
                            ' A tag name that appears twice in m_DataChangeTagsWithAlias keeps the
                            ' alias of its first entry.
                            If Not (m_DataChangeTagsHashTable.ContainsKey(TagName_Local.TagName)) Then m_DataChangeTagsHashTable.Add(TagName_Local.TagName, TagName_Local.AliasName)
                            ' An empty tag name is still added to the alias table and to
                            ' AllTagsList below; only the network check is skipped for it.
                            If TagName_Local.TagName <> "" Then
                                If (TagName_Local.TagName.StartsWith("\\")) Or
                                    (TagName_Local.TagName.Contains("RemoteSCADAHosting.")) Then

                                    'networked tag - we need to get the node and the RemoteSCADAHost
                                    'networked tags for which we are adding to the group all tags from the RemoteSCADAHost

                                    Dim NetworkNode As String
                                    Dim RemoteSCADAHost As String
                                    Dim TagOnRemoteSCADAHost As String
                                    ' The node and remote host obtained here select which
                                    ' ServiceTimeUpdate tag is monitored for this source.
                                    ModuleCommon_Utils.GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(
                                        TagName_Local.TagName, NetworkNode, RemoteSCADAHost, TagOnRemoteSCADAHost)

                                    'Get the ServiceTimeUpdate of the RemoteSCADAHost on the networked node
                                    Dim ServiceTimeUpdateTagName As String = NetworkNode 'Combined network path and tag
                                    ' Builds the ServiceTimeUpdate path for the tag's source. Node
                                    ' "Srv" with no host gives "\\Srv\ServiceTimeUpdate", and node
                                    ' "localhost" with host "H1" gives
                                    ' "RemoteSCADAHosting.H1.ServiceTimeUpdate". Node "Srv" with
                                    ' host "H1" gives
                                    ' "\\Srv\RemoteSCADAHosting.H1.ServiceTimeUpdate". The initial
                                    ' value taken from NetworkNode is always replaced by one of
                                    ' the branches.
                                    If RemoteSCADAHost = "" Then
                                        'The uses supplied the Network Node but no RemoteSCADAHost
                                        ServiceTimeUpdateTagName = "\\" & NetworkNode & "\"
                                    ElseIf NetworkNode = "localhost" Then
                                        ServiceTimeUpdateTagName = "RemoteSCADAHosting." & RemoteSCADAHost & "."
                                    Else
                                        'The uses supplied both the Network Node and the RemoteSCADAHost
                                        ServiceTimeUpdateTagName = "\\" & NetworkNode & "\" &
                                                                    "RemoteSCADAHosting." & RemoteSCADAHost & "."
                                    End If

                                    ' The scratch dictionary makes each source contribute its
                                    ' ServiceTimeUpdate tag only once, however many of its tags
                                    ' are listed. That tag enters AllTagsList ahead of the data
                                    ' tag that first needed it.
                                    If Not (NetworkRemoteSCADAHostTagsHashtable.ContainsKey(
                                            ServiceTimeUpdateTagName & "ServiceTimeUpdate")) Then

                                        NetworkRemoteSCADAHostTagsHashtable.Add(
                                            ServiceTimeUpdateTagName & "ServiceTimeUpdate",
                                            ServiceTimeUpdateTagName & "ServiceTimeUpdate")
                                        AllTagsList.Add(ServiceTimeUpdateTagName & "ServiceTimeUpdate")
                                    End If
                                Else
                                    'Not a network tag or tag on RemoteSCADAHost - We use the ServiceTimeUpdate variable 
                                    'on the local project to add tags
                                    m_OneOrMoreLocalTags = True 'In this case we add the ServiceTimeUpdate variable,
                                    'which is a local tag so the one or more local tags becomes true
                                End If
                            End If
                            ' Every entry, local or networked, is added here after any
                            ' ServiceTimeUpdate tag for its source. A repeated tag name is added
                            ' again, because only the alias table is deduplicated.
                            AllTagsList.Add(TagName_Local.TagName)
                        Next TagName_Local

                        'jump now and add all the tags
                        If AllTagsList.Count > 0 Then
                            ' Registration under DBConnInstanceGUID happens only when the list has
                            ' entries, so an empty data-change list registers nothing.
                            OASDataLog.AddDBTagsToMonitor(DBConnInstanceGUID, AllTagsList.ToArray)
                        End If
                    End SyncLock
                    RefreshAllLogCause04 = True
                    RefreshAllLogDataNeeded = True
                End If

                'Start Tag to Monitor Query String
                If Not (m_UseTagValueForQueryString) Or (m_TagForQueryString = "") Then
                    ' Not binds only to m_UseTagValueForQueryString. The fixed query string is
                    ' therefore used when tag values are disabled or when no tag is named; for
                    ' example, UseTagValueForQueryString True with an empty tag name still uses
                    ' m_QueryString.
                    m_QueryStringToUse = m_QueryString
                Else
                    ' In this branch m_QueryStringToUse is left as it was; the named tag is only
                    ' registered for monitoring.
                    OASDataLog.AddDBTagToMonitor(DBConnInstanceGUID, m_TagForQueryString)
                End If
                'End Tag to Monitor Query String

                If ((m_LoggingType = LoggingTypeTypes.EventDriven) Or (m_LoggingType = LoggingTypeTypes.EventDrivenNarrow) Or
                        (m_LoggingType = LoggingTypeTypes.Snapshot)) AndAlso (m_TagForEventDrivenLogging <> "") Then
                    ' Event-driven, event-driven-narrow and snapshot logging register their
                    ' trigger tag here. An empty trigger name registers nothing, and continuous
                    ' types never register one.
                    OASDataLog.AddDBTagToMonitor(DBConnInstanceGUID, m_TagForEventDrivenLogging)
                End If

            End If

            ' End Handling Log on Event
            'End of tag handling

            If (Not (m_LoggingActive)) AndAlso (m_LoggingActivePrevious) Then
                ' Errors are cleared only on the change from active to inactive, judged by
                ' m_LoggingActivePrevious, which this method reads but does not update.
                ClearSystemErrors()
            End If
            ' Set on every pass that reaches this point, whether or not any value actually
            ' changed.
            SendAllParameters = True
            ' Set last in the Try. If an exception occurs earlier, the next call is again treated
            ' as the first and forces every refresh flag and change marker.
            m_SetValuesCalledOnce = True
            ModuleCommon.DBConnParameterHasChanged_45 = True 'To capture changes in Local variables on RemoteSCADAServer 4.5 and above
            ModuleCommon.DBConnParameterHasChanged_Local = True 'To capture changes in Local variables on RemoteSCADAServer prior to 4.5
            ' Latched error recovery: after a call that ended in the Catch below, the next
            ' successful call logs one "Main OK" message and clears the latch.
            If m_SystemErrorSetParameters7 Then
                m_SystemErrorSetParameters7 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 003", 3,
                           "ClassDBRuntime: GetDBConnParameters: Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' Any exception ends the pass and is logged with its message and stack frame each
            ' time. m_SetValuesCalledOnce and SendAllParameters keep their previous values.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "SetParameters - 007", 7,
                                    "ClassDBRuntime: SetValues: Main Exception: " & ex.Message,
                                    False, False, "", New StackFrame(0, True))
            ' Raises the latch that the "Main OK" block above reports and clears on the next
            ' successful call.
            m_SystemErrorSetParameters7 = True
        End Try
    End Sub

#End Region 'Functions and Subs: Internal Functions

End Class 'End of the ClassDBRuntime Class
