' Brings one logging group's alarm table up to a fixed column layout. It creates the table when it
' is absent, and adds only the missing columns when it exists. The provider picks the route: ODBC
' returns at once; MySQL and Oracle build ALTER TABLE or CREATE TABLE text and run it on
' m_mySQLConn or m_OraConn; every other provider goes through SQL Server Management Objects on a
' ServerConnection built here. m_ZALDETORGarvaRen decides which column types and extra equipment
' columns are used, and m_DateTimeFieldHighRes decides timestamp precision on the Oracle and SMO
' routes. Each failing stage sets its own ConnectionStateTypes value in m_ConnectionState and
' m_LastCompleteState, logs when m_LogErrors is set, queues a system alarm on
' ZalreZo.OASAlarms.AlarmsToProcessQueue, and returns. Existing columns are never changed or
' dropped, only added to.
Imports System.Runtime.CompilerServices
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Imports System.Math
Imports Microsoft.Data.SqlClient
Imports Newtonsoft.Json
Imports Microsoft.SqlServer.Management

Partial Class ClassAlarmDBConn

    '      Creates any tables and fields that do not exist.  Will add fields if only some exist.
    Friend Sub CreateTableAndFields()

        ' Both readers are declared at method scope, outside every Try. This lets the
        ' ErrorCreatingTable handler further down still see and close whichever one a failed MySQL
        ' or Oracle query left assigned. They start as Nothing, and that handler tests for Nothing
        ' before closing, so a provider that never used a reader skips the close entirely.
        Dim myReader As MySql.Data.MySqlClient.MySqlDataReader = Nothing
        Dim myOraReader As OracleDataReader = Nothing

        Try

            ' ODBC gets no schema work at all. The method logs, only when m_LogErrors is True, and
            ' returns without touching m_ConnectionState or raising a system alarm. The connection
            ' state is left exactly as the caller had it.
            If Me.m_Provider = DBProviderTypes.ODBC Then
                'the create fields is not supported for ODBC connections
                If ZalreZo.OASLogs.m_LogErrors = True Then ZalreZo.OASLogs.LogError("ClassAlarmDBConn: CreateTableAndFields: ODBC does not support Table and Field creation: Logging Group: " & Me.m_Name)
                Exit Sub
            End If

            ' ErrorPosition is a breadcrumb that the SMO column checks update as they go. Only the
            ' ErrorCreatingFields handler near the end puts it into the log text, so the
            ' assignments up here just give it a defined value before any of that can run.
            Dim ErrorPosition As String = "Init"
            ' DB stays Nothing for MySQL and Oracle. For the SMO route it is filled by the
            ' connection block below and then used both to look up the table and, when the table
            ' is missing, to parent a new Table object.
            Dim DB As Microsoft.SqlServer.Management.Smo.Database = Nothing
            Dim SqlSmoServerConnection As Microsoft.SqlServer.Management.Common.ServerConnection = Nothing
            ' TempTable holds either the table found on the server or a new in-memory Table. Every
            ' SMO column check adds its missing columns to it before the single Alter or Create at
            ' the end.
            Dim TempTable As Microsoft.SqlServer.Management.Smo.Table = Nothing
            ' TempColumn is reused by every SMO column check. It therefore still holds the
            ' previous column's object when the next lookup starts, which is why each check also
            ' carries a separate flag.
            Dim TempColumn As Microsoft.SqlServer.Management.Smo.Column = Nothing
            Dim NewIndex As Microsoft.SqlServer.Management.Smo.Index
            ' TableAlreadyCreated chooses between altering and creating on every route. MySQL and
            ' Oracle set it from a name scan of the schema; the SMO route sets it from whether the
            ' table lookup produced an object.
            Dim TableAlreadyCreated As Boolean

            ErrorPosition = "Start"

            ErrorPosition = "Before first provider check"
            ' Despite its name, ColumnAlreadyCreated is set True when an SMO column lookup throws,
            ' and it then forces that column to be built. This matters because after a failed
            ' lookup TempColumn may still hold the object from the previous check, which is not
            ' Nothing.
            Dim ColumnAlreadyCreated As Boolean

            ' This Try covers only the SMO connection setup. MySQL and Oracle skip it entirely and
            ' use m_mySQLConn or m_OraConn as they are, with no open call in this method.
            Try
                '##########
                '### if none of these types, assume some version of MSSQL - SQL Server, SQL Express, Azure, etc.
                '##########
                If (Me.m_Provider <> DBProviderTypes.mySQL And Me.m_Provider <> DBProviderTypes.Oracle) Then
                    ErrorPosition = "Not mySQL"

                    ' With Windows authentication, the ServerConnection wraps a new SqlConnection
                    ' built from m_ConnectionString, so credentials come from that string.
                    ' Otherwise the server name, user name and password are passed separately from
                    ' SetDBServerName, SetDBUserName and SetDBPassword.
                    If Me.SetWinNTAuthtentication = True Then
                        SqlSmoServerConnection = New Microsoft.SqlServer.Management.Common.ServerConnection(New Microsoft.Data.SqlClient.SqlConnection(m_ConnectionString))
                    Else
                        SqlSmoServerConnection = New Microsoft.SqlServer.Management.Common.ServerConnection(Me.SetDBServerName, Me.SetDBUserName, Me.SetDBPassword)
                    End If
                    ' The database is picked by m_DatabaseNameClean on a Server built over that
                    ' connection. Any exception from building the connection or the server lands
                    ' in the handler below, and the method ends with ErrorOpeningDB.
                    DB = New Microsoft.SqlServer.Management.Smo.Server(SqlSmoServerConnection).Databases(m_DatabaseNameClean)

                End If  ' Not mySQL

            Catch ex As Exception

                ' A failure here counts as failing to reach the database, not as a schema problem.
                ' It therefore gets its own log text and state, separate from the
                ' ErrorCreatingTable and ErrorCreatingFields paths further down.
                If ZalreZo.OASLogs.m_LogErrors = True Then ZalreZo.OASLogs.LogError("ClassAlarmDBConn: CreateTableAndFields: Error Opening Database: Logging Group: " & Me.m_Name & " Exception: " & ex.Message)

                'force a reopen and recheck of the DB before the next insert or update
                Me.m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                Me.m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB
                ' Only this handler stamps m_LastTimeOpenedDBWithError, and it always uses UtcNow
                ' whatever TimeStampIsUTC says. The two later handlers leave that field unchanged.
                Me.m_LastTimeOpenedDBWithError = Date.UtcNow

                ' flag system alarm
                Dim NewAlarm As ClassAlarmToProcess = Nothing
                ' The alarm's timestamp follows TimeStampIsUTC: UTC clock when True, local clock
                ' otherwise. The alarm name is the group name plus _AlarmLogDB. A group named
                ' Line1 raises Line1_AlarmLogDB with the text Line1 DB Alarm Logging Error Opening
                ' DB.
                If TimeStampIsUTC = True Then
                    NewAlarm = New ClassAlarmToProcess(Me.m_Name & "_AlarmLogDB", "System", "System", 0, Me.m_Name & " DB Alarm Logging Error Opening DB", True, 0, Date.UtcNow, 0, False, False)
                Else
                    NewAlarm = New ClassAlarmToProcess(Me.m_Name & "_AlarmLogDB", "System", "System", 0, Me.m_Name & " DB Alarm Logging Error Opening DB", True, 0, Date.Now, 0, False, False)
                End If
                ' The enqueue is wrapped in SyncLock on the queue object itself. It cannot
                ' interleave with any other code that locks the same queue while reading or
                ' writing it.
                SyncLock ZalreZo.OASAlarms.AlarmsToProcessQueue
                    ZalreZo.OASAlarms.AlarmsToProcessQueue.Enqueue(NewAlarm)
                End SyncLock
                ' m_LastAlarmState is set True right after the alarm is queued; all three failure
                ' handlers in this method do the same.
                Me.m_LastAlarmState = True

                ' Returning here means nothing further runs against a server that could not be
                ' reached, and DB is never used.
                Exit Sub

            End Try

            ' This is the same provider test as above. The table lookup is kept out of the
            ' connection Try, so a missing table is never reported as an open failure.
            If (Me.m_Provider <> DBProviderTypes.mySQL And Me.m_Provider <> DBProviderTypes.Oracle) Then
                ' if the table does not exist, then return empty
                Try
                    ' The table is looked up by short name and schema. Any exception is swallowed
                    ' and leaves TempTable Nothing. The step after the MySQL and Oracle branches
                    ' reads that as table not present, which leads to Create rather than Alter.
                    TempTable = DB.Tables(Me.m_TableCleanShortName, Me.m_TableCleanSchema)
                Catch ex As Exception
                End Try
                '##########
                '### end: if none of these types, assume some version of MSSQL - SQL Server, SQL Express, Azure, etc.
                '##########
            End If  ' Not mySQL



            ' Everything from here to the matching Catch is handled as ErrorCreatingTable. That
            ' includes each MySQL and Oracle ALTER or CREATE statement and the column reads that
            ' are not inside their own small Try.
            Try  ' continuation of the general try/Catch with application specific information in the catch

                '##########
                '### if mySQL
                '##########
                If Me.m_Provider = DBProviderTypes.mySQL Then
                    '###
                    '### does the table exist?
                    '###

                    myReader = Nothing
                    ' The flag is reset before the scan, so a failed SHOW TABLES leaves it False
                    ' and sends the code to CREATE TABLE. If the table did exist, that CREATE then
                    ' fails into the ErrorCreatingTable handler.
                    TableAlreadyCreated = False
                    Try
                        ' SHOW TABLES returns one table name per row, in column 0. Both sides are
                        ' upper-cased before comparing, so a stored alarmlog matches a configured
                        ' AlarmLog.
                        myReader = (New MySql.Data.MySqlClient.MySqlCommand("show tables from " & Me.m_DatabaseNameComplete, Me.m_mySQLConn)).ExecuteReader
                        Do While myReader.Read()
                            ' Exit Do stops the scan at the first match; the reader is closed
                            ' right after the loop whether or not a match was found.
                            If myReader.GetString(0).ToUpper() = Me.m_TableNameClean.ToUpper() Then TableAlreadyCreated = True : Exit Do
                        Loop
                        myReader.Close()
                    Catch ex As Exception
                        ' If the scan fails, the reader is closed when one was obtained and the
                        ' error is dropped, leaving TableAlreadyCreated False.
                        If myReader IsNot Nothing Then
                            Try
                                myReader.Close()
                            Catch exIgnore As Exception
                            End Try
                        End If
                    Finally
                        Try
                        Catch sqlex As Exception
                        End Try
                    End Try

                    '###
                    '### if table is already created, make sure that all fields are complete. add any missing fields
                    '###
                    If TableAlreadyCreated = True Then
                        ' ColumnChanged does two jobs. It records that at least one ADD COLUMN
                        ' clause was appended, and from the second clause on it triggers the comma
                        ' separator.
                        Dim ColumnChanged As Boolean = False
                        ' ColumnFound is set True before each scan and cleared when the name is
                        ' present. So in every check below, True means the column is missing and
                        ' must be added.
                        Dim ColumnFound As Boolean
                        ' The statement prefix is built once. Clauses are appended only for
                        ' missing columns, and the statement runs only when at least one clause
                        ' was added.
                        Dim sqlstr As String = "ALTER TABLE " & Me.m_TableNameCompleteFinal & " "
                        Dim ColumnCount As Integer = 0
                        myReader = Nothing
                        Dim myCMD As MySql.Data.MySqlClient.MySqlCommand = Nothing
                        Dim iLoc As Integer
                        ' ColumnList holds every existing column name, upper-cased, read once up
                        ' front. Each of the following checks is then an in-memory scan rather
                        ' than another query.
                        Dim ColumnList As New List(Of Object)
                        ' SHOW COLUMNS returns the field name in column 0; this query names the
                        ' table by m_TableNameCompleteFinal within m_DatabaseNameComplete.
                        myCMD = New MySql.Data.MySqlClient.MySqlCommand("SHOW COLUMNS FROM " & Me.m_TableNameCompleteFinal & " FROM " & Me.m_DatabaseNameComplete, Me.m_mySQLConn)
                        myReader = myCMD.ExecuteReader
                        Do While myReader.Read()
                            ' ColumnCount ends equal to the number of rows read and bounds each
                            ' For loop below. With no rows, every loop runs zero times and every
                            ' column is treated as missing.
                            ColumnCount = ColumnCount + 1
                            ColumnList.Add(myReader.GetString(0).ToUpper())
                        Loop
                        myReader.Close()

                        ' note - specific code is required for each additional field after the table is deployed

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            ' The target name is upper-cased to match the upper-cased list, so
                            ' AlarmID, alarmid and ALARMID all count as present.
                            If CType(ColumnList(iLoc), String) = "AlarmID".ToUpper Then ColumnFound = False : Exit For
                        Next
                        ' AlarmID is the first possible clause, so it never needs a leading comma;
                        ' it only sets ColumnChanged.
                        If ColumnFound = True Then ColumnChanged = True : sqlstr = sqlstr & "ADD COLUMN AlarmID CHAR(255) NULL"

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "AlarmType".ToUpper Then ColumnFound = False : Exit For
                        Next
                        ' Each later check follows the same pattern: a comma goes in front only
                        ' when an earlier clause exists. If only AlarmType and Priority are
                        ' missing, the text becomes ALTER TABLE t ADD COLUMN AlarmType CHAR(255)
                        ' NULL, ADD COLUMN Priority INTEGER NULL;
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN AlarmType CHAR(255) NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "AlarmGroup".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN AlarmGroup CHAR(255) NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "Priority".ToUpper Then ColumnFound = False : Exit For
                        Next
                        ' Priority and TimeDelay are plain INTEGER; the three reading columns
                        ' further down use DOUBLE, and the extended equipment columns again use
                        ' INTEGER.
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN Priority INTEGER NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "AlarmText".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN AlarmText CHAR(255) NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "Active".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            ' With m_ZALDETORGarvaRen set, Active and Acked are INTEGER; otherwise they
                            ' are BIT. A table created earlier keeps its existing types, so
                            ' changing m_ZALDETORGarvaRen later does not convert these columns.
                            If Me.m_ZALDETORGarvaRen = True Then
                                sqlstr = sqlstr & "ADD COLUMN Active INTEGER NULL"
                            Else
                                sqlstr = sqlstr & "ADD COLUMN Active BIT NULL"
                            End If
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "Acked".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            ' Acked follows the same flag as Active, so within one run both
                            ' columns always get the same type, INTEGER or BIT.
                            If Me.m_ZALDETORGarvaRen = True Then
                                sqlstr = sqlstr & "ADD COLUMN Acked INTEGER NULL"
                            Else
                                sqlstr = sqlstr & "ADD COLUMN Acked BIT NULL"
                            End If
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "TimeDelay".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN TimeDelay INTEGER NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "AlarmValue".ToUpper Then ColumnFound = False : Exit For
                        Next
                        ' AlarmValue, ClearedValue and AlarmLimit are DOUBLE, so fractional
                        ' readings and limits are kept rather than rounded to whole numbers.
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN AlarmValue DOUBLE NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "ClearedValue".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN ClearedValue DOUBLE NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "AlarmLimit".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN AlarmLimit DOUBLE NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "AlarmDateTime".ToUpper Then ColumnFound = False : Exit For
                        Next
                        ' MySQL DATETIME is used whatever m_DateTimeFieldHighRes says. Without a
                        ' precision argument it keeps whole seconds only, so 12:00:00.750 is not
                        ' stored with its fraction. Only the Oracle and SMO routes vary timestamp
                        ' precision with that flag.
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN AlarmDateTime DATETIME NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "ClearedDateTime".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN ClearedDateTime DATETIME NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "AckedDateTime".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN AckedDateTime DATETIME NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "AckedUser".ToUpper Then ColumnFound = False : Exit For
                        Next
                        ' The text columns are fixed-width CHAR(255). MySQL pads stored values
                        ' with spaces to that width and strips trailing spaces when they are read
                        ' back.
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN AckedUser CHAR(255) NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "Units".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN Units CHAR(255) NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "Document".ToUpper Then ColumnFound = False : Exit For
                        Next
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN Document CHAR(255) NULL"
                        End If

                        ColumnFound = True
                        For iLoc = 0 To ColumnCount - 1
                            If CType(ColumnList(iLoc), String) = "Comment".ToUpper Then ColumnFound = False : Exit For
                        Next
                        ' On MySQL the comment column is named Comment; the Oracle branch names it
                        ' AlarmComment, so tables on the two providers differ in that one column
                        ' name.
                        If ColumnFound = True Then
                            If ColumnChanged = True Then sqlstr = sqlstr & ", "
                            ColumnChanged = True
                            sqlstr = sqlstr & "ADD COLUMN Comment CHAR(255) NULL"
                        End If

                        ' The extended equipment columns are added only while m_ZALDETORGarvaRen is True.
                        ' When it is False they are neither added nor removed, so a table created
                        ' earlier with them keeps them.
                        If Me.m_ZALDETORGarvaRen = True Then
                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "EquipmentType".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN EquipmentType INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "BuildingNumber".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN BuildingNumber INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Zone_Column".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN Zone_Column INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Level".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN Level INTEGER NULL"
                            End If

                            ' Matching is on whole names, so ID is not mistaken for AlarmID or
                            ' AlarmGUID even though their upper-cased forms contain it.
                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "ID".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN ID INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Class".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN Class INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Category".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN Category INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Manufacturer".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN Manufacturer INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmGUID".ToUpper Then ColumnFound = False : Exit For
                            Next
                            ' AlarmGUID is the only extended column stored as text; the other
                            ' eight extended columns are INTEGER.
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & "ADD COLUMN AlarmGUID CHAR(255) NULL"
                            End If
                        End If

                        ' The semicolon is appended even when nothing was added. The ColumnChanged
                        ' test below is what stops a bare ALTER TABLE t ; from being sent.
                        sqlstr = sqlstr & ";"

                        ' When every column already exists, no statement runs, and a complete
                        ' table costs only the two reads above.
                        If ColumnChanged = True Then
                            myCMD = New MySql.Data.MySqlClient.MySqlCommand(sqlstr, Me.m_mySQLConn)
                            myCMD.ExecuteNonQuery()
                        End If

                    Else  ' Table not present in the database
                        '###
                        '### does not exist
                        '###

                        ' if not present, create the table
                        Dim sqlstr As String = "CREATE TABLE " & Me.m_TableNameCompleteFinal
                        ' A new table gets every column at once, in the same order as the ALTER
                        ' checks. Every column is nullable, so a row can be inserted with any
                        ' subset of columns filled.
                        sqlstr = sqlstr & " ("
                        sqlstr = sqlstr & "AlarmID CHAR(255) NULL"
                        sqlstr = sqlstr & ", AlarmType CHAR(255) NULL"
                        sqlstr = sqlstr & ", AlarmGroup CHAR(255) NULL"
                        sqlstr = sqlstr & ", Priority INTEGER NULL"
                        sqlstr = sqlstr & ", AlarmText CHAR(255) NULL"
                        ' Active and Acked follow m_ZALDETORGarvaRen exactly as in the ALTER path,
                        ' so a table created now and one repaired later end up with the same types
                        ' for the same flag value.
                        If Me.m_ZALDETORGarvaRen = True Then
                            sqlstr = sqlstr & ", Active INTEGER NULL"
                            sqlstr = sqlstr & ", Acked INTEGER NULL"
                        Else
                            sqlstr = sqlstr & ", Active BIT NULL"
                            sqlstr = sqlstr & ", Acked BIT NULL"
                        End If
                        sqlstr = sqlstr & ", TimeDelay INTEGER NULL"
                        sqlstr = sqlstr & ", AlarmValue DOUBLE NULL"
                        sqlstr = sqlstr & ", ClearedValue DOUBLE NULL"
                        sqlstr = sqlstr & ", AlarmLimit DOUBLE NULL"
                        sqlstr = sqlstr & ", AlarmDateTime DATETIME NULL"
                        sqlstr = sqlstr & ", ClearedDateTime DATETIME NULL"
                        sqlstr = sqlstr & ", AckedDateTime DATETIME NULL"
                        sqlstr = sqlstr & ", AckedUser CHAR(255) NULL"
                        sqlstr = sqlstr & ", Units CHAR(255) NULL"
                        sqlstr = sqlstr & ", Document CHAR(255) NULL"
                        sqlstr = sqlstr & ", Comment CHAR(255) NULL"
                        ' The nine extended columns go in only when m_ZALDETORGarvaRen is set. A
                        ' new table therefore has 18 columns with the flag clear and 27 with it
                        ' set.
                        If Me.m_ZALDETORGarvaRen = True Then
                            sqlstr = sqlstr & ", EquipmentType INTEGER NULL"
                            sqlstr = sqlstr & ", BuildingNumber INTEGER NULL"
                            sqlstr = sqlstr & ", Zone_Column INTEGER NULL"
                            sqlstr = sqlstr & ", Level INTEGER NULL"
                            sqlstr = sqlstr & ", ID INTEGER NULL"
                            sqlstr = sqlstr & ", Class INTEGER NULL"
                            sqlstr = sqlstr & ", Category INTEGER NULL"
                            sqlstr = sqlstr & ", Manufacturer INTEGER NULL"
                            sqlstr = sqlstr & ", AlarmGUID CHAR(255) NULL"
                        End If
                        sqlstr = sqlstr & ");"
                        ' Neither this command nor the ALTER above has a local Try, so any failure
                        ' falls through to the ErrorCreatingTable handler.
                        Dim myCMD = New MySql.Data.MySqlClient.MySqlCommand(sqlstr, Me.m_mySQLConn)
                        myCMD.ExecuteNonQuery()
                    End If
                    ' MySQL work ends here; the SMO checks below never run for this provider, even
                    ' after a successful CREATE.
                    Exit Sub
                    '##########
                    '### if mySQL
                    '##########

                Else

                    '##########
                    '### if Oracle
                    '##########
                    If Me.m_Provider = DBProviderTypes.Oracle Then

                        '###
                        '### check to see if the table exists
                        '###
                        myOraReader = Nothing
                        ' As on MySQL, the flag is reset first, so a failed scan leaves it False
                        ' and leads to a CREATE attempt.
                        TableAlreadyCreated = False
                        Try
                            ' SELECT TNAME FROM TAB lists objects in the connected user's own
                            ' schema, so only a table in that schema is found. Names are compared
                            ' upper-cased against m_TableNameClean.
                            myOraReader = (New OracleCommand("SELECT TNAME FROM TAB", Me.m_OraConn)).ExecuteReader
                            Do While myOraReader.Read()
                                If myOraReader.GetString(0).ToUpper() = Me.m_TableNameClean.ToUpper() Then TableAlreadyCreated = True : Exit Do
                            Loop
                            myOraReader.Close()
                        Catch ex As Exception
                            If myOraReader IsNot Nothing Then
                                Try
                                    myOraReader.Close()
                                Catch exIgnore As Exception
                                End Try
                            End If
                            ' Unlike the MySQL scan, an Oracle scan failure is always logged,
                            ' without checking m_LogErrors, and is then treated as table not
                            ' found.
                            OASLogs.LogError(ex, "")
                        Finally
                            Try
                            Catch sqlex As Exception
                            End Try
                        End Try

                        If TableAlreadyCreated = True Then
                            '###
                            '### already there - see what might be missing
                            '###

                            Dim ColumnChanged As Boolean = False
                            Dim ColumnFound As Boolean


                            ' Oracle adds several columns in one parenthesised list, ALTER TABLE t
                            ' ADD (a ..., b ...). The opening parenthesis is therefore part of the
                            ' prefix, and the closing one is appended after the checks.
                            Dim sqlstr As String = "ALTER TABLE " & Me.m_TableNameCompleteFinal & " ADD ("
                            Dim ColumnCount As Integer = 0
                            myOraReader = Nothing
                            Dim myCMD As Oracle.ManagedDataAccess.Client.OracleCommand = Nothing
                            Dim iLoc As Integer
                            Dim ColumnList As New List(Of Object)

                            ' The table name is a bound parameter, upper-cased because Oracle's
                            ' data dictionary stores unquoted identifiers in upper case.
                            ' user_tab_cols covers only tables in the connected user's schema.
                            myCMD = New OracleCommand("select column_name from user_tab_cols where table_name = :tablename", Me.m_OraConn)
                            myCMD.Parameters.Add(New OracleParameter("tablename", Me.m_TableNameClean.ToUpper))
                            myOraReader = myCMD.ExecuteReader
                            Do While myOraReader.Read()
                                ColumnCount = ColumnCount + 1
                                ' Names are upper-cased again as they are stored, so the
                                ' comparisons below also work for quoted mixed-case column names.
                                ColumnList.Add(myOraReader.GetString(0).ToUpper())
                            Loop
                            myOraReader.Close()

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmID".ToUpper Then ColumnFound = False : Exit For
                            Next
                            ' Every Oracle clause starts with a space. The first one yields ADD (
                            ' AlarmID CHAR(255) NULL, and later ones join after a comma; the
                            ' doubled spaces do not matter to the parser.
                            If ColumnFound = True Then ColumnChanged = True : sqlstr = sqlstr & " AlarmID CHAR(255) NULL"

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmType".ToUpper Then ColumnFound = False : Exit For
                            Next
                            ' Oracle CHAR(255) values are blank-padded to full width and come back
                            ' padded when read, unlike MySQL, which strips the padding.
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " AlarmType CHAR(255) NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmGroup".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " AlarmGroup CHAR(255) NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Priority".ToUpper Then ColumnFound = False : Exit For
                            Next
                            ' Oracle accepts INTEGER as a type name and stores it as NUMBER(38),
                            ' so Priority, TimeDelay and the extended numbers are all whole
                            ' numbers.
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " Priority INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmText".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " AlarmText CHAR(255) NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Active".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                If Me.m_ZALDETORGarvaRen = True Then
                                    sqlstr = sqlstr & " Active INTEGER NULL"
                                Else
                                    ' Oracle has no BIT column type, so without m_ZALDETORGarvaRen the
                                    ' Active and Acked columns are CHAR(1) here.
                                    sqlstr = sqlstr & " Active CHAR(1) NULL"
                                End If
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Acked".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                If Me.m_ZALDETORGarvaRen = True Then
                                    sqlstr = sqlstr & " Acked INTEGER NULL"
                                Else
                                    sqlstr = sqlstr & " Acked CHAR(1) NULL"
                                End If
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "TimeDelay".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " TimeDelay INTEGER NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmValue".ToUpper Then ColumnFound = False : Exit For
                            Next
                            ' Oracle FLOAT takes the place of MySQL DOUBLE for the three reading
                            ' columns AlarmValue, ClearedValue and AlarmLimit.
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " AlarmValue FLOAT NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "ClearedValue".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " ClearedValue FLOAT NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmLimit".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " AlarmLimit FLOAT NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmDateTime".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                ' m_DateTimeFieldHighRes picks six fractional-second digits
                                ' instead of three. A time of 12:00:00.123456 is kept whole with
                                ' the flag set, and stored as 12:00:00.123 otherwise.
                                If Me.m_DateTimeFieldHighRes = True Then
                                    sqlstr = sqlstr & " AlarmDateTime TIMESTAMP(6) NULL"
                                Else
                                    sqlstr = sqlstr & " AlarmDateTime TIMESTAMP(3) NULL"
                                End If
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "ClearedDateTime".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                If Me.m_DateTimeFieldHighRes = True Then
                                    sqlstr = sqlstr & " ClearedDateTime TIMESTAMP(6) NULL"
                                Else
                                    sqlstr = sqlstr & " ClearedDateTime TIMESTAMP(3) NULL"
                                End If
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AckedDateTime".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                If Me.m_DateTimeFieldHighRes = True Then
                                    sqlstr = sqlstr & " AckedDateTime TIMESTAMP(6) NULL"
                                Else
                                    sqlstr = sqlstr & " AckedDateTime TIMESTAMP(3) NULL"
                                End If
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AckedUser".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " AckedUser CHAR(255) NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Units".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " Units CHAR(255) NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "Document".ToUpper Then ColumnFound = False : Exit For
                            Next
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " Document CHAR(255) NULL"
                            End If

                            ColumnFound = True
                            For iLoc = 0 To ColumnCount - 1
                                If CType(ColumnList(iLoc), String) = "AlarmComment".ToUpper Then ColumnFound = False : Exit For
                            Next
                            ' Oracle uses AlarmComment here, the same name as in the CREATE text
                            ' below.
                            If ColumnFound = True Then
                                If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                ColumnChanged = True
                                sqlstr = sqlstr & " AlarmComment CHAR(255) NULL"
                            End If

                            If Me.m_ZALDETORGarvaRen = True Then
                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "EquipmentType".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " EquipmentType INTEGER NULL"
                                End If

                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "BuildingNumber".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " BuildingNumber INTEGER NULL"
                                End If

                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "Zone_Column".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " Zone_Column INTEGER NULL"
                                End If

                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "Level".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " Level INTEGER NULL"
                                End If

                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "ID".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " ID INTEGER NULL"
                                End If

                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "Class".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " Class INTEGER NULL"
                                End If

                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "Category".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " Category INTEGER NULL"
                                End If

                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "Manufacturer".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " Manufacturer INTEGER NULL"
                                End If

                                ColumnFound = True
                                For iLoc = 0 To ColumnCount - 1
                                    If CType(ColumnList(iLoc), String) = "AlarmGUID".ToUpper Then ColumnFound = False : Exit For
                                Next
                                If ColumnFound = True Then
                                    If ColumnChanged = True Then sqlstr = sqlstr & ", "
                                    ColumnChanged = True
                                    sqlstr = sqlstr & " AlarmGUID CHAR(255) NULL"
                                End If
                            End If

                            ' The closing parenthesis is always appended, and no semicolon is
                            ' added, since Oracle statements sent through the client library are
                            ' not terminated with one. Nothing runs unless ColumnChanged is True.
                            sqlstr = sqlstr & ")"

                            If ColumnChanged = True Then
                                myCMD = New Oracle.ManagedDataAccess.Client.OracleCommand(sqlstr, Me.m_OraConn)
                                myCMD.ExecuteNonQuery()
                            End If

                        Else  ' not present in the database
                            '###
                            '### does not exist
                            '###

                            Dim sqlstr As String = "CREATE TABLE " & Me.m_TableName
                            sqlstr = sqlstr & " ("
                            sqlstr = sqlstr & "AlarmID CHAR(255) NULL"
                            sqlstr = sqlstr & ", AlarmType CHAR(255) NULL"
                            sqlstr = sqlstr & ", AlarmGroup CHAR(255) NULL"
                            sqlstr = sqlstr & ", Priority INTEGER NULL"
                            sqlstr = sqlstr & ", AlarmText CHAR(255) NULL"
                            ' Without m_ZALDETORGarvaRen, Active and Acked are CHAR(1) here,
                            ' matching the ALTER path above.
                            If Me.m_ZALDETORGarvaRen = True Then
                                sqlstr = sqlstr & ", Active INTEGER NULL"
                                sqlstr = sqlstr & ", Acked INTEGER NULL"
                            Else
                                sqlstr = sqlstr & ", Active CHAR(1) NULL"
                                sqlstr = sqlstr & ", Acked CHAR(1) NULL"
                            End If
                            sqlstr = sqlstr & ", TimeDelay INTEGER NULL"
                            sqlstr = sqlstr & ", AlarmValue FLOAT NULL"
                            sqlstr = sqlstr & ", ClearedValue FLOAT NULL"
                            sqlstr = sqlstr & ", AlarmLimit FLOAT NULL"
                            ' All three timestamp columns share one precision, chosen once by
                            ' m_DateTimeFieldHighRes.
                            If Me.m_DateTimeFieldHighRes = True Then
                                sqlstr = sqlstr & ", AlarmDateTime TIMESTAMP(6) NULL"
                                sqlstr = sqlstr & ", ClearedDateTime TIMESTAMP(6) NULL"
                                sqlstr = sqlstr & ", AckedDateTime TIMESTAMP(6) NULL"
                            Else
                                sqlstr = sqlstr & ", AlarmDateTime TIMESTAMP(3) NULL"
                                sqlstr = sqlstr & ", ClearedDateTime TIMESTAMP(3) NULL"
                                sqlstr = sqlstr & ", AckedDateTime TIMESTAMP(3) NULL"
                            End If
                            sqlstr = sqlstr & ", AckedUser CHAR(255) NULL"
                            sqlstr = sqlstr & ", Units CHAR(255) NULL"
                            sqlstr = sqlstr & ", Document CHAR(255) NULL"
                            sqlstr = sqlstr & ", AlarmComment CHAR(255) NULL"
                            If Me.m_ZALDETORGarvaRen = True Then
                                sqlstr = sqlstr & ", EquipmentType INTEGER NULL"
                                sqlstr = sqlstr & ", BuildingNumber INTEGER NULL"
                                sqlstr = sqlstr & ", Zone_Column INTEGER NULL"
                                sqlstr = sqlstr & ", Level INTEGER NULL"
                                sqlstr = sqlstr & ", ID INTEGER NULL"
                                sqlstr = sqlstr & ", Class INTEGER NULL"
                                sqlstr = sqlstr & ", Category INTEGER NULL"
                                sqlstr = sqlstr & ", Manufacturer INTEGER NULL"
                                sqlstr = sqlstr & ", AlarmGUID CHAR(255) NULL"
                            End If
                            sqlstr = sqlstr & ")"
                            Dim myCMD = New Oracle.ManagedDataAccess.Client.OracleCommand(sqlstr, Me.m_OraConn)
                            ' As with the MySQL CREATE, an error here falls through to the
                            ' ErrorCreatingTable handler.
                            myCMD.ExecuteNonQuery()
                        End If
                        ' Oracle also ends here; only SMO providers go on past this point.
                        Exit Sub
                    End If  ' Oracle handling
                    '##########
                    '### if Oracle
                    '##########
                End If

                ErrorPosition = "Before check for table"
                '##########
                '### check for the existence of the table
                '##########

                ' if the table exists already, continue and look for any missing fields
                If TempTable IsNot Nothing Then
                    ' An existing table is later sent to the server with Alter, so only the
                    ' columns added to it in memory below are created.
                    TableAlreadyCreated = True
                Else
                    TableAlreadyCreated = False
                    ' A new SMO Table object exists only in memory, under DB. Nothing reaches the
                    ' server until Create runs at the end of the column checks.
                    TempTable = New Microsoft.SqlServer.Management.Smo.Table(DB, Me.m_TableCleanShortName, Me.m_TableCleanSchema)
                End If
                '##########
                '### end: check for the existence of the table
                '##########


            Catch ex As Exception
                ' cleanup in case of errors - maybe not required
                '#####
                If myReader IsNot Nothing Then
                    ' A reader is closed here only if a MySQL or Oracle query left one assigned.
                    ' Each close is guarded, so a failing close does not stop the rest of the
                    ' handler.
                    Try
                        myReader.Close()
                    Catch exIgnore As Exception
                    End Try
                End If

                If myOraReader IsNot Nothing Then
                    Try
                        myOraReader.Close()
                    Catch exIgnore As Exception
                    End Try
                End If

                '##########
                '### error on create the table, likely permissions
                '##########
                If ZalreZo.OASLogs.m_LogErrors = True Then ZalreZo.OASLogs.LogError("ClassAlarmDBConn: CreateTableAndFields: Error Creating Table: Logging Group: " & Me.m_Name & " Exception: " & ex.Message)

                'force a reopen and recheck of the DB before the next insert or update
                Me.m_ConnectionState = ConnectionStateTypes.ErrorCreatingTable
                ' m_LastCompleteState gets the same value as m_ConnectionState. Unlike the
                ' open-failure path, m_LastTimeOpenedDBWithError is not updated here.
                Me.m_LastCompleteState = ConnectionStateTypes.ErrorCreatingTable

                ' flag system alarm
                Dim NewAlarm As ClassAlarmToProcess = Nothing
                ' The alarm name is the same as for the open-failure alarm, such as
                ' Line1_AlarmLogDB for a group named Line1, but the text ends in Error Creating
                ' Table.
                If TimeStampIsUTC = True Then
                    NewAlarm = New ClassAlarmToProcess(Me.m_Name & "_AlarmLogDB", "System", "System", 0, Me.m_Name & " DB Alarm Logging Error Creating Table", True, 0, Date.UtcNow, 0, False, False)
                Else
                    NewAlarm = New ClassAlarmToProcess(Me.m_Name & "_AlarmLogDB", "System", "System", 0, Me.m_Name & " DB Alarm Logging Error Creating Table", True, 0, Date.Now, 0, False, False)
                End If
                SyncLock ZalreZo.OASAlarms.AlarmsToProcessQueue
                    ZalreZo.OASAlarms.AlarmsToProcessQueue.Enqueue(NewAlarm)
                End SyncLock
                Me.m_LastAlarmState = True
                ' put the connection close in a new try/catch to preven normal errors
                TempTable = Nothing
                ' TempTable is cleared, and each connection object that is set is closed, each in
                ' its own guarded block, so one failing Close does not skip the others.
                If Me.m_mySQLConn IsNot Nothing Then
                    Try
                        Me.m_mySQLConn.Close()
                    Catch ex1 As Exception
                    End Try
                End If
                Try
                    If Me.m_sqlConnection IsNot Nothing Then
                        Me.m_sqlConnection.Close()
                    End If
                Catch ex1 As Exception
                End Try
                Try
                    If Me.m_OraConn IsNot Nothing Then
                        Me.m_OraConn.Close()
                    End If
                Catch ex1 As Exception
                End Try
                Exit Sub
                '##########
                '### end: error on create the table, likely permissions
                '##########
            End Try

            ' This Try covers the SMO column checks and the final Alter or Create. Its handler
            ' reports ErrorCreatingFields and includes ErrorPosition in the log.
            Try
                '###################################################################

                '###################################################################
                ErrorPosition = "AlarmID Column Check"
                ColumnAlreadyCreated = False
                Try
                    ' A lookup that returns Nothing means the column is absent. A lookup that
                    ' throws sets the flag instead, because TempColumn would still hold the
                    ' previous value.
                    TempColumn = TempTable.Columns("AlarmID")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    ' A new column gets its parent, name, nullability and type, and is then added
                    ' to the table's Columns collection. Every SMO-built column is nullable, like
                    ' the MySQL and Oracle ones.
                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AlarmID"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                    TempTable.Columns.Add(TempColumn)
                End If
                ' A table that was not found is registered in DB.Tables right after its first
                ' column is added; an existing table already belongs to that collection.
                If TableAlreadyCreated = False Then DB.Tables.Add(TempTable)
                '###################################################################

                '###################################################################
                ErrorPosition = "AlarmType Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("AlarmType")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                ' Columns are appended in this fixed order, so a new table's column order matches
                ' the MySQL and Oracle layouts.
                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AlarmType"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "AlarmGroup Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("AlarmGroup")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AlarmGroup"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "Priority Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("Priority")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                ' Priority is created as Int on this route, matching the INTEGER used in the MySQL
                ' and Oracle statements.
                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "Priority"
                    TempColumn.Nullable = True
                    If Me.m_Provider = DBProviderTypes.Oracle Then
                        TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                    Else
                        TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                    End If

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "AlarmText Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("AlarmText")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AlarmText"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "Active Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("Active")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "Active"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)
                    ' Active ends up Int with m_ZALDETORGarvaRen set and Bit otherwise. This is
                    ' the SMO counterpart of the BIT and CHAR(1) choices made for MySQL and
                    ' Oracle.
                    If Me.m_ZALDETORGarvaRen = True Then
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(4, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If
                    Else
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(4, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Bit
                        End If
                    End If
                    ' For MSAccess only, the chosen type's NumericPrecision is set to 1 after the
                    ' type has been picked.
                    If Me.m_Provider = DBProviderTypes.MSAccess Then TempColumn.DataType.NumericPrecision = 1

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "Acked Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("Acked")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "Acked"
                    TempColumn.Nullable = True
                    ' Acked takes the same type as Active for the same flag value.
                    If Me.m_ZALDETORGarvaRen = True Then
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(4, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If
                    Else
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(4, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Bit
                        End If
                    End If
                    If Me.m_Provider = DBProviderTypes.MSAccess Then TempColumn.DataType.NumericPrecision = 1

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "TimeDelay Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("TimeDelay")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "TimeDelay"
                    TempColumn.Nullable = True
                    If Me.m_Provider = DBProviderTypes.Oracle Then
                        TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                    Else
                        TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                    End If

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "AlarmValue Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("AlarmValue")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                ' The three reading columns use Float, matching the DOUBLE and FLOAT used for
                ' MySQL and Oracle.
                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AlarmValue"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Float

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "ClearedValue Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("ClearedValue")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "ClearedValue"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Float

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "AlarmLimit Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("AlarmLimit")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AlarmLimit"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Float

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "AlarmDateTime Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("AlarmDateTime")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AlarmDateTime"
                    TempColumn.Nullable = True
                    ' MSAccess gets Date. Other SMO providers get DateTime2(7), accurate to 100
                    ' nanoseconds, when m_DateTimeFieldHighRes is set; otherwise they get
                    ' DateTime, which rounds to .000, .003 or .007 second steps. So
                    ' 12:00:00.1234567 is kept whole in DateTime2(7) but stored as 12:00:00.123 in
                    ' DateTime.
                    If Me.m_Provider = DBProviderTypes.MSAccess Then
                        TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Date
                    Else
                        If Me.m_DateTimeFieldHighRes = True Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.DateTime2(7)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.DateTime
                        End If
                    End If

                    TempTable.Columns.Add(TempColumn)
                    ' The clustered index DataTimeStamp on AlarmDateTime is added only together
                    ' with a newly added AlarmDateTime column. A table that already has that
                    ' column gets no index here, even if it lacks one. IndexKeyType None makes it
                    ' a plain index rather than a key or unique constraint, so duplicate
                    ' timestamps are allowed.
                    If Me.m_Provider <> DBProviderTypes.Oracle Then
                        NewIndex = New Microsoft.SqlServer.Management.Smo.Index(TempTable, "DataTimeStamp")
                        NewIndex.IndexedColumns.Add(New Microsoft.SqlServer.Management.Smo.IndexedColumn(NewIndex, "AlarmDateTime"))
                        NewIndex.IsClustered = True
                        NewIndex.IndexKeyType = Microsoft.SqlServer.Management.Smo.IndexKeyType.None
                        TempTable.Indexes.Add(NewIndex)
                    End If
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "ClearedDateTime Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("ClearedDateTime")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "ClearedDateTime"
                    TempColumn.Nullable = True
                    ' ClearedDateTime uses the same type rule as AlarmDateTime, but it gets no
                    ' index.
                    If Me.m_Provider = DBProviderTypes.MSAccess Then
                        TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Date
                    Else
                        If Me.m_DateTimeFieldHighRes = True Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.DateTime2(7)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.DateTime
                        End If
                    End If

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "AckedDateTime Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("AckedDateTime")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AckedDateTime"
                    TempColumn.Nullable = True
                    ' AckedDateTime follows the same rule again, so all three timestamp columns
                    ' share one type within a run.
                    If Me.m_Provider = DBProviderTypes.MSAccess Then
                        TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Date
                    Else
                        If Me.m_DateTimeFieldHighRes = True Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.DateTime2(7)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.DateTime
                        End If
                    End If

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "AckedUser Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("AckedUser")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "AckedUser"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "Units Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("Units")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "Units"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                ErrorPosition = "Document Column Check"
                ColumnAlreadyCreated = False
                Try
                    TempColumn = TempTable.Columns("Document")
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    TempColumn.Name = "Document"
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                    TempTable.Columns.Add(TempColumn)
                End If
                '###################################################################

                '###################################################################
                If Me.m_Provider = DBProviderTypes.Oracle Then
                    ErrorPosition = "AlarmComment Column Check"
                Else
                    ErrorPosition = "Comment Column Check"
                End If

                ' The comment column's name depends on the provider; every provider that reaches
                ' this code takes the Comment name, the same as the MySQL table.
                ColumnAlreadyCreated = False
                Try
                    If Me.m_Provider = DBProviderTypes.Oracle Then
                        TempColumn = TempTable.Columns("AlarmComment")
                    Else
                        TempColumn = TempTable.Columns("Comment")
                    End If
                Catch ex As Exception
                    ' force a column create
                    ColumnAlreadyCreated = True
                End Try

                If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                    TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                    TempColumn.Parent = TempTable
                    If Me.m_Provider = DBProviderTypes.Oracle Then
                        TempColumn.Name = "AlarmComment"
                    Else
                        TempColumn.Name = "Comment"
                    End If
                    TempColumn.Nullable = True
                    TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                    TempTable.Columns.Add(TempColumn)
                End If

                ' ErrorPosition is not updated again after this line. A failure in any extended
                ' check, or in the Alter or Create that follows, is therefore logged as
                ' EquipmentType Column Check.
                ErrorPosition = "EquipmentType Column Check"
                ' As on the other routes, the nine extended columns are checked only with
                ' m_ZALDETORGarvaRen set, and none is removed when the flag is clear.
                If Me.m_ZALDETORGarvaRen = True Then
                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        TempColumn = TempTable.Columns("EquipmentType")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "EquipmentType"
                        TempColumn.Nullable = True
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################

                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        TempColumn = TempTable.Columns("BuildingNumber")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "BuildingNumber"
                        TempColumn.Nullable = True
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################

                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        TempColumn = TempTable.Columns("Zone_Column")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "Zone_Column"
                        TempColumn.Nullable = True
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################

                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        TempColumn = TempTable.Columns("Level")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "Level"
                        TempColumn.Nullable = True
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################

                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        ' ID is looked up by its exact name in the SMO collection, separately from
                        ' AlarmID and AlarmGUID.
                        TempColumn = TempTable.Columns("ID")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "ID"
                        TempColumn.Nullable = True
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################

                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        TempColumn = TempTable.Columns("Class")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "Class"
                        TempColumn.Nullable = True
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################

                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        TempColumn = TempTable.Columns("Category")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "Category"
                        TempColumn.Nullable = True
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################

                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        TempColumn = TempTable.Columns("Manufacturer")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "Manufacturer"
                        TempColumn.Nullable = True
                        If Me.m_Provider = DBProviderTypes.Oracle Then
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Numeric(11, 0)
                        Else
                            TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.Int
                        End If

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################

                    '###################################################################
                    ColumnAlreadyCreated = False
                    Try
                        TempColumn = TempTable.Columns("AlarmGUID")
                    Catch ex As Exception
                        ' force a column create
                        ColumnAlreadyCreated = True
                    End Try

                    If TempColumn Is Nothing = True Or ColumnAlreadyCreated = True Then

                        TempColumn = New Microsoft.SqlServer.Management.Smo.Column()
                        TempColumn.Parent = TempTable
                        TempColumn.Name = "AlarmGUID"
                        TempColumn.Nullable = True
                        ' AlarmGUID is NVarChar(255), like the other text columns on this route,
                        ' while the other eight extended columns are numeric.
                        TempColumn.DataType = Microsoft.SqlServer.Management.Smo.DataType.NVarChar(255)

                        TempTable.Columns.Add(TempColumn)
                    End If
                    '###################################################################
                End If


                '###################################################################
                Try
                    ' An existing table is altered to add its missing columns; a new one is created.
                    ' Any exception is passed on to the ErrorCreatingFields handler below, which
                    ' logs it, changes the state and raises a system alarm.
                    If TableAlreadyCreated = True Then
                        TempTable.Alter()
                    Else
                        ' Create sends one CREATE TABLE with every column gathered above, plus the
                        ' AlarmDateTime index, which was added because every column was missing.
                        TempTable.Create()
                    End If
                Catch ex As Exception
                    Throw
                End Try
                '###################################################################

                '###################################################################
                ErrorPosition = "Finish"

            Catch ex As Exception
                '##########
                '### error on create the column
                '##########

                If ZalreZo.OASLogs.m_LogErrors = True Then ZalreZo.OASLogs.LogError("ClassAlarmDBConn: CreateTableAndFields: Error Creating Fields: Logging Group: " & Me.m_Name & " Error Line: " & ErrorPosition & " Exception: " & ex.Message)

                'force a reopen and recheck of the DB before the next insert or update
                Me.m_ConnectionState = ConnectionStateTypes.ErrorCreatingFields
                ' Only the SMO route can reach ErrorCreatingFields; MySQL and Oracle column
                ' additions that fail end up as ErrorCreatingTable instead.
                Me.m_LastCompleteState = ConnectionStateTypes.ErrorCreatingFields

                ' flag system alarm
                Dim NewAlarm As ClassAlarmToProcess = Nothing
                If TimeStampIsUTC = True Then
                    ' Same alarm name as the other two handlers, with the text ending in Error
                    ' Creating Fields.
                    NewAlarm = New ClassAlarmToProcess(Me.m_Name & "_AlarmLogDB", "System", "System", 0, Me.m_Name & " DB Alarm Logging Error Creating Fields", True, 0, Date.UtcNow, 0, False, False)
                Else
                    NewAlarm = New ClassAlarmToProcess(Me.m_Name & "_AlarmLogDB", "System", "System", 0, Me.m_Name & " DB Alarm Logging Error Creating Fields", True, 0, Date.Now, 0, False, False)
                End If
                SyncLock ZalreZo.OASAlarms.AlarmsToProcessQueue
                    ZalreZo.OASAlarms.AlarmsToProcessQueue.Enqueue(NewAlarm)
                End SyncLock
                Me.m_LastAlarmState = True
                Try
                    If Me.m_OraConn IsNot Nothing Then
                        Me.m_OraConn.Close()
                    End If
                Catch exIgnore As Exception
                    ' continue cleanup
                End Try
                Exit Sub
                '##########
                '### end: error on create the column
                '##########
            End Try

        Catch ex As Exception
            ' This catches anything outside the inner handlers, including an error thrown inside
            ' one of their own logging or alarm steps. It only logs; m_ConnectionState is left
            ' unchanged and no alarm is queued.
            If ZalreZo.OASLogs.m_LogErrors = True Then ZalreZo.OASLogs.LogError("ClassAlarmDBConn: CreateTableAndFields: Main Exception: " & ex.Message)

        End Try

    End Sub


End Class
