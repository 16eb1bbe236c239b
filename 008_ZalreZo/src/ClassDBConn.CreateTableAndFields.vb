' Brings the logging group's table in line with its configuration. The table is created when it is
' absent, and any missing transaction ID, date/time, sub-second and data columns are added; except
' on Oracle, a time-key or transaction ID index is also kept up to date. ODBC is refused. MySQL
' and Oracle read the catalog and run hand-built CREATE TABLE or ALTER TABLE text, while the SQL
' Server providers are changed through SMO Table, Column and Index objects that are committed by
' Alter or Create. The open, table and field failure handlers each log a numbered error and latch
' it, may write an error code to a tag, set the connection state, release the shared connection
' and queue an alarm.
Imports System.Net.Mail
Imports MySqlConnector
Imports Newtonsoft.Json
Imports MongoDB
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization.Serializers
Imports MongoDB.Driver
Imports Npgsql
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Oracle.ManagedDataAccess.Client
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text
Imports Confluent.Kafka

Partial Friend Class ClassDBConn

    ''' <summary>
    ''' Returns no value, so its outcome shows only through side effects: the table on the server,
    ''' the numbered latch flags, m_ConnectionState and m_LastCompleteState, the error tag and the
    ''' alarm queue. A successful pass leaves the connection state fields untouched. The SQL Server
    ''' providers need a connection already registered under m_DBConnectionNumber; without one, the
    ''' first step fails into error 002.
    ''' </summary>
    Friend Sub CreateTableAndFields()

        ' Create the table according to the fields and buffer fields defined in the database buffer.

        Try
            'Exit the routine if the program is closing
            If FlagForClosing = True Then
                ' Returns before any logging, latch or state change, so nothing is reported for
                ' this group while the program is shutting down.
                Exit Sub
            End If

            'ODBC Does not allow you to create tables. You need to create the table yourself.
            If m_Provider = DBProviderTypes.ODBC Then
                ' With ODBC, the table and columns must already exist; this routine only logs
                ' error 001 and returns.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 001", 1, "ClassDBConn: CreateTableAndFields: ODBC does not allow Table or Field creation", False, False, "", New StackFrame(0, True))
                ' Latch 001 is set here, but nothing in this routine clears it. No state change,
                ' tag write or alarm follows for ODBC.
                m_SystemErrorCreateTable1 = True
                ' This routine only ever sets m_NeedsClearTableSystemErrors and never clears it.
                m_NeedsClearTableSystemErrors = True
                Exit Sub
            End If

            ' Get the database and server objects
            Dim db As Database = Nothing
            ' currentconnection and db stay Nothing for MySQL and Oracle, which leave the routine
            ' before any SMO code uses them.
            Dim currentconnection As Microsoft.SqlServer.Management.Common.ServerConnection = Nothing
            ' FieldsAdded and IsTableChanged are read only on the SMO path, where either one makes
            ' an existing table go through LogTable.Alter.
            Dim FieldsAdded As Boolean = False
            Dim IsTableChanged As Boolean = False

            ' Any exception in this block, including a missing connection entry or a missing SQL
            ' connection, is treated as a failure to open the database. The handler writes tag
            ' value 5, logs error 002 and abandons the call.
            Try
                ' SMO is used only for the SQL Server providers. MySQL and Oracle are handled with
                ' plain SQL further down.
                If m_Provider <> DBProviderTypes.mySQL And m_Provider <> DBProviderTypes.Oracle Then
                    'Refreshing the object seemed to not work so I recreate it for every call.
                    Dim DBConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                    ' The ServerConnection is built from the group's existing SqlConnection, so
                    ' SMO works over that connection rather than opening a separate one.
                    currentconnection = New Microsoft.SqlServer.Management.Common.ServerConnection(DBConnection.SQLCn)
                    currentconnection = New Microsoft.SqlServer.Management.Common.ServerConnection(DBConnection.SQLCn)
                    ' If the database name is not found, db may be Nothing and the table lookup
                    ' below fails into its handler.
                    db = New Server(currentconnection).Databases.Item(m_DatabaseNameClean)
                End If

                ' Error flags 002 to 007 act as latches. Each is set on failure, and the first
                ' later success logs one recovery entry and clears it, so recoveries are not
                ' logged on every call.
                If m_SystemErrorCreateTable2 = True Then
                    ' Latch 002 is cleared here for MySQL and Oracle as well, since they pass
                    ' through this block without touching SMO.
                    m_SystemErrorCreateTable2 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 002", 2, "ClassDBConn: CreateTableAndFields: Success: Logging Group: " & m_Name, False, False, "")
                End If

            Catch ex As Exception

                'Write Tag Value - Error with DB
                If m_UseTagValueForErrors = True And m_TagForErrors <> "" Then
                    If m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                        ' Error tag codes: 5 means the connection could not be opened, 6 that
                        ' table creation failed, 7 that fields could not be created. The tag is
                        ' written only when confirmation by buffer write is off.
                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 5)
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            ' Transaction logging is written when it is on for all groups (empty
                            ' group setting) or for this group by name.
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "****** Error Tag set to 5")
                            End If
                        End If
                    End If
                End If

                ' The stack frame passed is this routine's own, not the exception's, so the
                ' exception message is the only detail of the cause.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 002", 2, "ClassDBConn: CreateTableAndFields: Error accessing Active Connnection: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorCreateTable2 = True
                m_NeedsClearTableSystemErrors = True

                ' The error time is always recorded in UTC, whatever TimeStampIsUTC says.
                m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                ' Both state fields record the open failure, and m_LastTimeOpenedDBWithError marks
                ' when it happened.
                m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB
                m_LastTimeOpenedDBWithError = Date.UtcNow

                ' The hashtable is shared across groups, so access is locked. The entry is closed
                ' and removed so the next call builds a fresh connection. This path closes without
                ' checking other groups' state.
                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                        ' Only SQL Server and Oracle connection objects are closed. For any other
                        ' provider the entry is removed without a close.
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim DBConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                            Try
                                If DBConnection.SQLCn Is Nothing = False Then
                                    DBConnection.SQLCn.Close()
                                End If
                            Catch
                            End Try
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim DBConnection As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                            Try
                                If DBConnection.OracleCn Is Nothing = False Then
                                    DBConnection.OracleCn.Close()
                                End If
                            Catch
                            End Try
                        End If
                        ' Removal happens whether or not the close succeeded; close errors are
                        ' ignored.
                        m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                    End If
                End SyncLock

                'Create alarm
                Dim Current2 As ClassAlarmToProcess
                ' The alarm name m_Name & "_DataLogDB" is shared by the open, table and field
                ' failures, so all of them drive the same alarm. Its timestamp follows
                ' TimeStampIsUTC.
                If TimeStampIsUTC = True Then
                    Current2 = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Opening DB", True, 0, Date.UtcNow, 0, False, False)
                Else
                    Current2 = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Opening DB", True, 0, Date.Now, 0, False, False)
                End If

                ' Every enqueue in this routine first locks the shared alarm queue object itself.
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(Current2)
                End SyncLock
                ' Records that this group's alarm was raised.
                m_LastAlarmState = True

                ' No table work follows an open failure on this call.
                Exit Sub
            End Try

            ' LogTable stays Nothing for MySQL and Oracle, whose path leaves the routine before
            ' LogTable is read.
            Dim LogTable As Table = Nothing
            If m_Provider <> DBProviderTypes.mySQL And m_Provider <> DBProviderTypes.Oracle Then
                Try
                    ' Whether this lookup throws or yields Nothing, LogTable ends up Nothing, and
                    ' the SMO path below builds a new table object.
                    LogTable = db.Tables.Item(m_TableCleanShortName, m_TableCleanSchema)
                    If m_SystemErrorCreateTable3 = True Then
                        m_SystemErrorCreateTable3 = False
                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 003", 3, "Success accessing table", False, False, "")
                    End If
                Catch ex As Exception
                    ' A failed table lookup is not fatal: LogTable stays Nothing and the table is
                    ' created further down.
                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 003", 3, "Error obtaining table in Creating Table and Fields.  If Table did not exist it is being created.", False, False, "", New StackFrame(0, True))
                    ' When this latch is set, it is normally cleared later in the same call, at
                    ' the point where a new table object is built. So the 003 error is followed by
                    ' a 003 "Table created." entry.
                    m_SystemErrorCreateTable3 = True
                    m_NeedsClearTableSystemErrors = True
                End Try
            End If

            ' The readers are declared outside the Try so that its handler can close whichever one
            ' is still open.
            Dim DBCommand As MySqlDataReader = Nothing
            Dim DBCommandO As OracleDataReader = Nothing
            ' On MySQL and Oracle, TableExists decides between ALTER and CREATE. The SMO path
            ' recomputes it from LogTable.
            Dim TableExists As Boolean = False

            Try
                If m_Provider = DBProviderTypes.mySQL Or m_Provider = DBProviderTypes.Oracle Then

                    ' oraclecon is assigned only when the connection entry exists, and every later
                    ' Oracle command in this block runs on it.
                    Dim oraclecon As ClassOracleDatabaseConnection
                    If m_Provider = DBProviderTypes.Oracle Then
                        Try
                            ' The shared hashtable stays locked for the whole USER_TABLES query,
                            ' so other groups wait on it until the read ends.
                            SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                ' If the connection number is not registered, the query is skipped
                                ' and TableExists stays False.
                                If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                    oraclecon = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                    ' USER_TABLES lists only tables owned by the connected user.
                                    ' Oracle keeps unquoted names in upper case, so both sides are
                                    ' upper-cased before comparing.
                                    DBCommandO = New OracleCommand("SELECT TABLE_NAME FROM USER_TABLES", oraclecon.OracleCn).ExecuteReader
                                    While DBCommandO.Read = True
                                        If DBCommandO.GetString(0).ToUpper = m_TableNameClean.ToUpper Then
                                            TableExists = True
                                            Exit While
                                        End If
                                    End While
                                    ' The reader is closed before the column query below runs on
                                    ' the same Oracle connection.
                                    DBCommandO.Close()
                                End If
                            End SyncLock
                        Catch ex As Exception
                            ' A failed catalog read is swallowed. TableExists keeps the value
                            ' found so far, and a False value sends the call on to CREATE TABLE.
                            If DBCommandO Is Nothing = False Then
                                Try
                                    DBCommandO.Close()
                                    DBCommandO = Nothing
                                Catch

                                End Try
                            End If
                        End Try
                    End If

                    If m_Provider = DBProviderTypes.mySQL Then
                        Try
                            ' SHOW TABLES lists the tables of the connection's current database,
                            ' one name per row in the first column. Each name is compared here
                            ' without regard to case.
                            DBCommand = New MySqlCommand("show tables", m_mySQLConn).ExecuteReader
                            While DBCommand.Read = True
                                If DBCommand.GetString(0).ToUpper = m_TableNameClean.ToUpper Then
                                    TableExists = True
                                    Exit While
                                End If
                            End While
                            ' The reader has to be closed before another command runs on
                            ' m_mySQLConn, because a MySQL connection can have only one open
                            ' reader.
                            DBCommand.Close()

                            ' The flag is reset on every call and set only for a parsed server
                            ' version below 5.7. Examples: "5.6.40" gives 5 and 6, so True;
                            ' "5.7.22" gives False; "8.0.33" gives False. A version string with
                            ' fewer than three dot-separated parts leaves it False.
                            mySQLVersionLess57 = False
                            Dim v As String() = m_mySQLConn.ServerVersion.Split(".")
                            If v.Count > 2 Then
                                'v(1) if mySQL version 5 will be 5.x.x
                                If CInt(v(0)) <= 5 And CInt(v(1)) < 7 Then
                                    mySQLVersionLess57 = True
                                End If
                            End If
                        Catch ex As Exception
                            ' Reader and version errors are swallowed, and the call continues with
                            ' whatever TableExists holds.
                            Try
                                If DBCommand Is Nothing = False Then
                                    DBCommand.Close()
                                End If
                            Catch

                            End Try
                        End Try
                    End If

                    ' On MySQL and Oracle an existing table is only extended with missing columns.
                    ' Columns that are no longer configured are never dropped on this path, unlike
                    ' the SMO path below.
                    If TableExists = True Then
                        Dim WhereNeeded As Boolean = False
                        ' SQLString grows clause by clause. The Oracle closing parenthesis or the
                        ' MySQL semicolon is appended only after every candidate column has been
                        ' checked.
                        Dim SQLString As String = "ALTER TABLE "
                        If m_Provider = DBProviderTypes.Oracle Then
                            SQLString = SQLString & m_TableName.ToUpper & " "
                        Else
                            SQLString = SQLString & m_TableNameCompleteFinal & " "
                        End If

                        Dim FieldCount As Integer = 0
                        ' IndexNeeded is raised only when one of these is added: DBTransactionID,
                        ' the date/time column, or a sub-second column while date/time is in use.
                        ' It alone triggers the MySQL index drop and rebuild.
                        Dim IndexNeeded As Boolean = False
                        ' AddFieldsNeeded is reused for each candidate column. It starts True and
                        ' becomes False once the column's name is found among fieldnames.
                        Dim AddFieldsNeeded As Boolean = False

                        DBCommand = Nothing
                        DBCommandO = Nothing

                        ' fieldnames receives each existing column name upper-cased, so every
                        ' comparison below is against upper-case text.
                        Dim fieldnames As New List(Of Object)

                        If m_Provider = DBProviderTypes.Oracle Then
                            ' The table name is passed as a bind parameter and upper-cased to
                            ' match how Oracle stores it in USER_TAB_COLUMNS.
                            Dim ColumnsCommand As New OracleCommand("SELECT COLUMN_NAME FROM USER_TAB_COLUMNS WHERE TABLE_NAME = :TableName", oraclecon.OracleCn)
                            ColumnsCommand.Parameters.Add(New OracleParameter("TableName", m_TableNameClean.ToUpper))
                            ' Unlike the MySQL column read, this query has no local Try. An Oracle
                            ' failure here goes to the handler that reports errors 004 and 005.
                            DBCommandO = ColumnsCommand.ExecuteReader
                            While DBCommandO.Read = True
                                FieldCount += 1
                                fieldnames.Add(DBCommandO.GetString(0).ToUpper)
                            End While
                            DBCommandO.Close()
                        Else
                            Try
                                ' SHOW COLUMNS returns one row per column, with the name first. If
                                ' the read fails, fieldnames keeps only the names read before the
                                ' failure, and every other configured column is treated as missing
                                ' below.
                                DBCommand = New MySqlCommand("SHOW COLUMNS FROM " & m_TableNameCompleteFinal & " FROM " & m_DatabaseNameComplete, m_mySQLConn).ExecuteReader
                                While DBCommand.Read = True
                                    FieldCount += 1
                                    fieldnames.Add(DBCommand.GetString(0).ToUpper)
                                End While
                                DBCommand.Close()
                            Catch ex As Exception
                                Try
                                    If DBCommand Is Nothing = False Then
                                        DBCommand.Close()
                                    End If
                                Catch

                                End Try
                            End Try
                        End If

                        ' DBTransactionID is always the first possible clause, so it never needs a
                        ' leading comma and opens the Oracle "ADD (" itself.
                        If m_EnableTransactionIDProcessing = True Then
                            AddFieldsNeeded = True
                            ' FieldCount always equals fieldnames.Count, since both grow together
                            ' in the read loops above.
                            For FieldIndex As Integer = 0 To FieldCount - 1
                                ' The name is compared as fixed upper-case text. It is the one key
                                ' column whose name does not pass through CleanDBFieldName.
                                If CType(fieldnames.Item(FieldIndex), String) = "DBTRANSACTIONID" Then
                                    AddFieldsNeeded = False
                                    Exit For
                                End If
                            Next

                            If AddFieldsNeeded = True Then
                                ' WhereNeeded records that at least one ADD clause has been
                                ' appended. It decides whether the next clause needs a leading
                                ' comma, whether Oracle still needs its opening "ADD (", and
                                ' whether the statement is run at all.
                                WhereNeeded = True
                                ' DBTransactionID counts as a key column, so adding it requests
                                ' the MySQL index rebuild.
                                IndexNeeded = True
                                If m_Provider = DBProviderTypes.Oracle Then
                                    ' Oracle takes one parenthesised list and MySQL repeats ADD
                                    ' COLUMN per clause. Example with two new columns: Oracle
                                    ' "ALTER TABLE T ADD ( A NUMBER(6,0) NOT NULL, B NUMBER(4,0)
                                    ' NULL )"; MySQL "ALTER TABLE t ADD COLUMN A INTEGER NOT NULL,
                                    ' ADD COLUMN B BIT NULL;".
                                    SQLString = SQLString & "ADD ( "
                                    ' On Oracle, DBTransactionID is NUMBER(11,0), which is wide
                                    ' enough for any signed 32-bit value of up to ten digits. On
                                    ' MySQL it is INTEGER.
                                    SQLString = SQLString & "DBTransactionID NUMBER(11,0) NOT NULL"
                                Else
                                    SQLString = SQLString & "ADD COLUMN DBTransactionID INTEGER NOT NULL"
                                End If

                            End If
                        End If

                        If m_UseDateAndTimeField = True Then
                            AddFieldsNeeded = True
                            For FieldIndex As Integer = 0 To FieldCount - 1
                                ' fieldnames holds plain upper-case names, so each comparison uses
                                ' the CleanWithoutWrap form upper-cased. The generated DDL uses
                                ' the CompleteWithoutEndCharCheck form.
                                If CType(fieldnames.Item(FieldIndex), String) = OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap).ToUpper Then
                                    AddFieldsNeeded = False
                                    Exit For
                                End If
                            Next

                            If AddFieldsNeeded = True Then
                                If WhereNeeded = True Then
                                    SQLString = SQLString & ", "
                                Else
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & "ADD ( "
                                    End If
                                End If
                                WhereNeeded = True
                                ' Adding the date/time column always requests the rebuild, because
                                ' it is the first column of the unique time key.
                                IndexNeeded = True
                                If m_Provider = DBProviderTypes.Oracle Then
                                    ' With a separate millisecond column, the date/time column is
                                    ' an Oracle DATE, which stores whole seconds. Otherwise the
                                    ' sub-second part goes into TIMESTAMP(6) or TIMESTAMP(3).
                                    If m_UseMilliSecondFieldName = True Then
                                        SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " DATE NOT NULL"
                                    Else
                                        If m_DateTimeFieldHighRes = True Then
                                            SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " TIMESTAMP(6) NOT NULL"
                                        Else
                                            SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " TIMESTAMP(3) NOT NULL"
                                        End If
                                    End If
                                Else
                                    ' Columns added to an existing MySQL table are always plain
                                    ' DATETIME. The fractional-second DATETIME(6)/DATETIME(3)
                                    ' forms are used only in CREATE TABLE below.
                                    SQLString = SQLString & "ADD COLUMN " & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " DATETIME NOT NULL"
                                End If
                            End If
                        End If

                        If m_UseMilliSecondFieldName = True Then
                            AddFieldsNeeded = True
                            For FieldIndex As Integer = 0 To FieldCount - 1
                                If CType(fieldnames.Item(FieldIndex), String) = OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap).ToUpper Then
                                    AddFieldsNeeded = False
                                    Exit For
                                End If
                            Next

                            If AddFieldsNeeded = True Then
                                If WhereNeeded = True Then
                                    SQLString = SQLString & ", "
                                Else
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & "ADD ( "
                                    End If
                                End If
                                WhereNeeded = True
                                ' Adding a sub-second column requests an index rebuild only when
                                ' the date/time field is in use, since the unique time key is
                                ' built only with that field.
                                If m_UseDateAndTimeField = True Then
                                    IndexNeeded = True
                                End If
                                If m_Provider = DBProviderTypes.Oracle Then
                                    ' Every sub-second column is NUMBER(6,0) on Oracle, holding up
                                    ' to six digits such as 999999, and INTEGER on MySQL.
                                    SQLString = SQLString & OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " NUMBER(6,0) NOT NULL"
                                Else
                                    SQLString = SQLString & "ADD COLUMN " & OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " INTEGER NOT NULL"
                                End If
                            End If
                        End If

                        ' The microsecond and nanosecond columns repeat the millisecond steps
                        ' exactly: name lookup, a comma or Oracle "ADD (" prefix, an index request
                        ' only with date/time, and the same column types.
                        If m_UseMicroSecondFieldName = True Then
                            AddFieldsNeeded = True
                            For FieldIndex As Integer = 0 To FieldCount - 1
                                If CType(fieldnames.Item(FieldIndex), String) = OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap).ToUpper Then
                                    AddFieldsNeeded = False
                                    Exit For
                                End If
                            Next

                            If AddFieldsNeeded = True Then
                                If WhereNeeded = True Then
                                    SQLString = SQLString & ", "
                                Else
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & "ADD ( "
                                    End If
                                End If
                                WhereNeeded = True
                                If m_UseDateAndTimeField = True Then
                                    IndexNeeded = True
                                End If
                                If m_Provider = DBProviderTypes.Oracle Then
                                    SQLString = SQLString & OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " NUMBER(6,0) NOT NULL"
                                Else
                                    SQLString = SQLString & "ADD COLUMN " & OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " INTEGER NOT NULL"
                                End If
                            End If
                        End If

                        If m_UseNanoSecondFieldName = True Then
                            AddFieldsNeeded = True
                            For FieldIndex As Integer = 0 To FieldCount - 1
                                If CType(fieldnames.Item(FieldIndex), String) = OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap).ToUpper Then
                                    AddFieldsNeeded = False
                                    Exit For
                                End If
                            Next

                            If AddFieldsNeeded = True Then
                                If WhereNeeded = True Then
                                    SQLString = SQLString & ", "
                                Else
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & "ADD ( "
                                    End If
                                End If
                                WhereNeeded = True
                                If m_UseDateAndTimeField = True Then
                                    IndexNeeded = True
                                End If
                                If m_Provider = DBProviderTypes.Oracle Then
                                    SQLString = SQLString & OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " NUMBER(6,0) NOT NULL"
                                Else
                                    SQLString = SQLString & "ADD COLUMN " & OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " INTEGER NOT NULL"
                                End If
                            End If
                        End If

                        Dim Current10 As ClassDBField
                        ' Data fields are appended in m_Fields order after the key columns. A
                        ' field that is already present is skipped, so rerunning with an unchanged
                        ' configuration appends nothing.
                        For Each Current10 In m_Fields
                            AddFieldsNeeded = True

                            ' CleanName is the form written into the DDL. The matching below uses
                            ' the CleanWithoutWrap form upper-cased, recomputed for each existing
                            ' column it is compared with.
                            Dim CleanName As String = OASDataLog.CleanDBFieldName(Current10.DBFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck)
                            For FieldIndex As Integer = 0 To FieldCount - 1
                                If CType(fieldnames.Item(FieldIndex), String) = OASDataLog.CleanDBFieldName(Current10.DBFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap).ToUpper Then
                                    AddFieldsNeeded = False
                                    Exit For
                                End If
                            Next

                            If AddFieldsNeeded = True Then
                                If WhereNeeded = True Then
                                    SQLString = SQLString & ", "
                                Else
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & "ADD ( "
                                    End If
                                End If
                                WhereNeeded = True

                                If m_Provider = DBProviderTypes.Oracle Then
                                    SQLString = SQLString & CleanName
                                Else
                                    SQLString = SQLString & "ADD COLUMN " & CleanName
                                End If

                                ' The type mapping matches the CREATE TABLE branch below. For
                                ' example, an IntegerData field becomes NUMBER(11,0) on Oracle and
                                ' INTEGER on MySQL, and a BooleanData field becomes NUMBER(4,0) or
                                ' BIT. A DataType with no Case here appends no type, leaving only
                                ' the name followed by NULL.
                                Select Case Current10.DataType
                                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            SQLString = SQLString & " NUMBER(4,0)"
                                        Else
                                            SQLString = SQLString & " BIT"
                                        End If
                                    ' DoubleFloatData and SingleFloatData map to MySQL DOUBLE and
                                    ' FLOAT, its eight-byte and four-byte floating types. Oracle
                                    ' gets FLOAT and REAL for them.
                                    Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            SQLString = SQLString & " FLOAT"
                                        Else
                                            SQLString = SQLString & " DOUBLE"
                                        End If
                                    Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            SQLString = SQLString & " REAL"
                                        Else
                                            SQLString = SQLString & " FLOAT"
                                        End If
                                    Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            SQLString = SQLString & " NUMBER(11,0)"
                                        Else
                                            SQLString = SQLString & " INTEGER"
                                        End If
                                    Case ClassOASProperties.DataTypeDBTypes.StringData
                                        ' CHAR/NCHAR length is clamped to the range
                                        ' 1..m_MaxCharSize. Example with m_MaxCharSize = 255:
                                        ' TextLength 0 gives CHAR(1), and 500 gives CHAR(255).
                                        Dim size As Integer = Current10.TextLength
                                        If size < 1 Then
                                            size = 1
                                        ElseIf size > m_MaxCharSize Then
                                            size = m_MaxCharSize
                                        End If

                                        SQLString = SQLString & " CHAR(" & size.ToString("0") & ")"
                                    ' NChar uses the same 1..m_MaxCharSize clamp as StringData.
                                    Case ClassOASProperties.DataTypeDBTypes.NChar
                                        Dim size As Integer = Current10.TextLength
                                        If size < 1 Then
                                            size = 1
                                        ElseIf size > m_MaxCharSize Then
                                            size = m_MaxCharSize
                                        End If

                                        SQLString = SQLString & " NCHAR(" & size.ToString("0") & ")"
                                    Case ClassOASProperties.DataTypeDBTypes.Varchar
                                        ' A VARCHAR length below 1 or above m_MaxVarcharSize is
                                        ' unbounded: LONGTEXT on MySQL, the largest VARCHAR on
                                        ' Oracle.
                                        If Current10.TextLength < 1 Or Current10.TextLength > m_MaxVarcharSize Then
                                            If m_Provider = DBProviderTypes.mySQL Then
                                                SQLString = SQLString & " LONGTEXT"
                                            Else
                                                ' On Oracle, the out-of-range case becomes VARCHAR
                                                ' of the maximum size. With m_MaxVarcharSize = 4000,
                                                ' a TextLength of 0 or 5000 gives VARCHAR(4000), and
                                                ' 200 gives VARCHAR(200).
                                                SQLString = SQLString & " VARCHAR(" & m_MaxVarcharSize.ToString("0") & ")"
                                            End If
                                        Else
                                            SQLString = SQLString & " VARCHAR(" & Current10.TextLength.ToString("0") & ")"
                                        End If
                                    Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                        If Current10.TextLength < 1 Or Current10.TextLength > m_MaxVarcharSize Then
                                            If m_Provider = DBProviderTypes.mySQL Then
                                                ' On MySQL, the unbounded Unicode case is LONGTEXT
                                                ' with the utf8 character set. A length within range
                                                ' becomes NVARCHAR(n).
                                                SQLString = SQLString & " LONGTEXT CHARACTER SET utf8"
                                            Else
                                                SQLString = SQLString & " NVARCHAR(MAX)"
                                            End If
                                        Else
                                            SQLString = SQLString & " NVARCHAR(" & Current10.TextLength.ToString("0") & ")"
                                        End If
                                    ' Data fields of DateTime type get whole-second DATE or
                                    ' DATETIME here regardless of m_DateTimeFieldHighRes, whereas
                                    ' the SMO path follows that setting.
                                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            SQLString = SQLString & " DATE"
                                        Else
                                            SQLString = SQLString & " DATETIME"
                                        End If
                                    ' The Oracle NUMBER precisions cover each integer range: 20
                                    ' digits for 64-bit values, 6 for 16-bit values
                                    ' (-32768..32767) and 4 for 8-bit values (-128..127).
                                    Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            SQLString = SQLString & " NUMBER(20,0)"
                                        Else
                                            SQLString = SQLString & " BIGINT"
                                        End If

                                    Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            SQLString = SQLString & " NUMBER(6,0)"
                                        Else
                                            SQLString = SQLString & " SMALLINT"
                                        End If

                                    Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            SQLString = SQLString & " NUMBER(4,0)"
                                        Else
                                            SQLString = SQLString & " TINYINT"
                                        End If

                                End Select

                                ' Data columns are always nullable, so they can be added to a
                                ' populated table without a default.
                                SQLString = SQLString & " NULL"
                            End If
                        Next
                        ' The closing " )" or ";" is appended even when nothing was added. That
                        ' string is never executed, because the statement runs only when
                        ' WhereNeeded is True.
                        If m_Provider = DBProviderTypes.Oracle Then
                            SQLString = SQLString & " )"
                        Else
                            SQLString = SQLString & ";"
                        End If

                        If WhereNeeded = True Then 'If something actually changed execute the statment, otherwise just continue.
                            If m_Provider = DBProviderTypes.Oracle Then
                                Dim DBCommandFields As New OracleCommand(SQLString, oraclecon.OracleCn)
                                ' The ALTER has no local Try. A failure goes to the handler that
                                ' reports error 005 (and 004 on Oracle) and closes the connection.
                                DBCommandFields.ExecuteNonQuery()
                            Else
                                Dim DBCommandFields As New MySqlCommand(SQLString, m_mySQLConn)
                                ' 300 seconds instead of the driver default, so a long ALTER or
                                ' index build on a large table is not cut off.
                                DBCommandFields.CommandTimeout = 300
                                DBCommandFields.ExecuteNonQuery()
                            End If

                        End If

                        ' On Oracle, both possible constraint names are dropped on every run, and
                        ' failures, including an absent constraint, are ignored. No unique
                        ' constraint is recreated for Oracle in this routine.
                        If m_Provider = DBProviderTypes.Oracle Then
                            Try
                                Dim DropIndexSQL As String = "ALTER TABLE " & m_TableName.ToUpper & " DROP CONSTRAINT " & m_TableName.ToUpper & "DataTimeStamp"
                                Dim DBCommandI As New OracleCommand(DropIndexSQL, oraclecon.OracleCn)
                                DBCommandI.ExecuteNonQuery()
                            Catch ex As Exception

                            End Try
                            Try
                                Dim DropIndexSQL As String = "ALTER TABLE " & m_TableName.ToUpper & " DROP CONSTRAINT DataTimeStamp"
                                Dim DBCommandI As New OracleCommand(DropIndexSQL, oraclecon.OracleCn)
                                DBCommandI.ExecuteNonQuery()
                            Catch ex As Exception

                            End Try
                        End If

                        ' For MySQL the index is always dropped and recreated when a key column
                        ' was added. A failed drop is ignored, whether the index is absent or
                        ' error 1553 occurs, so the create below can still run.
                        If IndexNeeded = True Then
                            Try
                                If m_Provider <> DBProviderTypes.Oracle Then
                                    ' The index name is the upper-cased clean table name plus
                                    ' "DataTimeStamp". For a table named log1 that is
                                    ' LOG1DataTimeStamp, the same name the CREATE below uses.
                                    Dim DropIndexSQL As String = "DROP INDEX " & m_TableNameClean.ToUpper & "DataTimeStamp" & " ON " & m_TableNameCompleteFinal
                                    Dim DBCommandI As New MySqlCommand(DropIndexSQL, m_mySQLConn)
                                    DBCommandI.CommandTimeout = 300
                                    DBCommandI.ExecuteNonQuery()
                                End If
                            Catch ex As Exception
                                'Error 1553 - Cannot drop index 'Index Name': needed in a foreign key constraint.
                            End Try
                            ' A unique index over date/time plus the enabled sub-second columns is
                            ' used only when both the primary index and the date/time field are
                            ' enabled. Otherwise a unique DBTransactionID index is used if
                            ' transaction IDs are enabled.
                            If m_UsePrimaryIndex = True And m_UseDateAndTimeField = True Then
                                If m_Provider <> DBProviderTypes.Oracle Then
                                    Dim IndexSQL As String = "CREATE UNIQUE INDEX " & m_TableNameClean.ToUpper & "DataTimeStamp" & " ON " & m_TableNameCompleteFinal
                                    ' m_CompleteFieldNames is keyed by the configured name as
                                    ' entered. It must hold the date/time name and each enabled
                                    ' sub-second name.
                                    IndexSQL = IndexSQL & " (" & CType(m_CompleteFieldNames.Item(m_DateTimeFieldName), String)
                                    ' Each enabled sub-second column is appended in millisecond,
                                    ' microsecond, nanosecond order, matching the key order on the
                                    ' SMO path.
                                    If m_UseMilliSecondFieldName = True Then
                                        IndexSQL = IndexSQL & ", " & CType(m_CompleteFieldNames.Item(m_MilliSecondFieldName), String)
                                    End If
                                    If m_UseMicroSecondFieldName = True Then
                                        IndexSQL = IndexSQL & ", " & CType(m_CompleteFieldNames.Item(m_MicroSecondFieldName), String)
                                    End If
                                    If m_UseNanoSecondFieldName = True Then
                                        IndexSQL = IndexSQL & ", " & CType(m_CompleteFieldNames.Item(m_NanoSecondFieldName), String)
                                    End If
                                    ' With the date/time and millisecond fields enabled, the
                                    ' statement ends "(<date/time column>, <millisecond
                                    ' column>);", which makes a two-column key.
                                    IndexSQL = IndexSQL & ");"
                                    Dim DBCommandI As New MySqlCommand(IndexSQL, m_mySQLConn)
                                    DBCommandI.CommandTimeout = 300
                                    ' Creating a unique index fails if existing rows already share
                                    ' key values. With no local Try, that failure goes to the
                                    ' error 005 handler.
                                    DBCommandI.ExecuteNonQuery()
                                End If
                            ElseIf m_EnableTransactionIDProcessing = True Then
                                If m_Provider <> DBProviderTypes.Oracle Then 'Because this would fail for Oracle if executed.
                                    ' The transaction ID index name follows the same pattern, for
                                    ' example LOG1TransactionID for table log1.
                                    Dim IndexSQL As String = "CREATE UNIQUE INDEX " & m_TableNameClean.ToUpper & "TransactionID" & " ON " & m_TableNameCompleteFinal
                                    IndexSQL = IndexSQL & " (" & "DBTransactionID"
                                    IndexSQL = IndexSQL & ");"
                                    Dim DBCommandI As New MySqlCommand(IndexSQL, m_mySQLConn)
                                    DBCommandI.CommandTimeout = 300
                                    DBCommandI.ExecuteNonQuery()
                                End If
                            End If
                        End If
                    Else
                        ' For a new MySQL/Oracle table, the column order is DBTransactionID,
                        ' date/time, milliseconds, microseconds, nanoseconds, then the configured
                        ' data fields. AddedPrevious decides whether a comma is needed.
                        Dim SQLString As String = "CREATE TABLE "
                        ' The CREATE TABLE text uses the same column types as the ALTER branch,
                        ' with one exception: on MySQL 5.7 and later the date/time column gets
                        ' DATETIME(6) or DATETIME(3).
                        If m_Provider = DBProviderTypes.Oracle Then
                            SQLString = SQLString & m_TableName.ToUpper 'Oracle does not like schema only mySQL
                        Else
                            SQLString = SQLString & m_TableNameCompleteFinal
                        End If
                        SQLString = SQLString & " ("
                        Dim AddedPrevious As Boolean = False
                        ' DBTransactionID comes first when enabled and needs no comma.
                        ' AddedPrevious then makes every later column start with one.
                        If m_EnableTransactionIDProcessing = True Then
                            If m_Provider = DBProviderTypes.Oracle Then
                                SQLString = SQLString & "DBTransactionID NUMBER(11,0) NOT NULL"
                            Else
                                SQLString = SQLString & "DBTransactionID INTEGER NOT NULL"
                            End If
                            AddedPrevious = True
                        End If
                        If m_UseDateAndTimeField = True Then
                            If AddedPrevious = True Then
                                SQLString = SQLString & ", "
                            End If
                            If m_Provider = DBProviderTypes.Oracle Then
                                If m_UseMilliSecondFieldName = True Then
                                    SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " DATE NOT NULL"
                                Else
                                    If m_DateTimeFieldHighRes = True Then
                                        SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " TIMESTAMP(6) NOT NULL"
                                    Else
                                        SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " TIMESTAMP(3) NOT NULL"
                                    End If
                                End If
                            Else
                                If m_Provider = DBProviderTypes.mySQL Then
                                    ' Only CREATE TABLE reads mySQLVersionLess57. On older servers
                                    ' it falls back to DATETIME with no fractional seconds.
                                    If mySQLVersionLess57 = True Then
                                        'DATETIME fracional seconds were not added until 5.7
                                        SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " DATETIME NOT NULL"
                                    Else
                                        ' On MySQL 5.7 or later, the high-resolution setting picks
                                        ' DATETIME(6), with microsecond precision, and otherwise
                                        ' DATETIME(3), with millisecond precision.
                                        If m_DateTimeFieldHighRes = True Then
                                            SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " DATETIME(6) NOT NULL"
                                        Else
                                            SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " DATETIME(3) NOT NULL"
                                        End If
                                    End If
                                Else
                                    SQLString = SQLString & OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " DATETIME NOT NULL"
                                End If
                            End If
                            AddedPrevious = True
                        End If

                        If m_UseMilliSecondFieldName = True Then
                            If AddedPrevious = True Then
                                SQLString = SQLString & ", "
                            End If
                            If m_Provider = DBProviderTypes.Oracle Then
                                SQLString = SQLString & OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " NUMBER(6,0) NOT NULL"
                            Else
                                ' Sub-second columns in a new table are NOT NULL, matching the
                                ' ALTER branch.
                                SQLString = SQLString & OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " INTEGER NOT NULL"
                            End If
                            AddedPrevious = True
                        End If

                        If m_UseMicroSecondFieldName = True Then
                            If AddedPrevious = True Then
                                SQLString = SQLString & ", "
                            End If
                            If m_Provider = DBProviderTypes.Oracle Then
                                SQLString = SQLString & OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " NUMBER(6,0) NOT NULL"
                            Else
                                SQLString = SQLString & OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " INTEGER NOT NULL"
                            End If
                            AddedPrevious = True
                        End If

                        If m_UseNanoSecondFieldName = True Then
                            If AddedPrevious = True Then
                                SQLString = SQLString & ", "
                            End If
                            If m_Provider = DBProviderTypes.Oracle Then
                                SQLString = SQLString & OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " NUMBER(6,0) NOT NULL"
                            Else
                                SQLString = SQLString & OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck) & " INTEGER NOT NULL"
                            End If
                            AddedPrevious = True
                        End If

                        ' Every configured data field is written, since a new table has none.
                        ' After the first column AddedPrevious is True, so each later column gets
                        ' a comma.
                        Dim Current10 As ClassDBField
                        For Each Current10 In m_Fields
                            If AddedPrevious = True Then
                                SQLString = SQLString & ", "
                            End If
                            SQLString = SQLString & OASDataLog.CleanDBFieldName(Current10.DBFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CompleteWithoutEndCharCheck)
                            AddedPrevious = True
                            ' The type mapping is identical to the ALTER branch above; the
                            ' examples there apply here too.
                            Select Case Current10.DataType
                                Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & " NUMBER(4,0)"
                                    Else
                                        SQLString = SQLString & " BIT"
                                    End If
                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & " FLOAT"
                                    Else
                                        SQLString = SQLString & " DOUBLE"
                                    End If
                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & " REAL"
                                    Else
                                        SQLString = SQLString & " FLOAT"
                                    End If
                                Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & " NUMBER(11,0)"
                                    Else
                                        SQLString = SQLString & " INTEGER"
                                    End If
                                Case ClassOASProperties.DataTypeDBTypes.StringData
                                    Dim size As Integer = Current10.TextLength
                                    If size < 1 Then
                                        size = 1
                                    ElseIf size > m_MaxCharSize Then
                                        size = m_MaxCharSize
                                    End If

                                    SQLString = SQLString & " CHAR(" & size.ToString("0") & ")"
                                Case ClassOASProperties.DataTypeDBTypes.NChar
                                    Dim size As Integer = Current10.TextLength
                                    If size < 1 Then
                                        size = 1
                                    ElseIf size > m_MaxCharSize Then
                                        size = m_MaxCharSize
                                    End If

                                    SQLString = SQLString & " NCHAR(" & size.ToString("0") & ")"
                                Case ClassOASProperties.DataTypeDBTypes.Varchar
                                    If Current10.TextLength < 1 Or Current10.TextLength > m_MaxVarcharSize Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            SQLString = SQLString & " LONGTEXT"
                                        Else
                                            SQLString = SQLString & " VARCHAR(" & m_MaxVarcharSize.ToString("0") & ")"
                                        End If
                                    Else
                                        SQLString = SQLString & " VARCHAR(" & Current10.TextLength.ToString("0") & ")"
                                    End If
                                Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                    If Current10.TextLength < 1 Or Current10.TextLength > m_MaxVarcharSize Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            SQLString = SQLString & " LONGTEXT CHARACTER SET utf8"
                                        Else
                                            SQLString = SQLString & " NVARCHAR(MAX)"
                                        End If
                                    Else
                                        SQLString = SQLString & " NVARCHAR(" & Current10.TextLength.ToString("0") & ")"
                                    End If
                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & " DATE"
                                    Else
                                        SQLString = SQLString & " DATETIME"
                                    End If
                                Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & " NUMBER(20,0)"
                                    Else
                                        SQLString = SQLString & " BIGINT"
                                    End If

                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & " NUMBER(6,0)"
                                    Else
                                        SQLString = SQLString & " SMALLINT"
                                    End If

                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                    If m_Provider = DBProviderTypes.Oracle Then
                                        SQLString = SQLString & " NUMBER(4,0)"
                                    Else
                                        SQLString = SQLString & " TINYINT"
                                    End If

                            End Select
                            ' Data columns are nullable, while the key columns above are NOT NULL.
                            SQLString = SQLString & " NULL"
                        Next
                        ' The Oracle text ends without a semicolon, because the Oracle client
                        ' takes a single statement without one. If no key column is enabled and
                        ' m_Fields is empty, the text is "CREATE TABLE t ()", which the server
                        ' rejects into the error 005 handler.
                        If m_Provider = DBProviderTypes.Oracle Then
                            SQLString = SQLString & ")"
                        Else
                            SQLString = SQLString & ");"
                        End If

                        If m_Provider = DBProviderTypes.Oracle Then
                            Dim DBCommandCreateTable As New OracleCommand(SQLString, oraclecon.OracleCn)
                            ' Table creation has no local Try. A failure goes to the error 005
                            ' handler (and 004 on Oracle).
                            DBCommandCreateTable.ExecuteNonQuery()
                        Else
                            Dim DBCommandCreateTable As New MySqlCommand(SQLString, m_mySQLConn)
                            DBCommandCreateTable.CommandTimeout = 300
                            DBCommandCreateTable.ExecuteNonQuery()
                        End If

                        'CREATE UNIQUE INDEX indexname ON database.table_name (field_name, field_name_2);
                        If m_UsePrimaryIndex = True And m_UseDateAndTimeField = True Then
                            If m_Provider <> DBProviderTypes.Oracle Then
                                Dim IndexSQL As String = "CREATE UNIQUE INDEX " & m_TableNameClean.ToUpper & "DataTimeStamp" & " ON " & m_TableNameCompleteFinal
                                IndexSQL = IndexSQL & " (" & CType(m_CompleteFieldNames.Item(m_DateTimeFieldName), String)
                                If m_UseMilliSecondFieldName = True Then
                                    IndexSQL = IndexSQL & ", " & CType(m_CompleteFieldNames.Item(m_MilliSecondFieldName), String)
                                End If
                                If m_UseMicroSecondFieldName = True Then
                                    IndexSQL = IndexSQL & ", " & CType(m_CompleteFieldNames.Item(m_MicroSecondFieldName), String)
                                End If
                                If m_UseNanoSecondFieldName = True Then
                                    IndexSQL = IndexSQL & ", " & CType(m_CompleteFieldNames.Item(m_NanoSecondFieldName), String)
                                End If
                                IndexSQL = IndexSQL & ");"
                                Dim DBCommandCreateIndex As New MySqlCommand(IndexSQL, m_mySQLConn)
                                DBCommandCreateIndex.CommandTimeout = 300
                                DBCommandCreateIndex.ExecuteNonQuery()
                            End If
                        ElseIf m_EnableTransactionIDProcessing = True Then
                            If m_Provider <> DBProviderTypes.Oracle Then 'Because this would fail for Oracle if executed.
                                Dim IndexSQL As String = "CREATE UNIQUE INDEX " & m_TableNameClean.ToUpper & "TransactionID" & " ON " & m_TableNameCompleteFinal
                                IndexSQL = IndexSQL & " (" & "DBTransactionID"
                                IndexSQL = IndexSQL & ");"
                                Dim DBCommandI As New MySqlCommand(IndexSQL, m_mySQLConn)
                                DBCommandI.CommandTimeout = 300
                                DBCommandI.ExecuteNonQuery()
                            End If
                        End If

                    End If
                    ' The MySQL and Oracle paths always end here. Everything below runs only for
                    ' the SQL Server providers through SMO, including the one-time success logs
                    ' for errors 004 and 005.
                    If m_SystemErrorCreateTable7 = True Then
                        m_SystemErrorCreateTable7 = False
                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 007", 7, "ClassDBConn: CreateTableAndFields: Main OK", False, False, "")
                    End If
                    Exit Sub
                End If

                ' On the SMO path TableExists is recomputed from the lookup result and later picks
                ' between Alter and Create.
                If LogTable Is Nothing Then
                    TableExists = False
                    ' This only builds an in-memory SMO object. Nothing exists on the server until
                    ' Create runs below.
                    LogTable = New Table(db, m_TableCleanShortName, m_TableCleanSchema)
                    If m_SystemErrorCreateTable3 = True Then
                        m_SystemErrorCreateTable3 = False
                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 003", 3, "Table created.", False, False, "")
                    End If
                Else
                    TableExists = True
                    If m_SystemErrorCreateTable3 = True Then
                        m_SystemErrorCreateTable3 = False
                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 003", 3, "Table exists.", False, False, "")
                    End If
                End If

                ' Errors 004 and 005 are cleared once the SMO table object is in hand, before any
                ' column is checked, so a later field failure does not keep them latched.
                If m_SystemErrorCreateTable4 = True Then
                    m_SystemErrorCreateTable4 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 004", 4, "Success accessing table", False, False, "")
                End If
                If m_SystemErrorCreateTable5 = True Then
                    m_SystemErrorCreateTable5 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 005", 5, "Success accessing table", False, False, "")
                End If
            Catch ex As Exception
                ' Open readers are closed first, each in its own Try, so a failing close skips
                ' neither the other reader nor the reporting below.
                Try
                    If DBCommand Is Nothing = False Then
                        DBCommand.Close()
                        DBCommand = Nothing
                    End If
                Catch

                End Try
                Try
                    If DBCommandO Is Nothing = False Then
                        DBCommandO.Close()
                        DBCommandO = Nothing
                    End If
                Catch

                End Try
                If m_UseTagValueForErrors = True And m_TagForErrors <> "" Then
                    If m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                        ' Tag value 6 marks a table creation failure.
                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 6)
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "****** Error Tag set to 6")
                            End If
                        End If
                    End If
                End If

                ' Error 004 is logged only for Oracle and names the server, database and table.
                ' Error 005, with the exception text, is logged for every provider.
                If m_Provider = DBProviderTypes.Oracle Then
                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 004", 4, "Error Creating Table and Fields: Logging Group: " & m_Name & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName, False, False, "", New StackFrame(0, True))
                    m_SystemErrorCreateTable4 = True
                    m_NeedsClearTableSystemErrors = True
                End If

                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 005", 5, "ClassDBConn: CreateTableAndFields: Error creating Table: Logging Group: " & m_Name & " TableName: " & SetTableName & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorCreateTable5 = True
                m_NeedsClearTableSystemErrors = True

                ' The group is marked ErrorCreatingTable. The error time is again UTC, whatever
                ' the alarm timestamp setting is.
                m_ConnectionState = ConnectionStateTypes.ErrorCreatingTable
                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingTable
                m_LastTimeOpenedDBWithError = Date.UtcNow

                ' The shared connection entry is closed and removed exactly as after an open
                ' failure, without checking the other groups that use it.
                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim DBConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                            Try
                                If DBConnection.SQLCn Is Nothing = False Then
                                    DBConnection.SQLCn.Close()
                                End If
                            Catch
                            End Try
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim DBConnection As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                            Try
                                If DBConnection.OracleCn Is Nothing = False Then
                                    DBConnection.OracleCn.Close()
                                End If
                            Catch
                            End Try
                        End If
                        m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                    End If
                End SyncLock

                'Create alarm
                Dim Current2 As ClassAlarmToProcess
                If TimeStampIsUTC = True Then
                    ' The alarm name is the same as for the open failure, with a message naming
                    ' table creation.
                    Current2 = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Table", True, 0, Date.UtcNow, 0, False, False)
                Else
                    Current2 = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Table", True, 0, Date.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(Current2)
                End SyncLock
                m_LastAlarmState = True

                ' After a table failure the MySQL connection is closed, so the next call must
                ' reopen it.
                If m_mySQLConn Is Nothing = False Then
                    Try
                        m_mySQLConn.Close()
                    Catch ex5 As Exception
                    End Try
                End If

                ' The table handler ends the call here, so the SMO column work below is skipped.
                Exit Sub
            End Try

            ' AddIndex is set when DBTransactionID or the date/time column is added. Together with
            ' the sub-second flags, it decides whether the unique time key is rebuilt.
            Dim AddIndex As Boolean = False
            Dim MSFieldExists As Boolean = False
            Dim MICFieldExists As Boolean = False
            Dim NSFieldExists As Boolean = False

            Dim NewColumn As Column

            ' Any unhandled failure while building columns and indexes goes to the error 017
            ' handler at the end.
            Try
                ' Column names are keyed upper-case so lookups ignore case. If two names differ
                ' only in case, the first is kept.
                Dim ColHash As New Dictionary(Of String, Object)
                ' For a freshly built table object Columns is empty, so every enabled key column
                ' and every configured data field is added below.
                For FieldIndex As Integer = 0 To LogTable.Columns.Count - 1
                    Dim CurColName As String = LogTable.Columns(FieldIndex).Name
                    If Not ColHash.ContainsKey(CurColName.ToUpper) Then
                        ColHash.Add(CurColName.ToUpper, CurColName)
                    End If
                Next

                If m_EnableTransactionIDProcessing = True Then
                    ' The transaction ID column is matched by its fixed upper-case name, as on the
                    ' MySQL and Oracle path.
                    If ColHash.ContainsKey("DBTRANSACTIONID") = False Then
                        NewColumn = New Column()
                        ' Parent must be set before the column is added, so SMO knows which table
                        ' the column belongs to.
                        NewColumn.Parent = LogTable
                        NewColumn.Name = "DBTransactionID"
                        NewColumn.DataType = DataType.Int
                        LogTable.Columns.Add(NewColumn)
                        FieldsAdded = True
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBConn:CreatTableAndFields The field name did not exist and was created: DBTransactionID")
                            End If
                        End If
                        AddIndex = True
                    End If
                End If

                If m_UseDateAndTimeField = True Then
                    'Add DateTime field
                    If ColHash.ContainsKey(m_DateTimeFieldName.ToUpper) = False Then
                        NewColumn = New Column()
                        NewColumn.Parent = LogTable
                        NewColumn.Name = m_DateTimeFieldName
                        If m_DateTimeFieldHighRes = True Then
                            ' DateTime2(7) stores fractions down to 100 nanoseconds; DateTime is
                            ' the lower-resolution type.
                            NewColumn.DataType = DataType.DateTime2(7)
                        Else
                            NewColumn.DataType = DataType.DateTime
                        End If
                        ' A NOT NULL column without a default cannot be added to a table that
                        ' already holds rows. So a new date/time column is made nullable on an
                        ' existing table and NOT NULL only when the whole table is being created.
                        If TableExists = True Then
                            NewColumn.Nullable = True
                        Else
                            NewColumn.Nullable = False
                        End If
                        LogTable.Columns.Add(NewColumn)
                        FieldsAdded = True
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBConn:CreatTableAndFields The field name did not exist and was created: " & m_DateTimeFieldName)
                            End If
                        End If
                        ' Adding the date/time column sets AddIndex, so the unique time key is
                        ' rebuilt to include it.
                        AddIndex = True
                    End If
                End If

                If m_UseMilliSecondFieldName = True Then
                    If ColHash.ContainsKey(m_MilliSecondFieldName.ToUpper) = False Then
                        NewColumn = New Column()
                        NewColumn.Parent = LogTable
                        NewColumn.Name = m_MilliSecondFieldName
                        ' Nullable is set only for an existing table. On a new table the property
                        ' is left at its SMO default.
                        If TableExists = True Then
                            NewColumn.Nullable = True
                        End If
                        If m_Provider = DBProviderTypes.Oracle Then
                            NewColumn.DataType = DataType.Numeric(11, 0)
                        Else
                            NewColumn.DataType = DataType.Int
                        End If
                        LogTable.Columns.Add(NewColumn)
                        FieldsAdded = True
                        MSFieldExists = True
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBConn:CreatTableAndFields The field name did not exist and was created: " & m_MilliSecondFieldName)
                            End If
                        End If
                    End If
                Else
                    ' With milliseconds switched off, a column still present under that name is
                    ' dropped, taking its stored values with it. When the time key is in use, the
                    ' rebuild below then leaves that column out.
                    If ColHash.ContainsKey(m_MilliSecondFieldName.ToUpper) = True Then
                        MSFieldExists = True
                        ' The index is removed before the millisecond column, because SQL Server
                        ' refuses to drop a column that an index still references. Removal errors
                        ' are ignored, since the index may not exist.
                        Try
                            LogTable.Indexes.Remove(m_TableNameClean & "DataTimeStamp")
                        Catch ex2 As Exception

                        End Try
                        LogTable.Columns.Remove(m_MilliSecondFieldName)
                        ' IsTableChanged forces LogTable.Alter below even when no column was
                        ' added, so the drop reaches the server.
                        IsTableChanged = True
                    End If
                End If

                ' The microsecond and nanosecond columns repeat the millisecond handling, except
                ' that adding them writes no transaction log line.
                If m_UseMicroSecondFieldName = True Then
                    If ColHash.ContainsKey(m_MicroSecondFieldName.ToUpper) = False Then
                        NewColumn = New Column()
                        NewColumn.Parent = LogTable
                        NewColumn.Name = m_MicroSecondFieldName
                        If TableExists = True Then
                            NewColumn.Nullable = True
                        End If
                        If m_Provider = DBProviderTypes.Oracle Then
                            NewColumn.DataType = DataType.Numeric(11, 0)
                        Else
                            NewColumn.DataType = DataType.Int
                        End If
                        LogTable.Columns.Add(NewColumn)
                        FieldsAdded = True
                        MICFieldExists = True
                    End If
                Else
                    If ColHash.ContainsKey(m_MicroSecondFieldName.ToUpper) = True Then
                        MICFieldExists = True
                        Try
                            LogTable.Indexes.Remove(m_TableNameClean & "DataTimeStamp")
                        Catch ex2 As Exception

                        End Try
                        LogTable.Columns.Remove(m_MicroSecondFieldName)
                        IsTableChanged = True
                    End If
                End If

                If m_UseNanoSecondFieldName = True Then
                    If ColHash.ContainsKey(m_NanoSecondFieldName.ToUpper) = False Then
                        NewColumn = New Column()
                        NewColumn.Parent = LogTable
                        NewColumn.Name = m_NanoSecondFieldName
                        If TableExists = True Then
                            NewColumn.Nullable = True
                        End If
                        If m_Provider = DBProviderTypes.Oracle Then
                            NewColumn.DataType = DataType.Numeric(11, 0)
                        Else
                            NewColumn.DataType = DataType.Int
                        End If
                        LogTable.Columns.Add(NewColumn)
                        FieldsAdded = True
                        NSFieldExists = True
                    End If
                Else
                    If ColHash.ContainsKey(m_NanoSecondFieldName.ToUpper) = True Then
                        NSFieldExists = True
                        Try
                            LogTable.Indexes.Remove(m_TableNameClean & "DataTimeStamp")
                        Catch ex2 As Exception

                        End Try
                        LogTable.Columns.Remove(m_NanoSecondFieldName)
                        IsTableChanged = True
                    End If
                End If

                Dim Current10 As ClassDBField
                For Each Current10 In m_Fields
                    'Add and check that table has field
                    Dim TableField As String = OASDataLog.CleanDBFieldName(Current10.DBFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.CleanWithoutWrap)
                    If ColHash.ContainsKey(TableField.ToUpper) = False Then
                        NewColumn = New Column()
                        NewColumn.Parent = LogTable
                        NewColumn.Name = TableField
                        ' Data columns are always nullable for the same reason as the date/time
                        ' column: existing rows have no value for them.
                        NewColumn.Nullable = True
                        ' On SQL Server, Float is the eight-byte floating type and Real the
                        ' four-byte one. With m_MaxVarcharSize = 4000, a Varchar field with a
                        ' TextLength of 0 or 9000 gets VARCHAR(MAX), and one with 50 gets
                        ' VARCHAR(50).
                        Select Case Current10.DataType

                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                NewColumn.DataType = DataType.Bit
                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                NewColumn.DataType = DataType.Float
                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                NewColumn.DataType = DataType.Real
                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                NewColumn.DataType = DataType.Int
                            Case ClassOASProperties.DataTypeDBTypes.StringData
                                Dim size As Integer = Current10.TextLength
                                If size < 1 Then
                                    size = 1
                                ElseIf size > m_MaxVarcharSize Then
                                    size = m_MaxVarcharSize
                                End If
                                ' On SQL Server, StringData maps to NVARCHAR clamped by
                                ' m_MaxVarcharSize, not to CHAR limited by m_MaxCharSize as on
                                ' MySQL/Oracle. Example: TextLength 0 gives NVARCHAR(1).
                                NewColumn.DataType = DataType.NVarChar(size)
                            Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                If Current10.TextLength < 1 Or Current10.TextLength > m_MaxVarcharSize Then
                                    NewColumn.DataType = DataType.NVarCharMax
                                Else
                                    NewColumn.DataType = DataType.NVarChar(Current10.TextLength)
                                End If
                            Case ClassOASProperties.DataTypeDBTypes.NChar
                                Dim size As Integer = Current10.TextLength
                                If size < 1 Then
                                    size = 1
                                ElseIf size > m_MaxCharSize Then
                                    size = m_MaxCharSize
                                End If
                                NewColumn.DataType = DataType.NChar(size)
                            Case ClassOASProperties.DataTypeDBTypes.Varchar
                                If Current10.TextLength < 1 Or Current10.TextLength > m_MaxVarcharSize Then
                                    NewColumn.DataType = DataType.VarCharMax
                                Else
                                    NewColumn.DataType = DataType.VarChar(Current10.TextLength)
                                End If
                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                ' Unlike on MySQL and Oracle, DateTime data fields here follow
                                ' m_DateTimeFieldHighRes and become DateTime2(7) or DateTime.
                                If m_DateTimeFieldHighRes = True Then
                                    NewColumn.DataType = DataType.DateTime2(7)
                                Else
                                    NewColumn.DataType = DataType.DateTime
                                End If
                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                NewColumn.DataType = DataType.BigInt
                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                NewColumn.DataType = DataType.SmallInt
                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                NewColumn.DataType = DataType.TinyInt

                        End Select

                        LogTable.Columns.Add(NewColumn)
                        FieldsAdded = True
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBConn:CreatTableAndFields The field name did not exist, added: " & Current10.DBFieldName)
                            End If
                        End If
                    End If
                Next

                ' Without the date/time key, any DataTimeStamp index is removed and
                ' DBTransactionID becomes the clustered index, if transaction IDs are enabled.
                ' Removal errors are ignored, since either index may be absent.
                If (m_UsePrimaryIndex = True And m_UseDateAndTimeField = True) = False Then
                    If m_Provider <> DBProviderTypes.Oracle Then
                        Try
                            LogTable.Indexes.Remove(m_TableNameClean & "DataTimeStamp")
                        Catch ex As Exception

                        End Try
                        Try
                            LogTable.Indexes.Remove(m_TableNameClean & "TransactionID")
                        Catch ex As Exception

                        End Try
                        If m_EnableTransactionIDProcessing = True Then
                            ' The index name is the clean table name plus "TransactionID", for
                            ' example log1TransactionID. Unlike on MySQL, the table name is not
                            ' upper-cased here.
                            Dim NewIndex As New Index(LogTable, m_TableNameClean & "TransactionID")
                            NewIndex.IndexedColumns.Add(New IndexedColumn(NewIndex, "DBTransactionID"))
                            ' A table can hold only one clustered index. That is why the
                            ' DataTimeStamp index is removed just above, before this clustered
                            ' index on DBTransactionID is added.
                            NewIndex.IsClustered = True
                            ' IndexKeyType.None makes this a plain, non-unique index. The MySQL
                            ' path creates the TransactionID index as UNIQUE instead.
                            NewIndex.IndexKeyType = IndexKeyType.None
                            ' A failed index add is ignored. FieldsAdded is set only when Add
                            ' succeeds, so only then does the index itself force an Alter.
                            Try
                                LogTable.Indexes.Add(NewIndex)
                                FieldsAdded = True
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                Else
                    ' The unique clustered index is rebuilt only when a time column was added, or
                    ' a sub-second column was added or dropped. MSFieldExists, MICFieldExists and
                    ' NSFieldExists are set in both of those cases, so here they mean "changed"
                    ' rather than "present".
                    If AddIndex = True Or MSFieldExists = True Or MICFieldExists = True Or NSFieldExists = True And m_Provider <> DBProviderTypes.Oracle Then
                        Try
                            ' Both indexes are removed before the clustered unique key is added,
                            ' because the TransactionID index may be the clustered one and a table
                            ' allows only one.
                            LogTable.Indexes.Remove(m_TableNameClean & "TransactionID")
                        Catch ex As Exception

                        End Try
                        Try
                            LogTable.Indexes.Remove(m_TableNameClean & "DataTimeStamp")
                        Catch ex As Exception

                        End Try

                        ' The new index has the same name as the one removed just above, so the
                        ' rebuilt key replaces it.
                        Dim NewIndex As New Index(LogTable, m_TableNameClean & "DataTimeStamp")
                        ' Key column order is date/time first, then milliseconds, microseconds and
                        ' nanoseconds. A row is unique only on the full combination, so two rows
                        ' in the same second differ by their sub-second values.
                        NewIndex.IndexedColumns.Add(New IndexedColumn(NewIndex, m_DateTimeFieldName))
                        ' DriUniqueKey makes SMO script the index as a UNIQUE constraint, so a row
                        ' that repeats the full time key is rejected on insert.
                        NewIndex.IndexType = IndexType.ClusteredIndex
                        NewIndex.IndexKeyType = IndexKeyType.DriUniqueKey
                        If m_UseMilliSecondFieldName = True Then
                            NewIndex.IndexedColumns.Add(New IndexedColumn(NewIndex, m_MilliSecondFieldName))
                        End If
                        If m_UseMicroSecondFieldName = True Then
                            NewIndex.IndexedColumns.Add(New IndexedColumn(NewIndex, m_MicroSecondFieldName))
                        End If
                        If m_UseNanoSecondFieldName = True Then
                            NewIndex.IndexedColumns.Add(New IndexedColumn(NewIndex, m_NanoSecondFieldName))
                        End If
                        ' A failed Add is ignored, but IsTableChanged is still set, so an existing
                        ' table still goes through Alter.
                        Try
                            LogTable.Indexes.Add(NewIndex)
                        Catch ex As Exception

                        End Try
                        IsTableChanged = True
                    End If
                End If

                ' Alter and Create failures are collected in CreateTableErrorString rather than
                ' thrown, so they are logged as error 006 without leaving this block.
                Dim CreateTableErrorString As String = ""
                If TableExists = True Then
                    ' Alter runs only when something changed, so an unchanged table costs no
                    ' server round trip.
                    If FieldsAdded = True Or IsTableChanged = True Then
                        Try
                            ' Alter sends the pending column adds, drops and index changes on
                            ' LogTable to the server.
                            LogTable.Alter()
                        Catch ex As Exception
                            ' The message tells whether the failed Alter carried new fields or
                            ' only drops and index changes.
                            If FieldsAdded = False Then
                                CreateTableErrorString = "ClassDBConn: CreateTableAndFields: Could not alter table : Logging Group: " & m_Name & " " & ex.Message
                            Else
                                CreateTableErrorString = "ClassDBConn: CreateTableAndFields: Could not add fields to table : Logging Group: " & m_Name & " " & ex.Message
                            End If
                        End Try
                    End If
                Else
                    Try
                        ' The table must be added to the database collection before Create sends
                        ' it to the server.
                        db.Tables.Add(LogTable)
                        ' Create scripts the whole table, with its columns and any index added
                        ' above.
                        LogTable.Create()
                    Catch ex As Exception
                        CreateTableErrorString = "ClassDBConn: CreateTableAndFields: Could not add table : Logging Group: " & m_Name & " " & ex.Message
                    End Try
                    Try
                        ' The table is fetched again so later use works with the server's copy. A
                        ' Nothing result is handled by the block below.
                        LogTable = db.Tables.Item(m_TableCleanShortName, m_TableCleanSchema) 'SQL Errors
                    Catch ex As Exception
                        If CreateTableErrorString = "" Then
                            CreateTableErrorString = "ClassDBConn: CreateTableAndFields: "
                        End If
                        ' If both Create and the refetch failed, the string holds both messages,
                        ' one after the other.
                        CreateTableErrorString = CreateTableErrorString & "Could not add table name - " & m_TableNameClean & " to database : Logging Group: " & m_Name & " " & ex.Message
                    End Try
                End If

                ' Error 006 stays latched in m_SystemErrorCreateTable6 until a later call
                ' completes without an error string and logs the recovery once.
                If CreateTableErrorString <> "" Then
                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 006", 6, CreateTableErrorString, False, False, "", New StackFrame(0, True))
                    m_SystemErrorCreateTable6 = True
                Else
                    If m_SystemErrorCreateTable6 = True Then
                        m_SystemErrorCreateTable6 = False
                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 006", 6, "ClassDBConn: CreateTableAndFields: Creating Table : Logging Group: " & m_Name, False, False, "")
                    End If
                End If

                ' A missing table after the create attempt puts the connection into
                ' ErrorCreatingFields and raises the field alarm. Processing still continues to
                ' the latch reset below.
                If LogTable Is Nothing = True Then
                    'Write Tag Value - Error with DB
                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" Then
                        If m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                            ' Tag value 7 is shared with the field failure handler below.
                            OASWriteTagValues.AddWriteValue(m_TagForErrors, 7)
                            If OASLogs.m_LogTransactionsDataLog = True Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                    OASLogs.LogCustomString(m_Name, "****** Error Tag set to 7")
                                End If
                            End If
                        End If
                    End If

                    ' This 006 entry is logged in addition to any collected message above. Unlike
                    ' that path, it also sets m_NeedsClearTableSystemErrors.
                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 006", 6, "ClassDBConn: CreateTableAndFields: Error creating Table : Logging Group: " & m_Name, False, False, "", New StackFrame(0, True))
                    m_SystemErrorCreateTable6 = True
                    m_NeedsClearTableSystemErrors = True


                    ' The state here is ErrorCreatingFields, not ErrorCreatingTable, even though
                    ' the table object is missing.
                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingFields
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingFields
                    m_LastTimeOpenedDBWithError = Date.UtcNow

                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                Dim DBConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                ' The connection is shared by logging groups with the same
                                ' connection number. This group first marks itself inactive, and
                                ' the connection is closed only when no registered group is still
                                ' active.
                                DBConnection.SetDBConnNameState(m_InstanceGUID, False)
                                ' Closing is considered only when the shared connection is Open or
                                ' PendingConnection. In any other state, only this group's flag is
                                ' cleared.
                                If DBConnection.State = ConnectionStates.Open Or DBConnection.State = ConnectionStates.PendingConnection Then
                                    ' allfalse stays True only if no registered group's flag is
                                    ' True, and that includes the case where DBConnNames is empty.
                                    Dim allfalse As Boolean = True
                                    For Each netstate As Boolean In DBConnection.DBConnNames.Values
                                        If netstate = True Then
                                            allfalse = False
                                            Exit For
                                        End If
                                    Next
                                    If allfalse = True Then
                                        Try
                                            ' The shared state is set to Closed before the
                                            ' underlying close, so other groups see the connection
                                            ' as closed even if Close throws.
                                            DBConnection.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                            DBConnection.SQLCn.Close()
                                        Catch
                                        End Try
                                    End If
                                End If
                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                Dim DBConnection As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                ' The Oracle connection follows the same shared-close rule.
                                DBConnection.SetDBConnNameState(m_InstanceGUID, False)
                                If DBConnection.State = ConnectionStates.Open Or DBConnection.State = ConnectionStates.PendingConnection Then
                                    Dim allfalse As Boolean = True
                                    For Each netstate As Boolean In DBConnection.DBConnNames.Values
                                        If netstate = True Then
                                            allfalse = False
                                            Exit For
                                        End If
                                    Next
                                    If allfalse = True Then
                                        Try
                                            DBConnection.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                            DBConnection.OracleCn.Close()
                                        Catch
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End SyncLock

                    'Create alarm
                    Dim Current2 As ClassAlarmToProcess
                    If TimeStampIsUTC = True Then
                        ' The alarm name is the same again, this time with a message naming field
                        ' creation.
                        Current2 = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Fields", True, 0, Date.UtcNow, 0, False, False)
                    Else
                        Current2 = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Fields", True, 0, Date.Now, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(Current2)
                    End SyncLock
                    m_LastAlarmState = True
                End If
                ' The recovery for latch 017 is logged here even after the missing-table branch
                ' above has run, because that branch reports under 006.
                If m_SystemErrorCreateFields17 = True Then
                    m_SystemErrorCreateFields17 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 017", 17, "ClassDBConn: CreateTableAndFields: Creating Fields : Logging Group: " & m_Name, False, False, "")
                End If
                ' Latch 007 is cleared at the end of the SMO path; the MySQL and Oracle path
                ' clears it before leaving.
                If m_SystemErrorCreateTable7 = True Then
                    m_SystemErrorCreateTable7 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 007", 7, "ClassDBConn: CreateTableAndFields: Main OK", False, False, "")
                End If
            Catch ex As Exception
                ' Field and index failures write tag value 7, the same code as a missing table
                ' after creation.
                If m_UseTagValueForErrors = True And m_TagForErrors <> "" Then
                    If m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 7)
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "****** Error Tag set to 7")
                            End If
                        End If
                    End If
                End If
                ' Error 017 is the field-stage counterpart of 006 and carries the exception text.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateFields - 017", 17, "ClassDBConn: CreateTableAndFields: Error creating Fields 8: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorCreateFields17 = True
                m_NeedsClearTableSystemErrors = True


                m_ConnectionState = ConnectionStateTypes.ErrorCreatingFields
                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingFields
                m_LastTimeOpenedDBWithError = Date.UtcNow

                ' Unlike the open and table handlers, this handler releases the connection through
                ' the group-aware close and leaves the entry in the hashtable.
                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim DBConnection As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                            DBConnection.SetDBConnNameState(m_InstanceGUID, False)
                            If DBConnection.State = ConnectionStates.Open Or DBConnection.State = ConnectionStates.PendingConnection Then
                                Dim allfalse As Boolean = True
                                For Each netstate As Boolean In DBConnection.DBConnNames.Values
                                    If netstate = True Then
                                        allfalse = False
                                        Exit For
                                    End If
                                Next
                                If allfalse = True Then
                                    Try
                                        DBConnection.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                        DBConnection.SQLCn.Close()
                                    Catch
                                    End Try
                                End If
                            End If
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim DBConnection As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                            DBConnection.SetDBConnNameState(m_InstanceGUID, False)
                            If DBConnection.State = ConnectionStates.Open Or DBConnection.State = ConnectionStates.PendingConnection Then
                                Dim allfalse As Boolean = True
                                For Each netstate As Boolean In DBConnection.DBConnNames.Values
                                    If netstate = True Then
                                        allfalse = False
                                        Exit For
                                    End If
                                Next
                                If allfalse = True Then
                                    Try
                                        DBConnection.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                        DBConnection.OracleCn.Close()
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    End If
                End SyncLock

                'Create alarm
                Dim Current2 As ClassAlarmToProcess
                If TimeStampIsUTC = True Then
                    Current2 = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Fields", True, 0, Date.UtcNow, 0, False, False)
                Else
                    Current2 = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Creating Fields", True, 0, Date.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(Current2)
                End SyncLock
                m_LastAlarmState = True

                ' The call ends here after a field failure, with latch 007 left unchanged.
                Exit Sub
            End Try

        Catch ex7 As Exception
            ' The outer handler only logs and latches error 007. It changes no connection state
            ' and raises no alarm.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 007", 7, "ClassDBConn: CreateTableAndFields: Main Exception: " & ex7.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorCreateTable7 = True
            m_NeedsClearTableSystemErrors = True
        End Try
    End Sub
End Class
