' Runs one recipe group's database traffic for SQL Server, Oracle and MySQL. SetData receives
' batches of named commands and runs them in order. Outcomes are reported by enqueuing a tag
' string and then a payload array on m_DataToReturnQueue, and by raising NewDataAvialble and
' m_OPCSystemsDatabase.ThereIsRecipeDataToReturn. GetDataToReturn later drains those pairs behind
' the instance GUID. OpenConnection must run before ReadValues, DeleteRecord or
' SuccessfulDownload, because they rely on the connection string, provider, table and field
' settings it stores. SQL Server and Oracle connections sit in a shared hashtable keyed by
' connection string, while the MySQL connection belongs to this instance alone.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports Microsoft.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client

''' <summary>
''' Holds the settings, connection state and outgoing result queue for one recipe instance,
''' identified by the GUID given to the constructor. Work starts through SetData or through a direct
''' CloseConnection call; nothing here runs on its own.
''' </summary>
Friend Class ClassRecipeConn

    ''' <summary>
    ''' Recipe name taken from OpenConnection argument 0. ReadValues compares its own argument 0
    ''' against it and treats a mismatch as a failure. Every custom log entry in this class is
    ''' written under "Recipe-" plus this name.
    ''' </summary>
    Private m_Name As String
    ''' <summary>
    ''' Identifies this instance. It heads every array that GetDataToReturn builds. It is passed to
    ''' the shared wrappers' SetDBConnNameState and SetState, and CloseConnection removes it from
    ''' their DBConnNames. It is assigned only in the constructor.
    ''' </summary>
    Private m_InstanceGUID As String
    ''' <summary>
    ''' Latched error flags, one for each error code 1 to 29 passed to LogSystemError. A failure
    ''' sets the flag and logs every time it happens. The first success on the same path afterwards
    ''' clears the flag and logs a single recovery entry, so a path that keeps succeeding logs
    ''' nothing further.
    ''' </summary>
    Private m_SystemError01 As Boolean
    Private m_SystemError02 As Boolean
    Private m_SystemError03 As Boolean
    Private m_SystemError04 As Boolean
    Private m_SystemError05 As Boolean
    Private m_SystemError06 As Boolean
    Private m_SystemError07 As Boolean
    Private m_SystemError08 As Boolean
    Private m_SystemError09 As Boolean
    Private m_SystemError10 As Boolean
    Private m_SystemError11 As Boolean
    Private m_SystemError12 As Boolean
    Private m_SystemError13 As Boolean
    Private m_SystemError14 As Boolean
    Private m_SystemError15 As Boolean
    Private m_SystemError16 As Boolean
    Private m_SystemError17 As Boolean
    Private m_SystemError18 As Boolean
    Private m_SystemError19 As Boolean
    Private m_SystemError20 As Boolean
    Private m_SystemError21 As Boolean
    Private m_SystemError22 As Boolean
    Private m_SystemError23 As Boolean
    Private m_SystemError24 As Boolean
    Private m_SystemError25 As Boolean
    Private m_SystemError26 As Boolean
    Private m_SystemError27 As Boolean
    Private m_SystemError28 As Boolean
    Private m_SystemError29 As Boolean

    ''' <summary>
    ''' MySQL connection owned by this instance alone, unlike SQL Server and Oracle, which share
    ''' wrappers through RecipeDatabaseConnectionsHastable. Each full OpenConnection pass replaces
    ''' it with a new object. CloseConnection only closes it and never discards it.
    ''' </summary>
    Friend m_mySQLConn As MySqlConnection
    ''' <summary>
    ''' Connection string built or accepted by OpenConnection. It doubles as the key into
    ''' m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable, so two instances with identical
    ''' strings share one SQL Server or Oracle wrapper. When it is empty, no shared lookup is
    ''' attempted.
    ''' </summary>
    Private m_ConnectionString As String
    ''' <summary>
    ''' Provider stored by the last OpenConnection that got past its early exits, and every later
    ''' method branches on it. Only SQLServer, SQLServerDesktop_MDSE, Oracle and mySQL have database
    ''' code here, and SuccessfulDownload handles only the two SQL Server kinds.
    ''' </summary>
    Private m_Provider As DBProviderTypes
    Private m_ServerName As String
    Private m_DatabaseName As String
    ''' <summary>
    ''' Database name passed through OASDataLog.CleanDBFieldName, once in its CleanWithoutWrap form
    ''' and once in its Complete form. Both are refreshed on each full OpenConnection pass.
    ''' </summary>
    Private m_DatabaseNameClean As String
    Private m_DatabaseNameComplete As String

    ''' <summary>
    ''' When set, OpenConnection points the shared Oracle connection's TnsAdmin at
    ''' m_OracleTNSNamesFolder. Both values also take part in the unchanged-settings check, so
    ''' changing either forces a reconnect.
    ''' </summary>
    Private m_OracleUseTNSNamesFile As Boolean
    Private m_OracleTNSNamesFolder As String

    ''' <summary>
    ''' Raw table name as given. In stored-procedure mode it names the procedure: Oracle uses it as
    ''' is, and the other providers use m_TableNameComplete.
    ''' </summary>
    Private m_TableName As String
    Private m_TableNameClean As String
    ''' <summary>
    ''' Table name as used in commands. Oracle uses the raw name, and other providers use the
    ''' CleanDBFieldName Complete form. For SQL Server the dots are then turned into "].[".
    ''' SuccessfulDownload uses this value as the DataSet table name, and ReadValues uses it as the
    ''' stored procedure name.
    ''' </summary>
    Private m_TableNameComplete As String
    ''' <summary>
    ''' Schema and short name are split from the cleaned table name at its first dot, for SQL Server
    ''' only. Other providers, or a name without a dot after position 0, keep the "dbo" default and
    ''' use the whole cleaned name as the short name.
    ''' </summary>
    Private m_TableCleanSchema As String = "dbo"
    Private m_TableCleanShortName As String
    Private m_TableNameCompleteFinal As String

    ''' <summary>
    ''' Parallel arrays describing the expected result fields, index for index: name, data type and
    ''' text length. ReadValues reads plain query results by column ordinal in this order. In
    ''' stored-procedure mode, each name that is not an input becomes an output parameter.
    ''' </summary>
    Private m_FieldNames As String()
    Private m_FieldDataType As ClassOASProperties.DataTypeDBTypes()
    Private m_FieldTextLength As Integer()
    ''' <summary>
    ''' Length of m_FieldNames, set on each full OpenConnection pass. It sizes every returned row
    ''' array, so a value of zero yields empty rows.
    ''' </summary>
    Private m_NumberOfFields As Integer = 0
    Private m_UserName As String
    Private m_Password As String

    ''' <summary>
    ''' Snapshot of the connection string and credentials, written only when an open completes.
    ''' OpenConnection compares new arguments against it to decide whether a reconnect can be
    ''' skipped, so a failed open forces a full retry next time.
    ''' </summary>
    Private m_OpenConnectionString As String
    Private m_OpenUserName As String
    Private m_OpenPassword As String

    ''' <summary>
    ''' Current state, reported in every payload as CInt. It is Closed at start and after
    ''' CloseConnection, Pending while an open is in flight, and then Open or ErrorOpeningDB.
    ''' </summary>
    Private m_ConnectionState As ConnectionStateTypes = ConnectionStateTypes.Closed
    ''' <summary>
    ''' Last settled outcome. The two open-complete methods set it to Open and CloseConnection sets
    ''' it to Closed. ErrorOpeningDB is never stored here.
    ''' </summary>
    Private m_LastCompleteState As ConnectionStateTypes = ConnectionStateTypes.Closed

    ''' <summary>
    ''' Set True after each enqueue and cleared by GetDataToReturn. Together with
    ''' m_OPCSystemsDatabase.ThereIsRecipeDataToReturn, it signals that the queue holds results
    ''' waiting to be collected.
    ''' </summary>
    Friend NewDataAvialble As Boolean = False
    ''' <summary>
    ''' Outgoing results, stored as alternating entries: a tag string ("ConnectionState",
    ''' "SetConfirmation", "ReadValuesReturned" or "Failure") followed by its payload array.
    ''' Producers enqueue each pair while holding SyncLock on the queue, and GetDataToReturn drains
    ''' under the same lock, so a pair is never split between two drains.
    ''' </summary>
    Friend m_DataToReturnQueue As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Comes from OpenConnection argument 10. When it is False, a plain ReadValues query that
    ''' returns no rows calls CloseConnection afterwards.
    ''' </summary>
    Private m_KeepDBConnectionOpen As Boolean
    ''' <summary>
    ''' Comes from OpenConnection argument 16. It selects stored-procedure mode in ReadValues. It
    ''' also makes OpenConnection skip the field-change check and keep an already open connection.
    ''' </summary>
    Private m_UseStoredProcedure As Boolean

    ''' <summary>
    ''' OpenConnection argument 37 overwrites this 30-second default. The commands in
    ''' SuccessfulDownload and the follow-up lookups of the special SQL Server reads do not set a
    ''' timeout, so they keep the provider default.
    ''' </summary>
    Private m_CommandTimeout As Integer = 30
    ''' <summary>
    ''' Comes from OpenConnection argument 29. When True, a DBNull column becomes Nothing in the
    ''' returned row. When False, a DBNull column aborts the whole read with Failure code 7.
    ''' </summary>
    Private m_SkipNullDBValues As Boolean

    ''' <summary>
    ''' Request index from OpenConnection argument 11. Once it is copied into m_LastOpenIndex, it is
    ''' echoed in every state, confirmation, read and failure payload, so the caller can match each
    ''' reply to the open request that produced it.
    ''' </summary>
    Private m_OpenIndex As Integer = 0
    ''' <summary>
    ''' Stays -1 until OpenConnection first copies a request index into it, so any payload queued
    ''' before that carries -1.
    ''' </summary>
    Private m_LastOpenIndex As Integer = -1

    ''' <summary>
    ''' Recipe name as last set by OpenConnection or ReadValues.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property ConnectionState As ConnectionStateTypes
        Get
            Return m_ConnectionState
        End Get
    End Property

    Public ReadOnly Property LastCompleteState As ConnectionStateTypes
        Get
            Return m_LastCompleteState
        End Get
    End Property

    ''' <summary>
    ''' Drains every queued tag and payload entry into one array headed by the instance GUID. For
    ''' example, after a close the result is {GUID, "ConnectionState", {lastIndex, CInt(Closed)}},
    ''' and with an empty queue it is just {GUID}. It returns Nothing only when an exception
    ''' escapes.
    ''' </summary>
    Friend Function GetDataToReturn() As Object
        Try
            ' The flag is cleared before draining, not after. A producer that enqueues after the
            ' drain sets the flag again itself, so no queued result is left without the flag.
            NewDataAvialble = False
            Dim ReturnValues As New Generic.List(Of Object)
            ReturnValues.Add(m_InstanceGUID)
            ' This is the same lock the producers hold around each pair, so a tag is never
            ' separated from its payload across two calls.
            SyncLock m_DataToReturnQueue
                While m_DataToReturnQueue.Count > 0
                    Dim DataToReturn As Object
                    m_DataToReturnQueue.TryDequeue(DataToReturn)
                    ReturnValues.Add(DataToReturn)
                End While
            End SyncLock
            GetDataToReturn = ReturnValues.ToArray
        Catch ex As Exception
            ' On failure, latch 1 is logged and the caller gets Nothing. Entries already dequeued
            ' are lost rather than returned.
            m_SystemError01 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Return Data", 1, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            GetDataToReturn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Entry point for all commands. objectValues alternates a command name with its argument
    ''' array. For example, {"OpenConnection", openArgs, "ReadValues", readArgs} gives a count of 2
    ''' and runs the open before the read. Commands run synchronously in array order on the caller's
    ''' thread, except the MySQL open, which finishes on a task. An exception escaping any command
    ''' abandons the rest of the batch.
    ''' </summary>
    Friend Sub SetData(ByVal objectValues() As Object)
        Try
            If objectValues Is Nothing Then Return
            ' The pair count is half the array length. An empty array or a single entry gives a
            ' count of 0, so nothing runs.
            Dim count As Integer = CInt(objectValues.GetLength(0) / 2)
            If count < 1 Then Return
            Dim Index As Integer = 0
            For I = 0 To count - 1
                ' The name sits at the even position and its argument array at the following odd
                ' position. Both are read with implicit conversions.
                Dim CMethod As String = objectValues(Index)
                Index += 1
                Dim CmdValues() As Object = objectValues(Index)
                Index += 1
                ' Names not listed here are skipped silently, and the pair is still consumed.
                Select Case CMethod
                    Case "CloseConnection"
                        CloseConnection()
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SetData: CloseConnection")
                    Case "OpenConnection"
                        OpenConnection(CmdValues)
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SetData: OpenConnection")
                    Case "ReadValues"
                        ReadValues(CmdValues)
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SetData: ReadValues")
                    Case "DeleteRecord"
                        DeleteRecord(CmdValues)
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SetData: DeleteRecord")
                    Case "SuccessfulDownload"
                        SuccessfulDownload(CmdValues)
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SetData: SuccessfulDownload")
                End Select
            Next

            ' Recovery half of latch 2: it logs OK once after an earlier batch failed.
            If m_SystemError02 = True Then
                m_SystemError02 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Set Data", 2, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            m_SystemError02 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Set Data", 2, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Handles a confirmed download on SQL Server. It loads the queued master row using the SELECT
    ''' in argument 0, and copies that row and its ExecuteDetail and ExecuteFallPlates rows into
    ''' DownloadedMaster, DownloadedDetail and DownloadedFallPlates. It then deletes the source rows
    ''' and queues a SetConfirmation. For any other provider, or an empty connection string, nothing
    ''' is read or written and the confirmation is True.
    ''' </summary>
    Private Sub SuccessfulDownload(ByVal ObjectValues() As Object)
        Try
            If ObjectValues Is Nothing Then Return
            If ObjectValues.GetLength(0) < 1 Then Return
            ' Despite the variable name, this text must be a SELECT that returns the master row.
            ' The adapter later derives its DELETE from this SELECT, so the result must include
            ' the table's primary key columns.
            Dim DeleteCmdString As String = ObjectValues(0)
            Dim DeleteRecordCmd As SqlCommand
            Dim DeleteAlarm As ClassAlarmToProcess
            Dim DBDeletes As Integer
            Try
                ' Only the two SQL Server provider values reach the copy logic. Every other
                ' provider falls straight through to the True confirmation further down.
                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    If m_ConnectionString <> "" Then
                        ' A missing shared wrapper means no OpenConnection registered this
                        ' connection string. That case is reported as a failure in the Else
                        ' branch.
                        If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                            Dim sqlConn As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                            ' This instance's GUID is passed to the shared wrapper before the
                            ' connection is used, as is done before every use of a shared wrapper
                            ' in this class.
                            sqlConn.SetDBConnNameState(m_InstanceGUID, False)
                            Try
                                Dim SQLDataAdaptor As SqlDataAdapter = New SqlDataAdapter(DeleteCmdString, sqlConn.SQLCn)
                                Dim DBDataSet As DataSet = New DataSet
                                ' FillSchema loads key information, so the SqlCommandBuilder
                                ' created later can generate a DELETE for this row. Without a
                                ' primary key, that delete throws and is only logged.
                                SQLDataAdaptor.FillSchema(DBDataSet, SchemaType.Source, m_TableNameComplete)
                                SQLDataAdaptor.Fill(DBDataSet, m_TableNameComplete)

                                Dim CommandBuilder As SqlCommandBuilder
                                ' Only the first returned row is used. An empty result throws
                                ' here; the exception is logged and rethrown by the inner catch,
                                ' and the outer catch then sends a False confirmation.
                                Dim ExecuteID = CInt(DBDataSet.Tables(0).Rows(0)("ExecuteID"))
                                Dim RunNumber = CInt(DBDataSet.Tables(0).Rows(0)("RunNumber"))
                                Dim FormulaName = CStr(DBDataSet.Tables(0).Rows(0)("FormulaName"))
                                Dim ProductCode = CStr(DBDataSet.Tables(0).Rows(0)("ProductCode"))
                                Dim BaseWeight = CDbl(DBDataSet.Tables(0).Rows(0)("BaseWeight"))
                                Dim BasePHR = CDbl(DBDataSet.Tables(0).Rows(0)("BasePHR"))
                                Dim CutLength = CDbl(DBDataSet.Tables(0).Rows(0)("CutLength"))
                                Dim Width = CDbl(DBDataSet.Tables(0).Rows(0)("Width"))
                                Dim RunLength = CDbl(DBDataSet.Tables(0).Rows(0)("RunLength"))
                                Dim ConveyorSpeed = CDbl(DBDataSet.Tables(0).Rows(0)("ConveyorSpeed"))
                                Dim MixerSpeed = CDbl(DBDataSet.Tables(0).Rows(0)("MixerSpeed"))
                                Dim AdjustedIndex = CDbl(DBDataSet.Tables(0).Rows(0)("AdjustedIndex"))
                                Dim PctMDI = CDbl(DBDataSet.Tables(0).Rows(0)("PctMDI"))

                                ' One command object is reused for every insert in this method,
                                ' with its CommandText and parameters swapped for each statement.
                                DeleteRecordCmd = New SqlCommand
                                DeleteRecordCmd.Connection = sqlConn.SQLCn
                                Dim UpdateString As String
                                Dim DateAndTime As Date
                                ' The timestamp follows the global TimeStampIsUTC setting, as
                                ' every alarm time in this class does.
                                If TimeStampIsUTC Then
                                    DateAndTime = Date.UtcNow
                                Else
                                    DateAndTime = Date.Now
                                End If
                                ' Numbers are formatted with the invariant culture, so decimals
                                ' always use a dot. For example, 12.5 is written as "12.5" even
                                ' under a culture that uses commas. The date is written as
                                ' MM/dd/yyyy HH:mm:ss, and the two text columns go in as
                                ' parameters.
                                UpdateString = "INSERT DownloadedMaster (DateAndTime, RunNumber, FormulaName, ProductCode, BaseWeight, BasePHR, CutLength, Width, RunLength, ConveyorSpeed, MixerSpeed, AdjustedIndex, PctMDI) VALUES ('" & DateAndTime.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', " & RunNumber.ToString(CultureInfo.InvariantCulture) & ", @FormulaName, @ProductCode, " & BaseWeight.ToString(CultureInfo.InvariantCulture) & ", " & BasePHR.ToString(CultureInfo.InvariantCulture) & ", " & CutLength.ToString(CultureInfo.InvariantCulture) & ", " & Width.ToString(CultureInfo.InvariantCulture) & ", " & RunLength.ToString(CultureInfo.InvariantCulture) & ", " & ConveyorSpeed.ToString(CultureInfo.InvariantCulture) & ", " & MixerSpeed.ToString(CultureInfo.InvariantCulture) & ", " & AdjustedIndex.ToString(CultureInfo.InvariantCulture) & ", " & PctMDI.ToString(CultureInfo.InvariantCulture) & ")"

                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload UpdateString 1:" & UpdateString)
                                DeleteRecordCmd.CommandText = UpdateString
                                DeleteRecordCmd.Parameters.AddWithValue("@FormulaName", FormulaName)
                                DeleteRecordCmd.Parameters.AddWithValue("@ProductCode", ProductCode)
                                DeleteRecordCmd.ExecuteNonQuery()

                                ' Format "0" writes the integer without group separators, so
                                ' ExecuteID 1234 becomes "1234".
                                DeleteCmdString = "SELECT * FROM ExecuteDetail WHERE ExecuteID = " & ExecuteID.ToString("0")
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload SelectString 2:" & DeleteCmdString)
                                Dim SQLDataAdaptorExecuteDetail As SqlDataAdapter = New SqlDataAdapter(DeleteCmdString, sqlConn.SQLCn)
                                Dim DBDataSetExecuteDetail As DataSet = New DataSet
                                SQLDataAdaptorExecuteDetail.FillSchema(DBDataSetExecuteDetail, SchemaType.Source, "ExecuteDetail")
                                SQLDataAdaptorExecuteDetail.Fill(DBDataSetExecuteDetail, "ExecuteDetail")

                                ' Each ExecuteDetail row for this ExecuteID becomes one
                                ' DownloadedDetail row, keyed by the master row's RunNumber. When
                                ' there are no detail rows, nothing is inserted.
                                If DBDataSetExecuteDetail.Tables(0).Rows.Count > 0 Then
                                    For N = 0 To DBDataSetExecuteDetail.Tables(0).Rows.Count - 1
                                        Dim StreamNumber = CInt(DBDataSetExecuteDetail.Tables(0).Rows(N)("StreamNumber"))
                                        Dim Location As String = CStr(DBDataSetExecuteDetail.Tables(0).Rows(N)("Location"))
                                        Dim PHR = CDbl(DBDataSetExecuteDetail.Tables(0).Rows(N)("PHR"))
                                        Dim CriticalFlowError = CDbl(DBDataSetExecuteDetail.Tables(0).Rows(N)("CriticalFlowError"))
                                        Dim NonCriticalFlowError = CDbl(DBDataSetExecuteDetail.Tables(0).Rows(N)("NonCriticalFlowError"))
                                        Dim Temperature = CDbl(DBDataSetExecuteDetail.Tables(0).Rows(N)("Temperature"))
                                        Dim CriticalTemperatureError = CDbl(DBDataSetExecuteDetail.Tables(0).Rows(N)("CriticalTemperatureError"))
                                        Dim NonCriticalTemperatureError = CDbl(DBDataSetExecuteDetail.Tables(0).Rows(N)("NonCriticalTemperatureError"))
                                        Dim TimeDelay = CDbl(DBDataSetExecuteDetail.Tables(0).Rows(N)("TimeDelay"))

                                        UpdateString = "INSERT DownloadedDetail (RunNumber, StreamNumber, Location, PHR, CriticalFlowError, NonCriticalFlowError, Temperature, CriticalTemperatureError, NonCriticalTemperatureError, TimeDelay) "
                                        UpdateString &= "VALUES (" & RunNumber.ToString & ", " & StreamNumber.ToString & ", @Location, " & PHR.ToString(CultureInfo.InvariantCulture) & ", " & CriticalFlowError.ToString(CultureInfo.InvariantCulture) & ", " & NonCriticalFlowError.ToString(CultureInfo.InvariantCulture) & ", " & Temperature.ToString(CultureInfo.InvariantCulture) & ", " & CriticalTemperatureError.ToString(CultureInfo.InvariantCulture) & ", " & NonCriticalTemperatureError.ToString(CultureInfo.InvariantCulture) & ", " & TimeDelay.ToString(CultureInfo.InvariantCulture) & ")"

                                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload Detail UpdateString 2:" & UpdateString)
                                        DeleteRecordCmd.CommandText = UpdateString
                                        ' Clearing is required because the command still carries
                                        ' @FormulaName and @ProductCode, or the previous row's
                                        ' @Location, from the last statement it ran.
                                        DeleteRecordCmd.Parameters.Clear()
                                        DeleteRecordCmd.Parameters.AddWithValue("@Location", Location)
                                        DeleteRecordCmd.ExecuteNonQuery()
                                    Next
                                End If

                                Try
                                    ' The builder attaches itself to the adapter and supplies the
                                    ' adapter's DELETE, derived from its SELECT and the schema
                                    ' loaded above.
                                    Dim ExecuteDetailCommandBuilder = New SqlCommandBuilder(SQLDataAdaptorExecuteDetail)
                                    ' Deletes one row per pass. Update sends the DELETE, and once
                                    ' the delete is accepted the row leaves the DataTable, so
                                    ' Rows.Count drops until it reaches zero. For example, 3
                                    ' detail rows give 3 Update calls and DBDeletes = 3. A failure
                                    ' stops the loop and is only logged, so the confirmation stays
                                    ' True.
                                    Do While DBDataSetExecuteDetail.Tables(0).Rows.Count > 0
                                        DBDataSetExecuteDetail.Tables("ExecuteDetail").Rows(0).Delete()
                                        SQLDataAdaptorExecuteDetail.Update(DBDataSetExecuteDetail, "ExecuteDetail")
                                        DBDeletes += 1
                                    Loop
                                Catch ex As Exception
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: SuccessDownload Error, could not delete ExecuteDetail record:" & ex.Message)
                                    If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " SuccessDownload Error, could not delete ExecuteDetail record:" & ex.Message)
                                End Try

                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload " & DBDeletes.ToString & " ExecuteDetail records deleted")

                                ' Fall plates are handled like the detail rows, except that only
                                ' the first row is copied.
                                DeleteCmdString = "SELECT * FROM ExecuteFallPlates WHERE ExecuteID = " & ExecuteID.ToString("0")
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload SelectString 3:" & DeleteCmdString)
                                Dim SQLDataAdaptorExecuteFallPlates As SqlDataAdapter = New SqlDataAdapter(DeleteCmdString, sqlConn.SQLCn)
                                Dim DBDataSetExecuteFallPlates As DataSet = New DataSet
                                SQLDataAdaptorExecuteFallPlates.FillSchema(DBDataSetExecuteFallPlates, SchemaType.Source, "ExecuteFallPlates")
                                SQLDataAdaptorExecuteFallPlates.Fill(DBDataSetExecuteFallPlates, "ExecuteFallPlates")

                                ' Only the first fall-plate row is inserted. Its seven setpoints
                                ' are written with the invariant culture, and with no row nothing
                                ' is inserted.
                                If DBDataSetExecuteFallPlates.Tables(0).Rows.Count > 0 Then
                                    Dim Setpoint01 = CDbl(DBDataSetExecuteFallPlates.Tables(0).Rows(0)("Setpoint01"))
                                    Dim Setpoint02 = CDbl(DBDataSetExecuteFallPlates.Tables(0).Rows(0)("Setpoint02"))
                                    Dim Setpoint03 = CDbl(DBDataSetExecuteFallPlates.Tables(0).Rows(0)("Setpoint03"))
                                    Dim Setpoint04 = CDbl(DBDataSetExecuteFallPlates.Tables(0).Rows(0)("Setpoint04"))
                                    Dim Setpoint05 = CDbl(DBDataSetExecuteFallPlates.Tables(0).Rows(0)("Setpoint05"))
                                    Dim Setpoint06 = CDbl(DBDataSetExecuteFallPlates.Tables(0).Rows(0)("Setpoint06"))
                                    Dim Setpoint07 = CDbl(DBDataSetExecuteFallPlates.Tables(0).Rows(0)("Setpoint07"))

                                    UpdateString = "INSERT DownloadedFallPlates (RunNumber, Setpoint01, Setpoint02, Setpoint03, Setpoint04, Setpoint05, Setpoint06, Setpoint07) "
                                    UpdateString &= "VALUES (" & RunNumber.ToString & ", " & Setpoint01.ToString(CultureInfo.InvariantCulture) & ", " & Setpoint02.ToString(CultureInfo.InvariantCulture) & ", " & Setpoint03.ToString(CultureInfo.InvariantCulture) & ", " & Setpoint04.ToString(CultureInfo.InvariantCulture) & ", " & Setpoint05.ToString(CultureInfo.InvariantCulture) & ", " & Setpoint06.ToString(CultureInfo.InvariantCulture) & ", " & Setpoint07.ToString(CultureInfo.InvariantCulture) & ")"

                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload FallPlates UpdateString 3:" & UpdateString)
                                    DeleteRecordCmd.CommandText = UpdateString
                                    DeleteRecordCmd.ExecuteNonQuery()
                                End If

                                ' DBDeletes is reset so that the log line below counts only
                                ' fall-plate deletions.
                                Try
                                    DBDeletes = 0
                                    Dim FallPlatesCommandBuilder = New SqlCommandBuilder(SQLDataAdaptorExecuteFallPlates)
                                    Do While DBDataSetExecuteFallPlates.Tables(0).Rows.Count > 0
                                        DBDataSetExecuteFallPlates.Tables("ExecuteFallPlates").Rows(0).Delete()
                                        SQLDataAdaptorExecuteFallPlates.Update(DBDataSetExecuteFallPlates, "ExecuteFallPlates")
                                        DBDeletes += 1
                                    Loop
                                Catch ex As Exception
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: SuccessDownload Error, could not delete ExecuteFallPlates record:" & ex.Message)
                                    If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " SuccessDownload Error, could not delete ExecuteFallPlates record:" & ex.Message)
                                End Try

                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload " & DBDeletes.ToString & " ExecuteFallPlates records deleted")

                                ' The master row is deleted last, after its detail and fall-plate
                                ' rows have been copied and removed. A failure here is only
                                ' logged.
                                Try
                                    DBDeletes = 0
                                    CommandBuilder = New SqlCommandBuilder(SQLDataAdaptor)
                                    DBDataSet.Tables(m_TableNameComplete).Rows(0).Delete()
                                    SQLDataAdaptor.Update(DBDataSet, m_TableNameComplete)
                                    DBDeletes += 1
                                Catch ex As Exception
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: SuccessDownload Error, could not delete ExecuteMaster record:" & ex.Message)
                                    If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " SuccessDownload Error, could not delete ExecuteMaster record:" & ex.Message)
                                End Try

                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload " & DBDeletes.ToString & " ExecuteMaster records deleted")

                                ' Leaves the inner Try after a full pass. Any unhandled error
                                ' earlier in the pass goes to the inner catch, which logs it and
                                ' rethrows, so the outer catch queues a False confirmation.
                                Exit Try
                            Catch ex As Exception
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: SuccessDownload Error:" & ex.Message)
                                If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " SuccessDownload Error:" & ex.Message)
                                Throw
                            End Try
                        Else
                            ' The connection string is set but no shared wrapper exists. The
                            ' method logs, queues the _Recipe_QueueDelete alarm with its flag True
                            ' and a False confirmation, and returns early so the success
                            ' confirmation below is not sent.
                            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: SuccessDownload, but could not delete Queued record: Database connection was not open")
                            If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " SuccessDownload, but could not delete Queued record: Database connection was not open")

                            If TimeStampIsUTC Then
                                DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.UtcNow, 0, False, False)
                            Else
                                DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.Now, 0, False, False)
                            End If
                            SyncLock OASAlarms.AlarmsToProcessQueue
                                OASAlarms.AlarmsToProcessQueue.Enqueue(DeleteAlarm)
                            End SyncLock

                            ' The SetConfirmation payload is {success, m_LastOpenIndex,
                            ' CInt(m_ConnectionState)}.
                            SyncLock m_DataToReturnQueue
                                m_DataToReturnQueue.Enqueue("SetConfirmation")
                                m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, CInt(m_ConnectionState)})
                            End SyncLock
                            NewDataAvialble = True
                            m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                            Return
                        End If
                    End If
                End If

                ' Recovery for latch 3 also queues the same _Recipe_QueueDelete alarm again, this
                ' time with its flag False.
                If m_SystemError03 = True Then
                    m_SystemError03 = False
                    LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Download Confirmation", 3, "Successful Download and record deleted", False, False, "")
                    If TimeStampIsUTC Then
                        DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", False, 0, Date.UtcNow, 0, False, False)
                    Else
                        DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", False, 0, Date.Now, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(DeleteAlarm)
                    End SyncLock
                End If

                ' The True confirmation is also sent when a delete step failed, because those
                ' failures were caught and only logged above.
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("SetConfirmation")
                    m_DataToReturnQueue.Enqueue(New Object() {True, m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
            Catch ex As Exception
                ' Errors from the copy steps, or a missing master row, land here. Latch 3 is set,
                ' the alarm is queued with True, and the confirmation is False.
                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload, but could not delete Queued record: " & ex.Message)
                m_SystemError03 = True
                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Download Confirmation", 3, "Successful Download, but could not delete Queued record: " & ex.Message, False, False, "", New StackFrame(0, True))
                If TimeStampIsUTC Then
                    DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.UtcNow, 0, False, False)
                Else
                    DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(DeleteAlarm)
                End SyncLock

                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("SetConfirmation")
                    m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
            End Try

            If m_SystemError04 = True Then
                m_SystemError04 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Download Confirmation", 4, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            m_SystemError04 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Download Confirmation", 4, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Runs the command text in argument 0 as a non-query on this recipe's connection, then queues
    ''' a SetConfirmation. MySQL uses this instance's own connection. SQL Server and Oracle use the
    ''' shared wrapper, and report False with an alarm when the wrapper is missing. For other
    ''' providers, or an empty connection string, nothing runs and the confirmation is True.
    ''' </summary>
    Private Sub DeleteRecord(ByVal ObjectValues() As Object)
        Try
            If ObjectValues Is Nothing Then Return
            If ObjectValues.GetLength(0) < 1 Then Return

            ' Any non-query text is accepted here. The name reflects its use for removing a queued
            ' record.
            Dim DeleteCmdString As String = ObjectValues(0)
            Dim DeleteRecordCmd As SqlCommand = Nothing
            Dim DeleteOracleRecordCmd As OracleCommand = Nothing
            Dim DeleteMySQLRecordCmd As mySQLCommand = Nothing
            Dim DeleteAlarm As ClassAlarmToProcess

            Try
                ' MySQL needs no wrapper lookup, but m_mySQLConn must already be open; otherwise
                ' ExecuteNonQuery throws into the catch below.
                If m_Provider = DBProviderTypes.mySQL Then
                    If DeleteMySQLRecordCmd Is Nothing Then DeleteMySQLRecordCmd = New mySQLCommand
                    DeleteMySQLRecordCmd.CommandTimeout = Me.m_CommandTimeout
                    DeleteMySQLRecordCmd.Connection = Me.m_mySQLConn
                    DeleteMySQLRecordCmd.CommandText = DeleteCmdString
                    DeleteMySQLRecordCmd.ExecuteNonQuery()


                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' SQL Server path: the wrapper is found by connection string, and this
                    ' instance's GUID is passed to it before use.
                    If Me.m_ConnectionString <> "" Then
                        If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                            Dim sqlConn As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                            sqlConn.SetDBConnNameState(m_InstanceGUID, False)
                            If DeleteRecordCmd Is Nothing Then DeleteRecordCmd = New SqlCommand
                            DeleteRecordCmd.CommandTimeout = Me.m_CommandTimeout
                            DeleteRecordCmd.Connection = sqlConn.SQLCn
                            DeleteRecordCmd.CommandText = DeleteCmdString
                            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "Delete Record: SelectString: " & DeleteCmdString)

                            DeleteRecordCmd.ExecuteNonQuery()

                            If m_SystemError05 = True Then
                                m_SystemError05 = False
                                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Delete Record", 5, "Successful Download and Queued record deleted", False, False, "")
                            End If
                        Else

                            ' Missing wrapper: latch 5 is set, the alarm is queued with True, a
                            ' False confirmation is queued, and the early return skips the success
                            ' message.
                            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: SuccessDownload, but could not delete Queued record: Database connection was not open")
                            m_SystemError05 = True
                            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Delete Record", 5, "Successful Download, but could not delete Queued record: Database connection was not open.", False, False, "", New StackFrame(0, True))

                            If TimeStampIsUTC Then
                                DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.UtcNow, 0, False, False)
                            Else
                                DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.Now, 0, False, False)
                            End If
                            SyncLock OASAlarms.AlarmsToProcessQueue
                                OASAlarms.AlarmsToProcessQueue.Enqueue(DeleteAlarm)
                            End SyncLock

                            SyncLock m_DataToReturnQueue
                                m_DataToReturnQueue.Enqueue("SetConfirmation")
                                m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, CInt(m_ConnectionState)})
                            End SyncLock
                            NewDataAvialble = True
                            m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                            Return

                        End If
                    End If
                ElseIf m_Provider = DBProviderTypes.Oracle Then
                    ' The Oracle path mirrors the SQL Server one, using latch 6 and the wrapper's
                    ' OracleCn.
                    If Me.m_ConnectionString <> "" Then
                        If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                            Dim sqlConn As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassOracleDatabaseConnection)
                            sqlConn.SetDBConnNameState(m_InstanceGUID, False)
                            If DeleteOracleRecordCmd Is Nothing Then DeleteOracleRecordCmd = New OracleCommand
                            DeleteOracleRecordCmd.CommandTimeout = Me.m_CommandTimeout
                            DeleteOracleRecordCmd.Connection = sqlConn.OracleCn
                            DeleteOracleRecordCmd.CommandText = DeleteCmdString
                            DeleteOracleRecordCmd.ExecuteNonQuery()

                            If m_SystemError06 = True Then
                                m_SystemError06 = False
                                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Delete Record", 6, "Successful Download and Queued record deleted.", False, False, "")
                            End If
                        Else

                            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: SuccessDownload, but could not delete Queued record: Database connection was not open")
                            m_SystemError06 = True
                            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Delete Record", 6, "Successful Download, but could not delete Queued record: Database connection was not open.", False, False, "", New StackFrame(0, True))

                            If TimeStampIsUTC Then
                                DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.UtcNow, 0, False, False)
                            Else
                                DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.Now, 0, False, False)
                            End If
                            SyncLock OASAlarms.AlarmsToProcessQueue
                                OASAlarms.AlarmsToProcessQueue.Enqueue(DeleteAlarm)
                            End SyncLock

                            SyncLock m_DataToReturnQueue
                                m_DataToReturnQueue.Enqueue("SetConfirmation")
                                m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, CInt(m_ConnectionState)})
                            End SyncLock
                            NewDataAvialble = True
                            m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                            Return

                        End If
                    End If
                End If
                ' Reached after any provider branch that did not return early. The alarm is queued
                ' with its flag False and the confirmation carries True.
                If TimeStampIsUTC Then
                    DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", False, 0, Date.UtcNow, 0, False, False)
                Else
                    DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", False, 0, Date.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(DeleteAlarm)
                End SyncLock

                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("SetConfirmation")
                    m_DataToReturnQueue.Enqueue(New Object() {True, m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True

                If m_SystemError07 = True Then
                    m_SystemError07 = False
                    LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Delete Record", 7, "Successful Download and Queued record deleted.", False, False, "")
                End If

            Catch ex As Exception
                ' Execution errors from any provider land here: latch 7 is set, the alarm is
                ' queued with True, and a False confirmation is queued.
                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: SuccessDownload, but could not delete Queued record: " & ex.Message)
                m_SystemError07 = True
                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Delete Record", 7, "Successful Download, but could not delete Queued record: Database connection was not open.", False, False, "", New StackFrame(0, True))
                If TimeStampIsUTC Then
                    DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.UtcNow, 0, False, False)
                Else
                    DeleteAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_QueueDelete", "System", "System", 0, m_Name & " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, Date.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(DeleteAlarm)
                End SyncLock

                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("SetConfirmation")
                    m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
            End Try

            If m_SystemError08 = True Then
                m_SystemError08 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Delete Record", 8, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            m_SystemError08 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Delete Record", 8, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Validates an open request, builds a provider connection string, and then either reports the
    ''' current state unchanged or starts a new open. On a fresh open, the caller first receives a
    ''' Pending ConnectionState, then Open or ErrorOpeningDB from SQLOpenComplete, OpenComplete or
    ''' OpenCompleteError. SQL Server and Oracle opens finish before this method returns, while a
    ''' MySQL open finishes later on a task.
    ''' </summary>
    Private Sub OpenConnection(ByVal ObjectValues() As Object)
        Try

            If ObjectValues Is Nothing Then Return
            ' Argument layout by index: 0 name, 1 connection string, 2 provider, 3 server, 4
            ' database, 5 table, 6 field names, 7 field types, 8 user, 9 password, 10 keep open,
            ' 11 request index, 15 port, 16 stored procedure, 21 text lengths, 22 and 23 TNS
            ' settings, 29 skip nulls, 34 integrated security, 35 trust certificate, 36 connect
            ' timeout, 37 command timeout. Indices not listed are not read.
            If ObjectValues.GetLength(0) < 10 Then Return
            Dim RecipeName As String = ObjectValues(0)
            Dim ConnectionString As String = ObjectValues(1)
            Dim Provider As DBProviderTypes = CType(ObjectValues(2), Integer)
            Dim ServerName As String = ObjectValues(3)
            Dim DatabaseName As String = ObjectValues(4)
            Dim TableName As String = ObjectValues(5)
            Dim FieldNames As String() = ObjectValues(6)
            Dim FieldDBTypes As ClassOASProperties.DataTypeDBTypes() = ObjectValues(7)
            Dim UserName As String = ObjectValues(8)
            Dim Password As String = ObjectValues(9)
            ' These members are written before the Pending check below, so they change even when
            ' the request is then answered without an open. The affected members are keep-open,
            ' request index, stored-procedure mode, skip-nulls and command timeout.
            m_KeepDBConnectionOpen = ObjectValues(10)
            m_OpenIndex = ObjectValues(11)
            Dim ServerPort As Integer = ObjectValues(15)
            m_UseStoredProcedure = ObjectValues(16)
            Dim FieldTextLengths As Integer() = ObjectValues(21)
            Dim OracleUseTNSNamesFile As Boolean = ObjectValues(22)
            Dim OracleTNSNamesFolder As String = ObjectValues(23)
            m_SkipNullDBValues = ObjectValues(29)

            Dim OASecurity As Boolean = ObjectValues(34)
            Dim ServerSSL_TrustServerCertificate As Boolean = ObjectValues(35)
            Dim ServerConnectionTimeout As Integer = ObjectValues(36)
            m_CommandTimeout = ObjectValues(37)

            ' The name is adopted before any other check, so a later ReadValues carrying this name
            ' passes its name test.
            m_Name = RecipeName
            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenConnection: Starting")

            ' An open is already in flight. The method reports the state with this request's index
            ' and starts nothing new, so overlapping requests share a single open attempt.
            If m_ConnectionState = ConnectionStateTypes.Pending Then
                m_LastOpenIndex = m_OpenIndex
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("ConnectionState")
                    m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                Return
            End If

            ' SQL Server ignores argument 1 and builds its own string from the server, port,
            ' database and credentials.
            If Provider = DBProviderTypes.SQLServer Or Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                Dim SqlStrBuilder As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder
                SqlStrBuilder.DataSource = ServerName
                ' Port 0 or 1433 keeps the bare server name, and any other port is appended after
                ' a comma. For example, server "db1" with port 1500 gives DataSource "db1,1500".
                Select Case ServerPort
                    Case 0, 1433
                        SqlStrBuilder.DataSource = ServerName
                    Case Else
                        SqlStrBuilder.DataSource = ServerName & "," & ServerPort.ToString
                End Select

                SqlStrBuilder.InitialCatalog = DatabaseName
                ' OASecurity selects integrated Windows authentication. In that case the user name
                ' and password are not placed in the string.
                If OASecurity Then
                    SqlStrBuilder.IntegratedSecurity = True
                Else
                    SqlStrBuilder.IntegratedSecurity = False
                    SqlStrBuilder.UserID = UserName
                    SqlStrBuilder.Password = Password
                End If
                ' Encryption is always mandatory. TrustServerCertificate is set only when
                ' DbTrustStore returns no certificate path for this server and argument 35 asks
                ' for it. When a path is returned, it is appended to the built string as
                ' ServerCertificate.
                SqlStrBuilder.Encrypt = SqlConnectionEncryptOption.Mandatory
                Dim Cert = DbTrustStore.TrustedCertPath(ServerName)
                If Cert = "" Then
                    If ServerSSL_TrustServerCertificate Then
                        SqlStrBuilder.TrustServerCertificate = True
                    End If
                End If
                SqlStrBuilder.ConnectTimeout = ServerConnectionTimeout
                ConnectionString = SqlStrBuilder.ConnectionString
                If Cert <> "" Then ConnectionString &= ";ServerCertificate=" & Cert
            End If

            ' Oracle picks one of three connection-string forms based on the database field.
            If Provider = DBProviderTypes.Oracle Then
                ' A database value that already looks like a descriptor or connection string is
                ' used verbatim as the whole connection string, without the user name or password
                ' being added. This applies when it contains SERVICE_NAME, PORT=, ADDRESS_LIST,
                ' PROTOCOL=, DESCRIPTION or DATA SOURCE=, in any case.
                If DatabaseName.ToUpper.Contains("(SERVICE_NAME") Or DatabaseName.ToUpper.Contains("PORT=") Or DatabaseName.ToUpper.Contains("ADDRESS_LIST") Or DatabaseName.ToUpper.Contains("PROTOCOL=") Or DatabaseName.ToUpper.Contains("(DESCRIPTION") Or DatabaseName.ToUpper.Contains("DATA SOURCE=") Then
                    ConnectionString = DatabaseName
                ElseIf DatabaseName.ToUpper.Contains(":") Then
                    Dim OracleStrBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder
                    OracleStrBuilder.DataSource = DatabaseName
                    OracleStrBuilder.UserID = UserName
                    OracleStrBuilder.Password = Password
                    OracleStrBuilder.ConnectionTimeout = 120
                    ConnectionString = OracleStrBuilder.ConnectionString
                Else
                    ' Otherwise, ClassOracleDatabaseConnection_45.OracleDataSource assembles the
                    ' DataSource from server, port and database name. An empty server becomes
                    ' localhost, and the "//" prefix argument is dropped for localhost or for a
                    ' server that already starts with "//".
                    Dim LocalHostSla As String = "//"
                    If ServerName = "" Then
                        ServerName = "localhost"
                    End If
                    If ServerName.ToLower = "localhost" Or ServerName.StartsWith("//") Then
                        LocalHostSla = ""
                    End If
                    'Data Source=//localhost:1521/service;User Id=user;Password=pass;
                    Dim OracleStrBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder
                    OracleStrBuilder.DataSource = ClassOracleDatabaseConnection_45.OracleDataSource(LocalHostSla, ServerName, ServerPort, DatabaseName)
                    ' Credentials that are Nothing become empty strings before they reach the
                    ' builder.
                    OracleStrBuilder.UserID = If(UserName, "")
                    OracleStrBuilder.Password = If(Password, "")
                    ConnectionString = OracleStrBuilder.ConnectionString
                End If
            End If

            ' Already Open with an identical connection string, credentials, provider, server,
            ' database, TNS settings and table. If the field list also matches, the method just
            ' reports Open and skips reconnecting. Credentials are compared with the snapshot
            ' taken at the last completed open.
            If m_ConnectionState = ConnectionStateTypes.Open And ConnectionString = m_OpenConnectionString And UserName = m_OpenUserName And Password = m_OpenPassword And m_Provider = Provider And m_ServerName = ServerName And m_DatabaseName = DatabaseName And m_OracleUseTNSNamesFile = OracleUseTNSNamesFile And m_OracleTNSNamesFolder = OracleTNSNamesFolder And m_TableName = TableName Then
                Dim FieldNameChanged As Boolean = False

                'Verify the fields did not change
                Dim I As Integer = 0
                ' Stored-procedure mode skips this comparison and continues to the settings
                ' update, which has its own early exit while Open.
                If m_UseStoredProcedure = False Then
                    ' Arrays of different lengths count as changed. Equal lengths are compared
                    ' index by index on name, type and text length, so a reordering also counts as
                    ' a change.
                    If FieldNames.GetLength(0) = m_FieldNames.GetLength(0) Then
                        I = 0
                        For I = 0 To m_FieldNames.GetLength(0) - 1
                            If m_FieldNames(I) <> FieldNames(I) Or m_FieldDataType(I) <> FieldDBTypes(I) Or m_FieldTextLength(I) <> FieldTextLengths(I) Then
                                FieldNameChanged = True
                                Exit For
                            End If
                        Next
                    Else
                        FieldNameChanged = True
                    End If

                    ' Unchanged: the method echoes the request index with the current state and
                    ' leaves the connection as it is.
                    If FieldNameChanged = False Then
                        m_LastOpenIndex = m_OpenIndex
                        SyncLock m_DataToReturnQueue
                            m_DataToReturnQueue.Enqueue("ConnectionState")
                            m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                        End SyncLock

                        NewDataAvialble = True
                        m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True

                        Exit Sub
                    End If
                End If
            End If

            ' From here on, the new settings replace the stored ones, even if the open below
            ' fails.
            m_ConnectionString = ConnectionString
            m_Provider = Provider
            m_ServerName = ServerName
            m_DatabaseName = DatabaseName
            ' Copies the provider into the value passed to CleanDBFieldName. A provider not listed
            ' keeps the SQLServer default.
            Dim MyProvider As DBProviderTypes = DBProviderTypes.SQLServer
            Select Case m_Provider
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    MyProvider = DBProviderTypes.SQLServerDesktop_MDSE
                Case DBProviderTypes.SQLServer
                    MyProvider = DBProviderTypes.SQLServer
                Case DBProviderTypes.MSAccess
                    MyProvider = DBProviderTypes.MSAccess
                Case DBProviderTypes.Oracle
                    MyProvider = DBProviderTypes.Oracle
                Case DBProviderTypes.ODBC
                    MyProvider = DBProviderTypes.ODBC
                Case DBProviderTypes.mySQL
                    MyProvider = DBProviderTypes.mySQL
                Case DBProviderTypes.MongoDB
                    MyProvider = DBProviderTypes.MongoDB
                Case DBProviderTypes.Cassandra
                    MyProvider = DBProviderTypes.Cassandra
                Case DBProviderTypes.PostgreSQL
                    MyProvider = DBProviderTypes.PostgreSQL
                Case DBProviderTypes.MariaDB
                    MyProvider = DBProviderTypes.MariaDB
                Case DBProviderTypes.SQLite
                    MyProvider = DBProviderTypes.SQLite
                Case DBProviderTypes.InfluxDB
                    MyProvider = DBProviderTypes.InfluxDB
                Case DBProviderTypes.Redshift
                    MyProvider = DBProviderTypes.Redshift
                Case DBProviderTypes.Firebase
                    MyProvider = DBProviderTypes.Firebase
            End Select

            m_DatabaseNameClean = OASDataLog.CleanDBFieldName(m_DatabaseName, True, MyProvider, True, False, CleanDBFieldTypes.CleanWithoutWrap)
            m_DatabaseNameComplete = OASDataLog.CleanDBFieldName(m_DatabaseName, True, MyProvider, True, False, CleanDBFieldTypes.Complete)

            m_OracleUseTNSNamesFile = OracleUseTNSNamesFile
            m_OracleTNSNamesFolder = OracleTNSNamesFolder

            m_TableName = TableName
            m_TableNameClean = OASDataLog.CleanDBFieldName(m_TableName, True, MyProvider, True, False, CleanDBFieldTypes.CleanWithoutWrap)
            m_TableCleanSchema = "dbo"
            m_TableCleanShortName = m_TableNameClean
            ' SQL Server names are split at the first dot after position 0. For example, a cleaned
            ' name "sales.Orders" gives schema "sales" and short name "Orders". A leading dot, or
            ' no dot at all, keeps "dbo" and the whole name.
            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                If m_TableNameClean.Contains(".") Then
                    Dim DotLocation As Integer = m_TableNameClean.IndexOf(".")
                    If DotLocation > 0 Then
                        m_TableCleanSchema = m_TableNameClean.Remove(DotLocation)
                        m_TableCleanShortName = m_TableNameClean.Remove(0, DotLocation + 1)
                    End If
                End If
            End If

            ' Oracle keeps the table name exactly as given. Other providers use the
            ' CleanDBFieldName Complete form.
            If MyProvider = DBProviderTypes.Oracle Then
                m_TableNameComplete = m_TableName
            Else
                m_TableNameComplete = OASDataLog.CleanDBFieldName(m_TableName, True, MyProvider, True, False, CleanDBFieldTypes.Complete)
            End If
            m_TableNameCompleteFinal = m_TableNameComplete
            ' For SQL Server every dot becomes "].[", so a Complete form such as "[sales.Orders]"
            ' turns into "[sales].[Orders]".
            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                m_TableNameComplete = m_TableNameComplete.Replace(".", "].[")
                m_TableNameCompleteFinal = m_TableNameComplete
            End If

            ' These arrays are what ReadValues reads and what the next unchanged-settings check
            ' compares against.
            m_FieldNames = FieldNames
            m_FieldDataType = FieldDBTypes
            m_FieldTextLength = FieldTextLengths
            ' m_FieldNames must not be Nothing at this point, because its length sizes every
            ' returned row.
            m_NumberOfFields = m_FieldNames.GetLength(0)
            m_UserName = UserName
            m_Password = Password

            ' Stored-procedure mode while already Open: keep the current connection, report Open
            ' with this request's index and stop. This happens even if the connection settings
            ' just stored differ from the ones in use.
            If m_UseStoredProcedure And m_ConnectionState = ConnectionStateTypes.Open Then
                m_LastOpenIndex = m_OpenIndex
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("ConnectionState")
                    m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                Exit Sub
            End If

            ' Pending is reported before any connection work, so the caller sees the attempt start
            ' even when the open then fails.
            m_ConnectionState = ConnectionStateTypes.Pending
            m_LastOpenIndex = m_OpenIndex
            SyncLock m_DataToReturnQueue
                m_DataToReturnQueue.Enqueue("ConnectionState")
                m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
            End SyncLock
            NewDataAvialble = True
            m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True

            ' Any previous MySQL connection is closed before a new one is made. Errors from
            ' closing it are ignored.
            If m_mySQLConn IsNot Nothing Then
                Try
                    m_mySQLConn.Close()
                Catch ex As Exception
                End Try
            End If

            Try
                ' A shared wrapper whose State is not Open is closed and dropped from the
                ' hashtable here, so the block below creates a fresh wrapper instead of reusing a
                ' stale one. Errors during this cleanup are ignored.
                If m_ConnectionString <> "" Then
                    If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                        If m_Provider = DBProviderTypes.Oracle Then
                            Dim dbOracleConn As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassOracleDatabaseConnection)
                            If dbOracleConn.State <> ConnectionStates.Open Then
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenConnection:  Closing Database Connection")
                                dbOracleConn.OracleCn.Close()
                                m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.Remove(m_ConnectionString)
                            End If
                        End If

                        If m_Provider = DBProviderTypes.SQLServer Or Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim dbSQLConn As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                            If dbSQLConn.State <> ConnectionStates.Open Then
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenConnection:  Closing Database Connection")
                                dbSQLConn.SQLCn.Close()
                                m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.Remove(m_ConnectionString)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Credentials are masked before logging. The password is replaced in its quote-doubled
            ' form first and then as written, so o'k is hidden whether it appears as o''k or o'k.
            ' The user name is replaced wherever it occurs.
            If m_LogRecipes Then
                Dim LogConnString = ConnectionString
                If m_Password <> "" Then
                    LogConnString = LogConnString.Replace(m_Password.Replace("'", "''"), "*******").Replace(m_Password, "*******")
                End If
                If m_UserName <> "" Then
                    If LogConnString.Contains(m_UserName) Then LogConnString = LogConnString.Replace(m_UserName, "*******")
                End If
                LogCustom("Recipe-" & m_Name, "OpenConnection: Connection String: " & LogConnString)
            End If

            If m_LogRecipes Then
                If m_DatabaseName = "" Then
                    LogCustom("Recipe-" & m_Name, "**** OpenConnection: SettingValues: " & vbCrLf & "DBName is blank")
                Else
                    LogCustom("Recipe-" & m_Name, "OpenConnection: SettingValues: " & vbCrLf & "DBName: " & m_DatabaseName)
                End If
            End If

            ' A new MySqlConnection is created on every full open, since the old one was closed
            ' above.
            If m_Provider = DBProviderTypes.mySQL Then
                m_mySQLConn = New MySqlConnection
                m_mySQLConn.ConnectionString = ConnectionString

            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                Dim dbSQLConn As ClassSQLDatabaseConnection
                ' Reuses the wrapper for this connection string if one exists, otherwise creates
                ' it and registers it. Its ConnectionString is set only while it is not Open,
                ' because an open ADO.NET connection rejects a new connection string and other
                ' instances may be using it.
                If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                    dbSQLConn = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                Else
                    dbSQLConn = New ClassSQLDatabaseConnection
                    m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.Add(m_ConnectionString, dbSQLConn)
                End If
                dbSQLConn.SetDBConnNameState(m_InstanceGUID, False)
                If dbSQLConn.State <> ConnectionStates.Open Then dbSQLConn.SQLCn.ConnectionString = ConnectionString

            ElseIf m_Provider = DBProviderTypes.Oracle Then
                Dim dbOracleConn As ClassOracleDatabaseConnection
                If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                    dbOracleConn = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassOracleDatabaseConnection)
                Else
                    dbOracleConn = New ClassOracleDatabaseConnection
                    m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.Add(m_ConnectionString, dbOracleConn)
                End If
                dbOracleConn.SetDBConnNameState(m_InstanceGUID, False)
                ' TnsAdmin is set only when argument 22 asked for a TNS names file.
                If m_OracleUseTNSNamesFile Then dbOracleConn.OracleCn.TnsAdmin = m_OracleTNSNamesFolder
                If dbOracleConn.State <> ConnectionStates.Open Then dbOracleConn.OracleCn.ConnectionString = ConnectionString
            End If

            Try
                ' MySQL opens on a background task, so this call returns while the state is still
                ' Pending. The continuation runs OpenComplete on success. On a fault it runs
                ' OpenCompleteError with the inner exception's message, and for any other outcome
                ' it passes "Unknown Exception".
                If m_Provider = DBProviderTypes.mySQL Then
                    Dim objTask As New Threading.Tasks.Task(Sub() m_mySQLConn.Open())
                    objTask.ContinueWith(Sub(t As Threading.Tasks.Task)
                                             If t.Status = Threading.Tasks.TaskStatus.RanToCompletion Then
                                                 OpenComplete()
                                             Else
                                                 Dim ErrMsg As String
                                                 If t.Status = Threading.Tasks.TaskStatus.Faulted Then
                                                     ErrMsg = t.Exception.InnerException.Message
                                                 Else
                                                     ErrMsg = "Unknown Exception"
                                                 End If
                                                 OpenCompleteError(ErrMsg)
                                             End If
                                         End Sub)
                    objTask.Start()

                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' SQL Server opens synchronously on the caller's thread. The shared connection
                    ' is opened only if its wrapper is not already Open, the wrapper is marked
                    ' Open for this instance's GUID, and SQLOpenComplete then turns Pending into
                    ' Open.
                    If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                        Dim dbSQLConn = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)

                        If dbSQLConn.State <> ConnectionStates.Open Then dbSQLConn.SQLCn.Open()
                        dbSQLConn.SetState(ConnectionStates.Open, m_InstanceGUID)
                        SQLOpenComplete()
                        If m_SystemError09 = True Then
                            m_SystemError09 = False
                            LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Open Connection", 9, "Database open complete", False, False, "")
                        End If
                    Else
                        ' No wrapper exists under the connection string, so ErrorOpeningDB is
                        ' reported under latch 9.
                        m_SystemError09 = True
                        LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Open Connection", 9, "Error Opening Database: Recipe Group: " & m_Name & " ServerName: " & ServerName & " m_Database: " & DatabaseName & " TableName: " & TableName, False, False, "", New StackFrame(0, True))
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenConnection:  SQL Connection Did Not Exist to Open")
                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                        m_LastOpenIndex = m_OpenIndex
                        SyncLock m_DataToReturnQueue
                            m_DataToReturnQueue.Enqueue("ConnectionState")
                            m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                        End SyncLock
                        NewDataAvialble = True
                        m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                    End If

                ElseIf m_Provider = DBProviderTypes.Oracle Then
                    ' Oracle follows the same synchronous path as SQL Server, under latch 10.
                    If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                        Dim dbOracleConn As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassOracleDatabaseConnection)

                        If dbOracleConn.State <> ConnectionStates.Open Then dbOracleConn.OracleCn.Open()
                        dbOracleConn.SetState(ConnectionStates.Open, m_InstanceGUID)
                        SQLOpenComplete()
                        If m_SystemError10 = True Then
                            m_SystemError10 = False
                            LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Open Connection", 10, "Database open complete", False, False, "")
                        End If
                    Else
                        m_SystemError10 = True
                        LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Open Connection", 10, "Error Opening Database: Recipe Group: " & m_Name & " ServerName: " & ServerName & " m_Database: " & DatabaseName & " TableName: " & TableName, False, False, "", New StackFrame(0, True))
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenConnection:  SQL Connection Did Not Exist to Open")
                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                        m_LastOpenIndex = m_OpenIndex
                        SyncLock m_DataToReturnQueue
                            m_DataToReturnQueue.Enqueue("ConnectionState")
                            m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                        End SyncLock
                        NewDataAvialble = True
                        m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                    End If
                End If

                If m_SystemError11 = True Then
                    m_SystemError11 = False
                    LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Open Connection", 11, "OK", False, False, "")
                End If

            Catch ex As Exception
                ' Failures thrown by a synchronous Open, such as login or network errors, end up
                ' here. ErrorOpeningDB is reported with this request's index, and the MySQL
                ' connection, if any, is closed.
                m_SystemError11 = True
                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Open Connection", 11, "ServerName: " & ServerName & " m_Database: " & DatabaseName & " TableName: " & TableName & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenConnection:  Exception: " & ex.Message)
                m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                m_LastOpenIndex = m_OpenIndex
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("ConnectionState")
                    m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True

                If m_mySQLConn IsNot Nothing Then
                    Try
                        m_mySQLConn.Close()
                    Catch ex3 As Exception
                    End Try
                End If

                m_LastOpenIndex = m_OpenIndex
            End Try

            If m_SystemError12 = True Then
                m_SystemError12 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Open Connection", 12, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' Last-resort handler for errors outside the guarded open attempt, such as a missing
            ' or wrongly typed argument. It logs latch 12 but queues no state message, so the
            ' caller keeps the last state it was sent.
            m_SystemError12 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Open Connection", 12, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_LastOpenIndex = m_OpenIndex
        End Try

    End Sub

    ''' <summary>
    ''' Releases this instance's hold on its connection and then reports Closed. The MySQL
    ''' connection is closed outright. A shared SQL Server or Oracle wrapper loses this instance's
    ''' GUID, and is closed and removed from the hashtable only when no GUID remains in its
    ''' DBConnNames. ReadValues also calls this method on failures, and on empty results when the
    ''' connection is not kept open.
    ''' </summary>
    Friend Sub CloseConnection()
        Try
            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "CloseConnection")
            If m_mySQLConn IsNot Nothing Then
                Try
                    m_mySQLConn.Close()
                Catch
                End Try
            End If
            If m_ConnectionString <> "" Then
                If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                    Dim dbSQLConn As ClassSQLDatabaseConnection
                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        dbSQLConn = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                        ' Only an Open wrapper is touched. A wrapper in any other state stays in
                        ' the hashtable until OpenConnection discards it.
                        If dbSQLConn.State = ConnectionStates.Open Then
                            If dbSQLConn.DBConnNames.ContainsKey(m_InstanceGUID) Then dbSQLConn.DBConnNames.Remove(m_InstanceGUID)
                            ' Release by name: if DBConnNames holds the GUIDs of two recipes, the
                            ' first close only removes its own GUID and the connection stays open
                            ' for the other recipe.
                            If dbSQLConn.DBConnNames.Count < 1 Then
                                Try
                                    dbSQLConn.SQLCn.Close()
                                Catch ex As Exception
                                End Try
                                Try
                                    m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.Remove(m_ConnectionString)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If

                    ' Oracle wrappers follow the same release-by-name rule as SQL Server.
                    If m_Provider = DBProviderTypes.Oracle Then
                        Dim dbOracleConn As ClassOracleDatabaseConnection
                        dbOracleConn = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassOracleDatabaseConnection)
                        If dbOracleConn.State = ConnectionStates.Open Then
                            If dbOracleConn.DBConnNames.ContainsKey(m_InstanceGUID) Then dbOracleConn.DBConnNames.Remove(m_InstanceGUID)
                            If dbOracleConn.DBConnNames.Count < 1 Then
                                Try
                                    dbOracleConn.OracleCn.Close()
                                Catch ex As Exception
                                End Try
                                Try
                                    m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.Remove(m_ConnectionString)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                End If
            End If

            ' State and message are set even when no connection existed, so repeated calls each
            ' report Closed with the last request index.
            m_ConnectionState = ConnectionStateTypes.Closed
            SyncLock m_DataToReturnQueue
                m_DataToReturnQueue.Enqueue("ConnectionState")
                m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
            End SyncLock
            NewDataAvialble = True
            m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
            m_LastCompleteState = ConnectionStateTypes.Closed
            ' The _RecipeConn alarm is queued with its flag False on close. This is the same alarm
            ' name that the open paths queue with True on failure.
            Dim OpenAlarm As ClassAlarmToProcess
            If TimeStampIsUTC Then
                OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe Failure, cannot open database " & m_DatabaseName & " and table " & m_TableName, False, 0, Date.UtcNow, 0, False, False)
            Else
                OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe Failure, cannot open database " & m_DatabaseName & " and table " & m_TableName, False, 0, Date.Now, 0, False, False)
            End If
            SyncLock OASAlarms.AlarmsToProcessQueue
                OASAlarms.AlarmsToProcessQueue.Enqueue(OpenAlarm)
            End SyncLock

            If m_SystemError13 = True Then
                m_SystemError13 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Close Connection", 13, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            m_SystemError13 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Close Connection", 13, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "CloseConnection: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Finishes a synchronous SQL Server or Oracle open. It acts only while the state is still
    ''' Pending, so a close or error that arrived first is not overwritten.
    ''' </summary>
    Private Sub SQLOpenComplete()
        Try
            Try
                If m_ConnectionState = ConnectionStateTypes.Pending Then
                    m_ConnectionState = ConnectionStateTypes.Open
                    SyncLock m_DataToReturnQueue
                        m_DataToReturnQueue.Enqueue("ConnectionState")
                        m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                    m_LastCompleteState = ConnectionStateTypes.Open
                    Dim OpenAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe, opened database " & m_DatabaseName & " and table " & m_TableName, False, 0, Date.UtcNow, 0, False, False)
                    Else
                        OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe, opened database " & m_DatabaseName & " and table " & m_TableName, False, 0, Date.Now, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(OpenAlarm)
                    End SyncLock
                    ' This snapshot is what lets a repeated OpenConnection with the same settings
                    ' skip reconnecting. It is written only here and in OpenComplete.
                    m_OpenConnectionString = m_ConnectionString
                    m_OpenUserName = m_UserName
                    m_OpenPassword = m_Password
                End If
            Catch ex As Exception
                ' An error while reporting success turns the state into ErrorOpeningDB and queues
                ' the _RecipeConn alarm with True.
                m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("ConnectionState")
                    m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True

                Dim OpenAlarm As ClassAlarmToProcess
                If TimeStampIsUTC Then
                    OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe Failure, cannot open database " & m_DatabaseName & " and table " & m_TableName, True, 0, Date.UtcNow, 0, False, False)
                Else
                    OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe Failure, cannot open database " & m_DatabaseName & " and table " & m_TableName, True, 0, Date.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(OpenAlarm)
                End SyncLock
            End Try
            If m_SystemError14 = True Then
                m_SystemError14 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Open Complete", 14, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            m_SystemError14 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Open Complete", 14, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Continuation for a successful MySQL open; it runs on the task's thread rather than on the
    ''' thread that called SetData. It sets the session timeouts first. If those commands fail,
    ''' OpenCompleteError reports ErrorOpeningDB even though the connection opened. Otherwise it
    ''' performs the same Pending-to-Open step and snapshot as SQLOpenComplete.
    ''' </summary>
    Private Sub OpenComplete()
        Try
            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenComplete")
            Try
                ' Only the MySQL path has session settings, and this method is reached only from
                ' the MySQL open task.
                If m_Provider = DBProviderTypes.mySQL Then
                    Dim m_CmdSet As New mySQLCommand
                    m_CmdSet.CommandTimeout = Me.m_CommandTimeout
                    m_CmdSet.Connection = m_mySQLConn
                    m_CmdSet.CommandType = CommandType.Text
                    ' Sets session wait_timeout and interactive_timeout to the same value for this
                    ' connection only, using this instance's command timeout for each statement.
                    m_CmdSet.CommandText = "SET session wait_timeout=31536000;"
                    m_CmdSet.ExecuteNonQuery()
                    m_CmdSet.CommandText = "SET session interactive_timeout=31536000;"
                    m_CmdSet.ExecuteNonQuery()
                End If
                ' The Pending check keeps a close that ran while the task was still opening from
                ' being overwritten with Open.
                If m_ConnectionState = ConnectionStateTypes.Pending Then
                    m_ConnectionState = ConnectionStateTypes.Open
                    SyncLock m_DataToReturnQueue
                        m_DataToReturnQueue.Enqueue("ConnectionState")
                        m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                    m_LastCompleteState = ConnectionStateTypes.Open
                    Dim OpenAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe, opened database " & m_DatabaseName & " and table " & m_TableName, False, 0, Date.UtcNow, 0, False, False)
                    Else
                        OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe, opened database " & m_DatabaseName & " and table " & m_TableName, False, 0, Date.Now, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(OpenAlarm)
                    End SyncLock
                    m_OpenConnectionString = m_ConnectionString
                    m_OpenUserName = m_UserName
                    m_OpenPassword = m_Password
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenComplete: Finished")
                End If
                ' Latch 16 is shared with OpenCompleteError, which sets it. This clears it after
                ' the next successful MySQL open.
                If m_SystemError16 = True Then
                    m_SystemError16 = False
                    LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Open Complete", 16, "OK", False, False, "")
                End If
            Catch ex As Exception
                OpenCompleteError(ex.Message)
            End Try
            If m_SystemError15 = True Then
                m_SystemError15 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Open Complete", 15, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("Recipe: OpenComplete: Main Exception: " & ex.Message)
            m_SystemError15 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Open Complete", 15, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Reports a failed MySQL open or a failed post-open setup: state ErrorOpeningDB, latch 16, a
    ''' ConnectionState message with the last request index, and the _RecipeConn alarm with True. It
    ''' has no Try, so an exception raised here propagates to its caller.
    ''' </summary>
    Private Sub OpenCompleteError(ByVal ErrorMessage As String)
        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "OpenComplete: Exception: " & ErrorMessage)
        m_SystemError16 = True
        LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Open Complete", 16, "Error Exception: " & ErrorMessage, False, False, "", New StackFrame(0, True))
        SyncLock m_DataToReturnQueue
            m_DataToReturnQueue.Enqueue("ConnectionState")
            m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, CInt(m_ConnectionState)})
        End SyncLock
        NewDataAvialble = True
        m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
        Dim OpenAlarm As ClassAlarmToProcess
        If TimeStampIsUTC Then
            OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe Failure, cannot open database " & m_DatabaseName & " and table " & m_TableName, True, 0, Date.UtcNow, 0, False, False)
        Else
            OpenAlarm = New ClassAlarmToProcess(m_Name & "_RecipeConn", "System", "System", 0, m_Name & " Recipe Failure, cannot open database " & m_DatabaseName & " and table " & m_TableName, True, 0, Date.Now, 0, False, False)
        End If
        SyncLock OASAlarms.AlarmsToProcessQueue
            OASAlarms.AlarmsToProcessQueue.Enqueue(OpenAlarm)
        End SyncLock
    End Sub

    Public Delegate Sub OpenMethod()

    ''' <summary>
    ''' The GUID given here heads every GetDataToReturn array and identifies this instance to the
    ''' shared connection wrappers.
    ''' </summary>
    Public Sub New(ByVal SetIntanceGUID As String)
        m_InstanceGUID = SetIntanceGUID
    End Sub

    ''' <summary>
    ''' Reads values for the recipe and queues a ReadValuesReturned or Failure message.
    ''' Stored-procedure mode returns one row of output parameters. Otherwise the query in argument
    ''' 1 runs, and rows come back by column ordinal; on SQL Server with a special code they come
    ''' back as tag lists instead. Failure codes: 1 for no rows, 2 for a failed open or query, 7 for
    ''' a fatal null or a failed special read.
    ''' </summary>
    Private Sub ReadValues(ByVal objectValues() As Object)
        ' Declared outside the Try so that the result-collection block after the stored-procedure
        ' call can still read the executed command's parameters.
        Dim ReadRecordCmdMySql As MySqlCommand = Nothing
        Dim ReadRecordCmdSQL As SqlCommand = Nothing
        Dim ReadRecordCmdOracle As OracleCommand = Nothing
        Try
            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues")
            Dim IsChanged As Boolean = False
            Dim ReadInAllRecordsUntilNoneAvailable As Boolean = False
            Dim SpecialFunctionCode As String = ""
            If objectValues Is Nothing Then Return
            ' Arguments: 0 recipe name, 1 query text, 2 read-all flag, 3 special function code. In
            ' stored-procedure mode, 6 to 9 hold the input parameter names, types, values and text
            ' lengths. With fewer than three entries, the flag stays False and the code stays
            ' empty.
            If objectValues.GetLength(0) >= 3 Then
                ReadInAllRecordsUntilNoneAvailable = CBool(objectValues(2))
                SpecialFunctionCode = CStr(objectValues(3))
            End If

            Dim RecipeName As String = objectValues(0)
            Dim DTF As String
            Dim ReadAlarm As ClassAlarmToProcess
            ' The name must match the one stored by OpenConnection. On a mismatch, the name is
            ' adopted, the _Recipe_OpenFailure alarm is queued with True, the connection is closed
            ' and Failure code 2 is returned. A retry with the same name then proceeds normally.
            If RecipeName <> m_Name Then
                m_Name = RecipeName
                If m_LogRecipes Then
                    DTF = "**** ReadValues: Name Changed: " & m_Name & " Name from Array: " & RecipeName
                    DTF &= " Database: " & m_DatabaseName & " Table: " & m_TableName
                    LogCustom("Recipe-" & m_Name, DTF)
                End If

                m_SystemError17 = True
                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 17, "Cannot open Database " & m_DatabaseName & " and Table " & m_TableName, False, False, "", New StackFrame(0, True))
                If TimeStampIsUTC Then
                    ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe cannot open Database " & m_DatabaseName & " and Table " & m_TableName, True, 0, Date.UtcNow, 0, False, False)
                Else
                    ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe cannot open Database " & m_DatabaseName & " and Table " & m_TableName, True, 0, Date.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm)
                End SyncLock

                ' CloseConnection queues its Closed message first. The caller therefore receives
                ' ConnectionState Closed before this Failure, whose state field is also Closed.
                CloseConnection()
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("Failure")
                    m_DataToReturnQueue.Enqueue(New Object() {2, m_LastOpenIndex, CInt(m_ConnectionState)})
                End SyncLock
                NewDataAvialble = True
                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                Exit Sub
            End If
            If m_SystemError17 = True Then
                m_SystemError17 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 17, "OK", False, False, "")
            End If

            Dim CRKeys As String()
            Dim CRKDataTypes As ClassOASProperties.DataTypeDBTypes()
            Dim CRKValues As Object()
            Dim CRKLengths As Integer()

            ' Stored-procedure mode: build the parameters, execute the procedure, then read each
            ' field back from its output parameter.
            If m_UseStoredProcedure Then
                CRKeys = CType(objectValues(6), String())
                CRKDataTypes = CType(objectValues(7), ClassOASProperties.DataTypeDBTypes())
                CRKValues = CType(objectValues(8), Object())
                CRKLengths = CType(objectValues(9), Integer())
                ' Step1 records progress so the failure log shows how far the call got: 1 to 4 for
                ' MySQL, 5 to 9 for SQL Server, 10 to 14 for Oracle.
                Dim Step1 As Integer = 0
                Try
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: Stored Procedure: " & m_TableName)

                    If m_Provider = DBProviderTypes.mySQL Then
                        Step1 = 1
                        Dim UsedSPValues As New Generic.Dictionary(Of String, Object)
                        ' Uses this instance's own MySQL connection, which OpenConnection must
                        ' already have opened.
                        ReadRecordCmdMySql = New mySQLCommand(m_TableNameComplete, m_mySQLConn)
                        Step1 = 2
                        ReadRecordCmdMySql.CommandTimeout = Me.m_CommandTimeout
                        ReadRecordCmdMySql.CommandType = CommandType.StoredProcedure
                        Step1 = 3
                        For CRKI = 0 To CRKeys.GetLength(0) - 1
                            Dim NewParameter As New MySqlParameter
                            Dim CParName As String = CRKeys(CRKI)
                            ' Each input key becomes a parameter named with the "?" prefix, which
                            ' is added when missing.
                            If CParName.StartsWith("?") = False Then CParName = "?" & CParName
                            NewParameter.ParameterName = CParName
                            ' Maps the field type to a DbType. String types also take their size
                            ' from CRKLengths, and a type not listed leaves DbType at its default.
                            Select Case CRKDataTypes(CRKI)
                                Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                    NewParameter.DbType = DbType.Boolean
                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                    NewParameter.DbType = DbType.Double
                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                    NewParameter.DbType = DbType.Single
                                Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                    NewParameter.DbType = DbType.Int32
                                Case ClassOASProperties.DataTypeDBTypes.StringData
                                    NewParameter.DbType = DbType.StringFixedLength
                                    NewParameter.Size = CRKLengths(CRKI)
                                Case ClassOASProperties.DataTypeDBTypes.NChar
                                    NewParameter.DbType = DbType.StringFixedLength
                                    NewParameter.Size = CRKLengths(CRKI)
                                Case ClassOASProperties.DataTypeDBTypes.Varchar
                                    NewParameter.DbType = DbType.String
                                    NewParameter.Size = CRKLengths(CRKI)
                                Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                    NewParameter.DbType = DbType.String
                                    NewParameter.Size = CRKLengths(CRKI)
                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                    NewParameter.DbType = DbType.DateTime
                                Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                    NewParameter.DbType = DbType.Int64
                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                    NewParameter.DbType = DbType.Int16
                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                    NewParameter.DbType = DbType.SByte
                            End Select
                            NewParameter.Value = CRKValues(CRKI)
                            ' A key that is also a result field becomes InputOutput and is
                            ' recorded in UsedSPValues, so the loop below does not add it a second
                            ' time. For example, keys {"ID"} with fields {"ID","Weight"} give ?ID
                            ' as InputOutput and ?Weight as Output.
                            Dim IsAlsoInFieldNames As Boolean = False
                            For Each CS As String In m_FieldNames
                                Dim CFName As String = CS
                                If CFName.StartsWith("?") = False Then CFName = "?" & CFName
                                If CParName = CFName Then
                                    If UsedSPValues.ContainsKey(CParName) = False Then
                                        UsedSPValues.Add(CParName, CParName)
                                    End If
                                    IsAlsoInFieldNames = True
                                    Exit For
                                End If
                            Next
                            If IsAlsoInFieldNames Then
                                NewParameter.Direction = ParameterDirection.InputOutput
                            Else
                                NewParameter.Direction = ParameterDirection.Input
                            End If
                            ReadRecordCmdMySql.Parameters.Add(NewParameter)
                        Next
                        ' Every remaining result field becomes an Output parameter with the same
                        ' type mapping, sized from m_FieldTextLength.
                        For CRKI = 0 To m_FieldNames.GetLength(0) - 1
                            Dim NewParameter As New MySqlParameter
                            Dim CParName As String = m_FieldNames(CRKI)
                            If CParName.StartsWith("?") = False Then CParName = "?" & CParName
                            If UsedSPValues.ContainsKey(CParName) = False Then
                                NewParameter.ParameterName = CParName
                                Select Case m_FieldDataType(CRKI)
                                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                        NewParameter.DbType = DbType.Boolean
                                    Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                        NewParameter.DbType = DbType.Double
                                    Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                        NewParameter.DbType = DbType.Single
                                    Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                        NewParameter.DbType = DbType.Int32
                                    Case ClassOASProperties.DataTypeDBTypes.StringData
                                        NewParameter.DbType = DbType.StringFixedLength
                                        NewParameter.Size = m_FieldTextLength(CRKI)
                                    Case ClassOASProperties.DataTypeDBTypes.NChar
                                        NewParameter.DbType = DbType.StringFixedLength
                                        NewParameter.Size = m_FieldTextLength(CRKI)
                                    Case ClassOASProperties.DataTypeDBTypes.Varchar
                                        NewParameter.DbType = DbType.String
                                        NewParameter.Size = m_FieldTextLength(CRKI)
                                    Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                        NewParameter.DbType = DbType.String
                                        NewParameter.Size = m_FieldTextLength(CRKI)
                                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                        NewParameter.DbType = DbType.DateTime
                                    Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                        NewParameter.DbType = DbType.Int64
                                    Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                        NewParameter.DbType = DbType.Int16
                                    Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                        NewParameter.DbType = DbType.SByte
                                End Select
                                NewParameter.Direction = ParameterDirection.Output
                                ReadRecordCmdMySql.Parameters.Add(NewParameter)
                            End If
                        Next
                        Step1 = 4
                        ReadRecordCmdMySql.ExecuteNonQuery()

                    Else
                        Step1 = 5
                        ' SQL Server path: the same two passes with "@" names and SqlDbType.
                        ' String types map to NVarChar, NChar or VarChar, and SByteInteger maps to
                        ' TinyInt. If no wrapper exists for the connection string, nothing runs
                        ' and ReadRecordCmdSQL stays Nothing.
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Step1 = 6
                            If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                                Step1 = 7
                                Dim sqlConn As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                                sqlConn.SetDBConnNameState(m_InstanceGUID, False)
                                Dim UsedSPValues As New Generic.Dictionary(Of String, Object)
                                ReadRecordCmdSQL = New SqlCommand(m_TableNameComplete, sqlConn.SQLCn)
                                Step1 = 8
                                ReadRecordCmdSQL.CommandTimeout = Me.m_CommandTimeout
                                ReadRecordCmdSQL.CommandType = CommandType.StoredProcedure
                                For CRKI = 0 To CRKeys.GetLength(0) - 1
                                    Dim NewParameter As New SqlParameter
                                    Dim CParName As String = CRKeys(CRKI)
                                    If CParName.StartsWith("@") = False Then CParName = "@" & CParName
                                    NewParameter.ParameterName = CParName
                                    Select Case CRKDataTypes(CRKI)
                                        Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                            NewParameter.SqlDbType = SqlDbType.Bit
                                        Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                            NewParameter.SqlDbType = SqlDbType.Float
                                        Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                            NewParameter.SqlDbType = SqlDbType.Real
                                        Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                            NewParameter.SqlDbType = SqlDbType.Int
                                        Case ClassOASProperties.DataTypeDBTypes.StringData
                                            NewParameter.SqlDbType = SqlDbType.NVarChar
                                            NewParameter.Size = CRKLengths(CRKI)
                                        Case ClassOASProperties.DataTypeDBTypes.NChar
                                            NewParameter.SqlDbType = SqlDbType.NChar
                                            NewParameter.Size = CRKLengths(CRKI)
                                        Case ClassOASProperties.DataTypeDBTypes.Varchar
                                            NewParameter.SqlDbType = SqlDbType.VarChar
                                            NewParameter.Size = CRKLengths(CRKI)
                                        Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                            NewParameter.SqlDbType = SqlDbType.NVarChar
                                            NewParameter.Size = CRKLengths(CRKI)
                                        Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                            NewParameter.SqlDbType = SqlDbType.DateTime
                                        Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                            NewParameter.SqlDbType = SqlDbType.BigInt
                                        Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                            NewParameter.SqlDbType = SqlDbType.SmallInt
                                        Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                            NewParameter.SqlDbType = SqlDbType.TinyInt
                                    End Select
                                    NewParameter.SqlValue = CRKValues(CRKI)
                                    Dim IsAlsoInFieldNames As Boolean = False
                                    For Each CS As String In m_FieldNames
                                        Dim CFName As String = CS
                                        If CFName.StartsWith("@") = False Then CFName = "@" & CFName
                                        If CParName = CFName Then
                                            If UsedSPValues.ContainsKey(CParName) = False Then
                                                UsedSPValues.Add(CParName, CParName)
                                            End If
                                            IsAlsoInFieldNames = True
                                            Exit For
                                        End If
                                    Next
                                    If IsAlsoInFieldNames Then
                                        NewParameter.Direction = ParameterDirection.InputOutput
                                    Else
                                        NewParameter.Direction = ParameterDirection.Input
                                    End If
                                    ReadRecordCmdSQL.Parameters.Add(NewParameter)
                                Next
                                For CRKI = 0 To m_FieldNames.GetLength(0) - 1
                                    Dim NewParameter As New SqlParameter
                                    Dim CParName As String = m_FieldNames(CRKI)
                                    If CParName.StartsWith("@") = False Then CParName = "@" & CParName
                                    If UsedSPValues.ContainsKey(CParName) = False Then
                                        NewParameter.ParameterName = CParName
                                        Select Case m_FieldDataType(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                NewParameter.SqlDbType = SqlDbType.Bit
                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                NewParameter.SqlDbType = SqlDbType.Float
                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                NewParameter.SqlDbType = SqlDbType.Real
                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                NewParameter.SqlDbType = SqlDbType.Int
                                            Case ClassOASProperties.DataTypeDBTypes.StringData
                                                NewParameter.SqlDbType = SqlDbType.NVarChar
                                                NewParameter.Size = m_FieldTextLength(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.NChar
                                                NewParameter.SqlDbType = SqlDbType.NChar
                                                NewParameter.Size = m_FieldTextLength(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.Varchar
                                                NewParameter.SqlDbType = SqlDbType.VarChar
                                                NewParameter.Size = m_FieldTextLength(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                                NewParameter.SqlDbType = SqlDbType.NVarChar
                                                NewParameter.Size = m_FieldTextLength(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                NewParameter.SqlDbType = SqlDbType.DateTime
                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                NewParameter.SqlDbType = SqlDbType.BigInt
                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                NewParameter.SqlDbType = SqlDbType.SmallInt
                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                NewParameter.SqlDbType = SqlDbType.TinyInt
                                        End Select
                                        NewParameter.Direction = ParameterDirection.Output
                                        ReadRecordCmdSQL.Parameters.Add(NewParameter)
                                    End If
                                Next
                                Step1 = 9
                                ReadRecordCmdSQL.ExecuteNonQuery()
                            End If
                        Else
                            Step1 = 10
                            ' Oracle path: the same two passes with "@" names and DbType. Boolean
                            ' and SByte fields map to Int16, and the procedure name is m_TableName
                            ' unchanged.
                            If m_Provider = DBProviderTypes.Oracle Then
                                Step1 = 11
                                If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                                    Step1 = 12
                                    Dim oraConn As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassOracleDatabaseConnection)
                                    oraConn.SetDBConnNameState(m_InstanceGUID, False)
                                    Dim UsedSPValues As New Generic.Dictionary(Of String, Object)
                                    ReadRecordCmdOracle = New Oracle.ManagedDataAccess.Client.OracleCommand(m_TableName, oraConn.OracleCn)
                                    Step1 = 13
                                    ReadRecordCmdOracle.CommandTimeout = Me.m_CommandTimeout
                                    ReadRecordCmdOracle.CommandType = CommandType.StoredProcedure
                                    For CRKI = 0 To CRKeys.GetLength(0) - 1
                                        Dim NewParameter As New Oracle.ManagedDataAccess.Client.OracleParameter
                                        Dim CParName As String = CRKeys(CRKI)
                                        If CParName.StartsWith("@") = False Then CParName = "@" & CParName
                                        NewParameter.ParameterName = CParName
                                        Select Case CRKDataTypes(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                NewParameter.DbType = DbType.Int16
                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                NewParameter.DbType = DbType.Double
                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                NewParameter.DbType = DbType.Single
                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                NewParameter.DbType = DbType.Int32
                                            Case ClassOASProperties.DataTypeDBTypes.StringData
                                                NewParameter.DbType = DbType.StringFixedLength
                                                NewParameter.Size = CRKLengths(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.NChar
                                                NewParameter.DbType = DbType.StringFixedLength
                                                NewParameter.Size = CRKLengths(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.Varchar
                                                NewParameter.DbType = DbType.String
                                                NewParameter.Size = CRKLengths(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                                NewParameter.DbType = DbType.String
                                                NewParameter.Size = CRKLengths(CRKI)
                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                NewParameter.DbType = DbType.DateTime
                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                NewParameter.DbType = DbType.Int64
                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                NewParameter.DbType = DbType.Int16
                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                NewParameter.DbType = DbType.Int16
                                        End Select
                                        NewParameter.Value = CRKValues(CRKI)
                                        Dim IsAlsoInFieldNames As Boolean = False
                                        For Each CS As String In m_FieldNames
                                            Dim CFName As String = CS
                                            If CFName.StartsWith("@") = False Then CFName = "@" & CFName
                                            If CParName = CFName Then
                                                If UsedSPValues.ContainsKey(CParName) = False Then
                                                    UsedSPValues.Add(CParName, CParName)
                                                End If
                                                IsAlsoInFieldNames = True
                                                Exit For
                                            End If
                                        Next
                                        If IsAlsoInFieldNames Then
                                            NewParameter.Direction = ParameterDirection.InputOutput
                                        Else
                                            NewParameter.Direction = ParameterDirection.Input
                                        End If
                                        ReadRecordCmdOracle.Parameters.Add(NewParameter)
                                    Next
                                    For CRKI = 0 To m_FieldNames.GetLength(0) - 1
                                        Dim NewParameter As New Oracle.ManagedDataAccess.Client.OracleParameter
                                        Dim CParName As String = m_FieldNames(CRKI)
                                        If CParName.StartsWith("@") = False Then CParName = "@" & CParName
                                        If UsedSPValues.ContainsKey(CParName) = False Then
                                            NewParameter.ParameterName = CParName
                                            Select Case m_FieldDataType(CRKI)
                                                Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                    NewParameter.DbType = DbType.Int16
                                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                    NewParameter.DbType = DbType.Double
                                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                    NewParameter.DbType = DbType.Single
                                                Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                    NewParameter.DbType = DbType.Int32
                                                Case ClassOASProperties.DataTypeDBTypes.StringData
                                                    NewParameter.DbType = DbType.StringFixedLength
                                                    NewParameter.Size = m_FieldTextLength(CRKI)
                                                Case ClassOASProperties.DataTypeDBTypes.NChar
                                                    NewParameter.DbType = DbType.StringFixedLength
                                                    NewParameter.Size = m_FieldTextLength(CRKI)
                                                Case ClassOASProperties.DataTypeDBTypes.Varchar
                                                    NewParameter.DbType = DbType.String
                                                    NewParameter.Size = m_FieldTextLength(CRKI)
                                                Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                                    NewParameter.DbType = DbType.String
                                                    NewParameter.Size = m_FieldTextLength(CRKI)
                                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                    NewParameter.DbType = DbType.DateTime
                                                Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                    NewParameter.DbType = DbType.Int64
                                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                    NewParameter.DbType = DbType.Int16
                                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                    NewParameter.DbType = DbType.Int16
                                            End Select
                                            NewParameter.Direction = ParameterDirection.Output
                                            ReadRecordCmdOracle.Parameters.Add(NewParameter)
                                        End If
                                    Next
                                    Step1 = 14
                                    ReadRecordCmdOracle.ExecuteNonQuery()
                                End If
                            End If
                        End If
                    End If
                    ' Recovery for latch 18 also queues the _Recipe_OpenFailure alarm with its
                    ' flag False.
                    If m_SystemError18 = True Then
                        m_SystemError18 = False
                        LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 18, "OK", False, False, "")
                        Dim OpenAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            OpenAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe opened Database " & m_DatabaseName & " and Table " & m_TableName, False, 0, Date.UtcNow, 0, False, False)
                        Else
                            OpenAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe opened Database " & m_DatabaseName & " and Table " & m_TableName, False, 0, Date.Now, 0, False, False)
                        End If
                        SyncLock OASAlarms.AlarmsToProcessQueue
                            OASAlarms.AlarmsToProcessQueue.Enqueue(OpenAlarm)
                        End SyncLock
                    End If

                Catch ex As Exception
                    ' Any failure while building or executing the procedure is logged with its
                    ' Step1 value. The alarm is queued with True, the connection is closed and
                    ' Failure code 2 is returned.
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Recipe cannot open Database " & m_DatabaseName & " and Table " & m_TableName & " Step: " & Step1.ToString & " Exception: " & ex.Message)
                    m_SystemError18 = True
                    LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 18, "Cannot open Database " & m_DatabaseName & " and Table " & m_TableName & " Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    If TimeStampIsUTC Then
                        ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe cannot open Database " & m_DatabaseName & " and Table " & m_TableName, True, 0, Date.UtcNow, 0, False, False)
                    Else
                        ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe cannot open Database " & m_DatabaseName & " and Table " & m_TableName, True, 0, Date.Now, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm)
                    End SyncLock

                    CloseConnection()
                    SyncLock m_DataToReturnQueue
                        m_DataToReturnQueue.Enqueue("Failure")
                        m_DataToReturnQueue.Enqueue(New Object() {2, m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                    Exit Sub
                End Try

                ' CompleteRead turns False if any field cannot be read back, but the row is still
                ' returned.
                Dim CompleteRead As Boolean = True
                Dim rtnData As New Generic.List(Of Object)
                Try
                    If m_Provider = DBProviderTypes.mySQL Then
                        ' One row with a slot per field. Parameter names are looked up with the
                        ' same prefix rule that was used when they were added.
                        Dim ValuesToReturn(m_NumberOfFields - 1) As Object
                        For I = 0 To m_NumberOfFields - 1
                            Try
                                Dim CFN As String = m_FieldNames(I)
                                If CFN.StartsWith("?") = False Then CFN = "?" & CFN
                                ' This throws if the command was never created or a parameter is
                                ' missing. The catch then leaves the slot Nothing, clears
                                ' CompleteRead, and Exit Try moves on to the next field.
                                ValuesToReturn(I) = ReadRecordCmdMySql.Parameters(CFN).Value
                                If m_SystemError19 = True Then
                                    m_SystemError19 = False
                                    LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 19, "OK", False, False, "", New StackFrame(0, True))
                                End If
                            Catch ex As Exception
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Exception: " & ex.Message)
                                If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " ReadValues: Exception: " & ex.Message)
                                m_SystemError19 = True
                                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 19, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                If TimeStampIsUTC Then
                                    ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, False)
                                Else
                                    ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.Now, 0, False, False)
                                End If
                                SyncLock OASAlarms.AlarmsToProcessQueue
                                    OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm)
                                End SyncLock
                                CompleteRead = False
                                Exit Try
                            End Try
                        Next
                        rtnData.Add(ValuesToReturn)

                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        Dim ValuesToReturn(m_NumberOfFields - 1) As Object
                        For I = 0 To m_NumberOfFields - 1
                            Try
                                Dim CFN As String = m_FieldNames(I)
                                If CFN.StartsWith("@") = False Then CFN = "@" & CFN
                                ValuesToReturn(I) = ReadRecordCmdSQL.Parameters(CFN).Value
                                If m_SystemError20 = True Then
                                    m_SystemError20 = False
                                    LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 20, "OK", False, False, "")
                                End If
                            Catch ex As Exception
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Exception: " & ex.Message)
                                If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " ReadValues: Exception: " & ex.Message)
                                m_SystemError20 = True
                                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 20, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                If TimeStampIsUTC Then
                                    ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, False)
                                Else
                                    ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.Now, 0, False, False)
                                End If
                                SyncLock OASAlarms.AlarmsToProcessQueue
                                    OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm)
                                End SyncLock
                                CompleteRead = False
                                Exit Try
                            End Try
                        Next
                        rtnData.Add(ValuesToReturn)
                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                        Dim ValuesToReturn(m_NumberOfFields - 1) As Object
                        For I = 0 To m_NumberOfFields - 1
                            Try
                                Dim CFN As String = m_FieldNames(I)
                                If CFN.StartsWith("@") = False Then CFN = "@" & CFN
                                ValuesToReturn(I) = ReadRecordCmdOracle.Parameters(CFN).Value
                                If m_SystemError21 = True Then
                                    m_SystemError21 = False
                                    LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 21, "OK", False, False, "", New StackFrame(0, True))
                                End If
                            Catch ex As Exception
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Exception: " & ex.Message)
                                m_SystemError21 = True
                                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 21, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                If TimeStampIsUTC Then
                                    ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, False)
                                Else
                                    ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.Now, 0, False, False)
                                End If
                                SyncLock OASAlarms.AlarmsToProcessQueue
                                    OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm)
                                End SyncLock
                                CompleteRead = False
                                Exit Try
                            End Try
                        Next
                        rtnData.Add(ValuesToReturn)
                    End If

                    ' Payload {rows, CompleteRead, m_LastOpenIndex, CInt(state)}. Rows holds one
                    ' array in this mode, or none for a provider without a branch above.
                    SyncLock m_DataToReturnQueue
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "Finished ReadValues")
                        m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                        m_DataToReturnQueue.Enqueue(New Object() {rtnData.ToArray, CompleteRead, m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True

                Catch ex As Exception
                    ' The fallback returns an empty row list, together with whatever value
                    ' CompleteRead had reached.
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues Exception: " & ex.Message)

                    SyncLock m_DataToReturnQueue
                        m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                        m_DataToReturnQueue.Enqueue(New Object() {Array.Empty(Of Object), CompleteRead, m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                End Try

            Else
                ' Plain query mode: argument 1 runs as given for every provider, despite the
                ' variable's name.
                Dim MySqlCmdStr As String = objectValues(1)
                Dim MySqlDataReader As MySqlDataReader = Nothing
                Dim SQLServerDataReader As SqlDataReader = Nothing
                Dim OracleDataReader As OracleDataReader = Nothing
                ' Step1 values 101 to 108 locate failures in the query phase. A value of 108 means
                ' the provider has no reader here.
                Dim Step1 As Integer = 100
                Try
                    Dim ReadAlarm2 As ClassAlarmToProcess
                    If m_Provider = DBProviderTypes.mySQL Then
                        Step1 = 101
                        ' MySQL runs the query on this instance's own connection, with no wrapper
                        ' lookup.
                        MySqlDataReader = (New MySqlCommand(MySqlCmdStr, m_mySQLConn) With {.CommandTimeout = Me.m_CommandTimeout}).ExecuteReader
                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        Step1 = 102
                        ' SQL Server and Oracle readers are created only when the shared wrapper
                        ' exists. Otherwise the reader stays Nothing, and the HasRows check below
                        ' fails into Failure code 2.
                        If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                            Step1 = 103
                            Dim sqlConn As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                            sqlConn.SetDBConnNameState(m_InstanceGUID, False)
                            Dim ReadRecordCmd As New SqlCommand(MySqlCmdStr, sqlConn.SQLCn)
                            ReadRecordCmd.CommandTimeout = Me.m_CommandTimeout
                            Step1 = 104
                            SQLServerDataReader = ReadRecordCmd.ExecuteReader
                        End If
                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                        Step1 = 105
                        If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                            Step1 = 106
                            Dim oraConn As ClassOracleDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassOracleDatabaseConnection)
                            oraConn.SetDBConnNameState(m_InstanceGUID, False)
                            Dim ReadRecordCmd As New Oracle.ManagedDataAccess.Client.OracleCommand(MySqlCmdStr, oraConn.OracleCn)
                            ReadRecordCmd.CommandTimeout = Me.m_CommandTimeout
                            Step1 = 107
                            OracleDataReader = ReadRecordCmd.ExecuteReader
                        End If
                    Else
                        Step1 = 108
                    End If

                    ' The _Recipe_OpenFailure alarm is queued with False each time this phase
                    ' completes without an exception.
                    If TimeStampIsUTC Then
                        ReadAlarm2 = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe opened Database " & m_DatabaseName & " and Table " & m_TableName, False, 0, Date.UtcNow, 0, False, False)
                    Else
                        ReadAlarm2 = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe opened Database " & m_DatabaseName & " and Table " & m_TableName, False, 0, Date.Now, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm2)
                    End SyncLock

                    If m_SystemError22 = True Then
                        m_SystemError22 = False
                        LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 22, "OK", False, False, "")
                    End If

                Catch ex As Exception
                    ' Query failure: log with Step1, queue the alarm with True, close the
                    ' connection and return Failure code 2.
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Recipe cannot open Database " & m_DatabaseName & " and Table " & m_TableName & " Step: " & Step1.ToString & " Exception: " & ex.Message)
                    m_SystemError22 = True
                    LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 22, "Cannot open Database " & m_DatabaseName & " and Table " & m_TableName & " Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    Dim ReadAlarm2 As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        ReadAlarm2 = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe cannot open Database " & m_DatabaseName & " and Table " & m_TableName, True, 0, Date.UtcNow, 0, False, False)
                    Else
                        ReadAlarm2 = New ClassAlarmToProcess(m_Name & "_Recipe_OpenFailure", "System", "System", 0, m_Name & " Recipe cannot open Database " & m_DatabaseName & " and Table " & m_TableName, True, 0, Date.Now, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm2)
                    End SyncLock

                    CloseConnection()
                    SyncLock m_DataToReturnQueue
                        m_DataToReturnQueue.Enqueue("Failure")
                        m_DataToReturnQueue.Enqueue(New Object() {2, m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                    Exit Sub
                End Try
                Try
                    ' For a provider without a reader, HasData stays False and the caller gets
                    ' Failure code 1.
                    Dim HasData As Boolean = False
                    If m_Provider = DBProviderTypes.mySQL Then
                        HasData = MySqlDataReader.HasRows
                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        HasData = SQLServerDataReader.HasRows
                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                        HasData = OracleDataReader.HasRows
                    End If
                    ' No rows: Failure code 1 is returned and the reader is closed. The connection
                    ' is closed too, unless argument 10 of the last open asked to keep it.
                    If HasData = False Then
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Query for Table has no records.")
                        SyncLock m_DataToReturnQueue
                            m_DataToReturnQueue.Enqueue("Failure")
                            m_DataToReturnQueue.Enqueue(New Object() {1, m_LastOpenIndex, CInt(m_ConnectionState)})
                        End SyncLock
                        NewDataAvialble = True
                        m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                        Try
                            If m_Provider = DBProviderTypes.mySQL Then
                                If MySqlDataReader IsNot Nothing Then MySqlDataReader.Close()
                            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                If OracleDataReader IsNot Nothing Then OracleDataReader.Close()
                            End If
                        Catch ex As Exception
                        End Try
                        If m_KeepDBConnectionOpen = False Then CloseConnection()
                        Exit Sub
                    End If
                Catch ex As Exception
                    ' A reader that is Nothing throws on HasRows and arrives here. The reader is
                    ' closed if it exists, the connection is closed, and Failure code 2 is
                    ' returned.
                    Try
                        If m_Provider = DBProviderTypes.mySQL Then
                            If MySqlDataReader IsNot Nothing Then MySqlDataReader.Close()
                        ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            If OracleDataReader IsNot Nothing Then OracleDataReader.Close()
                        End If
                    Catch ex2 As Exception
                    End Try
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: ReadValues: Exception: " & ex.Message)
                    CloseConnection()
                    SyncLock m_DataToReturnQueue
                        m_DataToReturnQueue.Enqueue("Failure")
                        m_DataToReturnQueue.Enqueue(New Object() {2, m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                    Exit Sub
                End Try
                Dim CompleteRead As Boolean = True
                Dim rtnData As New Generic.List(Of Object)
                Try
                    If m_Provider = DBProviderTypes.mySQL Then

                        ' Each row becomes one array of m_NumberOfFields values taken by ordinal,
                        ' so the query's first columns must line up with m_FieldNames in order.
                        ' Extra columns are ignored, and missing ones fail per field.
                        Do While MySqlDataReader.Read
                            Dim ValuesToReturn(m_NumberOfFields - 1) As Object
                            For I = 0 To m_NumberOfFields - 1
                                Try
                                    ' A DBNull value is either mapped to Nothing or, when nulls
                                    ' are not skipped, ends the whole read with Failure code 7.
                                    ' Rows gathered so far are discarded, and the connection stays
                                    ' open.
                                    If MySqlDataReader(I) Is System.DBNull.Value Then
                                        If m_SkipNullDBValues Then
                                            ValuesToReturn(I) = Nothing
                                        Else
                                            If m_LogRecipes Then
                                                Try
                                                    LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown from field " & m_FieldNames(I))
                                                Catch exN As Exception
                                                    LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown")
                                                End Try
                                            End If
                                            m_SystemError23 = True
                                            Try
                                                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 23, "Database value is null (Empty) Field Name is unknown from field " & m_FieldNames(I), False, False, "", New StackFrame(0, True))
                                            Catch exinner As Exception
                                                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 23, "Database value is null (Empty) Field Name is unknown", False, False, "", New StackFrame(0, True))
                                            End Try
                                            SyncLock m_DataToReturnQueue
                                                m_DataToReturnQueue.Enqueue("Failure")
                                                m_DataToReturnQueue.Enqueue(New Object() {7, m_LastOpenIndex, CInt(m_ConnectionState)})
                                            End SyncLock
                                            Try
                                                If MySqlDataReader IsNot Nothing Then MySqlDataReader.Close()
                                            Catch ex As Exception
                                            End Try
                                            NewDataAvialble = True
                                            m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                                            Exit Sub
                                        End If
                                    Else
                                        ValuesToReturn(I) = MySqlDataReader(I)
                                        If m_SystemError23 = True Then
                                            m_SystemError23 = False
                                            LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 23, "Database value is OK", False, False, "")
                                        End If
                                    End If
                                    If m_SystemError24 = True Then
                                        m_SystemError24 = False
                                        LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 24, "OK", False, False, "")
                                    End If
                                Catch ex As Exception
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Exception: " & ex.Message)
                                    m_SystemError24 = True
                                    LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 24, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    If TimeStampIsUTC Then
                                        ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, False)
                                    Else
                                        ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.Now, 0, False, False)
                                    End If
                                    SyncLock OASAlarms.AlarmsToProcessQueue
                                        OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm)
                                    End SyncLock
                                    ' Other field errors, such as a failed conversion or an
                                    ' ordinal past the last column, leave the slot Nothing, clear
                                    ' CompleteRead and continue with the next field.
                                    CompleteRead = False
                                    Exit Try
                                End Try
                            Next
                            rtnData.Add(ValuesToReturn)
                        Loop
                        If MySqlDataReader IsNot Nothing Then MySqlDataReader.Close()

                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        ' Special reads exist only for SQL Server and only when argument 2 is
                        ' True. If the flag is set but the code matches none of the three, no row
                        ' is read and an empty row list is returned.
                        If ReadInAllRecordsUntilNoneAvailable Then
                            ' Master-control read. Each row (StreamNumber, PulsesPerRevolution,
                            ' Slope, Intercept) becomes four consecutive MasterControl.ValueNNNN
                            ' entries. One hundred ChemicalNames entries are filled from
                            ' ChemicalMaster, and the MasterControl block is padded to 100 rows of
                            ' four.
                            If SpecialFunctionCode = "VisionaryMasterControlParameters" Then
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: VisionaryMasterControlParameters")
                                ' StreamNumbers and ChemicalNumbers grow by one entry per row and
                                ' stay index-aligned, so entry M pairs a stream with its chemical
                                ' index.
                                Dim StreamNumbers = Array.Empty(Of Integer)
                                Dim ChemicalNumbers = Array.Empty(Of Integer)
                                Dim ChemicalNumber As Integer
                                Dim AddressList As New List(Of String)
                                Dim SendArrayToPC As New Generic.List(Of Integer)
                                Dim VariableNames As New List(Of String)
                                Dim MarkAsChanged As New Generic.List(Of Boolean)
                                Dim ValuesToReturn As New Generic.List(Of Object)
                                Dim ValuesForPC As New Generic.List(Of Integer)
                                ' AddressList and SendArrayToPC are parallel. An array address
                                ' carries -1, and a single string address carries the index of its
                                ' entry in VariableNames.
                                AddressList.Add("MasterControl.Array.Value")
                                SendArrayToPC.Add(-1)
                                Dim I As Integer
                                Dim J As Integer = 0
                                Dim K As Integer = 0
                                Do While SQLServerDataReader.Read
                                    I += 1
                                    Try
                                        Dim StreamNumber = CType(SQLServerDataReader("StreamNumber"), Integer)
                                        VariableNames.Add("MasterControl.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(StreamNumber)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        ' ReDim Preserve to the current length adds one slot, and
                                        ' the new last slot is then filled.
                                        ReDim Preserve StreamNumbers(StreamNumbers.GetLength(0))
                                        StreamNumbers(StreamNumbers.GetLength(0) - 1) = StreamNumber
                                        'Add Chemical Index so we can read in the chemical names master table
                                        ChemicalNumber = CType(SQLServerDataReader("ChemicalIndex"), Integer)
                                        ReDim Preserve ChemicalNumbers(ChemicalNumbers.GetLength(0))
                                        ChemicalNumbers(ChemicalNumbers.GetLength(0) - 1) = ChemicalNumber
                                        Dim PulsesPerRevolution = CDbl(SQLServerDataReader("PulsesPerRevolution"))
                                        VariableNames.Add("MasterControl.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(PulsesPerRevolution)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim Slope = CDbl(SQLServerDataReader("Slope"))
                                        VariableNames.Add("MasterControl.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(Slope)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim Intercept = CDbl(SQLServerDataReader("Intercept"))
                                        VariableNames.Add("MasterControl.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(Intercept)
                                        ValuesForPC.Add(J)
                                        J += 1
                                    Catch ex As Exception
                                        ' Any bad column or failed cast stops the whole read with
                                        ' Failure code 7, and nothing built so far is sent.
                                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: VisionaryMasterControlParameters Exception: " & ex.Message)
                                        If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " ReadValues: VisionaryMasterControlParameters Exception: " & ex.Message)
                                        SyncLock m_DataToReturnQueue
                                            m_DataToReturnQueue.Enqueue("Failure")
                                            m_DataToReturnQueue.Enqueue(New Object() {7, m_LastOpenIndex, CInt(m_ConnectionState)})
                                        End SyncLock
                                        Try
                                            If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                                        Catch ex2 As Exception
                                        End Try
                                        NewDataAvialble = True
                                        m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                                        Exit Sub
                                    End Try
                                Loop
                                Try
                                    If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                                Catch ex As Exception

                                End Try

                                ' ChemicalIDRelations(N) stores the position of ChemicalNames N in
                                ' VariableNames. For example, after 2 rows there are 8 entries, so
                                ' ChemicalNames.Value0000 lands at index 8 and
                                ' ChemicalIDRelations(0) = 8. Each entry starts empty, is flagged
                                ' as changed, has PC index -1, and gets its own address.
                                Dim ChemicalIDRelations(100) As Integer
                                For N = 0 To 99
                                    ChemicalIDRelations(N) = VariableNames.Count 'Add this offset for each stream number
                                    'Add fields
                                    VariableNames.Add("ChemicalNames.Value" & N.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(True)
                                    ValuesToReturn.Add("")
                                    ValuesForPC.Add(-1)
                                    'Add addresses to the address list
                                    AddressList.Add("ChemicalNames.Value" & N.ToString("0000") & ".Value")
                                    SendArrayToPC.Add(VariableNames.Count - 1)
                                Next
                                ' ChemicalMaster is read only when at least one stream row was
                                ' read. The lookup runs on the same shared connection, which is
                                ' why the stream reader was closed first.
                                If StreamNumbers.GetLength(0) > 0 Then
                                    MySqlCmdStr = "SELECT "
                                    MySqlCmdStr &= "*"
                                    MySqlCmdStr &= " FROM ChemicalMaster"
                                    MySqlCmdStr &= " ORDER BY ChemicalIndex"
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: VisionaryMasterControlParameters: ReadCmdString for ChemicalMaster: " & MySqlCmdStr)

                                    Dim Reader As SqlDataReader = Nothing
                                    If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                                        Dim sqlConn As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                                        sqlConn.SetDBConnNameState(m_InstanceGUID, False)
                                        Dim ReadRecordCmd As New SqlCommand(MySqlCmdStr, sqlConn.SQLCn)
                                        Reader = ReadRecordCmd.ExecuteReader
                                    End If

                                    If Reader.HasRows Then
                                        Do While Reader.Read
                                            Try

                                                ChemicalNumber = CType(Reader("ChemicalIndex"), Integer)
                                                Dim ItemNumber = CType(Reader("ItemNumber"), String)
                                                ' Each chemical row fills the name slot of every
                                                ' stream that uses its index. For example, a stream
                                                ' numbered 3 with ChemicalIndex 12 receives row 12's
                                                ' ItemNumber at ChemicalIDRelations(2), which is
                                                ' ChemicalNames.Value0002. Stream numbers of 0 or
                                                ' less are skipped, and an error on a row is
                                                ' swallowed.
                                                For M = 0 To StreamNumbers.GetLength(0) - 1
                                                    If ChemicalNumbers(M) = ChemicalNumber Then
                                                        If StreamNumbers(M) > 0 Then
                                                            ValuesToReturn(ChemicalIDRelations(StreamNumbers(M) - 1)) = ItemNumber
                                                        End If
                                                    End If
                                                Next
                                            Catch ex As Exception

                                            End Try
                                        Loop
                                    End If
                                    Try
                                        If Reader IsNot Nothing Then Reader.Close()
                                    Catch ex As Exception
                                    End Try

                                End If

                                ' Pads MasterControl to 100 rows of four. With I = 2 rows read,
                                ' rows 3 to 100 add 98 × 4 = 392 zero entries at indices 8 to 399.
                                ' They are appended after the ChemicalNames entries, so the
                                ' offsets stored above stay valid.
                                If I < 100 Then
                                    For N = I + 1 To 100
                                        For K = 0 To 3
                                            VariableNames.Add("MasterControl.Value" & J.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(0)
                                            ValuesForPC.Add(J)
                                            J += 1
                                        Next
                                    Next
                                End If

                                SyncLock m_DataToReturnQueue
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "Finished ReadValues")
                                    m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                                    ' AR is a one-slot array holding Nothing. It fills the rows
                                    ' position that plain reads use.
                                    Dim AR(0) As Object
                                    ' VariableNames, MarkAsChanged, ValuesToReturn and ValuesForPC
                                    ' run parallel per entry, while AddressList and SendArrayToPC
                                    ' run parallel per address.
                                    m_DataToReturnQueue.Enqueue(New Object() {AR, CompleteRead, m_LastOpenIndex, CInt(m_ConnectionState), VariableNames.ToArray, MarkAsChanged.ToArray, ValuesToReturn.ToArray, ValuesForPC.ToArray, AddressList.ToArray, SendArrayToPC.ToArray})
                                End SyncLock
                                NewDataAvialble = True
                                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True

                                Exit Sub

                            ElseIf SpecialFunctionCode = "VisionaryPIDSettings" Then
                                ' PID read. Each row becomes nine consecutive
                                ' PIDSettings.ValueNNNN entries: StreamNumber, Gain, Integral,
                                ' Derivative, ScanTime, InputLowRange, InputHighRange,
                                ' OutputLowClamp, OutputHighClamp. The second row therefore starts
                                ' at Value0009. There is no padding and there are no string
                                ' entries.
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: VisionaryPIDSettings")
                                Dim StreamNumbers = Array.Empty(Of Integer)
                                Dim AddressList As New List(Of String)
                                Dim SendArrayToPC As New Generic.List(Of Integer)
                                Dim VariableNames As New List(Of String)
                                Dim MarkAsChanged As New Generic.List(Of Boolean)
                                Dim ValuesToReturn As New Generic.List(Of Object)
                                Dim ValuesForPC As New Generic.List(Of Integer)
                                AddressList.Add("PIDSettings.Array.Value")
                                SendArrayToPC.Add(-1)
                                Dim I As Integer
                                Dim J As Integer = 0
                                Do While SQLServerDataReader.Read
                                    I += 1
                                    Try
                                        Dim StreamNumber = CType(SQLServerDataReader("StreamNumber"), Integer)
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(StreamNumber)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        ReDim Preserve StreamNumbers(StreamNumbers.GetLength(0))
                                        StreamNumbers(StreamNumbers.GetLength(0) - 1) = StreamNumber
                                        Dim Gain = CDbl(SQLServerDataReader("Gain"))
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(Gain)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim Integral = CDbl(SQLServerDataReader("Integral"))
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(Integral)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim Derivative = CDbl(SQLServerDataReader("Derivative"))
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(Derivative)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim ScanTime = CDbl(SQLServerDataReader("ScanTime"))
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(ScanTime)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim InputLowRange = CDbl(SQLServerDataReader("InputLowRange"))
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(InputLowRange)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim InputHighRange = CDbl(SQLServerDataReader("InputHighRange"))
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(InputHighRange)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim OutputLowClamp = CDbl(SQLServerDataReader("OutputLowClamp"))
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(OutputLowClamp)
                                        ValuesForPC.Add(J)
                                        J += 1
                                        Dim OutputHighClamp = CDbl(SQLServerDataReader("OutputHighClamp"))
                                        VariableNames.Add("PIDSettings.Value" & J.ToString("0000") & ".Value")
                                        MarkAsChanged.Add(False)
                                        ValuesToReturn.Add(OutputHighClamp)
                                        ValuesForPC.Add(J)
                                        J += 1
                                    Catch ex As Exception
                                        ' The same all-or-nothing rule applies: any row error
                                        ' returns Failure code 7.
                                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: VisionaryPIDSettings Exception: " & ex.Message)
                                        If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " ReadValues: VisionaryPIDSettings Exception: " & ex.Message)
                                        SyncLock m_DataToReturnQueue
                                            m_DataToReturnQueue.Enqueue("Failure")
                                            m_DataToReturnQueue.Enqueue(New Object() {7, m_LastOpenIndex, CInt(m_ConnectionState)})
                                        End SyncLock
                                        Try
                                            If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                                        Catch ex2 As Exception
                                        End Try
                                        NewDataAvialble = True
                                        m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                                        Exit Sub
                                    End Try
                                Loop
                                Try
                                    If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                                Catch ex As Exception
                                End Try

                                SyncLock m_DataToReturnQueue
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "Finished ReadValues")
                                    m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                                    Dim AR(0) As Object
                                    m_DataToReturnQueue.Enqueue(New Object() {AR, CompleteRead, m_LastOpenIndex, CInt(m_ConnectionState), VariableNames.ToArray, MarkAsChanged.ToArray, ValuesToReturn.ToArray, ValuesForPC.ToArray, AddressList.ToArray, SendArrayToPC.ToArray})
                                End SyncLock
                                NewDataAvialble = True
                                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                                Exit Sub

                            ElseIf SpecialFunctionCode = "VisionarySchedule" Then
                                ' Schedule read. It uses only the first row of the query and turns
                                ' it, plus its ExecuteDetail and ExecuteFallPlates rows, into
                                ' FormulaDownload, DownloadFormulaNames and FallPlateDownload
                                ' entries. The ExecuteID is appended as an eleventh payload field.
                                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: VisionarySchedule")
                                Dim AddressList As New List(Of String)
                                Dim SendArrayToPC As New Generic.List(Of Integer)
                                Dim VariableNames As New List(Of String)
                                Dim MarkAsChanged As New Generic.List(Of Boolean)
                                Dim ValuesToReturn As New Generic.List(Of Object)
                                Dim ValuesForPC As New Generic.List(Of Integer)
                                AddressList.Add("FormulaDownload.Array.Value")
                                SendArrayToPC.Add(-1)
                                ' Only one Read is made, so further rows are ignored. An empty
                                ' result throws on the first column access below and returns
                                ' Failure code 7.
                                SQLServerDataReader.Read()
                                'Create One record and put it in the array
                                Dim ExecuteID As Integer
                                Dim ExecuteIDForLog As Integer
                                Dim ExecuteDetailCount As Integer
                                ' Three separate running indices, each starting at 0 for this
                                ' read: string slots in DownloadFormulaNames, numeric slots in
                                ' FormulaDownload, and fall-plate slots in FallPlateDownload.
                                Dim m_StringVariablesStringArrayIndex As Integer
                                Dim m_DoubleVariablesIndex As Integer
                                Dim m_FallPlateDownloadIndex As Integer
                                Dim LogString As New Text.StringBuilder
                                Dim ReaderExecuteDetail As SqlDataReader = Nothing
                                Dim ReaderExecuteFallPlates As SqlDataReader = Nothing
                                Try
                                    ExecuteID = CType(SQLServerDataReader("ExecuteID"), Integer)
                                    ExecuteIDForLog = ExecuteID
                                    LogString.AppendLine("String values for DownloadFormulaNames:")
                                    Dim FormulaName = CType(SQLServerDataReader("FormulaName"), String)
                                    LogString.Append("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000"))
                                    LogString.Append("FormulaName: ")
                                    LogString.AppendLine(FormulaName)
                                    ' Text values go to DownloadFormulaNames with PC index -1,
                                    ' flagged as changed and each with its own address, the same
                                    ' scheme used for ChemicalNames. FormulaName is slot 0000 and
                                    ' ProductCode is slot 0001.
                                    VariableNames.Add("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(True)
                                    ValuesToReturn.Add(FormulaName)
                                    ValuesForPC.Add(-1)
                                    AddressList.Add("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000") & ".Value")
                                    SendArrayToPC.Add(VariableNames.Count - 1)
                                    m_StringVariablesStringArrayIndex += 1
                                    Dim ProductCode = CType(SQLServerDataReader("ProductCode"), String)
                                    LogString.Append("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000"))
                                    LogString.Append("ProductCode: ")
                                    LogString.AppendLine(ProductCode)
                                    VariableNames.Add("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(True)
                                    ValuesToReturn.Add(ProductCode)
                                    ValuesForPC.Add(-1)
                                    AddressList.Add("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000") & ".Value")
                                    SendArrayToPC.Add(VariableNames.Count - 1)
                                    m_StringVariablesStringArrayIndex += 1

                                    ' FormulaDownload layout: 0000 RunNumber, 0001 detail count,
                                    ' 0002 CutLength, 0003 Width, 0004 ConveyorSpeed, 0005
                                    ' RunLength, 0006 MixerSpeed, then eight values for each
                                    ' detail row starting at 0007.
                                    Dim RunNumber = CType(SQLServerDataReader("RunNumber"), Integer)
                                    VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(False)
                                    ValuesToReturn.Add(RunNumber)
                                    ValuesForPC.Add(m_DoubleVariablesIndex)
                                    m_DoubleVariablesIndex += 1

                                    ' The detail count is not known yet, so 0 is stored and its
                                    ' list position is remembered, to be overwritten once the
                                    ' detail rows are read.
                                    VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(False)
                                    ValuesToReturn.Add(ExecuteDetailCount)
                                    ValuesForPC.Add(m_DoubleVariablesIndex)
                                    Dim ExecuteDetailPosition = VariableNames.Count - 1
                                    m_DoubleVariablesIndex += 1

                                    Dim CutLength = CType(SQLServerDataReader("CutLength"), Double)
                                    VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(False)
                                    ValuesToReturn.Add(CutLength)
                                    ValuesForPC.Add(m_DoubleVariablesIndex)
                                    m_DoubleVariablesIndex += 1

                                    Dim Width = CType(SQLServerDataReader("Width"), Double)
                                    VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(False)
                                    ValuesToReturn.Add(Width)
                                    ValuesForPC.Add(m_DoubleVariablesIndex)
                                    m_DoubleVariablesIndex += 1

                                    ' BasePHR and BaseWeight are not sent. They are used only to
                                    ' scale each detail row's PHR.
                                    Dim BasePHR = CType(SQLServerDataReader("BasePHR"), Double)
                                    Dim BaseWeight = CType(SQLServerDataReader("BaseWeight"), Double)

                                    Dim ConveyorSpeed = CType(SQLServerDataReader("ConveyorSpeed"), Double)
                                    VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(False)
                                    ValuesToReturn.Add(ConveyorSpeed)
                                    ValuesForPC.Add(m_DoubleVariablesIndex)
                                    m_DoubleVariablesIndex += 1

                                    Dim RunLength = CType(SQLServerDataReader("RunLength"), Double)
                                    VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(False)
                                    ValuesToReturn.Add(RunLength)
                                    ValuesForPC.Add(m_DoubleVariablesIndex)
                                    m_DoubleVariablesIndex += 1

                                    Dim MixerSpeed = CType(SQLServerDataReader("MixerSpeed"), Double)
                                    VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                    MarkAsChanged.Add(False)
                                    ValuesToReturn.Add(MixerSpeed)
                                    ValuesForPC.Add(m_DoubleVariablesIndex)
                                    m_DoubleVariablesIndex += 1

                                    Try
                                        ' Closed before the next query because the follow-up
                                        ' commands run on the same shared SqlConnection. That
                                        ' connection carries one open reader at a time unless
                                        ' multiple active result sets are enabled, and the string
                                        ' built in OpenConnection does not enable them.
                                        If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                                    Catch ex As Exception
                                    End Try

                                    'Read Execute Detail
                                    MySqlCmdStr = "SELECT "
                                    MySqlCmdStr &= "*"
                                    MySqlCmdStr &= " FROM ExecuteDetail"
                                    MySqlCmdStr &= " WHERE ExecuteID = " & ExecuteID.ToString("0")
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: VisionarySchedule: ReadCmdString for ExecuteDetail: " & MySqlCmdStr)

                                    ReaderExecuteDetail = Nothing
                                    If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                                        Dim sqlConn As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                                        sqlConn.SetDBConnNameState(m_InstanceGUID, False)
                                        Dim ReadRecordCmd As New SqlCommand(MySqlCmdStr, sqlConn.SQLCn)
                                        ReaderExecuteDetail = ReadRecordCmd.ExecuteReader
                                    End If

                                    Dim StreamNumbers = Array.Empty(Of Integer)
                                    Dim FlowErrors = Array.Empty(Of Double)
                                    Dim TemperatureErrors = Array.Empty(Of Integer)
                                    ExecuteDetailCount = 0
                                    ' Each detail row adds one string slot (Location) and eight
                                    ' numeric slots: StreamNumber, scaled PHR, CriticalFlowError,
                                    ' NonCriticalFlowError, Temperature, CriticalTemperatureError,
                                    ' NonCriticalTemperatureError, TimeDelay. The first row fills
                                    ' FormulaDownload 0007 to 0014 and string slot 0002.
                                    If ReaderExecuteDetail.HasRows Then
                                        Do While ReaderExecuteDetail.Read
                                            ExecuteDetailCount += 1
                                            Dim StreamNumber = CType(ReaderExecuteDetail("StreamNumber"), Integer)
                                            VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(StreamNumber)
                                            ValuesForPC.Add(m_DoubleVariablesIndex)
                                            m_DoubleVariablesIndex += 1
                                            ReDim Preserve StreamNumbers(StreamNumbers.GetLength(0))
                                            StreamNumbers(StreamNumbers.GetLength(0) - 1) = StreamNumber

                                            Dim Location = CType(ReaderExecuteDetail("Location"), String)
                                            LogString.Append("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000"))
                                            LogString.Append("Location: ")
                                            LogString.AppendLine(Location)
                                            VariableNames.Add("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(True)
                                            ValuesToReturn.Add(Location)
                                            ValuesForPC.Add(-1)
                                            AddressList.Add("DownloadFormulaNames.Value" & m_StringVariablesStringArrayIndex.ToString("0000") & ".Value")
                                            SendArrayToPC.Add(VariableNames.Count - 1)
                                            m_StringVariablesStringArrayIndex += 1
                                            ' Converts the stored value, relative to BasePHR, into
                                            ' a weight: 5 with BasePHR 100 and BaseWeight 200
                                            ' gives 5 / 100 × 200 = 10. These are Doubles, so a
                                            ' BasePHR of 0 yields Infinity or NaN rather than an
                                            ' exception.
                                            Dim PHR = CType(ReaderExecuteDetail("PHR"), Double) / BasePHR * BaseWeight ' The DB stores % base used
                                            VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(PHR)
                                            ValuesForPC.Add(m_DoubleVariablesIndex)
                                            m_DoubleVariablesIndex += 1
                                            ReDim Preserve FlowErrors(FlowErrors.GetLength(0))
                                            FlowErrors(FlowErrors.GetLength(0) - 1) = PHR

                                            Dim CriticalFlowError = CType(ReaderExecuteDetail("CriticalFlowError"), Double)
                                            VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(CriticalFlowError)
                                            ValuesForPC.Add(m_DoubleVariablesIndex)
                                            m_DoubleVariablesIndex += 1

                                            Dim NonCriticalFlowError = CType(ReaderExecuteDetail("NonCriticalFlowError"), Double)
                                            VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(NonCriticalFlowError)
                                            ValuesForPC.Add(m_DoubleVariablesIndex)
                                            m_DoubleVariablesIndex += 1

                                            Dim Temperature = CType(ReaderExecuteDetail("Temperature"), Double)
                                            VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(Temperature)
                                            ValuesForPC.Add(m_DoubleVariablesIndex)
                                            m_DoubleVariablesIndex += 1

                                            Dim CriticalTemperatureError = CType(ReaderExecuteDetail("CriticalTemperatureError"), Double)
                                            VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(CriticalTemperatureError)
                                            ValuesForPC.Add(m_DoubleVariablesIndex)
                                            m_DoubleVariablesIndex += 1

                                            Dim NonCriticalTemperatureError = CType(ReaderExecuteDetail("NonCriticalTemperatureError"), Double)
                                            VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(NonCriticalTemperatureError)
                                            ValuesForPC.Add(m_DoubleVariablesIndex)
                                            m_DoubleVariablesIndex += 1

                                            Dim TimeDelay = CType(ReaderExecuteDetail("TimeDelay"), Double)
                                            VariableNames.Add("FormulaDownload.Value" & m_DoubleVariablesIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(TimeDelay)
                                            ValuesForPC.Add(m_DoubleVariablesIndex)
                                            m_DoubleVariablesIndex += 1
                                        Loop
                                        ' Back-fills the count placeholder, so three detail rows
                                        ' put 3 into FormulaDownload.Value0001. With no rows, the
                                        ' 0 stored earlier remains.
                                        ValuesToReturn(ExecuteDetailPosition) = ExecuteDetailCount
                                    End If
                                    Try
                                        If ReaderExecuteDetail IsNot Nothing Then ReaderExecuteDetail.Close()
                                    Catch ex As Exception
                                    End Try

                                    ' The fall-plate array address is added whether or not a
                                    ' fall-plate row exists.
                                    AddressList.Add("FallPlateDownload.Array.Value")
                                    SendArrayToPC.Add(-1)

                                    'Read Execute Fall Plates
                                    MySqlCmdStr = "SELECT "
                                    MySqlCmdStr &= "*"
                                    MySqlCmdStr &= " FROM ExecuteFallPlates"
                                    MySqlCmdStr &= " WHERE ExecuteID = " & ExecuteID.ToString("0")
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues: VisionarySchedule: ReadCmdString for ExecuteFallPlates: " & MySqlCmdStr)

                                    ReaderExecuteFallPlates = Nothing
                                    If m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable.ContainsKey(m_ConnectionString) Then
                                        Dim sqlConn As ClassSQLDatabaseConnection = CType(m_OPCSystemsDatabase.RecipeDatabaseConnectionsHastable(m_ConnectionString), ClassSQLDatabaseConnection)
                                        sqlConn.SetDBConnNameState(m_InstanceGUID, False)
                                        Dim ReadRecordCmd As New SqlCommand(MySqlCmdStr, sqlConn.SQLCn)
                                        ReaderExecuteFallPlates = ReadRecordCmd.ExecuteReader
                                    End If

                                    ' Only the first fall-plate row is used: Setpoint01 to
                                    ' Setpoint07 fill FallPlateDownload 0000 to 0006. Without a
                                    ' row, no fall-plate values are sent.
                                    If ReaderExecuteFallPlates.HasRows Then
                                        ReaderExecuteFallPlates.Read()
                                        For I = 1 To 7
                                            Dim ToAdd = CType(ReaderExecuteFallPlates("Setpoint" & I.ToString("00")), Double)
                                            VariableNames.Add("FallPlateDownload.Value" & m_FallPlateDownloadIndex.ToString("0000") & ".Value")
                                            MarkAsChanged.Add(False)
                                            ValuesToReturn.Add(ToAdd)
                                            ValuesForPC.Add(m_FallPlateDownloadIndex)
                                            m_FallPlateDownloadIndex += 1
                                        Next
                                    End If
                                    Try
                                        If ReaderExecuteFallPlates IsNot Nothing Then ReaderExecuteFallPlates.Close()
                                    Catch ex As Exception
                                    End Try

                                    SyncLock m_DataToReturnQueue
                                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "Finished ReadValues")
                                        m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                                        Dim AR(0) As Object
                                        ' The payload matches the other special reads, plus
                                        ' ExecuteIDForLog as the eleventh field.
                                        m_DataToReturnQueue.Enqueue(New Object() {AR, CompleteRead, m_LastOpenIndex, CInt(m_ConnectionState), VariableNames.ToArray, MarkAsChanged.ToArray, ValuesToReturn.ToArray, ValuesForPC.ToArray, AddressList.ToArray, SendArrayToPC.ToArray, ExecuteIDForLog})
                                    End SyncLock
                                    NewDataAvialble = True
                                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                                    ' The collected string trace is logged only after the result
                                    ' has been queued.
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, LogString.ToString)
                                    Exit Sub
                                Catch ex As Exception
                                    ' Any error in the schedule read returns Failure code 7 and
                                    ' closes all three readers. None of the partly built lists are
                                    ' sent.
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: VisionarySchedule: Exception: " & ex.Message)
                                    If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " ReadValues: VisionarySchedule: Exception: " & ex.Message)
                                    SyncLock m_DataToReturnQueue
                                        m_DataToReturnQueue.Enqueue("Failure")
                                        m_DataToReturnQueue.Enqueue(New Object() {7, m_LastOpenIndex, CInt(m_ConnectionState)})
                                    End SyncLock
                                    Try
                                        If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                                        If ReaderExecuteDetail IsNot Nothing Then ReaderExecuteDetail.Close()
                                        If ReaderExecuteFallPlates IsNot Nothing Then ReaderExecuteFallPlates.Close()
                                    Catch ex2 As Exception
                                    End Try
                                    NewDataAvialble = True
                                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                                    Exit Sub
                                End Try
                            End If
                        Else
                            ' Ordinary SQL Server read with the same per-row rules as the MySQL
                            ' loop. Values are read by ordinal, a DBNull is either mapped or fatal
                            ' with code 7 (latch 25), and other field errors clear CompleteRead
                            ' (latch 26).
                            Do While SQLServerDataReader.Read
                                Dim ValuesToReturn(m_NumberOfFields - 1) As Object
                                For I = 0 To m_NumberOfFields - 1
                                    Try
                                        If SQLServerDataReader(I) Is System.DBNull.Value Then
                                            If m_SkipNullDBValues Then
                                                ValuesToReturn(I) = Nothing
                                            Else
                                                If m_LogRecipes Then
                                                    Try
                                                        LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown from field " & m_FieldNames(I))
                                                    Catch exN As Exception
                                                        LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown")
                                                    End Try
                                                End If
                                                m_SystemError25 = True
                                                Try
                                                    LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 25, "Database value is null (Empty) Field Name is unknown from field " & m_FieldNames(I), False, False, "", New StackFrame(0, True))
                                                Catch exinner As Exception
                                                    LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 25, "Database value is null (Empty) Field Name is unknown", False, False, "", New StackFrame(0, True))
                                                End Try
                                                SyncLock m_DataToReturnQueue
                                                    m_DataToReturnQueue.Enqueue("Failure")
                                                    m_DataToReturnQueue.Enqueue(New Object() {7, m_LastOpenIndex, CInt(m_ConnectionState)})
                                                End SyncLock
                                                Try
                                                    If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                                                Catch ex As Exception
                                                End Try
                                                NewDataAvialble = True
                                                m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                                                Exit Sub
                                            End If
                                        Else
                                            If m_SystemError25 = True Then
                                                m_SystemError25 = False
                                                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 25, "Database value is OK", False, False, "")
                                            End If
                                            ValuesToReturn(I) = SQLServerDataReader(I)
                                        End If
                                        If m_SystemError26 = True Then
                                            m_SystemError26 = False
                                            LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 26, "OK", False, False, "")
                                        End If
                                    Catch ex As Exception
                                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Exception: " & ex.Message)
                                        m_SystemError26 = True
                                        LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 26, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                        If TimeStampIsUTC Then
                                            ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, False)
                                        Else
                                            ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.Now, 0, False, False)
                                        End If
                                        SyncLock OASAlarms.AlarmsToProcessQueue
                                            OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm)
                                        End SyncLock
                                        CompleteRead = False
                                        Exit Try
                                    End Try
                                Next
                                rtnData.Add(ValuesToReturn)
                            Loop
                            If SQLServerDataReader IsNot Nothing Then SQLServerDataReader.Close()
                        End If

                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                        ' The Oracle read follows the same per-row rules, using latches 27 and 28.
                        Do While OracleDataReader.Read
                            Dim ValuesToReturn(m_NumberOfFields - 1) As Object
                            For I = 0 To m_NumberOfFields - 1
                                Try
                                    If OracleDataReader(I) Is System.DBNull.Value Then
                                        If m_SkipNullDBValues Then
                                            ValuesToReturn(I) = Nothing
                                        Else
                                            If m_LogRecipes Then
                                                Try
                                                    LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown from field " & m_FieldNames(I))
                                                Catch exN As Exception
                                                    LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown")
                                                End Try
                                            End If
                                            m_SystemError27 = True
                                            Try
                                                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 27, "Database value is null (Empty) Field Name is unknown from field " & m_FieldNames(I), False, False, "", New StackFrame(0, True))
                                            Catch exinner As Exception
                                                LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 27, "Database value is null (Empty) Field Name is unknown", False, False, "", New StackFrame(0, True))
                                            End Try
                                            SyncLock m_DataToReturnQueue
                                                m_DataToReturnQueue.Enqueue("Failure")
                                                m_DataToReturnQueue.Enqueue(New Object() {7, m_LastOpenIndex, CInt(m_ConnectionState)})
                                            End SyncLock
                                            Try
                                                If OracleDataReader IsNot Nothing Then OracleDataReader.Close()
                                            Catch ex As Exception
                                            End Try
                                            NewDataAvialble = True
                                            m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                                            Exit Sub
                                        End If
                                    Else
                                        If m_SystemError27 = True Then
                                            m_SystemError27 = False
                                            LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 27, "Database value is OK", False, False, "")
                                        End If
                                        ValuesToReturn(I) = OracleDataReader(I)
                                    End If
                                    If m_SystemError28 = True Then
                                        m_SystemError28 = False
                                        LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 28, "OK", False, False, "")
                                    End If
                                Catch ex As Exception
                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Exception: " & ex.Message)
                                    m_SystemError28 = True
                                    LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 28, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    If TimeStampIsUTC Then
                                        ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, False)
                                    Else
                                        ReadAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & ex.Message, True, 0, Date.Now, 0, False, False)
                                    End If
                                    SyncLock OASAlarms.AlarmsToProcessQueue
                                        OASAlarms.AlarmsToProcessQueue.Enqueue(ReadAlarm)
                                    End SyncLock
                                    CompleteRead = False
                                    Exit Try
                                End Try
                            Next
                            rtnData.Add(ValuesToReturn)
                        Loop
                        If OracleDataReader IsNot Nothing Then OracleDataReader.Close()
                    End If

                    ' Payload {rows, CompleteRead, m_LastOpenIndex, CInt(state)}, where rows is
                    ' the list of per-row arrays and may be empty.
                    SyncLock m_DataToReturnQueue
                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "Finished ReadValues")
                        m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                        m_DataToReturnQueue.Enqueue(New Object() {rtnData.ToArray, CompleteRead, m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True

                Catch ex As Exception
                    ' An error outside the per-field handlers, such as a reader failing partway
                    ' through, still answers with ReadValuesReturned, but with no rows.
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "**** Error: ReadValues Exception: " & ex.Message)

                    SyncLock m_DataToReturnQueue
                        m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                        m_DataToReturnQueue.Enqueue(New Object() {Array.Empty(Of Object), CompleteRead, m_LastOpenIndex, CInt(m_ConnectionState)})
                    End SyncLock
                    NewDataAvialble = True
                    m_OPCSystemsDatabase.ThereIsRecipeDataToReturn = True
                End Try
            End If

            If m_SystemError29 = True Then
                m_SystemError29 = False
                LogSystemError(LogLevels.Normal, False, "Recipe", m_Name, "DB Read Values", 29, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' Errors outside every inner handler, such as a missing or wrongly typed argument, are
            ' only logged under latch 29, and no message is queued for the caller.
            m_SystemError29 = True
            LogSystemErrorWithStack(LogLevels.Normal, True, "Recipe", m_Name, "DB Read Values", 29, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub


End Class
