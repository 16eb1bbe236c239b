' Holds the configuration of one data-logging group (database and CSV targets, connection
' settings, logged fields and tag references) and reports its state to callers. GetSetValues packs
' every setting into a positional 131-slot object array for sending. It also consumes the change
' flags that the Set helpers and property setters raise, and SendAllParameters marks when a full
' resend is required. GetUIStatus first runs CheckMissingReferencedTags, which at most every 30
' seconds compares the group's tag references against the configured tags and logs each missing
' reference once, plus a resolution entry when it reappears. TestConnection picks the port for the
' selected provider and passes the connection settings to DBConnectionTester.
#Region "Imports"
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Net.Sockets
Imports System.IO.Path
Imports System.IO.StreamWriter
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices

Imports Newtonsoft.Json

Imports ZalreZo.ClassOPCSystems
Imports ZalreZo.ClassOPCSystemsTasks
Imports OASEngineService.OASTags
Imports OASEngineService.OASLogs

Imports ToolboxVB.ToolboxVB

#End Region

<Serializable>
Partial Public Class ClassDB
    Implements Runtime.Serialization.ISerializable

#Region "Variables - Class ClassDB"

    '******** SYSTEM ERROR VARIABLES ********
    Private m_SystemErrorFile1 As Boolean
    Private m_SystemErrorFile2 As Boolean
    Private m_SystemErrorGetParameters1 As Boolean
    ''' <summary>
    ''' Latched by a GetSetValues exception, so that the next successful call writes one Info
    ''' recovery entry and clears it.
    ''' </summary>
    Private m_SystemErrorSetParameters1 As Boolean
    Private m_SystemErrorSetParameters4 As Boolean
    Private m_SystemErrorSetParameters5 As Boolean
    Private m_SystemErrorSetParameters6 As Boolean
    Private m_SystemErrorProcess5 As Boolean
    Private m_SystemErrorProcess6 As Boolean
    Private m_SystemErrorProcess21 As Boolean

    '******** BASIC VARIABLES ********                                                                        IMPLEMENTED  MAIN
    Private m_Name As String                                                                                    '            >> MAIN
    Friend DBConnInstanceGUID As String                                                                         '            >> MAIN

    Private m_TagForLoggingRate As String                                                           '     X      >> MAIN

    '~~~~~~ ACTUAL VARIABLES ~~~~~~
    Private m_TagForEventDrivenLogging As String                                                    '     X      >> MAIN

    Private m_QueryString As String                                                             '     X      >> MAIN
    Private m_UseTagValueForQueryString As Boolean
    Private m_TagForQueryString As String                                               '            >> MAIN

    '---CSV Variables---
    Private m_TagForPathForCSVFileName As String                                'v4.2.0.0
    Private m_CSVFileName As String
    Private m_TagForCSVFileName As String                               'v4.3.11.0


    '---Database Variables---
    Private m_DatabaseName As String
    Private m_TableName As String

    Private m_DBUserName As String
    ''' <summary>
    ''' Sent in slots 75 and 76 of GetSetValues together with the user name, and passed to
    ''' DBConnectionTester.TestConnection.
    ''' </summary>
    Private m_DBPassword As String
    Private m_TagForDBServerName As String                   'v4.1.1.0
    Private m_TagForDatabaseName As String                   'v4.1.1.0
    Private m_TagForTableName As String                   'v4.2.0.0

    Private m_UseTagValueForConfirmation As Boolean                     'v4.2.10.0
    Private m_TagForConfirmation As String                   'v4.2.10.0
    Private m_UseTagValueForErrors As Boolean                     'v4.2.10.0
    Private m_TagForErrors As String                   'v4.2.10.0
    Private m_ConfirmWithSuccessWhenWrittenToBuffer As Boolean

    '******** VARIABLES TO CHECK IF SetDBParameters IS CHANGED ********
    'True if ALL parameters have to be resent to the devices (some changes were made to the configuration which doesn't allow partial updates)

    Friend Function IsNarrowType() As Boolean

        ' True only for the three Narrow logging types (continuous, data change, event driven);
        ' any other m_LoggingType value returns False.
        If (m_LoggingType = LoggingTypeTypes.ContinuousNarrow) OrElse (m_LoggingType = LoggingTypeTypes.DataChangeNarrow) OrElse (m_LoggingType = LoggingTypeTypes.EventDrivenNarrow) Then
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' The receiver reads slots by index, so inserting or reordering an entry shifts every later
    ''' slot. New entries belong at the end, with the array bound raised: bound 130 gives 131 slots,
    ''' indices 0 to 130. Returns Nothing on any exception, after logging it and latching
    ''' m_SystemErrorSetParameters1.
    ''' </summary>
    Friend Function GetSetValues() As Object()                              'V4.4.0.5

        ' Each call consumes the pending full-resend request; the setters and Set helpers raise it
        ' again on the next change.
        Try

            'Reset variables to send to the devices as all parameters may have changed.
            SendAllParameters = False

            'Capture actual changed values first
            Dim values(130) As Object

            ' Each refresh flag is read into its slot and then reset, so a refresh request is
            ' delivered in exactly one returned array.
            values(0) = RefreshAllLogDataNeeded
            RefreshAllLogDataNeeded = False

            values(1) = RefreshAllLogDataFullRefreshNeeded
            RefreshAllLogDataFullRefreshNeeded = False
            ' Slot 2 carries the shared transaction-logging switch from OASLogs, not a per-group
            ' setting.
            values(2) = OASLogs.m_LogTransactionsDataLog

            ' Unlike the refresh flags, these two change flags are captured here but reset only
            ' after the array is complete.
            values(3) = m_DataChangeTagsWithAliasChanged
            values(4) = m_FieldsChanged


            values(5) = m_Name

            ' The result gets a new array holding the same ClassDBField references. For an empty
            ' array the bound is -1, which declares a zero-length array, and the guard skips
            ' CopyTo. If m_DBFieldsArray is Nothing, GetLength throws and the call returns
            ' Nothing.
            Dim tempDBFieldsArray((m_DBFieldsArray.GetLength(0) - 1)) As ClassDBField
            If (m_DBFieldsArray.GetLength(0) > 0) Then m_DBFieldsArray.CopyTo(tempDBFieldsArray, 0)

            values(6) = tempDBFieldsArray

            values(7) = m_LoggingType
            values(8) = m_LoggingRate
            values(9) = m_SnapshotTime
            values(10) = m_PerformOPCDeviceRead

            ' Slot 11 is True only when the group is actually logging and the runtime is active;
            ' for example, an active group with the runtime stopped sends False.
            values(11) = m_LoggingActiveActual And m_OPCSystemsRuntimeActive
            values(12) = m_TagForEventDrivenLogging
            values(13) = m_EventDrivenDigitalLogType
            values(14) = m_DateTimeFieldName
            values(15) = m_IncludeTimeField
            values(16) = m_TimeFieldName
            values(17) = m_UseMilliSecondFieldName
            values(18) = m_MilliSecondFieldName
            values(19) = m_UseMicroSecondFieldName
            values(20) = m_MicroSecondFieldName
            values(21) = m_UseNanoSecondFieldName
            values(22) = m_NanoSecondFieldName
            values(23) = m_DataChangeTagFieldName
            values(24) = m_DataChangeValueFieldName
            values(25) = m_DataChangeValueDataType
            values(26) = m_DataChangeValueTextLength

            ' Uses the same copy pattern as the fields array, so the receiver's alias array is
            ' separate from m_DataChangeTagsWithAlias.
            Dim tempDataChangeTagsWithAlias((m_DataChangeTagsWithAlias.GetLength(0) - 1)) As ClassTagNamesWithAlias
            If (m_DataChangeTagsWithAlias.GetLength(0) > 0) Then m_DataChangeTagsWithAlias.CopyTo(tempDataChangeTagsWithAlias, 0)
            values(27) = tempDataChangeTagsWithAlias


            values(28) = m_DataChangeDeadband
            values(29) = m_DisableNewTimeStampCheck
            values(30) = m_CreatePrimaryIndexForEventLogging
            values(31) = m_KeepItemsOnScanWhenDisabled
            values(32) = m_DisableLoggingInitialValuesOnActive
            values(33) = m_DoNotBufferWhenNullsAreNotAllowedInDatabase
            values(34) = m_DoNotBufferOnError
            values(35) = m_WriteDataImmediately
            values(36) = m_DoNotBufferOnPrimaryIndexFailure
            values(37) = m_EnableTransactionIDProcessing
            values(38) = m_WriteSingleAfterMultipleWriteFail
            values(39) = m_StoredProcedureLogging
            values(40) = m_MultipleWriteWithTableLock
            values(41) = m_MultipleWriteWithFireEvents
            values(42) = m_BulkCopyBatchSize

            values(43) = m_MultipleWriteLimit
            values(44) = m_UseGetAppLock
            values(45) = m_CreateOnlyOneRecord
            values(46) = m_TimeOfDayToLogData
            values(47) = m_SetDateAndTimeToPreviousDay
            values(48) = m_RemoveOldData
            values(49) = m_RemoveOldDataDays
            values(50) = m_UseDateAndTimeField             'Added 3.1.8
            values(51) = m_UpdateWithQueryString
            values(52) = m_InsertIfQueryRecordsDoNotExist
            values(53) = m_QueryString
            values(54) = m_UseTagValueForQueryString
            values(55) = m_TagForQueryString
            values(56) = m_CreateAndVerifyTable

            values(57) = m_LogToCSV
            values(58) = m_AppendYearToCSVFileName
            values(59) = m_AppendMonthToCSVFileName
            values(60) = m_AppendDayToCSVFileName
            values(61) = m_AppendDateToCSVFileName
            values(62) = m_AppendHourToCSVFileName
            values(63) = m_AppendMinuteToCSVFileName
            values(64) = m_PathForCSVFileName                                   'v4.0.4.2
            values(65) = m_CSVFileName
            values(66) = m_CSVSeparatorCharacter
            values(67) = m_IncludeCSVHeader
            values(68) = m_CSVFileNameExtension
            values(69) = m_LogToDB
            values(70) = m_DBProvider
            values(71) = m_DBServerName
            values(72) = m_DatabaseName
            values(73) = m_TableName
            values(74) = m_UseWinNTAuthentication
            values(75) = m_DBUserName
            values(76) = m_DBPassword

            values(77) = m_UseTagValueForConfirmation                            'v4.2.10.0
            values(78) = m_TagForConfirmation                   'v4.2.10.0
            values(79) = m_UseTagValueForErrors                            'v4.2.10.0
            values(80) = m_TagForErrors                   'v4.2.10.0

            values(81) = m_ConfirmWithSuccessWhenWrittenToBuffer                            'v4.4.2.0 V4.4.3.1
            values(82) = m_TimeStampOffsetHours                            'v4.1.0.0
            values(83) = m_MongoDBPort
            values(84) = m_CassandraPort
            values(85) = m_PostgreSQLPort
            values(86) = m_SQLServerPort
            values(87) = m_OraclePort
            values(88) = m_mySQLPort                                     'v4.2.0.0
            values(89) = m_MariaDBPort

            values(90) = m_IncrementTimeWhenMultipleTagsPerField    'V4.3.8.0
            values(91) = m_DateTimeFieldHighRes

            values(92) = m_ConvertTimestampsToUTC
            values(93) = m_ConvertTimestampsToLocalTime

            values(94) = m_InfluxDBPort                                     'V3.1.1.9
            values(95) = m_InfluxDBIndexedFields
            values(96) = m_InfluxDBRetentionTime

            values(97) = m_ConnectTimeout
            values(98) = m_CSVOverwriteFile      'V4.3.8.0

            values(99) = m_InfluxDBVersion                   'V4.3.9.2
            values(100) = m_InfluxDBBucket
            values(101) = m_InfluxDBOrg
            values(102) = m_InfluxDBUrl
            values(103) = m_InfluxDBToken

            values(104) = m_OracleUseTNSNamesFile
            values(105) = m_OracleTNSNamesFolder

            values(106) = m_LogBooleanTrueAs1
            values(107) = m_Cluster
            values(108) = m_AccessKey
            values(109) = m_SecretKey
            values(110) = m_RedshiftPort
            values(111) = m_AmazonRegion
            values(112) = m_Url
            values(113) = m_RemoveOldCSVFiles                              'V4.3.8.0
            values(114) = m_RemoveOldCSVFilesDays                          'V4.3.8.0

            values(115) = m_WithTimeZone
            values(116) = m_LogWithTimeZone


            values(117) = m_BulkCopyTimeout
            values(118) = m_Timeout
            values(119) = m_NumberOfRetries
            values(120) = m_ReconnectTime
            values(121) = m_RetryWaitTime

            values(122) = m_DisableLoggingNullValues
            values(123) = m_MongoDBSrv                  'V4.3.15

            values(124) = m_EnableSSL                  'V4.3.23 
            values(125) = m_SSLCertificate             'V4.3.23 
            values(126) = m_SSLKey                     'V4.3.23 
            values(127) = m_MySQLSSLMode               'V4.3.23 
            values(128) = m_TrustServerCertificate     'V4.3.23 

            'V4.4.3.4
            values(129) = m_Date_Format
            values(130) = m_Time_Format

            ' The server name goes to the custom log only when transaction logging is on and
            ' either no group filter is set or the filter names this group.
            If OASLogs.m_LogTransactionsDataLog = True Then
                If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then 'V4.1.1.0
                    LogCustomString(m_Name, "ClassDB: GetSetValues: m_DBServerName: " & m_DBServerName)
                End If
            End If


            ' These resets come after the array is built; an exception earlier leaves both flags
            ' set, so the next call still reports the field and alias changes.
            m_FieldsChanged = False                                                                             'V4.1.0.0
            m_DataChangeTagsWithAliasChanged = False

            ' After a previous failure, logs the recovery once and clears the latch.
            If m_SystemErrorSetParameters1 = True Then
                m_SystemErrorSetParameters1 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 001", ErrorLevels.Info, "ClassDB: GetSetValues: Main OK")
            End If

            'Return values array
            Return values

        Catch ex As Exception
            ' Logs with the current stack frame and latches the error flag; callers must handle a
            ' Nothing result.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "SetParameters - 001", ErrorLevels.Info, "ClassDB: GetSetValues: Main Exception: " & ex.Message, , , , New StackFrame(0, True))                    'v4.0.7.1
            m_SystemErrorSetParameters1 = True
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sets SendAllParameters only when the flag moves from False to True; a repeat call while the
    ''' flag is already True leaves SendAllParameters as it is.
    ''' </summary>
    Private Sub SetRefreshAllLogDataNeeded()                        'v4.0.0.0
        Dim partialUpdate As Boolean = False

        'Capture actual changed values first
        If Not RefreshAllLogDataNeeded Then partialUpdate = True
        RefreshAllLogDataNeeded = True
        If partialUpdate = True Then SendAllParameters = True

    End Sub
    ''' <summary>
    ''' Uses the same transition rule as SetRefreshAllLogDataNeeded, applied to the full-refresh
    ''' flag.
    ''' </summary>
    Private Sub SetRefreshAllLogDataFullRefreshNeeded()                        'v4.0.0.0
        Dim partialUpdate As Boolean = False

        'Capture actual changed values first
        If Not RefreshAllLogDataFullRefreshNeeded Then partialUpdate = True
        RefreshAllLogDataFullRefreshNeeded = True
        If partialUpdate = True Then SendAllParameters = True

    End Sub
    ''' <summary>
    ''' Uses the same transition rule, applied to the alias-change flag that GetSetValues sends in
    ''' slot 3.
    ''' </summary>
    Private Sub SetDataChangeTagsWithAliasChanged()                        'v4.0.0.0
        Dim partialUpdate As Boolean = False

        'Capture actual changed values first
        If Not m_DataChangeTagsWithAliasChanged Then partialUpdate = True
        m_DataChangeTagsWithAliasChanged = True
        If partialUpdate = True Then SendAllParameters = True

    End Sub

    ''' <summary>
    ''' Uses the same transition rule, applied to the field-change flag that GetSetValues sends in
    ''' slot 4.
    ''' </summary>
    Private Sub SetFieldsChanged()                        'v4.0.0.0
        Dim partialUpdate As Boolean = False

        'Capture actual changed values first
        If False = m_FieldsChanged Then partialUpdate = True
        m_FieldsChanged = True
        If partialUpdate = True Then SendAllParameters = True

    End Sub

    ''' <summary>
    ''' Any change of value requests a full resend. Setting True also queues a full refresh and then
    ''' a plain refresh, even when the value was already True, so a repeated True still asks for log
    ''' data to be refreshed.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive() As Boolean                                               '            >> MAIN
        Set(ByVal value As Boolean)
            Dim partialUpdate As Boolean

            partialUpdate = Not (m_OPCSystemsRuntimeActive = value)
            m_OPCSystemsRuntimeActive = value

            If value = True Then
                SetRefreshAllLogDataFullRefreshNeeded()            'v4.0.0.0
                SetRefreshAllLogDataNeeded()                       'v4.0.0.0
            End If
            If partialUpdate = True Then SendAllParameters = True

        End Set
    End Property

#End Region
    ''' <summary>
    ''' Nothing or an empty string is ignored, so the name cannot be cleared. An unchanged name
    ''' neither raises PropertyChanged("DBName") nor requests a resend.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)           'V4.3.9.3
            If (value = "") Then Exit Property

            Dim partialUpdate As Boolean

            If (value <> m_Name) Then
                partialUpdate = True
            End If
            m_Name = value
            If partialUpdate = True Then PropertyChanged("DBName")            'V4.2.1.1
            If partialUpdate = True Then SendAllParameters = True

        End Set
    End Property


    ''' <summary>
    ''' Keeps m_MissingTagsLogged as the set of references currently reported missing: a newly
    ''' missing reference logs one warning, and a reference that no longer misses logs a resolution
    ''' entry and leaves the set. When the group logs to neither target or is not active, all
    ''' outstanding warnings are resolved at once and no scan runs. Exceptions are swallowed so that
    ''' status reporting continues.
    ''' </summary>
    Private Sub CheckMissingReferencedTags()
        Try
            If Not (m_LogToDB OrElse m_LogToCSV) OrElse Not m_LoggingActive Then

                If m_MissingTagsLogged.Count > 0 Then
                    Dim keys() As String = m_MissingTagsLogged.ToArray()
                    For Each key As String In keys
                        OASLogs.LogSystemError(0, False, "DataLog", m_Name,
                            "Missing Tag: " & key, ErrorLevels.Warning, "Tag reference resolved.")
                    Next
                    m_MissingTagsLogged.Clear()
                End If
                Return
            End If

            ' Throttles the scan to once per 30 seconds of UTC time; for example, after a check at
            ' 10:00:00, calls before 10:00:30 return without scanning.
            If DateTime.UtcNow < m_LastMissingTagCheck.AddSeconds(30) Then Return
            m_LastMissingTagCheck = DateTime.UtcNow

            ' A List checked with Contains keeps first-seen order and drops duplicate references
            ' across fields.
            Dim referencedTags As New List(Of String)

            If m_DBFieldsArray IsNot Nothing Then
                For Each item As ClassDBField In m_DBFieldsArray
                    If item Is Nothing OrElse item.Tags Is Nothing Then Continue For
                    For Each tagRef As String In item.Tags
                        If String.IsNullOrEmpty(tagRef) Then Continue For
                        If Not referencedTags.Contains(tagRef) Then
                            referencedTags.Add(tagRef)
                        End If
                    Next
                Next
            End If

            ' Adds references from GetActiveTagReferences, reading index 0 as the kind and index 1
            ' as the tag name. Entries shorter than two and activate-logging entries are skipped.
            For Each entry As String() In Me.GetActiveTagReferences()
                If entry Is Nothing OrElse entry.Length < 2 Then Continue For
                If entry(0) = "activate-logging tag" Then Continue For
                Dim tagName As String = entry(1)
                If Not String.IsNullOrEmpty(tagName) AndAlso Not referencedTags.Contains(tagName) Then
                    referencedTags.Add(tagName)
                End If
            Next

            ' A reference counts as present when its part before any '[' matches a configured tag,
            ' one of its dotted prefixes, or the text before its last dot.
            Dim existingTags As HashSet(Of String) = ClassDB.BuildExistingTagSet()
            Dim missingTags As New HashSet(Of String)
            For Each tagRef As String In referencedTags
                If Not ClassDB.TagRefResolvesLocal(ClassDB.NormalizeTagRefLocal(tagRef), existingTags) Then
                    missingTags.Add(tagRef)
                End If
            Next

            For Each tagRef As String In missingTags
                ' HashSet.Add returns False for a reference already reported, so each missing tag
                ' is warned about only once until it resolves.
                If m_MissingTagsLogged.Add(tagRef) Then
                    OASLogs.LogSystemError(0, True, "DataLog", m_Name, _
                        "Missing Tag: " & tagRef, ErrorLevels.Warning, _
                        "Logs tag """ & tagRef & """ which is not in the configuration — it logs a NULL value.")
                End If
            Next

            ' ToArray takes a snapshot because entries are removed from the set inside the loop.
            For Each key As String In m_MissingTagsLogged.ToArray()
                If Not missingTags.Contains(key) Then
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, _
                        "Missing Tag: " & key, ErrorLevels.Warning, "Tag reference resolved.")
                    m_MissingTagsLogged.Remove(key)
                End If
            Next

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Collects every key of m_Tags under its lock, plus each prefix that ends just before a dot,
    ''' using ordinal (case-sensitive) comparison. For example, "A.B.C" adds "A.B.C", "A" and "A.B".
    ''' A key beginning with a dot gets no prefixes, because the loop needs idx &gt; 0.
    ''' </summary>
    Private Shared Function BuildExistingTagSet() As HashSet(Of String)
        Dim existing As New HashSet(Of String)(StringComparer.Ordinal)
        SyncLock m_Tags
            For Each e As String In m_Tags.Keys
                existing.Add(e)
                Dim idx As Integer = e.IndexOf("."c)
                While idx > 0
                    existing.Add(e.Substring(0, idx))
                    idx = e.IndexOf("."c, idx + 1)
                End While
            Next
        End SyncLock
        Return existing
    End Function

    ''' <summary>
    ''' Cuts the reference at its first '['; for example, "Tank.Level[2]" gives "Tank.Level". A '['
    ''' at index 0 leaves the string whole, and Nothing or an empty string yields "".
    ''' </summary>
    Private Shared Function NormalizeTagRefLocal(ByVal r As String) As String
        If String.IsNullOrEmpty(r) Then Return ""
        Dim i As Integer = r.IndexOf("["c)
        If i > 0 Then Return r.Substring(0, i)
        Return r
    End Function

    ''' <summary>
    ''' Empty references and those starting with "\\" or "RemoteSCADAHosting" count as resolved
    ''' without a lookup. Otherwise the reference itself, or failing that the text before its last
    ''' dot, must be in the set; for example, "Tank.Level.Value" passes if "Tank.Level" exists.
    ''' </summary>
    Private Shared Function TagRefResolvesLocal(ByVal baseRef As String, ByVal existing As HashSet(Of String)) As Boolean
        If String.IsNullOrEmpty(baseRef) Then Return True
        If baseRef.StartsWith("\\") OrElse baseRef.StartsWith("RemoteSCADAHosting") Then Return True
        If existing.Contains(baseRef) Then Return True
        Dim parentDot As Integer = baseRef.LastIndexOf("."c)
        If parentDot > 0 Then
            Return existing.Contains(baseRef.Substring(0, parentDot))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns "inactive", "misconfigured", "error", "logging" or "na", tested in this order:
    ''' targets and activation flag, the optional activating tag, actual logging state, then active
    ''' system errors for this group. The missing-tag check runs first as a side effect, and any
    ''' exception outside the inner tag read gives "na".
    ''' </summary>
    Friend Function GetUIStatus() As String                             'V4.4.4.4
        Try
            CheckMissingReferencedTags()

            If (m_LogToDB = False) AndAlso (m_LogToCSV = False) Then Return "inactive"
            If (m_LoggingActive = False) Then Return "inactive"

            'Check if logging is active from a remote tag
            If (m_UseTagValueToActivateLogging = True) Then
                If String.IsNullOrEmpty(m_TagForActivateLogging) Then Return "misconfigured"
                Try
                    'Get remote tag value and check if it is True
                    Dim readTags As Object() = OASTags.SyncReadTags("YOUR_ACCESS_KEY", "", {m_TagForActivateLogging}, False, True)
                    ' The read result is used with index 1 as the values and index 2 as the error
                    ' codes. Fewer than three entries, a nonzero error code or any read exception
                    ' all count as misconfigured.
                    If readTags Is Nothing OrElse readTags.Length < 3 Then Return "misconfigured"

                    Dim tagValues As Object() = CType(readTags(1), Object())
                    Dim tagErrorCodes As Integer() = CType(readTags(2), Integer())
                    If tagValues Is Nothing OrElse tagErrorCodes Is Nothing OrElse tagValues.Length < 1 OrElse tagErrorCodes.Length < 1 Then Return "misconfigured"
                    If tagErrorCodes(0) <> 0 Then Return "misconfigured"

                    ' A Nothing value, or one that converts to False, means the tag switches
                    ' logging off. If CBool cannot convert the value, it throws and the inner
                    ' Catch returns "misconfigured".
                    If tagValues(0) Is Nothing OrElse CBool(tagValues(0)) = False Then Return "inactive"
                Catch
                    Return "misconfigured"
                End Try
            End If
            ' Checked after the tag read, so a group whose activating tag is True but which is not
            ' actually logging still reports inactive.
            If (m_LoggingActiveActual = False) Then Return "inactive"

            'Check for an active system error on the respective log group
            If (OASLogs.HasActiveSystemError("DataLog", m_Name) = True) Then Return "error"

            Return "logging"

        Catch
            Return "na"
        End Try

    End Function

    ''' <summary>
    ''' When database logging is off, returns "inactive" with a message without calling the tester.
    ''' The port comes from the provider's own setting; Access, ODBC, MSMQ, MongoDB, Cassandra and
    ''' any unlisted provider pass 0.
    ''' </summary>
    Friend Function TestConnection() As String()
        If Not m_LogToDB Then
            Return New String() {"inactive", "Log to Database is not enabled for this logging group."}
        End If
        Dim portNumber As Integer = 0
        Select Case m_DBProvider
            Case DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE
                portNumber = m_SQLServerPort
            Case DBProviderTypes.Oracle
                portNumber = m_OraclePort
            Case DBProviderTypes.mySQL
                portNumber = m_mySQLPort
            Case DBProviderTypes.MariaDB
                portNumber = m_MariaDBPort
            Case DBProviderTypes.PostgreSQL
                portNumber = m_PostgreSQLPort
            Case DBProviderTypes.Redshift
                portNumber = m_RedshiftPort
            Case DBProviderTypes.MSAccess
            Case DBProviderTypes.ODBC
            Case DBProviderTypes.MSMQ
            Case DBProviderTypes.MongoDB
            Case DBProviderTypes.Cassandra
        End Select

        ' The provider, server, database, port, credentials, authentication mode, certificate
        ' trust and timeout all go to DBConnectionTester, and its result is returned directly.
        Return DBConnectionTester.TestConnection(m_DBProvider, m_DBServerName, m_DatabaseName, portNumber, m_DBUserName, m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout)
    End Function

End Class
