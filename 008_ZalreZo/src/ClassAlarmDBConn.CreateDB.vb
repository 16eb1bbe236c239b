' Creates the alarm-logging database on the server when needed and then finishes opening the
' regular connection to it. CreateDB builds a connection to the server that does not select the
' target database, and a CREATE DATABASE statement using QuotedDatabaseName. It opens that
' connection and hands over to CreateOpenComplete, which runs the statement, waits five seconds,
' opens the main connection and calls OpenComplete_2. OpenComplete_2 builds tables and stored
' procedures and moves m_ConnectionState from Pending to Open. Failure paths set an error state,
' queue a system alarm and close connections, so callers learn the outcome from m_ConnectionState
' and m_LastCompleteState rather than from exceptions.
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Imports ToolboxVB

Imports System.Threading

Partial Friend Class ClassAlarmDBConn

    ''' <summary>
    ''' Finishes an open on the already-open main connection. MySQL sessions get long idle timeouts,
    ''' and the cached update commands for the active provider are set to Nothing, so the next code
    ''' that needs them finds none. Table and stored-procedure setup follows.
    ''' </summary>
    Private Sub OpenComplete_2()
        Try
            If m_Provider = DBProviderTypes.mySQL Then
                m_mySQLUpdateCommand = Nothing
                m_mySQLOneRecordUpdateCommand = Nothing
                Dim mySQLSetTimeOutCommand As New MySqlCommand
                mySQLSetTimeOutCommand.Connection = m_mySQLConn
                mySQLSetTimeOutCommand.CommandType = CommandType.Text
                ' Both SET statements change the limits for this session only. Each one runs on
                ' m_mySQLConn, so an unopened connection throws here and the error lands in the
                ' outer Catch.
                mySQLSetTimeOutCommand.CommandText = "SET session wait_timeout=31536000;" 'Time Out = 1 year
                mySQLSetTimeOutCommand.ExecuteNonQuery()
                mySQLSetTimeOutCommand.CommandText = "SET session interactive_timeout=31536000;" 'Time Out = 1 year
                mySQLSetTimeOutCommand.ExecuteNonQuery()
            ElseIf ((m_Provider = DBProviderTypes.SQLServer) Or (m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                m_sqlUpdateCommand = Nothing
                m_sqlOneRecordUpdateCommand = Nothing
            End If

            ' The inner Try sends table, field and stored-procedure failures to
            ' OpenComplete_2Error without the Main Exception log line that the outer Catch writes.
            Try
                CreateTableAndFields()

                ' CreateStoredProc runs only if CreateTableAndFields left the state at Pending. If
                ' that call changes the state, everything after it here is skipped.
                If m_ConnectionState = ConnectionStateTypes.Pending Then CreateStoredProc()

                ' Only a state still at Pending is promoted to Open. The connection string, user
                ' name and password are then saved as the settings that produced the open
                ' connection.
                If m_ConnectionState = ConnectionStateTypes.Pending Then
                    m_ConnectionState = ConnectionStateTypes.Open
                    m_LastCompleteState = m_ConnectionState
                    m_OpenConnectionString = m_ConnectionString
                    m_OpenUserName = m_UserName
                    m_OpenPassword = m_Password
                End If
            Catch ex As Exception
                ' The error handler records ErrorOpeningDB, so a table or procedure failure reads
                ' as an open failure, not a creation failure.
                OpenComplete_2Error(ex.Message)
            End Try

        Catch ex As Exception

            ' Reached by failures before CreateTableAndFields, such as the MySQL timeout
            ' statements.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: OpenComplete_2: Main Exception: " & ex.Message)
            OpenComplete_2Error(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Marks the connection ErrorOpeningDB, raises an alarm and closes the MySQL, SQL Server and
    ''' Oracle connections.
    ''' </summary>
    Private Sub OpenComplete_2Error(ErrorMessage As String)

        Try
            ' Every step from here runs inside one Try whose Catch is empty, so this method never
            ' throws back to its caller.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: OpenComplete_2: Error Opening Database: Logging Group: " & m_Name & " Exception: " & ErrorMessage)
            m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
            m_LastCompleteState = m_ConnectionState
            ' Both stamps are moved into the past rather than set to now, so elapsed time measured
            ' from them starts at one year and one day respectively.
            m_LastTimeOpenedDBWithError = Date.UtcNow.AddYears(-1)
            m_LastTimeCreatingDB = Date.UtcNow.AddDays(-1)

            Dim AlarmToProcess As ClassAlarmToProcess
            ' The alarm timestamp follows the global TimeStampIsUTC setting: UTC when it is set,
            ' local time otherwise. All other constructor arguments are the same in both branches.
            If ModuleCommon.TimeStampIsUTC Then
                AlarmToProcess = New ClassAlarmToProcess(
                   m_Name & "_AlarmLogDB",
                   "System", "System", 0,
                   m_Name & " DB Alarm Logging Error Opening DB", True, 0, Date.UtcNow, 0, False, False
                )
            Else
                AlarmToProcess = New ClassAlarmToProcess(
                   m_Name & "_AlarmLogDB",
                   "System", "System", 0,
                   m_Name & " DB Alarm Logging Error Opening DB", True, 0, Date.Now, 0, False, False
                )
            End If

            ' The lock on the queue object keeps this enqueue from interleaving with any other
            ' code that locks the same object.
            SyncLock OASAlarms.AlarmsToProcessQueue
                OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmToProcess)
            End SyncLock
            ' Records that an alarm for this logging group is now raised.
            m_LastAlarmState = True

            ' Each close has its own Try, so a failure on one provider's connection does not leave
            ' the others open. Close errors are ignored because the error state is already
            ' recorded.
            Try
                If m_mySQLConn IsNot Nothing Then m_mySQLConn.Close()
            Catch ex As Exception

            End Try
            Try
                If m_sqlConnection IsNot Nothing Then m_sqlConnection.Close()
            Catch ex As Exception

            End Try
            Try
                If m_OraConn IsNot Nothing Then m_OraConn.Close()
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Escapes m_DatabaseNameComplete as an identifier. MySQL uses backticks and doubles any
    ''' embedded backtick; every other provider uses brackets and doubles any embedded closing
    ''' bracket. For example ab`c becomes `ab``c` on MySQL, and ab]c becomes [ab]]c] elsewhere. A
    ''' Nothing or empty name is returned as is, with no quoting characters added.
    ''' </summary>
    Private Function QuotedDatabaseName() As String
        Dim DBName As String = m_DatabaseNameComplete
        If String.IsNullOrEmpty(DBName) Then Return DBName
        If m_Provider = DBProviderTypes.mySQL Then
            Return "`" & DBName.Replace("`", "``") & "`"
        End If
        Return "[" & DBName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Starts database creation. It records the attempt time, builds a connection string that
    ''' reaches the server without selecting the target database, prepares the connection and
    ''' command, opens the connection and passes control to CreateOpenComplete. Failures while
    ''' building the objects end the method early with ErrorCreatingDB and an alarm. Failures during
    ''' the open go to CreateOpenCompleteError.
    ''' </summary>
    Private Sub CreateDB()

        Try

            ' Stamped before any other work, so the attempt time is recorded even when the method
            ' fails.
            m_LastTimeCreatingDB = Date.UtcNow
            ' AllOk becomes True only for the four providers listed. Any other provider value
            ' skips all work and leaves the state untouched.
            Dim AllOk = False
            Select Case m_Provider
                Case DBProviderTypes.mySQL : AllOk = True
                Case DBProviderTypes.SQLServer : AllOk = True
                Case DBProviderTypes.SQLServerDesktop_MDSE : AllOk = True
                Case DBProviderTypes.Oracle : AllOk = True
            End Select

            If AllOk Then
                Dim CreateCommandText As String

                ' This text is used only by the SQL Server command. CreateOpenComplete builds the
                ' same statement again for MySQL.
                CreateCommandText = "CREATE DATABASE "
                CreateCommandText &= QuotedDatabaseName()

                Dim CreateConnectionString As String

                If m_Provider = DBProviderTypes.mySQL Then

                    ' The MySQL connection selects the built-in mysql database because the target
                    ' database may not exist yet. Single quotes in the user name and password are
                    ' doubled inside their quoted values, so ab'c becomes 'ab''c'.
                    CreateConnectionString = "server='" & m_ServerName & "';"
                    If m_UserName <> "" Then
                        CreateConnectionString &= " user id='" + m_UserName.Replace("'", "''") + "';"
                    End If
                    If m_Password <> "" Then
                        CreateConnectionString &= " password='" + m_Password.Replace("'", "''") + "';"
                    End If
                    ' A port equal to Nothing, which is zero for a numeric value, adds no port
                    ' key, and the driver's default port applies.
                    If SetPortNumber <> Nothing Then
                        CreateConnectionString &= " port=" & SetPortNumber.ToString & ";"
                    End If
                    CreateConnectionString &= " database=mysql;"
                    ' With pooling off, closing this one-off creation connection ends its server
                    ' session instead of returning it to a pool.
                    CreateConnectionString &= " pooling=false;"

                    ' A mode other than the three listed adds no SslMode key, so the driver
                    ' default applies.
                    Select Case SetMySQLSSLMode
                        Case ClassOASProperties.MySQLSSLModes.None : CreateConnectionString &= " SslMode=Disabled;"
                        Case ClassOASProperties.MySQLSSLModes.Preferred : CreateConnectionString &= " SslMode=Preferred;"
                        Case ClassOASProperties.MySQLSSLModes.Required : CreateConnectionString &= " SslMode=Required;"
                    End Select


                ElseIf ((m_Provider = DBProviderTypes.SQLServer) Or (m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                    ' The check is a plain, case-sensitive substring test on the main connection
                    ' string. Only the exact text Integrated Security=True selects Windows
                    ' authentication here.
                    If m_ConnectionString.Contains("Integrated Security=True") Then
                        ' The port is appended after a comma only when it is set and differs from
                        ' 1433, the default SQL Server port. For example, port 1450 gives
                        ' Server=host,1450, while 1433 gives just Server=host.
                        If SetPortNumber <> Nothing AndAlso SetPortNumber <> 1433 Then
                            ' DataBase= is left empty, so the login does not depend on the target
                            ' database existing.
                            CreateConnectionString = "Server=" + m_ServerName & "," & SetPortNumber.ToString & ";DataBase=;Integrated Security=SSPI;"
                        Else
                            CreateConnectionString = "Server=" + m_ServerName + ";DataBase=;Integrated Security=SSPI;"
                        End If
                    Else
                        If SetPortNumber <> Nothing AndAlso SetPortNumber <> 1433 Then
                            CreateConnectionString = "Server=" + m_ServerName & "," & SetPortNumber.ToString & ";DataBase=;Integrated Security=False;User ID=" & m_DBUserName & ";Password=" & m_DBPassword & ";"
                        Else
                            CreateConnectionString = "Server=" + m_ServerName + ";DataBase=;Integrated Security=False;User ID=" & m_DBUserName & ";Password=" & m_DBPassword & ";"
                        End If
                    End If
                    ' Encryption is always requested for SQL Server. TrustServerCertificate is
                    ' added only when SetTrustServerCertificate is set, which lets the connection
                    ' accept a server certificate that fails validation.
                    CreateConnectionString &= "Encrypt=true;"
                    If SetTrustServerCertificate Then
                        CreateConnectionString &= "TrustServerCertificate=true;"
                    End If
                Else
                    ' This branch covers the remaining listed provider. It uses Windows
                    ' authentication with the same port rule and adds no encryption keys.
                    If SetPortNumber <> Nothing AndAlso SetPortNumber <> 1433 Then
                        CreateConnectionString = "Server=" + m_ServerName & "," & SetPortNumber.ToString & ";DataBase=;Integrated Security=SSPI"
                    Else
                        CreateConnectionString = "Server=" + m_ServerName + ";DataBase=;Integrated Security=SSPI"
                    End If
                End If

                Try

                    ' A new MySQL connection object is created on each call, while the SQL Server
                    ' connection and command are kept in fields and reused across calls.
                    If m_Provider = DBProviderTypes.mySQL Then
                        m_CreatemySQLConnection = New MySqlConnection(CreateConnectionString)
                    Else

                        If m_CreateConnection Is Nothing Then
                            m_CreateConnection = New SqlConnection(CreateConnectionString)
                        Else
                            ' The old connection is closed before its ConnectionString is
                            ' replaced, because SqlConnection allows that property to change only
                            ' while closed.
                            Try
                                m_CreateConnection.Close()
                            Catch ex As Exception
                            End Try
                            m_CreateConnection.ConnectionString = CreateConnectionString
                        End If
                        ' A reused command gets both the new text and the current connection, so
                        ' it never stays pointed at an earlier connection object.
                        If m_Create_cmd Is Nothing Then
                            m_Create_cmd = New SqlCommand(CreateCommandText, m_CreateConnection)
                        Else
                            m_Create_cmd.CommandText = CreateCommandText
                            m_Create_cmd.Connection = m_CreateConnection
                        End If
                    End If

                Catch ex As Exception
                    ' This handler covers failures while building the connection objects, for
                    ' example a connection string the driver rejects. It sets ErrorCreatingDB,
                    ' raises an alarm, closes the main connections and exits, so no open is tried.
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: CreateDB: Error Creating Database: Logging Group: " & m_Name & " Exception: " & ex.Message)
                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingDB
                    m_LastCompleteState = m_ConnectionState
                    ' Unlike OpenComplete_2Error, this error time is now, not moved into the past.
                    m_LastTimeOpenedDBWithError = Date.UtcNow

                    Dim AlarmToProcess As ClassAlarmToProcess
                    If ModuleCommon.TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(
                           m_Name & "_AlarmLogDB",
                           "System", "System", 0,
                           m_Name & " DB Alarm Logging Error Creating DB", True, 0, Date.UtcNow, 0, False, False
                        )
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(
                           m_Name & "_AlarmLogDB",
                           "System", "System", 0,
                           m_Name & " DB Alarm Logging Error Creating DB", True, 0, Date.Now, 0, False, False
                        )
                    End If

                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                    m_LastAlarmState = True

                    If m_mySQLConn IsNot Nothing Then
                        Try
                            m_mySQLConn.Close()
                        Catch ex1 As Exception
                        End Try
                    End If
                    Try
                        If m_sqlConnection IsNot Nothing Then m_sqlConnection.Close()
                    Catch ex2 As Exception
                    End Try
                    Try
                        If m_OraConn IsNot Nothing Then m_OraConn.Close()
                    Catch ex2 As Exception
                    End Try
                    Exit Sub
                End Try

                Try
                    Try
                        If m_Provider = DBProviderTypes.mySQL Then
                            ' The server connection is opened first. Only when that succeeds does
                            ' CreateOpenComplete run the CREATE statement over it.
                            m_CreatemySQLConnection.Open()
                        Else
                            m_CreateConnection.Open()
                        End If
                        CreateOpenComplete()
                    Catch ex As Exception
                        ' When the inner exception is an AggregateException, each of its inner
                        ' messages is appended. For example, outer message X with inner messages A
                        ' and B gives X, a line Inner Exceptions:, then A and B on their own
                        ' lines. Errors while building the text are ignored, so the original
                        ' message still reaches CreateOpenCompleteError.
                        Dim StrA As String = ex.Message
                        Try
                            If ((ex.InnerException IsNot Nothing) AndAlso (ex.InnerException.GetType Is GetType(System.AggregateException))) Then
                                Dim AggE As AggregateException = ex.InnerException
                                If AggE.InnerExceptions.Count > 0 Then
                                    StrA &= vbCrLf & "Inner Exceptions:" & vbCrLf
                                    For Each E As Exception In AggE.InnerExceptions
                                        StrA &= E.Message & vbCrLf
                                    Next
                                End If
                            End If
                        Catch ex1 As Exception
                        End Try
                        CreateOpenCompleteError(StrA)
                    End Try
                Catch ex As Exception
                    Dim AlarmToProcess As ClassAlarmToProcess
                    Try
                        ' Setting m_CreateConnection to Nothing means the next CreateDB call
                        ' builds a new SqlConnection instead of reusing this one.
                        If m_CreateConnection IsNot Nothing Then
                            m_CreateConnection.Close()
                            m_CreateConnection = Nothing
                        End If
                        If m_Create_cmd IsNot Nothing Then m_Create_cmd.Cancel()
                    Catch ex1 As Exception
                    End Try
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: CreateDB: Error Creating Database: Logging Group: " & m_Name & " Exception: " & ex.Message)
                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingDB
                    m_LastCompleteState = m_ConnectionState
                    m_LastTimeOpenedDBWithError = Date.UtcNow

                    If ModuleCommon.TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(
                           m_Name & "_AlarmLogDB",
                           "System", "System", 0,
                           m_Name & " DB Alarm Logging Error Creating DB", True, 0, Date.UtcNow, 0, False, False
                        )
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(
                           m_Name & "_AlarmLogDB",
                           "System", "System", 0,
                           m_Name & " DB Alarm Logging Error Creating DB", True, 0, Date.Now, 0, False, False
                        )
                    End If

                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                    m_LastAlarmState = True

                    Try
                        If m_sqlConnection IsNot Nothing Then m_sqlConnection.Close()
                    Catch ex2 As Exception
                    End Try
                    Try
                        If m_OraConn IsNot Nothing Then m_OraConn.Close()
                    Catch ex2 As Exception
                    End Try
                End Try
            End If

        Catch ex As Exception

            ' Failures that reach this Catch are only logged. State and alarms are left as they
            ' were.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: CreateDB: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Runs the CREATE DATABASE statement over the open server connection, then opens the main
    ''' connection and finishes setup through OpenComplete_2. A failed CREATE goes to
    ''' CreateOpenCompleteError and sets ErrorCreatingDB. A failed open of the main connection goes
    ''' to OpenComplete_2Error and sets ErrorOpeningDB, so the resulting state shows which step
    ''' failed. It expects CreateDB to have opened m_CreatemySQLConnection for MySQL, or prepared
    ''' m_Create_cmd on an open m_CreateConnection otherwise.
    ''' </summary>
    Private Sub CreateOpenComplete()

        Try
            Try
                If m_Provider = DBProviderTypes.mySQL Then
                    Dim CreateCommand As New MySqlCommand("CREATE DATABASE " & QuotedDatabaseName(), m_CreatemySQLConnection)
                    CreateCommand.ExecuteNonQuery()
                    ' The calling thread blocks for five seconds between the CREATE statement and
                    ' opening the main connection.
                    Thread.Sleep(5000)
                    Try
                        m_mySQLConn.Open()
                        OpenComplete_2()
                    Catch ex As Exception
                        ' Builds the message the same way as CreateDB's open handler, with
                        ' AggregateException inner messages appended on separate lines.
                        Dim StrA As String = ex.Message
                        Try
                            If ((ex.InnerException IsNot Nothing) AndAlso (ex.InnerException.GetType Is GetType(System.AggregateException))) Then
                                Dim AggE As AggregateException = ex.InnerException
                                If AggE.InnerExceptions.Count > 0 Then
                                    StrA &= vbCrLf & "Inner Exceptions:" & vbCrLf
                                    For Each E As Exception In AggE.InnerExceptions
                                        StrA &= E.Message & vbCrLf
                                    Next
                                End If
                            End If
                        Catch ex1 As Exception
                        End Try
                        OpenComplete_2Error(StrA)
                    End Try
                Else
                    ' Uses the command prepared in CreateDB, which is already bound to the
                    ' m_CreateConnection opened there.
                    m_Create_cmd.ExecuteNonQuery()
                    Thread.Sleep(5000)
                    Try
                        m_sqlConnection.Open()
                        OpenComplete_2()
                    Catch ex As Exception
                        Dim StrA As String = ex.Message
                        Try
                            If ((ex.InnerException IsNot Nothing) AndAlso (ex.InnerException.GetType Is GetType(System.AggregateException))) Then
                                Dim AggE As AggregateException = ex.InnerException
                                If AggE.InnerExceptions.Count > 0 Then
                                    StrA &= vbCrLf & "Inner Exceptions:" & vbCrLf
                                    For Each E As Exception In AggE.InnerExceptions
                                        StrA &= E.Message & vbCrLf
                                    Next
                                End If
                            End If
                        Catch ex1 As Exception
                        End Try
                        OpenComplete_2Error(StrA)
                    End Try

                End If
            Catch ex As Exception
                CreateOpenCompleteError(ex.Message)
            End Try

            ' The creation connections are closed after both success and failure, because they
            ' serve only the CREATE statement. Close errors are ignored.
            If m_CreatemySQLConnection IsNot Nothing Then
                Try : m_CreatemySQLConnection.Close() : Catch : End Try
            End If

            If m_CreateConnection IsNot Nothing Then
                Try : m_CreateConnection.Close() : Catch : End Try
            End If

        Catch ex As Exception

            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: CreateOpenComplete: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Cancels the creation command, closes every connection this class holds (creation and main,
    ''' all providers), then records ErrorCreatingDB with the current time and queues the Error
    ''' Creating DB alarm. Closing comes before logging and state changes, so the connections are
    ''' released even if a later step throws.
    ''' </summary>
    Private Sub CreateOpenCompleteError(ErrorMessage As String)
        Try
            Try
                If m_Create_cmd IsNot Nothing Then m_Create_cmd.Cancel()
            Catch ex As Exception
            End Try
            Try
                If m_CreateConnection IsNot Nothing Then m_CreateConnection.Close()
            Catch ex As Exception
            End Try
            Try
                If m_sqlConnection IsNot Nothing Then m_sqlConnection.Close()
            Catch ex As Exception
            End Try
            Try
                If m_OraConn IsNot Nothing Then m_OraConn.Close()
            Catch ex As Exception
            End Try
            If m_CreatemySQLConnection IsNot Nothing Then
                Try : m_CreatemySQLConnection.Close() : Catch : End Try
            End If
            If m_mySQLConn IsNot Nothing Then
                Try : m_mySQLConn.Close() : Catch : End Try
            End If
            ' The log text names CreateOpenComplete, because this handler serves both that method
            ' and CreateDB's open step.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: CreateOpenComplete: Error Creating Database: Logging Group: " & m_Name & " Exception: " & ErrorMessage)
            m_ConnectionState = ConnectionStateTypes.ErrorCreatingDB
            m_LastCompleteState = m_ConnectionState
            m_LastTimeOpenedDBWithError = Date.UtcNow

            Dim AlarmToProcess As ClassAlarmToProcess
            ' As in the other handlers, the alarm timestamp is UTC or local time according to
            ' TimeStampIsUTC.
            If ModuleCommon.TimeStampIsUTC Then
                AlarmToProcess = New ClassAlarmToProcess(
                   m_Name & "_AlarmLogDB",
                   "System", "System", 0,
                   m_Name & " DB Alarm Logging Error Creating DB", True, 0, Date.UtcNow, 0, False, False
                )
            Else
                AlarmToProcess = New ClassAlarmToProcess(
                   m_Name & "_AlarmLogDB",
                   "System", "System", 0,
                   m_Name & " DB Alarm Logging Error Creating DB", True, 0, Date.Now, 0, False, False
                )
            End If

            SyncLock OASAlarms.AlarmsToProcessQueue
                OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmToProcess)
            End SyncLock
            ' Marks the alarm as raised, the same as the open-error path does.
            m_LastAlarmState = True

        Catch ex As Exception
            OASLogs.LogError("ClassAlarmDBConn: CreateOpenCompleteError: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
