' Works out which data logging groups could write rows with the same timestamp key into one
' database table, provides the list of group parameter names and the list of group names, and
' prepares table, database and field names for each database provider.
' TimestampKeyCollisionPartners runs every other group through QualifiesForKeyCollision,
' CollisionTargetKey, KeysOnTimestamp and NarrowTagSet, and AnyCollisionGroupEnabled then checks
' whether the group or any of the partners it found is active. All state is Shared. The collision
' and name methods read the DBs collection, and DBParameterTypesArray stays Nothing until
' SetParameterStrings fills it. SecureGetDBNames checks the caller's credentials before handing
' off to localGetDBNames. CleanDBFieldName works only on its arguments and returns a truncated,
' escaped and, where needed, wrapped name.
Imports System.Text
Imports System.Threading

Partial Class OASDataLog

    Friend Shared m_DBConfigurationFilePath As String = ""
    ''' <summary>
    ''' Shared collection of logging groups that the collision checks and name lookups read, so it
    ''' must be assigned before they are called; while it is Nothing, TimestampKeyCollisionPartners
    ''' returns an empty list and the other readers fall into their Catch blocks.
    ''' </summary>
    Friend Shared DBs As ClassDBs
    Friend Shared m_LoadDefaultDBConfiguration As Boolean

    Friend Shared m_LastUsedDBConfigurationFilePath As String

    Private Shared m_InProcessDataLoggingMaster As Boolean = False
    Friend Shared m_ProcessDataLoggingShouldBeRunning As Boolean
    Friend Shared m_ProcessDataLoggingCount As Integer

    Private Shared m_InProcessDataLoggingConfigs As Boolean = False
    Friend Shared m_ProcessDataLoggingConfigsShouldBeRunning As Boolean
    Friend Shared m_ProcessDataLoggingConfigsCount As Integer

    Private Shared m_SafeInvokeLogDataEventCount As Integer
    Friend Shared CountOfRemoveLogBroadcasts As Long = 0

    Friend Shared m_colDataLogThreadInstanceGUIDs As New Dictionary(Of String, Object)

    Private Shared DBParameterTypesArray As String()

    Friend Shared m_LastProcessDataLoggingCount As Integer = -1
    Friend Shared m_LastProcessDataLoggingConfigsCount As Integer = -1

    Friend Shared m_LastProcessDataLoggingConfigsStep As Integer
    Friend Shared m_LastProcessDataLoggingStep As Integer
    Friend Shared m_LastProcessDataChangeValuesStep As Integer
    Friend Shared m_LastSendLogDataStep As Integer

    ''' <summary>
    ''' Shared field initializers create both timers when the class's shared fields are initialized,
    ''' so ProcessDataLoggingMaster begins firing 30 ms later and then every 30 ms, with no separate
    ''' start call.
    ''' </summary>
    Private Shared ProcessDataLoggingTimer As New System.Threading.Timer(AddressOf ProcessDataLoggingMaster, Nothing, 30, 30)
    ''' <summary>
    ''' Fires ProcessDataLoggingConfigs 100 ms after creation and then every 100 ms, on thread pool
    ''' threads independent of the 30 ms timer above.
    ''' </summary>
    Private Shared ProcessDataLoggingConfigsTimer As New System.Threading.Timer(AddressOf ProcessDataLoggingConfigs, Nothing, 100, 100)


    Private Shared ProcessLogCount As Integer = 0
    Private Shared ProcessLogCountTarget As Integer = 0
    Friend Shared ProcessLogStartupDelayCount As Integer = 0

    Friend Shared CountOfSafeInvokeLogDataEvent As Long = 0

    Friend Shared m_LastProcessDataChangeValuesName As String = ""


    Friend Shared colLogHostData As New Dictionary(Of String, Object)
    ''' <summary>
    ''' The two queues here are non-generic System.Collections.Queue objects, which do no locking of
    ''' their own, unlike the ConcurrentQueue declared next.
    ''' </summary>
    Friend Shared logDataFromProcessAllClientRawValuesQueue As New Queue
    Friend Shared logDataFromProcessOPCValuesQueue As New Queue
    Private Shared logDataFromOtherQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Object)

    Private Shared colPreviousLogHostRefreshes As New Dictionary(Of String, Object)
    Private Shared colLogHostHeaderNeeded As New Dictionary(Of String, Object)

    Friend Shared ListOfTagsForDBs As New Dictionary(Of String, Object)
    Friend Shared ListOfNetworkNodesForDBs As New Dictionary(Of String, Object)

    ''' <summary>
    ''' HH gives a 24-hour clock and every part is zero-padded, so these strings sort in time order
    ''' and contain no AM/PM marker.
    ''' </summary>
    Friend Shared SQLDateFormat As String = "yyyy-MM-dd HH:mm:ss"
    Friend Shared SQLShortDateFormat As String = "yyyy-MM-dd"

    ' Timestamp-key collision: finds the other logging groups that write to the
    ' same database table and would share a timestamp key with the given group.
    Friend Shared Function TimestampKeyCollisionPartners(ByVal groupName As String) As List(Of String)

        ' Starts empty, so every early exit and the empty Catch hand back a list rather than
        ' Nothing; after an exception the caller gets whatever partners were found before it.
        Dim colResult As New List(Of String)

        Try

            ' A missing collection or a blank name means there is nothing to compare against, so
            ' no partners are reported.
            If DBs Is Nothing OrElse String.IsNullOrEmpty(groupName) Then Return colResult

            Dim db As ClassDB = DBs.GetDB(groupName)
            If db Is Nothing OrElse Not QualifiesForKeyCollision(db) Then Return colResult

            ' Computed once for the given group and compared against every candidate; the tag set
            ' is built only for narrow groups and stays Nothing otherwise.
            Dim targetKey As String = CollisionTargetKey(db)
            Dim dbNarrow As Boolean = IsNarrowLogging(db)
            Dim dbTags As HashSet(Of String) = If(dbNarrow, NarrowTagSet(db), Nothing)

            Dim allNames As String() = DBs.GetDBNames()
            If allNames Is Nothing Then Return colResult

            For Each name As String In allNames

                ' The group is never its own partner; names are compared without regard to case,
                ' as in the rest of this method.
                If String.Equals(name, groupName, StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim candidate As ClassDB = DBs.GetDB(name)
                If candidate Is Nothing OrElse Not QualifiesForKeyCollision(candidate) Then Continue For
                ' Candidates must resolve to the same provider, server, database and table as the
                ' given group; for example, two SQL Server groups writing to "Log" and "log" on
                ' the same server and database match here.
                If Not String.Equals(CollisionTargetKey(candidate), targetKey, StringComparison.OrdinalIgnoreCase) Then Continue For

                ' Only a collision when at least one of the groups keys on timestamp.
                If Not KeysOnTimestamp(db) AndAlso Not KeysOnTimestamp(candidate) Then Continue For

                Dim candidateNarrow As Boolean = IsNarrowLogging(candidate)

                Dim overlaps As Boolean
                If Not dbNarrow AndAlso Not candidateNarrow Then
                    ' Neither group uses narrow logging.
                    overlaps = True
                ElseIf db.DBProvider = DBProviderTypes.Firebase Then
                    ' For Firebase, overlaps is set to True even when both groups are narrow, so
                    ' the tag comparison below is never reached for that provider.
                    overlaps = True
                ElseIf dbNarrow AndAlso candidateNarrow Then
                    ' Narrow-vs-narrow: compare the tags the two groups actually scan.
                    Dim candidateTags As HashSet(Of String) = NarrowTagSet(candidate)
                    ' If either group watches no specific tags (blank tag list), treat as
                    ' overlapping to stay conservative.
                    If dbTags Is Nothing OrElse dbTags.Count = 0 OrElse candidateTags Is Nothing OrElse candidateTags.Count = 0 Then
                        overlaps = True
                    Else
                        ' Both groups have tag lists, so they collide only if they share at least
                        ' one tag, matched case-insensitively by the HashSet comparer; for example
                        ' {"T1","T2"} and {"t2","T3"} overlap through T2.
                        overlaps = dbTags.Overlaps(candidateTags)
                    End If
                Else
                    ' One group is narrow and the other is not.
                    overlaps = True
                End If

                ' Each name from GetDBNames is checked once and is added at most once.
                If overlaps Then colResult.Add(name)

            Next

        Catch
        End Try

        ' An exception from DBs or from a group's properties ends the loop early, and the Catch
        ' above swallows it.
        Return colResult

    End Function

    ''' <summary>
    ''' Returns True when the given group or any listed partner has LoggingActive set; a Nothing
    ''' partner list checks only the group itself, and names that no longer resolve are skipped; if
    ''' DBs is Nothing the exception is swallowed and False is returned.
    ''' </summary>
    Friend Shared Function AnyCollisionGroupEnabled(ByVal groupName As String, ByVal partners As List(Of String)) As Boolean

        Try
            Dim db As ClassDB = DBs.GetDB(groupName)
            If db IsNot Nothing AndAlso db.LoggingActive Then Return True

            If partners IsNot Nothing Then
                For Each p As String In partners
                    Dim pdb As ClassDB = DBs.GetDB(p)
                    If pdb IsNot Nothing AndAlso pdb.LoggingActive Then Return True
                Next
            End If

        Catch
        End Try

        Return False

    End Function

    ' Only database-backed groups with a fixed table name can collide.
    Private Shared Function QualifiesForKeyCollision(ByVal db As ClassDB) As Boolean

        ' Every rule below must pass: database logging on, fixed table and database names, no
        ' query-string update mode, a non-blank table name, and a date-and-time field in use.
        If db Is Nothing Then Return False
        If Not db.LogToDB Then Return False
        ' Table or database names taken from tag values are not fixed.
        If db.UseTagValueForTableName OrElse db.UseTagValueForDatabaseName Then Return False
        If db.UpdateWithQueryString Then Return False
        ' A Nothing table name is treated as empty, and whitespace-only names are rejected after
        ' trimming.
        If String.IsNullOrEmpty(If(db.TableName, "").Trim) Then Return False

        ' Groups that log without a date-and-time field are never counted, because a timestamp key
        ' needs one.
        Return db.UseDateAndTimeField

    End Function

    ' Whether a qualifying group's schema is keyed on timestamp.
    Private Shared Function KeysOnTimestamp(ByVal db As ClassDB) As Boolean

        ' The provider rules are checked first and override the narrow and logging-type rules
        ' below; the order of these three Select blocks decides the result.
        Select Case db.DBProvider
            Case DBProviderTypes.Oracle
                Return False
            Case DBProviderTypes.InfluxDB
                ' Only the V2 InfluxDB setting returns False; every other version value counts as
                ' keyed on timestamp.
                Return db.InfluxDBVersion <> ClassOASProperties.VersionTypes.V2
            Case DBProviderTypes.Firebase
                Return True
        End Select

        ' Narrow groups key on timestamp only for the providers listed in the next Select; any
        ' other narrow provider returns False before the logging-type check is reached.
        If IsNarrowLogging(db) Then
            Select Case db.DBProvider
                ' A range over the underlying enum values 8 through 11, plus Redshift, so each
                ' provider whose value falls in that range is included.
                Case CType(8, DBProviderTypes) To CType(11, DBProviderTypes), DBProviderTypes.Redshift
                    Return True
                Case Else
                    Return False
            End Select
        End If

        Select Case db.LoggingType
            Case LoggingTypeTypes.EventDriven, LoggingTypeTypes.DataChangeRow
                ' Event-driven and data-change-row groups are keyed on timestamp only when a
                ' primary index is created for event logging.
                Return db.CreatePrimaryIndexForEventLogging
            Case LoggingTypeTypes.Merlin
                Return False
            Case Else
                ' Every other non-narrow logging type is treated as keyed on timestamp.
                Return True
        End Select

    End Function

    ''' <summary>
    ''' True for exactly three providers: InfluxDB, Firebase and Cassandra; every other provider
    ''' returns False.
    ''' </summary>
    Friend Shared Function TimestampWriteReplacesRow(ByVal db As ClassDB) As Boolean
        Return db.DBProvider = DBProviderTypes.InfluxDB OrElse
               db.DBProvider = DBProviderTypes.Firebase OrElse
               db.DBProvider = DBProviderTypes.Cassandra
    End Function

    ''' <summary>
    ''' The three narrow logging types are the ones whose tags NarrowTagSet compares; every other
    ''' LoggingType counts as wide.
    ''' </summary>
    Private Shared Function IsNarrowLogging(ByVal db As ClassDB) As Boolean
        Return db.LoggingType = LoggingTypeTypes.DataChangeNarrow OrElse
               db.LoggingType = LoggingTypeTypes.ContinuousNarrow OrElse
               db.LoggingType = LoggingTypeTypes.EventDrivenNarrow
    End Function

    ''' <summary>
    ''' Builds a provider|server|database|table key from trimmed, lower-cased parts with Nothing
    ''' read as empty; for example SQLServer, " Srv1", "Plant", "Log" gives
    ''' "SQLServer|srv1|plant|log". The provider part keeps its enum casing, and callers compare the
    ''' keys with OrdinalIgnoreCase.
    ''' </summary>
    Private Shared Function CollisionTargetKey(ByVal db As ClassDB) As String
        Return db.DBProvider.ToString & "|" & _
               (If(db.DBServerName, "").Trim.ToLowerInvariant) & "|" & _
               (If(db.DatabaseName, "").Trim.ToLowerInvariant) & "|" & _
               (If(db.TableName, "").Trim.ToLowerInvariant)
    End Function

    ''' <summary>
    ''' The comparer makes tag matching case-insensitive and removes duplicates, so "Tag1" and
    ''' "TAG1" count once.
    ''' </summary>
    Private Shared Function NarrowTagSet(ByVal db As ClassDB) As HashSet(Of String)
        Dim tagSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim tags As String() = db.DataChangeTags
            If tags IsNot Nothing Then
                For Each t As String In tags
                    ' Nothing entries become empty strings and are then skipped along with blank
                    ' or whitespace-only tags after trimming, so a list holding only blanks yields
                    ' an empty set.
                    Dim tt As String = If(t, "").Trim
                    If tt <> "" Then tagSet.Add(tt)
                Next
            End If
        Catch
        End Try
        ' If reading DataChangeTags throws, the set holds whatever was added so far, which can be
        ' empty; the caller treats an empty set as overlapping everything.
        Return tagSet
    End Function


    Friend Shared Sub SetParameterStrings()
        ' ReDim to upper bound 141 gives 142 slots, indexes 0 through 141; adding a name means
        ' raising this bound and assigning the new last index, or the assignment throws
        ' IndexOutOfRangeException.
        ReDim DBParameterTypesArray(141)
        DBParameterTypesArray(0) = "ReturnSuccess"
        DBParameterTypesArray(1) = "Name"
        DBParameterTypesArray(2) = "DBFields"
        DBParameterTypesArray(3) = "LoggingType"
        DBParameterTypesArray(4) = "LoggingRate"
        DBParameterTypesArray(5) = "LoggingActive"
        DBParameterTypesArray(6) = "UseTagValueToActivateLogging"
        DBParameterTypesArray(7) = "TagForActivateLogging"
        DBParameterTypesArray(8) = "TagForEventDrivenLogging"
        DBParameterTypesArray(9) = "DateTimeFieldName"
        DBParameterTypesArray(10) = "MilliSecondFieldName"
        DBParameterTypesArray(11) = "CreateOnlyOneRecord"
        DBParameterTypesArray(12) = "TimeOfDayToLogData"
        DBParameterTypesArray(13) = "SetDateAndTimeToPreviousDay"
        DBParameterTypesArray(14) = "RemoveOldData"
        DBParameterTypesArray(15) = "RemoveOldDataDays"
        DBParameterTypesArray(16) = "LogToCSV"
        DBParameterTypesArray(17) = "AppendDateToCSVFileName"
        DBParameterTypesArray(18) = "AppendHourToCSVFileName"
        DBParameterTypesArray(19) = "AppendMinuteToCSVFileName"
        DBParameterTypesArray(20) = "PathForCSVFileName"
        DBParameterTypesArray(21) = "UseTagValueToChangePathForCSVFileName"
        DBParameterTypesArray(22) = "TagForPathForCSVFileName"
        DBParameterTypesArray(23) = "CSVFileName"
        DBParameterTypesArray(24) = "UseTagValueToChangeCSVFileName"
        DBParameterTypesArray(25) = "TagForCSVFileName"
        DBParameterTypesArray(26) = "LogToDB"
        DBParameterTypesArray(27) = "DBProvider"
        DBParameterTypesArray(28) = "DBServerName"
        DBParameterTypesArray(29) = "DatabaseName"
        DBParameterTypesArray(30) = "TableName"
        DBParameterTypesArray(31) = "UseWinNTAuthentication"
        DBParameterTypesArray(32) = "DBUserName"
        DBParameterTypesArray(33) = "DBPassword"
        DBParameterTypesArray(34) = "UseTagValueForDBServerName"
        DBParameterTypesArray(35) = "TagForDBServerName"
        DBParameterTypesArray(36) = "UseTagValueForDatabaseName"
        DBParameterTypesArray(37) = "TagForDatabaseName"
        DBParameterTypesArray(38) = "UseTagValueForTableName"
        DBParameterTypesArray(39) = "TagForTableName"
        DBParameterTypesArray(40) = "CSVSeparatorCharacter"
        DBParameterTypesArray(41) = "UseMilliSecondFieldName"
        DBParameterTypesArray(42) = "UseMicroSecondFieldName"
        DBParameterTypesArray(43) = "MicroSecondFieldName"
        DBParameterTypesArray(44) = "UseNanoSecondFieldName"
        DBParameterTypesArray(45) = "NanoSecondFieldName"
        DBParameterTypesArray(46) = "UseTagValueForConfirmation"
        DBParameterTypesArray(47) = "TagForConfirmation"
        DBParameterTypesArray(48) = "UseTagValueForErrors"
        DBParameterTypesArray(49) = "TagForErrors"
        DBParameterTypesArray(50) = "DataChangeTagFieldName"
        DBParameterTypesArray(51) = "DataChangeValueFieldName"
        DBParameterTypesArray(52) = "DataChangeValueDataType"
        DBParameterTypesArray(53) = "DataChangeValueTextLength"
        DBParameterTypesArray(54) = "DataChangeTags"
        DBParameterTypesArray(55) = "AppendYearToCSVFileName"
        DBParameterTypesArray(56) = "AppendMonthToCSVFileName"
        DBParameterTypesArray(57) = "AppendDayToCSVFileName"
        DBParameterTypesArray(58) = "DataChangeDeadband"
        DBParameterTypesArray(59) = "DataChangeTagsWithAlias"
        DBParameterTypesArray(60) = "DisableNewTimeStampCheck"
        DBParameterTypesArray(61) = "CreatePrimaryIndexForEventLogging"
        DBParameterTypesArray(62) = "KeepItemsOnScanWhenDisabled"
        DBParameterTypesArray(63) = "UseDateAndTimeField"
        DBParameterTypesArray(64) = "UpdateWithQueryString"
        DBParameterTypesArray(65) = "InsertIfQueryRecordsDoNotExist"
        DBParameterTypesArray(66) = "QueryString"
        DBParameterTypesArray(67) = "UseTagValueForQueryString"
        DBParameterTypesArray(68) = "TagForQueryString"
        DBParameterTypesArray(69) = "CreateAndVerifyTable"
        DBParameterTypesArray(70) = "EventDrivenDigitalLogType"
        DBParameterTypesArray(71) = "DoNotBufferWhenNullsAreNotAllowedInDatabase"
        DBParameterTypesArray(72) = "WriteSingleAfterMultipleWriteFail"
        DBParameterTypesArray(73) = "MultipleWriteWithTableLock"
        DBParameterTypesArray(74) = "BulkCopyBatchSize"
        DBParameterTypesArray(75) = "ConfirmWithSuccessWhenWrittenToBuffer"
        DBParameterTypesArray(76) = "MultipleWriteLimit"
        DBParameterTypesArray(77) = "TimeStampOffsetHours"
        DBParameterTypesArray(78) = "MultipleWriteWithFireEvents"
        DBParameterTypesArray(79) = "DisableLoggingInitialValuesOnActive"
        DBParameterTypesArray(80) = "IncludeTimeField"
        DBParameterTypesArray(81) = "TimeFieldName"
        DBParameterTypesArray(82) = "ParallelProcessing"
        DBParameterTypesArray(83) = "SnapshotTime"
        DBParameterTypesArray(84) = "StoredProcedureLogging"
        DBParameterTypesArray(85) = "IncludeCSVHeader"
        DBParameterTypesArray(86) = "UseGetAppLock"
        DBParameterTypesArray(87) = "DoNotBufferOnError"
        DBParameterTypesArray(88) = "WriteDataImmediately"
        DBParameterTypesArray(89) = "DoNotBufferOnPrimaryIndexFailure"
        DBParameterTypesArray(90) = "CSVFileNameExtension"
        DBParameterTypesArray(91) = "PerformOPCDeviceRead"
        DBParameterTypesArray(92) = "MongoDBPort"
        DBParameterTypesArray(93) = "CassandraPort"
        DBParameterTypesArray(94) = "PostgreSQLPort"
        DBParameterTypesArray(95) = "SQLServerPort"
        DBParameterTypesArray(96) = "OraclePort"
        DBParameterTypesArray(97) = "mySQLPort"
        DBParameterTypesArray(98) = "MariaDBPort"
        DBParameterTypesArray(99) = "IncrementTimeWhenMultipleTagsPerField"
        DBParameterTypesArray(100) = "DateTimeFieldHighRes"
        DBParameterTypesArray(101) = "ConvertTimestampsToUTC"
        DBParameterTypesArray(102) = "ConvertTimestampsToLocalTime"
        DBParameterTypesArray(103) = "InfluxDBPort"
        DBParameterTypesArray(104) = "InfluxDBIndexedFields"
        DBParameterTypesArray(105) = "InfluxDBRetentionTime"
        DBParameterTypesArray(106) = "ConnectTimeout"
        DBParameterTypesArray(107) = "CSVOverwriteFile"
        DBParameterTypesArray(108) = "InfluxDBVersion"
        DBParameterTypesArray(109) = "InfluxDBBucket"
        DBParameterTypesArray(110) = "InfluxDBOrg"
        DBParameterTypesArray(111) = "InfluxDBUrl"
        DBParameterTypesArray(112) = "InfluxDBToken"
        DBParameterTypesArray(113) = "OracleUseTNSNamesFile"
        DBParameterTypesArray(114) = "OracleTNSNamesFolder"
        DBParameterTypesArray(115) = "UseTagValueForLoggingRate"
        DBParameterTypesArray(116) = "TagForLoggingRate"
        DBParameterTypesArray(117) = "LogBooleanTrueAs1"
        DBParameterTypesArray(118) = "Cluster"
        DBParameterTypesArray(119) = "AccessKey"
        DBParameterTypesArray(120) = "SecretKey"
        DBParameterTypesArray(121) = "RedshiftPort"
        DBParameterTypesArray(122) = "AmazonRegion"
        DBParameterTypesArray(123) = "Url"
        DBParameterTypesArray(124) = "RemoveOldCSVFiles"
        DBParameterTypesArray(125) = "RemoveOldCSVFilesDays"
        DBParameterTypesArray(126) = "WithTimeZone"
        DBParameterTypesArray(127) = "LogWithTimeZone"
        DBParameterTypesArray(128) = "BulkCopyTimeout"
        DBParameterTypesArray(129) = "Timeout"
        DBParameterTypesArray(130) = "NumberOfRetries"
        DBParameterTypesArray(131) = "ReconnectTime"
        DBParameterTypesArray(132) = "RetryWaitTime"
        DBParameterTypesArray(133) = "DisableLoggingNullValues"
        DBParameterTypesArray(134) = "MongoDBSrv"
        DBParameterTypesArray(135) = "EnableSSL"
        DBParameterTypesArray(136) = "SSLCertificate"
        DBParameterTypesArray(137) = "SSLKey"
        DBParameterTypesArray(138) = "MySQLSSLMode"
        DBParameterTypesArray(139) = "TrustServerCertificate"
        DBParameterTypesArray(140) = "Date_Format"
        DBParameterTypesArray(141) = "Time_Format"
    End Sub

    Friend Shared Function GetDB_ParameterType_Strings() As String()
        ' Returns the shared array itself, not a copy, and returns Nothing if SetParameterStrings
        ' has not run yet.
        Return DBParameterTypesArray
    End Function

    Friend Shared Function SecureGetDBNames(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CallDirectly As Boolean) As String()

        ' The result is a two-element array on failure: "Error" followed by a message; on success
        ' localGetDBNames returns "Success" followed by the names.
        Dim returnArray(1) As String
        Try

            Dim strMessage As String = ""

            ' Credentials are checked against the "GetDataLoggingGroupNames" operation before any
            ' group name is read, and strMessage receives the validation detail that is appended
            ' to the error text.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingGroupNames", strMessage, False) Then
                returnArray(0) = "Error"
                returnArray(1) = "Invalid Security Access for Obtaining Data Logging Group Names" & vbCrLf & vbCrLf & strMessage
                Return returnArray
            End If

            Return localGetDBNames(CallDirectly)

        Catch ex As Exception
            ' Any exception is logged only when error logging is enabled, and the caller still
            ' gets the "Error" pair rather than an exception.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetDBNames: Main Exception: " & ex.Message)
            returnArray(0) = "Error"
            returnArray(1) = "Error Obtaining Data Logging Group Names"
            Return returnArray
        End Try

    End Function


    Private Shared Function localGetDBNames(ByVal CallDirectly As Boolean) As String()

        Dim valuesReturned(1) As String

        Try


            ' CallDirectly is overwritten here, so the If below is always True and the names are
            ' always read on the calling thread by localGetDBNamesProcess.
            CallDirectly = True

            If CallDirectly = True Or OASRuntime.m_Stopped Then
                Return localGetDBNamesProcess()
            Else
                Dim responseGUID As String = Guid.NewGuid.ToString
                SyncLock m_DBConfigQueue
                    m_DBConfigQueue.Enqueue(New ClassNameAndObject("localGetDBNames", Nothing, responseGUID))
                End SyncLock

                Do
                    Thread.Sleep(50)
                Loop Until m_DBConfigResponses.ContainsKey(responseGUID)

                Dim values As ClassNameAndObject = m_DBConfigResponses(responseGUID)
                m_DBConfigResponses.Remove(responseGUID)

                Return values.Value

            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDBNames: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error obtaining logging group names"}
        End Try
    End Function


    Private Shared Function localGetDBNamesProcess() As String()

        Dim valuesReturned(1) As String

        Try
            Dim noneArray(-1) As String

            ' Nothing from GetDBNames is reported as an error pair, while an empty array is a
            ' success with no names.
            Dim s() As String = DBs.GetDBNames

            If s Is Nothing Then
                valuesReturned(0) = "Error"
                valuesReturned(1) = "Could not return Data Logging Group Names"
                Return valuesReturned
            Else
                ' ReDim to upper bound n gives n+1 slots, leaving slot 0 for the status; for
                ' example names {"A","B"} become {"Success","A","B"}, and no names give
                ' {"Success"}.
                ReDim valuesReturned(s.GetLength(0))
                valuesReturned(0) = "Success"
                If s.GetLength(0) > 0 Then
                    s.CopyTo(valuesReturned, 1)
                End If
                Return valuesReturned
            End If


        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDBNames: Main Exception: " & ex.Message)
            ReDim valuesReturned(1)
            valuesReturned(0) = "Error"
            valuesReturned(1) = "Error obtaining logging group names"
            Return valuesReturned
        End Try

    End Function


    Friend Shared Function CleanDBFieldName(ByVal SourceFieldName As String, ByVal LogToDB As Boolean, ByVal dbProvider As DBProviderTypes, ByVal TableOrDatabase As Boolean, ByVal forceToLower As Boolean,
                                            ByVal returnType As ModuleCommon.CleanDBFieldTypes) As String

        Dim DBWrapText1 As String
        Dim DBWrapText2 As String

        ' Nothing and empty input return an empty string before any provider rule runs.
        If SourceFieldName Is Nothing OrElse SourceFieldName = "" Then Return ""

        ' Upper-casing only the test copy lets the aggregate check below ignore case while the
        ' name itself keeps its original case.
        Dim strTest As String = SourceFieldName.ToUpper

        ' Check that this is not a Base query like "SELECT AVG(XXX) as XYZ"
        If strTest.Contains("(") AndAlso
            (strTest.StartsWith("AVG(") Or strTest.StartsWith("MIN(") Or strTest.StartsWith("MAX(") Or strTest.StartsWith("SUM(") Or strTest.StartsWith("COUNT(") Or
             strTest.StartsWith("STDEV(") Or strTest.StartsWith("STDEVP(") Or strTest.StartsWith("VAR(") Or strTest.StartsWith("VARP(") Or
             strTest.StartsWith("COUNT_BIG(") Or strTest.StartsWith("GROUPING(") Or strTest.StartsWith("GROUPING_ID(") Or strTest.StartsWith("CHECKSUM_AGG(")) Then
            ' Aggregate expressions such as "AVG(Flow) as AvgFlow" are returned unchanged, with no
            ' lower-casing, truncation or wrapping.
            Return SourceFieldName
        End If

        ' For MariaDB and mySQL, table and database names are always lower-cased; for other
        ' providers this happens only when forceToLower is set.
        If forceToLower OrElse (TableOrDatabase And (dbProvider = DBProviderTypes.MariaDB Or dbProvider = DBProviderTypes.mySQL)) Then SourceFieldName = SourceFieldName.ToLower

        ' Defaults apply when LogToDB is False or the provider has no Case below: 128 characters,
        ' no wrapping and no character escaping.
        Dim maxCharacters As Integer = 128
        Dim wrapText As Boolean = False
        Dim checkValidCharacters As Boolean = False

        ' SQL Server names get closing-bracket escaping for a Complete result even before the
        ' provider Select sets the same flag.
        If LogToDB AndAlso returnType = ModuleCommon.CleanDBFieldTypes.Complete AndAlso (dbProvider = DBProviderTypes.SQLServer Or dbProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then checkValidCharacters = True
        Dim checkFirstCharacter As Boolean = False
        Dim addPublicSchema As Boolean = False

        If LogToDB Then
            Select Case dbProvider
                Case DBProviderTypes.Firebase
                    ' No wrapping for Firebase
                Case DBProviderTypes.MSAccess
                    maxCharacters = 64
                    DBWrapText1 = "["
                    DBWrapText2 = "]"
                    wrapText = True
                    If returnType = ModuleCommon.CleanDBFieldTypes.Complete Then checkValidCharacters = True
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    DBWrapText1 = "["
                    DBWrapText2 = "]"
                    wrapText = True
                    If returnType = ModuleCommon.CleanDBFieldTypes.Complete Then checkValidCharacters = True
                Case DBProviderTypes.SQLServer
                    DBWrapText1 = "["
                    DBWrapText2 = "]"
                    wrapText = True
                    If returnType = ModuleCommon.CleanDBFieldTypes.Complete Then checkValidCharacters = True
                Case DBProviderTypes.Oracle
                    maxCharacters = 30
                    DBWrapText1 = """"
                    DBWrapText2 = """"
                    wrapText = True
                Case DBProviderTypes.mySQL
                    maxCharacters = 64
                    DBWrapText1 = "`"
                    DBWrapText2 = "`"
                    wrapText = True
                Case DBProviderTypes.MongoDB
                    DBWrapText1 = """"
                    DBWrapText2 = """"
                    wrapText = True
                Case DBProviderTypes.Cassandra
                    maxCharacters = 48
                    DBWrapText1 = """"
                    DBWrapText2 = """"
                    wrapText = True
                Case DBProviderTypes.PostgreSQL
                    maxCharacters = 63
                    DBWrapText1 = """"
                    DBWrapText2 = """"
                    wrapText = True
                    ' A PostgreSQL name with any upper-case letter is flagged for wrapping, so its
                    ' case is kept when quoted.
                    If SourceFieldName.ToLower <> SourceFieldName Then checkFirstCharacter = True
                    If TableOrDatabase Then
                        ' A table or database name without a dot has no schema part, which later
                        ' makes the result "public."-prefixed.
                        Dim intPlace As Integer = SourceFieldName.IndexOf(".")
                        If intPlace.Equals(-1) Then
                            addPublicSchema = True
                        End If
                    End If
                Case DBProviderTypes.MariaDB
                    maxCharacters = 64
                    DBWrapText1 = """"
                    DBWrapText2 = """"
                    wrapText = True
                Case DBProviderTypes.SQLite
                    DBWrapText1 = """"
                    DBWrapText2 = """"
                    wrapText = True
                Case DBProviderTypes.Redshift
                    maxCharacters = 127
                    DBWrapText1 = """"
                    DBWrapText2 = """"
                    wrapText = True
            End Select
        End If

        ' A name already wrapped in this provider's characters is unwrapped for length and escape
        ' processing and flagged so it is wrapped again on the way out; for example "[Flow Rate]"
        ' becomes "Flow Rate" here.
        If wrapText AndAlso (SourceFieldName.StartsWith(DBWrapText1) And SourceFieldName.EndsWith(DBWrapText2)) Then
            SourceFieldName = SourceFieldName.Substring(1, SourceFieldName.Length - 2)
            checkFirstCharacter = True
        End If

        If SourceFieldName.ToUpper = "DATETIME" Then SourceFieldName = "DateAndTime" ' Change fix issue OASS-643 with Date Time not logging to the database correctly.

        ' Oracle's limit of 30 shows the rule: a 40-character name keeps its last 30 characters,
        ' but one containing "DirectOPC_" keeps its first 30.
        If SourceFieldName.Length > maxCharacters Then
            ' Modfied on 10/28/2022 to use for logging the whole tag name so DirectOPC tags are completely logged
            If SourceFieldName.Contains("DirectOPC_") Then
                SourceFieldName = SourceFieldName.Substring(0, maxCharacters)
            Else
                SourceFieldName = SourceFieldName.Substring(SourceFieldName.Length - maxCharacters, maxCharacters)
            End If
        End If

        ' CleanWithoutWrap returns the name after case, unwrap and length handling but before
        ' escaping and wrapping.
        If returnType = ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap Then
            Return SourceFieldName
        ElseIf returnType = ModuleCommon.CleanDBFieldTypes.CleanAsWrapped Then
            ' CleanAsWrapped wraps only when a flag was already set by the PostgreSQL case check
            ' or by unwrapping above; the character and regex checks below, and the mySQL rule, do
            ' not apply to it.
            If checkFirstCharacter Then
                Return DBWrapText1 & SourceFieldName & DBWrapText2
            Else
                Return SourceFieldName
            End If
        End If

        ' The name is non-empty here: empty input returned at the start, and truncation never cuts
        ' it to zero, so DBString(0) below exists.
        Dim DBString() As Char = SourceFieldName.ToCharArray

        If wrapText Then

            ' Check that first character is A-Z or a-z or underbar
            If DBString(0) < "A"c OrElse DBString(0) > "Z"c And DBString(0) < "_"c OrElse DBString(0) > "_"c And DBString(0) < "a"c OrElse DBString(0) > "z"c Then
                checkFirstCharacter = True
            End If
        End If

        ' This is just to try and determine if SQL can handle the table or field name without wrapping it in wrap characters
        If Not checkFirstCharacter Then
            ' Names that are plain identifiers need no wrapping; for example "Flow_1" matches and
            ' stays bare, while "Flow Rate" fails and is wrapped.
            Dim validTableOrDatabaseName As String = "^[A-Za-z_][A-Za-z0-9_]*$"
            If dbProvider = DBProviderTypes.PostgreSQL Then validTableOrDatabaseName = "^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?$"

            If Not System.Text.RegularExpressions.Regex.IsMatch(SourceFieldName, validTableOrDatabaseName) Then
                checkFirstCharacter = True
            End If
        End If

        ' mySQL names are always wrapped in backticks, whatever the checks above found.
        If dbProvider = DBProviderTypes.mySQL Then checkFirstCharacter = True

        If checkValidCharacters Then ' Escape closing wrap characters inside the name by doubling them

            Dim duplicateLogHostTagNames As New List(Of Object)

            ' Only SQL Server, its desktop variant and MS Access get here, where the closing wrap
            ' character is "]".
            Dim charToReplace As Char = DBWrapText2(0)
            Dim allStuff As New List(Of Char)
            Dim prevCharWasDouble As Boolean = False
            Dim stringChanged As Boolean = False

            For i As Integer = 0 To DBString.GetLength(0) - 1

                allStuff.Add(DBString(i))
                Dim doubleCharacter As Boolean = False

                If DBString(i) = charToReplace Then
                    ' Next chracter to check that is not a double character
                    If prevCharWasDouble = False Then
                        If i < DBString.GetLength(0) - 1 Then
                            If DBString(i + 1) <> charToReplace Then
                                doubleCharacter = True
                            End If
                        Else
                            doubleCharacter = True

                        End If
                    End If
                    prevCharWasDouble = True
                Else
                    prevCharWasDouble = False
                End If

                ' Add a second wrap character so the single one is escaped
                If doubleCharacter Then
                    allStuff.Add(charToReplace)
                    stringChanged = True
                End If

            Next

            ' The string is rebuilt only when at least one character was doubled.
            If stringChanged Then SourceFieldName = New String(allStuff.ToArray)


        End If

        If checkFirstCharacter Then ' Wrap the name in wrap characters

            If addPublicSchema Then
                ' PostgreSQL table names without a schema are quoted and given the public schema;
                ' for example "MyTable" becomes public."MyTable".
                SourceFieldName = "public." & DBWrapText1 & SourceFieldName & DBWrapText2
            ElseIf dbProvider = DBProviderTypes.PostgreSQL AndAlso TableOrDatabase AndAlso SourceFieldName.Contains(".") Then
                ' This is a PostgreSQL schema.table name, so wrap each part that needs it
                Dim newTableName As String = ""
                ' Each part is quoted only if it has upper-case letters and is not already quoted;
                ' for example Sales.Orders becomes "Sales"."Orders", while sales.Orders becomes
                ' sales."Orders".
                Dim schemaAndTableName() As String = SourceFieldName.Split(".")
                For Each st As String In schemaAndTableName
                    If st.Equals(st.ToLower) Then
                        newTableName &= st & "."
                    ElseIf (st.StartsWith(DBWrapText1)) Then
                        newTableName &= st & "."
                    Else
                        newTableName &= DBWrapText1 & st & DBWrapText2 & "."
                    End If
                Next
                ' Removes the trailing dot left by the loop, which adds one after every part.
                SourceFieldName = newTableName.Substring(0, newTableName.Length - 1)
            Else
                SourceFieldName = DBWrapText1 & SourceFieldName & DBWrapText2
            End If
        ElseIf addPublicSchema Then ' PostgreSQL table name without a schema, so add public. to the beginning of the name
            ' An all-lower-case PostgreSQL table name with no schema stays bare but gets the
            ' public schema, so "mytable" becomes public.mytable.
            SourceFieldName = "public." & SourceFieldName
        End If

        Return SourceFieldName

    End Function

End Class
