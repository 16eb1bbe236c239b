' Creates the logging group's database on its server, then hands on to opening the group's own
' data connection. CreateDB builds a server-level connection string (the mysql system database for
' MySQL, an empty DataBase= otherwise) and prepares the create connection and, for SqlClient, the
' CREATE DATABASE command, then opens it; a successful open calls CreateOpenComplete and a failed
' one CreateOpenCompleteError. CreateOpenComplete runs the create statement, opens the group
' connection and calls OpenComplete_2 or OpenComplete_2Error, then closes the create connections.
' CreateOpenCompleteError and CreateDB's two inner handlers each log, may write 4 to the error
' tag, set state ErrorCreatingDB, remove the group's entry from the shared
' DatabaseConnectionsHastable under its lock and queue an alarm on the locked
' AlarmsToProcessQueue. Each m_SystemErrorCreateN flag is set when its error is logged, then
' cleared with one recovery entry the next time that step succeeds.
Imports System.Threading

Partial Friend Class ClassDBConn


#Region "CreateDB"

    ''' <summary>
    ''' Reads all of its input from the group's fields and reports its outcome through state fields,
    ''' logs and alarms rather than a return value; the outer Catch logs an escaping exception under
    ''' code 8 and sets m_SystemErrorCreate8.
    ''' </summary>
    Private Sub CreateDB()
        Try

            If FlagForClosing = True Then
                Return
            End If

            ' Stamped before the provider is checked, so it is updated even when no creation is
            ' attempted.
            m_LastTimeCreatingDB = Date.UtcNow

            'Try to Create database using SQLCreateDatabase

            OASLogs.LogSystemError(0, False, "DataLog", SetName, "Create - 001", 1, "Trying to Create Database " & m_DatabaseNameComplete, True, False, "")

            Dim ProcessCreate As Boolean = False

            ' Only MySQL, SQL Server, SQLServerDesktop_MDSE and Oracle set ProcessCreate; for any
            ' other provider the method skips straight to the code-8 recovery check at the end.
            Select Case m_Provider
                Case DBProviderTypes.mySQL
                    ProcessCreate = True
                Case DBProviderTypes.SQLServer
                    ProcessCreate = True
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    ProcessCreate = True
                Case DBProviderTypes.Oracle
                    ProcessCreate = True
            End Select

            If ProcessCreate = True Then
                ' Used only by the SqlClient command below; the MySQL path issues its own CREATE
                ' DATABASE IF NOT EXISTS in CreateOpenComplete. The name is inserted as is, with
                ' no quoting, so it must already be a valid identifier for the server.
                Dim str_CreateDB As String = "CREATE DATABASE " & m_DatabaseNameComplete

                Dim str_MainConnString As String

                If m_Provider = DBProviderTypes.mySQL Then

                    ' MySQL values are wrapped in single quotes, and user id and password have
                    ' each ' doubled so it stays inside the quoted value: a password ab'c becomes
                    ' password='ab''c'. The server name is added without that doubling.
                    str_MainConnString = "server='" & m_ServerName & "';"
                    If m_UserName <> "" Then
                        str_MainConnString &= " user id='" & m_UserName.Replace("'", "''") & "';"
                    End If
                    If m_Password <> "" Then
                        str_MainConnString &= " password='" & m_Password.Replace("'", "''") & "';"
                    End If
                    ' A port equal to Nothing (the type's default) adds no port key, leaving the
                    ' connector's default port.
                    If SetPortNumber <> Nothing Then
                        str_MainConnString &= " port=" & SetPortNumber.ToString & ";"
                    End If
                    str_MainConnString &= " database=mysql;"
                    ' pooling=false gives this one-off create connection its own physical
                    ' connection instead of one from the pool. The SslMode key added next follows
                    ' SetMySQLSSLMode for None, Preferred and Required; any other value adds no
                    ' SslMode key.
                    str_MainConnString &= " pooling=false;"
                    'Returning "database=mysql;" fixes -> [#23303] Reconnect to Different Databases fails if one of the databases is defined without preceeding Use statement.
                    'THis is needed to ensure the Create database connection is always to the mysql database.

                    If SetMySQLSSLMode = ClassOASProperties.MySQLSSLModes.None Then
                        str_MainConnString &= " SslMode=Disabled;"
                    ElseIf SetMySQLSSLMode = ClassOASProperties.MySQLSSLModes.Preferred Then
                        str_MainConnString &= " SslMode=Preferred;"
                    ElseIf SetMySQLSSLMode = ClassOASProperties.MySQLSSLModes.Required Then
                        str_MainConnString &= " SslMode=Required;"
                    End If

                Else
                    ' SQL Server and SQLServerDesktop_MDSE share this branch; the string names no
                    ' database (DataBase=), so the connection opens on the login's default
                    ' database, where CREATE DATABASE can run.
                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then

                        ' The check is an exact, case-sensitive substring match on the group's own
                        ' connection string; any other spelling of the setting takes the SQL-login
                        ' branch with m_DBUserName and m_DBPassword.
                        If m_ConnectionString.Contains("Integrated Security=True") Then
                            ' The port is appended in SqlClient's comma form only when it is set
                            ' and not 1433, the SQL Server default: server db1 with port 1500
                            ' gives Server=db1,1500;, while port 1433 gives Server=db1;.
                            If SetPortNumber <> Nothing AndAlso SetPortNumber <> 1433 Then
                                str_MainConnString = "Server=" & m_ServerName & "," & SetPortNumber.ToString & ";DataBase=;Integrated Security=SSPI;"
                            Else
                                str_MainConnString = "Server=" & m_ServerName & ";DataBase=;Integrated Security=SSPI;"
                            End If
                        Else
                            If SetPortNumber <> Nothing AndAlso SetPortNumber <> 1433 Then
                                ' Uses m_DBUserName and m_DBPassword, not the m_UserName and
                                ' m_Password used for MySQL, and inserts them without quoting.
                                str_MainConnString = "Server=" & m_ServerName & "," & SetPortNumber.ToString & ";DataBase=;Integrated Security=False;User ID=" & m_DBUserName & ";Password=" & m_DBPassword & ";"
                            Else
                                str_MainConnString = "Server=" & m_ServerName & ";DataBase=;Integrated Security=False;User ID=" & m_DBUserName & ";Password=" & m_DBPassword & ";"
                            End If
                        End If

                        ' Encryption is always requested for these two providers;
                        ' TrustServerCertificate is added only when SetTrustServerCertificate is
                        ' True, so otherwise the server certificate must validate.
                        str_MainConnString &= "Encrypt=true;"
                        If SetTrustServerCertificate Then
                            str_MainConnString &= "TrustServerCertificate=true;"
                        End If

                    Else

                        ' Among the providers that set ProcessCreate, only Oracle reaches here; it
                        ' gets the same SqlClient-form string with Windows authentication, and the
                        ' SqlConnection below is built from it.
                        If SetPortNumber <> Nothing AndAlso SetPortNumber <> 1433 Then
                            str_MainConnString = "Server=" & m_ServerName & "," & SetPortNumber.ToString & ";DataBase=;Integrated Security=SSPI;"
                        Else
                            str_MainConnString = "Server=" & m_ServerName & ";DataBase=;Integrated Security=SSPI;"
                        End If

                    End If
                End If

                Try

                    ' A new MySQL create connection is built on each call; if a connection string
                    ' is rejected here, the Catch below handles it before any Open is attempted.
                    If m_Provider = DBProviderTypes.mySQL Then
                        m_CreatemySQLConnection = New MySqlConnector.MySqlConnection(str_MainConnString)
                    Else
                        ' The SqlClient connection and command are kept between calls. An existing
                        ' connection is closed first because SqlConnection accepts a new
                        ' ConnectionString only while closed; the close error is ignored so the
                        ' reassignment still runs.
                        If m_sqlCreateConnection Is Nothing Then
                            m_sqlCreateConnection = New Microsoft.Data.SqlClient.SqlConnection(str_MainConnString)
                        Else
                            Try
                                If m_sqlCreateConnection IsNot Nothing Then
                                    m_sqlCreateConnection.Close()
                                End If
                            Catch ex As Exception
                            End Try
                            m_sqlCreateConnection.ConnectionString = str_MainConnString
                        End If
                        ' The command is reused with this call's text and connection, so
                        ' CreateOpenComplete can execute m_SQLCreate_cmd without rebuilding it.
                        If m_sqlCreate_Cmd Is Nothing Then
                            m_sqlCreate_cmd = New Microsoft.Data.SqlClient.SqlCommand(str_CreateDB, m_SQLCreateConnection)
                        Else
                            m_sqlCreate_Cmd.CommandText = str_CreateDB
                            m_sqlCreate_Cmd.Connection = m_SQLCreateConnection
                        End If
                    End If

                    ' Flag 6 is set only by the Catch below, so one code-6 entry is written the
                    ' first time setup succeeds after a failure, and none on later successes.
                    If m_SystemErrorCreate6 = True Then
                        m_SystemErrorCreate6 = False
                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 006", 6, "ClassDBConn: CreateDB: Creating Database: Logging Group: " & m_Name, False, False, "")
                    End If
                Catch ex As Exception
                    ' Tag value 4 is written only when tag-based errors are enabled, a tag name is
                    ' set and m_ConfirmWithSuccessWhenWrittenToBuffer is False; the custom log
                    ' line follows only if data-log transactions are logged for all groups (empty
                    ' group name) or for this one.
                    If (m_UseTagValueForErrors = True) And (m_TagForErrors <> "") And (m_ConfirmWithSuccessWhenWrittenToBuffer = False) Then
                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 4)
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                OASLogs.LogCustomString(m_Name, "****** Error Tag set to 4")
                            End If
                        End If

                    End If

                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateDB - 006", 6, "ClassDBConn: CreateDB: Error Creating Database: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New Diagnostics.StackFrame(0, True))

                    m_SystemErrorCreate6 = True
                    m_NeedsClearDBSystemErrors = True
                    ' Both the current and last-complete state record the create failure, and
                    ' m_LastTimeOpenedDBWithError is stamped in UTC regardless of TimeStampIsUTC.
                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingDB
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingDB

                    m_LastTimeOpenedDBWithError = Date.UtcNow

                    Dim Alarm As ClassAlarmToProcess
                    ' The alarm is keyed by the group name plus _DataLogDB; only its timestamp
                    ' depends on TimeStampIsUTC, UTC or local time. It is enqueued under a lock on
                    ' the queue object.
                    If TimeStampIsUTC = True Then
                        Alarm = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating DB", True, 0.0, Date.UtcNow, 0, False, False)
                    Else
                        Alarm = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating DB", True, 0.0, Date.Now, 0, False, False)
                    End If

                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(Alarm)
                    End SyncLock

                    ' Records that this group has raised its DB alarm.
                    m_LastAlarmState = True

                    ' The group's own MySQL connection is closed whatever the provider, but the
                    ' field keeps the object.
                    If m_mySQLConn IsNot Nothing Then
                        Try
                            m_mySQLConn.Close()
                        Catch ex2 As Exception

                        End Try
                    End If

                    ' Under the lock on the shared table, the group's entry is removed for every
                    ' provider; only for SQL Server and SQLServerDesktop_MDSE is it first cast to
                    ' ClassSQLDatabaseConnection and its SQLCn closed, with close errors ignored.
                    ' An absent key leaves the table unchanged.
                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                            Dim DBConnObj As ClassSQLDatabaseConnection
                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then 'We only need to do this for SQL
                                DBConnObj = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)

                                Try
                                    If DBConnObj.SQLCn IsNot Nothing Then
                                        DBConnObj.SQLCn.Close()
                                    End If
                                Catch ex2 As Exception

                                End Try
                            End If
                            m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                        End If
                    End SyncLock

                    ' Leaves before the open step and the code-8 recovery check, so a failed setup
                    ' does not reach CreateOpenComplete.
                    Exit Sub
                End Try

                ' Each Open sits in its own Try, so an open failure goes to
                ' CreateOpenCompleteError and this block continues to the code-7 check; the outer
                ' Catch handles exceptions that escape those calls.
                Try

                    If m_Provider = DBProviderTypes.mySQL Then
                        Try
                            ' On success CreateOpenComplete runs the create statement on this
                            ' connection, and it is closed there afterwards.
                            m_CreatemySQLConnection.Open()
                            CreateOpenComplete()
                        Catch ex2 As Exception
                            CreateOpenCompleteError(ex2.Message)
                        End Try
                    Else
                        Try

                            m_SQLCreateConnection.Open()
                            CreateOpenComplete()

                        Catch ex2 As Exception
                            CreateOpenCompleteError(ex2.Message)

                        End Try
                    End If

                    ' Flag 7 is cleared whenever the open step returns, including after
                    ' CreateOpenCompleteError has handled an open failure.
                    If m_SystemErrorCreate7 = True Then
                        m_SystemErrorCreate7 = False
                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 007", 7, "ClassDBConn: CreateDB: Creating Database: Logging Group: " & m_Name, False, False, "")
                    End If


                Catch ex As Exception

                    ' Unlike the setup Catch, this one cancels the SqlClient command, closes and
                    ' clears the SqlClient create connection, and leaves the MySQL connections
                    ' open; the remaining steps repeat the setup handler with code 7.
                    Try
                        If m_SQLCreateConnection IsNot Nothing Then
                            m_SQLCreateConnection.Close()
                            m_SQLCreateConnection = Nothing
                        End If
                        If m_SQLCreate_cmd IsNot Nothing Then
                            m_SQLCreate_cmd.Cancel()
                        End If

                    Catch ex2 As Exception

                    End Try

                    If (m_UseTagValueForErrors = True) And (m_TagForErrors <> "") And (m_ConfirmWithSuccessWhenWrittenToBuffer = False) Then
                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 4)
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                OASLogs.LogCustomString(m_Name, "****** Error Tag set to 4")
                            End If
                        End If
                    End If

                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateDB - 007", 7, "ClassDBConn: CreateDB: Error Creating Database: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New Diagnostics.StackFrame(0, True))
                    m_SystemErrorCreate7 = True
                    m_NeedsClearDBSystemErrors = True
                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingDB
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingDB

                    m_LastTimeOpenedDBWithError = Date.UtcNow

                    Dim Alarm As ClassAlarmToProcess
                    If TimeStampIsUTC = True Then
                        Alarm = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating DB", True, 0.0, Date.UtcNow, 0, False, False)
                    Else
                        Alarm = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating DB", True, 0.0, Date.Now, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(Alarm)
                    End SyncLock

                    m_LastAlarmState = True

                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                            Dim DBConnObj As ClassSQLDatabaseConnection
                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then 'We only need to do this for SQL
                                DBConnObj = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)

                                Try
                                    If DBConnObj.SQLCn IsNot Nothing Then
                                        DBConnObj.SQLCn.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                            End If
                            m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                        End If
                    End SyncLock

                End Try

            End If

            ' Reached when ProcessCreate is False or the create path finished without Exit Sub;
            ' writes the code-8 recovery entry once after an earlier main exception.
            If m_SystemErrorCreate8 = True Then
                m_SystemErrorCreate8 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 008", 8, "ClassDBConn: CreateDB: Main OK", False, False, "")
            End If


        Catch ex As Exception

            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateDB - 008", 8, "ClassDBConn: CreateDB: Main Exception: " & ex.Message, False, False, "", New Diagnostics.StackFrame(0, True))
            m_SystemErrorCreate8 = True
            m_NeedsClearDBSystemErrors = True
        End Try
    End Sub

    ''' <summary>
    ''' Called by CreateDB only after the create connection has opened. For MySQL it creates the
    ''' database if absent and opens m_mySQLConn; for the SqlClient providers it executes the
    ''' prepared command, then opens or reuses the shared connection entry. It ends by closing and
    ''' clearing both create connections, except on the ErrorOpeningDB exit below, which closes only
    ''' the SqlClient one.
    ''' </summary>
    Private Sub CreateOpenComplete()
        Try
            If FlagForClosing = True Then
                Return
            End If


            Try

                If m_Provider = DBProviderTypes.mySQL Then
                    ' IF NOT EXISTS turns an existing database into a no-op, so MySQL does not
                    ' fail when the database is already there. The command runs on the create
                    ' connection, which is attached to the mysql database.
                    Dim m_DBCmd As New MySqlConnector.MySqlCommand("CREATE DATABASE IF NOT EXISTS " & m_DatabaseNameComplete, m_CreatemySQLConnection)
                    m_DBCmd.ExecuteNonQuery()

                    Try
                        ' Opening the group's own connection is the hand-off: success goes to
                        ' OpenComplete_2 and failure to OpenComplete_2Error, so this open does not
                        ' use the code-9 error path.
                        m_mySQLConn.Open()
                        OpenComplete_2()
                    Catch ex As Exception

                        OpenComplete_2Error(ex.Message)

                    End Try

                Else
                    ' Runs the plain CREATE DATABASE prepared by CreateDB; a server error, such as
                    ' an existing database, throws and is routed to CreateOpenCompleteError by the
                    ' Catch below.
                    m_SQLCreate_cmd.ExecuteNonQuery()

                    ' The thread blocks for 5000 ms before the lock on the shared table is taken.
                    Thread.Sleep(5000) 'To Allow time for the DB to be created

                    ' If the table has no entry for m_DBConnectionNumber, or the provider is
                    ' Oracle, nothing is opened here and OpenComplete_2 is not called; the method
                    ' goes on to close the create connections.
                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                            If (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                Dim DBConnObj As ClassSQLDatabaseConnection
                                DBConnObj = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                ' The entry is shared per connection number and keeps a value per
                                ' instance GUID; this instance's value is set to False only if the
                                ' GUID is already present.
                                If DBConnObj.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                    DBConnObj.DBConnNames(m_InstanceGUID) = False
                                End If

                                ' Only a Closed or PendingConnection entry is opened by this
                                ' instance, and an Open entry is reused as it is. Any other state
                                ' marks this group ErrorOpeningDB and exits without a log entry,
                                ' an alarm or removing the entry. The create connection is closed
                                ' before that exit.
                                If DBConnObj.State = ConnectionStates.Closed Or DBConnObj.State = ConnectionStates.PendingConnection Then

                                    ' The entry is marked PendingConnection under this instance's
                                    ' GUID before SQLCn.Open, and the open runs while the table
                                    ' lock is held, so other code locking the table waits for it.
                                    DBConnObj.SetState(ConnectionStates.PendingConnection, m_InstanceGUID)
                                    Try
                                        DBConnObj.SQLCn.Open()
                                        OpenComplete_2()
                                    Catch ex As Exception
                                        OpenComplete_2Error(ex.Message)
                                    End Try
                                Else
                                    If DBConnObj.State = ConnectionStates.Open Then
                                        OpenComplete_2()
                                    Else
                                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                                        m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB
                                        m_LastTimeOpenedDBWithError = Date.UtcNow
                                        If m_SQLCreateConnection IsNot Nothing Then
                                            Try
                                                m_SQLCreateConnection.Close()
                                                m_SQLCreateConnection = Nothing
                                            Catch ex2 As Exception

                                            End Try
                                        End If
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End SyncLock

                End If

                ' Flag 9 is set by CreateOpenCompleteError, so this writes one recovery entry
                ' after a create that succeeds following a failed one.
                If m_SystemErrorCreate9 = True Then
                    m_SystemErrorCreate9 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 009", 9, "ClassDBConn: CreateOpenComplete: Creating Database: Logging Group: " & m_Name, False, False, "")
                End If
            Catch ex As Exception
                ' Exceptions from executing the create statement or the MySQL create command end
                ' here, not in the outer Catch, and processing continues to close the create
                ' connections.
                CreateOpenCompleteError(ex.Message)
            End Try

            ' The create connections are closed and cleared after both success and handled
            ' failure; a failed Close leaves the field set.
            If m_CreatemySQLConnection IsNot Nothing Then
                Try
                    m_CreatemySQLConnection.Close()
                    m_CreatemySQLConnection = Nothing
                Catch ex2 As Exception

                End Try
            End If

            If m_SQLCreateConnection IsNot Nothing Then
                Try
                    m_SQLCreateConnection.Close()
                    m_SQLCreateConnection = Nothing
                Catch ex2 As Exception

                End Try
            End If

            ' Flag 10 is set by this method's outer Catch and by the outer Catch of
            ' CreateOpenCompleteError.
            If m_SystemErrorCreate10 = True Then
                m_SystemErrorCreate10 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 010", 10, "ClassDBConn: CreateOpenComplete: Main OK", False, False, "")
            End If

        Catch ex As Exception

            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateDB - 010", 10, "ClassDBConn: CreateOpenComplete: Main Exception: " & ex.Message, False, False, "", New Diagnostics.StackFrame(0, True))
            m_SystemErrorCreate10 = True
            m_NeedsClearDBSystemErrors = True
        End Try
    End Sub

    ''' <summary>
    ''' Shared failure handler for CreateDB's open step and CreateOpenComplete's create step, given
    ''' only the exception message. It releases all create resources and closes m_mySQLConn without
    ''' clearing it. It then logs with code 9, sets state ErrorCreatingDB, removes the shared table
    ''' entry and queues the same alarm as CreateDB's handlers; its own exceptions are logged under
    ''' code 10.
    ''' </summary>
    Private Sub CreateOpenCompleteError(ErrorMessage As String)
        Try
            ' Each release step has its own Try, so a failed Cancel or Close does not skip the
            ' rest.
            Try
                If m_SQLCreate_cmd IsNot Nothing Then
                    m_SQLCreate_cmd.Cancel()
                End If
            Catch ex2 As Exception

            End Try
            Try
                If m_SQLCreateConnection IsNot Nothing Then
                    m_SQLCreateConnection.Close()
                    m_SQLCreateConnection = Nothing
                End If
            Catch ex2 As Exception

            End Try
            If m_CreatemySQLConnection IsNot Nothing Then
                Try
                    m_CreatemySQLConnection.Close()
                    m_CreatemySQLConnection = Nothing
                Catch ex2 As Exception

                End Try
            End If
            If m_mySQLConn IsNot Nothing Then
                Try
                    m_mySQLConn.Close()
                Catch ex As Exception

                End Try
            End If

            ' StackFrame(0, True) records this method's frame with file information; setting flag
            ' 9 lets the next successful CreateOpenComplete write the recovery entry.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateDB - 009", 9, "ClassDBConn: CreateOpenComplete: Error Creating Database: Logging Group: " & m_Name & " Exception: " & ErrorMessage, False, False, "", New Diagnostics.StackFrame(0, True))
            m_SystemErrorCreate9 = True
            m_NeedsClearDBSystemErrors = True

            If (m_UseTagValueForErrors = True) And (m_TagForErrors <> "") And (m_ConfirmWithSuccessWhenWrittenToBuffer = False) Then
                OASWriteTagValues.AddWriteValue(m_TagForErrors, 4)
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                        OASLogs.LogCustomString(m_Name, "****** Error Tag set to 4")
                    End If
                End If
            End If
            m_ConnectionState = ConnectionStateTypes.ErrorCreatingDB
            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingDB

            m_LastTimeOpenedDBWithError = Date.UtcNow

            ' The table entry is removed before the alarm is queued; as in CreateDB, SQLCn is
            ' closed only for SQL Server and SQLServerDesktop_MDSE.
            SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                    Dim DBConnObj As ClassSQLDatabaseConnection
                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then 'We only need to do this for SQL
                        DBConnObj = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)

                        Try
                            If DBConnObj.SQLCn IsNot Nothing Then
                                DBConnObj.SQLCn.Close()
                            End If
                        Catch ex4 As Exception

                        End Try
                    End If
                    m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                End If
            End SyncLock

            Dim Alarm As ClassAlarmToProcess
            If TimeStampIsUTC = True Then
                Alarm = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating DB", True, 0.0, Date.UtcNow, 0, False, False)
            Else
                Alarm = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating DB", True, 0.0, Date.Now, 0, False, False)
            End If

            SyncLock OASAlarms.AlarmsToProcessQueue
                OASAlarms.AlarmsToProcessQueue.Enqueue(Alarm)
            End SyncLock

            m_LastAlarmState = True

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateDB - 010", 10, "ClassDBConn: CreateOpenComplete: Main Exception: " & ex.Message, False, False, "", New Diagnostics.StackFrame(0, True))
            m_SystemErrorCreate10 = True
            m_NeedsClearDBSystemErrors = True
        End Try
    End Sub

#End Region

End Class
