Imports Microsoft.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Imports System.Collections.Concurrent

Partial Friend Class ClassAlarmDBConn
#Region "Class Variables"

    Private m_NeedsClearTableSystemErrors As Boolean
    Private m_SystemErrorBuffer2 As Boolean
    Private m_SystemErrorBuffer4 As Boolean
    Private m_Name As String
    Private m_InstanceGUID As String

    ' Database Variables
    Dim m_sqlConnection As New SqlConnection
    Dim m_mySQLConn As MySqlConnection
    Dim m_OraConn As OracleConnection
    Dim m_sqlcmd As SqlCommand = New SqlCommand
    Dim m_cmd As OracleCommand

    Dim m_mySQLCmd As MySqlCommand

    ' Pre-Compiled SQL Commands to speedup data loading
    ' LogOneRecordPerAlarm = False Commands
    Dim m_sqlOneRecordUpdateCommand As SqlCommand = Nothing
    Dim m_mySQLOneRecordUpdateCommand As MySqlCommand = Nothing

    ' LogOneRecordPerAlarm = True Commands
    Dim m_sqlUpdateCommand As SqlCommand = Nothing
    Dim m_mySQLUpdateCommand As MySqlCommand = Nothing

    ' Maximum rows of data written within one transaction (UD -> UpdateDatabase flush)
    ' Larger batches reduce commit overhead on high-volume machines
    Private Const WriteTransactionRows As Integer = 1000

    ' Transaction used for Alarm and Error log to speed up writes by grouping multiple updates within a single transaction
    Dim m_sqlTransaction As SqlTransaction = Nothing
    Dim m_mySQLTransaction As MySqlTransaction = Nothing

    ' Partial packet tracking for per-pass budget
    Private m_PartialPacket As Object = Nothing
    Private m_PartialPacketRowsCommitted As Integer = 0
    ' Per-pass write budget (ms). The write loop stops dispatching new work after this duration,
    ' keeps committed rows, and yields. Remaining rows stay in the queue and drain across
    ' subsequent passes.
    Private Const WritePassBudgetMs As Double = 2000.0
    ''' <summary>
    ''' Upper bound on queued alarm rows held in memory.
    ''' </summary>
    Private Const MaxPendingAlarmRows As Long = 500000
    ''' <summary>
    ''' Example: 45,000 buffered rows fill three files (20,000, 20,000 and 5,000).
    ''' </summary>
    Private Const BufferFileRows As Integer = 20000 ' Rows per buffer file
    Private m_BacklogRowsSinceLog As Long = 0
    Private m_LastBacklogLogUtc As Date = Date.MinValue

    ' Database variables for creates
    Dim m_CreateConnection As SqlConnection
    Dim m_CreatemySQLConnection As MySqlConnection
    Dim m_Create_cmd As SqlCommand

    ' Configuation Class Variables
    Dim m_ConnectionString As String
    Dim m_Provider As DBProviderTypes
    Dim m_ServerName As String   ' Database Server Name
    Dim m_DatabaseName As String   ' Database Name
    Dim m_DatabaseNameClean As String
    Dim m_DatabaseNameComplete As String

    Dim m_OracleUseTNSNamesFile As Boolean
    Dim m_OracleTNSNamesFolder As String

    ' Cloned from Analog/Digital Setup
    Dim m_TableName As String ' Bin File or DataDirect connection for display
    Dim m_TableNameClean As String   ' Table name all lowercase for conpare with lowercase names incase the user enters the wrong case
    Dim m_TableNameComplete As String
    Dim m_TableCleanSchema As String = "dbo"
    Dim m_TableCleanShortName As String
    Dim m_TableNameCompleteFinal As String
    Dim m_PortNumber As Integer = 0
    Dim m_UserName As String
    Dim m_Password As String
    Dim m_DBUserName As String
    Dim m_DBPassword As String
    Dim m_LogOneRecordPerAlarm As Boolean = False
    Dim m_MongoDBSrv As Boolean = False
    Dim m_EnableSSL As Boolean = False
    Dim m_SSLCertificate As String = ""
    Dim m_SSLKey As String = ""
    Dim m_DateTimeFieldHighRes As Boolean
    Dim m_RemoveOldData As Boolean
    Dim m_RemoveOldDataDays As Integer
    Dim m_LastDayRemoved As Integer = 0
    Dim m_NumberOfWriteHeaderRows As Integer = 5
    Dim m_NumberOfAlarmFields As Integer = 18

    Dim m_OpenConnectionString As String
    Dim m_OpenUserName As String
    Dim m_OpenPassword As String

    ' Local copy of the connection state properties
    Dim m_ConnectionStateBacking As ConnectionStateTypes
    ' Last Complete State is used to minimize the number of transitions to Closed and Reopening when Opening Connection
    Dim m_LastCompleteState As ConnectionStateTypes

    ''' <summary>
    ''' Concurrent so producers can enqueue parameter sets while the writer dequeues them without
    ''' extra locking.
    ''' </summary>
    Dim m_DataQueue As New ConcurrentQueue(Of Object) '  This is a queue for the parameters sets to insert into the database.
    Dim m_ZALDETORGarvaRen As Boolean

    ' Some variables used to diagnosis connnection issues
    Dim m_ProcessValuesReportCount As Integer
    Dim m_LastTimeCreatingDB As Date = DateTime.UtcNow.AddDays(-1)
    Dim m_LastTimeOpenedDBWithError As Date = DateTime.UtcNow.AddYears(-1)

    Friend NeedsOpenConnectionFromNewParameters As Boolean = False
    Friend m_ParametersAreSet As Boolean = False

    Dim SetVersionNumber As Integer
    Dim SetName As String
    Dim SetDBProvider As DBProviderTypes
    Dim SetDBServerName As String   ' Database Server Name
    Dim SetDatabaseName As String   ' Database Name
    Dim SetOracleUseTNSNamesFile As Boolean = False
    Dim SetOracleTNSNamesFolder As String = ""
    Dim SetTableName As String ' Bin File or DataDirect connection for display
    Dim SetPortNumber As Integer = 0
    Dim SetWinNTAuthtentication As Boolean 'True, Windows NT Integrated Security (Trusted)
    Dim SetTrustServerCertificate As Boolean = True
    Dim SetConnectTimemout As Integer = 15
    Dim SetDBUserName As String
    Dim SetDBPassword As String
    Dim SetRemoveOldData As Boolean
    Dim SetRemoveOldDataDays As Integer
    Dim SetLogOnlyOneRecordPerAlarm As Boolean
    Dim SetMongoDBSrv As Boolean
    Dim SetEnableSSL As Boolean = False
    Dim SetSSLCertificate As String = ""
    Dim SetSSLKey As String = ""
    Dim SetMySQLSSLMode As ClassOASProperties.MySQLSSLModes = ClassOASProperties.MySQLSSLModes.Preferred
    Dim SetDateTimeFieldHighRes As Boolean
    Dim SetUserName As String
    Dim SetPassword As String

    Dim m_LastAlarmState As Boolean 'Used to transition register variables on change of state
    Dim NeedsReOpen As Boolean = False ' Added to fix error when suddenly loosing server with open database

    Dim SetToOpenAgain As Boolean = False
    Dim NeedsOpenConnectionFromSetParameters As Boolean = False
    Dim m_ForceToenCA As Boolean ' Fix for fr-CA killing the OPC DA client/server communication.
    Dim BufferredFileNames As New List(Of Object)
    Friend ProcesingBufferFiles As Boolean = False
    Dim m_ProcessValuesLastWriteTime As Date = Date.UtcNow
    Dim m_CheckBufferedState As Boolean = True ' Added for the situation where the FirstOpenConnection at startup does not complete making it difficult to know This connection class is working. If this condition takes too much time the connection will be closed

#End Region


    ' This Reports the current state of the connection
    Private Property m_ConnectionState As ConnectionStateTypes
        Get
            Return m_ConnectionStateBacking
        End Get
        Set(value As ConnectionStateTypes)
            ' Only a real change is logged, so repeated sets of the same state do not flood the
            ' system log.
            If m_ConnectionStateBacking <> value Then
                ' When we change the state, we want to report that to the log here
                m_ConnectionStateBacking = value
                ' Logging errors are swallowed here because a failed log write must not abort the
                ' state change that caused it.
                Try
                    If value = ConnectionStateTypes.ErrorOpeningDB Then
                        ' Only ErrorOpeningDB and Open are reported. Other states change silently.
                        OASLogs.LogSystemError(0, True, "AlarmLog", m_Name, "OpenConnection", 5, "ClassAlarmDBConn: Error opening database for Alarm Logging Group: " & m_Name & " Server: " & SetDBServerName, False, False, "")
                    ElseIf value = ConnectionStateTypes.Open Then
                        OASLogs.LogSystemError(0, False, "AlarmLog", m_Name, "OpenConnection", 5, "ClassAlarmDBConn: Database connection OK for Alarm Logging Group: " & m_Name, False, False, "")
                    End If
                Catch
                End Try

            Else
                ' Same value as before. The assignment has no visible effect and nothing is
                ' logged.
                m_ConnectionStateBacking = value

            End If
        End Set
    End Property


    ' This Indicates the most recent stable state of the connection
    Public ReadOnly Property ConnectionState As ConnectionStateTypes
        Get
            ' Reads through the private property. The getter has no side effects, so only setting
            ' m_ConnectionState logs anything.
            Return m_ConnectionState
        End Get
    End Property

    ' This Indicates the most recent complete state of the connection
    Public ReadOnly Property LastCompleteState As ConnectionStateTypes
        Get
            Return m_LastCompleteState
        End Get
    End Property

    Public Sub New(SetIntanceGUID As String)

        ' Captured once from the thread that constructs the object, not from the threads that
        ' later use it.
        If System.Threading.Thread.CurrentThread.CurrentCulture.Name = "fr-CA" Then
            m_ForceToenCA = True
        End If

        m_InstanceGUID = SetIntanceGUID
        ' The day is taken from the same clock as the timestamps, UTC or local, so the day-change
        ' comparison stays consistent.
        If TimeStampIsUTC Then
            m_LastDayRemoved = DateTime.UtcNow.Day
        Else
            m_LastDayRemoved = Date.Now.Day ' Reset to todays day so it does not reset as soon as the next record is added
        End If

        ' This OEM writes 27 alarm fields instead of the default 18.
        If OEM_ZALDETOR Then
            m_NumberOfAlarmFields = 27
            m_ZALDETORGarvaRen = True
        End If

    End Sub

    Friend Sub SetParameters(objectArray As Object())

        Try
            If objectArray Is Nothing Then
                Return
            End If

            ' An array with fewer than 14 entries is ignored silently. The previous Set values and
            ' every flag stay as they were.
            If objectArray.GetLength(0) < 14 Then
                Return
            End If

            ' Cleared before any assignment so the flag is True only when every field below was
            ' read without an exception. A failure partway leaves some Set fields new and some
            ' old.
            m_ParametersAreSet = False
            Try
                SetVersionNumber = CType(objectArray(0), Integer)
                SetName = CType(objectArray(1), String)
                SetDBProvider = CType(objectArray(2), DBProviderTypes)
                ' Entries without CType are converted implicitly from Object. A value of the wrong
                ' type throws and is handled by the Catch below.
                SetDBServerName = objectArray(3)
                SetDatabaseName = objectArray(4)
                ' MySQL database names are stored in lowercase, so later comparisons see one
                ' spelling whatever case was entered.
                If SetDBProvider = DBProviderTypes.mySQL Then
                    SetDatabaseName = SetDatabaseName.ToLower
                End If

                SetTableName = objectArray(5)
                SetWinNTAuthtentication = CType(objectArray(6), Boolean)
                SetDBUserName = objectArray(7)
                SetDBPassword = objectArray(8)
                SetRemoveOldData = objectArray(9)
                SetRemoveOldDataDays = objectArray(10)
                SetLogOnlyOneRecordPerAlarm = objectArray(11)
                SetUserName = objectArray(12)
                SetPassword = objectArray(13)
                ' Indices 17 to 27 are read although only 14 entries are checked above. A shorter
                ' array throws here, and the inner Catch logs it and returns with
                ' m_ParametersAreSet still False. Entries 14 to 16 and 22 to 25 are never read.
                SetPortNumber = objectArray(17)
                SetConnectTimemout = objectArray(18)
                SetDateTimeFieldHighRes = objectArray(19)
                SetOracleUseTNSNamesFile = CType(objectArray(20), Boolean)
                SetOracleTNSNamesFolder = CType(objectArray(21), String)
                SetMySQLSSLMode = objectArray(26)
                SetTrustServerCertificate = objectArray(27)

                ' The open-request flags are raised only after all values are stored, so a failed
                ' read never triggers a reopen with mixed parameters.
                m_ParametersAreSet = True
                NeedsOpenConnectionFromNewParameters = True
                NeedsOpenConnectionFromSetParameters = True

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: SetParameters: Exception: " & ex.Message)
                Return
            End Try

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: SetParameters: Main Exception: " & ex.Message)

        End Try

    End Sub

End Class
