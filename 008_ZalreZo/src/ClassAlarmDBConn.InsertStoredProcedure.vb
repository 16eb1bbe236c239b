' Creates the insert stored procedure that a logging group uses to write alarm rows, for MySQL,
' for SQL Server and its desktop kind, and for Oracle. CreateStoredProc first builds one procedure
' name from the schema, the table and the group, and drops any old procedure with that name. It
' then writes CREATE text for either the 18 base columns or the 27-parameter m_ZALDETORGarvaRen
' column set, and binds typed parameters on the member command (m_mySQLCmd, m_sqlcmd or m_cmd) in
' the same order. Last, it runs the CREATE and points that command at the new procedure. The
' procedure name, the CREATE parameter list and the binding order have to stay in step. Failure is
' reported only through the shared state fields and an alarm on AlarmsToProcessQueue.
Imports System.Management
Imports Microsoft.Data.SqlClient
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client

Partial Friend Class ClassAlarmDBConn

#Region "Database"

    ''' <summary>
    ''' Drops any existing insert procedure for this logging group and builds a CREATE statement for
    ''' the provider and the m_ZALDETORGarvaRen column set. It then binds typed parameters on the member
    ''' command in the procedure's order, creates the procedure and switches the command to call it.
    ''' Every failure after the DROP takes the same exit: state set to ErrorCreatingStoredProcedure,
    ''' a system alarm queued, the connection or connections closed, and an early return.
    ''' </summary>
    Private Sub CreateStoredProc()

        ' Only the outermost catch at the end lacks the alarm path. An exception that escapes
        ' every inner block, such as one from CleanLoggingGroupName, is only logged and leaves
        ' m_ConnectionState as it was.
        Try
            ' Every branch of the m_ZALDETORGarvaRen test below assigns this: the Oracle branch,
            ' the MySQL branch and the branch for all remaining providers. So it always holds
            ' CREATE text by the time the final Try runs.
            Dim strSQLCreateFinal As String
            ' These start as Nothing, and only the local that matches m_Provider is created. For
            ' any other provider all three stay Nothing, and the DROP block below does nothing.
            Dim sqlcmd As SqlCommand = Nothing
            Dim cmd As OracleCommand = Nothing
            Dim mySQLCmd As MySqlCommand = Nothing

            ' These three locals serve only the DROP below; the commands that later call the
            ' procedure are the m_ members.
            If m_Provider = DBProviderTypes.mySQL Then
                mySQLCmd = New MySql.Data.MySqlClient.MySqlCommand()
            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                ' SQLServerDesktop_MDSE takes every SQL Server path in this method, including the
                ' SqlClient command and parameter types.
                sqlcmd = New SqlCommand()
            ElseIf m_Provider = DBProviderTypes.Oracle Then
                ' The Oracle local, like the SQL Server one, is not set back to Nothing after its
                ' DROP. Only the MySQL local is.
                cmd = New OracleCommand()
            End If

            ' Dim x(n) gives n + 1 slots. The binding code indexes up to 17, or up to 26 with
            ' m_ZALDETORGarvaRen (27 parameters). A smaller m_NumberOfAlarmFields throws
            ' IndexOutOfRangeException, which the branch's outer catch turns into the failure
            ' path.
            Dim Parameter(m_NumberOfAlarmFields) As Microsoft.Data.SqlClient.SqlParameter
            ' Only the MySQL binding branch fills this array. For other providers its slots stay
            ' Nothing.
            Dim p_Parameter(m_NumberOfAlarmFields) As MySql.Data.MySqlClient.MySqlParameter
            ' This array is declared with Dim inside the method, so each call gets a new one. Only
            ' the Oracle binding branch fills it.
            Dim m_OraParameter(m_NumberOfAlarmFields) As OracleParameter

            ' Holds the procedure name. The DROP, the CREATE text and the final CommandText all
            ' read it, but only after the trimming and first-character rules below have run.
            Dim TempTableName As String
            ' Starts empty so that the dbo case adds no prefix.
            Dim TempTableNameSP As String = ""

            ' "dbo" gets no prefix, so the procedure name stays unqualified; any other schema is
            ' put in front with a dot.
            If Not m_TableCleanSchema = "dbo" Then
                ' With schema plant this gives plant., so the name becomes plant.fenrevel_to_
                ' followed by the cleaned table and group.
                TempTableNameSP = m_TableCleanSchema & "."
            End If

            ' Form: [schema.]fenrevel_to_<cleaned table>_<cleaned group>. With schema dbo, table
            ' Alarms and group Line1, and cleaning that leaves them unchanged, the name is
            ' fenrevel_to_Alarms_Line1 (23 characters). The same name is dropped, created and later
            ' set as CommandText, so all three steps must keep using it.
            TempTableName = TempTableNameSP & "fenrevel_to_" & FENREVELDataLog.CleanLoggingGroupName(m_TableNameClean) & "_" & FENREVELDataLog.CleanLoggingGroupName(m_Name)

            ' Keeps the last 30 characters for Oracle and the last 125 for the others; the cut is
            ' taken from the front. A 40-character Oracle name loses its first 10 characters, so
            ' any schema prefix and then fenrevel_to_ go first, and the cut can land inside the
            ' schema name. Names that differ only in the removed characters map to the same
            ' procedure.
            If m_Provider = DBProviderTypes.Oracle Then
                ' The 30-character limit is checked against the whole name, including any schema
                ' prefix and its dot.
                If TempTableName.Length > 30 Then
                    ' Remove(0, n) drops the first n characters. A 37-character name loses 7 and
                    ' keeps its last 30.
                    TempTableName = TempTableName.Remove(0, TempTableName.Length - 30)
                End If
            Else
                ' The other providers are cut the same way. A 130-character name loses its first 5
                ' characters and keeps 125.
                If TempTableName.Length > 125 Then
                    TempTableName = TempTableName.Remove(0, TempTableName.Length - 125)
                End If
            End If

            ' A leading underscore or digit is swapped for "x": "_to_Alarms_Line1" becomes
            ' "xto_Alarms_Line1". The length stays the same, so the limit above still holds. Only
            ' the underscore and the digits are checked; any other leading character passes
            ' through.
            If TempTableName.StartsWith("_") Or TempTableName.StartsWith("0") Or TempTableName.StartsWith("1") Or TempTableName.StartsWith("2") Or TempTableName.StartsWith("3") Or TempTableName.StartsWith("4") Or TempTableName.StartsWith("5") Or TempTableName.StartsWith("6") Or TempTableName.StartsWith("7") Or TempTableName.StartsWith("8") Or TempTableName.StartsWith("9") Then
                ' This test runs after trimming, so a cut that leaves an underscore or a digit in
                ' front is still caught. For a schema-qualified name it looks at the first
                ' character of the schema.
                TempTableName = "x" & TempTableName.Remove(0, 1)
            End If


            ' MySQL drops with IF EXISTS. SQL Server and Oracle use a plain DROP, which fails when
            ' the procedure is absent. Every error here, that one included, is swallowed and setup
            ' goes on to the CREATE.
            Try
                ' m_Provider picks the same command that was created above, and each branch checks
                ' its local for Nothing before using it.
                If m_Provider = DBProviderTypes.mySQL Then
                    If mySQLCmd IsNot Nothing Then
                        mySQLCmd.Connection = m_mySQLConn
                        ' With the name fenrevel_to_Alarms_Line1 the text is DROP PROCEDURE IF
                        ' EXISTS fenrevel_to_Alarms_Line1; and it runs on m_mySQLConn.
                        mySQLCmd.CommandText = "DROP PROCEDURE IF EXISTS " & TempTableName & ";"
                        mySQLCmd.ExecuteNonQuery()
                        ' Only the MySQL local is released here. The SQL Server and Oracle locals
                        ' just remain until the method ends.
                        mySQLCmd = Nothing
                    End If
                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    If sqlcmd IsNot Nothing Then
                        sqlcmd.Connection = m_sqlConnection
                        ' No IF EXISTS and no trailing semicolon, so the text is DROP PROCEDURE
                        ' fenrevel_to_Alarms_Line1. A missing procedure throws here and the empty
                        ' catch below absorbs it.
                        sqlcmd.CommandText = "DROP PROCEDURE " & TempTableName
                        sqlcmd.ExecuteNonQuery()
                    End If
                ElseIf m_Provider = DBProviderTypes.Oracle Then
                    If cmd IsNot Nothing Then
                        cmd.Connection = m_OraConn
                        ' Same plain text as for SQL Server, but run on m_OraConn.
                        cmd.CommandText = "DROP PROCEDURE " & TempTableName
                        cmd.ExecuteNonQuery()
                    End If
                End If

            Catch ex As Exception

            End Try

            ' Attaches the lasting command to its connection. Unlike the DROP above, a failure
            ' here aborts setup.
            Try
                If m_Provider = DBProviderTypes.mySQL Then
                    ' MySQL gets a new command on every call, so nothing from an earlier run stays
                    ' attached to it.
                    m_mySQLCmd = New MySql.Data.MySqlClient.MySqlCommand()
                    m_mySQLCmd.Connection = m_mySQLConn
                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' m_sqlcmd is not created here. If it is Nothing, the NullReferenceException
                    ' takes the failure path below.
                    m_sqlcmd.Connection = m_sqlConnection
                ElseIf m_Provider = DBProviderTypes.Oracle Then
                    ' The Oracle command is created only when missing and is otherwise reused with
                    ' whatever it already holds.
                    If m_cmd Is Nothing Then
                        m_cmd = New OracleCommand()
                    End If
                    ' m_OraConn is attached on every call, including when m_cmd was reused from an
                    ' earlier call.
                    m_cmd.Connection = m_OraConn
                End If
            Catch ex As Exception
                ' Failure path: both state fields record the error, the alarm is queued and all
                ' three connections are closed. Each close sits in its own Try so a failing close
                ' does not skip the others.
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message)
                ' ErrorCreatingStoredProcedure is the only state this method ever writes. The
                ' success path leaves both fields as they were.
                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                ' Each failure block declares its own p_alm, because every Catch is a separate
                ' scope.
                Dim p_alm As ClassAlarmToProcess
                ' The alarm timestamp follows TimeStampIsUTC: Date.UtcNow when it is set, local
                ' Date.Now otherwise.
                If TimeStampIsUTC Then
                    ' For group Line1 the alarm ID is Line1_AlarmLogDB and its text is Line1 DB
                    ' Alarm Logging Error Creating Stored Procedure. The two System strings, the
                    ' zeros, True and the two False flags are the same in every copy of this call
                    ' in the method.
                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                Else
                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                End If
                ' Enqueue runs under a lock on the queue object itself; any other access to the
                ' queue has to lock the same object.
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(p_alm)
                End SyncLock
                ' Set on every failure path in this method, right after the alarm is queued.
                m_LastAlarmState = True

                ' Only this failure path also sets m_mySQLConn to Nothing; the later MySQL failure
                ' paths close it but keep the reference.
                If m_mySQLConn IsNot Nothing Then
                    Try
                        ' If Close throws, the assignment to Nothing on the next line is skipped
                        ' and the reference is kept.
                        m_mySQLConn.Close()
                        ' After this, m_mySQLConn is Nothing, so the MySQL attach step on a later
                        ' call assigns Nothing as the connection.
                        m_mySQLConn = Nothing
                    Catch ex2 As Exception

                    End Try
                End If

                Try
                    If m_sqlConnection IsNot Nothing Then
                        ' This runs whatever m_Provider is. Close on a SqlConnection that is
                        ' already closed does not throw.
                        m_sqlConnection.Close()
                    End If
                Catch ex3 As Exception

                End Try

                Try
                    If m_OraConn IsNot Nothing Then
                        ' Closed here even when the provider is MySQL or SQL Server, because this
                        ' path closes all three connections without checking the provider.
                        m_OraConn.Close()
                    End If
                Catch ex3 As Exception

                End Try
                ' Leaves before any CREATE text is built, so nothing is cleared or bound and no
                ' procedure is created.
                Exit Sub
            End Try


            Select Case m_Provider
                Case DBProviderTypes.SQLServerDesktop_MDSE

                Case DBProviderTypes.SQLServer

                Case DBProviderTypes.MSAccess


                Case DBProviderTypes.Oracle

                Case DBProviderTypes.ODBC

                Case DBProviderTypes.mySQL

                Case DBProviderTypes.MSMQ

                Case DBProviderTypes.MongoDB


                Case DBProviderTypes.Cassandra

                Case DBProviderTypes.PostgreSQL

                Case DBProviderTypes.MariaDB

                Case DBProviderTypes.SQLite

                Case DBProviderTypes.InfluxDB

            End Select

            ' With m_ZALDETORGarvaRen the procedure takes 27 parameters and also fills eight extra columns
            ' plus AlarmGUID. The VALUES list maps by position: AdditionalAlarmLogDataInteger01 to
            ' EquipmentType, 02 to BuildingNumber, 03 to Zone_Column, 04 to Level, 05 to ID, 06 to
            ' Class, 07 to Category and 08 to Manufacturer.
            If m_ZALDETORGarvaRen Then
                If m_Provider = DBProviderTypes.Oracle Then
                    ' Oracle's comment column is AlarmComment, where the MySQL and SQL Server
                    ' statements use Comment. CREATE OR REPLACE also overwrites a procedure that
                    ' the DROP above left in place.
                    strSQLCreateFinal = "CREATE OR REPLACE PROCEDURE " & TempTableName & " (inAlarmID string, inAlarmType string, inAlarmGroup string, inPriority integer, inAlarmText string, inActive integer, inAcked integer, inTimeDelay integer, inAlarmValue float, inClearedValue float, inAlarmLimit float, inAlarmDateTime timestamp, inClearedDateTime timestamp, inAckedDateTime timestamp, inAckedUser string, inUnits string, inDocument string, inComment string, inAdditionalAlarmLogDataInteger01 integer, inAdditionalAlarmLogDataInteger02 integer, inAdditionalAlarmLogDataInteger03 integer, inAdditionalAlarmLogDataInteger04 integer, inAdditionalAlarmLogDataInteger05 integer, inAdditionalAlarmLogDataInteger06 integer, inAdditionalAlarmLogDataInteger07 integer, inAdditionalAlarmLogDataInteger08 integer, inAlarmGUID string"
                    ' Wraps the INSERT in a PL/SQL begin ... end; block; the closing end; is
                    ' appended two lines down.
                    strSQLCreateFinal &= ") as begin "
                    ' The column list has 27 entries and matches the 27 procedure parameters one
                    ' for one, ending with AlarmGUID.
                    strSQLCreateFinal &= "INSERT INTO " & m_TableNameCompleteFinal & " (AlarmID, AlarmType, AlarmGroup, Priority, AlarmText, Active, Acked, TimeDelay, AlarmValue, ClearedValue, AlarmLimit, AlarmDateTime, ClearedDateTime, AckedDateTime, AckedUser, Units, Document, AlarmComment, EquipmentType, BuildingNumber, Zone_Column, Level, ID, Class, Category, Manufacturer, AlarmGUID)"
                    ' The VALUES list names the procedure parameters with no prefix, as Oracle
                    ' procedure arguments are written.
                    strSQLCreateFinal &= " VALUES (inAlarmID, inAlarmType, inAlarmGroup, inPriority, inAlarmText, inActive, inAcked, inTimeDelay, inAlarmValue, inClearedValue, inAlarmLimit, inAlarmDateTime, inClearedDateTime, inAckedDateTime, inAckedUser, inUnits, inDocument, inComment, inAdditionalAlarmLogDataInteger01, inAdditionalAlarmLogDataInteger02, inAdditionalAlarmLogDataInteger03, inAdditionalAlarmLogDataInteger04, inAdditionalAlarmLogDataInteger05, inAdditionalAlarmLogDataInteger06, inAdditionalAlarmLogDataInteger07, inAdditionalAlarmLogDataInteger08, inAlarmGUID"
                    strSQLCreateFinal &= "); end;"
                ElseIf m_Provider = DBProviderTypes.mySQL Then
                    ' The body is a single INSERT, so the statement needs no BEGIN...END and no
                    ' delimiter change and goes through ExecuteNonQuery as it is.
                    strSQLCreateFinal = "CREATE PROCEDURE " & TempTableName & " (IN inAlarmID CHAR(255), IN inAlarmType CHAR(255), IN inAlarmGroup CHAR(255), IN inPriority INTEGER, IN inAlarmText CHAR(255), IN inActive BIT, IN inAcked BIT, IN inTimeDelay INTEGER, IN inAlarmValue DOUBLE, IN inClearedValue DOUBLE, IN inAlarmLimit DOUBLE, IN inAlarmDateTime DATETIME, IN inClearedDateTime DATETIME, IN inAckedDateTime DATETIME, IN inAckedUser CHAR(255), IN inUnits CHAR(255), IN inDocument CHAR(255), IN inComment CHAR(255), IN inAdditionalAlarmLogDataInteger01 INTEGER, IN inAdditionalAlarmLogDataInteger02 INTEGER, IN inAdditionalAlarmLogDataInteger03 INTEGER, IN inAdditionalAlarmLogDataInteger04 INTEGER, IN inAdditionalAlarmLogDataInteger05 INTEGER, IN inAdditionalAlarmLogDataInteger06 INTEGER, IN inAdditionalAlarmLogDataInteger07 INTEGER, IN inAdditionalAlarmLogDataInteger08 INTEGER, IN inAlarmGUID CHAR(255)"
                    ' The INSERT follows the closing parenthesis directly and becomes the whole
                    ' procedure body.
                    strSQLCreateFinal &= ") "
                    ' This list uses Comment where the Oracle text uses AlarmComment; the other 26
                    ' column names are the same.
                    strSQLCreateFinal &= "INSERT INTO " & m_TableNameCompleteFinal & " (AlarmID, AlarmType, AlarmGroup, Priority, AlarmText, Active, Acked, TimeDelay, AlarmValue, ClearedValue, AlarmLimit, AlarmDateTime, ClearedDateTime, AckedDateTime, AckedUser, Units, Document, Comment, EquipmentType, BuildingNumber, Zone_Column, Level, ID, Class, Category, Manufacturer, AlarmGUID)"
                    strSQLCreateFinal &= " Values(inAlarmID, inAlarmType, inAlarmGroup, inPriority, inAlarmText, inActive, inAcked, inTimeDelay, inAlarmValue, inClearedValue, inAlarmLimit, inAlarmDateTime, inClearedDateTime, inAckedDateTime, inAckedUser, inUnits, inDocument, inComment, inAdditionalAlarmLogDataInteger01, inAdditionalAlarmLogDataInteger02, inAdditionalAlarmLogDataInteger03, inAdditionalAlarmLogDataInteger04, inAdditionalAlarmLogDataInteger05, inAdditionalAlarmLogDataInteger06, inAdditionalAlarmLogDataInteger07, inAdditionalAlarmLogDataInteger08, inAlarmGUID"
                    ' The semicolon after the closing parenthesis ends the CREATE statement.
                    strSQLCreateFinal &= ");"
                Else
                    ' When the schema is not dbo, the INSERT names m_TableCleanShortName instead
                    ' of m_TableNameCompleteFinal, while the procedure name carries the schema
                    ' prefix.
                    Dim nstr As String = m_TableNameCompleteFinal
                    If Not m_TableCleanSchema = "dbo" Then
                        nstr = m_TableCleanShortName
                    End If
                    ' The extended SQL Server text declares the three date parameters as DateTime
                    ' whatever m_DateTimeFieldHighRes holds. Only the base text below switches the
                    ' type.
                    strSQLCreateFinal = "CREATE PROCEDURE " & TempTableName & " (@inAlarmID nvarchar(255), @inAlarmType nvarchar(255), @inAlarmGroup nvarchar(255), @inPriority int, @inAlarmText nvarchar(255), @inActive bit, @inAcked bit, @inTimeDelay int, @inAlarmValue float, @inClearedValue float, @inAlarmLimit float, @inAlarmDateTime DateTime, @inClearedDateTime DateTime, @inAckedDateTime DateTime, @inAckedUser nvarchar(255), @inUnits nvarchar(255), @inDocument nvarchar(255), @inComment nvarchar(255), @inAdditionalAlarmLogDataInteger01 int, @inAdditionalAlarmLogDataInteger02 int, @inAdditionalAlarmLogDataInteger03 int, @inAdditionalAlarmLogDataInteger04 int, @inAdditionalAlarmLogDataInteger05 int, @inAdditionalAlarmLogDataInteger06 int, @inAdditionalAlarmLogDataInteger07 int, @inAdditionalAlarmLogDataInteger08 int, @inAlarmGUID nvarchar(255)"
                    ' AS with no BEGIN: the single INSERT forms the procedure body.
                    strSQLCreateFinal &= ") AS "
                    ' Each column name is in brackets, so names such as Level, ID, Class and
                    ' Comment are read as identifiers.
                    strSQLCreateFinal &= "INSERT INTO " & nstr & " ([AlarmID], [AlarmType], [AlarmGroup], [Priority], [AlarmText], [Active], [Acked], [TimeDelay], [AlarmValue], [ClearedValue], [AlarmLimit], [AlarmDateTime], [ClearedDateTime], [AckedDateTime], [AckedUser], [Units], [Document], [Comment], [EquipmentType], [BuildingNumber], [Zone_Column], [Level], [ID], [Class], [Category], [Manufacturer], [AlarmGUID])"
                    strSQLCreateFinal &= " VALUES (@inAlarmID, @inAlarmType, @inAlarmGroup, @inPriority, @inAlarmText, @inActive, @inAcked, @inTimeDelay, @inAlarmValue, @inClearedValue, @inAlarmLimit, @inAlarmDateTime, @inClearedDateTime, @inAckedDateTime, @inAckedUser, @inUnits, @inDocument, @inComment, @inAdditionalAlarmLogDataInteger01, @inAdditionalAlarmLogDataInteger02, @inAdditionalAlarmLogDataInteger03, @inAdditionalAlarmLogDataInteger04, @inAdditionalAlarmLogDataInteger05, @inAdditionalAlarmLogDataInteger06, @inAdditionalAlarmLogDataInteger07, @inAdditionalAlarmLogDataInteger08, @inAlarmGUID"
                    strSQLCreateFinal &= ")"
                End If
            Else
                ' Without m_ZALDETORGarvaRen the procedure takes the 18 base parameters only, and the
                ' binding code below adds the same 18.
                If m_Provider = DBProviderTypes.Oracle Then
                    ' This base Oracle INSERT targets m_TableName. The other base and extended
                    ' statements in this method target m_TableNameCompleteFinal.
                    strSQLCreateFinal = "CREATE OR REPLACE PROCEDURE " & TempTableName & " (inAlarmID string, inAlarmType string, inAlarmGroup string, inPriority integer, inAlarmText string, inActive integer, inAcked integer, inTimeDelay integer, inAlarmValue float, inClearedValue float, inAlarmLimit float, inAlarmDateTime timestamp, inClearedDateTime timestamp, inAckedDateTime timestamp, inAckedUser string, inUnits string, inDocument string, inComment string"
                    strSQLCreateFinal &= ") as begin "
                    strSQLCreateFinal &= "INSERT INTO " & m_TableName & " (AlarmID, AlarmType, AlarmGroup, Priority, AlarmText, Active, Acked, TimeDelay, AlarmValue, ClearedValue, AlarmLimit, AlarmDateTime, ClearedDateTime, AckedDateTime, AckedUser, Units, Document, AlarmComment)"
                    strSQLCreateFinal &= " VALUES (inAlarmID, inAlarmType, inAlarmGroup, inPriority, inAlarmText, inActive, inAcked, inTimeDelay, inAlarmValue, inClearedValue, inAlarmLimit, inAlarmDateTime, inClearedDateTime, inAckedDateTime, inAckedUser, inUnits, inDocument, inComment"
                    ' "); end;" closes both the VALUES list and the PL/SQL block opened by "as
                    ' begin".
                    strSQLCreateFinal &= "); end;"
                ElseIf m_Provider = DBProviderTypes.mySQL Then
                    ' Declares 18 IN parameters. inActive and inAcked are BIT, and the MySQL
                    ' binding below matches them with Boolean, or with Int32 under OEM_ZALDETOR.
                    strSQLCreateFinal = "CREATE PROCEDURE " & TempTableName & " (IN inAlarmID CHAR(255), IN inAlarmType CHAR(255), IN inAlarmGroup CHAR(255), IN inPriority INTEGER, IN inAlarmText CHAR(255), IN inActive BIT, IN inAcked BIT, IN inTimeDelay INTEGER, IN inAlarmValue DOUBLE, IN inClearedValue DOUBLE, IN inAlarmLimit DOUBLE, IN inAlarmDateTime DATETIME, IN inClearedDateTime DATETIME, IN inAckedDateTime DATETIME, IN inAckedUser CHAR(255), IN inUnits CHAR(255), IN inDocument CHAR(255), IN inComment CHAR(255)"
                    strSQLCreateFinal &= ") "
                    ' The column list has 18 entries, in the same order as the IN parameters.
                    strSQLCreateFinal &= "INSERT INTO " & m_TableNameCompleteFinal & " (AlarmID, AlarmType, AlarmGroup, Priority, AlarmText, Active, Acked, TimeDelay, AlarmValue, ClearedValue, AlarmLimit, AlarmDateTime, ClearedDateTime, AckedDateTime, AckedUser, Units, Document, Comment)"
                    strSQLCreateFinal &= " Values(inAlarmID, inAlarmType, inAlarmGroup, inPriority, inAlarmText, inActive, inAcked, inTimeDelay, inAlarmValue, inClearedValue, inAlarmLimit, inAlarmDateTime, inClearedDateTime, inAckedDateTime, inAckedUser, inUnits, inDocument, inComment"
                    strSQLCreateFinal &= ");"
                Else
                    ' The SQL Server base text is built in pieces so that the date type can be
                    ' chosen between the numeric part and the string part.
                    strSQLCreateFinal = "CREATE PROCEDURE " & TempTableName & " (@inAlarmID nvarchar(255), @inAlarmType nvarchar(255), @inAlarmGroup nvarchar(255), @inPriority int, @inAlarmText nvarchar(255), @inActive bit, @inAcked bit, @inTimeDelay int, @inAlarmValue float, @inClearedValue float, @inAlarmLimit float, "
                    ' Chooses DateTime2(7) or DateTime for the three date parameters. The
                    ' SqlParameters bound later switch to DateTime2 on the same flag, so the two
                    ' must change together.
                    If m_DateTimeFieldHighRes Then
                        ' DateTime2(7) keeps seven digits of fractional seconds. DateTime rounds
                        ' to increments of about 3 milliseconds.
                        strSQLCreateFinal &= "@inAlarmDateTime DateTime2(7), @inClearedDateTime DateTime2(7), @inAckedDateTime DateTime2(7), "
                    Else
                        strSQLCreateFinal &= "@inAlarmDateTime DateTime, @inClearedDateTime DateTime, @inAckedDateTime DateTime, "
                    End If
                    ' @inComment is the 18th and last base parameter; the INSERT two lines down
                    ' pairs it with [Comment].
                    strSQLCreateFinal &= "@inAckedUser nvarchar(255), @inUnits nvarchar(255), @inDocument nvarchar(255), @inComment nvarchar(255)"
                    strSQLCreateFinal &= ") AS "
                    ' The INSERT targets m_TableNameCompleteFinal here whatever the schema is,
                    ' unlike the extended SQL Server text above.
                    strSQLCreateFinal &= "INSERT INTO " & m_TableNameCompleteFinal & " ([AlarmID], [AlarmType], [AlarmGroup], [Priority], [AlarmText], [Active], [Acked], [TimeDelay], [AlarmValue], [ClearedValue], [AlarmLimit], [AlarmDateTime], [ClearedDateTime], [AckedDateTime], [AckedUser], [Units], [Document], [Comment])"
                    strSQLCreateFinal &= " VALUES (@inAlarmID, @inAlarmType, @inAlarmGroup, @inPriority, @inAlarmText, @inActive, @inAcked, @inTimeDelay, @inAlarmValue, @inClearedValue, @inAlarmLimit, @inAlarmDateTime, @inClearedDateTime, @inAckedDateTime, @inAckedUser, @inUnits, @inDocument, @inComment"
                    strSQLCreateFinal &= ")"
                End If
            End If

            ' m_sqlcmd and m_cmd can carry parameters from an earlier run. Clearing them stops a
            ' second run from appending a second set. Errors here are ignored.
            Try
                ' By this point the member command for MySQL, SQL Server or Oracle is not Nothing,
                ' because the attach step above would have exited otherwise. The MySQL command is
                ' new in this call, so its Clear finds nothing.
                If m_Provider = DBProviderTypes.mySQL Then
                    m_mySQLCmd.Parameters.Clear()
                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    m_sqlcmd.Parameters.Clear()
                ElseIf m_Provider = DBProviderTypes.Oracle Then
                    m_cmd.Parameters.Clear()
                End If
            Catch ex As Exception

            End Try

            ' j is both the slot in the parameter array and the position in the procedure's
            ' parameter list. Each later block raises it by one before use.
            Dim j As Integer
            ' OracleCommand binds by position unless BindByName is set, and nothing here sets it.
            ' These Add calls must follow the order of the CREATE parameter list exactly.
            If m_Provider = DBProviderTypes.Oracle Then
                ' Runs only for Oracle. j restarts at 0 here, so slot numbers begin again on every
                ' call.
                Try
                    ' Position 0, inAlarmID. String parameters are bound with Size 255, matching
                    ' the 255 declared for MySQL and SQL Server, and an empty default value.
                    j = 0

                    ' A new parameter object is built on each call, because the Clear above
                    ' removed the objects from the earlier call.
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inAlarmID"
                        .DbType = System.Data.DbType.String
                        .Size = 255

                        ' The empty string is only a starting value. This method runs the CREATE
                        ' but never the procedure itself, so the value is not sent from here.
                        .Value = ""
                    End With
                    ' The Oracle per-parameter failure path closes only m_OraConn. For the first
                    ' eight parameters it writes nothing to the error log; from inAlarmValue on it
                    ' does.
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        ' Exits with the parameters added so far still attached to m_cmd. The
                        ' Clear on the next call removes them before binding starts again.
                        Exit Sub
                    End Try
                    ' Position 1, inAlarmType.
                    j += 1
                    ' Slot 1, inAlarmType, matches the string in the CREATE list and feeds the
                    ' AlarmType column.
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inAlarmType"
                        .DbType = System.Data.DbType.String
                        .Size = 255

                        .Value = ""
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 2, inAlarmGroup.
                    j += 1
                    ' Slot 2, inAlarmGroup, feeds the AlarmGroup column and is set up like the two
                    ' slots before it.
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inAlarmGroup"
                        .DbType = System.Data.DbType.String
                        .Size = 255

                        .Value = ""
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 3, inPriority, declared integer in the procedure.
                    j += 1
                    ' Slot 3 uses Int32 against the procedure's integer type and feeds Priority.
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inPriority"
                        .DbType = System.Data.DbType.Int32

                        ' Numeric slots start at 0 rather than DBNull, unlike the three date slots
                        ' further down.
                        .Value = 0
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 4, inAlarmText.
                    j += 1
                    ' Slot 4, inAlarmText, feeds the AlarmText column and is a 255-size String
                    ' like the other text slots.
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inAlarmText"
                        .DbType = System.Data.DbType.String
                        .Size = 255

                        .Value = ""
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 5. The procedure declares inActive as integer, so it is bound as
                    ' Int16 rather than as a boolean type.
                    j += 1
                    ' Slot 5 feeds the Active column.
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inActive"
                        .DbType = System.Data.DbType.Int16

                        .Value = 0
                        .Value = False
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 6, inAcked, bound the same way as inActive.
                    j += 1
                    ' Slot 6 feeds the Acked column and follows the same Int16 rule as slot 5.
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inAcked"
                        .DbType = System.Data.DbType.Int16

                        .Value = 0
                        .Value = False
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try

                    ' Position 7, inTimeDelay.
                    j += 1
                    ' Slot 7 uses Int32 against integer and feeds TimeDelay.
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inTimeDelay"
                        .DbType = System.Data.DbType.Int32

                        .Value = 0
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 8. The value and limit parameters at positions 8 to 10 are Double
                    ' to match the procedure's float.
                    j += 1
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inAlarmValue"
                        .DbType = System.Data.DbType.Double

                        ' Starts as the Double 0.0, so the value matches DbType.Double from the
                        ' start.
                        .Value = 0.0
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Slot 9, inClearedValue, feeds ClearedValue. This increment keeps slot and
                    ' position in step just like the commented ones.
                    j += 1
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inClearedValue"
                        .DbType = System.Data.DbType.Double

                        .Value = 0.0
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Slot 10, inAlarmLimit, is the last of the three Double slots and feeds
                    ' AlarmLimit.
                    j += 1
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        .ParameterName = "inAlarmLimit"
                        .DbType = System.Data.DbType.Double

                        .Value = 0.0
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 11. The type is set through OracleDbType.TimeStamp, with Precision
                    ' 6 only when m_DateTimeFieldHighRes is on. The value starts as DBNull.Value.
                    j += 1
                    m_OraParameter(j) = New OracleParameter

                    With m_OraParameter(j)
                        .ParameterName = "inAlarmDateTime"
                        ' These date slots are the only Oracle slots that set OracleDbType
                        ' directly instead of a generic DbType.
                        .OracleDbType = OracleDbType.TimeStamp
                        If m_DateTimeFieldHighRes Then
                            ' Without the flag, Precision is not set and keeps the parameter's
                            ' default.
                            .Precision = 6
                        End If
                        ' DBNull.Value represents SQL NULL until a caller assigns a date to this
                        ' slot.
                        .Value = System.DBNull.Value
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        ' This log text, unlike the generic one in the slots before it, names the
                        ' parameter that failed.
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAlarmDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 12, same rules as inAlarmDateTime.
                    j += 1
                    m_OraParameter(j) = New OracleParameter

                    With m_OraParameter(j)
                        ' Slot 12 feeds ClearedDateTime.
                        .ParameterName = "inClearedDateTime"
                        .OracleDbType = OracleDbType.TimeStamp
                        If m_DateTimeFieldHighRes Then
                            .Precision = 6
                        End If
                        .Value = System.DBNull.Value
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inClearedDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try

                        Exit Sub
                    End Try
                    ' Position 13, same rules as inAlarmDateTime.
                    j += 1
                    m_OraParameter(j) = New OracleParameter

                    With m_OraParameter(j)
                        ' Slot 13 feeds AckedDateTime and is the last date slot.
                        .ParameterName = "inAckedDateTime"
                        .OracleDbType = OracleDbType.TimeStamp
                        If m_DateTimeFieldHighRes Then
                            .Precision = 6
                        End If
                        .Value = System.DBNull.Value
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAckedDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 14, inAckedUser.
                    j += 1
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        ' Slot 14 returns to the 255-size String setup and feeds AckedUser.
                        .ParameterName = "inAckedUser"
                        .DbType = System.Data.DbType.String
                        .Size = 255

                        .Value = ""
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAckedUser: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 15, inUnits.
                    j += 1
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        ' Slot 15 feeds Units.
                        .ParameterName = "inUnits"
                        .DbType = System.Data.DbType.String
                        .Size = 255

                        .Value = ""
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inUnits: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try

                    ' Position 16, inDocument.
                    j += 1
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        ' Slot 16 feeds Document.
                        .ParameterName = "inDocument"
                        .DbType = System.Data.DbType.String
                        .Size = 255

                        .Value = ""
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAckedUser: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Position 17, the last base parameter; without m_ZALDETORGarvaRen, j ends here at 17.
                    j += 1
                    m_OraParameter(j) = New OracleParameter
                    With m_OraParameter(j)
                        ' Slot 17 feeds AlarmComment in the Oracle table. It is the final Add when
                        ' m_ZALDETORGarvaRen is off.
                        .ParameterName = "inComment"
                        .DbType = System.Data.DbType.String
                        .Size = 255

                        .Value = ""
                    End With
                    Try
                        m_cmd.Parameters.Add(m_OraParameter(j))
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAckedUser: Logging Group: " & m_Name & " Exception: " & ex.Message)
                        m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                        m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                        Dim p_alm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(p_alm)
                        End SyncLock
                        m_LastAlarmState = True

                        Try
                            If m_OraConn IsNot Nothing Then
                                m_OraConn.Close()
                            End If
                        Catch ex3 As Exception

                        End Try
                        Exit Sub
                    End Try
                    ' Positions 18 to 26 exist only with m_ZALDETORGarvaRen, in the order of the extended
                    ' CREATE list.
                    If m_ZALDETORGarvaRen Then
                        ' Position 18, feeds EquipmentType.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            .ParameterName = "inAdditionalAlarmLogDataInteger01"
                            ' Int32 against the procedure's integer type, starting at 0. The other
                            ' seven integer slots after it use the same setup.
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAdditionalAlarmLogDataInteger01: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            ' A failure in any extended slot leaves slots 0 to 17 and any earlier
                            ' extended slots on m_cmd until the next Clear.
                            Exit Sub
                        End Try
                        ' Position 19, feeds BuildingNumber.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            ' Slot 19 of 27 in the extended list.
                            .ParameterName = "inAdditionalAlarmLogDataInteger02"
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAdditionalAlarmLogDataInteger02: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        ' Position 20, feeds Zone_Column.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            ' Slot 20 of 27.
                            .ParameterName = "inAdditionalAlarmLogDataInteger03"
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAdditionalAlarmLogDataInteger03: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        ' Position 21, feeds Level.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            ' Slot 21 of 27.
                            .ParameterName = "inAdditionalAlarmLogDataInteger04"
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAdditionalAlarmLogDataInteger04: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        ' Position 22, feeds ID.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            ' Slot 22 of 27.
                            .ParameterName = "inAdditionalAlarmLogDataInteger05"
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAdditionalAlarmLogDataInteger05: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        ' Position 23, feeds Class.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            ' Slot 23 of 27.
                            .ParameterName = "inAdditionalAlarmLogDataInteger06"
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAdditionalAlarmLogDataInteger06: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        ' Position 24, feeds Category.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            ' Slot 24 of 27.
                            .ParameterName = "inAdditionalAlarmLogDataInteger07"
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAdditionalAlarmLogDataInteger07: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        ' Position 25, feeds Manufacturer.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            ' Slot 25 of 27, the last integer slot.
                            .ParameterName = "inAdditionalAlarmLogDataInteger08"
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAdditionalAlarmLogDataInteger08: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        ' Position 26, AlarmGUID, the last one; j ends at 26.
                        j += 1
                        m_OraParameter(j) = New OracleParameter
                        With m_OraParameter(j)
                            .ParameterName = "inAlarmGUID"
                            ' AlarmGUID is bound as a 255-size String, like the other text slots,
                            ' against the string declared in the CREATE list.
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            m_cmd.Parameters.Add(m_OraParameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure for inAlarmGUID: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_OraConn IsNot Nothing Then
                                    m_OraConn.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            ' Leaving here skips the CREATE step as well, so a half-bound command
                            ' is never pointed at a procedure.
                            Exit Sub
                        End Try
                    End If
                Catch ex As Exception
                    ' Catches anything else raised while binding for Oracle, including an index
                    ' past m_NumberOfAlarmFields. It logs unconditionally, then again if
                    ' m_LogErrors is on, and closes only m_OraConn.
                    FENREVELLogs.LogError(ex, "")
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message)
                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                    Dim p_alm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                    Else
                        p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(p_alm)
                    End SyncLock
                    m_LastAlarmState = True

                    Try
                        If m_OraConn IsNot Nothing Then
                            m_OraConn.Close()
                        End If
                    Catch ex3 As Exception

                    End Try
                    Exit Sub
                End Try

            Else

                ' Covers MySQL and SQL Server. Any other provider adds no parameters here.
                Try
                    If m_Provider = DBProviderTypes.mySQL Then
                        ' j restarts at 0 for MySQL, just as it does in the Oracle branch.
                        j = 0

                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' MySQL parameter names carry the "?" prefix; the rest of each name
                            ' matches the procedure's IN parameter.
                            .ParameterName = "?inAlarmID"
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                            ' Only the MySQL parameters set Direction, and Input is also the
                            ' ADO.NET default.
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            ' Added to the m_mySQLCmd that the attach step created in this call.
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Stored Procedure for inAlarmID: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            ' The MySQL per-parameter failure path closes m_mySQLConn only and
                            ' keeps the reference.
                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            ' Exits with m_mySQLCmd holding only the parameters added before the
                            ' failure. The next call replaces the whole command anyway.
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 1 feeds AlarmType.
                            .ParameterName = "?inAlarmType"
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmType: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 2 feeds AlarmGroup.
                            .ParameterName = "?inAlarmGroup"
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmGroup: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            .ParameterName = "?inPriority"
                            ' Slot 3 uses Int32 against INTEGER and feeds Priority.
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inPriority: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 4 feeds AlarmText.
                            .ParameterName = "?inAlarmText"
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmText: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 5 feeds the Active column.
                            .ParameterName = "?inActive"
                            ' With OEM_ZALDETOR the flag is bound as Int32 0 instead of Boolean
                            ' False; the procedure declares BIT either way.
                            If OEM_ZALDETOR Then
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                            Else
                                .DbType = System.Data.DbType.Boolean

                                .Value = False
                            End If
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inActive: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 6 feeds Acked and uses the same OEM_ZALDETOR switch as slot 5.
                            .ParameterName = "?inAcked"
                            If OEM_ZALDETOR Then
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                            Else
                                .DbType = System.Data.DbType.Boolean

                                .Value = False
                            End If
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAcked: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            .ParameterName = "?inTimeDelay"
                            ' Slot 7 uses Int32 against INTEGER and feeds TimeDelay.
                            .DbType = System.Data.DbType.Int32

                            .Value = 0
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inTimeDelay: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            .ParameterName = "?inAlarmValue"
                            ' Slots 8 to 10 are Double, matching DOUBLE in the MySQL procedure.
                            .DbType = System.Data.DbType.Double

                            .Value = 0.0
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmValue: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            .ParameterName = "?inClearedValue"
                            .DbType = System.Data.DbType.Double

                            .Value = 0.0
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inClearedValue: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 10 feeds AlarmLimit.
                            .ParameterName = "?inAlarmLimit"
                            .DbType = System.Data.DbType.Double

                            .Value = 0.0
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmLimit: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        ' Position 11. The three MySQL date parameters start as DBNull.Value.
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            .ParameterName = "?inAlarmDateTime"
                            ' DbType.DateTime matches DATETIME. MySQL has no high-resolution
                            ' switch in this method, so m_DateTimeFieldHighRes has no effect here.
                            .DbType = System.Data.DbType.DateTime

                            .Value = System.DBNull.Value
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Stored Procedure for inAlarmDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 12 feeds ClearedDateTime.
                            .ParameterName = "?inClearedDateTime"
                            .DbType = System.Data.DbType.DateTime
                            .Value = System.DBNull.Value
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inCleardDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 13 feeds AckedDateTime.
                            .ParameterName = "?inAckedDateTime"
                            .DbType = System.Data.DbType.DateTime
                            .Value = System.DBNull.Value
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Stored Procedure for inAckedDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 14 feeds AckedUser, 255 to match CHAR(255).
                            .ParameterName = "?inAckedUser"
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAckedUser: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 15 feeds Units.
                            .ParameterName = "?inUnits"
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inUnits: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 16 feeds Document.
                            .ParameterName = "?inDocument"
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inDocument: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try
                        j += 1
                        p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                        With p_Parameter(j)
                            ' Slot 17 feeds Comment. It is the last Add when m_ZALDETORGarvaRen is
                            ' off, so j ends at 17.
                            .ParameterName = "?inComment"
                            .DbType = System.Data.DbType.String
                            .Size = 255

                            .Value = ""
                            .Direction = ParameterDirection.Input
                        End With
                        Try
                            m_mySQLCmd.Parameters.Add(p_Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inComment: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            If m_mySQLConn IsNot Nothing Then
                                Try
                                    m_mySQLConn.Close()
                                Catch ex2 As Exception

                                End Try
                            End If
                            Exit Sub
                        End Try

                        ' Positions 18 to 26, in the order of the extended MySQL CREATE list.
                        If m_ZALDETORGarvaRen Then
                            ' j becomes 18 here, the first slot that needs the extended CREATE
                            ' text.
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                .ParameterName = "?inAdditionalAlarmLogDataInteger01"
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAddtionalAlarmLogDataInteger01: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                ' Slot 19 of 27.
                                .ParameterName = "?inAdditionalAlarmLogDataInteger02"
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAddtionalAlarmLogDataInteger02: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                ' Slot 20 of 27.
                                .ParameterName = "?inAdditionalAlarmLogDataInteger03"
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAddtionalAlarmLogDataInteger03: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                ' Slot 21 of 27.
                                .ParameterName = "?inAdditionalAlarmLogDataInteger04"
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAddtionalAlarmLogDataInteger04: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                ' Slot 22 of 27.
                                .ParameterName = "?inAdditionalAlarmLogDataInteger05"
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAddtionalAlarmLogDataInteger05: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                ' Slot 23 of 27.
                                .ParameterName = "?inAdditionalAlarmLogDataInteger06"
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAddtionalAlarmLogDataInteger06: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                ' Slot 24 of 27.
                                .ParameterName = "?inAdditionalAlarmLogDataInteger07"
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAddtionalAlarmLogDataInteger07: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                ' Slot 25 of 27, the last integer slot.
                                .ParameterName = "?inAdditionalAlarmLogDataInteger08"
                                .DbType = System.Data.DbType.Int32

                                .Value = 0
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAddtionalAlarmLogDataInteger08: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                            j += 1
                            p_Parameter(j) = New MySql.Data.MySqlClient.MySqlParameter
                            With p_Parameter(j)
                                ' Slot 26, the last one. Writing it needs an array of 27 slots,
                                ' that is m_NumberOfAlarmFields of at least 26.
                                .ParameterName = "?inAlarmGUID"
                                .DbType = System.Data.DbType.String
                                .Size = 255

                                .Value = ""
                                .Direction = ParameterDirection.Input
                            End With
                            Try
                                m_mySQLCmd.Parameters.Add(p_Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmGUID: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                If m_mySQLConn IsNot Nothing Then
                                    Try
                                        m_mySQLConn.Close()
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                Exit Sub
                            End Try
                        End If

                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        ' SQL Server parameters set SqlDbType directly, and their names carry "@"
                        ' as in the procedure text.
                        j = 0

                        ' SqlParameter here comes from Microsoft.Data.SqlClient, the same type as
                        ' the Parameter array.
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            .ParameterName = "@inAlarmID"
                            ' NVarChar with Size 255 matches nvarchar(255) in the CREATE text.
                            .SqlDbType = SqlDbType.NVarChar
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            ' m_sqlcmd is the command reused across calls, already cleared above.
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Stored Procedure for inAlarmID: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            ' The SQL Server per-parameter failure path closes only
                            ' m_sqlConnection.
                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try
                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 1 feeds AlarmType.
                            .ParameterName = "@inAlarmType"
                            .SqlDbType = SqlDbType.NVarChar
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmType: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try
                            Exit Sub

                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 2 feeds AlarmGroup.
                            .ParameterName = "@inAlarmGroup"
                            .SqlDbType = SqlDbType.NVarChar
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmGroup: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            .ParameterName = "@inPriority"
                            ' SqlDbType.Int against int; feeds Priority.
                            .SqlDbType = SqlDbType.Int

                            .Value = 0
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inPriority: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 4 feeds AlarmText.
                            .ParameterName = "@inAlarmText"
                            .SqlDbType = SqlDbType.NVarChar
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmText: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 5 feeds Active.
                            .ParameterName = "@inActive"

                            ' With OEM_ZALDETOR the flag is bound as Int 0 instead of Bit False;
                            ' the procedure declares bit either way.
                            If OEM_ZALDETOR Then
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            Else
                                .SqlDbType = SqlDbType.Bit

                                .Value = False
                            End If
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inActive: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 6 feeds Acked and uses the same OEM_ZALDETOR switch as slot 5.
                            .ParameterName = "@inAcked"

                            If OEM_ZALDETOR Then
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            Else
                                .SqlDbType = SqlDbType.Bit

                                .Value = False
                            End If

                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAcked: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            .ParameterName = "@inTimeDelay"
                            ' Slot 7, Int against int, feeds TimeDelay.
                            .SqlDbType = SqlDbType.Int

                            .Value = 0
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inTimeDelay: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            .ParameterName = "@inAlarmValue"
                            ' SqlDbType.Float against float, which in SQL Server defaults to 8
                            ' bytes and so holds a Double. The next two slots use the same type.
                            .SqlDbType = SqlDbType.Float

                            .Value = 0.0
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmValue: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            .ParameterName = "@inClearedValue"
                            .SqlDbType = SqlDbType.Float

                            .Value = 0.0
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inClearedValue: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 10 feeds AlarmLimit.
                            .ParameterName = "@inAlarmLimit"
                            .SqlDbType = SqlDbType.Float

                            .Value = 0.0
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmLimit: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        ' Position 11. No Value is set on the three date parameters. Their type
                        ' follows m_DateTimeFieldHighRes, as the non-m_ZALDETORGarvaRen CREATE text does
                        ' with DateTime2(7).
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            .ParameterName = "@inAlarmDateTime"

                            If m_DateTimeFieldHighRes Then
                                ' With the flag on, DateTime2 matches the DateTime2(7) declared in
                                ' the base CREATE text. With it off, DateTime matches DateTime.
                                .SqlDbType = SqlDbType.DateTime2
                            Else
                                .SqlDbType = SqlDbType.DateTime
                            End If
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try
                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 12 feeds ClearedDateTime and uses the same type switch.
                            .ParameterName = "@inClearedDateTime"
                            If m_DateTimeFieldHighRes Then
                                .SqlDbType = SqlDbType.DateTime2
                            Else
                                .SqlDbType = SqlDbType.DateTime
                            End If
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inClearedDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try
                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 13 feeds AckedDateTime.
                            .ParameterName = "@inAckedDateTime"
                            If m_DateTimeFieldHighRes Then
                                .SqlDbType = SqlDbType.DateTime2
                            Else
                                .SqlDbType = SqlDbType.DateTime
                            End If
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAckedDateTime: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 14 feeds AckedUser.
                            .ParameterName = "@inAckedUser"
                            .SqlDbType = SqlDbType.NVarChar
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAckedUser: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 15 feeds Units.
                            .ParameterName = "@inUnits"
                            .SqlDbType = SqlDbType.NVarChar
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inUnits: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 16 feeds Document.
                            .ParameterName = "@inDocument"
                            .SqlDbType = SqlDbType.NVarChar
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inDocument: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True


                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try

                            Exit Sub
                        End Try
                        j += 1
                        Parameter(j) = New SqlParameter
                        With Parameter(j)
                            ' Slot 17 feeds Comment. Without m_ZALDETORGarvaRen it is the last
                            ' Add.
                            .ParameterName = "@inComment"
                            .SqlDbType = SqlDbType.NVarChar
                            .Size = 255

                            .Value = ""
                        End With
                        Try
                            m_sqlcmd.Parameters.Add(Parameter(j))
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inComment: Logging Group: " & m_Name & " Exception: " & ex.Message)
                            m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                            m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                            Dim p_alm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                            Else
                                p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(p_alm)
                            End SyncLock
                            m_LastAlarmState = True

                            Try
                                If m_sqlConnection IsNot Nothing Then
                                    m_sqlConnection.Close()
                                End If
                            Catch ex3 As Exception

                            End Try
                            Exit Sub
                        End Try
                        ' Positions 18 to 26, in the order of the extended SQL Server CREATE list.
                        If m_ZALDETORGarvaRen Then
                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 18, the first extended slot, feeds EquipmentType.
                                .ParameterName = "@inAdditionalAlarmLogDataInteger01"
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAdditionalAlarmLogDataInteger01: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                Exit Sub
                            End Try
                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 19 feeds BuildingNumber.
                                .ParameterName = "@inAdditionalAlarmLogDataInteger02"
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAdditionalAlarmLogDataInteger02: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                Exit Sub
                            End Try
                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 20 feeds Zone_Column.
                                .ParameterName = "@inAdditionalAlarmLogDataInteger03"
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAdditionalAlarmLogDataInteger03: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                Exit Sub
                            End Try
                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 21 feeds Level.
                                .ParameterName = "@inAdditionalAlarmLogDataInteger04"
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAdditionalAlarmLogDataInteger04: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                Exit Sub
                            End Try
                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 22 feeds ID.
                                .ParameterName = "@inAdditionalAlarmLogDataInteger05"
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAdditionalAlarmLogDataInteger05: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                Exit Sub
                            End Try
                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 23 feeds Class.
                                .ParameterName = "@inAdditionalAlarmLogDataInteger06"
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAdditionalAlarmLogDataInteger06: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                Exit Sub
                            End Try
                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 24 feeds Category.
                                .ParameterName = "@inAdditionalAlarmLogDataInteger07"
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAdditionalAlarmLogDataInteger07: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                Exit Sub
                            End Try

                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 25 feeds Manufacturer.
                                .ParameterName = "@inAdditionalAlarmLogDataInteger08"
                                .SqlDbType = SqlDbType.Int

                                .Value = 0
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAdditionalAlarmLogDataInteger08: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                Exit Sub
                            End Try

                            j += 1
                            Parameter(j) = New SqlParameter
                            With Parameter(j)
                                ' Slot 26 feeds AlarmGUID and closes the 27-parameter list.
                                .ParameterName = "@inAlarmGUID"
                                .SqlDbType = SqlDbType.NVarChar
                                .Size = 255

                                .Value = ""
                            End With
                            Try
                                m_sqlcmd.Parameters.Add(Parameter(j))
                            Catch ex As Exception
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters for inAlarmGUID: Logging Group: " & m_Name & " Exception: " & ex.Message)
                                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                                Dim p_alm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                                Else
                                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(p_alm)
                                End SyncLock
                                m_LastAlarmState = True

                                Try
                                    If m_sqlConnection IsNot Nothing Then
                                        m_sqlConnection.Close()
                                    End If
                                Catch ex3 As Exception

                                End Try
                                ' As in the other branches, leaving here skips the CREATE step, so
                                ' no procedure is created for a partly bound command.
                                Exit Sub
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    ' Catches anything else raised while binding for MySQL or SQL Server,
                    ' including an index past m_NumberOfAlarmFields, and closes all three
                    ' connections.
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Adding Parameters: Logging Group: " & m_Name & " Exception: " & ex.Message)
                    m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                    Dim p_alm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                    Else
                        p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(p_alm)
                    End SyncLock
                    m_LastAlarmState = True

                    If m_mySQLConn IsNot Nothing Then
                        Try
                            m_mySQLConn.Close()
                        Catch ex2 As Exception

                        End Try
                    End If
                    Try
                        If m_sqlConnection IsNot Nothing Then
                            m_sqlConnection.Close()
                        End If
                    Catch ex3 As Exception

                    End Try
                    Try
                        If m_OraConn IsNot Nothing Then
                            m_OraConn.Close()
                        End If
                    Catch ex3 As Exception

                    End Try
                    ' Nothing is created after this exit, and any DROP done above stays in effect.
                    Exit Sub
                End Try

            End If

            ' The CREATE has to run before the command is switched to the procedure name and
            ' prepared.
            Try
                If m_Provider = DBProviderTypes.mySQL Then
                    ' MySQL and Oracle run the CREATE text on the same command that holds the
                    ' bound parameters, then change CommandType and CommandText on it.
                    m_mySQLCmd.CommandType = System.Data.CommandType.Text
                    ' With the Text command type, the provider sends the CREATE as a plain
                    ' statement rather than as a procedure call.
                    m_mySQLCmd.CommandText = strSQLCreateFinal
                    ' With the name fenrevel_to_Alarms_Line1 this creates that procedure over
                    ' m_mySQLConn. If it throws, the catch below closes all three connections.
                    m_mySQLCmd.ExecuteNonQuery()

                    m_mySQLCmd.CommandType = CommandType.StoredProcedure
                    ' This has to be the same TempTableName that the DROP and CREATE used,
                    ' including any schema prefix and the x swap.
                    m_mySQLCmd.CommandText = TempTableName
                    m_mySQLCmd.Prepare()
                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' A separate command runs the CREATE, so m_sqlcmd keeps its parameters and
                    ' settings for the procedure call.
                    Dim CreateCmd As Microsoft.Data.SqlClient.SqlCommand = New Microsoft.Data.SqlClient.SqlCommand
                    ' Uses m_sqlConnection, the connection that m_sqlcmd was attached to in the
                    ' attach step.
                    CreateCmd.Connection = m_sqlConnection
                    CreateCmd.CommandType = System.Data.CommandType.Text
                    CreateCmd.CommandText = strSQLCreateFinal
                    ' If this fails, EnsureAlarmIDIndex is not called and m_sqlcmd keeps its
                    ' previous CommandType and CommandText.
                    CreateCmd.ExecuteNonQuery()

                    ' Runs only for SQL Server, and only after the procedure exists.
                    If m_LogOneRecordPerAlarm Then
                        EnsureAlarmIDIndex()
                    End If

                    ' From here the command calls the procedure by name, with the parameter
                    ' objects bound above still attached.
                    m_sqlcmd.CommandType = CommandType.StoredProcedure
                    m_sqlcmd.CommandText = TempTableName
                    ' SqlClient's Prepare requires an explicit non-zero Size on variable-length
                    ' parameters. The 255 set on every NVarChar slot supplies it.
                    m_sqlcmd.Prepare()
                Else
                    ' This Else is taken by every provider that is neither MySQL nor one of the
                    ' two SQL Server kinds. If m_cmd is Nothing, the NullReferenceException takes
                    ' the failure path below.
                    m_cmd.CommandType = System.Data.CommandType.Text
                    m_cmd.CommandText = strSQLCreateFinal
                    m_cmd.ExecuteNonQuery()

                    m_cmd.CommandType = CommandType.StoredProcedure
                    ' As for MySQL, the same command that ran the CREATE now calls the procedure
                    ' by name.
                    m_cmd.CommandText = TempTableName
                    m_cmd.Prepare()
                End If
            Catch ex As Exception
                ' A failure to create or prepare closes all three connections.
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Error Creating Stored Procedure: Logging Group: " & m_Name & " Exception: " & ex.Message)
                m_ConnectionState = ConnectionStateTypes.ErrorCreatingStoredProcedure
                m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure

                Dim p_alm As ClassAlarmToProcess
                If TimeStampIsUTC Then
                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.UtcNow, 0, False, False)
                Else
                    p_alm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Error Creating Stored Procedure", True, 0.0, Date.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(p_alm)
                End SyncLock
                m_LastAlarmState = True

                If m_mySQLConn IsNot Nothing Then
                    Try
                        m_mySQLConn.Close()
                    Catch ex2 As Exception

                    End Try
                End If
                Try
                    If m_sqlConnection IsNot Nothing Then
                        m_sqlConnection.Close()
                    End If
                Catch ex3 As Exception

                End Try
                Try
                    If m_OraConn IsNot Nothing Then
                        m_OraConn.Close()
                    End If
                Catch ex3 As Exception

                End Try
                ' Only failures exit here. On success the method ends after the Prepare above with
                ' no state write.
                Exit Sub
            End Try
        Catch ex As Exception
            ' Logs only: no state change, no alarm and no connection close.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: CreateStoredProc: Main Exception: " & ex.Message)
        End Try

    End Sub

#End Region

End Class
