' Prepares one logging group's write path. It builds a CREATE PROCEDURE text that inserts one row
' into m_TableNameCompleteFinal and runs it for SQL Server, Oracle or MySQL. It then switches the
' write command to call that procedure by name and prepares it with typed parameters. In stored
' procedure logging mode the existing procedure m_TableName is used, and only the parameters are
' built. SQL Server and Oracle take their connections from the locked shared table keyed by
' m_DBConnectionNumber, while MySQL uses m_mySQLConn. Bulk mappings and Oracle value lists follow
' the argument order, and stage failures log numbered errors and queue an alarm.
#Region "Imports"

Imports Microsoft.Data.SqlClient
Imports MySqlConnector
Imports Oracle.ManagedDataAccess.Client

#End Region

Partial Class ClassDBConn

#Region "   Private Methods"

    ''' <summary>
    ''' Sets up the write path for one logging group in up to four stages, and each stage that fails
    ''' ends the method with Exit Sub. First, unless m_StoredProcedureLogging is set, it drops the
    ''' group's generated insert procedure. Second, it binds the write commands, and the SQL Server
    ''' bulk copier, to the shared connection for m_DBConnectionNumber. Third, it builds the CREATE
    ''' PROCEDURE text and adds the typed input parameters in the order the procedure declares them.
    ''' Last, it runs the CREATE text and switches the write command to CommandType.StoredProcedure
    ''' before calling Prepare. Failures in the later stages write 8 to the error tag (when that is
    ''' enabled), log a numbered system error, set both connection states to
    ''' ErrorCreatingStoredProcedure, queue a DataLog alarm and release the connection. Each
    ''' m_SystemErrorCreateStoredProcedureN flag is set on failure. It is cleared, with a matching
    ''' recovery entry, the next time that same stage succeeds, so each error number logs its
    ''' recovery once.
    ''' </summary>
    Private Sub CreateStoredProc()
        ' The outer Try catches whatever the stage handlers do not. Examples are an exception
        ' while CreateString is assembled, or a DataTable column added twice while the bulk table
        ' is built. Those land in the last catch under number 28, which leaves the error tag, the
        ' connection table and the alarm queue as they are.
        Try
            ' Returns before any command object is touched while the connection is closing.
            If FlagForClosing = True Then Exit Sub

            ' Holds the procedure name used by both the DROP and the CREATE text. At the end it
            ' becomes the CommandText of the write command. In stored procedure logging mode it is
            ' simply m_TableName, unchanged.
            Dim TempCreationProcName As String
            Dim df As ClassDBField
            ' z is reused by several loops, and each loop resets it first. It is 1-based where it
            ' numbers the inDataValue arguments in the CREATE text, and 0-based where it indexes
            ' the parameter arrays sqlpars, oraclepars and MySQLPars.
            Dim z As Integer
            ' At most one of these three drop commands is created below, chosen by m_Provider. The
            ' others stay Nothing, and the drop code tests for Nothing before it uses a command.
            Dim DropSQLCmd As SqlCommand = Nothing
            Dim DropOracleCmd As OracleCommand = Nothing
            Dim DropMySQLCmd As MySqlCommand = Nothing

            ' Command and bulk objects are allocated by provider. MySQL gets only a drop command.
            ' SQL Server and Oracle get their bulk objects only when m_UseSQLBulkCopy is on. ODBC
            ' and MSAccess get none, so their drop branches below find Nothing and do nothing.
            If m_Provider = DBProviderTypes.mySQL Then
                ' The MySQL drop command is later bound to m_mySQLConn, the group's own
                ' connection, and not to the shared connection table used by SQL Server and
                ' Oracle.
                DropMySQLCmd = New MySqlCommand
            Else
                ' Bulk objects are considered only for SQL Server, SQL Server Desktop and Oracle.
                ' MSAccess, ODBC and any other provider skip this block, so their bulk fields keep
                ' whatever they held before this call.
                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Or m_Provider = DBProviderTypes.Oracle Then
                    ' With m_UseSQLBulkCopy off, m_bulkCopyTable, m_AllOracleBulkValues and
                    ' m_OracleDBSqlCmdInsertMult are not replaced. Every use of them in this
                    ' method sits behind the same flag, so the stale objects are not touched here.
                    If m_UseSQLBulkCopy = True Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            ' A new DataTable is made on every call, because the column loops
                            ' below always add their columns from scratch. Adding a column whose
                            ' name is already in the table throws.
                            m_bulkCopyTable = New DataTable
                        End If
                        If m_Provider = DBProviderTypes.Oracle Then
                            ' A fresh dictionary is made on each call, so the keys 0, 1, 2 and so
                            ' on added below start over and cannot collide with keys from an
                            ' earlier call. Dictionary.Add throws on a key that is already
                            ' present.
                            m_AllOracleBulkValues = New Dictionary(Of Integer, List(Of Object))
                            ' This is a first, unbound instance. When the shared Oracle connection
                            ' entry exists, the binding stage replaces it with one bound to that
                            ' connection. If the entry is missing, this unbound command is the one
                            ' that receives the bulk parameters below.
                            m_OracleDBSqlCmdInsertMult = New OracleCommand
                        End If
                    End If
                End If
                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' The SQL Server drop command, bound later to the SqlConnection stored under
                    ' m_DBConnectionNumber in the shared table.
                    DropSQLCmd = New SqlCommand
                ElseIf m_Provider = DBProviderTypes.Oracle Then
                    ' The Oracle drop command, bound the same way to the OracleConnection of the
                    ' shared table entry.
                    DropOracleCmd = New OracleCommand
                End If
            End If

            ' The single SqlParameter variables below hold the transaction ID, date and sub-second
            ' parameters. Each is assigned a New object before use, so reusing the variable never
            ' shares a parameter between two Add calls.
            Dim sqlpara As SqlParameter
            Dim sqlpara_i_DateTimeField As SqlParameter
            Dim sqlpara_i_DateTimeField_Milliseconds As SqlParameter
            Dim sqlpara_i_DateTimeField_Microseconds As SqlParameter
            Dim sqlpara_i_DateTimeField_Nanoseconds As SqlParameter
            ' sqlpars holds one SqlParameter per entry of m_Fields. It stays Nothing unless the
            ' provider is SQL Server or SQL Server Desktop, and only the SQL Server parameter loop
            ' indexes it.
            Dim sqlpars() As SqlParameter = Nothing

            Dim oraclepara As OracleParameter
            Dim oraclepara_i_DateTimeField As OracleParameter
            Dim oraclepara_i_DateTimeField_Milliseconds As OracleParameter
            Dim oraclepara_i_DateTimeField_Microseconds As OracleParameter
            Dim oraclepara_i_DateTimeField_Nanoseconds As OracleParameter
            ' oraclepars gets one slot per field. For Oracle it is sized either in the CREATE
            ' branch or in the stored procedure logging branch, always before the Oracle parameter
            ' loop writes into it.
            Dim oraclepars() As OracleParameter = Nothing

            Dim MySQLPara As MySqlParameter
            Dim MySQLPara_i_DateTime As MySqlParameter
            Dim MySQLPara_i_Milliseconds As MySqlParameter
            Dim MySQLPara_i_Microseconds As MySqlParameter
            Dim MySQLPara_i_Nanoseconds As MySqlParameter
            ' MySQLPars follows the same rule for MySQL. It is sized from m_Fields, once in each
            ' mode, before the MySQL parameter loop fills it slot by slot.
            Dim MySQLPars() As MySqlParameter = Nothing

            ' tempstring2 holds the schema prefix, with its trailing dot, that goes in front of
            ' the generated procedure name.
            Dim tempstring As String
            Dim tempstring2 As String
            ' CreateString accumulates the whole CREATE PROCEDURE text in three parts. The
            ' argument list comes first, then INSERT INTO with a column list, then a VALUES list
            ' that repeats the arguments in the same order.
            Dim CreateString As String
            ' fields counts the Oracle bulk value lists created so far and is also the key of the
            ' next one, so it starts at 0 and is incremented right after each Add.
            Dim fields As Integer
            ' RV holds m_Fields.GetLength(0) while the VALUES lists write inDataValue1 to
            ' inDataValueN by count.
            Dim RV As Integer

            'Get the name of the stored proc
            If m_StoredProcedureLogging = True Then
                ' In stored procedure logging mode, m_TableName is the name of a procedure the
                ' user already has. Nothing is dropped or created, and no CREATE text is built.
                ' Only the parameter arrays are sized and the parameters added.
                TempCreationProcName = m_TableName
            Else
                ' The prefix starts empty, so with schema dbo the generated name has no schema
                ' part at all.
                tempstring2 = ""
                If m_TableCleanSchema <> "dbo" Then tempstring2 = m_TableCleanSchema & "."
                ' The generated procedure name is "oas_to", then the cleaned table name, "_", and
                ' the cleaned group name. The schema prefix is added only when m_TableCleanSchema
                ' is not "dbo". For names that cleaning leaves as they are, schema "plant", table
                ' "Data" and group "Line1" give "plant.oas_toData_Line1". With schema "dbo" the
                ' same inputs give "oas_toData_Line1".
                TempCreationProcName = tempstring2 & "oas_to" & OASDataLog.CleanLoggingGroupName(m_TableNameClean) & "_" & OASDataLog.CleanLoggingGroupName(m_Name)
                If m_Provider = DBProviderTypes.Oracle Then
                    ' Truncation keeps the rightmost characters, because Remove(0, n) cuts from
                    ' the front. The schema prefix and "oas_to" are lost first, and the group name
                    ' survives. Example for Oracle: "oas_toProductionData_Line1Temps" is 31
                    ' characters, so one character is removed and "as_toProductionData_Line1Temps"
                    ' remains, exactly 30. The limits are 30 for Oracle, 64 for MSAccess and 125
                    ' for every other provider.
                    If TempCreationProcName.Length > 30 Then TempCreationProcName = TempCreationProcName.Remove(0, TempCreationProcName.Length - 30)
                ElseIf m_Provider = DBProviderTypes.MSAccess Then
                    ' MSAccess example: a 70-character name loses its first 6 characters and keeps
                    ' the last 64.
                    If TempCreationProcName.Length > 64 Then TempCreationProcName = TempCreationProcName.Remove(0, TempCreationProcName.Length - 64)
                Else
                    ' All other providers, including SQL Server, SQL Server Desktop, MySQL and
                    ' ODBC, allow 125 characters. A 130-character name keeps its last 125.
                    If TempCreationProcName.Length > 125 Then TempCreationProcName = TempCreationProcName.Remove(0, TempCreationProcName.Length - 125)
                End If
                ' Front truncation can leave the name starting with an underscore or a digit. The
                ' first character is then replaced with "x", not prefixed, so the length stays
                ' within the limit just applied. Example: a cut that leaves "_Line1Temps" gives
                ' "xLine1Temps". Only the first character is checked; a second leading digit is
                ' kept.
                If TempCreationProcName.StartsWith("_") Or TempCreationProcName.StartsWith("0") Or TempCreationProcName.StartsWith("1") Or TempCreationProcName.StartsWith("2") _
                      Or TempCreationProcName.StartsWith("3") Or TempCreationProcName.StartsWith("4") Or TempCreationProcName.StartsWith("5") Or TempCreationProcName.StartsWith("6") _
                      Or TempCreationProcName.StartsWith("7") Or TempCreationProcName.StartsWith("8") Or TempCreationProcName.StartsWith("9") Then
                    ' Remove(0, 1) drops the first character before "x" is put in front, so the
                    ' length stays the same. Example: "9Line1" becomes "xLine1", still six
                    ' characters.
                    TempCreationProcName = "x" & TempCreationProcName.Remove(0, 1)
                End If
            End If

            'Drop the current stored proc
            If m_StoredProcedureLogging = False And m_LoggingType <> LoggingTypeTypes.Merlin Then
                ' All drop errors are ignored. On SQL Server and Oracle the statement has no IF
                ' EXISTS, so the first run, when the procedure does not exist yet, throws here and
                ' carries on to the create.
                Try
                    ' MySQL drops on m_mySQLConn directly and takes no lock on the shared
                    ' connection table.
                    If m_Provider = DBProviderTypes.mySQL Then
                        If DropMySQLCmd IsNot Nothing Then
                            DropMySQLCmd.Connection = m_mySQLConn
                            ' MySQL uses DROP PROCEDURE IF EXISTS, so a procedure that is not
                            ' there is not an error.
                            DropMySQLCmd.CommandText = "DROP PROCEDURE IF EXISTS " & TempCreationProcName & ";"
                            ' If m_mySQLConn is Nothing or not open, ExecuteNonQuery throws here
                            ' and the empty catch below discards it. A real connection problem
                            ' then shows up later, when the CREATE text runs.
                            DropMySQLCmd.ExecuteNonQuery()
                            ' The reference is released because this drop command is not used
                            ' again in this call.
                            DropMySQLCmd = Nothing
                        End If
                    ElseIf m_Provider <> DBProviderTypes.ODBC Then
                        ' ODBC was excluded just above, so this part handles SQL Server, SQL
                        ' Server Desktop, Oracle and the remaining providers. MSAccess matches
                        ' neither inner test and drops nothing.
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            If DropSQLCmd IsNot Nothing Then
                                ' The shared connection table is locked for the lookup and the use
                                ' of the connection, so another group cannot remove the entry
                                ' between ContainsKey and Item. If the entry is not there, the
                                ' drop is skipped without an error.
                                SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                    If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                        Dim DBConn As ClassSQLDatabaseConnection
                                        ' With a SQL Server provider the table entry is read as
                                        ' ClassSQLDatabaseConnection. Its SQLCn is the same
                                        ' connection the write command is bound to in the next
                                        ' stage.
                                        DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                        DropSQLCmd.Connection = DBConn.SQLCn
                                        ' The name can carry the schema prefix. Example: DROP
                                        ' PROCEDURE plant.oas_toData_Line1 for schema plant, table
                                        ' Data and group Line1.
                                        DropSQLCmd.CommandText = "DROP PROCEDURE " & TempCreationProcName
                                        DropSQLCmd.ExecuteNonQuery()
                                    End If
                                End SyncLock
                            End If
                        ElseIf m_Provider = DBProviderTypes.Oracle AndAlso DropOracleCmd IsNot Nothing Then
                            SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                    Dim DBConn As ClassOracleDatabaseConnection
                                    ' The same lookup for Oracle reads the entry as
                                    ' ClassOracleDatabaseConnection and drops the procedure
                                    ' through its OracleCn.
                                    DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                    DropOracleCmd.Connection = DBConn.OracleCn
                                    DropOracleCmd.CommandText = "DROP PROCEDURE " & TempCreationProcName
                                    DropOracleCmd.ExecuteNonQuery()
                                End If
                            End SyncLock
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Binding stage: every write-side command, and the SQL Server bulk copier, gets its
            ' connection here. Any exception in this block is failure 001. That failure closes and
            ' removes the shared connection and clears m_mySQLConn.
            Try
                If m_Provider = DBProviderTypes.mySQL Then
                    ' New MySQL commands replace the old ones on every call, so parameters added
                    ' in an earlier call go away with the old objects. The Parameters.Clear
                    ' further down then runs on an empty collection.
                    m_mySQLCmd = New MySqlCommand
                    m_mySQLCmd.Connection = m_mySQLConn
                    ' m_mySQLBulkCmd shares m_mySQLConn with the write command. The execution
                    ' stage sets its CommandType to Text when a procedure is generated.
                    m_mySQLBulkCmd = New MySqlCommand
                    m_mySQLBulkCmd.Connection = m_mySQLConn
                Else
                    ' m_SQLcmd and m_OracleCmd are not created here. They must already exist, and
                    ' only their Connection is set. For MySQL both commands are created new each
                    ' call and use m_mySQLConn directly, without the shared connection table.
                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                        ' If the entry is missing, nothing is bound and no exception is raised, so
                        ' this stage still counts as a success and recovery 001 can be logged.
                        ' m_SQLcmd or m_OracleCmd then keeps whatever connection it already had.
                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                Dim DBConn As ClassSQLDatabaseConnection
                                DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                ' m_SQLcmd is the command that will later call the procedure.
                                ' Binding it to the shared SQLCn puts it on the connection stored
                                ' under m_DBConnectionNumber.
                                m_SQLcmd.Connection = DBConn.SQLCn
                                ' Choosing FireTriggers or TableLock builds SqlBulkCopy from
                                ' m_ConnectionString, so the copier opens its own connection. Only
                                ' the plain case, neither option, reuses the shared DBConn.SQLCn.
                                If m_UseSQLBulkCopy = True Then
                                    ' Four combinations are possible: FireTriggers with TableLock,
                                    ' FireTriggers alone, TableLock alone, or neither option.
                                    If m_MultipleWriteWithFireEvents = True Then
                                        If m_MultipleWriteWithTableLock = True Then
                                            ' The two options are combined with Or into one
                                            ' SqlBulkCopyOptions value that carries both flags.
                                            m_bulkCopy = New SqlBulkCopy(m_ConnectionString, SqlBulkCopyOptions.TableLock Or SqlBulkCopyOptions.FireTriggers)
                                        Else
                                            m_bulkCopy = New SqlBulkCopy(m_ConnectionString, SqlBulkCopyOptions.FireTriggers)
                                        End If
                                    Else
                                        If m_MultipleWriteWithTableLock = True Then
                                            m_bulkCopy = New SqlBulkCopy(m_ConnectionString, SqlBulkCopyOptions.TableLock)
                                        Else
                                            ' Without options, the bulk copier shares the same
                                            ' SqlConnection as m_SQLcmd, so both depend on that
                                            ' connection staying open.
                                            m_bulkCopy = New SqlBulkCopy(DBConn.SQLCn)
                                        End If
                                    End If
                                    ' Timeout, batch size and target table come from the group
                                    ' settings each time. The target table is
                                    ' m_TableNameCompleteFinal, the same name the CREATE text
                                    ' inserts into.
                                    m_bulkCopy.BulkCopyTimeout = m_BulkCopyTimeout
                                    ' The timeout and batch size are passed on as configured.
                                    ' SqlBulkCopy treats a BatchSize of 0 as one batch for the
                                    ' whole write, and a BulkCopyTimeout of 0 as no time limit.
                                    m_bulkCopy.BatchSize = m_BulkCopyBatchSize
                                    m_bulkCopy.DestinationTableName = m_TableNameCompleteFinal
                                    ' The mappings are cleared here and added again below, one per
                                    ' column in the same order as the DataTable columns.
                                    m_bulkCopy.ColumnMappings.Clear()
                                End If
                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                Dim DBConn As ClassOracleDatabaseConnection
                                DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                ' The Oracle write command gets the shared OracleCn. When bulk
                                ' copy is on, the array-insert command is then bound to the same
                                ' connection.
                                m_OracleCmd.Connection = DBConn.OracleCn
                                If m_UseSQLBulkCopy = True Then
                                    ' The Oracle bulk insert command created at the top is
                                    ' replaced here by one bound to the shared Oracle connection.
                                    ' This happens only when the connection entry exists.
                                    m_OracleDBSqlCmdInsertMult = New OracleCommand
                                    m_OracleDBSqlCmdInsertMult.Connection = DBConn.OracleCn
                                End If
                            End If
                        End If
                    End SyncLock
                End If
                ' Recovery report: this runs only after an earlier call failed this stage and left
                ' the flag set.
                If m_SystemErrorCreateStoredProcedure1 = True Then
                    ' The flag is cleared before logging, so a second successful call in a row
                    ' logs nothing.
                    m_SystemErrorCreateStoredProcedure1 = False
                    ' Recovery entries in this method pass False as the second argument. They use
                    ' the same tag text and number as their matching failure, here 001.
                    LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 001", 1, "ClassDBConn: CreateStoredProc: Creating Stored Procedure: Logging Group: " & m_Name, False, False, "")
                End If
            Catch ex As Exception
                ' The error tag gets 8 only when a tag is configured and
                ' m_ConfirmWithSuccessWhenWrittenToBuffer is off. Every failure path in this
                ' method uses the same condition and value.
                If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                    AddWriteValue(m_TagForErrors, 8)
                    ' The transaction note is written only when m_LogTransactionsDataLog is on and
                    ' the group filter is empty or names this group. Example: filter "" logs for
                    ' every group, while filter "Line1" logs only when m_Name is "Line1".
                    If m_LogTransactionsDataLog = True Then
                        If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                    End If
                End If

                ' Failure 001 is logged with the exception message and a stack frame, under the
                ' same number that its recovery entry uses.
                LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 001", 1, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                ' Setting flag 1 arms the recovery message for the next call that gets through
                ' this stage.
                m_SystemErrorCreateStoredProcedure1 = True
                ' Every failure path in this method sets m_NeedsClearTableSystemErrors as well as
                ' its own numbered flag. None of the recovery paths here clear it.
                m_NeedsClearTableSystemErrors = True

                ' The current state and the last complete state both record
                ' ErrorCreatingStoredProcedure.
                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                ' The error time is always taken in UTC, whatever TimeStampIsUTC says.
                m_LastTimeOpenedDBWithError = Date.UtcNow

                ' This failure covers binding the commands to the connection. Unlike the
                ' parameter-stage handlers below, it closes the connection and removes its entry
                ' from the shared table without checking DBConnNames. After removal, every
                ' ContainsKey check in this class for m_DBConnectionNumber is False until
                ' something adds the entry again.
                SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                    ' Closing and removal happen only if the entry is still present when the lock
                    ' is taken.
                    If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim DBConn As ClassSQLDatabaseConnection
                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                            'need to close
                            Try
                                ' A Close failure is swallowed so that the entry is still removed
                                ' below.
                                If DBConn.SQLCn IsNot Nothing Then
                                    DBConn.SQLCn.Close()
                                End If
                            Catch
                            End Try
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim DBConn As ClassOracleDatabaseConnection
                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                            'need to close
                            Try
                                If DBConn.OracleCn IsNot Nothing Then
                                    DBConn.OracleCn.Close()
                                End If
                            Catch
                            End Try
                        End If
                        ' Removal does not depend on the provider branches above. If the entry
                        ' exists it is removed, even when neither branch closed anything.
                        ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                    End If
                End SyncLock

                ' The alarm key is m_Name & "_DataLogDB" in every failure path, so all stages of
                ' this method report under one alarm for the group. The timestamp is UTC or local
                ' time according to TimeStampIsUTC.
                Dim A As ClassAlarmToProcess
                ' The two constructions differ only in the timestamp, Date.UtcNow or Date.Now.
                ' Key, category, message and the other arguments are the same.
                If TimeStampIsUTC Then
                    A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                Else
                    A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                End If
                ' The alarm queue is shared, so Enqueue runs under a lock on the queue object
                ' itself.
                SyncLock (AlarmsToProcessQueue)
                    AlarmsToProcessQueue.Enqueue(A)
                End SyncLock
                ' Every failure path of the stages sets m_LastAlarmState to True. Nothing in this
                ' method sets it back to False.
                m_LastAlarmState = True

                ' In this stage the MySQL connection is closed and its reference cleared, so
                ' m_mySQLConn must be set again before this method can build MySQL commands. The
                ' later MySQL failure paths close the connection but keep the reference.
                If m_mySQLConn IsNot Nothing Then
                    ' Close and the reset share one Try. If Close throws, the reset is skipped and
                    ' m_mySQLConn keeps its reference.
                    Try
                        'need to close
                        m_mySQLConn.Close()
                        m_mySQLConn = Nothing
                    Catch thisex As Exception
                    End Try
                End If
                ' Exit Sub skips the CREATE text, the parameters and the execution, so the write
                ' command keeps no new parameters from this call.
                Exit Sub
            End Try

            'Create the stored procedure
            If m_StoredProcedureLogging = False Then

                ' Oracle CREATE branch: the argument list is written in one pass together with the
                ' array-insert parameters and value lists when bulk copy is on.
                If m_Provider = DBProviderTypes.Oracle Then
                    ' fields is the next key in m_AllOracleBulkValues. It rises by one for every
                    ' value column in this order: transaction ID, date, milliseconds,
                    ' microseconds, nanoseconds, then each entry of m_Fields. The parameters of
                    ' m_OracleDBSqlCmdInsertMult are added in that same order, so list key n
                    ' belongs to parameter n. Example: no transaction ID, date and milliseconds
                    ' on, three fields A, B and C give keys 0 date, 1 ms, 2 A, 3 B and 4 C, with
                    ' five parameters in that order.
                    fields = 0
                    If m_LoggingType = LoggingTypeTypes.Merlin Then
                        CreateString = "CREATE PROCEDURE " & TempCreationProcName & " ("
                    Else
                        ' Non-Merlin Oracle uses CREATE OR REPLACE, so an old procedure is
                        ' overwritten even if the DROP above failed. The Merlin type uses plain
                        ' CREATE and is never dropped. If that procedure already exists, the
                        ' create fails, and the error is ignored at execution time.
                        CreateString = "CREATE OR REPLACE PROCEDURE " & TempCreationProcName & " ("
                    End If

                    ' InVarFound decides whether ", " goes before the next argument. Example: with
                    ' the transaction ID off and the date on, "inDate timestamp" is written
                    ' without a comma, then ", inMS int" follows when milliseconds are on.
                    Dim InVarFound As Boolean = False
                    'used to pass in a commit identifier as an integer
                    If m_EnableTransactionIDProcessing = True Then
                        'Oracle Bulk Copy
                        If m_Provider = DBProviderTypes.Oracle Then
                            If m_UseSQLBulkCopy = True Then
                                ' m_AllOracleBulkValues and m_OracleDBSqlCmdInsertMult exist only
                                ' when m_UseSQLBulkCopy was True at the top of the method. Every
                                ' Add to them in this block sits under that same flag.
                                m_AllOracleBulkValues.Add(fields, New List(Of Object))
                                fields += 1
                                'create the parameter for the DBTransactionID
                                oraclepara_i_DateTimeField = New OracleParameter
                                ' The bulk parameter is named after the column DBTransactionID,
                                ' not after the procedure argument inDBTransactionID.
                                oraclepara_i_DateTimeField.ParameterName = "DBTransactionID"
                                oraclepara_i_DateTimeField.DbType = DbType.Int32
                                m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara_i_DateTimeField)
                            End If
                        End If
                        CreateString &= "inDBTransactionID int"
                        InVarFound = True
                    End If

                    'used to pass in a commit date and time as a timestamp
                    If m_UseDateAndTimeField = True Then
                        'Oracle Bulk Copy
                        If m_UseSQLBulkCopy = True Then
                            ' The date list takes the next key: 0 without a transaction ID, 1 with
                            ' one.
                            m_AllOracleBulkValues.Add(fields, New List(Of Object))
                            fields += 1
                            'create the parameter for the DateTime
                            oraclepara_i_DateTimeField = New OracleParameter
                            ' The bulk parameter takes the raw m_DateTimeFieldName, not the stored
                            ' column name used in the INSERT.
                            oraclepara_i_DateTimeField.ParameterName = m_DateTimeFieldName
                            oraclepara_i_DateTimeField.DbType = DbType.DateTime
                            m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara_i_DateTimeField)
                        End If
                        ' Both branches below write the same "inDate timestamp", so
                        ' m_UseMicroSecondFieldName does not change the date declaration on
                        ' Oracle.
                        If InVarFound = True Then CreateString &= ", "
                        If m_UseMicroSecondFieldName = True Then
                            CreateString &= "inDate timestamp"
                        Else
                            CreateString &= "inDate timestamp"
                        End If
                        InVarFound = True
                    End If

                    'used to pass in a commit date and time Milliseconds as an integer
                    If m_UseMilliSecondFieldName = True Then
                        'Oracle Bulk Copy
                        If m_UseSQLBulkCopy = True Then
                            ' Milliseconds take the key after the date, or after the transaction
                            ' ID when the date is off. Example: transaction ID and date on give
                            ' milliseconds key 2.
                            m_AllOracleBulkValues.Add(fields, New List(Of Object))
                            fields += 1
                            'create the parameter for the Milliseconds
                            oraclepara_i_DateTimeField = New OracleParameter
                            oraclepara_i_DateTimeField.ParameterName = m_MilliSecondFieldName
                            oraclepara_i_DateTimeField.DbType = DbType.Int32
                            m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara_i_DateTimeField)
                        End If
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inMS int"
                        InVarFound = True
                    End If

                    If m_UseMicroSecondFieldName = True Then
                        'Oracle Bulk Copy
                        If m_UseSQLBulkCopy = True Then
                            ' Microseconds and nanoseconds follow the milliseconds pattern. Each
                            ' takes the next key and adds one Int32 bulk parameter named after its
                            ' raw field name.
                            m_AllOracleBulkValues.Add(fields, New List(Of Object))
                            fields += 1
                            'create the parameter for the Microseconds
                            oraclepara_i_DateTimeField = New OracleParameter
                            oraclepara_i_DateTimeField.ParameterName = m_MicroSecondFieldName
                            oraclepara_i_DateTimeField.DbType = DbType.Int32
                            m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara_i_DateTimeField)
                        End If
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inUS int"
                        InVarFound = True
                    End If

                    If m_UseNanoSecondFieldName = True Then
                        'Oracle Bulk Copy
                        If m_UseSQLBulkCopy = True Then
                            m_AllOracleBulkValues.Add(fields, New List(Of Object))
                            fields += 1
                            'create the parameter for the Nanoseconds
                            oraclepara_i_DateTimeField = New OracleParameter
                            oraclepara_i_DateTimeField.ParameterName = m_NanoSecondFieldName
                            oraclepara_i_DateTimeField.DbType = DbType.Int32
                            m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara_i_DateTimeField)
                        End If
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inNS int"
                        InVarFound = True
                    End If

                    ' One slot per logging field. m_Fields is an array, hence GetLength(0). An
                    ' empty m_Fields gives ReDim oraclepars(-1), a zero-length array, and the
                    ' field loops below then add no parameters.
                    ReDim oraclepars(m_Fields.GetLength(0) - 1)

                    ' z is 1-based here because it names the procedure arguments inDataValue1 to
                    ' inDataValueN. The VALUES list further down counts the same 1 to N from
                    ' m_Fields.GetLength(0), so the argument list and the VALUES list must keep
                    ' the order of m_Fields.
                    z = 1
                    ' Each field adds one argument inDataValueN, where N is its 1-based position
                    ' in m_Fields. With bulk copy, each field also adds one value list and, for
                    ' each DataType the Select handles, one parameter named df.DBFieldName.
                    For Each df In m_Fields
                        ' A new OracleParameter is made for every field, but it is named and added
                        ' to the bulk insert command only when bulk copy is on. Otherwise it is
                        ' discarded after the Select. The parameters of m_OracleCmd are built
                        ' separately further down.
                        oraclepara = New OracleParameter
                        'Oracle Bulk Copy
                        If m_UseSQLBulkCopy = True Then
                            'add a variable for each field
                            m_AllOracleBulkValues.Add(fields, New List(Of Object))
                            fields += 1
                            ' The bulk parameter name is the raw df.DBFieldName, so it follows the
                            ' m_Fields entry, not the cleaned column name.
                            oraclepara.ParameterName = df.DBFieldName
                        End If

                        ' A comma goes before the field argument whenever any earlier argument was
                        ' written, including a date or sub-second one.
                        If InVarFound = True Then CreateString &= ", "
                        ' The Select picks both the DbType of the bulk parameter and the SQL type
                        ' of the argument. Example: DoubleFloatData as the second field gives
                        ' DbType.Double and "inDataValue2 float".
                        Select Case df.DataType
                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.Boolean
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                ' Boolean values are declared as an integer argument, while the
                                ' bulk parameter is DbType.Boolean.
                                CreateString &= "inDataValue" & z.ToString("0") & " integer"
                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.Double
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                CreateString &= "inDataValue" & z.ToString("0") & " float"
                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.Single
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                ' SingleFloatData is declared real and its bulk parameter is
                                ' DbType.Single.
                                CreateString &= "inDataValue" & z.ToString("0") & " real"
                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.Int32
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                CreateString &= "inDataValue" & z.ToString("0") & " integer"
                            ' The three variable text types share one case, with argument type
                            ' string and bulk DbType.String. TextLength is not read on this Oracle
                            ' path.
                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.String
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                CreateString &= "inDataValue" & z.ToString("0") & " string"
                            Case ClassOASProperties.DataTypeDBTypes.NChar
                                If m_UseSQLBulkCopy = True Then
                                    ' NChar differs from the other text types here only in its
                                    ' bulk DbType, StringFixedLength.
                                    oraclepara.DbType = DbType.StringFixedLength
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                CreateString &= "inDataValue" & z.ToString("0") & " string"
                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.DateTime
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                ' Date fields are declared timestamp, the same SQL type as the
                                ' inDate argument.
                                CreateString &= "inDataValue" & z.ToString("0") & " timestamp"
                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.Int64
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                ' LongInteger, ShortInteger and SByteInteger all declare integer.
                                ' Only the bulk DbType differs: Int64, Int16 or SByte.
                                CreateString &= "inDataValue" & z.ToString("0") & " integer"
                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.Int16
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                CreateString &= "inDataValue" & z.ToString("0") & " integer"
                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                If m_UseSQLBulkCopy = True Then
                                    oraclepara.DbType = DbType.SByte
                                    m_OracleDBSqlCmdInsertMult.Parameters.Add(oraclepara)
                                End If
                                CreateString &= "inDataValue" & z.ToString("0") & " integer"
                        End Select
                        ' z advances once per field, so the argument number stays equal to the
                        ' field position in m_Fields.
                        z = z + 1
                        ' From the first field on, every later field is comma-separated, even when
                        ' no date or sub-second argument came before.
                        InVarFound = True
                    Next

                    ' The argument list closes and the PL/SQL body opens with begin. The "); end;"
                    ' appended at the end closes that body.
                    CreateString &= ") as begin "
                    ' The column list is written in the same order as the VALUES list below: date,
                    ' milliseconds, microseconds, nanoseconds, then the fields. Column names come
                    ' from m_CompleteFieldNames, keyed by the raw names (m_DateTimeFieldName,
                    ' m_MilliSecondFieldName and so on, and df.DBFieldName). Those keys must be
                    ' present before this method runs.
                    CreateString &= "INSERT INTO " & m_TableNameCompleteFinal & " ("
                    ' InVarFound is reused for the column list, so it starts again at False.
                    InVarFound = False
                    ' The transaction column is the literal DBTransactionID, not a lookup in
                    ' m_CompleteFieldNames.
                    If m_EnableTransactionIDProcessing = True Then
                        CreateString &= "DBTransactionID"
                        InVarFound = True
                    End If
                    If m_UseDateAndTimeField = True Then
                        If InVarFound = True Then CreateString &= ", "
                        ' The INSERT uses the value stored under m_DateTimeFieldName in
                        ' m_CompleteFieldNames, converted with CStr, not m_DateTimeFieldName
                        ' itself.
                        CreateString &= CStr(m_CompleteFieldNames.Item(m_DateTimeFieldName))
                        InVarFound = True
                    End If

                    If m_UseMilliSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(m_MilliSecondFieldName))
                        InVarFound = True
                    End If
                    If m_UseMicroSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(m_MicroSecondFieldName))
                        InVarFound = True
                    End If
                    If m_UseNanoSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(m_NanoSecondFieldName))
                        InVarFound = True
                    End If

                    ' Field columns follow the sub-second columns in m_Fields order, the same
                    ' order as the arguments above.
                    For Each df In m_Fields
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(df.DBFieldName))
                        InVarFound = True
                    Next
                    CreateString &= ")"
                    CreateString &= " VALUES ("
                    InVarFound = False
                    ' The VALUES list mirrors the column list item for item: inDBTransactionID,
                    ' inDate, inMS, inUS, inNS, then inDataValue1 to N.
                    If m_EnableTransactionIDProcessing = True Then
                        CreateString &= "inDBTransactionID"
                        InVarFound = True
                    End If
                    If m_UseDateAndTimeField = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inDate"
                        InVarFound = True
                    End If
                    If m_UseMilliSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inMS"
                        InVarFound = True
                    End If
                    If m_UseMicroSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inUS"
                        InVarFound = True
                    End If
                    If m_UseNanoSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inNS"
                        InVarFound = True
                    End If
                    ' This loop repeats the inDataValue names by count rather than by walking
                    ' m_Fields again. It relies on the argument loop above having used exactly one
                    ' number per field in m_Fields order.
                    RV = m_Fields.GetLength(0)
                    z = 1
                    Do While z <= RV
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inDataValue" & z.ToString("0")
                        InVarFound = True
                        z = z + 1
                    Loop

                    ' Example with date on and one double field: CREATE OR REPLACE PROCEDURE P
                    ' (inDate timestamp, inDataValue1 float) as begin INSERT INTO T (D, A) VALUES
                    ' (inDate, inDataValue1); end; where P is the procedure, T the table and D and
                    ' A the stored column names.
                    CreateString &= "); end;"

                ElseIf m_Provider = DBProviderTypes.mySQL Then
                    ' The MySQL procedure takes IN arguments in this order: transaction ID, date,
                    ' milliseconds, microseconds, nanoseconds, then one per field. The parameters
                    ' added further down follow the same order.
                    CreateString = "CREATE PROCEDURE " & TempCreationProcName & " ("
                    ' InVarFound starts at False again in this branch, so the first IN argument
                    ' carries no comma.
                    Dim InVarFound As Boolean = False
                    If m_EnableTransactionIDProcessing = True Then
                        ' Each MySQL argument is declared with the IN keyword and a MySQL type,
                        ' INTEGER here.
                        CreateString &= "IN inDBTransactionID INTEGER"
                        InVarFound = True
                    End If
                    If m_UseDateAndTimeField = True Then
                        If InVarFound = True Then CreateString &= ", "
                        'fractional part of up to six digits (microseconds) for TIME, DATETIME, and TIMESTAMP values
                        If mySQLVersionLess57 = True Then
                            CreateString &= "IN inDate DATETIME"
                        Else
                            ' From MySQL 5.7 on, DATETIME(6) keeps microseconds for high
                            ' resolution and DATETIME(3) keeps milliseconds. Before 5.7 plain
                            ' DATETIME is used, which stores whole seconds.
                            If m_DateTimeFieldHighRes = True Then
                                CreateString &= "IN inDate DATETIME(6)"
                            Else
                                CreateString &= "IN inDate DATETIME(3)"
                            End If
                        End If
                        InVarFound = True
                    End If
                    If m_UseMilliSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "IN inMS INTEGER"
                        InVarFound = True
                    End If
                    If m_UseMicroSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "IN inUS INTEGER"
                        InVarFound = True
                    End If
                    If m_UseNanoSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "IN inNS INTEGER"
                        InVarFound = True
                    End If

                    ' MySQLPars is sized here, before the text loop. The parameter loop further
                    ' down fills one slot per field.
                    ReDim MySQLPars(m_Fields.GetLength(0) - 1)
                    z = 1
                    ' The field loop writes "IN inDataValueN" with a type chosen by df.DataType.
                    ' The VALUES list below repeats the same numbers by count.
                    For Each df In m_Fields
                        If InVarFound = True Then CreateString &= ", "
                        Select Case df.DataType
                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                ' BIT matches the DbType.Boolean parameter that the MySQL
                                ' parameter loop builds for the same field, with starting value
                                ' False.
                                CreateString &= "IN inDataValue" & z.ToString("0") & " BIT"
                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                ' DOUBLE is used for double precision and FLOAT for
                                ' SingleFloatData.
                                CreateString &= "IN inDataValue" & z.ToString("0") & " DOUBLE"
                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                CreateString &= "IN inDataValue" & z.ToString("0") & " FLOAT"
                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                CreateString &= "IN inDataValue" & z.ToString("0") & " INTEGER"
                            Case ClassOASProperties.DataTypeDBTypes.StringData
                                Dim textLength As Integer
                                ' textLength is a local copy, so the limit applied next does not
                                ' change df.TextLength.
                                textLength = df.TextLength
                                ' CHAR lengths are limited to the range 1 to m_MaxCharSize.
                                ' Example: TextLength 0 becomes CHAR(1). With m_MaxCharSize 255,
                                ' TextLength 300 becomes CHAR(255).
                                If textLength < 1 Then
                                    textLength = 1
                                ElseIf textLength > m_MaxCharSize Then
                                    textLength = m_MaxCharSize
                                End If
                                CreateString &= "IN inDataValue" & z.ToString("0") & " CHAR(" & textLength.ToString("0") & ")"
                            Case ClassOASProperties.DataTypeDBTypes.NChar
                                Dim textLength As Integer
                                textLength = df.TextLength
                                If textLength < 1 Then
                                    textLength = 1
                                ElseIf textLength > m_MaxCharSize Then
                                    textLength = m_MaxCharSize
                                End If
                                ' NCHAR uses the same 1 to m_MaxCharSize limit as CHAR. Example:
                                ' TextLength 20 gives NCHAR(20).
                                CreateString &= "IN inDataValue" & z.ToString("0") & " NCHAR(" & textLength.ToString("0") & ")"
                            Case ClassOASProperties.DataTypeDBTypes.Varchar
                                ' Varchar is not limited like CHAR. A TextLength below 1 or above
                                ' m_MaxVarcharSize switches the declaration to LONGTEXT. Example: 0
                                ' gives LONGTEXT and 50 gives VARCHAR(50).
                                If df.TextLength < 1 Or df.TextLength > m_MaxVarcharSize Then
                                    ' Example: with m_MaxVarcharSize 500, a TextLength of 600
                                    ' gives LONGTEXT and 120 gives VARCHAR(120).
                                    CreateString &= "IN inDataValue" & z.ToString("0") & " LONGTEXT"
                                Else
                                    CreateString &= "IN inDataValue" & z.ToString("0") & " VARCHAR(" & df.TextLength.ToString("0") & ")"
                                End If
                            Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                If df.TextLength < 1 Or df.TextLength > m_MaxVarcharSize Then
                                    ' An NVarchar field outside the range becomes LONGTEXT with
                                    ' character set utf8. Inside the range it becomes NVARCHAR(n).
                                    CreateString &= "IN inDataValue" & z.ToString("0") & " LONGTEXT CHARACTER SET utf8"
                                Else
                                    CreateString &= "IN inDataValue" & z.ToString("0") & " NVARCHAR(" & df.TextLength.ToString("0") & ")"
                                End If
                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                ' Date fields are declared plain DATETIME, whatever the server
                                ' version and m_DateTimeFieldHighRes. Only the group date argument
                                ' gets DATETIME(3) or DATETIME(6).
                                CreateString &= "IN inDataValue" & z.ToString("0") & " DATETIME"
                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                ' BIGINT, SMALLINT and TINYINT follow the widths of LongInteger,
                                ' ShortInteger and SByteInteger.
                                CreateString &= "IN inDataValue" & z.ToString("0") & " BIGINT"
                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                CreateString &= "IN inDataValue" & z.ToString("0") & " SMALLINT"
                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                CreateString &= "IN inDataValue" & z.ToString("0") & " TINYINT"
                        End Select

                        z = z + 1
                        InVarFound = True
                    Next

                    ' The procedure body is one INSERT statement with no BEGIN...END, so it has no
                    ' inner ";" and can be sent in a single command.
                    CreateString &= ") "

                    ' The column list order equals the IN argument order: transaction ID, date,
                    ' milliseconds, microseconds, nanoseconds, then fields.
                    CreateString &= "INSERT INTO " & m_TableNameCompleteFinal & " ("
                    InVarFound = False
                    If m_EnableTransactionIDProcessing = True Then
                        CreateString &= "DBTransactionID"
                        InVarFound = True
                    End If
                    If m_UseDateAndTimeField = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(m_DateTimeFieldName))
                        InVarFound = True
                    End If

                    If m_UseMilliSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(m_MilliSecondFieldName))
                        InVarFound = True
                    End If
                    If m_UseMicroSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(m_MicroSecondFieldName))
                        InVarFound = True
                    End If
                    If m_UseNanoSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(m_NanoSecondFieldName))
                        InVarFound = True
                    End If

                    For Each df In m_Fields
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= CStr(m_CompleteFieldNames.Item(df.DBFieldName))
                        InVarFound = True
                    Next
                    CreateString &= ")"
                    ' "Values(" opens the value list, which repeats the arguments in the same
                    ' order as the columns.
                    CreateString &= " Values("
                    InVarFound = False
                    If m_EnableTransactionIDProcessing = True Then
                        CreateString &= "inDBTransactionID"
                        InVarFound = True
                    End If
                    If m_UseDateAndTimeField = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inDate"
                        InVarFound = True
                    End If
                    If m_UseMilliSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inMS"
                        InVarFound = True
                    End If
                    If m_UseMicroSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inUS"
                        InVarFound = True
                    End If
                    If m_UseNanoSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inNS"
                        InVarFound = True
                    End If
                    ' The field values are written by count, inDataValue1 to inDataValueN, with N
                    ' the number of entries in m_Fields.
                    RV = m_Fields.GetLength(0)
                    z = 1
                    Do While z <= RV
                        If InVarFound = True Then CreateString &= ", "
                        CreateString &= "inDataValue" & z.ToString("0")
                        InVarFound = True
                        z = z + 1
                    Loop

                    ' Example with transaction ID and two fields: CREATE PROCEDURE P (IN
                    ' inDBTransactionID INTEGER, IN inDataValue1 DOUBLE, IN inDataValue2 INTEGER)
                    ' INSERT INTO T (DBTransactionID, A, B) Values(inDBTransactionID,
                    ' inDataValue1, inDataValue2);
                    CreateString &= ");"

                Else

                    ' The SqlParameter array is sized only for SQL Server. ODBC and MSAccess pass
                    ' through this branch but get no parameters in this method.
                    If m_Provider <> DBProviderTypes.ODBC AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                        ReDim sqlpars(m_Fields.GetLength(0) - 1)
                    End If

                    ' This text is built for every provider other than Oracle and MySQL, ODBC and
                    ' MSAccess included. The execution stage runs it only for SQL Server and SQL
                    ' Server Desktop.
                    CreateString = "CREATE PROCEDURE " & TempCreationProcName & " ("
                    Dim InVarFound As Boolean = False
                    If m_EnableTransactionIDProcessing = True Then
                        'used to pass in a commit identifier as an integer
                        'Sql Bulk Copy
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            ' With bulk copy on, the transaction ID becomes the first DataTable
                            ' column, of type Int32, mapped to the destination column
                            ' DBTransactionID.
                            If m_UseSQLBulkCopy = True Then
                                'create the data column
                                Dim col1 As New DataColumn("DBTransactionID", GetType(Int32))
                                'add the column
                                m_bulkCopyTable.Columns.Add(col1)
                                'add the mapping for bulkcopy (from what is in the table to what is in the bulkcopy table)
                                m_bulkCopy.ColumnMappings.Add("DBTransactionID", "DBTransactionID")
                            End If
                        End If
                        ' Firebird over ODBC declares arguments without the "@" prefix. Every
                        ' argument and VALUES entry in this branch checks the same condition, so
                        ' declarations and uses stay consistent.
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inDBTransactionID int"
                        Else
                            CreateString &= "@inDBTransactionID int"
                        End If
                        InVarFound = True
                    End If

                    ' The date becomes the next DataTable column, of type Date. The column order
                    ' stays transaction ID, date, milliseconds, microseconds, nanoseconds, then
                    ' fields.
                    If m_UseDateAndTimeField = True Then
                        'SQLBulkCopy
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            ' The DataTable column name is cleaned without wrapping. The mapping
                            ' goes from that column to the complete destination name, without the
                            ' end-character check. Both names are cleaned with
                            ' m_DataLogProviderType, not m_Provider.
                            If m_UseSQLBulkCopy = True Then
                                'create the data column
                                Dim col2 As New DataColumn(OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap), GetType(Date))
                                'add the column
                                m_bulkCopyTable.Columns.Add(col2)
                                'add the mapping for bulkcopy (from what is in the table to what is in the bulkcopy table)
                                m_bulkCopy.ColumnMappings.Add(OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap), OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck))
                            End If
                        End If
                        ' For Firebird the date argument is plain DateTime. On SQL Server, high
                        ' resolution uses DateTime2(7), with seven fractional digits, and
                        ' otherwise DateTime.
                        If InVarFound = True Then CreateString &= ", "
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inDate DateTime"
                        Else
                            ' m_DateTimeFieldHighRes also picks SqlDbType.DateTime2 for the date
                            ' parameter later, so the argument and the parameter types agree.
                            If m_DateTimeFieldHighRes = True Then
                                'SqlServer-HighRes (DateTime2(7))
                                CreateString &= "@inDate DateTime2(7)"
                            Else
                                CreateString &= "@inDate DateTime"
                            End If
                        End If
                        InVarFound = True
                    End If

                    If m_UseMilliSecondFieldName = True Then
                        'In SQL Bulk Copy
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            ' Milliseconds become an Int32 DataTable column, mapped from the
                            ' unwrapped name to the complete destination name like the date.
                            If m_UseSQLBulkCopy = True Then
                                'create the data column
                                Dim col3 As New DataColumn(OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap), GetType(Int32))
                                'add the column
                                m_bulkCopyTable.Columns.Add(col3)
                                'add the mapping for bulkcopy (from what is in the table to what is in the bulkcopy table)
                                m_bulkCopy.ColumnMappings.Add(OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap), OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck))
                            End If
                        End If
                        If InVarFound = True Then CreateString &= ", "
                        ' Example: with Firebird over ODBC the argument reads "inMS int";
                        ' otherwise it reads "@inMS int".
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inMS int"
                        Else
                            CreateString &= "@inMS int"
                        End If
                        InVarFound = True
                    End If
                    ' Microseconds and nanoseconds repeat the milliseconds pattern: one Int32
                    ' column and one mapping with bulk copy, and one int argument.
                    If m_UseMicroSecondFieldName = True Then
                        'In SQL Bulk Copy
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            If m_UseSQLBulkCopy = True Then
                                'create the data column
                                Dim col4 As New DataColumn(OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap), GetType(Int32))
                                'add the column
                                m_bulkCopyTable.Columns.Add(col4)
                                'add the mapping for bulkcopy (from what is in the table to what is in the bulkcopy table)
                                m_bulkCopy.ColumnMappings.Add(OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap), OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck))
                            End If
                        End If

                        If InVarFound = True Then CreateString &= ", "
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inUS int"
                        Else
                            CreateString &= "@inUS int"
                        End If
                        InVarFound = True
                    End If
                    If m_UseNanoSecondFieldName = True Then
                        'In SQL Bulk Copy
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            If m_UseSQLBulkCopy = True Then
                                'create the data column
                                Dim col5 As New DataColumn(OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap), GetType(Int32))
                                'add the column
                                m_bulkCopyTable.Columns.Add(col5)
                                'add the mapping for bulkcopy (from what is in the table to what is in the bulkcopy table)
                                m_bulkCopy.ColumnMappings.Add(OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap), OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck))
                            End If
                        End If

                        If InVarFound = True Then CreateString &= ", "
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inNS int"
                        Else
                            CreateString &= "@inNS int"
                        End If
                        InVarFound = True
                    End If

                    ' z numbers the inDataValue arguments from 1. Unlike the Oracle and MySQL
                    ' loops, the comma test sits inside each Case.
                    z = 1
                    Dim tstr As String
                    For Each df In m_Fields
                        ' tstr is the unwrapped cleaned name of the field. It is used both as the
                        ' DataTable column name and as the mapping source, so the two always
                        ' agree.
                        tstr = OASDataLog.CleanDBFieldName(df.DBFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap)
                        ' Each Case works in the same order: it adds a typed DataTable column when
                        ' bulk copy applies, writes the comma if needed, then writes the argument
                        ' with its type.
                        Select Case df.DataType
                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    ' Boolean fields get a Boolean DataTable column and a bit
                                    ' argument.
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(Boolean)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " bit"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " bit"
                                End If
                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(Double)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " float"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " float"
                                End If
                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(Single)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " real"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " real"
                                End If
                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(Int32)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " int"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " int"
                                End If
                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.StringData
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    ' StringData is a String column in the DataTable. The length
                                    ' limit below applies only to the argument text.
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(String)))
                                End If

                                If InVarFound = True Then CreateString &= ", "

                                Dim textLength As Integer
                                textLength = df.TextLength
                                ' On SQL Server, StringData is declared nvarchar and limited to 1
                                ' to m_MaxVarcharSize. NChar below is limited to m_MaxCharSize
                                ' instead.
                                If textLength < 1 Then
                                    textLength = 1
                                ElseIf textLength > m_MaxVarcharSize Then
                                    ' Example: with m_MaxVarcharSize 4000, a TextLength of 5000
                                    ' gives nvarchar(4000) and 0 gives nvarchar(1).
                                    textLength = m_MaxVarcharSize
                                End If

                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " nvarchar(" & textLength.ToString("0") & ")"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " nvarchar(" & textLength.ToString("0") & ")"
                                End If
                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.NChar
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(String)))
                                End If

                                If InVarFound = True Then CreateString &= ", "

                                Dim textLength As Integer
                                textLength = df.TextLength
                                If textLength < 1 Then
                                    textLength = 1
                                ElseIf textLength > m_MaxCharSize Then
                                    ' Example: with m_MaxCharSize 255, a TextLength of 0 gives
                                    ' nchar(1) and 300 gives nchar(255).
                                    textLength = m_MaxCharSize
                                End If

                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " nchar(" & textLength.ToString("0") & ")"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " nchar(" & textLength.ToString("0") & ")"
                                End If
                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.Varchar
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(String)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                Dim RV2 As String
                                ' RV2 starts as the declared length in text form, for example
                                ' "40", and becomes MAX when the length is out of range.
                                RV2 = df.TextLength.ToString("0")
                                ' A length outside 1 to m_MaxVarcharSize declares the argument as
                                ' varchar(MAX). Example: TextLength 0 gives varchar(MAX) and 40
                                ' gives varchar(40).
                                If df.TextLength < 1 Or df.TextLength > m_MaxVarcharSize Then
                                    RV2 = "MAX"
                                End If
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " varchar(" & RV2 & ")"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " varchar(" & RV2 & ")"
                                End If

                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(String)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                Dim RV2 As String
                                RV2 = df.TextLength.ToString("0")
                                ' NVarchar uses the same range test as Varchar, giving
                                ' nvarchar(MAX) or nvarchar(n).
                                If df.TextLength < 1 Or df.TextLength > m_MaxVarcharSize Then
                                    RV2 = "MAX"
                                End If
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " nvarchar(" & RV2 & ")"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " nvarchar(" & RV2 & ")"
                                End If

                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(Date)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " DateTime"
                                Else
                                    ' Date fields use the same high-resolution choice as the group
                                    ' date argument: DateTime2(7) or DateTime.
                                    If m_DateTimeFieldHighRes = True Then
                                        'SqlServer-HighRes (DateTime2(7))
                                        CreateString &= "@inDataValue" & z.ToString("0") & " DateTime2(7)"
                                    Else
                                        CreateString &= "@inDataValue" & z.ToString("0") & " DateTime"
                                    End If
                                End If

                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(Int64)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                ' On MSAccess, LongInteger is declared as int, not bigint.
                                If m_Provider = DBProviderTypes.MSAccess Then
                                    CreateString &= "@inDataValue" & z.ToString("0") & " int"
                                ElseIf m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " bigint"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " bigint"
                                End If

                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(Int16)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " smallint"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " smallint"
                                End If
                                InVarFound = True
                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                'In SQL Bulk Copy
                                If m_UseSQLBulkCopy = True AndAlso (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    ' SByteInteger gets an SByte DataTable column while its
                                    ' argument is declared tinyint.
                                    m_bulkCopyTable.Columns.Add(New DataColumn(tstr, GetType(SByte)))
                                End If

                                If InVarFound = True Then CreateString &= ", "
                                If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                    CreateString &= "inDataValue" & z.ToString("0") & " tinyint"
                                Else
                                    CreateString &= "@inDataValue" & z.ToString("0") & " tinyint"
                                End If
                                InVarFound = True
                        End Select

                        ' One bulk mapping is added per field, after its DataTable column. The
                        ' mappings end up in the same order as the columns.
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            If m_UseSQLBulkCopy = True Then
                                'add the mapping for bulkcopy (from what is in the table to what is in the bulkcopy table)
                                m_bulkCopy.ColumnMappings.Add(tstr, OASDataLog.CleanDBFieldName(df.DBFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck))
                            End If
                        End If
                        ' z advances for every field, so the argument numbers line up with the
                        ' VALUES loop that counts to m_Fields.GetLength(0).
                        z = z + 1
                    Next

                    ' A T-SQL procedure body can be a single statement after AS, so no BEGIN...END
                    ' is written.
                    CreateString &= ") AS "

                    ' Both branches of this If write the same column list: DBTransactionID, the
                    ' stored names of the date and sub-second fields, then the stored name of each
                    ' field.
                    If m_Provider = DBProviderTypes.ODBC Then
                        InVarFound = False
                        CreateString &= "INSERT INTO " & m_TableNameCompleteFinal & " ("
                        If m_EnableTransactionIDProcessing = True Then
                            CreateString &= "DBTransactionID"
                            InVarFound = True
                        End If
                        If m_UseDateAndTimeField = True Then
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(m_DateTimeFieldName))
                            InVarFound = True
                        End If

                        If m_UseMilliSecondFieldName = True Then
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(m_MilliSecondFieldName))
                            InVarFound = True
                        End If
                        If m_UseMicroSecondFieldName = True Then
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(m_MicroSecondFieldName))
                            InVarFound = True
                        End If
                        If m_UseNanoSecondFieldName = True Then
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(m_NanoSecondFieldName))
                            InVarFound = True
                        End If

                        For Each df In m_Fields
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(df.DBFieldName))
                            InVarFound = True
                        Next
                    Else
                        InVarFound = False
                        CreateString &= "INSERT INTO " & m_TableNameCompleteFinal & " ("
                        If m_EnableTransactionIDProcessing = True Then
                            CreateString &= "DBTransactionID"
                            InVarFound = True
                        End If
                        If m_UseDateAndTimeField = True Then
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(m_DateTimeFieldName))
                            InVarFound = True
                        End If

                        If m_UseMilliSecondFieldName = True Then
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(m_MilliSecondFieldName))
                            InVarFound = True
                        End If
                        If m_UseMicroSecondFieldName = True Then
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(m_MicroSecondFieldName))
                            InVarFound = True
                        End If
                        If m_UseNanoSecondFieldName = True Then
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(m_NanoSecondFieldName))
                            InVarFound = True
                        End If

                        For Each df In m_Fields
                            If InVarFound = True Then CreateString &= ", "
                            CreateString &= CStr(m_CompleteFieldNames.Item(df.DBFieldName))
                            InVarFound = True
                        Next
                    End If
                    CreateString &= ")"
                    CreateString &= " VALUES ("
                    InVarFound = False
                    If m_EnableTransactionIDProcessing = True Then
                        ' Each value uses the same prefix rule as its declaration: no "@" for
                        ' Firebird over ODBC, "@" for every other case.
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inDBTransactionID"
                        Else
                            CreateString &= "@inDBTransactionID"
                        End If
                        InVarFound = True
                    End If
                    If m_UseDateAndTimeField = True Then
                        If InVarFound = True Then CreateString &= ", "
                        If m_LoggingType = LoggingTypeTypes.Merlin Then
                            ' For Merlin the date is cast to SQL Server SMALLDATETIME, which
                            ' stores whole minutes and rounds the seconds. Example: 10:15:31 is
                            ' stored as 10:16:00 and 10:15:29 as 10:15:00. The milliseconds and
                            ' finer values are dropped from that column.
                            CreateString &= "CAST(@inDate As SMALLDATETIME)"
                        Else
                            If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                                CreateString &= "inDate"
                            Else
                                CreateString &= "@inDate"
                            End If
                        End If
                        InVarFound = True
                    End If
                    If m_UseMilliSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inMS"
                        Else
                            CreateString &= "@inMS"
                        End If
                        InVarFound = True
                    End If
                    If m_UseMicroSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inUS"
                        Else
                            CreateString &= "@inUS"
                        End If
                        InVarFound = True
                    End If
                    If m_UseNanoSecondFieldName = True Then
                        If InVarFound = True Then CreateString &= ", "
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inNS"
                        Else
                            CreateString &= "@inNS"
                        End If
                        InVarFound = True
                    End If

                    ' Example: a date and two fields give VALUES (@inDate, @inDataValue1,
                    ' @inDataValue2).
                    RV = m_Fields.GetLength(0)
                    z = 1
                    Do While z <= RV
                        If InVarFound = True Then CreateString &= ", "
                        If m_Provider = DBProviderTypes.ODBC And SetFirebird = True Then
                            CreateString &= "inDataValue" & z.ToString("0")
                        Else
                            CreateString &= "@inDataValue" & z.ToString("0")
                        End If
                        InVarFound = True
                        z = z + 1
                    Loop
                    ' Example of the finished text: CREATE PROCEDURE P (@inDate DateTime,
                    ' @inDataValue1 float) AS INSERT INTO T (D, A) VALUES (@inDate,
                    ' @inDataValue1).
                    CreateString &= ")"
                End If
            Else
                ' In stored procedure logging mode only the arrays are sized. CreateString is
                ' never assigned on this path, and every place that runs it is guarded by
                ' m_StoredProcedureLogging = False.
                If m_Provider = DBProviderTypes.Oracle Then
                    ' Sizing from m_Fields gives the parameter loop one slot per field, even
                    ' though no CREATE text is built in this mode.
                    ReDim oraclepars(m_Fields.GetLength(0) - 1)
                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ReDim sqlpars(m_Fields.GetLength(0) - 1)
                ElseIf m_Provider = DBProviderTypes.mySQL Then
                    ReDim MySQLPars(m_Fields.GetLength(0) - 1)
                End If
            End If

            ' Parameters are cleared before they are added again. Without this, a repeat call
            ' would add a second copy of every name to m_SQLcmd, m_OracleCmd or m_mySQLCmd. Errors
            ' from Clear are ignored.
            Try
                ' For MySQL the collection is already empty, because the command was just created.
                ' The Clear matters for m_SQLcmd and m_OracleCmd, which persist between calls.
                If m_Provider = DBProviderTypes.mySQL Then
                    m_mySQLCmd.Parameters.Clear()
                ElseIf m_Provider <> DBProviderTypes.ODBC Then
                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        m_SQLcmd.Parameters.Clear()
                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                        m_OracleCmd.Parameters.Clear()
                    End If
                End If
            Catch ex As Exception
            End Try

            ' The Oracle parameters of m_OracleCmd, in the same order as the procedure arguments.
            ' Failures in this block other than a field parameter Add go to the outer catch, which
            ' removes the connection.
            If m_Provider = DBProviderTypes.Oracle Then

                ' Oracle parameter stage: parameters go onto m_OracleCmd in argument order, first
                ' transaction ID, date and sub-second values, then the fields.
                Try

                    If m_EnableTransactionIDProcessing = True Then
                        oraclepara = New OracleParameter
                        ' Parameter names follow the mode. In stored procedure logging mode they
                        ' are the user's own field names. Otherwise they are the in* names of the
                        ' generated procedure. Oracle names carry no prefix; the SQL Server names
                        ' carry "@" and the MySQL names "?".
                        If m_StoredProcedureLogging = True Then
                            oraclepara.ParameterName = "DBTransactionID"
                        Else
                            oraclepara.ParameterName = "inTransactionID"
                        End If
                        oraclepara.DbType = DbType.Int32
                        ' The transaction ID starts at 0. The date and sub-second parameters get
                        ' no starting value here.
                        oraclepara.Value = 0
                        oraclepara.Direction = ParameterDirection.Input
                        m_OracleCmd.Parameters.Add(oraclepara)
                    End If

                    If m_UseDateAndTimeField = True Then
                        ' The date parameter sets OracleDbType directly, while the other Oracle
                        ' parameters set DbType.
                        oraclepara_i_DateTimeField = New OracleParameter
                        If m_StoredProcedureLogging = True Then
                            oraclepara_i_DateTimeField.ParameterName = m_DateTimeFieldName
                        Else
                            oraclepara_i_DateTimeField.ParameterName = "inDate"
                        End If
                        ' Both branches use TimeStamp. Precision 6 is set only when there is no
                        ' milliseconds field and high resolution is on.
                        If m_UseMilliSecondFieldName = True Then
                            ' With a milliseconds field present, Precision keeps its default even
                            ' when high resolution is on.
                            oraclepara_i_DateTimeField.OracleDbType = OracleDbType.TimeStamp
                        Else
                            oraclepara_i_DateTimeField.OracleDbType = OracleDbType.TimeStamp
                            If m_DateTimeFieldHighRes = True Then
                                'Oracle High Res specifies microseconds
                                oraclepara_i_DateTimeField.Precision = 6
                            End If
                        End If
                        oraclepara_i_DateTimeField.Direction = ParameterDirection.Input
                        m_OracleCmd.Parameters.Add(oraclepara_i_DateTimeField)
                    End If
                    If m_UseMilliSecondFieldName = True Then
                        oraclepara_i_DateTimeField_Milliseconds = New OracleParameter
                        If m_StoredProcedureLogging = True Then
                            oraclepara_i_DateTimeField_Milliseconds.ParameterName = m_MilliSecondFieldName
                        Else
                            oraclepara_i_DateTimeField_Milliseconds.ParameterName = "inMS"
                        End If
                        ' Milliseconds, microseconds and nanoseconds are Int16 on m_OracleCmd. The
                        ' bulk parameters for the same values are Int32.
                        oraclepara_i_DateTimeField_Milliseconds.DbType = DbType.Int16
                        oraclepara_i_DateTimeField_Milliseconds.Direction = ParameterDirection.Input
                        m_OracleCmd.Parameters.Add(oraclepara_i_DateTimeField_Milliseconds)
                    End If
                    If m_UseMicroSecondFieldName = True Then
                        oraclepara_i_DateTimeField_Microseconds = New OracleParameter
                        If m_StoredProcedureLogging = True Then
                            oraclepara_i_DateTimeField_Microseconds.ParameterName = m_MicroSecondFieldName
                        Else
                            oraclepara_i_DateTimeField_Microseconds.ParameterName = "inUS"
                        End If
                        oraclepara_i_DateTimeField_Microseconds.DbType = DbType.Int16
                        oraclepara_i_DateTimeField_Microseconds.Direction = ParameterDirection.Input
                        m_OracleCmd.Parameters.Add(oraclepara_i_DateTimeField_Microseconds)
                    End If
                    If m_UseNanoSecondFieldName = True Then
                        oraclepara_i_DateTimeField_Nanoseconds = New OracleParameter
                        If m_StoredProcedureLogging = True Then
                            oraclepara_i_DateTimeField_Nanoseconds.ParameterName = m_NanoSecondFieldName
                        Else
                            oraclepara_i_DateTimeField_Nanoseconds.ParameterName = "inNS"
                        End If
                        oraclepara_i_DateTimeField_Nanoseconds.DbType = DbType.Int16
                        oraclepara_i_DateTimeField_Nanoseconds.Direction = ParameterDirection.Input
                        m_OracleCmd.Parameters.Add(oraclepara_i_DateTimeField_Nanoseconds)
                    End If
                    ' z is a zero-based index into oraclepars. The parameter name uses z + 1, so
                    ' slot 0 binds to inDataValue1.
                    z = 0

                    ' For each field the loop creates a parameter, names it, sets its type and
                    ' starting value, then adds it inside its own Try.
                    For Each df In m_Fields

                        ' Slot z receives a new parameter on every call, so no parameter object
                        ' from an earlier call is reused.
                        oraclepars(z) = New OracleParameter

                        If m_StoredProcedureLogging = True Then
                            ' In logging mode the parameter carries the raw field name, which must
                            ' match the matching argument of the user's procedure.
                            oraclepars(z).ParameterName = df.DBFieldName
                        Else
                            oraclepars(z).ParameterName = "inDataValue" & (z + 1).ToString("0")
                        End If

                        Select Case df.DataType
                            ' Boolean is sent to Oracle as Int16 with an initial 0, in line with
                            ' the integer type declared for the procedure argument.
                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                oraclepars(z).DbType = DbType.Int16
                                ' Boolean values start as 0, in line with the integer argument.
                                oraclepars(z).Value = 0
                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                oraclepars(z).DbType = DbType.Double
                                oraclepars(z).Value = 0.0#
                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                oraclepars(z).DbType = DbType.Single
                                ' SingleFloatData gets the Double literal 0.0 as its starting
                                ' value, with DbType.Single.
                                oraclepars(z).Value = 0.0#
                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                oraclepars(z).DbType = DbType.Int32
                                oraclepars(z).Value = 0
                            ' StringData and NChar both become fixed-length strings. Their size is
                            ' limited to the range 1 to m_MaxCharSize. Example: TextLength 0
                            ' becomes 1; with m_MaxCharSize 255, a length of 300 becomes 255.
                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar
                                Dim textLength As Integer
                                textLength = df.TextLength
                                If textLength < 1 Then
                                    textLength = 1
                                ElseIf textLength > m_MaxCharSize Then
                                    textLength = m_MaxCharSize
                                End If
                                oraclepars(z).DbType = DbType.StringFixedLength
                                oraclepars(z).Size = textLength
                                ' Fixed-length text parameters start as an empty string with Size
                                ' already limited.
                                oraclepars(z).Value = ""
                            Case ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                oraclepars(z).DbType = DbType.String
                                ' Varchar and NVarchar get an explicit Size only when TextLength
                                ' is between 1 and m_MaxVarcharSize. Outside that range Size is
                                ' left at the provider default, instead of being limited as the
                                ' fixed-length types are.
                                If df.TextLength >= 1 And df.TextLength <= m_MaxVarcharSize Then
                                    ' Example: with m_MaxVarcharSize 4000, a TextLength of 50
                                    ' gives Size 50, while a TextLength of 0 leaves Size unset.
                                    oraclepars(z).Size = df.TextLength
                                End If
                                oraclepars(z).Value = ""
                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                oraclepars(z).DbType = DbType.DateTime
                                ' Date.MinValue, like the other values set in this Select, is only
                                ' the starting value of the parameter.
                                oraclepars(z).Value = Date.MinValue
                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                oraclepars(z).DbType = DbType.Int64
                                oraclepars(z).Value = 0
                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                oraclepars(z).DbType = DbType.Int16
                                oraclepars(z).Value = 0
                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                'Oracle doesn't support tiny int, so change to int16
                                oraclepars(z).DbType = DbType.Int16
                                oraclepars(z).Value = 0
                        End Select

                        ' Every field parameter is added inside its own Try so a failure can be
                        ' reported as a parameter error under its own number. This path does not
                        ' remove the shared connection. It first marks this group's m_InstanceGUID
                        ' as no longer using the connection. It then closes the connection only if
                        ' no other registered name still holds True. Other logging groups on the
                        ' same m_DBConnectionNumber keep their open connection when only this
                        ' group fails.
                        Try
                            ' Direction is set inside the Try, so an error there is also reported
                            ' as failure 002.
                            oraclepars(z).Direction = ParameterDirection.Input
                            m_OracleCmd.Parameters.Add(oraclepars(z))
                        Catch ex As Exception
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                AddWriteValue(m_TagForErrors, 8)
                                If m_LogTransactionsDataLog = True Then
                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                End If
                            End If
                            ' Failure 002 covers only the Direction and Add of a field parameter.
                            ' The other Oracle parameters fall to failure 003.
                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 002", 2, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                            m_SystemErrorCreateStoredProcedure2 = True
                            m_NeedsClearTableSystemErrors = True

                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastTimeOpenedDBWithError = Date.UtcNow

                            SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        Dim DBConn As ClassSQLDatabaseConnection
                                        DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                        DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                        ' The close is attempted only from Open or
                                        ' PendingConnection. A connection already in any other
                                        ' state is left as it is, but this group is still marked
                                        ' as not using it.
                                        If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                            Dim closeit As Boolean
                                            closeit = True
                                            ' One True value among DBConnNames is enough to leave
                                            ' the connection open. The loop stops at the first
                                            ' one. If the dictionary is empty, or every value is
                                            ' False, closeit stays True and the connection is
                                            ' closed.
                                            For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                If CBool(ConnNameState) = True Then
                                                    closeit = False
                                                    Exit For
                                                End If
                                            Next
                                            If closeit = True Then
                                                Try
                                                    ' SetState records Closed with this group's
                                                    ' m_InstanceGUID before OracleCn or SQLCn is closed.
                                                    ' Both calls share one Try, so a failing SetState
                                                    ' skips the Close.
                                                    DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                    DBConn.SQLCn.Close()
                                                Catch thisex As Exception
                                                End Try
                                            End If
                                        End If
                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                        ' The Oracle case repeats the SQL Server steps: it marks
                                        ' this group False and closes OracleCn only when no other
                                        ' name holds True.
                                        Dim DBConn As ClassOracleDatabaseConnection
                                        DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                        DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                        If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                            Dim closeit As Boolean
                                            closeit = True
                                            For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                If CBool(ConnNameState) = True Then
                                                    closeit = False
                                                    Exit For
                                                End If
                                            Next
                                            If closeit = True Then
                                                Try
                                                    DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                    DBConn.OracleCn.Close()
                                                Catch thisex As Exception
                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            End SyncLock

                            Dim A As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                            Else
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                            End If
                            SyncLock (AlarmsToProcessQueue)
                                AlarmsToProcessQueue.Enqueue(A)
                            End SyncLock
                            m_LastAlarmState = True

                            ' Exit Sub leaves m_OracleCmd with only the parameters added so far,
                            ' and Prepare is never reached in this call.
                            Exit Sub
                        End Try

                        ' z moves to the next slot only after a successful Add, because a failure
                        ' leaves the method.
                        z = z + 1

                    Next
                    ' Recovery report for the Oracle parameter stage, logged once after an earlier
                    ' failure.
                    If m_SystemErrorCreateStoredProcedure3 = True Then
                        m_SystemErrorCreateStoredProcedure3 = False
                        LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 003", 3, "ClassDBConn: CreateStoredProc: Creating Stored Procedure: Logging Group: " & m_Name, False, False, "")
                    End If
                Catch ex As Exception
                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                        AddWriteValue(m_TagForErrors, 8)
                        If m_LogTransactionsDataLog = True Then
                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                        End If
                    End If

                    ' The catch-all failure of the Oracle stage logs under 003, the same number as
                    ' its recovery entry.
                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 003", 3, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                    m_SystemErrorCreateStoredProcedure3 = True
                    m_NeedsClearTableSystemErrors = True

                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                    m_LastTimeOpenedDBWithError = Date.UtcNow

                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                        ' A failure outside the per-parameter Try, for example while adding the
                        ' date or sub-second parameters, lands here. This path closes and removes
                        ' the shared connection entry without checking DBConnNames.
                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                Dim DBConn As ClassSQLDatabaseConnection
                                DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                'need to close
                                Try
                                    If DBConn.SQLCn IsNot Nothing Then
                                        DBConn.SQLCn.Close()
                                    End If
                                Catch
                                End Try
                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                Dim DBConn As ClassOracleDatabaseConnection
                                DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                'need to close
                                Try
                                    If DBConn.OracleCn IsNot Nothing Then
                                        DBConn.OracleCn.Close()
                                    End If
                                Catch
                                End Try
                            End If
                            ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                        End If
                    End SyncLock

                    Dim A As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                    Else
                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                    End If
                    SyncLock (AlarmsToProcessQueue)
                        AlarmsToProcessQueue.Enqueue(A)
                    End SyncLock
                    m_LastAlarmState = True

                    Exit Sub
                End Try

            ElseIf m_Provider = DBProviderTypes.mySQL Then

                ' MySQL parameter stage. The inner catches here do not touch the shared connection
                ' table or m_mySQLConn; only the outer catch of this stage closes m_mySQLConn.
                Try

                    ' MySQL parameter names use the "?" prefix. They must match the IN argument
                    ' names of the generated procedure, or the user's field names in stored
                    ' procedure logging mode.
                    If m_EnableTransactionIDProcessing = True Then
                        MySQLPara = New MySqlParameter
                        If m_StoredProcedureLogging = True Then
                            ' Every MySQL parameter name built here starts with "?", followed by
                            ' either the user's field name or the generated argument name.
                            MySQLPara.ParameterName = "?DBTransactionID"
                        Else
                            MySQLPara.ParameterName = "?inDBTransactionID"
                        End If
                        MySQLPara.DbType = DbType.Int32

                        Try
                            MySQLPara.Direction = ParameterDirection.Input
                            ' The transaction ID parameter starts at 0.
                            MySQLPara.Value = 0
                            m_mySQLCmd.Parameters.Add(MySQLPara)
                        Catch ex As Exception
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                AddWriteValue(m_TagForErrors, 8)
                                If m_LogTransactionsDataLog = True Then
                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                End If
                            End If

                            ' Failure 004 is used for both the transaction ID and the date
                            ' parameter.
                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 004", 4, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                            m_SystemErrorCreateStoredProcedure4 = True
                            m_NeedsClearTableSystemErrors = True

                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastTimeOpenedDBWithError = Date.UtcNow

                            Dim A As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                            Else
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                            End If
                            SyncLock (AlarmsToProcessQueue)
                                AlarmsToProcessQueue.Enqueue(A)
                            End SyncLock
                            m_LastAlarmState = True

                            ' Exit Sub here leaves the remaining parameters unadded and
                            ' m_mySQLConn open.
                            Exit Sub
                        End Try
                    End If

                    If m_UseDateAndTimeField = True Then
                        MySQLPara_i_DateTime = New MySqlParameter
                        If m_StoredProcedureLogging = True Then
                            MySQLPara_i_DateTime.ParameterName = "?" & m_DateTimeFieldName
                        Else
                            MySQLPara_i_DateTime.ParameterName = "?inDate"
                        End If
                        MySQLPara_i_DateTime.DbType = DbType.DateTime

                        Try
                            MySQLPara_i_DateTime.Direction = ParameterDirection.Input
                            ' The date parameter starts with the current time, UTC or local
                            ' according to TimeStampIsUTC.
                            If TimeStampIsUTC Then
                                MySQLPara_i_DateTime.Value = Date.UtcNow
                            Else
                                MySQLPara_i_DateTime.Value = Date.Now
                            End If
                            ' The date parameter is added with DbType.DateTime and the current
                            ' time as its starting value.
                            m_mySQLCmd.Parameters.Add(MySQLPara_i_DateTime)
                        Catch ex As Exception
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                AddWriteValue(m_TagForErrors, 8)
                                If m_LogTransactionsDataLog = True Then
                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                End If
                            End If

                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 004", 4, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                            m_SystemErrorCreateStoredProcedure4 = True
                            m_NeedsClearTableSystemErrors = True

                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastTimeOpenedDBWithError = Date.UtcNow

                            Dim A As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                            Else
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                            End If
                            SyncLock (AlarmsToProcessQueue)
                                AlarmsToProcessQueue.Enqueue(A)
                            End SyncLock
                            m_LastAlarmState = True

                            Exit Sub
                        End Try
                    End If

                    If m_UseMilliSecondFieldName = True Then
                        MySQLPara_i_Milliseconds = New MySqlParameter
                        If m_StoredProcedureLogging = True Then
                            MySQLPara_i_Milliseconds.ParameterName = "?" & m_MilliSecondFieldName
                        Else
                            MySQLPara_i_Milliseconds.ParameterName = "?inMS"
                        End If
                        ' Sub-second parameters are Int32 on MySQL and start at 0.
                        MySQLPara_i_Milliseconds.DbType = DbType.Int32

                        Try
                            MySQLPara_i_Milliseconds.Direction = ParameterDirection.Input
                            MySQLPara_i_Milliseconds.Value = 0
                            m_mySQLCmd.Parameters.Add(MySQLPara_i_Milliseconds)
                        Catch ex As Exception
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                AddWriteValue(m_TagForErrors, 8)
                                If m_LogTransactionsDataLog = True Then
                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                End If
                            End If

                            ' Milliseconds report as 005, microseconds as 006 and nanoseconds as
                            ' 007, each with its own flag.
                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 005", 5, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                            m_SystemErrorCreateStoredProcedure5 = True
                            m_NeedsClearTableSystemErrors = True

                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastTimeOpenedDBWithError = Date.UtcNow

                            Dim A As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                            Else
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                            End If
                            SyncLock (AlarmsToProcessQueue)
                                AlarmsToProcessQueue.Enqueue(A)
                            End SyncLock
                            m_LastAlarmState = True

                            Exit Sub
                        End Try
                    End If

                    If m_UseMicroSecondFieldName = True Then
                        MySQLPara_i_Microseconds = New MySqlParameter
                        If m_StoredProcedureLogging = True Then
                            MySQLPara_i_Microseconds.ParameterName = "?" & m_MicroSecondFieldName
                        Else
                            MySQLPara_i_Microseconds.ParameterName = "?inUS"
                        End If
                        MySQLPara_i_Microseconds.DbType = DbType.Int32

                        Try
                            MySQLPara_i_Microseconds.Direction = ParameterDirection.Input
                            MySQLPara_i_Microseconds.Value = 0
                            m_mySQLCmd.Parameters.Add(MySQLPara_i_Microseconds)
                        Catch ex As Exception
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                AddWriteValue(m_TagForErrors, 8)
                                If m_LogTransactionsDataLog = True Then
                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                End If
                            End If

                            ' Failure 006 marks the microseconds parameter; like the other inner
                            ' MySQL catches, it leaves the connection alone.
                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 006", 6, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                            m_SystemErrorCreateStoredProcedure6 = True
                            m_NeedsClearTableSystemErrors = True

                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastTimeOpenedDBWithError = Date.UtcNow

                            Dim A As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                            Else
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                            End If
                            SyncLock (AlarmsToProcessQueue)
                                AlarmsToProcessQueue.Enqueue(A)
                            End SyncLock
                            m_LastAlarmState = True

                            Exit Sub
                        End Try
                    End If

                    If m_UseNanoSecondFieldName = True Then
                        MySQLPara_i_Nanoseconds = New MySqlParameter
                        If m_StoredProcedureLogging = True Then
                            MySQLPara_i_Nanoseconds.ParameterName = "?" & m_NanoSecondFieldName
                        Else
                            MySQLPara_i_Nanoseconds.ParameterName = "?inNS"
                        End If
                        MySQLPara_i_Nanoseconds.DbType = DbType.Int32

                        Try
                            MySQLPara_i_Nanoseconds.Direction = ParameterDirection.Input
                            MySQLPara_i_Nanoseconds.Value = 0
                            m_mySQLCmd.Parameters.Add(MySQLPara_i_Nanoseconds)
                        Catch ex As Exception
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                AddWriteValue(m_TagForErrors, 8)
                                If m_LogTransactionsDataLog = True Then
                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                End If
                            End If

                            ' Failure 007 marks the nanoseconds parameter.
                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 007", 7, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                            m_SystemErrorCreateStoredProcedure7 = True
                            m_NeedsClearTableSystemErrors = True

                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastTimeOpenedDBWithError = Date.UtcNow

                            Dim A As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                            Else
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                            End If
                            SyncLock (AlarmsToProcessQueue)
                                AlarmsToProcessQueue.Enqueue(A)
                            End SyncLock
                            m_LastAlarmState = True

                            Exit Sub
                        End Try
                    End If

                    ' Same scheme as Oracle: a zero-based z indexes MySQLPars, and z + 1 names the
                    ' inDataValue argument.
                    z = 0
                    ' Each field gets slot z and the name ?inDataValue followed by z + 1. Example:
                    ' the third field, z = 2, gives ?inDataValue3.
                    For Each df In m_Fields
                        MySQLPars(z) = New MySqlParameter

                        If m_StoredProcedureLogging = True Then
                            MySQLPars(z).ParameterName = "?" & df.DBFieldName
                        Else
                            MySQLPars(z).ParameterName = "?inDataValue" & (z + 1).ToString("0")
                        End If

                        Select Case df.DataType
                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                MySQLPars(z).DbType = DbType.Boolean
                                MySQLPars(z).Value = False    'use a bit so we can let it be null
                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                MySQLPars(z).DbType = DbType.Double
                                ' Single and double fields both start at 0.0.
                                MySQLPars(z).Value = 0.0
                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                MySQLPars(z).DbType = DbType.Single
                                MySQLPars(z).Value = 0.0
                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                MySQLPars(z).DbType = DbType.Int32
                                MySQLPars(z).Value = 0
                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar
                                Dim textLength As Integer
                                textLength = df.TextLength
                                If textLength < 1 Then
                                    textLength = 1
                                ElseIf textLength > m_MaxCharSize Then
                                    textLength = m_MaxCharSize
                                End If
                                ' StringData and NChar become fixed-length strings with Size
                                ' limited to 1 to m_MaxCharSize, the same limit as the CHAR and
                                ' NCHAR arguments declared for the MySQL procedure.
                                MySQLPars(z).DbType = DbType.StringFixedLength
                                MySQLPars(z).Size = textLength
                                MySQLPars(z).Value = ""
                            ' Varchar and NVarchar share DbType.String. Size is set only inside 1
                            ' to m_MaxVarcharSize, where the argument is VARCHAR(n) or
                            ' NVARCHAR(n); outside it the argument is LONGTEXT.
                            Case ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                MySQLPars(z).DbType = DbType.String
                                If df.TextLength >= 1 And df.TextLength <= m_MaxVarcharSize Then
                                    MySQLPars(z).Size = df.TextLength
                                End If
                                MySQLPars(z).Value = ""
                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                MySQLPars(z).DbType = DbType.DateTime
                                ' Date fields start at Date.MinValue.
                                MySQLPars(z).Value = Date.MinValue
                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                MySQLPars(z).DbType = DbType.Int64
                                MySQLPars(z).Value = 0
                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                MySQLPars(z).DbType = DbType.Int16
                                MySQLPars(z).Value = 0
                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                ' SByteInteger maps to DbType.SByte, matching the TINYINT
                                ' argument.
                                MySQLPars(z).DbType = DbType.SByte
                                MySQLPars(z).Value = 0
                        End Select

                        Try
                            MySQLPars(z).Direction = ParameterDirection.Input
                            m_mySQLCmd.Parameters.Add(MySQLPars(z))
                        Catch ex As Exception
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                AddWriteValue(m_TagForErrors, 8)
                                If m_LogTransactionsDataLog = True Then
                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                End If
                            End If

                            ' Failure 008 covers adding a field parameter to m_mySQLCmd.
                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 008", 8, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                            m_SystemErrorCreateStoredProcedure8 = True
                            m_NeedsClearTableSystemErrors = True
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastTimeOpenedDBWithError = Date.UtcNow

                            Dim A As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                            Else
                                A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                            End If
                            SyncLock (AlarmsToProcessQueue)
                                AlarmsToProcessQueue.Enqueue(A)
                            End SyncLock
                            m_LastAlarmState = True

                            Exit Sub
                        End Try

                        ' z advances only after a successful Add.
                        z = z + 1
                    Next
                    ' Recovery 009 is logged when the whole MySQL stage completes after an earlier
                    ' call hit this stage's outer catch.
                    If m_SystemErrorCreateStoredProcedure9 = True Then
                        m_SystemErrorCreateStoredProcedure9 = False
                        LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 009", 9, "ClassDBConn: CreateStoredProc: Creating Stored Procedure: Logging Group: " & m_Name, False, False, "")
                    End If

                Catch ex As Exception
                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                        AddWriteValue(m_TagForErrors, 8)
                        If m_LogTransactionsDataLog = True Then
                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                        End If
                    End If

                    ' Failure 009 covers anything else in the MySQL stage, such as creating or
                    ' naming a parameter outside an inner Try.
                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 009", 9, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                    m_SystemErrorCreateStoredProcedure9 = True
                    m_NeedsClearTableSystemErrors = True

                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                    m_LastTimeOpenedDBWithError = Date.UtcNow

                    Dim A As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                    Else
                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                    End If
                    SyncLock (AlarmsToProcessQueue)
                        AlarmsToProcessQueue.Enqueue(A)
                    End SyncLock
                    m_LastAlarmState = True

                    ' The connection is closed but m_mySQLConn still refers to it. This differs
                    ' from the binding-stage failure above, which sets it to Nothing.
                    If m_mySQLConn IsNot Nothing Then
                        Try
                            ' Only Close is attempted here, and its failure is ignored.
                            m_mySQLConn.Close()
                        Catch thisex As Exception
                        End Try
                    End If
                    Exit Sub
                End Try
            Else
                ' ODBC gets no parameters here. Only SQL Server is handled by name inside this
                ' block.
                If m_Provider <> DBProviderTypes.ODBC Then 'use stored procedure
                    Try
                        ' SQL Server and SQL Server Desktop use the first block. Every other
                        ' provider that reaches this point goes to the Else.
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            ' SQL Server parameter order: transaction ID, date, milliseconds,
                            ' microseconds, nanoseconds, then the fields. Each uses SqlDbType
                            ' directly, not DbType.
                            If m_EnableTransactionIDProcessing = True Then
                                ' The transaction ID parameter is typed SqlDbType.Int and gets no
                                ' starting value.
                                sqlpara = New SqlParameter
                                If m_StoredProcedureLogging = True Then
                                    sqlpara.ParameterName = "@DBTransactionID"
                                Else
                                    sqlpara.ParameterName = "@inDBTransactionID"
                                End If
                                sqlpara.SqlDbType = SqlDbType.Int

                                Try
                                    sqlpara.Direction = ParameterDirection.Input
                                    m_SQLcmd.Parameters.Add(sqlpara)
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Failure 016 covers both the transaction ID and the date
                                    ' parameter.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 016", 16, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure16 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    ' SQL Server parameter failures mark this group False and
                                    ' close SQLCn only when no other registered name still holds
                                    ' True. The entry stays in the table.
                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            Dim DBConn As ClassSQLDatabaseConnection
                                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                            DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                            If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                Dim closeit As Boolean
                                                closeit = True
                                                For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                    If CBool(ConnNameState) = True Then
                                                        closeit = False
                                                        Exit For
                                                    End If
                                                Next
                                                If closeit = True Then
                                                    Try
                                                        DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                        DBConn.SQLCn.Close()
                                                    Catch thisex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    ' Exit Sub leaves m_SQLcmd with the parameters added so far
                                    ' and skips Prepare.
                                    Exit Sub
                                End Try
                            End If
                            If m_UseDateAndTimeField = True Then
                                sqlpara_i_DateTimeField = New SqlParameter
                                If m_StoredProcedureLogging = True Then
                                    sqlpara_i_DateTimeField.ParameterName = "@" & m_DateTimeFieldName
                                Else
                                    sqlpara_i_DateTimeField.ParameterName = "@inDate"
                                End If
                                If m_DateTimeFieldHighRes = True Then
                                    'SqlServer-HighRes (DateTime2)
                                    sqlpara_i_DateTimeField.SqlDbType = SqlDbType.DateTime2
                                Else
                                    'SqlServer-Single Precision (DateTime only has milliseconds)
                                    sqlpara_i_DateTimeField.SqlDbType = SqlDbType.DateTime
                                End If

                                Try
                                    sqlpara_i_DateTimeField.Direction = ParameterDirection.Input
                                    ' The date parameter is added with DateTime2 or DateTime and
                                    ' no starting value.
                                    m_SQLcmd.Parameters.Add(sqlpara_i_DateTimeField)
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 016", 16, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure16 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            Dim DBConn As ClassSQLDatabaseConnection
                                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                            DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                            If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                Dim closeit As Boolean
                                                closeit = True
                                                For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                    If CBool(ConnNameState) = True Then
                                                        closeit = False
                                                        Exit For
                                                    End If
                                                Next
                                                If closeit = True Then
                                                    Try
                                                        DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                        DBConn.SQLCn.Close()
                                                    Catch thisex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    Exit Sub
                                End Try
                            End If

                            ' Milliseconds become an Int parameter with no starting value.
                            If m_UseMilliSecondFieldName = True Then
                                sqlpara_i_DateTimeField_Milliseconds = New SqlParameter
                                If m_StoredProcedureLogging = True Then
                                    sqlpara_i_DateTimeField_Milliseconds.ParameterName = "@" & m_MilliSecondFieldName
                                Else
                                    sqlpara_i_DateTimeField_Milliseconds.ParameterName = "@inMS"
                                End If
                                sqlpara_i_DateTimeField_Milliseconds.SqlDbType = SqlDbType.Int

                                Try
                                    sqlpara_i_DateTimeField_Milliseconds.Direction = ParameterDirection.Input
                                    m_SQLcmd.Parameters.Add(sqlpara_i_DateTimeField_Milliseconds)
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Milliseconds report as 017, microseconds as 018 and
                                    ' nanoseconds as 019.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 017", 17, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure17 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            Dim DBConn As ClassSQLDatabaseConnection
                                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                            DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                            If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                Dim closeit As Boolean
                                                closeit = True
                                                For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                    If CBool(ConnNameState) = True Then
                                                        closeit = False
                                                        Exit For
                                                    End If
                                                Next
                                                If closeit = True Then
                                                    Try
                                                        DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                        DBConn.SQLCn.Close()
                                                    Catch thisex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    Exit Sub
                                End Try
                            End If

                            If m_UseMicroSecondFieldName = True Then
                                sqlpara_i_DateTimeField_Microseconds = New SqlParameter
                                If m_StoredProcedureLogging = True Then
                                    sqlpara_i_DateTimeField_Microseconds.ParameterName = "@" & m_MicroSecondFieldName
                                Else
                                    sqlpara_i_DateTimeField_Microseconds.ParameterName = "@inUS"
                                End If
                                sqlpara_i_DateTimeField_Microseconds.SqlDbType = SqlDbType.Int

                                Try
                                    sqlpara_i_DateTimeField_Microseconds.Direction = ParameterDirection.Input
                                    m_SQLcmd.Parameters.Add(sqlpara_i_DateTimeField_Microseconds)
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Failure 018 marks the microseconds parameter and uses the
                                    ' shared-name check before closing.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 018", 18, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure18 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            Dim DBConn As ClassSQLDatabaseConnection
                                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                            DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                            If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                Dim closeit As Boolean
                                                closeit = True
                                                For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                    If CBool(ConnNameState) = True Then
                                                        closeit = False
                                                        Exit For
                                                    End If
                                                Next
                                                If closeit = True Then
                                                    Try
                                                        DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                        DBConn.SQLCn.Close()
                                                    Catch thisex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    Exit Sub
                                End Try
                            End If

                            If m_UseNanoSecondFieldName = True Then
                                sqlpara_i_DateTimeField_Nanoseconds = New SqlParameter
                                If m_StoredProcedureLogging = True Then
                                    sqlpara_i_DateTimeField_Nanoseconds.ParameterName = "@" & m_NanoSecondFieldName
                                Else
                                    sqlpara_i_DateTimeField_Nanoseconds.ParameterName = "@inNS"
                                End If
                                sqlpara_i_DateTimeField_Nanoseconds.SqlDbType = SqlDbType.Int

                                Try
                                    sqlpara_i_DateTimeField_Nanoseconds.Direction = ParameterDirection.Input
                                    m_SQLcmd.Parameters.Add(sqlpara_i_DateTimeField_Nanoseconds)
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Failure 019 marks the nanoseconds parameter.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 019", 19, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure19 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            Dim DBConn As ClassSQLDatabaseConnection
                                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                            DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                            If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                Dim closeit As Boolean
                                                closeit = True
                                                For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                    If CBool(ConnNameState) = True Then
                                                        closeit = False
                                                        Exit For
                                                    End If
                                                Next
                                                If closeit = True Then
                                                    Try
                                                        DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                        DBConn.SQLCn.Close()
                                                    Catch thisex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    Exit Sub
                                End Try
                            End If

                            ' z is the zero-based slot in sqlpars. The name uses z + 1 to match
                            ' @inDataValue1 to N.
                            z = 0
                            ' Slot z holds the parameter for the field at position z + 1, named
                            ' @inDataValue followed by that position, or @ plus the field name in
                            ' logging mode.
                            For Each df In m_Fields
                                sqlpars(z) = New SqlParameter
                                If m_StoredProcedureLogging = True Then
                                    ' CStr is applied to df.DBFieldName before the "@" is put in
                                    ' front.
                                    sqlpars(z).ParameterName = "@" & CStr(df.DBFieldName)
                                Else
                                    sqlpars(z).ParameterName = "@inDataValue" & (z + 1).ToString("0")
                                End If

                                Select Case df.DataType
                                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                        sqlpars(z).SqlDbType = SqlDbType.Bit
                                        ' SqlValue is set, not Value: False for bit, 0 or 0.0 for
                                        ' numbers, and an empty string for text.
                                        sqlpars(z).SqlValue = False
                                    Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                        sqlpars(z).SqlDbType = SqlDbType.Float
                                        sqlpars(z).SqlValue = 0.0#
                                    Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                        sqlpars(z).SqlDbType = SqlDbType.Real
                                        sqlpars(z).SqlValue = 0.0#
                                    Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                        sqlpars(z).SqlDbType = SqlDbType.Int
                                        sqlpars(z).SqlValue = 0
                                    Case ClassOASProperties.DataTypeDBTypes.StringData
                                        sqlpars(z).SqlDbType = SqlDbType.NVarChar
                                        Dim textLength As Integer
                                        textLength = df.TextLength
                                        ' The length is kept at 1 or more because
                                        ' SqlCommand.Prepare rejects variable-length parameters
                                        ' with a Size of 0. Example: TextLength 0 gives Size 1; a
                                        ' TextLength above m_MaxVarcharSize gives exactly
                                        ' m_MaxVarcharSize.
                                        If textLength < 1 Then
                                            textLength = 1
                                        ElseIf textLength > m_MaxVarcharSize Then
                                            textLength = m_MaxVarcharSize
                                        End If
                                        sqlpars(z).Size = textLength
                                        sqlpars(z).SqlValue = ""
                                    Case ClassOASProperties.DataTypeDBTypes.NChar
                                        sqlpars(z).SqlDbType = SqlDbType.NChar
                                        Dim textLength As Integer
                                        textLength = df.TextLength
                                        If textLength < 1 Then
                                            textLength = 1
                                        ElseIf textLength > m_MaxCharSize Then
                                            textLength = m_MaxCharSize
                                        End If
                                        ' Example: with m_MaxCharSize 255, a TextLength of 400
                                        ' gives Size 255.
                                        sqlpars(z).Size = textLength
                                        sqlpars(z).SqlValue = ""
                                    Case ClassOASProperties.DataTypeDBTypes.Varchar
                                        sqlpars(z).SqlDbType = SqlDbType.VarChar
                                        ' Size is set only for a TextLength between 1 and
                                        ' m_MaxVarcharSize, the same range in which the procedure
                                        ' argument gets a numeric length instead of MAX.
                                        If df.TextLength >= 1 And df.TextLength <= m_MaxVarcharSize Then
                                            sqlpars(z).Size = df.TextLength
                                        End If
                                        sqlpars(z).SqlValue = ""
                                    Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                        sqlpars(z).SqlDbType = SqlDbType.NVarChar
                                        If df.TextLength >= 1 And df.TextLength <= m_MaxVarcharSize Then
                                            sqlpars(z).Size = df.TextLength
                                        End If
                                        sqlpars(z).SqlValue = ""
                                    ' Date fields get a SqlDbType only. No starting SqlValue is
                                    ' set for them.
                                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                        If m_DateTimeFieldHighRes = True Then
                                            'SqlServer-HighRes (DateTime2)
                                            sqlpars(z).SqlDbType = SqlDbType.DateTime2
                                        Else
                                            'SqlServer-Single Precision
                                            sqlpars(z).SqlDbType = SqlDbType.DateTime
                                        End If
                                    Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                        sqlpars(z).SqlDbType = SqlDbType.BigInt
                                        sqlpars(z).SqlValue = 0
                                    Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                        sqlpars(z).SqlDbType = SqlDbType.SmallInt
                                        sqlpars(z).SqlValue = 0
                                    Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                        sqlpars(z).SqlDbType = SqlDbType.TinyInt
                                        sqlpars(z).SqlValue = 0
                                End Select

                                Try
                                    sqlpars(z).Direction = ParameterDirection.Input
                                    m_SQLcmd.Parameters.Add(sqlpars(z))
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Failure 020 covers adding a field parameter to m_SQLcmd.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 020", 20, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure20 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            Dim DBConn As ClassSQLDatabaseConnection
                                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                            DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                            If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                Dim closeit As Boolean
                                                closeit = True
                                                For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                    If CBool(ConnNameState) = True Then
                                                        closeit = False
                                                        Exit For
                                                    End If
                                                Next
                                                If closeit = True Then
                                                    Try
                                                        DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                        DBConn.SQLCn.Close()
                                                    Catch thisex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    ' Exit Sub stops at the first field whose parameter fails to
                                    ' add.
                                    Exit Sub
                                End Try

                                z = z + 1
                            Next
                        Else
                            ' Each block below acts only when m_Provider is Oracle. For any other
                            ' provider reaching this Else, nothing is added and the stage
                            ' completes without error.
                            If m_UseDateAndTimeField = True Then
                                Try
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        oraclepara_i_DateTimeField = New OracleParameter
                                        If m_StoredProcedureLogging = True Then
                                            oraclepara_i_DateTimeField.ParameterName = "@" & m_DateTimeFieldName
                                        Else
                                            oraclepara_i_DateTimeField.ParameterName = "@inDate"
                                        End If
                                        If m_UseMilliSecondFieldName = True Then
                                            oraclepara_i_DateTimeField.OracleDbType = OracleDbType.TimeStamp
                                        Else
                                            oraclepara_i_DateTimeField.OracleDbType = OracleDbType.TimeStamp
                                            If m_DateTimeFieldHighRes = True Then
                                                'Oracle High Res specifies microseconds
                                                oraclepara_i_DateTimeField.Precision = 6
                                            End If
                                        End If
                                        oraclepara_i_DateTimeField.Direction = ParameterDirection.Input
                                        m_OracleCmd.Parameters.Add(oraclepara_i_DateTimeField)
                                    End If
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Date, milliseconds, microseconds and nanoseconds failures
                                    ' here report as 021, 022, 023 and 024.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 021", 21, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure21 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    ' These failures only change the Oracle connection, marking
                                    ' this group False and closing OracleCn when no other name
                                    ' holds True.
                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            If m_Provider = DBProviderTypes.Oracle Then
                                                Dim DBConn As ClassOracleDatabaseConnection
                                                DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                                DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                                If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                    Dim closeit As Boolean
                                                    closeit = True
                                                    For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                        If CBool(ConnNameState) = True Then
                                                            closeit = False
                                                            Exit For
                                                        End If
                                                    Next
                                                    If closeit = True Then
                                                        Try
                                                            DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                            DBConn.OracleCn.Close()
                                                        Catch thisex As Exception
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    Exit Sub
                                End Try
                            End If

                            If m_UseMilliSecondFieldName = True Then
                                Try
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        oraclepara_i_DateTimeField_Milliseconds = New OracleParameter
                                        If m_StoredProcedureLogging = True Then
                                            oraclepara_i_DateTimeField_Milliseconds.ParameterName = "@" & m_MilliSecondFieldName
                                        Else
                                            oraclepara_i_DateTimeField_Milliseconds.ParameterName = "@inMS"
                                        End If
                                        oraclepara_i_DateTimeField_Milliseconds.DbType = DbType.Int32
                                        oraclepara_i_DateTimeField_Milliseconds.Direction = ParameterDirection.Input
                                        m_OracleCmd.Parameters.Add(oraclepara_i_DateTimeField_Milliseconds)
                                    End If
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Failure 022 marks the milliseconds parameter of this branch.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 022", 22, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure22 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            If m_Provider = DBProviderTypes.Oracle Then
                                                Dim DBConn As ClassOracleDatabaseConnection
                                                DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                                DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                                If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                    Dim closeit As Boolean
                                                    closeit = True
                                                    For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                        If CBool(ConnNameState) = True Then
                                                            closeit = False
                                                            Exit For
                                                        End If
                                                    Next
                                                    If closeit = True Then
                                                        Try
                                                            DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                            DBConn.OracleCn.Close()
                                                        Catch thisex As Exception
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    Exit Sub
                                End Try
                            End If

                            If m_UseMicroSecondFieldName = True Then
                                Try
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        oraclepara_i_DateTimeField_Microseconds = New OracleParameter
                                        If m_StoredProcedureLogging = True Then
                                            oraclepara_i_DateTimeField_Microseconds.ParameterName = "@" & m_MicroSecondFieldName
                                        Else
                                            oraclepara_i_DateTimeField_Microseconds.ParameterName = "@inUS"
                                        End If
                                        oraclepara_i_DateTimeField_Microseconds.DbType = DbType.Int32
                                        oraclepara_i_DateTimeField_Microseconds.Direction = ParameterDirection.Input
                                        m_OracleCmd.Parameters.Add(oraclepara_i_DateTimeField_Microseconds)
                                    End If
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Failure 023 marks the microseconds parameter.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 023", 23, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure23 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            If m_Provider = DBProviderTypes.Oracle Then
                                                Dim DBConn As ClassOracleDatabaseConnection
                                                DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                                DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                                If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                    Dim closeit As Boolean
                                                    closeit = True
                                                    For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                        If CBool(ConnNameState) = True Then
                                                            closeit = False
                                                            Exit For
                                                        End If
                                                    Next
                                                    If closeit = True Then
                                                        Try
                                                            DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                            DBConn.OracleCn.Close()
                                                        Catch thisex As Exception
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    Exit Sub
                                End Try
                            End If

                            If m_UseNanoSecondFieldName = True Then
                                Try
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        oraclepara_i_DateTimeField_Nanoseconds = New OracleParameter
                                        If m_StoredProcedureLogging = True Then
                                            oraclepara_i_DateTimeField_Nanoseconds.ParameterName = "@" & m_NanoSecondFieldName
                                        Else
                                            oraclepara_i_DateTimeField_Nanoseconds.ParameterName = "@inNS"
                                        End If
                                        oraclepara_i_DateTimeField_Nanoseconds.DbType = DbType.Int32
                                        oraclepara_i_DateTimeField_Nanoseconds.Direction = ParameterDirection.Input
                                        m_OracleCmd.Parameters.Add(oraclepara_i_DateTimeField_Nanoseconds)
                                    End If
                                Catch ex As Exception
                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        AddWriteValue(m_TagForErrors, 8)
                                        If m_LogTransactionsDataLog = True Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                        End If
                                    End If

                                    ' Failure 024 marks the nanoseconds parameter.
                                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 024", 24, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                    m_SystemErrorCreateStoredProcedure24 = True
                                    m_NeedsClearTableSystemErrors = True

                                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                    m_LastTimeOpenedDBWithError = Date.UtcNow

                                    SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                        If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                            If m_Provider = DBProviderTypes.Oracle Then
                                                Dim DBConn As ClassOracleDatabaseConnection
                                                DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                                DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                                If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                    Dim closeit As Boolean
                                                    closeit = True
                                                    For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                        If CBool(ConnNameState) = True Then
                                                            closeit = False
                                                            Exit For
                                                        End If
                                                    Next
                                                    If closeit = True Then
                                                        Try
                                                            DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                            DBConn.OracleCn.Close()
                                                        Catch thisex As Exception
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End SyncLock

                                    Dim A As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                    Else
                                        A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (AlarmsToProcessQueue)
                                        AlarmsToProcessQueue.Enqueue(A)
                                    End SyncLock
                                    m_LastAlarmState = True

                                    Exit Sub
                                End Try
                            End If

                            ' z indexes oraclepars from 0 again. The whole loop shares one Try,
                            ' unlike the Oracle loop above, where each Add has its own.
                            z = 0
                            Try
                                If m_Provider = DBProviderTypes.Oracle Then
                                    For Each df In m_Fields
                                        oraclepars(z) = New OracleParameter
                                        If m_StoredProcedureLogging = True Then
                                            oraclepars(z).ParameterName = "@" & CStr(df.DBFieldName)
                                        Else
                                            oraclepars(z).ParameterName = "@inDataValue" & (z + 1).ToString("0")
                                        End If
                                        Select Case df.DataType
                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                oraclepars(z).DbType = DbType.Int16
                                                oraclepars(z).Value = 0
                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                oraclepars(z).DbType = DbType.Double
                                                oraclepars(z).Value = 0.0#
                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                oraclepars(z).DbType = DbType.Single
                                                oraclepars(z).Value = 0.0#
                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                oraclepars(z).DbType = DbType.Int32
                                                oraclepars(z).Value = 0
                                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar
                                                oraclepars(z).DbType = DbType.StringFixedLength
                                                Dim textLength As Integer
                                                textLength = df.TextLength
                                                If textLength < 1 Then
                                                    textLength = 1
                                                ElseIf textLength > m_MaxCharSize Then
                                                    textLength = m_MaxCharSize
                                                End If
                                                oraclepars(z).Size = textLength
                                                oraclepars(z).Value = ""
                                            Case ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                oraclepars(z).DbType = DbType.String
                                                If df.TextLength >= 1 And df.TextLength <= m_MaxVarcharSize Then
                                                    oraclepars(z).Size = df.TextLength
                                                End If
                                                oraclepars(z).Value = ""
                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                oraclepars(z).DbType = DbType.DateTime
                                                oraclepars(z).Value = Date.MinValue
                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                oraclepars(z).DbType = DbType.Int64
                                                oraclepars(z).Value = 0
                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                oraclepars(z).DbType = DbType.Int16
                                                oraclepars(z).Value = 0
                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                'Oracle doesn't support tiny int, so change to int16
                                                oraclepars(z).DbType = DbType.Int16
                                                oraclepars(z).Value = 0
                                        End Select
                                        ' Direction and Add run without an inner Try, so a failure
                                        ' for any field reports as 025.
                                        oraclepars(z).Direction = ParameterDirection.Input
                                        m_OracleCmd.Parameters.Add(oraclepars(z))
                                        z = z + 1
                                    Next
                                End If
                            Catch ex As Exception
                                If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                    AddWriteValue(m_TagForErrors, 8)
                                    If m_LogTransactionsDataLog = True Then
                                        If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                                    End If
                                End If

                                ' Failure 025 covers the field parameters of this branch.
                                LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 025", 25, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                m_SystemErrorCreateStoredProcedure25 = True
                                m_NeedsClearTableSystemErrors = True

                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastTimeOpenedDBWithError = Date.UtcNow

                                SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                    If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            Dim DBConn As ClassOracleDatabaseConnection
                                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                            DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                            If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                                Dim closeit As Boolean
                                                closeit = True
                                                For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                                    If CBool(ConnNameState) = True Then
                                                        closeit = False
                                                        Exit For
                                                    End If
                                                Next
                                                If closeit = True Then
                                                    Try
                                                        DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                        DBConn.OracleCn.Close()
                                                    Catch thisex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End If
                                End SyncLock

                                Dim A As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                                Else
                                    A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                                End If
                                SyncLock (AlarmsToProcessQueue)
                                    AlarmsToProcessQueue.Enqueue(A)
                                End SyncLock
                                m_LastAlarmState = True

                                Exit Sub
                            End Try
                        End If
                    Catch ex As Exception
                        ' Failure 026 covers anything else in the non-ODBC parameter stage not
                        ' caught by an inner handler.
                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                            AddWriteValue(m_TagForErrors, 8)
                            If m_LogTransactionsDataLog = True Then
                                If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                            End If
                        End If

                        LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 026", 26, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Adding Parameter: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                        m_SystemErrorCreateStoredProcedure26 = True
                        m_NeedsClearTableSystemErrors = True

                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastTimeOpenedDBWithError = Date.UtcNow

                        ' The Oracle connection is treated the same way here: this group is marked
                        ' False, and OracleCn is closed only when no other name holds True.
                        SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                            If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                If m_Provider = DBProviderTypes.Oracle Then
                                    Dim DBConn As ClassOracleDatabaseConnection
                                    DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                    DBConn.SetDBConnNameState(m_InstanceGUID, False)
                                    If DBConn.State = ConnectionStates.Open Or DBConn.State = ConnectionStates.PendingConnection Then
                                        Dim closeit As Boolean
                                        closeit = True
                                        For Each ConnNameState As Object In DBConn.DBConnNames.Values
                                            If CBool(ConnNameState) = True Then
                                                closeit = False
                                                Exit For
                                            End If
                                        Next
                                        If closeit = True Then
                                            Try
                                                DBConn.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                                DBConn.OracleCn.Close()
                                            Catch thisex As Exception
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        End SyncLock

                        Dim A As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                        Else
                            A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                        End If
                        SyncLock (AlarmsToProcessQueue)
                            AlarmsToProcessQueue.Enqueue(A)
                        End SyncLock
                        m_LastAlarmState = True

                        Exit Sub
                    End Try
                End If

            End If

            ' tempstring is appended to the error message of the execution stage.
            tempstring = ""

            ' Execution stage. Any exception here is failure 027, which also closes and removes
            ' the shared connection entry and closes m_mySQLConn.
            Try
                ' Execution order matters. The CREATE text runs as plain text first, on its own
                ' command. Only then is the write command switched to StoredProcedure, given the
                ' procedure name, and prepared with the parameters added above.
                If m_Provider = DBProviderTypes.mySQL Then
                    If m_StoredProcedureLogging = False Then
                        ' m_mySQLBulkCmd is set to Text here, and this method gives it no
                        ' CommandText.
                        m_mySQLBulkCmd.CommandType = CommandType.Text
                        m_mySQLCmd.CommandType = CommandType.Text
                        ' The whole CREATE PROCEDURE text goes as one statement on m_mySQLCmd
                        ' itself, before that same command is switched to the procedure.
                        m_mySQLCmd.CommandText = CreateString
                        ' Merlin create errors are ignored, so an existing Merlin procedure, which
                        ' is never dropped, does not stop the prepare step. For other logging
                        ' types a create error goes to the catch below.
                        If m_LoggingType = LoggingTypeTypes.Merlin Then
                            Try
                                m_mySQLCmd.ExecuteNonQuery()
                            Catch ex As Exception
                            End Try
                        Else
                            m_mySQLCmd.ExecuteNonQuery()
                        End If
                    End If
                    ' In stored procedure logging mode this step alone runs. TempCreationProcName
                    ' is then m_TableName, the user's existing procedure.
                    m_mySQLCmd.CommandType = CommandType.StoredProcedure
                    ' CommandText becomes the procedure name, either the generated name or
                    ' m_TableName.
                    m_mySQLCmd.CommandText = TempCreationProcName
                    ' Prepare runs with the parameters already on m_mySQLCmd.
                    m_mySQLCmd.Prepare()
                ElseIf m_Provider <> DBProviderTypes.ODBC Then
                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        If m_StoredProcedureLogging = False Then
                            ' The create command gets a connection only if the shared entry
                            ' exists. Without one, ExecuteNonQuery throws and the failure is
                            ' reported through the catch below.
                            Dim CreateSQLCmd As New SqlCommand
                            SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                    Dim DBConn As ClassSQLDatabaseConnection
                                    DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                    CreateSQLCmd.Connection = DBConn.SQLCn
                                End If
                            End SyncLock
                            CreateSQLCmd.CommandType = CommandType.Text
                            ' The CREATE PROCEDURE text is sent as its own command because SQL
                            ' Server requires CREATE PROCEDURE to be the only statement in its
                            ' batch.
                            CreateSQLCmd.CommandText = CreateString
                            If m_LoggingType = LoggingTypeTypes.Merlin Then
                                Try
                                    CreateSQLCmd.ExecuteNonQuery()
                                Catch ex As Exception
                                End Try
                            Else
                                ' For non-Merlin groups a create failure goes to failure 027, for
                                ' example when the earlier DROP did not remove an existing
                                ' procedure.
                                CreateSQLCmd.ExecuteNonQuery()
                            End If
                        End If
                        m_SQLcmd.CommandType = CommandType.StoredProcedure
                        m_SQLcmd.CommandText = TempCreationProcName
                        ' m_Timeout is set on the write command here, before Prepare. The CREATE
                        ' command above keeps the provider default timeout.
                        m_SQLcmd.CommandTimeout = m_Timeout
                        ' Prepare is the last step. Reaching the next line means the write command
                        ' is ready, and recovery 027 can be logged.
                        m_SQLcmd.Prepare()
                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                        If m_StoredProcedureLogging = False Then
                            ' Oracle uses the same pattern, with a new OracleCommand that runs
                            ' only the CREATE text.
                            Dim CreateOracleCmd As New OracleCommand
                            SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                                If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                    Dim DBConn As ClassOracleDatabaseConnection
                                    DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                                    CreateOracleCmd.Connection = DBConn.OracleCn
                                End If
                            End SyncLock
                            CreateOracleCmd.CommandType = CommandType.Text
                            CreateOracleCmd.CommandText = CreateString
                            If m_LoggingType = LoggingTypeTypes.Merlin Then
                                Try
                                    CreateOracleCmd.ExecuteNonQuery()
                                Catch ex As Exception
                                End Try
                            Else
                                CreateOracleCmd.ExecuteNonQuery()
                            End If
                        End If
                        ' The same sequence as SQL Server: run the CREATE text on a separate
                        ' command, then switch m_OracleCmd to the procedure with m_Timeout and
                        ' prepare it.
                        m_OracleCmd.CommandType = CommandType.StoredProcedure
                        m_OracleCmd.CommandText = TempCreationProcName
                        m_OracleCmd.CommandTimeout = m_Timeout
                        ' Prepare runs with the parameters of the Oracle parameter stage on
                        ' m_OracleCmd.
                        m_OracleCmd.Prepare()
                    End If
                End If
                ' Recovery 027 is logged once after an earlier execution failure.
                If m_SystemErrorCreateStoredProcedure27 = True Then
                    m_SystemErrorCreateStoredProcedure27 = False
                    LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 027", 27, "ClassDBConn: CreateStoredProc: Creating Stored Procedure: Logging Group: " & m_Name, False, False, "")
                End If
            Catch ex As Exception
                If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                    AddWriteValue(m_TagForErrors, 8)
                    If m_LogTransactionsDataLog = True Then
                        If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "****** Error Tag set to 8")
                    End If
                End If

                ' Only this stage also sends the full exception to LogError, in addition to the
                ' numbered system error.
                LogError(ex, "")
                LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 027", 27, "ClassDBConn: CreateStoredProc: Error creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message & " " & tempstring, False, False, "", New StackFrame(0, True))

                m_SystemErrorCreateStoredProcedure27 = True
                m_NeedsClearTableSystemErrors = True

                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                m_LastTimeOpenedDBWithError = Date.UtcNow

                ' The entry is closed and removed without checking which other names still use it.
                SyncLock (ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable)
                    If ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim DBConn As ClassSQLDatabaseConnection
                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                            'need to close
                            Try
                                If DBConn.SQLCn IsNot Nothing Then
                                    DBConn.SQLCn.Close()
                                End If
                            Catch
                            End Try
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim DBConn As ClassOracleDatabaseConnection
                            DBConn = ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber)
                            'need to close
                            Try
                                If DBConn.OracleCn IsNot Nothing Then
                                    DBConn.OracleCn.Close()
                                End If
                            Catch
                            End Try
                        End If
                        ModuleCommon.m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                    End If
                End SyncLock

                Dim A As ClassAlarmToProcess
                If TimeStampIsUTC Then
                    A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.UtcNow, 0, False, False)
                Else
                    A = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Stored Procedure", True, 0.0#, Date.Now, 0, False, False)
                End If
                SyncLock (AlarmsToProcessQueue)
                    AlarmsToProcessQueue.Enqueue(A)
                End SyncLock
                m_LastAlarmState = True

                ' m_mySQLConn is closed whatever the provider, if it is set, and its reference is
                ' kept.
                If m_mySQLConn IsNot Nothing Then
                    Try
                        m_mySQLConn.Close()
                    Catch thisex As Exception
                    End Try
                End If
                ' Exit Sub skips the Main OK check, so flag 28 stays as it was.
                Exit Sub
            End Try

            ' Main OK is logged once after an earlier run reached the outer catch.
            If m_SystemErrorCreateStoredProcedure28 = True Then
                ' Flag 28 is cleared only when a call runs through every stage to this point.
                m_SystemErrorCreateStoredProcedure28 = False
                LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 028", 28, "ClassDBConn: CreateStoredProc: Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' The outer catch only logs the error and sets the flags. It sets no error tag,
            ' changes no connection state, raises no alarm and closes nothing.
            LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateStoreProcedure - 028", 28, "ClassDBConn: CreateStoredProc: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            ' Flag 28 arms the Main OK entry for the next call that reaches the end.
            m_SystemErrorCreateStoredProcedure28 = True
            m_NeedsClearTableSystemErrors = True
        End Try
    End Sub

#End Region

End Class
