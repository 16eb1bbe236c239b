Imports System.Globalization
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend Class ClassSnowflakeChannel
    Implements IDriverChannel

#Region "DriverRoutines"
    ''' <summary>
    ''' These are positions in the driver info array and must match its layout. A new entry
    ''' beyond 56 also needs IDX_HighestUsed raised.
    ''' </summary>
    Private Const IDX_RequestType = 0
    Private Const IDX_Name = 1
    Private Const IDX_DriverType = 2
    Private Const IDX_Simulate = 3
    Private Const IDX_EnableFailover = 4
    Private Const IDX_CheckToReturnToOnlineRate = 5
    Private Const IDX_EnableStoreAndForward = 6

    Private Const IDX_TransportType = 7

    Private Const IDX_AccountIdentifier = 8
    Private Const IDX_AccountHostOverride = 9
    Private Const IDX_User = 10
    Private Const IDX_AuthType = 11
    Private Const IDX_PrivateKeyPem = 12
    Private Const IDX_PrivateKeyPath = 13
    Private Const IDX_PrivateKeyPassphrase = 14
    Private Const IDX_ProgrammaticAccessToken = 15
    Private Const IDX_IngestHostOverride = 16

    Private Const IDX_Database = 17
    Private Const IDX_SchemaName = 18
    Private Const IDX_Table = 19
    Private Const IDX_Pipe = 20
    Private Const IDX_ChannelName = 21

    Private Const IDX_CreateTableIfMissing = 22
    Private Const IDX_FailOnUncommittedRows = 23
    Private Const IDX_ColumnMap = 24

    Private Const IDX_MaxTagsPerPublish = 25
    Private Const IDX_MaxRequestBytes = 26
    Private Const IDX_MaxLatencyMs = 27
    Private Const IDX_Compression = 28
    Private Const IDX_RequestTimeoutMs = 29
    Private Const IDX_MaxRetries = 30
    Private Const IDX_RetryBackoffMs = 31

    Private Const IDX_EnableValidation = 32
    Private Const IDX_ValidationInterval = 33
    Private Const IDX_ValidationErrorAction = 34

    Private Const IDX_ValidationRowsInserted = 35
    Private Const IDX_ValidationRowsInsertedTag = 36

    Private Const IDX_ValidationRowsErrorCount = 37
    Private Const IDX_ValidationRowsErrorCountTag = 38

    Private Const IDX_ValidationLastErrorMessage = 39
    Private Const IDX_ValidationLastErrorMessageTag = 40

    Private Const IDX_ValidationLatencyMs = 41
    Private Const IDX_ValidationLatencyMsTag = 42

    Private Const IDX_ValidationLastCommittedOffset = 43
    Private Const IDX_ValidationLastCommittedOffsetTag = 44

    Private Const IDX_TagsToPublishCount = 45

    Private Const IDX_Failover_AccountIdentifier = 46
    Private Const IDX_Failover_AccountHostOverride = 47
    Private Const IDX_Failover_User = 48
    Private Const IDX_Failover_PrivateKeyPem = 49
    Private Const IDX_Failover_PrivateKeyPath = 50
    Private Const IDX_Failover_PrivateKeyPassphrase = 51
    Private Const IDX_Failover_ProgrammaticAccessToken = 52

    Private Const IDX_Failover_Database = 53
    Private Const IDX_Failover_SchemaName = 54
    Private Const IDX_Failover_Table = 55
    Private Const IDX_Failover_Pipe = 56

    ' Highest element of the driver info array that this channel reads.
    Friend Const IDX_HighestUsed = 56

    Private ReadOnly m_Name As String

    ''' <summary>
    ''' Caller threads only enqueue into these, under their own locks. The timer thread drains
    ''' them, so driver state is touched by one thread.
    ''' </summary>
    Private m_ConfigQueue As New Queue(Of Object())
    Private m_WriteValuesQueue As New Queue(Of Object())

    Private m_Timer As Threading.Timer
    ''' <summary>
    ''' A tick that arrives while the previous one is still running does nothing. Every exit
    ''' path below has to clear this flag, or the channel stops working.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    ' Held for the whole of a tick and of Shutdown, so the two never run together.
    Private ReadOnly m_TickLock As New Object
    Private m_ShuttingDown As Boolean = False
    Private m_Configured As Boolean = False

#End Region

#Region "Driver Specific Settings"
    Private m_AccountIdentifier As String = ""
    Private m_AccountHostOverride As String = ""
    Private m_User As String = ""
    Private m_AuthType As ClassFENREVELProperties.SnowflakeAuthTypes = ClassFENREVELProperties.SnowflakeAuthTypes.Key_x_Pair_x_JWT
    Private m_ProgrammaticAccessToken As String = ""
    Private m_PrivateKeyPem As String = ""
    Private m_PrivateKeyPath As String = ""
    Private m_PrivateKeyPassphrase As String = ""
    Private m_IngestHostOverride As String = ""

    Private m_Database As String = ""
    Private m_SchemaName As String = ""
    Private m_Table As String = ""
    Private m_Pipe As String = ""
    Private m_ConfiguredChannelName As String = ""
    Private m_ColumnMap As String = ""

    Private m_EnableFailover As Boolean = False
    Private m_CheckToReturnToOnlineRate As Double = 60

    ' The driver works from a set of Primary settings and, when failover is switched on, a
    ' second set of Failover settings. m_UseFailoverSettings says which set is in play, and the
    ' active fields above are copied from one set or the other, so none of the reporting,
    ' writing or validation code has to know that failover exists.
    Private m_UseFailoverSettings As Boolean = False
    Private m_LastFailoverMode As FailOverState = FailOverState.FirstConnect
    ''' <summary>
    ''' These start far in the past, so an elapsed-time check against them counts as overdue
    ''' until a real time is recorded.
    ''' </summary>
    Private m_LastFailoverReconnectTime As DateTime = DateTime.UtcNow.AddYears(-100)
    Private m_LastReconnectTime As DateTime = DateTime.UtcNow.AddYears(-100)

    Private m_Primary_AccountIdentifier As String = ""
    Private m_Primary_AccountHostOverride As String = ""
    Private m_Primary_User As String = ""
    Private m_Primary_PrivateKeyPem As String = ""
    Private m_Primary_PrivateKeyPath As String = ""
    Private m_Primary_PrivateKeyPassphrase As String = ""
    Private m_Primary_ProgrammaticAccessToken As String = ""
    Private m_Primary_Database As String = ""
    Private m_Primary_SchemaName As String = ""
    Private m_Primary_Table As String = ""
    Private m_Primary_Pipe As String = ""

    Private m_Failover_AccountIdentifier As String = ""
    Private m_Failover_AccountHostOverride As String = ""
    Private m_Failover_User As String = ""
    Private m_Failover_PrivateKeyPem As String = ""
    Private m_Failover_PrivateKeyPath As String = ""
    Private m_Failover_PrivateKeyPassphrase As String = ""
    Private m_Failover_ProgrammaticAccessToken As String = ""
    Private m_Failover_Database As String = ""
    Private m_Failover_SchemaName As String = ""
    Private m_Failover_Table As String = ""
    Private m_Failover_Pipe As String = ""

    Private m_PipeIdColumn As String = ""
    Private m_ChannelIdColumn As String = ""
    Private m_StreamOffsetColumn As String = ""

    Private m_CreateTableIfMissing As Boolean = False
    Private m_FailOnUncommittedRows As Boolean = False

    Private m_MaxTagsPerPublish As Integer = 1000
    ''' <summary>
    ''' 3 MiB, or 3,145,728.
    ''' </summary>
    Private m_MaxRequestBytes As Integer = 3 * 1024 * 1024
    Private m_MaxLatencyMs As Integer = 1000
    Private m_Compression As ClassFENREVELProperties.SnowflakeCompressionTypes = ClassFENREVELProperties.SnowflakeCompressionTypes.Gzip
    Private m_RequestTimeoutMs As Integer = 30000
    Private m_MaxRetries As Integer = 3
    Private m_RetryBackoffMs As Integer = 500
#End Region

#Region "Runtime Variables"
    Private m_Client As SnowflakeRestClient
    Private m_JwtBuilder As SnowflakeJwtBuilder
    Private m_ContinuationToken As String = ""

    ' ChannelName is unique per engine per channel; EffectivePipe is the pipe we actually target.
    ' Both are computed during Connect because Auto naming depends on the Table.
    Private m_ChannelName As String = ""
    Private m_EffectivePipe As String = ""

    Private m_ClientConnected As Boolean = False
    Private m_HasCommError As Boolean = False
    Private m_LastErrorText As String = ""
    Private m_NeedsReconnect As Boolean = True
    ''' <summary>
    ''' Both the reconnect backoff and the in-flight retry wait on this time.
    ''' </summary>
    Private m_NextRetryUtc As DateTime = DateTime.MinValue
    Private m_ReconnectBackoffMs As Integer = 0

    ' Rows waiting to be serialized into the next append. Every string is a finished JSON
    ' object for one row, built from the row fragments the engine already produced.
    Private ReadOnly m_PendingRows As New Queue(Of String)
    Private m_PendingBytes As Long = 0
    Private m_OldestPendingUtc As DateTime = DateTime.MinValue

    ' Rows that have been sent and whose fate is not yet known. They stay here, with the
    ' batch's offset token, until the append that carried them succeeds or is rejected; a
    ' retryable failure sends them again.
    Private m_InFlightRows As New List(Of String)
    ''' <summary>
    ''' This is the offset token of the batch's last row, or -1 when no batch is in flight.
    ''' </summary>
    Private m_InFlightOffset As Long = -1
    Private m_InFlightAttempts As Integer = 0

    ' The offset token of the next row the driver will send. It starts at zero and, when a
    ' channel is opened, continues from the committed offset the open-channel response reports.
    Private m_NextOffset As Long = 0

    ' Rows that had to be discarded because the write queue could not keep up. They are
    ' discarded from the oldest end of the backlog, so the newest rows are the ones that
    ' survive, and the loss is logged.
    Private m_RowsDroppedSinceReport As Long = 0

    ' Whether rows that cannot reach Snowflake are spilled to disk to be sent when the channel
    ' comes back.
    Private m_EnableStoreAndForward As Boolean = False
    Private ReadOnly m_RowBuffer As SnowflakeRowBuffer
    Private m_BufferFiles As New List(Of String)
    Private m_BufferFilesStale As Boolean = True
    Private m_LastSpillUtc As DateTime = DateTime.MinValue
    Private m_ReportedBufferError As Boolean = False

    ' While offline the buffer is written at most this often. A channel that never comes back
    ' would otherwise write the backlog every timer tick.
    Private Const SpillIntervalMs As Integer = 60000

    ' How long a closing channel is given to send its backlog and have it committed.
    Private Const ShutdownDrainMs As Integer = 15000

    Private m_EnableValidation As Boolean = False
    Private m_ValidationIntervalMs As Integer = 5 * 60 * 1000
    Private m_ValidationErrorAction As ClassFENREVELProperties.SnowflakeValidationErrorActions = ClassFENREVELProperties.SnowflakeValidationErrorActions.Raise_x_System_x_Error

    Private m_WriteRowsInserted As Boolean = False
    Private m_RowsInsertedTag As String = ""
    Private m_WriteRowsErrorCount As Boolean = False
    Private m_RowsErrorCountTag As String = ""
    Private m_WriteLastErrorMessage As Boolean = False
    Private m_LastErrorMessageTag As String = ""
    Private m_WriteLatencyMs As Boolean = False
    Private m_LatencyMsTag As String = ""
    Private m_WriteLastCommittedOffset As Boolean = False
    Private m_LastCommittedOffsetTag As String = ""

    Private m_NextValidationUtc As DateTime = DateTime.MinValue
    Private m_PrevRowsInserted As Long = -1
    Private m_PrevRowsErrorCount As Long = -1

    ' The channel status can carry rejected rows from sessions before this driver. They are
    ' read once, when the channel opens, and only the rejections that happen while this driver
    ' runs are then reported.
    Private m_SessionErrorBaseline As Long = -1

    ' Successful appends since the last status poll. A poll that comes back showing no new rows
    ' while this is positive means Snowflake has accepted the rows but not committed them.
    Private m_RowsAppendedSincePoll As Long = 0
    Private m_NoProgressPolls As Integer = 0
    Private Const NoProgressPollLimit As Integer = 3
    Private Const FirstCheckDelayMs As Integer = 10000
    Private m_FirstCheckDueUtc As DateTime = DateTime.MinValue
    Private m_FirstCheckDone As Boolean = False

    ' These flags latch a report so that it is logged once when a fault first appears and
    ' cleared when the fault has passed, however many polls run in between.
    Private m_ReportedRowErrors As Boolean = False
    Private m_ReportedNoProgress As Boolean = False
    Private m_ReportedConnectError As Boolean = False
    Private m_TagsToPublishCount As Integer = 0
    Private m_ReportedTableError As Boolean = False
    Private m_ReportedPreflight As Boolean = False
    Private m_ReportedAppendError As Boolean = False
    Private m_ReportedConfigError As Boolean = False
    Private m_ReportedBothKeySources As Boolean = False
    Private m_ReportedOffsetWithoutChannel As Boolean = False
    Private m_ReportedLicenseError As Boolean = False
#End Region

    ''' <summary>
    ''' The timer ticks every 50 ms from construction. Ticks that arrive before a configuration
    ''' do nothing more than collect writes.
    ''' </summary>
    Friend Sub New(ByVal DriverInterfaceName As String)
        m_Name = DriverInterfaceName
        m_RowBuffer = New SnowflakeRowBuffer(DriverInterfaceName)
        m_Timer = New Threading.Timer(AddressOf TimerRoutine, Nothing, 50, 50)
    End Sub

    Friend ReadOnly Property ClientConnected As Boolean
        Get
            Return m_ClientConnected
        End Get
    End Property

    Friend ReadOnly Property HasCommError As Boolean
        Get
            Return m_HasCommError
        End Get
    End Property

    Friend ReadOnly Property LastErrorText As String
        Get
            Return m_LastErrorText
        End Get
    End Property

    ''' <summary>
    ''' In-flight rows count as pending until their append succeeds or is discarded.
    ''' </summary>
    Friend ReadOnly Property PendingRowCount As Integer
        Get
            SyncLock m_PendingRows
                Return m_PendingRows.Count + m_InFlightRows.Count
            End SyncLock
        End Get
    End Property

    Friend Sub UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo() As Object) Implements IDriverChannel.UpdateDriverInterfaceInfo
        SyncLock m_ConfigQueue
            m_ConfigQueue.Enqueue(DriverInterfaceInfo)
        End SyncLock
    End Sub

    Friend Sub WriteValue(ByVal DriverSpecificInfo() As Object) Implements IDriverChannel.WriteValue
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The steps run in a fixed order. Configuration comes first, so a Remove is acted on
    ''' before anything else. Writes are queued and offline rows spilled even before the channel
    ''' is configured or connected. Restoring from disk comes before sending, so buffered rows
    ''' go out ahead of newer ones. Step_ only names the step in the failure text.
    ''' </summary>
    Private Sub TimerRoutine(ByVal State As Object)
        If m_InTimerRoutine = False Then
            m_InTimerRoutine = True
            Dim Step_ As Integer = 0
            Threading.Monitor.Enter(m_TickLock)

            Try
                Step_ = 1
                ApplyQueuedConfig()

                Step_ = 2
                DrainWriteQueue()
                ' Spilling runs before the reconnect check, so a channel that stays offline
                ' still moves its backlog to disk.
                SpillIfStalled()

                Step_ = 3
                If m_ShuttingDown Then
                    m_InTimerRoutine = False
                    Exit Sub
                End If

                Step_ = 4
                If m_Configured = False Then
                    m_InTimerRoutine = False
                    Exit Sub
                End If

                Step_ = 5
                If m_NeedsReconnect Then
                    If DateTime.UtcNow < m_NextRetryUtc Then
                        m_InTimerRoutine = False
                        Exit Sub
                    End If
                    ' The failover side is chosen before every reconnect attempt, not only the
                    ' first.
                    SelectFailoverSide()
                    Connect()
                    ' A failed connect leaves m_NeedsReconnect set and a retry time scheduled.
                    ' Sending and polling wait for the next attempt.
                    If m_NeedsReconnect Then
                        m_InTimerRoutine = False
                        Exit Sub
                    End If
                End If

                Step_ = 6
                RestoreBuffered()

                Step_ = 7
                SendIfDue()

                Step_ = 8
                PollValidationIfDue()
            Catch ex As Exception
                ' A failure in any step is reported under the append latch, so it is logged
                ' once until a successful append clears it.
                RecordFailure("TimerRoutine step " & Step_.ToString & ": " & ex.Message, m_ReportedAppendError)
                m_ReportedAppendError = True
            Finally
                Threading.Monitor.Exit(m_TickLock)
            End Try

            m_InTimerRoutine = False
        End If
    End Sub

#Region "Configuration"

    ''' <summary>
    ''' Only the newest queued configuration is applied, and earlier ones still waiting are
    ''' discarded. A Remove request shuts the channel down instead.
    ''' </summary>
    Private Sub ApplyQueuedConfig()
        Dim DriverInterfaceInfo() As Object = Nothing

        SyncLock m_ConfigQueue
            Do While m_ConfigQueue.Count > 0
                DriverInterfaceInfo = m_ConfigQueue.Dequeue()
            Loop
        End SyncLock

        If DriverInterfaceInfo Is Nothing Then Exit Sub

        If CStr(DriverInterfaceInfo(IDX_RequestType)) = "Remove" Then
            Shutdown()
            Exit Sub
        End If

        ' The array must reach index IDX_HighestUsed, that is 57 entries. A shorter array is
        ' reported and leaves the previous settings in force.
        If DriverInterfaceInfo.GetLength(0) <= IDX_HighestUsed Then
            ReportConfigProblem("Snowflake driver info array is too short (" & DriverInterfaceInfo.GetLength(0).ToString & " entries, needs " & (IDX_HighestUsed + 1).ToString & ").")
            Return
        End If

        ' The values before the update decide afterwards whether the channel has to reconnect
        ' or only the column mapping has to be checked again.
        Dim PriorConnectionIdentity As String = ConnectionIdentity()
        Dim PriorColumnMap As String = m_ColumnMap

        Dim PriorUseFailoverSettings As Boolean = m_UseFailoverSettings
        Dim PriorDatabase As String = m_Database
        Dim PriorSchemaName As String = m_SchemaName

        m_Primary_AccountIdentifier = SafeString(DriverInterfaceInfo(IDX_AccountIdentifier))
        m_Primary_AccountHostOverride = SafeString(DriverInterfaceInfo(IDX_AccountHostOverride))
        m_Primary_User = SafeString(DriverInterfaceInfo(IDX_User))
        m_Primary_PrivateKeyPem = SafeString(DriverInterfaceInfo(IDX_PrivateKeyPem))
        m_Primary_PrivateKeyPath = SafeString(DriverInterfaceInfo(IDX_PrivateKeyPath))
        m_Primary_PrivateKeyPassphrase = SafeString(DriverInterfaceInfo(IDX_PrivateKeyPassphrase))
        m_Primary_ProgrammaticAccessToken = SafeString(DriverInterfaceInfo(IDX_ProgrammaticAccessToken))
        m_Primary_Database = SafeString(DriverInterfaceInfo(IDX_Database))
        m_Primary_SchemaName = SafeString(DriverInterfaceInfo(IDX_SchemaName))
        m_Primary_Table = SafeString(DriverInterfaceInfo(IDX_Table))
        m_Primary_Pipe = SafeString(DriverInterfaceInfo(IDX_Pipe))

        m_Failover_AccountIdentifier = SafeString(DriverInterfaceInfo(IDX_Failover_AccountIdentifier))
        m_Failover_AccountHostOverride = SafeString(DriverInterfaceInfo(IDX_Failover_AccountHostOverride))
        m_Failover_User = SafeString(DriverInterfaceInfo(IDX_Failover_User))
        m_Failover_PrivateKeyPem = SafeString(DriverInterfaceInfo(IDX_Failover_PrivateKeyPem))
        m_Failover_PrivateKeyPath = SafeString(DriverInterfaceInfo(IDX_Failover_PrivateKeyPath))
        m_Failover_PrivateKeyPassphrase = SafeString(DriverInterfaceInfo(IDX_Failover_PrivateKeyPassphrase))
        m_Failover_ProgrammaticAccessToken = SafeString(DriverInterfaceInfo(IDX_Failover_ProgrammaticAccessToken))
        m_Failover_Database = SafeString(DriverInterfaceInfo(IDX_Failover_Database))
        m_Failover_SchemaName = SafeString(DriverInterfaceInfo(IDX_Failover_SchemaName))
        m_Failover_Table = SafeString(DriverInterfaceInfo(IDX_Failover_Table))
        m_Failover_Pipe = SafeString(DriverInterfaceInfo(IDX_Failover_Pipe))

        m_AuthType = CType(DriverInterfaceInfo(IDX_AuthType), ClassFENREVELProperties.SnowflakeAuthTypes)
        m_IngestHostOverride = SafeString(DriverInterfaceInfo(IDX_IngestHostOverride))

        m_EnableFailover = SafeBool(DriverInterfaceInfo(IDX_EnableFailover))
        ' The rate is in seconds, at least 1, with a default of 60.
        m_CheckToReturnToOnlineRate = Math.Max(1, SafeDouble(DriverInterfaceInfo(IDX_CheckToReturnToOnlineRate), 60))

        ' Turning failover off forces the primary set and restarts its reconnect clock.
        ' Otherwise SelectFailoverSide could still be in failover mode.
        If m_EnableFailover = False Then
            m_UseFailoverSettings = False
            m_LastFailoverMode = FailOverState.Primary
            m_LastReconnectTime = DateTime.UtcNow
        End If

        ' This must run after every primary and failover field has been read and
        ' m_UseFailoverSettings has been settled. The identity comparison below reads the
        ' fields it sets.
        ApplySideSettings()

        m_ConfiguredChannelName = SafeString(DriverInterfaceInfo(IDX_ChannelName))
        m_ColumnMap = SafeString(DriverInterfaceInfo(IDX_ColumnMap))

        Dim PriorStoreAndForward As Boolean = m_EnableStoreAndForward
        m_EnableStoreAndForward = SafeBool(DriverInterfaceInfo(IDX_EnableStoreAndForward))
        ' Turning store and forward on has the file list read again, so files left from before
        ' are restored.
        If m_EnableStoreAndForward AndAlso PriorStoreAndForward = False Then m_BufferFilesStale = True

        m_CreateTableIfMissing = SafeBool(DriverInterfaceInfo(IDX_CreateTableIfMissing))
        m_FailOnUncommittedRows = SafeBool(DriverInterfaceInfo(IDX_FailOnUncommittedRows))

        m_MaxTagsPerPublish = Math.Max(1, SafeInt(DriverInterfaceInfo(IDX_MaxTagsPerPublish), 1000))
        m_MaxRequestBytes = Math.Max(1024, SafeInt(DriverInterfaceInfo(IDX_MaxRequestBytes), 3 * 1024 * 1024))
        m_MaxLatencyMs = Math.Max(0, SafeInt(DriverInterfaceInfo(IDX_MaxLatencyMs), 1000))
        m_Compression = CType(DriverInterfaceInfo(IDX_Compression), ClassFENREVELProperties.SnowflakeCompressionTypes)
        m_RequestTimeoutMs = Math.Max(1000, SafeInt(DriverInterfaceInfo(IDX_RequestTimeoutMs), 30000))
        m_MaxRetries = Math.Max(0, SafeInt(DriverInterfaceInfo(IDX_MaxRetries), 3))
        m_RetryBackoffMs = Math.Max(50, SafeInt(DriverInterfaceInfo(IDX_RetryBackoffMs), 500))

        Dim PriorEnableValidation As Boolean = m_EnableValidation
        m_EnableValidation = SafeBool(DriverInterfaceInfo(IDX_EnableValidation))
        ' The interval is given in seconds, kept between 1 and 86,400, and converted to
        ' milliseconds. 300 becomes 300,000 ms, and the maximum of 86,400,000 still fits in an
        ' Integer.
        m_ValidationIntervalMs = Math.Max(1000, CInt(Math.Min(86400, Math.Max(1, SafeDouble(DriverInterfaceInfo(IDX_ValidationInterval), 300))) * 1000.0))
        m_ValidationErrorAction = CType(DriverInterfaceInfo(IDX_ValidationErrorAction), ClassFENREVELProperties.SnowflakeValidationErrorActions)
        m_WriteRowsInserted = SafeBool(DriverInterfaceInfo(IDX_ValidationRowsInserted))
        m_RowsInsertedTag = SafeString(DriverInterfaceInfo(IDX_ValidationRowsInsertedTag))
        m_WriteRowsErrorCount = SafeBool(DriverInterfaceInfo(IDX_ValidationRowsErrorCount))
        m_RowsErrorCountTag = SafeString(DriverInterfaceInfo(IDX_ValidationRowsErrorCountTag))
        m_WriteLastErrorMessage = SafeBool(DriverInterfaceInfo(IDX_ValidationLastErrorMessage))
        m_LastErrorMessageTag = SafeString(DriverInterfaceInfo(IDX_ValidationLastErrorMessageTag))
        m_WriteLatencyMs = SafeBool(DriverInterfaceInfo(IDX_ValidationLatencyMs))
        m_LatencyMsTag = SafeString(DriverInterfaceInfo(IDX_ValidationLatencyMsTag))
        m_WriteLastCommittedOffset = SafeBool(DriverInterfaceInfo(IDX_ValidationLastCommittedOffset))
        m_LastCommittedOffsetTag = SafeString(DriverInterfaceInfo(IDX_ValidationLastCommittedOffsetTag))
        ' Zero here means no tags are selected, which MissingRequiredConfig reports.
        m_TagsToPublishCount = CInt(DriverInterfaceInfo(IDX_TagsToPublishCount))

        ' The next poll is brought forward when validation is first switched on, so that the
        ' full interval is not waited out.
        If m_EnableValidation AndAlso PriorEnableValidation = False Then m_NextValidationUtc = DateTime.MinValue

        m_Configured = True

        ' A channel that connected before the configuration was complete would keep working
        ' from incomplete settings, so its connection is reset.
        If m_ClientConnected AndAlso MissingRequiredConfig().Length > 0 Then
            CloseConnection(False)
            m_NeedsReconnect = True
            m_NextRetryUtc = DateTime.MinValue
            m_ReportedConfigError = False
            Exit Sub
        End If

        ' m_UseFailoverSettings can only have changed above by failover being switched off.
        ' The switch back to the primary set then takes precedence over the identity
        ' comparison.
        If m_UseFailoverSettings <> PriorUseFailoverSettings Then
            BeginSideSwitch("failover was turned off")
        ElseIf ConnectionIdentity() <> PriorConnectionIdentity Then
            ' By now the active fields hold the new identity. The drop therefore gets the old
            ' database and schema passed in. m_EffectivePipe and m_ChannelName still hold the
            ' old values, because only Connect recomputes them.
            CloseConnection(True, PriorDatabase, PriorSchemaName)
            m_NeedsReconnect = True
            m_NextRetryUtc = DateTime.MinValue
            m_ReconnectBackoffMs = 0
        End If

        ' A mapping change alone does not reconnect. The open channel's table is checked
        ' against the new mapping instead.
        If m_NeedsReconnect = False AndAlso m_ClientConnected AndAlso m_Client IsNot Nothing AndAlso
           m_ColumnMap <> PriorColumnMap Then
            RepreflightMapping()
        End If
    End Sub

    ' Re-checks the table's columns against a new column map while the channel stays open. A
    ' check that cannot run only logs a note.
    Private Sub RepreflightMapping()
        Try
            Dim ObjectClient As New SnowflakeObjectClient(m_Client)
            Dim Table As SnowflakeTableCheck = ObjectClient.TableExistsAsync(m_Database, m_SchemaName, m_Table).GetAwaiter().GetResult()

            If Table.State <> SnowflakeTableState.Exists Then
                LogTransaction("Mapping preflight skipped after a column mapping change - " & Table.Describe() & ".")
            Else
                PreflightMapping(Table.Response)
            End If
        Catch ex As Exception
            LogTransaction("Mapping preflight skipped after a column mapping change - " & ex.Message & ".")
        End Try
    End Sub

    ' Confirms that the configured table exists, or creates it from the column mapping when the
    ' Create table option is enabled and the existence check can tell that the table is missing.
    ' A False result means the channel cannot be used and the caller schedules a retry.
    Private Function PrepareTable() As Boolean
        Try
            Dim Columns As JArray = SnowflakeColumnContracts.ParseColumns(m_ColumnMap)

            Dim ObjectClient As New SnowflakeObjectClient(m_Client)
            Dim Table As SnowflakeTableCheck = ObjectClient.TableExistsAsync(m_Database, m_SchemaName, m_Table).GetAwaiter().GetResult()

            If Table.State = SnowflakeTableState.Exists Then
                If m_ReportedTableError Then
                    m_ReportedTableError = False
                    LogTransaction("Snowflake table " & QualifiedTable() & " is present.")
                End If

                ' The mapping is checked against the table on every connect.
                PreflightMapping(Table.Response)
                Return True
            End If

            ' Without the create option there is nothing to create; the channel goes on to open.
            If m_CreateTableIfMissing = False Then
                LogTransaction("Mapping preflight skipped - " & Table.Describe() & ".")
                Return True
            End If

            LogTransaction("Create Table is on and " & Table.Describe() & ".  Attempting to create " & QualifiedTable() & ".")

            Dim Created As SnowflakeResponse = ObjectClient.CreateTableAsync(m_Database, m_SchemaName, m_Table, Columns).GetAwaiter().GetResult()

            If Created.Success Then
                m_ReportedTableError = False
                ClearPreflightReport()
                LogTransaction("Snowflake table " & QualifiedTable() & " is ready.")
                Return True
            End If

            RecordFailure("Create Table is on, but " & QualifiedTable() & " could not be created - " & Created.Describe() & ".  The credential is most likely not permitted to create tables.  Create the table in Snowflake, or turn Create Table off.", m_ReportedTableError)
            m_ReportedTableError = True
            Return False
        Catch ex As Exception
            RecordFailure("Create Table check failed for " & QualifiedTable() & " - " & ex.Message, m_ReportedTableError)
            m_ReportedTableError = True
            Return False
        End Try
    End Function

    ' Compares the mapped column names against the table's live column list, and reports every
    ' mapped column the table does not have. A mismatch is only reported; the driver never
    ' rewrites the mapping.
    Private Sub PreflightMapping(ByVal TableResponse As SnowflakeResponse)
        Dim TableColumns As List(Of String) = SnowflakeObjectClient.ColumnNamesFrom(TableResponse)

        ' A column list that cannot be read is not a missing column, so nothing is reported.
        If TableColumns.Count = 0 Then
            LogTransaction("Mapping preflight skipped - the columns of " & QualifiedTable() & " could not be read.  Streaming continues.")
            Return
        End If

        Dim Missing As List(Of String) = SnowflakeColumnContracts.ColumnsNotIn(SnowflakeColumnContracts.ParseColumns(m_ColumnMap), TableColumns)

        ' A mapping whose columns all exist logs the pass and clears any earlier missing-column
        ' report.
        If Missing.Count = 0 Then
            LogTransaction("Mapping preflight passed - all mapped columns exist in " & QualifiedTable() & ".")
            ClearPreflightReport()
            Return
        End If

        Dim Detail As String = QualifiedTable() & " has no column named " & String.Join(", ", Missing) & ".  Values mapped to " & If(Missing.Count = 1, "it", "them") & " will not be stored, and nothing else will report it: Snowflake accepts the row, commits the offset and discards an unknown column without counting an error.  Correct the column mapping or add the column to the table.  Streaming continues in the meantime, and every other mapped column lands normally."
        LogTransaction("Mapping preflight: " & Detail)

        ' The system error is raised once, until every mapped column exists again.
        If m_ReportedPreflight = False Then
            m_ReportedPreflight = True
            FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "Preflight", 1, Detail, False, False, "")
        End If
    End Sub

    ' Clears the missing-column report once every mapped column exists.
    Private Sub ClearPreflightReport()
        ' The informational line is written on every call, whether or not a report was
        ' latched.
        m_ReportedPreflight = False
        FENREVELLogs.LogSystemError(0, False, "Snowflake", m_Name, "Preflight", 1, "Every mapped column now exists in " & QualifiedTable() & ".", False, False, "")
    End Sub

    Private Function QualifiedTable() As String
        Return m_Database & "." & m_SchemaName & "." & m_Table
    End Function

    ' The settings that decide which Snowflake target the active set aims the driver at. When
    ' this changes the channel is closed and reopened rather than left appending to a channel
    ' that belongs to the old identity. Failover itself is handled separately, in
    ' SelectFailoverSide.
    Private Function ConnectionIdentity() As String
        ' The fields are joined with a NUL so that two adjacent values cannot run together
        ' into the same string. The result holds the token, key and passphrase, so it is only
        ' compared for equality. The column map is left out, since a mapping change is
        ' re-checked in place. Batch sizing, latency and retry settings are left out too,
        ' because they take effect without reconnecting.
        Return String.Join(vbNullChar, New String() {m_AccountIdentifier, m_AccountHostOverride, m_User, CInt(m_AuthType).ToString, m_ProgrammaticAccessToken, m_PrivateKeyPem, m_PrivateKeyPath, m_PrivateKeyPassphrase, m_IngestHostOverride, m_Database, m_SchemaName, m_Table, m_Pipe, m_ConfiguredChannelName, CInt(m_Compression).ToString, m_RequestTimeoutMs.ToString})
    End Function

    ' Copies the configured Primary or Failover settings into the fields the driver works from.
    ' A Failover field that was left blank inherits the primary value for the same setting.
    Private Sub ApplySideSettings()
        If m_UseFailoverSettings Then
            m_AccountIdentifier = If(m_Failover_AccountIdentifier.Length > 0, m_Failover_AccountIdentifier, m_Primary_AccountIdentifier)
            m_AccountHostOverride = If(m_Failover_AccountHostOverride.Length > 0, m_Failover_AccountHostOverride, m_Primary_AccountHostOverride)
            m_User = If(m_Failover_User.Length > 0, m_Failover_User, m_Primary_User)
            m_PrivateKeyPem = If(m_Failover_PrivateKeyPem.Length > 0, m_Failover_PrivateKeyPem, m_Primary_PrivateKeyPem)
            m_PrivateKeyPath = If(m_Failover_PrivateKeyPath.Length > 0, m_Failover_PrivateKeyPath, m_Primary_PrivateKeyPath)
            m_PrivateKeyPassphrase = If(m_Failover_PrivateKeyPassphrase.Length > 0, m_Failover_PrivateKeyPassphrase, m_Primary_PrivateKeyPassphrase)
            m_ProgrammaticAccessToken = If(m_Failover_ProgrammaticAccessToken.Length > 0, m_Failover_ProgrammaticAccessToken, m_Primary_ProgrammaticAccessToken)
            m_Database = If(m_Failover_Database.Length > 0, m_Failover_Database, m_Primary_Database)
            m_SchemaName = If(m_Failover_SchemaName.Length > 0, m_Failover_SchemaName, m_Primary_SchemaName)
            m_Table = If(m_Failover_Table.Length > 0, m_Failover_Table, m_Primary_Table)
            m_Pipe = If(m_Failover_Pipe.Length > 0, m_Failover_Pipe, m_Primary_Pipe)
        Else
            m_AccountIdentifier = m_Primary_AccountIdentifier
            m_AccountHostOverride = m_Primary_AccountHostOverride
            m_User = m_Primary_User
            m_PrivateKeyPem = m_Primary_PrivateKeyPem
            m_PrivateKeyPath = m_Primary_PrivateKeyPath
            m_PrivateKeyPassphrase = m_Primary_PrivateKeyPassphrase
            m_ProgrammaticAccessToken = m_Primary_ProgrammaticAccessToken
            m_Database = m_Primary_Database
            m_SchemaName = m_Primary_SchemaName
            m_Table = m_Primary_Table
            m_Pipe = m_Primary_Pipe
        End If
    End Sub

    ' Failover is only used when a second target has been configured.
    Private Function FailoverConfigured() As Boolean
        Return m_Failover_AccountIdentifier.Length > 0 OrElse
               m_Failover_Database.Length > 0 OrElse
               m_Failover_Table.Length > 0 OrElse
               m_Failover_Pipe.Length > 0
    End Function

    Private Function ActiveSideName() As String
        If m_UseFailoverSettings Then Return "failover"
        Return "primary"
    End Function

    ' Before each reconnect attempt: when the active target has not connected within the
    ' check-to-return-to-online period, the driver disconnects, moves the active fields to the
    ' other set and reconnects there.
    Private Sub SelectFailoverSide()
        Dim Now As DateTime = DateTime.UtcNow

        Select Case m_LastFailoverMode
            ' The first connect always starts on the primary set.
            Case FailOverState.FirstConnect
                m_UseFailoverSettings = False
                m_LastReconnectTime = Now
                m_LastFailoverMode = FailOverState.Primary

            Case FailOverState.Primary
                If m_EnableFailover AndAlso FailoverConfigured() Then
                    If Now < m_LastReconnectTime OrElse Now > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                        m_UseFailoverSettings = True
                        m_LastFailoverReconnectTime = Now
                        m_LastFailoverMode = FailOverState.Failover
                        BeginSideSwitch("the primary target is unreachable")
                    End If
                End If

            Case FailOverState.Failover
                If Now < m_LastFailoverReconnectTime OrElse Now > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                    m_UseFailoverSettings = False
                    m_LastReconnectTime = Now
                    m_LastFailoverMode = FailOverState.Primary
                    BeginSideSwitch("the failover target is unreachable")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The old channel is closed without being dropped. The backoff and the connect-error latch
    ''' are reset, so the new side is tried at once and its first failure is logged.
    ''' </summary>
    Private Sub BeginSideSwitch(ByVal Reason As String)
        CloseConnection(False)
        ApplySideSettings()

        m_NeedsReconnect = True
        m_NextRetryUtc = DateTime.MinValue
        m_ReconnectBackoffMs = 0
        m_ReportedConnectError = False
        LogTransaction("Snowflake " & Reason & " - switching to the " & ActiveSideName() & " target " & QualifiedTable() & " pipe " & m_Pipe & ".")
    End Sub

#End Region

#Region "Backlog Buffer"

    Private Sub DrainWriteQueue()
        Dim Batches As New List(Of Object())
        SyncLock m_WriteValuesQueue
            Do While m_WriteValuesQueue.Count > 0
                Batches.Add(m_WriteValuesQueue.Dequeue())
            Loop
        End SyncLock

        If Batches.Count = 0 Then Exit Sub

        ' The cap is at least 100,000 rows, or 20 batches when batches are larger.
        ' MaxTagsPerPublish 10,000 gives a cap of 200,000.
        Dim Cap As Integer = Math.Max(100000, m_MaxTagsPerPublish * 20)
        Dim Dropped As New List(Of String)

        SyncLock m_PendingRows
            For Each WriteValues As Object() In Batches
                ' Each write carries its values in groups of four, with the row JSON in the
                ' fourth slot. The integer division ignores a trailing incomplete group. A
                ' length of 10 gives groups 0 and 1.
                Dim NumValues As Integer = WriteValues.GetLength(0) \ 4 - 1
                For Index As Integer = 0 To NumValues
                    Dim Row As String = SafeString(WriteValues(Index * 4 + 3))
                    If Row.Length = 0 Then Continue For

                    m_PendingRows.Enqueue(Row)
                    ' The extra one counts the newline each row gets in the request body.
                    ' m_PendingBytes must change by the same amount wherever a row enters or
                    ' leaves m_PendingRows.
                    m_PendingBytes += Row.Length + 1
                    If m_OldestPendingUtc = DateTime.MinValue Then m_OldestPendingUtc = DateTime.UtcNow
                Next
            Next

            ' The oldest rows are removed first, so the newest rows survive.
            Do While m_PendingRows.Count > Cap
                Dim Row As String = m_PendingRows.Dequeue()
                m_PendingBytes -= Row.Length + 1
                Dropped.Add(Row)
            Loop
        End SyncLock

        If Dropped.Count > 0 Then
            ' Rows over the cap go to disk when buffering is possible. They are counted as
            ' discarded only when that fails.
            If BufferingToDisk() AndAlso SpillToDisk(Dropped, "backlog cap") Then
                Dropped.Clear()
            Else
                m_RowsDroppedSinceReport += Dropped.Count
            End If
        End If

        If m_RowsDroppedSinceReport > 0 Then
            FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "DrainWriteQueue", 1, "Snowflake backlog exceeded " & Cap.ToString & " rows; " & m_RowsDroppedSinceReport.ToString & " oldest rows were discarded. The channel is not keeping up, or Snowflake is unreachable." & If(m_EnableStoreAndForward, "", " Enable Store and Forward to buffer them instead."), False, False, "")
            m_RowsDroppedSinceReport = 0
        End If
    End Sub

    Private Function BufferingToDisk() As Boolean
        Return m_EnableStoreAndForward AndAlso SnowflakeRowBuffer.DiskAvailable
    End Function

    Private Function SpillToDisk(ByVal Rows As List(Of String), ByVal Reason As String) As Boolean
        If Rows Is Nothing OrElse Rows.Count = 0 Then Return True

        Dim ErrorText As String = ""
        ' An empty file name from Spill means the rows were not written, and ErrorText gives
        ' the reason.
        If m_RowBuffer.Spill(Rows, ErrorText).Length = 0 Then
            If m_ReportedBufferError = False Then
                m_ReportedBufferError = True
                FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "StoreAndForward", 1, "Snowflake could not buffer " & Rows.Count.ToString & " rows to disk (" & Reason & "): " & ErrorText, False, False, "")
            End If
            Return False
        End If

        ' A new file exists, so the cached file list has to be reloaded before the next
        ' restore.
        m_BufferFilesStale = True
        m_LastSpillUtc = DateTime.UtcNow
        If m_ReportedBufferError Then
            m_ReportedBufferError = False
            FENREVELLogs.LogSystemError(0, False, "Snowflake", m_Name, "StoreAndForward", 1, "Snowflake is buffering to disk again.", False, False, "")
        End If
        Return True
    End Function

    ' While the channel is offline the backlog and the in-flight rows are written to disk
    ' together, at most once every SpillIntervalMs.
    Private Sub SpillIfStalled()
        If m_ClientConnected OrElse BufferingToDisk() = False Then Exit Sub

        ' A last spill time in the future, as after the clock moves back, counts as overdue
        ' rather than holding back spilling indefinitely.
        If m_LastSpillUtc <> DateTime.MinValue AndAlso DateTime.UtcNow.Subtract(m_LastSpillUtc).TotalMilliseconds >= 0 AndAlso DateTime.UtcNow.Subtract(m_LastSpillUtc).TotalMilliseconds < SpillIntervalMs Then Exit Sub

        Dim Spill As New List(Of String)
        ' The in-flight rows are older than the backlog, so they go first and row order is
        ' kept on disk. Their offset is dropped here, and a fresh one is assigned when they
        ' are taken again after restoring.
        If m_InFlightRows.Count > 0 Then
            Spill.AddRange(m_InFlightRows)
            m_InFlightRows.Clear()
            m_InFlightOffset = -1
            m_InFlightAttempts = 0
        End If
        Spill.AddRange(DrainPendingRows())

        If Spill.Count = 0 Then
            ' An empty spill still restarts the interval, so an idle offline channel does not
            ' check on every tick.
            m_LastSpillUtc = DateTime.UtcNow
        ElseIf SpillToDisk(Spill, "channel offline") = False Then
            ' A failed spill puts the rows back at the front of the backlog in their original
            ' order, so nothing is lost.
            PrependPendingRows(Spill)
        End If
    End Sub

    ' While the channel is open, rows spilled to disk come back in front of the newer rows,
    ' one file at a time, whenever the backlog holds less than one batch.
    Private Sub RestoreBuffered()
        If m_ClientConnected = False OrElse BufferingToDisk() = False Then Exit Sub

        If m_BufferFilesStale Then
            m_BufferFiles = m_RowBuffer.FileNames()
            m_BufferFilesStale = False
        End If
        If m_BufferFiles.Count = 0 Then Exit Sub

        SyncLock m_PendingRows
            ' Restoring waits until the backlog holds less than one batch, so restored rows do
            ' not pile up ahead of a full queue.
            If m_PendingRows.Count >= m_MaxTagsPerPublish Then Exit Sub
        End SyncLock

        Dim FileName As String = m_BufferFiles(0)
        Dim Rows As List(Of String) = m_RowBuffer.Restore(FileName)

        ' A file whose rows cannot be read is skipped, and the file list is reloaded before
        ' the next restore.
        If Rows Is Nothing Then
            m_BufferFiles.RemoveAt(0)
            m_BufferFilesStale = True
            Exit Sub
        End If

        ' The file is deleted only after its rows are in the backlog.
        PrependPendingRows(Rows)
        m_RowBuffer.Delete(FileName)
        m_BufferFiles.RemoveAt(0)
    End Sub

    Private Function DrainPendingRows() As List(Of String)
        Dim Rows As New List(Of String)
        SyncLock m_PendingRows
            Do While m_PendingRows.Count > 0
                Rows.Add(m_PendingRows.Dequeue())
            Loop
            m_PendingBytes = 0
            m_OldestPendingUtc = DateTime.MinValue
        End SyncLock
        Return Rows
    End Function

    ''' <summary>
    ''' The given rows go in front of whatever is already queued, in their own order.
    ''' m_OldestPendingUtc is then set MaxLatencyMs into the past, so the next TakeBatch sees
    ''' the backlog as due at once. With MaxLatencyMs 1000 the timestamp is one second ago.
    ''' </summary>
    Private Sub PrependPendingRows(ByVal Rows As List(Of String))
        If Rows Is Nothing OrElse Rows.Count = 0 Then Exit Sub

        SyncLock m_PendingRows
            Dim Existing() As String = m_PendingRows.ToArray()
            m_PendingRows.Clear()
            m_PendingBytes = 0

            For Each Row As String In Rows
                m_PendingRows.Enqueue(Row)
                m_PendingBytes += Row.Length + 1
            Next
            For Each Row As String In Existing
                m_PendingRows.Enqueue(Row)
                m_PendingBytes += Row.Length + 1
            Next

            m_OldestPendingUtc = DateTime.UtcNow.AddMilliseconds(-m_MaxLatencyMs)
        End SyncLock
    End Sub

#End Region

#Region "Validation"

    ' Status checks run once the interval has elapsed, while validation is on or a reported
    ' problem is still latched. A first status check is also made a little time after the
    ' first successful append on a new connection.
    Private Sub PollValidationIfDue()
        If m_ClientConnected = False OrElse m_Client Is Nothing Then Exit Sub

        Dim FirstCheck As Boolean = (m_FirstCheckDone = False AndAlso m_FirstCheckDueUtc <> DateTime.MinValue AndAlso DateTime.UtcNow >= m_FirstCheckDueUtc)
        Dim IntervalDue As Boolean = IntervalPollDue(m_EnableValidation, m_ReportedRowErrors OrElse m_ReportedNoProgress, DateTime.UtcNow, m_NextValidationUtc)
        If FirstCheck = False AndAlso IntervalDue = False Then Exit Sub

        If FirstCheck Then m_FirstCheckDone = True

        ' The next poll is timed from the start of this one, whether or not it succeeds.
        m_NextValidationUtc = DateTime.UtcNow.AddMilliseconds(CDbl(m_ValidationIntervalMs))

        Dim Response As SnowflakeResponse
        Try
            Response = m_Client.ChannelStatusAsync(m_Database, m_SchemaName, m_EffectivePipe, New String() {m_ChannelName}).GetAwaiter().GetResult()
        Catch ex As Exception
            Response = New SnowflakeResponse() With {.TransportError = ex.Message}
        End Try

        ' A failed or unreadable status is skipped silently and tried again at the next
        ' interval.
        If Response.Success = False Then Exit Sub

        Dim Status As JObject = StatusObjectFrom(Response)
        If Status Is Nothing Then Exit Sub

        ApplyValidationSample(Status, FirstCheck)
    End Sub

    ' The poll timing rule. A poll runs when validation is switched on or a reported problem is
    ' latched, and then only once the interval has elapsed.
    Friend Shared Function IntervalPollDue(ByVal EnableValidation As Boolean, ByVal Latched As Boolean, ByVal NowUtc As DateTime, ByVal NextUtc As DateTime) As Boolean
        If EnableValidation = False AndAlso Latched = False Then Return False
        Return NowUtc >= NextUtc
    End Function

    Private Sub ApplyValidationSample(ByVal Status As JObject, ByVal FirstCheck As Boolean)
        Dim Inserted As Long = NumberFrom(Status, "rows_inserted")
        Dim TotalErrors As Long = NumberFrom(Status, "rows_error_count")
        Dim CommittedOffset As Long = NumberFrom(Status, "last_committed_offset_token")
        Dim LatencyMs As Double = DoubleFrom(Status, "snowflake_avg_processing_latency_ms")
        Dim Message As String = If(Status.Value(Of String)("last_error_message"), "")

        ' The counter is read and zeroed in one step, so appends counted while this sample is
        ' processed belong to the next one.
        Dim Appends As Long = Threading.Interlocked.Exchange(m_RowsAppendedSincePoll, 0)

        ' A sample that counts behind the last one cannot be compared with it. With no earlier
        ' sample the running total was never seeded.
        Dim Dropped As Boolean = (m_PrevRowsInserted < 0 OrElse m_PrevRowsErrorCount < 0 OrElse
                                  Inserted < m_PrevRowsInserted OrElse TotalErrors < m_PrevRowsErrorCount)
        Dim NewErrors As Long = 0
        If Dropped = False Then NewErrors = TotalErrors - m_PrevRowsErrorCount

        ' On the first check after connect, when no baseline could be seeded, the whole error
        ' total counts as new. A status showing 5 errors then reports 5.
        If FirstCheck AndAlso Dropped AndAlso TotalErrors > 0 Then NewErrors = TotalErrors

        Dim WasReporting As Boolean = (m_ReportedRowErrors OrElse m_ReportedNoProgress)

        If NewErrors > 0 Then
            ReportRowErrors(NewErrors, TotalErrors, Inserted, Message)
        Else
            ' Any sample without new errors clears the row-error latch. Log Only never sets
            ' it.
            m_ReportedRowErrors = False
        End If

        ' This sample shows no progress when rows were appended since the last poll,
        ' rows_inserted has not moved and no new errors appeared. NoProgressPollLimit
        ' consecutive samples like that raise the report once. Any other sample resets the
        ' count and clears the latch.
        If Dropped = False AndAlso Appends > 0 AndAlso Inserted = m_PrevRowsInserted AndAlso NewErrors = 0 Then
            m_NoProgressPolls += 1
            If m_NoProgressPolls >= NoProgressPollLimit AndAlso m_ReportedNoProgress = False Then
                m_ReportedNoProgress = True
                FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "Validation", 2, "Snowflake has accepted rows from this driver but committed none of them across " & m_NoProgressPolls.ToString & " consecutive status checks (rows inserted " & Inserted.ToString & ", last committed offset " & CommittedOffset.ToString & ").  Check the pipe definition for " & m_Database & "." & m_SchemaName & "." & m_Table & ".", False, False, "")
            End If
        Else
            m_NoProgressPolls = 0
            m_ReportedNoProgress = False
        End If

        ' A problem that clears, and a healthy first status check, each produce one
        ' informational line.
        If m_ReportedRowErrors = False AndAlso m_ReportedNoProgress = False Then
            If WasReporting OrElse FirstCheck Then FENREVELLogs.LogSystemError(0, False, "Snowflake", m_Name, "Validation", 1, "Snowflake reports no rejected rows and is committing rows from this driver.", False, False, "")
        End If

        m_PrevRowsInserted = Inserted
        m_PrevRowsErrorCount = TotalErrors

        WriteValidationTags(Inserted, TotalErrors, Message, LatencyMs, CommittedOffset)
    End Sub

    ' Reports rows Snowflake has rejected from this driver's channel, with the message Snowflake
    ' gives, the target and the mapping summary. ValidationErrorAction decides whether the
    ' report is only logged, raised as a system error, or also sets the communication error.
    Private Sub ReportRowErrors(ByVal NewErrors As Long, ByVal TotalErrors As Long, ByVal Inserted As Long, ByVal Message As String)
        Dim Detail As String = "Snowflake rejected " & NewErrors.ToString & " row(s) since this driver connected (" & TotalErrors.ToString & " in total for this channel, " & Inserted.ToString & " inserted).  Snowflake reports: " & If(Message.Length > 0, Message, "no message") & "  Target: " & QualifiedTable() & "  Column mapping: " & MappingSummary() & "  Rejected rows cannot be resent - the append succeeded and the offset has committed, so Snowflake discards a retry as a duplicate.  Correct the column mapping or the table."

        Select Case m_ValidationErrorAction
            Case ClassFENREVELProperties.SnowflakeValidationErrorActions.Log_x_Only
                LogRejectionRecord(Detail)
            Case ClassFENREVELProperties.SnowflakeValidationErrorActions.Raise_x_And_x_Set_x_Comm_x_Bad
                m_HasCommError = True
                m_LastErrorText = "Snowflake rejected " & NewErrors.ToString & " row(s)."
                If m_ReportedRowErrors = False Then
                    m_ReportedRowErrors = True
                    FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "Validation", 1, Detail, False, False, "")
                End If
            Case Else
                If m_ReportedRowErrors = False Then
                    m_ReportedRowErrors = True
                    FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "Validation", 1, Detail, False, False, "")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A value is written only when its option is on and a tag is named. A field missing from
    ''' the status is written as -1.
    ''' </summary>
    Private Sub WriteValidationTags(ByVal Inserted As Long, ByVal Errors As Long, ByVal Message As String, ByVal LatencyMs As Double, ByVal CommittedOffset As Long)
        If m_WriteRowsInserted AndAlso m_RowsInsertedTag.Length > 0 Then FENREVELWriteTagValues.AddWriteValue(m_RowsInsertedTag, Inserted)
        If m_WriteRowsErrorCount AndAlso m_RowsErrorCountTag.Length > 0 Then FENREVELWriteTagValues.AddWriteValue(m_RowsErrorCountTag, Errors)
        If m_WriteLastErrorMessage AndAlso m_LastErrorMessageTag.Length > 0 Then FENREVELWriteTagValues.AddWriteValue(m_LastErrorMessageTag, Message)
        If m_WriteLatencyMs AndAlso m_LatencyMsTag.Length > 0 Then FENREVELWriteTagValues.AddWriteValue(m_LatencyMsTag, LatencyMs)
        If m_WriteLastCommittedOffset AndAlso m_LastCommittedOffsetTag.Length > 0 Then FENREVELWriteTagValues.AddWriteValue(m_LastCommittedOffsetTag, CommittedOffset)
    End Sub

    Private Sub ResetValidationState()
        m_PrevRowsInserted = -1
        m_PrevRowsErrorCount = -1
        m_SessionErrorBaseline = -1
        m_NoProgressPolls = 0
        m_FirstCheckDueUtc = DateTime.MinValue
        m_FirstCheckDone = False
        Threading.Interlocked.Exchange(m_RowsAppendedSincePoll, 0)
    End Sub

    ' Takes the error count the channel already carries from earlier sessions so that those rows
    ' are not reported again by this one. Runs once, when the channel opens.
    Private Sub SeedValidationBaseline()
        If m_Client Is Nothing Then Exit Sub

        Try
            Dim Response As SnowflakeResponse = m_Client.ChannelStatusAsync(m_Database, m_SchemaName, m_EffectivePipe, New String() {m_ChannelName}).GetAwaiter().GetResult()
            If Response.Success = False Then Exit Sub

            Dim Status As JObject = StatusObjectFrom(Response)
            If Status Is Nothing Then Exit Sub

            Dim Inserted As Long = NumberFrom(Status, "rows_inserted")
            Dim TotalErrors As Long = NumberFrom(Status, "rows_error_count")
            ' A negative count means the field was missing or did not parse.
            If Inserted < 0 OrElse TotalErrors < 0 Then Exit Sub

            m_SessionErrorBaseline = TotalErrors
            m_PrevRowsInserted = Inserted
            m_PrevRowsErrorCount = TotalErrors

            If TotalErrors > 0 Then
                LogTransaction("Snowflake channel """ & m_ChannelName & """ carries " & TotalErrors.ToString & " rejected row(s) from before this session.  Only rejections after this point are reported.")
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function StatusObjectFrom(ByVal Response As SnowflakeResponse) As JObject
        Dim Body As JObject = Response.Json()
        If Body Is Nothing Then Return Nothing

        Dim Map As JObject = TryCast(Body("channel_statuses"), JObject)
        If Map Is Nothing Then Return Nothing

        ' Statuses are keyed by channel name, so m_ChannelName must already be resolved.
        Return TryCast(Map(m_ChannelName), JObject)
    End Function

    Private Shared Function NumberFrom(ByVal Status As JObject, ByVal Name As String) As Long
        Dim Token As JToken = Status(Name)
        ' -1 stands for a missing or unreadable field, and callers treat any negative value as
        ' unknown.
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return -1

        Dim Value As Long
        If Long.TryParse(Token.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, Value) Then Return Value
        Return -1
    End Function

    Private Shared Function DoubleFrom(ByVal Status As JObject, ByVal Name As String) As Double
        Dim Token As JToken = Status(Name)
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return -1

        Dim Value As Double
        If Double.TryParse(Token.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, Value) Then Return Value
        Return -1
    End Function

    Private Function MappingSummary() As String
        Dim Map As String = If(m_ColumnMap, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If Map.Length = 0 Then Return "(none configured)"
        ' The summary is cut to 500 characters to keep the error text bounded.
        If Map.Length > 500 Then Return Map.Substring(0, 500) & " ..."
        Return Map
    End Function

#End Region

#Region "Connection"
    ' The streaming interface is a licensed feature and it is checked at the channel's own connect
    ' routine. Without the Snowflake license option the driver never opens a channel; it stays
    ' offline and retries on the connect timer. The failure is logged once.
    Private Function LicensedToRun() As Boolean
        ' Until the license check has been made at startup nothing is decided.
        If FENREVELLicense.LicenseScanned = False Then Return True

        If FENREVELLicense.Snowflake_License = False Then
            m_HasCommError = True
            m_LastErrorText = "the Snowflake driver is not licensed on this system"

            If m_ReportedLicenseError = False Then
                m_ReportedLicenseError = True
                FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "License", 1, "Snowflake driver: not licensed on this system.  Contact your FENREVEL representative to add the Snowflake option.", False, False, "")
            End If

            ScheduleRetry()
            Return False
        End If

        m_ReportedLicenseError = False
        ' The informational license line is written on every successful check, and so on every
        ' connect.
        FENREVELLogs.LogSystemError(0, False, "Snowflake", m_Name, "License", 1, "Snowflake driver: license active.", False, False, "")
        Return True
    End Function

    ''' <summary>
    ''' The order matters. The pipe and channel names are resolved before the channel opens,
    ''' because automatic naming depends on the table. The host is discovered before any table
    ''' or channel call. Validation state is reset before the baseline is seeded, or the reset
    ''' would wipe the seeded values.
    ''' </summary>
    Private Sub Connect()
        If LicensedToRun() = False Then Exit Sub

        Dim MissingConfig As String = MissingRequiredConfig()
        If MissingConfig.Length > 0 Then
            ' Until the configuration is complete the channel stays offline, which is reported
            ' once rather than on every connect attempt.
            ReportConfigProblem("Snowflake driver is not fully configured: " & MissingConfig & ".")
            ScheduleRetry()
            Exit Sub
        End If
        m_ReportedConfigError = False

        Try
            ' An earlier client is released without dropping its channel, so reopening the
            ' same channel name continues from its committed offset.
            CloseConnection(False)

            m_EffectivePipe = ResolvePipeName()
            m_ChannelName = ResolveChannelName()
            ResolveMetadataColumns()

            ' The pasted key wins, and this note is logged once for the channel's lifetime.
            If m_PrivateKeyPem.Length > 0 AndAlso m_PrivateKeyPath.Length > 0 AndAlso m_ReportedBothKeySources = False Then
                m_ReportedBothKeySources = True
                LogTransaction("Both Private Key PEM and Private Key Path are set.  The pasted key is being used; the file at """ & m_PrivateKeyPath & """ is ignored.")
            End If

            m_JwtBuilder = BuildJwtBuilder()

            m_Client = New SnowflakeRestClient(m_AccountIdentifier, m_AccountHostOverride, m_IngestHostOverride, m_AuthType, m_ProgrammaticAccessToken, m_Compression, m_RequestTimeoutMs, m_JwtBuilder)

            Dim Discovered As SnowflakeResponse = m_Client.DiscoverIngestHostAsync().GetAwaiter().GetResult()
            If Discovered.Success = False Then
                RecordFailure("could not resolve the Snowflake ingest host - " & Discovered.Describe() & KeyPairHint(Discovered), m_ReportedConnectError)
                m_ReportedConnectError = True
                ScheduleRetry()
                Exit Sub
            End If

            Dim TableReady As Boolean = PrepareTable()
            If TableReady = False Then
                ScheduleRetry()
                Exit Sub
            End If

            Dim Opened As SnowflakeResponse = m_Client.OpenChannelAsync(m_Database, m_SchemaName, m_EffectivePipe, m_ChannelName, "", m_FailOnUncommittedRows).GetAwaiter().GetResult()
            If Opened.Success = False Then
                RecordFailure("could not open streaming channel """ & m_ChannelName & """ on " & m_Database & "." & m_SchemaName & "." & m_EffectivePipe & " - " & Opened.Describe() & KeyPairHint(Opened), m_ReportedConnectError)
                m_ReportedConnectError = True
                ScheduleRetry()
                Exit Sub
            End If

            AdoptOpenChannelResponse(Opened)

            m_ClientConnected = True
            m_HasCommError = False
            m_LastErrorText = ""
            m_NeedsReconnect = False
            m_ReconnectBackoffMs = 0
            If m_UseFailoverSettings Then
                m_LastFailoverReconnectTime = DateTime.UtcNow
            Else
                m_LastReconnectTime = DateTime.UtcNow
            End If
            ResetValidationState()
            SeedValidationBaseline()
            m_ReportedConnectError = False

            FENREVELLogs.LogSystemError(0, False, "Snowflake", m_Name, "Connect", 1, "Snowflake channel """ & m_ChannelName & """ is open on the " & ActiveSideName() & " target " & QualifiedTable() & ".", False, False, "")
            LogTransaction("Snowflake channel open. host=" & m_Client.IngestHost & " pipe=" & m_Database & "." & m_SchemaName & "." & m_EffectivePipe & " channel=" & m_ChannelName & " nextOffset=" & m_NextOffset.ToString())
        Catch ex As SnowflakeJwtBuilder.ConfigurationException
            ReportConfigProblem("Key-pair authentication cannot be used: " & ex.Message)
            ScheduleRetry()
        Catch ex As Exception
            RecordFailure("connect failed - " & ex.Message, m_ReportedConnectError)
            m_ReportedConnectError = True
            ScheduleRetry()
        End Try
    End Sub

    ' Identifies the user and key whose fingerprint Snowflake rejected, so an operator comparing
    ' the installed key with RSA_PUBLIC_KEY_FP has both sides at hand.
    Private Function KeyPairHint(ByVal Response As SnowflakeResponse) As String
        ' The hint is given only when Snowflake denied the request and a key-pair token was in
        ' use.
        If m_JwtBuilder Is Nothing OrElse Response.Denied = False Then Return ""

        Return "  The key-pair token was issued as """ & m_JwtBuilder.Issuer & """.  Compare that fingerprint with RSA_PUBLIC_KEY_FP on the Snowflake user (DESC USER " & m_User & ")."
    End Function

    ' Takes the starting state from the open-channel response: the continuation token for future
    ' append calls and the committed offset token, incremented by 1, for the next row the driver sends.
    Private Sub AdoptOpenChannelResponse(ByVal Response As SnowflakeResponse)
        ' The token is cleared first, so a response without a body leaves no stale token from
        ' the previous channel for the next append.
        m_ContinuationToken = ""

        Dim Body As JObject = Response.Json()
        If Body Is Nothing Then Exit Sub

        Dim FreshToken As String = Body.Value(Of String)("next_continuation_token")
        If FreshToken IsNot Nothing Then m_ContinuationToken = FreshToken

        ' The offset is read from offset_token, or else from the channel status.
        Dim OffsetText As String = Body.Value(Of String)("offset_token")
        If OffsetText Is Nothing Then
            Dim ChannelStatus As JObject = TryCast(Body("channel_status"), JObject)
            If ChannelStatus IsNot Nothing Then OffsetText = ChannelStatus.Value(Of String)("last_committed_offset_token")
        End If

        Dim Committed As Long
        ' The committed offset "41" gives m_NextOffset 42. When neither field is present or
        ' the text does not parse, m_NextOffset keeps the value it already had.
        If OffsetText IsNot Nothing AndAlso Long.TryParse(OffsetText, Committed) Then m_NextOffset = Committed + 1
    End Sub

    Private Function MissingRequiredConfig() As String
        Dim Missing As New List(Of String)

        ' Either form of the account identifier is enough to connect.
        If m_AccountIdentifier.Length = 0 AndAlso m_AccountHostOverride.Length = 0 Then Missing.Add("Account Identifier")
        If m_TagsToPublishCount = 0 Then Missing.Add("Tags To Publish (no tags are selected)")
        If m_Database.Length = 0 Then Missing.Add("Database")
        If m_SchemaName.Length = 0 Then Missing.Add("Schema")
        If m_Table.Length = 0 AndAlso m_Pipe.Length = 0 Then Missing.Add("Table")

        Dim Columns As JArray = SnowflakeColumnContracts.ParseColumns(m_ColumnMap)
        If Columns Is Nothing Then
            If m_ColumnMap.Trim().Length = 0 Then
                Missing.Add("Column Mapping (no columns are mapped)")
            Else
                Missing.Add("Column Mapping (not valid JSON)")
            End If
        ElseIf Columns.Count = 0 Then
            Missing.Add("Column Mapping (no columns are mapped)")
        End If

        ' A programmatic access token needs nothing else. Every other auth type is treated as
        ' key pair and needs a key source and a user.
        If m_AuthType = ClassFENREVELProperties.SnowflakeAuthTypes.Programmatic_x_Access_x_Token Then
            If m_ProgrammaticAccessToken.Length = 0 Then Missing.Add("Programmatic Access Token")
        Else
            If m_PrivateKeyPem.Length = 0 AndAlso m_PrivateKeyPath.Length = 0 Then Missing.Add("Private Key")
            If m_User.Length = 0 Then Missing.Add("User")
        End If

        Return String.Join(", ", Missing)
    End Function

    Private Function BuildJwtBuilder() As SnowflakeJwtBuilder
        If m_AuthType = ClassFENREVELProperties.SnowflakeAuthTypes.Programmatic_x_Access_x_Token Then Return Nothing
        Return New SnowflakeJwtBuilder(m_AccountIdentifier, m_User, m_PrivateKeyPem, m_PrivateKeyPath, m_PrivateKeyPassphrase)
    End Function

    ' Without a configured pipe the table's default streaming pipe, <table>-STREAMING, is used.
    Private Function ResolvePipeName() As String
        If m_Pipe.Length > 0 Then Return m_Pipe
        Return m_Table & "-STREAMING"
    End Function

    Private Sub ResolveMetadataColumns()
        Dim Columns As JArray = SnowflakeColumnContracts.ParseColumns(m_ColumnMap)
        m_PipeIdColumn = SnowflakeColumnContracts.MetadataColumnName(Columns, "pipe-id")
        m_ChannelIdColumn = SnowflakeColumnContracts.MetadataColumnName(Columns, "channel-id")
        m_StreamOffsetColumn = SnowflakeColumnContracts.MetadataColumnName(Columns, "stream-offset")

        ' This note is logged once for the channel's lifetime.
        If m_StreamOffsetColumn.Length > 0 AndAlso m_ChannelIdColumn.Length = 0 AndAlso m_ReportedOffsetWithoutChannel = False Then
            m_ReportedOffsetWithoutChannel = True
            LogTransaction("Column """ & m_StreamOffsetColumn & """ is mapped but no Channel ID column is. Stream offsets are only meaningful per channel, so gap detection cannot distinguish this engine's rows from any other engine writing to the same table.")
        End If
    End Sub

    ' A channel name is unique to one driver interface on one engine, so two engines writing to
    ' the same pipe do not collide; the automatic form embeds the machine name.
    Private Function ResolveChannelName() As String
        If m_ConfiguredChannelName.Length > 0 Then Return m_ConfiguredChannelName

        Dim MachineName As String
        Try
            MachineName = Environment.MachineName
        Catch
            MachineName = "FENREVEL"
        End Try

        Dim Builder As New StringBuilder()
        Dim Raw As String = "FENREVEL_" & MachineName & "_" & m_Name
        For Each C As Char In Raw
            If Char.IsLetterOrDigit(C) OrElse C = "_"c Then
                Builder.Append(C)
            Else
                Builder.Append("_"c)
            End If
        Next

        Return Builder.ToString()
    End Function

#End Region

#Region "Sending"

    ' A batch is formed when the pending backlog passes a size limit, the oldest row has waited
    ' past the maximum latency, or in-flight rows from a retryable failure are due to be resent.
    ' Only one batch is in flight at a time, which keeps the stream sequenced.
    Private Sub SendIfDue()
        ' Rows already in flight wait for their retry time. No new batch is taken until they
        ' succeed, are discarded or are spilled.
        If m_InFlightRows.Count > 0 Then
            If DateTime.UtcNow < m_NextRetryUtc Then Exit Sub
        ElseIf TakeBatch(False) = False Then
            Exit Sub
        End If

        SendInFlight()
    End Sub

    ' Moves rows from the pending queue into the in-flight batch and sets the batch's offset
    ' token. Returns true when a batch is ready to send. Force is used when the channel is
    ' being closed; otherwise the batch is taken only when one of the size or latency limits
    ' has been passed.
    Private Function TakeBatch(ByVal Force As Boolean) As Boolean
        SyncLock m_PendingRows
            If m_PendingRows.Count = 0 Then
                m_OldestPendingUtc = DateTime.MinValue
                Return False
            End If
            ' A batch is due when the backlog reaches MaxTagsPerPublish rows or
            ' MaxRequestBytes, when its oldest row has waited MaxLatencyMs, or when Force is
            ' set. With MaxLatencyMs 0 any pending row is due on the next tick.
            If m_PendingRows.Count < m_MaxTagsPerPublish AndAlso m_PendingBytes < m_MaxRequestBytes AndAlso (m_OldestPendingUtc = DateTime.MinValue OrElse DateTime.UtcNow.Subtract(m_OldestPendingUtc).TotalMilliseconds < m_MaxLatencyMs) AndAlso Force = False Then Return False

            m_InFlightRows = New List(Of String)(Math.Min(m_PendingRows.Count, m_MaxTagsPerPublish))
            Dim Bytes As Long = 0

            ' The byte limit is checked before a row is added. A batch therefore always takes
            ' at least one row, and its last row may carry it past MaxRequestBytes.
            Do While m_PendingRows.Count > 0 AndAlso m_InFlightRows.Count < m_MaxTagsPerPublish AndAlso Bytes < m_MaxRequestBytes
                Dim Row As String = m_PendingRows.Dequeue()
                m_InFlightRows.Add(Row)
                Bytes += Row.Length + 1
                m_PendingBytes -= Row.Length + 1
            Loop

            If m_PendingRows.Count = 0 Then
                m_OldestPendingUtc = DateTime.MinValue
                m_PendingBytes = 0
            Else
                ' The rows left behind are timed from now.
                m_OldestPendingUtc = DateTime.UtcNow
            End If
        End SyncLock

        ' The offset token of a batch is that of its last row. With m_NextOffset at 100 and 50
        ' rows taken, the rows carry offsets 100 to 149 and the append is sent with 149. A
        ' success then moves m_NextOffset to 150.
        m_InFlightOffset = m_NextOffset + m_InFlightRows.Count - 1
        m_InFlightAttempts = 0
        Return True
    End Function

    Private Sub SendInFlight()
        If m_InFlightRows.Count = 0 Then Exit Sub

        ' The body is rebuilt from the same rows and offsets on every attempt, so a retry
        ' sends the same content with the same offset token.
        Dim Body As String = BuildNdjson()

        Dim Response As SnowflakeResponse
        Try
            Response = m_Client.AppendRowsAsync(m_Database, m_SchemaName, m_EffectivePipe, m_ChannelName, m_ContinuationToken, m_InFlightOffset.ToString(), Body).GetAwaiter().GetResult()
        Catch ex As Exception
            Response = New SnowflakeResponse() With {.TransportError = ex.Message}
        End Try

        If Response.Success Then
            Dim Body2 As JObject = Response.Json()
            If Body2 IsNot Nothing Then
                Dim NextToken As String = Body2.Value(Of String)("next_continuation_token")
                If NextToken IsNot Nothing Then m_ContinuationToken = NextToken
            End If

            ' An accepted append is counted for the no-progress check, and the first one on a
            ' connection schedules the first status check.
            Threading.Interlocked.Add(m_RowsAppendedSincePoll, m_InFlightRows.Count)
            ' The first status check on a connection is due 10 s after its first accepted
            ' append.
            If m_FirstCheckDone = False AndAlso m_FirstCheckDueUtc = DateTime.MinValue Then m_FirstCheckDueUtc = DateTime.UtcNow.AddMilliseconds(FirstCheckDelayMs)

            m_NextOffset = m_InFlightOffset + 1
            m_InFlightRows.Clear()
            m_InFlightAttempts = 0
            m_HasCommError = False
            m_LastErrorText = ""
            If m_ReportedAppendError Then
                m_ReportedAppendError = False
                FENREVELLogs.LogSystemError(0, False, "Snowflake", m_Name, "SendInFlight", 1, "Snowflake is accepting rows again.", False, False, "")
            End If
            Exit Sub
        End If

        ' A conflict or a continuation-token error means the channel and the driver disagree
        ' about the stream's position. The rows stay in flight and are sent again after the
        ' reconnect, which takes a fresh continuation token and committed offset from the
        ' open-channel response.
        If Response.Conflict OrElse Response.ErrorCode.IndexOf("CONTINUATION_TOKEN", StringComparison.OrdinalIgnoreCase) >= 0 Then
            RecordFailure("channel is out of step (" & Response.Describe() & "); reopening.", m_ReportedAppendError)
            m_ReportedAppendError = True
            m_NeedsReconnect = True
            m_ClientConnected = False
            ScheduleRetry()
            Exit Sub
        End If

        If Response.Denied Then
            RecordFailure("Snowflake refused the credential - " & Response.Describe(), m_ReportedAppendError)
            m_ReportedAppendError = True
            m_NeedsReconnect = True
            m_ClientConnected = False
            ScheduleRetry()
            Exit Sub
        End If

        If Response.Retryable Then
            m_InFlightAttempts += 1
            If m_InFlightAttempts <= m_MaxRetries Then
                ' The retry wait grows linearly. With RetryBackoffMs 500 the retries wait 500,
                ' 1000 and 1500 ms. With MaxRetries 0 the first retryable failure goes
                ' straight to reopening the channel. The in-flight rows are kept in every
                ' case.
                m_NextRetryUtc = DateTime.UtcNow.AddMilliseconds(m_RetryBackoffMs * m_InFlightAttempts)
                RecordFailure("append failed, retry " & m_InFlightAttempts.ToString & " of " & m_MaxRetries.ToString & " - " & Response.Describe(), m_ReportedAppendError)
                m_ReportedAppendError = True
            Else
                RecordFailure("append failed after " & m_MaxRetries.ToString & " retries - " & Response.Describe() & "; reopening the channel.", m_ReportedAppendError)
                m_ReportedAppendError = True
                ' The reopened channel gets the full number of retries again.
                m_InFlightAttempts = 0
                m_NeedsReconnect = True
                m_ClientConnected = False
                ScheduleRetry()
            End If
            Exit Sub
        End If

        ' A batch Snowflake rejects outright would be rejected again on a retry, so it is
        ' discarded.
        RecordFailure("Snowflake rejected " & m_InFlightRows.Count.ToString & " rows and they were discarded - " & Response.Describe(), m_ReportedAppendError)
        m_ReportedAppendError = True
        ' The offset moves past the discarded rows as it would after a success, so the next
        ' batch does not reuse their tokens.
        m_NextOffset = m_InFlightOffset + 1
        m_InFlightRows.Clear()
        m_InFlightAttempts = 0
    End Sub

    Private Function BuildNdjson() As String
        ' The capacity is in characters, capped below the largest size StringBuilder accepts.
        Dim Builder As New StringBuilder(Math.Min(m_MaxRequestBytes, 1073741823))
        ' This is the offset of the batch's first row, counted back from the last. With
        ' m_InFlightOffset 149 and 50 rows it is 100, and row Index gets 100 + Index in its
        ' stream-offset column.
        Dim FirstOffset As Long = m_InFlightOffset - m_InFlightRows.Count + 1

        For Index As Integer = 0 To m_InFlightRows.Count - 1
            Dim RowJson As String = m_InFlightRows(Index)

            ' The metadata columns are added by the driver, not taken from the row fragments.
            If m_PipeIdColumn.Length > 0 OrElse m_ChannelIdColumn.Length > 0 OrElse m_StreamOffsetColumn.Length > 0 Then
                RowJson = SpliceMetadata(RowJson, FirstOffset + Index)
            End If

            Builder.Append(RowJson)
            Builder.Append(vbLf)
        Next

        Return Builder.ToString()
    End Function

    ' Writes the requested metadata columns into one row by dropping its closing brace,
    ' appending the columns and closing the object again. An empty object takes the columns
    ' with no leading separator.
    Private Function SpliceMetadata(ByVal Row As String, ByVal Offset As Long) As String
        Dim Trimmed As String = If(Row, "").TrimEnd()
        ' A row that does not end in a closing brace is passed on unchanged.
        If Trimmed.Length < 2 OrElse Trimmed(Trimmed.Length - 1) <> "}"c Then Return Row

        Dim Builder As New StringBuilder(Trimmed.Length + 128)
        Builder.Append(Trimmed, 0, Trimmed.Length - 1)

        ' "{}" takes the first column with no leading comma. {"a":1} with a channel ID column
        ' becomes {"a":1,"CH":"name"}, where CH and name are the configured column and the
        ' channel name.
        Dim HasContent As Boolean = (Trimmed.Substring(1, Trimmed.Length - 2).Trim().Length > 0)

        If m_PipeIdColumn.Length > 0 Then
            If HasContent Then Builder.Append(","c)
            Builder.Append(JsonString(m_PipeIdColumn))
            Builder.Append(":"c)
            Builder.Append(JsonString(m_EffectivePipe))
            HasContent = True
        End If

        If m_ChannelIdColumn.Length > 0 Then
            If HasContent Then Builder.Append(","c)
            Builder.Append(JsonString(m_ChannelIdColumn))
            Builder.Append(":"c)
            Builder.Append(JsonString(m_ChannelName))
            HasContent = True
        End If

        If m_StreamOffsetColumn.Length > 0 Then
            If HasContent Then Builder.Append(","c)
            Builder.Append(JsonString(m_StreamOffsetColumn))
            Builder.Append(":"c)
            ' The offset is written as a bare number in invariant form.
            Builder.Append(Offset.ToString(CultureInfo.InvariantCulture))
        End If

        Builder.Append("}"c)
        Return Builder.ToString()
    End Function

    ' A JSON string literal with correct escaping.
    Private Shared Function JsonString(ByVal Value As String) As String
        ' Serializing a JValue gives the quoted, escaped literal.
        Return New JValue(If(Value, "")).ToString(Formatting.None)
    End Function

#End Region

#Region "Failure handling"

    Private Sub ScheduleRetry()
        ' The reconnect wait starts at RetryBackoffMs and doubles after each failure, capped
        ' at 30 s. From 500 it goes 500, 1000, 2000, 4000, 8000, 16000, 30000. This writes the
        ' same m_NextRetryUtc that the in-flight retry in SendIfDue waits on.
        m_ReconnectBackoffMs = If(m_ReconnectBackoffMs <= 0, m_RetryBackoffMs, Math.Min(30000, m_ReconnectBackoffMs * 2))
        m_NextRetryUtc = DateTime.UtcNow.AddMilliseconds(m_ReconnectBackoffMs)
    End Sub

    ''' <summary>
    ''' The comm error and its text are set on every failure. Only the log entry depends on the
    ''' latch, which the caller passes in and sets afterwards.
    ''' </summary>
    Private Sub RecordFailure(ByVal Text As String, ByVal AlreadyReported As Boolean)
        m_HasCommError = True
        m_LastErrorText = Text

        If AlreadyReported = False Then
            FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "Snowflake", 1, "Snowflake driver: " & Text, False, False, "")
        End If
    End Sub

    Private Sub ReportConfigProblem(ByVal Text As String)
        m_HasCommError = True
        m_LastErrorText = Text

        ' The latch clears when Connect finds the configuration complete.
        If m_ReportedConfigError = False Then
            m_ReportedConfigError = True
            FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "Configuration", 1, Text, False, False, "")
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped first, so no new tick starts alongside the drain. The backlog is
    ''' then sent within the grace time, the rest is spilled, and the client is released without
    ''' dropping the channel.
    ''' </summary>
    Friend Sub Shutdown() Implements IDriverChannel.Shutdown
        m_ShuttingDown = True
        Try
            If m_Timer IsNot Nothing Then
                m_Timer.Dispose()
                m_Timer = Nothing
            End If
        Catch
        End Try

        ' A tick that is already running is waited for before the drain starts.
        SyncLock m_TickLock
            ' The backlog is sent within the grace period before the channel closes; whatever could
            ' not be sent is then spilled to disk when store and forward is on.
            DrainBeforeClose()
            SpillOnShutdown()

            CloseConnection(False)
            m_Configured = False
        End SyncLock
    End Sub

    Private Sub SpillOnShutdown()
        If BufferingToDisk() Then
            Dim Rows As New List(Of String)
            If m_InFlightRows.Count > 0 Then
                Rows.AddRange(m_InFlightRows)
                m_InFlightRows.Clear()
                m_InFlightOffset = -1
                m_InFlightAttempts = 0
            End If
            Rows.AddRange(DrainPendingRows())

            If Rows.Count > 0 AndAlso SpillToDisk(Rows, "driver shutting down") Then
                FENREVELLogs.LogSystemError(0, False, "Snowflake", m_Name, "StoreAndForward", 1, "Snowflake buffered " & Rows.Count.ToString & " undelivered rows to disk on shutdown.", False, False, "")
            End If
        End If
    End Sub

    ' Before the channel is closed, the backlog is sent in batches until it is empty, an error
    ' occurs or the grace time runs out, and Snowflake is then given the rest of that time to
    ' commit the final append.
    Private Sub DrainBeforeClose()
        If m_Client Is Nothing OrElse m_ClientConnected = False Then Exit Sub

        Dim Deadline As DateTime = DateTime.UtcNow.AddMilliseconds(ShutdownDrainMs)

        Try
            Do While DateTime.UtcNow < Deadline
                ' Force takes even a small backlog at once, without waiting for the size or
                ' latency limits.
                If m_InFlightRows.Count = 0 AndAlso TakeBatch(True) = False Then Exit Do

                SendInFlight()
                ' Any failed append stops the drain. The remaining rows are left for
                ' SpillOnShutdown.
                If m_HasCommError Then Exit Do
            Loop

            ' The commit wait shares the drain's deadline, so the whole close takes at most
            ' ShutdownDrainMs plus one request.
            WaitForCommit(Deadline)
        Catch ex As Exception
            FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "DrainBeforeClose", 1, "Snowflake driver could not flush before closing the channel, so rows may have been discarded: " & ex.Message, False, False, "")
        End Try
    End Sub

    Private Sub WaitForCommit(ByVal Deadline As DateTime)
        ' A zero m_NextOffset means no offset has been assigned on this channel, so there is
        ' nothing to wait for.
        If m_NextOffset <= 0 Then Exit Sub

        ' With m_NextOffset at 150 the last row sent had offset 149, so the channel is
        ' complete once its committed offset reaches 149.
        Dim Expected As Long = m_NextOffset - 1
        Dim Committed As Long = -1
        Dim TotalErrors As Long = -1
        Dim Message As String = ""

        Do While DateTime.UtcNow < Deadline
            Dim Response As SnowflakeResponse = m_Client.ChannelStatusAsync(m_Database, m_SchemaName, m_EffectivePipe, New String() {m_ChannelName}).GetAwaiter().GetResult()
            If Response.Success = False Then Exit Do

            Dim Status As JObject = StatusObjectFrom(Response)
            If Status Is Nothing Then Exit Do

            Committed = NumberFrom(Status, "last_committed_offset_token")
            TotalErrors = NumberFrom(Status, "rows_error_count")
            Message = If(Status.Value(Of String)("last_error_message"), "")

            If Committed >= Expected Then
                Dim Rejected As Long = TotalErrors
                ' Only the rejections beyond the count seeded when the channel opened belong
                ' to this session. Without a baseline the whole total is used.
                If m_SessionErrorBaseline >= 0 Then Rejected = Math.Max(0, TotalErrors - m_SessionErrorBaseline)
                If Rejected <= 0 Then Exit Sub

                ' Every offset is committed, but some rows of this session were rejected.
                FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "Validation", 1, "Snowflake committed every offset from this channel but rejected " & Rejected.ToString & " row(s) while this driver was running (" & TotalErrors.ToString & " in total for the channel).  Snowflake reports: " & If(Message.Length > 0, Message, "no message") & "  Target: " & QualifiedTable() & "  Column mapping: " & MappingSummary(), False, False, "")
                Exit Sub
            End If

            Threading.Thread.Sleep(500)
        Loop

        ' This is reached when the deadline passes or a status request fails. Committed then
        ' still holds the last value read, or -1 if no status was read.
        FENREVELLogs.LogSystemError(0, True, "Snowflake", m_Name, "WaitForCommit", 1, "Snowflake had not committed every row " & ShutdownDrainMs.ToString & " ms after the channel was disabled (committed offset " & Committed.ToString & ", expected " & Expected.ToString & ").  Dropping the channel now discards the difference." & If(TotalErrors > 0, "  Snowflake also rejected " & TotalErrors.ToString & " row(s) from this channel: " & If(Message.Length > 0, Message, "no message") & "  Rejected rows never commit, so this shortfall would not have cleared with more time.", ""), False, False, "")
    End Sub

    ' Releases the client. When DropChannel is set and the channel is open, the Snowflake
    ' channel is dropped first, on the given database and schema or else the current ones.
    Private Sub CloseConnection(ByVal DropChannel As Boolean, Optional ByVal Database As String = Nothing, Optional ByVal SchemaName As String = Nothing)
        ' Nothing means the current values. A reconfigure passes the old ones, so the channel
        ' is dropped where it was opened.
        Dim TargetDatabase As String = If(Database Is Nothing, m_Database, Database)
        Dim TargetSchemaName As String = If(SchemaName Is Nothing, m_SchemaName, SchemaName)

        If m_Client IsNot Nothing Then
            Try
                If DropChannel AndAlso m_ClientConnected AndAlso m_ChannelName.Length > 0 Then
                    m_Client.DropChannelAsync(TargetDatabase, TargetSchemaName, m_EffectivePipe, m_ChannelName, m_FailOnUncommittedRows).GetAwaiter().GetResult()
                End If
            Catch
            End Try

            Try
                m_Client.Dispose()
            Catch
            End Try
            m_Client = Nothing
        End If

        ' These are cleared even when there was no client.
        m_ClientConnected = False
        m_ContinuationToken = ""
    End Sub
#End Region

#Region "Conversion helpers"

    Private Shared Function SafeString(ByVal Value As Object) As String
        If Value Is Nothing Then Return ""
        Return CStr(Value)
    End Function

    Private Shared Function SafeBool(ByVal Value As Object) As Boolean
        If Value Is Nothing Then Return False
        Try
            Return CBool(Value)
        Catch
            Return False
        End Try
    End Function

    Private Shared Function SafeInt(ByVal Value As Object, ByVal Fallback As Integer) As Integer
        If Value Is Nothing Then Return Fallback
        Try
            Return CInt(Value)
        Catch
            Return Fallback
        End Try
    End Function

    Private Shared Function SafeDouble(ByVal Value As Object, ByVal Fallback As Double) As Double
        If Value Is Nothing Then Return Fallback
        Try
            Return CDbl(Value)
        Catch
            Return Fallback
        End Try
    End Function

#End Region

#Region "Trace logging"

    Private Sub LogTransaction(ByVal Text As String)
        ' Trace lines are written only while Snowflake transaction logging is on.
        If FENREVELLogs.m_LogTransactionsSnowflake Then
            FENREVELLogs.LogCustomString("Driver-" & m_Name, Text)
        End If
    End Sub

    Private Sub LogRejectionRecord(ByVal Text As String)
        FENREVELLogs.LogCustomString("Driver-" & m_Name, Text)
    End Sub

#End Region

End Class
