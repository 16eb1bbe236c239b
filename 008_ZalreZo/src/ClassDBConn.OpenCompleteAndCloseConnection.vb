' Closes and finishes opening this logging group's database connection. MySQL uses a connection
' held by the instance itself. SQL Server and Oracle share an entry in
' m_OPCSystemsDatabase.DatabaseConnectionsHastable keyed by m_DBConnectionNumber, and each
' instance records in that entry's DBConnNames map, under m_InstanceGUID, whether it is using the
' shared connection: True after an open completes, False when it closes. CloseConnection closes
' the shared connection and removes the entry only when no instance is still marked True.
' OpenComplete and OpenComplete_2 run after an open attempt to move m_ConnectionState from Pending
' to Open, and their error handlers move it to ErrorOpeningDB. Error flags such as
' m_SystemErrorOpenConnection5 and 6 pair a logged failure with one later "OK" log under the same
' id.
Option Strict Off
Option Explicit On

Imports Microsoft.Data.SqlClient
Imports MySqlConnector
Imports Oracle.ManagedDataAccess.Client

Partial Friend Class ClassDBConn

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Sub: CheckToClose
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Sub CheckToClose()

        '''''''''''''''''''''''''''''''''''''''''''''''
        ' Is Open after Waiting...Close Connection
        If Not m_Closed Then
            ' Passing False means the runtime is not stopping, so CloseConnection may still flush
            ' values through ProcessValues before it closes anything; KillDBConn is called only
            ' after that close has run.
            CloseConnection(False)
            KillDBConn()
        End If

    End Sub
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' End Sub: CheckToClose
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Sub: CloseConnection
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Sub CloseConnection(localStoppingRuntime As Boolean)

        ' Every step sits inside this Try, and m_Closed is set after it, so even a close that
        ' throws leaves the instance marked closed and CheckToClose will not attempt it again.
        Try
            ' When the runtime is stopping, ProcessValues is called once up front with its last
            ' argument True. The later calls, which pass False, are then all skipped, because each
            ' of them requires localStoppingRuntime to be False.
            If localStoppingRuntime Then
                ProcessValues(False, Nothing, False, False, "",
                              False, "", Nothing,
                              False, False, True)

            End If

            ' MySQL path: the connection belongs to this instance only, so there is no shared
            ' bookkeeping here. A State of 0 is ConnectionState.Closed, so the flush below is
            ' considered only for a connection that is not closed.
            If Not m_mySQLConn Is Nothing Then
                If Not m_mySQLConn.State = 0 Then

                    Try
                        If m_mySQLConn.State = Data.ConnectionState.Open Then
                            ' The flush needs an Open connection, a non-stopping runtime and no
                            ' pending write. Its exceptions are swallowed so that the Close below
                            ' still runs.
                            If Not localStoppingRuntime And Not WriteIsPending Then
                                'keep this: don't change the following call
                                ProcessValues(False, Nothing, False, False, "",
                                              False, "", Nothing,
                                              False, False, False)
                            End If

                        End If
                    Catch ex As Exception
                        'do nothing
                    End Try

                End If

                ' Close is attempted for any non-Nothing connection, whatever its state, and its
                ' exceptions are ignored so that the state reset further down is still reached.
                Try
                    If Not m_mySQLConn Is Nothing Then
                        m_mySQLConn.Close()
                    End If
                Catch ex As Exception
                    'do nothing
                End Try

            End If

            ' Shared-connection bookkeeping runs only when a connection string was set. For MySQL,
            ' neither provider branch inside the lock matches, so nothing changes there.
            If Not m_ConnectionString = "" Then
                ' The lock covers reading DBConnNames, the decision to close and the Remove. Other
                ' instances sharing the same m_DBConnectionNumber take this same lock in
                ' OpenComplete, so they cannot mark themselves True between the check and the
                ' removal.
                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim tmpSQLDatabaseConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)

                            ' An instance that never registered under m_InstanceGUID skips the
                            ' flush and the reset and goes straight to the shared close check.
                            If tmpSQLDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) Then

                                ' Values are flushed on the shared connection only when this
                                ' instance is still marked as using it and SQLCn is not Closed (0)
                                ' but actually Open.
                                If CBool(tmpSQLDatabaseConnection.DBConnNames.Item(m_InstanceGUID)) Then
                                    If Not tmpSQLDatabaseConnection.SQLCn.State = 0 Then
                                        Try
                                            If tmpSQLDatabaseConnection.SQLCn.State = Data.ConnectionState.Open Then
                                                If Not localStoppingRuntime And Not WriteIsPending Then
                                                    'keep this: don't change the following call
                                                    ProcessValues(False, Nothing, False, False, "",
                                                                  False, "", Nothing,
                                                                  False, False, False)
                                                End If

                                            End If

                                        Catch ex As Exception
                                            'do nothing
                                        End Try

                                    End If
                                End If
                                ' This instance is marked as no longer using the connection before
                                ' the users are counted below, so it does not keep the shared
                                ' connection alive by counting itself.
                                tmpSQLDatabaseConnection.DBConnNames.Item(m_InstanceGUID) = False
                            End If

                            '********************************************************************************
                            ' Close DB Connections if Open or PendingConnection
                            '********************************************************************************
                            If tmpSQLDatabaseConnection.State = ConnectionStates.Open Or tmpSQLDatabaseConnection.State = ConnectionStates.PendingConnection Then

                                ' The connection closes only if no value in DBConnNames is True.
                                ' Example: {A: False, B: True} finds B, so the connection stays
                                ' open for B. {A: False} or an empty map leaves the flag True, so
                                ' the connection is closed and the entry removed.
                                Dim tmpCloseDBConnection As Boolean = True
                                For Each connName As Object In tmpSQLDatabaseConnection.DBConnNames.Values
                                    If CBool(connName) Then
                                        tmpCloseDBConnection = False
                                        Exit For
                                    End If
                                Next

                                If tmpCloseDBConnection Then
                                    '********************************************************************************


                                    Try
                                        If Not tmpSQLDatabaseConnection.SQLCn Is Nothing Then
                                            tmpSQLDatabaseConnection.SQLCn.Close()
                                        End If
                                    Catch ex As Exception
                                        'do nothing
                                    End Try

                                    ' After the removal, the ContainsKey checks in OpenComplete,
                                    ' OpenComplete_2 and OpenCompleteError find no entry for this
                                    ' m_DBConnectionNumber, so they neither set a state nor
                                    ' register a user.
                                    m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)

                                End If
                            End If

                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            ' The Oracle branch follows the same steps as the SQL Server branch,
                            ' using OracleCn: flush if registered and open, unregister this
                            ' instance, then close and remove the entry only when no user is left.
                            Dim tmpOracleDatabaseConnection As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)

                            If tmpOracleDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) Then

                                If CBool(tmpOracleDatabaseConnection.DBConnNames.Item(m_InstanceGUID)) Then
                                    If Not tmpOracleDatabaseConnection.OracleCn.State = 0 Then
                                        Try
                                            If tmpOracleDatabaseConnection.OracleCn.State = Data.ConnectionState.Open Then
                                                If Not localStoppingRuntime And Not WriteIsPending Then
                                                    'keep this: don't change the following call
                                                    ProcessValues(False, Nothing, False, False, "",
                                                                  False, "", Nothing,
                                                                  False, False, False)

                                                End If
                                            End If

                                        Catch ex As Exception
                                            'do nothing
                                        End Try
                                    End If
                                End If
                                tmpOracleDatabaseConnection.DBConnNames.Item(m_InstanceGUID) = False
                            End If


                            '********************************************************************************
                            ' Close DB Connections if Open or PendingConnection
                            '********************************************************************************
                            If tmpOracleDatabaseConnection.State = ConnectionStates.Open Or tmpOracleDatabaseConnection.State = ConnectionStates.PendingConnection Then

                                Dim tmpCloseDBConnection As Boolean = True
                                For Each connName As Object In tmpOracleDatabaseConnection.DBConnNames.Values
                                    If CBool(connName) Then
                                        tmpCloseDBConnection = False
                                        Exit For
                                    End If
                                Next

                                ' As in the SQL Server branch, the loop above leaves this True
                                ' only when every DBConnNames value is False or the map is empty.
                                If tmpCloseDBConnection Then
                                    '********************************************************************************

                                    Try
                                        If Not tmpOracleDatabaseConnection.OracleCn Is Nothing Then
                                            tmpOracleDatabaseConnection.OracleCn.Close()
                                        End If
                                    Catch ex As Exception
                                        'do nothing
                                    End Try

                                    m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)

                                End If

                            End If
                        End If
                    End If
                End SyncLock
            End If

            ' Both states are reset only when nothing above threw. An exception jumps to the
            ' Catch, which leaves the old state values in place while m_Closed still becomes True.
            m_ConnectionState = ConnectionStateTypes.Closed
            m_LastCompleteState = ConnectionStateTypes.Closed

            '******************************************************************************************
            If m_LastAlarmState Then

                ' m_LastAlarmState is set True by OpenComplete_2Error when it queues its "Error
                ' Opening DB" alarm. Here a matching "DB Logging Stopped" alarm is queued with
                ' False in the slot where that one has True, stamped in UTC or local time to match
                ' TimeStampIsUTC.
                If TimeStampIsUTC Then
                    Dim alarmToProcessA As New ClassAlarmToProcess(m_Name + "_DataLogDB", "System", "DataLog", 0, m_Name + " DB Logging Stopped",
                                                                   False, 0, System.DateTime.UtcNow, 0, False, False)
                    ' The alarm queue is shared, so enqueueing happens under its lock.
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(alarmToProcessA)
                    End SyncLock
                Else
                    Dim alarmToProcessA As New ClassAlarmToProcess(m_Name + "_DataLogDB", "System", "DataLog", 0, m_Name + " DB Logging Stopped",
                                                                   False, 0, System.DateTime.Now, 0, False, False)
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(alarmToProcessA)
                    End SyncLock
                End If

                ' Clearing the flag ensures the stopped alarm is queued once per raised error
                ' alarm, not on every close.
                m_LastAlarmState = False
            End If
            '******************************************************************************************

            ClearValues()


            ' The flag was set by an earlier failed close. The first close that gets this far logs
            ' "Main OK" under the same id "CloseConnection - 001" and clears it.
            If m_SystemErrorCloseConnection1 Then
                m_SystemErrorCloseConnection1 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CloseConnection - 001", 1,
                               "ClassDBConn: CloseConnection: Main OK", False, False, "")
            End If

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CloseConnection - 001", 1,
                "ClassDBConn: CloseConnection: Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
            ' m_NeedsClearDBSystemErrors makes a later successful OpenComplete or OpenComplete_2
            ' call ClearSystemErrorsForOpen.
            m_SystemErrorCloseConnection1 = True
            m_NeedsClearDBSystemErrors = True
        End Try

        m_Closed = True


    End Sub
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' End Sub: CloseConnection
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private Sub OpenComplete()

        ' The outer Catch only handles failures outside the inner Try, such as the early checks
        ' and the final "Main OK" log. It logs under id 6 and sets m_SystemErrorOpenConnection6,
        ' which the next clean run reports and clears.
        Try

            ' A connection that is flagged for closing is left exactly as it is, with no state
            ' change and no registration in the shared table.
            If FlagForClosing Then Exit Sub

            ' A pending reopen request is consumed here: SetToOpenAgain is raised, a still-Pending
            ' connection drops to Closed, and none of the open work below runs. The connection is
            ' therefore never marked Open or registered in DBConnNames on this pass.
            If NeedsReOpen Then
                NeedsReOpen = False
                SetToOpenAgain = True
                If m_ConnectionState = ConnectionStateTypes.Pending Then
                    If OASLogs.m_LogTransactionsDataLog Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" Or OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenComplete: Needs reopen and set to closed")
                        End If
                    End If

                    m_ConnectionState = ConnectionStateTypes.Closed
                End If


                Exit Sub
            End If



            ' Any failure in the open work below goes to OpenCompleteError along with the current
            ' stack frame. Execution then continues to the id 6 "Main OK" check after this inner
            ' Try.
            Try
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" Or OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenComplete: Completed Open")
                    End If
                End If

                ' For MySQL, the cached update command is set to Nothing on each completed open.
                ' Both session timeouts are then set to 31536000 seconds, which is 365 days, on
                ' this connection only.
                If m_Provider = DBProviderTypes.mySQL Then
                    m_mySQLUpdateCommand = Nothing

                    '' Set Interactive_Timeout to one year, to avoid disconnects
                    Dim sql As New MySqlCommand
                    sql.Connection = m_mySQLConn
                    sql.CommandType = CommandType.Text
                    sql.CommandText = "SET session wait_timeout=31536000;"
                    ' ExecuteNonQuery needs m_mySQLConn to be open. If it throws,
                    ' OpenCompleteError checks the message for "Unknown database" to decide
                    ' whether to call CreateDB.
                    sql.ExecuteNonQuery()

                    sql.CommandText = "SET session interactive_timeout=31536000;"
                    sql.ExecuteNonQuery()

                Else

                    ' For SQL Server and Oracle, the shared entry is marked Open and this instance
                    ' is registered True in DBConnNames, which CloseConnection checks before
                    ' closing. If the entry is missing, nothing is registered, but the steps below
                    ' still run.
                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim tmpSQLDatabaseConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                            tmpSQLDatabaseConnection.SetState(ConnectionStates.Open, m_InstanceGUID)
                            ' The instance's key is updated if it already exists and added
                            ' otherwise, so repeated opens never add a duplicate key.
                            If tmpSQLDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                tmpSQLDatabaseConnection.DBConnNames.Item(m_InstanceGUID) = True
                            Else
                                tmpSQLDatabaseConnection.DBConnNames.Add(m_InstanceGUID, True)
                            End If
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim tmpOracleDatabaseConnection As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                            tmpOracleDatabaseConnection.SetState(ConnectionStates.Open, m_InstanceGUID)

                            ' Only the Oracle branch writes this transaction log line; the
                            ' registration that follows is the same as for SQL Server.
                            If OASLogs.m_LogTransactionsDataLog Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" Or OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                    OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenComplete: Setting Connection State as Open")
                                End If
                            End If


                            If tmpOracleDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                tmpOracleDatabaseConnection.DBConnNames.Item(m_InstanceGUID) = True
                            Else
                                tmpOracleDatabaseConnection.DBConnNames.Add(m_InstanceGUID, True)
                            End If
                        End If
                    End If
                    End SyncLock


                    ' The provider's cached update command is set to Nothing: m_SQLUpdateCommand
                    ' for SQL Server, m_OracleUpdateCommand for Oracle. ODBC has neither, so it is
                    ' skipped.
                    If Not m_Provider = DBProviderTypes.ODBC Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            m_SQLUpdateCommand = Nothing
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            m_OracleUpdateCommand = Nothing
                        End If

                    End If

                End If

                ' Table creation and verification is skipped for ODBC and for stored-procedure
                ' logging. Otherwise it runs only when m_CreateAndVerifyTable is set.
                If Not m_Provider = DBProviderTypes.ODBC And Not m_StoredProcedureLogging Then
                    If m_CreateAndVerifyTable Then
                        CreateTableAndFields()
                    End If
                End If

                ' Only a Pending connection is promoted to Open. The connection string, user name
                ' and password used for this open are stored as the open values. A connection in
                ' any other state keeps its state, although the registration above has already
                ' happened.
                If m_ConnectionState = ConnectionStateTypes.Pending Then

                    CreateStoredProc()

                    m_ConnectionState = ConnectionStateTypes.Open
                    m_LastCompleteState = ConnectionStateTypes.Open
                    m_OpenConnectionString = m_ConnectionString
                    m_OpenUserName = m_UserName
                    m_OpenPassword = m_Password

                End If

                ' The flag was set by OpenCompleteError after a failed open. This success logs the
                ' recovery message under the same id "OpenConnection - 005" and clears it.
                If m_SystemErrorOpenConnection5 = True Then
                    m_SystemErrorOpenConnection5 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 005", 5,
                                   "ClassDBConn: OpenComplete: Opening Database: Logging Group: " + m_Name _
                                       + " ServerName: " + m_ServerName _
                                       + " Database: " + m_DatabaseName _
                                       + " TableName: " + m_TableName, False, False, "")

                End If

                ' Errors recorded while closing or opening are cleared through
                ' ClearSystemErrorsForOpen only after the open steps above have all succeeded.
                If m_NeedsClearDBSystemErrors = True Then
                    ClearSystemErrorsForOpen(False)
                End If

            Catch ex As Exception
                OpenCompleteError(ex.Message, New StackFrame(0, True))
            End Try

            ' The "Main OK" message is logged once after an earlier outer failure, even when the
            ' inner open work has just failed and been handled.
            If m_SystemErrorOpenConnection6 = True Then
                m_SystemErrorOpenConnection6 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 006", 6,
                               "ClassDBConn: OpenComplete: Main OK", False, False, "")
            End If


        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 006", 6,
                "ClassDBConn: OpenComplete: Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorOpenConnection6 = True
            m_NeedsClearDBSystemErrors = True
        End Try


    End Sub

    ''' <summary>
    ''' Records a failed open and decides between creating the database and entering the
    ''' ErrorOpeningDB state. It is called from OpenComplete with the exception message and the
    ''' caller's stack frame.
    ''' </summary>
    Private Sub OpenCompleteError(ByVal ErrorMessage As String, theStackFrame As System.Diagnostics.StackFrame)

        Try
            Dim tmpError As String = "ClassDBConn: OpenComplete: Error Opening Database: Logging Group: " + m_Name _
                + " ServerName: " + m_ServerName _
                + " Database: " + m_DatabaseName _
                + " TableName: " + m_TableName + vbCrLf

            ' The message is appended inside its own Try, so a failure to append still leaves the
            ' group, server, database and table details in the logged text.
            Try
                tmpError &= "Exception String: " & ErrorMessage
            Catch ex2 As Exception
                tmpError &= "Cannot obtain string message of exception"
            End Try


            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 005", 5,
                           tmpError, False, False, "", theStackFrame)
            ' Setting this flag makes the next successful OpenComplete or OpenComplete_2 log the
            ' matching "OpenConnection - 005" recovery message.
            m_SystemErrorOpenConnection5 = True
            m_NeedsClearDBSystemErrors = True

            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" Or OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                    OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenComplete: Error Opening Database: Logging Group: " + m_Name _
                    + " ServerName: " + m_ServerName _
                    + " Database: " + m_DatabaseName _
                    + " TableName: " + m_TableName _
                        + " Exception: " + ErrorMessage)
                End If
            End If

            ' The provider decides whether CreateDB is attempted. SQL Server and
            ' SQLServerDesktop_MDSE try it on any error, and ODBC and Oracle never do. MySQL tries
            ' it only when the message contains "Unknown database" in any letter case, and a
            ' Nothing message counts as no match. For example, a MySQL message containing "Unknown
            ' database" leads to CreateDB, while "Access denied" leads to the error state.
            Dim tmpCreateDB As Boolean = False
            If Not m_Provider = DBProviderTypes.ODBC And Not m_Provider = DBProviderTypes.Oracle Then
                tmpCreateDB = True
            End If

            If m_Provider = DBProviderTypes.mySQL Then
                If Not ErrorMessage Is Nothing Then

                    tmpCreateDB = (ErrorMessage.IndexOf("Unknown database", StringComparison.OrdinalIgnoreCase) >= 0)
                Else
                    tmpCreateDB = False

                End If

            End If


            If tmpCreateDB Then
                CreateDB()
            Else
                ' Without a create attempt, the failure time is stamped as now and the last create
                ' time is pushed one year into the past. Both states become ErrorOpeningDB.
                m_LastTimeCreatingDB = System.DateTime.UtcNow.AddYears(-1)
                m_LastTimeOpenedDBWithError = System.DateTime.UtcNow
                m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB

                ' Only the MySQL connection is closed here. For SQL Server and Oracle, the shared
                ' entry is set Closed for this instance but stays in the table, and DBConnNames is
                ' left unchanged.
                If m_Provider = DBProviderTypes.mySQL Then
                    If Not m_mySQLConn Is Nothing Then
                        Try
                            m_mySQLConn.Close()
                        Catch ex As Exception

                        End Try
                    End If
                End If

                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection).SetState(ConnectionStates.Closed, m_InstanceGUID)
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection).SetState(ConnectionStates.Closed, m_InstanceGUID)
                        End If
                    End If
                End SyncLock
            End If

        Catch ex As Exception
            ' Failures while handling the error are logged under id 6 and set
            ' m_SystemErrorOpenConnection6, so the next clean OpenComplete logs "Main OK".
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 006", 6,
                                    "ClassDBConn: OpenCompleteError: Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorOpenConnection6 = True
            m_NeedsClearDBSystemErrors = True
        End Try

    End Sub
    ''' <summary>
    ''' Does the same open work as OpenComplete, including the MySQL timeouts, the shared
    ''' registration, table and stored-procedure setup, and the Pending-to-Open promotion. It skips
    ''' the NeedsReOpen handling and the transaction log lines, and its inner failures go to
    ''' OpenComplete_2Error, which receives only the message.
    ''' </summary>
    Private Sub OpenComplete_2()

        Try

            If FlagForClosing Then Exit Sub

            Try


                ' Each completed open sets the MySQL cached update command to Nothing and sets
                ' both session timeouts to 365 days (31536000 seconds).
                If m_Provider = DBProviderTypes.mySQL Then
                    m_mySQLUpdateCommand = Nothing

                    '' Set Interactive_Timeout to one year, to avoid disconnects
                    Dim sql As New MySqlCommand
                    sql.Connection = m_mySQLConn
                    sql.CommandType = CommandType.Text
                    sql.CommandText = "SET session wait_timeout=31536000;"
                    sql.ExecuteNonQuery()

                    sql.CommandText = "SET session interactive_timeout=31536000;"
                    sql.ExecuteNonQuery()

                Else

                    ' Under the shared lock, the entry is marked Open and this instance is added
                    ' or updated as True in DBConnNames. A missing entry means no registration.
                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim tmpSQLDatabaseConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                            tmpSQLDatabaseConnection.SetState(ConnectionStates.Open, m_InstanceGUID)
                            If tmpSQLDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                tmpSQLDatabaseConnection.DBConnNames.Item(m_InstanceGUID) = True
                            Else
                                tmpSQLDatabaseConnection.DBConnNames.Add(m_InstanceGUID, True)
                            End If
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim tmpOracleDatabaseConnection As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                            tmpOracleDatabaseConnection.SetState(ConnectionStates.Open, m_InstanceGUID)
                            If tmpOracleDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                tmpOracleDatabaseConnection.DBConnNames.Item(m_InstanceGUID) = True
                            Else
                                tmpOracleDatabaseConnection.DBConnNames.Add(m_InstanceGUID, True)
                            End If
                        End If
                    End If
                    End SyncLock


                    ' The provider's cached update command is set to Nothing; ODBC has none.
                    If Not m_Provider = DBProviderTypes.ODBC Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            m_SQLUpdateCommand = Nothing
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            m_OracleUpdateCommand = Nothing
                        End If

                    End If

                End If

                If Not m_Provider = DBProviderTypes.ODBC And Not m_StoredProcedureLogging Then
                    If m_CreateAndVerifyTable Then
                        CreateTableAndFields()
                    End If
                End If

                ' Only a Pending connection becomes Open, and the credentials and connection
                ' string used are then stored as the open values.
                If m_ConnectionState = ConnectionStateTypes.Pending Then

                    CreateStoredProc()

                    m_ConnectionState = ConnectionStateTypes.Open
                    m_LastCompleteState = ConnectionStateTypes.Open
                    m_OpenConnectionString = m_ConnectionString
                    m_OpenUserName = m_UserName
                    m_OpenPassword = m_Password

                End If

                ' The recovery message is logged once after an earlier failed open and the flag is
                ' cleared; the shared id "OpenConnection - 005" pairs it with either error
                ' handler's failure.
                If m_SystemErrorOpenConnection5 = True Then
                    m_SystemErrorOpenConnection5 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 005", 5,
                                   "ClassDBConn: OpenComplete_2: Opening Database: Logging Group: " + m_Name _
                                       + " ServerName: " + m_ServerName _
                                       + " Database: " + m_DatabaseName _
                                       + " TableName: " + m_TableName, False, False, "")

                End If

                If m_NeedsClearDBSystemErrors = True Then
                    ClearSystemErrorsForOpen(False)
                End If

            Catch ex As Exception
                OpenComplete_2Error(ex.Message)
            End Try

            ' The recovery log for an earlier outer failure under id 6.
            If m_SystemErrorOpenConnection6 = True Then
                m_SystemErrorOpenConnection6 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 006", 6,
                               "ClassDBConn: OpenComplete_2: Main OK", False, False, "")
            End If


        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 006", 6,
                "ClassDBConn: OpenComplete_2: Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorOpenConnection6 = True
            m_NeedsClearDBSystemErrors = True
        End Try


    End Sub

    ''' <summary>
    ''' Unlike OpenCompleteError, this handler never tries CreateDB. It always enters
    ''' ErrorOpeningDB, raises an alarm and closes and removes the shared entry.
    ''' </summary>
    Private Sub OpenComplete_2Error(ByVal ErrorMessage As String)
        Try

            ' The value 3 is written to the error tag only when tag-based errors are enabled, the
            ' tag name is not empty, and m_ConfirmWithSuccessWhenWrittenToBuffer is False.
            If m_UseTagValueForErrors = True And Not m_TagForErrors = "" And Not m_ConfirmWithSuccessWhenWrittenToBuffer Then
                OASWriteTagValues.AddWriteValue(m_TagForErrors, 3)

                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" Or OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        OASLogs.LogCustomString(m_Name, "****** Error Tag set to 3")
                    End If
                End If
            End If


            ' Only the group name and exception message go into this error text, and the stack
            ' frame comes from this handler rather than from the failing call.
            Dim tmpError As String = "ClassDBConn: OpenComplete_2: Error Opening Database: Logging Group: " + m_Name _
   + " Exception: " + ErrorMessage

            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 005", 5,
                           tmpError, False, False, "", New StackFrame(0, True))
            m_SystemErrorOpenConnection5 = True
            m_NeedsClearDBSystemErrors = True

            m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
            m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB

            ' Both timestamps are set one year in the past, unlike OpenCompleteError, which stamps
            ' the failure time as now.
            m_LastTimeOpenedDBWithError = System.DateTime.UtcNow.AddYears(-1)
            m_LastTimeCreatingDB = System.DateTime.UtcNow.AddYears(-1)

            ' The error alarm is queued with True in the same slot where CloseConnection's
            ' "Stopped" alarm has False, stamped in UTC or local time to match TimeStampIsUTC.
            If TimeStampIsUTC Then
                Dim alarmToProcessA As New ClassAlarmToProcess(m_Name + "_DataLogDB", "System", "DataLog", 0, m_Name + " DB Logging Error Opening DB",
                                                               True, 0, System.DateTime.UtcNow, 0, False, False)
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(alarmToProcessA)
                End SyncLock
            Else
                Dim alarmToProcessA As New ClassAlarmToProcess(m_Name + "_DataLogDB", "System", "DataLog", 0, m_Name + " DB Logging Error Opening DB",
                                                               True, 0, System.DateTime.Now, 0, False, False)
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(alarmToProcessA)
                End SyncLock
            End If
            ' This flag makes a later CloseConnection queue the matching "DB Logging Stopped"
            ' alarm exactly once.
            m_LastAlarmState = True

            ' Here the shared connection is closed and its entry removed without checking
            ' DBConnNames for other users. Errors from the close or the removal are ignored, so
            ' the error state and alarm set above remain in place.
            Try
                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim tmpSQLDatabaseConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)

                            Try
                                If Not tmpSQLDatabaseConnection.SQLCn Is Nothing Then
                                    tmpSQLDatabaseConnection.SQLCn.Close()
                                End If
                            Catch e As Exception

                            End Try

                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim tmpOracleDatabaseConnection As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                            Try
                                If Not tmpOracleDatabaseConnection.OracleCn Is Nothing Then
                                    tmpOracleDatabaseConnection.OracleCn.Close()
                                End If
                            Catch e As Exception

                            End Try

                        End If

                        ' The removal applies to every provider whose key is present in the table,
                        ' including a provider that matched neither branch above.
                        m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                    End If
                End SyncLock

            Catch ex2 As Exception

            End Try

        Catch ex As Exception
            ' Failures in the handler itself are logged under id 6 and set
            ' m_SystemErrorOpenConnection6, so the next clean OpenComplete_2 logs "Main OK".
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 006", 6,
                                    "ClassDBConn: OpenComplete_2: Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorOpenConnection6 = True
            m_NeedsClearDBSystemErrors = True
        End Try

    End Sub

End Class
