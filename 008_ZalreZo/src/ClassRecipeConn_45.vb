' Runs recipe commands for one recipe instance: it opens and closes a database connection through
' a provider object, reads rows into arrays of values, deletes queued records, and archives a
' finished download on SQL Server. SetData is the entry point. It walks pairs of command name and
' argument array and calls the matching private method, one after another. No command returns a
' value directly. Each result is pushed onto m_DataToReturnQueue as a tag string followed by an
' Object array, and both NewDataAvialble and the shared ThereIsRecipeDataToReturn_45 flag are
' raised; GetDataToReturn later drains that queue behind the instance GUID. OpenConnection must
' run first, because ReadValues and DeleteRecord use the provider object and the table, field and
' provider settings it stores.
Imports MongoDB.Bson
Imports MongoDB.Driver

''' <summary>
''' The fields below are written mainly by OpenConnection and read by the other commands. ReadValues
''' can overwrite m_Name, and every command reads or changes m_ConnectionState.
''' </summary>
Friend Class ClassRecipeConn_45
    Inherits ClassEnumerations_45

    '*******************************************************************************************************************************************
    Dim m_Name As String
    Public ReadOnly Property Name() As String
        Get
            Return (m_Name)
        End Get
    End Property
    ''' <summary>
    ''' Fixed by the constructor. GetDataToReturn puts it as the first element of every array it
    ''' returns.
    ''' </summary>
    Dim m_InstanceGUID As String
    ''' <summary>
    ''' Compared by OpenConnection's reuse check. SuccessfulDownload also uses it as the key into
    ''' RecipeDatabaseConnectionsHastable_45, and an empty value makes that method skip archiving.
    ''' </summary>
    Dim m_ConnectionString As String
    ''' <summary>
    ''' Chooses the branches in ReadValues and DeleteRecord. It can hold InfluxDBv2, which
    ''' OpenConnection sets from the V2 flag and not from the provider mapping.
    ''' </summary>
    Dim m_Provider As DBProviderTypes_45
    Dim m_ServerName As String
    Dim m_Database As String
    Dim m_TableName As String          'fully qualified for MSAccess and ODBC Drivers
    Dim m_TableNameComplete As String 'fully qualified for SQLServer
    Dim m_CleanTableName As String 'Used for Backplane, MTConnect
    Dim m_localPort As Integer = 0 'Used for ModbusTCP
    ''' <summary>
    ''' Its length becomes m_NumberOfFields, so it fixes how wide every row array returned by
    ''' ReadValues is.
    ''' </summary>
    Dim m_FieldNames() As String
    Dim m_FieldDataType() As ClassOASProperties.DataTypeDBTypes
    ''' <summary>
    ''' Width of each returned row; zero until the first OpenConnection.
    ''' </summary>
    Dim m_NumberOfFields As Integer = 0
    Dim m_Url As String
    Dim m_SecretKey As String
    ''' <summary>
    ''' The defaults on these settings hold only until the first OpenConnection overwrites them with
    ''' the request's values.
    ''' </summary>
    Dim m_AmazonRegion As String = "us-east-2"
    Dim m_Cluster As String = ""
    Dim m_AccessKey As String = ""
    Dim m_EnableSSL As Boolean = False
    Dim m_SSLCertificate As String = ""
    Dim m_SSLKey As String = ""
    Dim m_InfluxDBOrg As String = ""
    Dim m_MongoDBSrv As Boolean = False
    Dim m_UserName As String
    Dim m_Password As String
    Dim m_OpenConnectionString As String
    Dim m_OpenUserName As String
    Dim m_OpenPassword As String
    ''' <summary>
    ''' Moves between Closed, Pending and Open. Every reply payload carries its enum value minus one
    ''' as the last element.
    ''' </summary>
    Dim m_ConnectionState As ConnectionStateTypes_45 = ConnectionStateTypes_45.Closed
    Dim m_LastCompleteState As ConnectionStateTypes_45 = ConnectionStateTypes_45.Closed
    ''' <summary>
    ''' Set True after each enqueue and cleared by GetDataToReturn before it drains the queue.
    ''' </summary>
    Friend NewDataAvialble As Boolean = False
    ''' <summary>
    ''' Holds alternating entries: a tag string ("ConnectionState", "SetConfirmation", "Failure",
    ''' "ReadValuesReturned"), then that tag's payload array. Every writer and the reader lock on
    ''' the queue object itself.
    ''' </summary>
    Friend m_DataToReturnQueue As New Queue
    Dim m_KeepDBConnectionOpen As Boolean
    Dim m_SkipNullDBValues As Boolean
    ''' <summary>
    ''' Taken from element 11 of an OpenConnection request and copied into m_LastOpenIndex. Every
    ''' reply echoes m_LastOpenIndex as one of its payload elements.
    ''' </summary>
    Dim m_OpenIndex As Integer = 0
    ''' <summary>
    ''' Is -1 until an OpenConnection request is processed, so replies sent before any open carry
    ''' -1.
    ''' </summary>
    Dim m_LastOpenIndex As Integer = -1
    ''' <summary>
    ''' Created by ClassCommon_45.SetProvider from the provider name. ReadValues and DeleteRecord
    ''' cast it to the MongoDB or InfluxDB v2 class when m_Provider selects those.
    ''' </summary>
    Private localNoSQLDatabaseConnection As ClassNoSQLDatabaseConnection_45 = Nothing
    ''' <summary>
    ''' Name of the provider used to create localNoSQLDatabaseConnection. OpenConnection compares it
    ''' so the object is rebuilt only when the provider changes.
    ''' </summary>
    Private m_LastSetProvider As String = ""

    Public ReadOnly Property ConnectionState() As ConnectionStateTypes_45
        Get
            Return (m_ConnectionState)
        End Get
    End Property

    Public ReadOnly Property LastCompleteState() As ConnectionStateTypes_45
        Get
            Return (m_LastCompleteState)
        End Get
    End Property

    Public Delegate Sub OpenMethod()

    '*******************************************************************************************************************************************
    Friend Function GetDataToReturn() As Object
        ' Returns everything queued since the last call as one flat array: the GUID, then tag,
        ' payload, tag, payload, in enqueue order. With an empty queue it still returns a
        ' one-element array holding the GUID; it returns Nothing only on an exception.
        Try
            ' Cleared before the drain, not after. If another thread enqueues after the drain and
            ' sets the flag again, that signal is not wiped out.
            NewDataAvialble = False
            Dim tmpList As New List(Of Object)
            tmpList.Add(m_InstanceGUID)
            ' The lock is held for the whole drain, so a tag and its payload, which are enqueued
            ' under one lock, never get split between two calls.
            SyncLock m_DataToReturnQueue
                While m_DataToReturnQueue.Count > 0
                    tmpList.Add(m_DataToReturnQueue.Dequeue())
                End While
            End SyncLock
            ' For example, with one ConnectionState reply queued the result is {GUID,
            ' "ConnectionState", {index, state - 1}}.
            Return tmpList.ToArray
        Catch ex As Exception
            If m_LogErrors Then LogError("Recipe: GetDataToReturn: Main Exception: " + ex.Message)
        End Try
        Return Nothing
    End Function

    '*******************************************************************************************************************************************
    Friend Sub SetData(objectValues() As Object)
        ' Dispatches the commands in the order they appear. Each command finishes, including any
        ' database round trip, before the next one starts. An exception anywhere stops the rest of
        ' the batch and is only logged.
        Try
            'Commands from OAS Mangager to be queued for processing by the SubProcesses
            If objectValues Is Nothing Then Return
            ' "/" is floating division here, so the count is length / 2 converted to Integer. Four
            ' elements give two commands. A single element gives 0.5, which rounds to 0, so
            ' nothing runs.
            Dim numberOfCommands As Integer = objectValues.GetLength(0) / 2
            If numberOfCommands < 1 Then Return
            Dim Kount As Integer = 0
            ' Kount steps through the array two at a time: even slots hold the command name and
            ' odd slots hold that command's own argument array.
            For i As Integer = 0 To numberOfCommands - 1
                Dim cmdType As String = objectValues(Kount)
                Kount += 1
                Dim cmdValues() As Object = objectValues(Kount)
                Kount += 1
                ' Names that are not listed fall into the empty Case Else and are skipped with no
                ' reply. Matching is case-sensitive.
                Select Case cmdType
                    Case "CloseConnection"
                        CloseConnection()
                        If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SetData: CloseConnection")
                    Case "OpenConnection"
                        OpenConnection(cmdValues)
                        If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SetData: OpenConnection")
                    Case "ReadValues"
                        ReadValues(cmdValues)
                        If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SetData: ReadValues")
                    Case "DeleteRecord"
                        DeleteRecord(cmdValues)
                        If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SetData: DeleteRecord")
                    Case "SuccessfulDownload" 'SelectString 
                        SuccessfulDownload(cmdValues)
                        If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SetData: SuccessfulDownload")
                    Case Else
                End Select
            Next
        Catch ex As Exception
            If m_LogErrors Then LogError("Recipe: SetData: Main Exception: " + ex.Message)
        End Try
    End Sub

    '*******************************************************************************************************************************************
    Private Sub SuccessfulDownload(ObjectValues() As Object)
        ' Archives one finished download and empties its queue tables. It copies the selected
        ' master row into DownloadedMaster, then the ExecuteDetail rows into DownloadedDetail,
        ' then the first ExecuteFallPlates row into DownloadedFallPlates, and deletes the source
        ' rows in that order. It always ends with a SetConfirmation reply and an update of the
        ' QueueDelete alarm: active with False on failure, cleared with True on success.
        Try
            If ObjectValues Is Nothing Then Return
            If ObjectValues.GetLength(0) < 1 Then Return

            ' Caller-supplied query that selects the master record. Only the first row it returns
            ' is used.
            Dim selectString As String = ObjectValues(0)
            Dim myAlarm As ClassAlarmToProcess
            Try
                ' With an empty connection string, nothing is archived and execution goes straight
                ' to the success tail below.
                If m_ConnectionString <> "" Then
                    ' This method uses the SQL Server connection stored in the shared table under
                    ' this connection string, not the provider object created by OpenConnection.
                    If RecipeDatabaseConnectionsHastable_45.ContainsKey(m_ConnectionString) Then
                        Dim sqlConnection As ClassSQLDatabaseConnection_45 = RecipeDatabaseConnectionsHastable_45(m_ConnectionString)
                        sqlConnection.SetDBConnNameState(m_InstanceGUID, False)
                        Try
                            ' The adapter keeps this select text so that the command builder
                            ' created later can derive a DELETE for the master row.
                            Dim executeMasterDataAdapter As New Microsoft.Data.SqlClient.SqlDataAdapter(selectString, sqlConnection.SQLCn)
                            Dim executeMasterDataset As New DataSet
                            ' FillSchema loads key information before Fill. The SqlCommandBuilder
                            ' needs those key columns to generate DELETE statements, which is why
                            ' the failure alarm asks for a primary index.
                            executeMasterDataAdapter.FillSchema(executeMasterDataset, SchemaType.Source, m_TableNameComplete)
                            executeMasterDataAdapter.Fill(executeMasterDataset, m_TableNameComplete)
                            Dim cmdExecute As Microsoft.Data.SqlClient.SqlCommand
                            'Insert into DownloadMaster to hhistorize completed download
                            Dim master_ExecuteID As Integer = executeMasterDataset.Tables(0).Rows(0).Item("ExecuteID")
                            ' Each Item is converted implicitly to the declared type. An empty
                            ' result set (Rows(0)) or a DBNull value throws here, which leads to
                            ' the failure path with a False confirmation.
                            Dim master_RunNumber As Integer = executeMasterDataset.Tables(0).Rows(0).Item("RunNumber")
                            Dim master_FormulaName As String = executeMasterDataset.Tables(0).Rows(0).Item("FormulaName")
                            Dim master_ProductCode As String = executeMasterDataset.Tables(0).Rows(0).Item("ProductCode")
                            Dim master_BaseWeight As Double = executeMasterDataset.Tables(0).Rows(0).Item("BaseWeight")
                            Dim master_BasePHR As Double = executeMasterDataset.Tables(0).Rows(0).Item("BasePHR")
                            Dim master_CutLength As Double = executeMasterDataset.Tables(0).Rows(0).Item("CutLength")
                            Dim master_Width As Double = executeMasterDataset.Tables(0).Rows(0).Item("Width")
                            Dim master_RunLength As Double = executeMasterDataset.Tables(0).Rows(0).Item("RunLength")
                            Dim master_ConveyorSpeed As Double = executeMasterDataset.Tables(0).Rows(0).Item("ConveyorSpeed")
                            Dim master_MixerSpeed As Double = executeMasterDataset.Tables(0).Rows(0).Item("MixerSpeed")
                            Dim master_AdjustedIndex As Double = executeMasterDataset.Tables(0).Rows(0).Item("AdjustedIndex")
                            Dim master_PctMDI As Double = executeMasterDataset.Tables(0).Rows(0).Item("PctMDI")
                            ' One command object is reused for every INSERT. Its text and
                            ' parameters are replaced before each execute.
                            cmdExecute = New Microsoft.Data.SqlClient.SqlCommand
                            cmdExecute.Connection = sqlConnection.SQLCn
                            Dim downloadTime As DateTime
                            ' TimeStampIsUTC chooses the clock for the DateAndTime column, and
                            ' every alarm timestamp in this class follows the same switch.
                            If TimeStampIsUTC Then
                                downloadTime = DateTime.UtcNow
                            Else
                                downloadTime = DateTime.Now
                            End If
                            ' Text columns go in as parameters. The timestamp, written as
                            ' MM/dd/yyyy HH:mm:ss, and all numbers are placed in the SQL text with
                            ' ToString(), using the invariant culture for the timestamp and decimals.
                            Dim updateString As String = "INSERT DownloadedMaster " +
                                    "(DateAndTime, RunNumber, FormulaName, ProductCode, BaseWeight, BasePHR, CutLength, Width, " +
                                    "RunLength, ConveyorSpeed, MixerSpeed, AdjustedIndex, PctMDI) " +
                                    "VALUES ('" + downloadTime.ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) +
                                    "', " + master_RunNumber.ToString() +
                                    ", @FormulaName" +
                                    ", @ProductCode" +
                                    ", " + master_BaseWeight.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + master_BasePHR.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + master_CutLength.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + master_Width.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + master_RunLength.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + master_ConveyorSpeed.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + master_MixerSpeed.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + master_AdjustedIndex.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + master_PctMDI.ToString(Globalization.CultureInfo.InvariantCulture) +
                                ")"
                            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload UpdateString 1:" + updateString)
                            ' Logged before execution, so a failing INSERT still leaves its text
                            ' in the recipe log.
                            cmdExecute.CommandText = updateString
                            cmdExecute.Parameters.Clear()
                            ' The @FormulaName and @ProductCode placeholders in the text are bound
                            ' here. The Clear first drops anything left over from an earlier use
                            ' of the command.
                            cmdExecute.Parameters.AddWithValue("@FormulaName", master_FormulaName)
                            cmdExecute.Parameters.AddWithValue("@ProductCode", master_ProductCode)
                            cmdExecute.ExecuteNonQuery()

                            'Insert into DownloadedDetail to historiaze completed download
                            selectString = "SELECT * FROM ExecuteDetail WHERE ExecuteID = " + master_ExecuteID.ToString("0")
                            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload SelectString 2:" + selectString)
                            ' A second adapter keeps this detail select so its own command builder
                            ' can delete exactly these rows afterwards. The ExecuteID is formatted
                            ' with "0", so 42 becomes "42".
                            Dim executeDetailDataAdapter As New Microsoft.Data.SqlClient.SqlDataAdapter(selectString, sqlConnection.SQLCn)
                            Dim executeDetailDataset As New DataSet
                            executeDetailDataAdapter.FillSchema(executeDetailDataset, SchemaType.Source, "ExecuteDetail")
                            executeDetailDataAdapter.Fill(executeDetailDataset, "ExecuteDetail")
                            ' Each detail row is inserted with the master's RunNumber, which links
                            ' the archived detail rows to the archived master row.
                            If executeDetailDataset.Tables(0).Rows.Count > 0 Then
                                For RowNum As Integer = 0 To executeDetailDataset.Tables(0).Rows.Count - 1
                                    Dim streamNumber As Integer = executeDetailDataset.Tables(0).Rows(RowNum).Item("StreamNumber")
                                    Dim location As String = executeDetailDataset.Tables(0).Rows(RowNum).Item("Location")
                                    Dim phr As Double = executeDetailDataset.Tables(0).Rows(RowNum).Item("PHR")
                                    Dim criticalFlowError As Double = executeDetailDataset.Tables(0).Rows(RowNum).Item("CriticalFlowError")
                                    Dim nonCriticalFlowError As Double = executeDetailDataset.Tables(0).Rows(RowNum).Item("NonCriticalFlowError")
                                    Dim temperature As Double = executeDetailDataset.Tables(0).Rows(RowNum).Item("Temperature")
                                    Dim criticalTemperatureError As Double = executeDetailDataset.Tables(0).Rows(RowNum).Item("CriticalTemperatureError")
                                    Dim nonCriticalTemperatureError As Double = executeDetailDataset.Tables(0).Rows(RowNum).Item("NonCriticalTemperatureError")
                                    Dim timeDelay As Double = executeDetailDataset.Tables(0).Rows(RowNum).Item("TimeDelay")
                                    ' Text is rebuilt from scratch for every row; only Location
                                    ' goes in as a parameter.
                                    updateString = "INSERT DownloadedDetail " +
                                        "(RunNumber, StreamNumber, Location, PHR, CriticalFlowError, NonCriticalFlowError, Temperature, " +
                                        "CriticalTemperatureError, NonCriticalTemperatureError, TimeDelay) "
                                    updateString += "VALUES (" + master_RunNumber.ToString() +
                                        ", " + streamNumber.ToString() +
                                        ", @Location" +
                                        ", " + phr.ToString(Globalization.CultureInfo.InvariantCulture) +
                                        ", " + criticalFlowError.ToString(Globalization.CultureInfo.InvariantCulture) +
                                        ", " + nonCriticalFlowError.ToString(Globalization.CultureInfo.InvariantCulture) +
                                        ", " + temperature.ToString(Globalization.CultureInfo.InvariantCulture) +
                                        ", " + criticalTemperatureError.ToString(Globalization.CultureInfo.InvariantCulture) +
                                        ", " + nonCriticalTemperatureError.ToString(Globalization.CultureInfo.InvariantCulture) +
                                        ", " + timeDelay.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ")"
                                    If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload Detail UpdateString 2:" + updateString)
                                    cmdExecute.CommandText = updateString
                                    ' Clear is needed because the command still holds the master's
                                    ' two parameters from the previous execute.
                                    cmdExecute.Parameters.Clear()
                                    cmdExecute.Parameters.AddWithValue("@Location", location)
                                    cmdExecute.ExecuteNonQuery()
                                Next
                            End If
                            ' A delete failure here is logged but does not stop the method. The
                            ' FallPlates step and the master delete still run, and the final
                            ' confirmation can still be True.
                            Dim deletedRecords As Integer = 0
                            Try
                                ' Build Command object to update database
                                Dim objDataCmdBuilder As New Microsoft.Data.SqlClient.SqlCommandBuilder(executeDetailDataAdapter)
                                ' Delete only marks row 0. Update sends the DELETE and, on
                                ' success, accepts the change, which takes the row out of Rows.
                                ' That is how Count reaches zero. Three detail rows give three
                                ' passes and deletedRecords = 3. A failed Update throws out of the
                                ' loop.
                                While executeDetailDataset.Tables(0).Rows.Count > 0
                                    executeDetailDataset.Tables("ExecuteDetail").Rows(0).Delete()
                                    executeDetailDataAdapter.Update(executeDetailDataset, "ExecuteDetail")
                                    deletedRecords += 1
                                End While
                            Catch ex As Exception
                                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: SuccessDownload Error, could not delete ExecuteDetail record:" + ex.Message)
                                If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " SuccessDownload Error, could not delete ExecuteDetail record:" + ex.Message)
                            End Try
                            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload " + deletedRecords.ToString() + " ExecuteDetail records deleted")

                            'Insert into DownloadedFallPlates to historiaze completed download
                            selectString = "SELECT * FROM ExecuteFallPlates WHERE ExecuteID = " + master_ExecuteID.ToString("0")
                            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload SelectString 3:" + selectString)
                            ' The same pattern as the detail step: a dedicated adapter and dataset
                            ' so the matched FallPlates rows can be deleted through a command
                            ' builder.
                            Dim executeFallPlatesDataAdapter As New Microsoft.Data.SqlClient.SqlDataAdapter(selectString, sqlConnection.SQLCn)
                            Dim executeFallPlatesDataset As New DataSet
                            executeFallPlatesDataAdapter.FillSchema(executeFallPlatesDataset, SchemaType.Source, "ExecuteFallPlates")
                            executeFallPlatesDataAdapter.Fill(executeFallPlatesDataset, "ExecuteFallPlates")
                            ' Only the first matching row's seven setpoints are copied. With no
                            ' rows, nothing is inserted, and the delete loop below does nothing.
                            If executeFallPlatesDataset.Tables(0).Rows.Count > 0 Then
                                Dim setpoint01 As Double = executeFallPlatesDataset.Tables(0).Rows(0).Item("Setpoint01")
                                Dim setpoint02 As Double = executeFallPlatesDataset.Tables(0).Rows(0).Item("Setpoint02")
                                Dim setpoint03 As Double = executeFallPlatesDataset.Tables(0).Rows(0).Item("Setpoint03")
                                Dim setpoint04 As Double = executeFallPlatesDataset.Tables(0).Rows(0).Item("Setpoint04")
                                Dim setpoint05 As Double = executeFallPlatesDataset.Tables(0).Rows(0).Item("Setpoint05")
                                Dim setpoint06 As Double = executeFallPlatesDataset.Tables(0).Rows(0).Item("Setpoint06")
                                Dim setpoint07 As Double = executeFallPlatesDataset.Tables(0).Rows(0).Item("Setpoint07")
                                updateString = "INSERT DownloadedFallPlates " +
                                    "(RunNumber, Setpoint01, Setpoint02, Setpoint03, Setpoint04, Setpoint05, Setpoint06, Setpoint07) "
                                updateString += "VALUES (" + master_RunNumber.ToString() +
                                    ", " + setpoint01.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + setpoint02.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + setpoint03.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + setpoint04.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + setpoint05.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + setpoint06.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ", " + setpoint07.ToString(Globalization.CultureInfo.InvariantCulture) +
                                    ")"
                                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload FallPlates UpdateString 3:" + updateString)
                                cmdExecute.CommandText = updateString
                                ' Clears the @Location parameter left by the detail loop; this
                                ' INSERT has no parameters.
                                cmdExecute.Parameters.Clear()
                                cmdExecute.ExecuteNonQuery()
                            End If
                            Try
                                ' Counter is reused, so the logged total covers only the
                                ' FallPlates rows.
                                deletedRecords = 0
                                ' Build Command object to update database
                                Dim objDataCmdBuilder As New Microsoft.Data.SqlClient.SqlCommandBuilder(executeFallPlatesDataAdapter)
                                ' Same delete-and-update loop as the detail rows: each pass
                                ' removes one accepted row until the table is empty.
                                While executeFallPlatesDataset.Tables(0).Rows.Count > 0
                                    executeFallPlatesDataset.Tables("ExecuteFallPlates").Rows(0).Delete()
                                    executeFallPlatesDataAdapter.Update(executeFallPlatesDataset, "ExecuteFallPlates")
                                    deletedRecords += 1
                                End While
                            Catch ex As Exception
                                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload Error, could not delete ExecuteFallPlates record:" + ex.Message)
                                If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " SuccessDownload Error, could not delete ExecuteFallPlates record:" + ex.Message)
                            End Try
                            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload " + deletedRecords.ToString() + " ExecuteFallPlates records deleted")

                            'Delete ExecuteMaster Record
                            Try
                                deletedRecords = 0
                                ' Build Command object to update database
                                Dim objDataCmdBuilder As New Microsoft.Data.SqlClient.SqlCommandBuilder(executeMasterDataAdapter)
                                ' The master dataset was filled under m_TableNameComplete, so the
                                ' row is found by that name. The builder generates the DELETE from
                                ' the caller's original select.
                                executeMasterDataset.Tables(m_TableNameComplete).Rows(0).Delete()
                                executeMasterDataAdapter.Update(executeMasterDataset, m_TableNameComplete)
                                deletedRecords += 1
                            Catch ex As Exception
                                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: SuccessDownload Error, could not delete ExecuteMaster record:" + ex.Message)
                                If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " SuccessDownload Error, could not delete ExecuteMaster record:" + ex.Message)
                            End Try
                            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "SuccessDownload " + deletedRecords.ToString() + " ExecuteMaster records deleted")

                            'advance row number: the True confirmation is queued below

                        Catch ex As Exception
                            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: SuccessDownload Error:" + ex.Message)
                            If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " SuccessDownload Error:" + ex.Message)
                            ' Failure in any archiving step, except the three guarded deletes,
                            ' ends here. It raises the QueueDelete alarm as active, queues a False
                            ' confirmation, and returns so the success tail is skipped.
                            If TimeStampIsUTC Then
                                myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, DateTime.UtcNow, 0, False, False)
                            Else
                                myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, DateTime.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(myAlarm)
                            End SyncLock
                            SyncLock m_DataToReturnQueue
                                m_DataToReturnQueue.Enqueue("SetConfirmation")
                                ' Payload is {success flag, m_LastOpenIndex, state - 1}, the same
                                ' shape used by DeleteRecord.
                                m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, m_ConnectionState - 1})
                            End SyncLock
                            NewDataAvialble = True
                            ThereIsRecipeDataToReturn_45 = True
                            ' Without this Return, execution would fall through to the tail that
                            ' clears the alarm and reports success.
                            Return
                        End Try
                    Else
                        ' Reached when the connection string is set but has no entry in the shared
                        ' connection table. It is treated as a failed archive.
                        If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: SuccessDownload, but could not delete Queued record: Database connection was not open")
                        If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " SuccessDownload, but could not delete Queued record: Database connection was not open")
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, DateTime.UtcNow, 0, False, False)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, DateTime.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                        SyncLock m_DataToReturnQueue
                            m_DataToReturnQueue.Enqueue("SetConfirmation")
                            m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, m_ConnectionState - 1})
                        End SyncLock
                        NewDataAvialble = True
                        ThereIsRecipeDataToReturn_45 = True
                        Return
                    End If
                End If

                ' An empty connection string or a completed archive reaches here. It clears the QueueDelete
                ' alarm (active flag False) and queues a True confirmation.
                If TimeStampIsUTC Then
                    ' The same alarm name as the failure paths, so this clears any earlier failure
                    ' alarm for this recipe.
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", False, 0, DateTime.UtcNow, 0, False, False)
                Else
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", False, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(myAlarm)
                End SyncLock
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("SetConfirmation")
                    m_DataToReturnQueue.Enqueue(New Object() {True, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
            Catch ex As Exception
                ' Catches failures outside the SQL block, such as a failed lookup in the shared
                ' connection table. It reports them the same way as the other failures.
                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: SuccessDownload, but could not delete Queued record: " + ex.Message)
                If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " SuccessDownload, but could not delete Queued record: " + ex.Message)
                If TimeStampIsUTC Then
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, DateTime.UtcNow, 0, False, False)
                Else
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(myAlarm)
                End SyncLock
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("SetConfirmation")
                    m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
            End Try
        Catch ex As Exception
            If m_LogErrors Then LogError("Recipe: SuccessDownload: Main Exception: " + ex.Message)
        End Try
    End Sub

    Private Sub DeleteRecord(ObjectValues() As Object)
        ' Deletes queued records through the provider object, using caller-supplied delete text.
        ' Like SuccessfulDownload, it replies with a SetConfirmation and sets or clears the
        ' QueueDelete alarm. If no OpenConnection has created the provider object, the call throws
        ' and goes down the failure path.
        Try
            If ObjectValues Is Nothing Then Return
            If ObjectValues.GetLength(0) < 1 Then Return

            Dim selectString As String = ObjectValues(0)
            Dim myAlarm As ClassAlarmToProcess
            Try
                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "Delete Record: SelectString: " + selectString)
                ' For MongoDB, the provider converts the SQL-style text itself. Other providers
                ' get a fresh DataTable named from the text.
                If m_Provider.Equals(DBProviderTypes_45.MongoDB) Then
                    CType(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).DeleteDocsUsingSQLCmd(selectString)
                Else
                    localNoSQLDatabaseConnection.DBTable = New DataTable
                    ' The name is everything after the first "FROM ". "DELETE FROM RecipeQueue"
                    ' gives "RecipeQueue", and any WHERE clause that follows stays in the name.
                    ' With no "FROM ", IndexOf returns -1 and the name starts at character 4.
                    localNoSQLDatabaseConnection.DBTable.TableName = selectString.Substring(selectString.IndexOf("FROM ") + 5)
                    localNoSQLDatabaseConnection.DeleteRecord(selectString)
                End If

                ' Reached only when the delete call did not throw. It clears the alarm and queues
                ' a True confirmation.
                If TimeStampIsUTC Then
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", False, 0, DateTime.UtcNow, 0, False, False)
                Else
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", False, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(myAlarm)
                End SyncLock
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("SetConfirmation")
                    m_DataToReturnQueue.Enqueue(New Object() {True, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
            Catch ex As Exception
                ' Any exception from the delete, including a Nothing provider object, raises the
                ' alarm and queues a False confirmation.
                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: SuccessDownload, but could not delete Queued record: " + ex.Message)
                If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " SuccessDownload, but could not delete Queued record: " + ex.Message)
                If TimeStampIsUTC Then
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, DateTime.UtcNow, 0, False, False)
                Else
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_QueueDelete", "System", "System", 0, m_Name + " Recipe Cannot Delete Queued Table, must have Primary Index", True, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(myAlarm)
                End SyncLock
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("SetConfirmation")
                    m_DataToReturnQueue.Enqueue(New Object() {False, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
            End Try
        Catch ex As Exception
            If m_LogErrors Then LogError("Recipe: DeleteRecord: Main Exception: " + ex.Message)
        End Try
    End Sub

    '*******************************************************************************************************************************************
    Private Sub OpenConnection(ObjectValues() As Object)
        ' Stores a new set of connection settings and connects through a provider object, reusing
        ' the existing connection when it is already open with identical settings. Every normal
        ' path queues a "ConnectionState" reply of {m_LastOpenIndex, state - 1}. An exception
        ' caught by the outer handler records the open index but queues nothing.
        Try
            If ObjectValues Is Nothing Then Return
            ' Fewer than ten elements returns with no reply and leaves every setting unchanged.
            If ObjectValues.GetLength(0) < 10 Then Return 'changed from 7 to 8 10/8/2011, changed from 9 to 10 12/7/2018

            Dim name As String = ObjectValues(0)
            Dim connectionString As String = ObjectValues(1)
            ' Maps the incoming provider enum to this class's own enum. There is no Case Else, so
            ' an unlisted value leaves providerType at its default zero value.
            Dim provider As DBProviderTypes = ObjectValues(2)
            Dim providerType As DBProviderTypes_45
            Select Case provider
                Case DBProviderTypes.Cassandra
                    providerType = DBProviderTypes_45.Cassandra
                Case DBProviderTypes.Firebase
                    providerType = DBProviderTypes_45.Firebase
                Case DBProviderTypes.InfluxDB
                    providerType = DBProviderTypes_45.InfluxDB
                Case DBProviderTypes.MariaDB
                    providerType = DBProviderTypes_45.MariaDB
                Case DBProviderTypes.MongoDB
                    providerType = DBProviderTypes_45.MongoDB
                Case DBProviderTypes.MSAccess
                    providerType = DBProviderTypes_45.MSAccess
                Case DBProviderTypes.mySQL
                    providerType = DBProviderTypes_45.mySQL
                Case DBProviderTypes.ODBC
                    providerType = DBProviderTypes_45.ODBC
                Case DBProviderTypes.Oracle
                    providerType = DBProviderTypes_45.Oracle
                Case DBProviderTypes.PostgreSQL
                    providerType = DBProviderTypes_45.PostgreSQL
                Case DBProviderTypes.Redshift
                    providerType = DBProviderTypes_45.Redshift
                Case DBProviderTypes.SQLite
                    providerType = DBProviderTypes_45.SQLite
                Case DBProviderTypes.SQLServer
                    providerType = DBProviderTypes_45.SQLServer
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    providerType = DBProviderTypes_45.SQLServerDesktop_MDSE
            End Select
            Dim serverName As String = ObjectValues(3) 'somtimes contains a connection string if DBType = ODBC
            Dim database As String = ObjectValues(4)
            Dim tableName As String = ObjectValues(5)
            Dim fieldNames() As String = ObjectValues(6)
            Dim fieldDataType() As ClassOASProperties.DataTypeDBTypes = ObjectValues(7)
            Dim userName As String = ObjectValues(8)
            Dim password As String = ObjectValues(9)
            ' These two flags come before the connection attempt and are kept even when this
            ' request returns early because of Pending.
            m_KeepDBConnectionOpen = ObjectValues(10)
            m_OpenIndex = ObjectValues(11)
            ' The port is read only from arrays of 16 or more elements. Otherwise the previous
            ' value stays, which is 0 on the first open.
            If ObjectValues.GetLength(0) >= 16 Then
                m_localPort = ObjectValues(15)
            End If
            Dim urlParameter As String = ObjectValues(24)
            Dim secretKey As String = ObjectValues(25)
            Dim amazonRegion As String = ObjectValues(26)
            Dim cluster As String = ObjectValues(27)
            Dim accessKey As String = ObjectValues(28)
            ' Decides later whether a null column in ReadValues becomes Nothing or aborts the
            ' whole read.
            m_SkipNullDBValues = ObjectValues(29)
            Dim mongDBSrv As Boolean = ObjectValues(30)
            Dim enableSSL As Boolean = ObjectValues(31)
            Dim sSLCertificate As String = ObjectValues(32)
            Dim sSLKey As String = ObjectValues(33)
            Dim influxDBV2 As Boolean = False
            Dim influxDBOrg As String = ""
            ' For InfluxDB requests whose element 38 is "V2", elements 39 to 42 replace the URL,
            ' database, organisation and access key, and the user name and password are blanked.
            ' The provider is switched to InfluxDBv2 further down.
            If ObjectValues.GetLength(0) >= 43 AndAlso providerType = DBProviderTypes_45.InfluxDB Then
                If CType(ObjectValues(38), String) = "V2" Then
                    influxDBV2 = True
                    urlParameter = ObjectValues(39)
                    database = ObjectValues(40)
                    influxDBOrg = ObjectValues(41)
                    accessKey = ObjectValues(42)
                    userName = ""
                    password = ""
                End If
            End If

            ' The name is stored before the Pending check, so even a rejected request renames the
            ' recipe.
            m_Name = name
            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "OpenConnection: Starting")
            ' While a connect is in progress, the request only records its index and receives the
            ' current Pending state. No second connect starts.
            If m_ConnectionState = ConnectionStateTypes_45.Pending Then
                m_LastOpenIndex = m_OpenIndex
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("ConnectionState")
                    m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
                Return
            End If

            'update connection stringservername
            If serverName = "(local)" Then serverName = "localhost"

            ' The "(local)" to "localhost" substitution happens first so this check compares the
            ' same form that gets stored.
            Dim allreadyOpen As Boolean = False
            ' Reuse is considered only when the connection is Open and either keep-open is
            ' requested or the provider is PostgreSQL. Every listed setting must then match the
            ' values stored by the previous open. Field names and field types are not compared.
            If (m_KeepDBConnectionOpen Or providerType = DBProviderTypes_45.PostgreSQL) AndAlso m_ConnectionState = ConnectionStateTypes_45.Open Then
                If m_ConnectionString = connectionString Then
                    If m_Provider = providerType Then
                        If m_ServerName = serverName Then
                            If m_Database = database Then
                                If m_TableName = tableName Then
                                    If m_UserName = userName Then
                                        If m_Password = password Then
                                            If m_Url = urlParameter Then
                                                If m_SecretKey = secretKey Then
                                                    If m_AmazonRegion = amazonRegion Then
                                                        If m_Cluster = cluster Then
                                                            If m_AccessKey = accessKey Then
                                                                If m_MongoDBSrv = mongDBSrv Then
                                                                    If m_EnableSSL = enableSSL Then
                                                                        If m_SSLCertificate = sSLCertificate Then
                                                                            If m_SSLKey = sSLKey Then
                                                                                allreadyOpen = True 'connection is open with correct paramters
                                                                            End If
                                                                        End If
                                                                    End If

                                                                End If

                                                            End If

                                                        End If

                                                    End If
                                                End If
                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            End If

            ' The new values are stored before the allreadyOpen return. Field names and types
            ' therefore take effect even when the open connection is reused.
            m_ConnectionString = connectionString
            m_Provider = providerType
            m_ServerName = serverName
            m_Database = database
            m_TableName = tableName
            ' The provider type is cast back to DBProviderTypes before the InfluxDBv2 switch
            ' below, so the table name is built for the incoming provider.
            m_TableNameComplete = CleanDBFieldName(m_TableName, True, CType(providerType, DBProviderTypes), True, False, ModuleCommon.CleanDBFieldTypes.Complete)
            m_CleanTableName = CleanLoggingGroupName(m_TableName)
            ' InfluxDBv2 is set after the reuse comparison, which compared the unswitched
            ' providerType.
            If influxDBV2 Then m_Provider = DBProviderTypes_45.InfluxDBv2
            m_InfluxDBOrg = influxDBOrg
            m_FieldNames = fieldNames
            m_FieldDataType = fieldDataType
            ' For example, three field names make every row returned by ReadValues an array of
            ' three values.
            m_NumberOfFields = m_FieldNames.GetLength(0)
            m_UserName = userName
            m_Password = password
            ' Later replies, including those from ReadValues and the download commands, echo this
            ' index.
            m_LastOpenIndex = m_OpenIndex

            m_Url = urlParameter
            m_SecretKey = secretKey
            m_AmazonRegion = amazonRegion
            m_Cluster = cluster
            m_AccessKey = accessKey
            m_MongoDBSrv = mongDBSrv
            m_EnableSSL = enableSSL
            m_SSLCertificate = sSLCertificate
            m_SSLKey = sSLKey

            Dim selectedServerName As String
            ' Firebase and InfluxDB v2 take their address from the URL parameter; all other
            ' providers use the server name.
            If m_Provider.Equals(DBProviderTypes_45.Firebase) OrElse m_Provider.Equals(DBProviderTypes_45.InfluxDBv2) Then
                selectedServerName = m_Url
            Else
                selectedServerName = m_ServerName
            End If

            ' Reuse path: the settings are already stored, so only the unchanged state is
            ' reported.
            If allreadyOpen Then
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("ConnectionState")
                    m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
                Return
            End If

            ' Pending is set before Connect, so a request that arrives during the attempt takes
            ' the early-return path above.
            m_ConnectionState = ConnectionStateTypes_45.Pending

            Dim resetProvider As Boolean = True
            ' The provider object is kept when it exists and was built for the same provider name.
            ' Otherwise the old one is handed to CloseReplacedProvider and a new one is created
            ' from the provider name.
            If ((localNoSQLDatabaseConnection IsNot Nothing) AndAlso (m_LastSetProvider = m_Provider.ToString)) Then resetProvider = False
            If resetProvider Then
                ClassCommon_45.CloseReplacedProvider(localNoSQLDatabaseConnection, Nothing)
                localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(m_Provider.ToString)
                m_LastSetProvider = m_Provider.ToString
            End If
            ' Name, group type and complete table name are set on every open, including when the
            ' provider object is reused.
            localNoSQLDatabaseConnection.Name = m_Name
            localNoSQLDatabaseConnection.GroupType = "Recipe"
            localNoSQLDatabaseConnection.DBTableComplete = m_TableNameComplete
            Try
                localNoSQLDatabaseConnection.Connect(New ClassDBConnectionProperties(selectedServerName, m_localPort, m_Database, m_UserName, m_Password, "", m_Cluster, m_AccessKey, m_SecretKey, m_AmazonRegion, True, False, 30, 30, 3, 60, m_InfluxDBOrg, m_MongoDBSrv, m_EnableSSL, m_SSLCertificate, m_SSLKey, False, True, False, 15))
                ' Copies the provider's state. A value other than the three listed leaves
                ' m_ConnectionState at Pending.
                Select Case localNoSQLDatabaseConnection.State
                    Case ConnectionStateTypes_45.Closed
                        m_ConnectionState = ConnectionStateTypes_45.Closed
                    Case ConnectionStateTypes_45.Pending
                        m_ConnectionState = ConnectionStateTypes_45.Pending
                    Case ConnectionStateTypes_45.Open
                        m_ConnectionState = ConnectionStateTypes_45.Open
                End Select
                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "OpenConnection: " + m_ConnectionState.ToString())

            Catch ex As Exception
                If m_LogErrors Then LogError("Recipe: OpenConnection: Connect Exception: " + ex.Message)
                ' A connect exception always ends Closed, and the reply below reports it.
                m_ConnectionState = ConnectionStateTypes_45.Closed
            End Try


            ' The incoming connection string is logged here for every open attempt.
            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "OpenConnection: Connection String: " + connectionString)
            If m_LogRecipes Then
                If database = "" Then
                    LogCustom("Recipe-" + m_Name, "**** Error: OpenConnection: SettingValues: " + ControlChars.NewLine +
                         "DBName is blank")
                Else
                    LogCustom("Recipe-" + m_Name, "OpenConnection: SettingValues: " + ControlChars.NewLine +
                         "DBName: " + database)
                End If
            End If

            ' Final reply for a fresh connect attempt, carrying the state that resulted from it.
            SyncLock m_DataToReturnQueue
                m_DataToReturnQueue.Enqueue("ConnectionState")
                m_DataToReturnQueue.Enqueue(New Object() {m_LastOpenIndex, m_ConnectionState - 1})
            End SyncLock
            NewDataAvialble = True
            ThereIsRecipeDataToReturn_45 = True
        Catch ex As Exception
            If m_LogErrors Then LogError("Recipe: OpenConnection: Main Exception: " + ex.Message)
            ' Records the index so that later replies carry this request's index, even though no
            ' ConnectionState reply is queued for it.
            m_LastOpenIndex = m_OpenIndex
        End Try
    End Sub

    '*******************************************************************************************************************************************
    Friend Sub CloseConnection()
        ' Shut the database
        If localNoSQLDatabaseConnection IsNot Nothing Then localNoSQLDatabaseConnection.CloseConnection()
        ' Only the connection is closed. The provider object stays, so the next OpenConnection
        ' with the same provider can reuse it.
        m_ConnectionState = ConnectionStateTypes_45.Closed
    End Sub

    '*******************************************************************************************************************************************
    Public Sub New(SetIntanceGUID As String)
        ' Stored once and never changed; it identifies this instance's data in GetDataToReturn.
        m_InstanceGUID = SetIntanceGUID
    End Sub

    '*******************************************************************************************************************************************
    Private Sub ReadValues(objectValues() As Object)
        ' Reads one or more records and returns them as rows of m_NumberOfFields values. First it
        ' resolves the table name, the column list and, for MongoDB, a filter from the read text.
        ' Then it fetches rows through the provider, and last it maps each row's columns by
        ' position. Each failure queues a "Failure" tag with a reason code, and success queues
        ' "ReadValuesReturned". Only the outer handler returns with nothing queued.
        Try
            '**************************************************************************************
            'Read multiple records from a database and return them to OAS Manager in a single array
            '**************************************************************************************
            If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "ReadValues")
            Dim multipleRecordCriteria As Boolean = False
            Dim multipleRecordCriteriaList As New List(Of String)
            ' The JSON "{}" converts to an empty filter that matches every document. It stays that
            ' way unless a WHERE clause is parsed for MongoDB.
            Dim multipleRecordCriteriaClause As FilterDefinition(Of BsonDocument) = "{}"
            Dim multipleRecordDocumentsList As List(Of BsonDocument) = Nothing
            Dim multipleRecordRowsList As List(Of Dictionary(Of String, Object)) = Nothing
            Dim selectString As String = Nothing
            Dim multipleRecordQueriesCriteria As List(Of TableColumn) = Nothing
            If objectValues Is Nothing Then Return
            ' Elements 2 and 3 are read from arrays of 3 or more; element 3 goes into a local that
            ' nothing uses.
            If objectValues.GetLength(0) >= 3 Then
                multipleRecordCriteria = objectValues(2)
                Dim multipleRecordCriteriaCmd As String = objectValues(3)
            End If

            ' A caller can supply the table part (element 4) and the column list (element 5)
            ' directly. Either one then skips the parsing below.
            If objectValues.GetLength(0) >= 5 Then
                selectString = objectValues(4)
                multipleRecordQueriesCriteria = objectValues(5)
            End If

            ' A request for a different recipe name is treated as a failed open: the recipe is
            ' renamed, the OpenFailure alarm is raised, the connection is closed, and Failure code
            ' 2 is queued.
            Dim name As String = objectValues(0)
            If name <> m_Name Then
                m_Name = name
                If m_LogRecipes Then
                    Dim msg As String = "**** ReadValues: Name Changed 45: " + m_Name + " Name from Array: " + name
                    msg = msg + " Database: " + m_Database + " Table: " + m_TableNameComplete
                    LogCustom("Recipe-" + m_Name, msg)
                End If
                If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " ReadValues: " + m_Name + " Recipe cannot open Database " + m_Database + " and Table " + m_TableNameComplete)
                Dim myAlarm As ClassAlarmToProcess
                If TimeStampIsUTC Then
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_OpenFailure", "System", "System", 0, m_Name + " Recipe cannot open Database " + m_Database + " and Table " + m_TableNameComplete, True, 0, DateTime.UtcNow, 0, False, False)
                Else
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_OpenFailure", "System", "System", 0, m_Name + " Recipe cannot open Database " + m_Database + " and Table " + m_TableNameComplete, True, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(myAlarm)
                End SyncLock
                CloseConnection()
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("Failure")
                    'ReadFailureReason.CannotOpenDatabase
                    m_DataToReturnQueue.Enqueue(New Object() {2, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
                Return
            End If

            ' Full read text, for example "SELECT A, B FROM Recipes WHERE ID = 3".
            Dim readCmdString As String = objectValues(1)
            ' readStep tracks progress through the setup below, so the failure log shows which
            ' stage threw.
            Dim readStep As Integer = 200
            Try
                ' With no supplied table part, it is taken from after "FROM ". The example gives
                ' "Recipes WHERE ID = 3".
                If selectString = "" Then
                    readStep = 201
                    Dim firstStartIndex As Integer = readCmdString.IndexOf("FROM ")
                    Dim firstEndIndex As Integer = readCmdString.IndexOf("SELECT ") + 7
                    selectString = readCmdString.Substring(firstStartIndex + 5)
                End If
                readStep = 202
                ' " WHERE " at index 8 in the example trims the table part to "Recipes". For
                ' MongoDB, the whole read text is first turned into a filter.
                Dim WhereClauseIndex As Integer = selectString.IndexOf(" WHERE ")
                If WhereClauseIndex > 0 Then
                    readStep = 203
                    If m_Provider = DBProviderTypes_45.MongoDB Then multipleRecordCriteriaClause = CType(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).ParseForMongoDBQueryClause(readCmdString)
                    readStep = 204
                    selectString = selectString.Substring(0, WhereClauseIndex)
                End If
                readStep = 205
                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "ReadValues: ReadCmdString: " + readCmdString)
                If m_Provider = DBProviderTypes_45.InfluxDBv2 Then
                    readStep = 206
                    multipleRecordQueriesCriteria = New List(Of TableColumn)
                    Dim firstStartIndex As Integer = readCmdString.IndexOf("FROM ")
                    Dim firstEndIndex As Integer = readCmdString.IndexOf("SELECT ") + 7
                    ' In the example, "SELECT " ends at 7 and "FROM " starts at 12, so characters
                    ' 7 to 11 give "A, B ". Splitting gives "A" and " B ", with spaces and double
                    ' quotes trimmed.
                    Dim FieldsArray() As String = readCmdString.Substring(firstEndIndex, firstStartIndex - firstEndIndex).Split(","c)
                    For Each fld As String In FieldsArray
                        multipleRecordCriteriaList.Add(fld.Trim.Trim(""""c))
                    Next
                ElseIf multipleRecordQueriesCriteria Is Nothing OrElse multipleRecordQueriesCriteria.Count < 1 Then
                    readStep = 206
                    ' Without a supplied column list, the table is opened with the value 1 and its
                    ' columns are fetched for the generic reader. The field names still come from
                    ' the SELECT text.
                    localNoSQLDatabaseConnection.GetTable(selectString, 1)

                    readStep = 207
                    multipleRecordQueriesCriteria = localNoSQLDatabaseConnection.ColumnsInTable()

                    readStep = 208
                    Dim firstStartIndex As Integer = readCmdString.IndexOf("FROM ")
                    Dim firstEndIndex As Integer = readCmdString.IndexOf("SELECT ") + 7
                    readStep = 209
                    ' Names are split but not trimmed here; the trimming happens when each one is
                    ' looked up.
                    multipleRecordCriteriaList.AddRange(readCmdString.Substring(firstEndIndex, firstStartIndex - firstEndIndex).Split(","))
                Else
                    readStep = 210
                    ' With a supplied column list, the names come from that list in order, and the
                    ' SELECT list is ignored.
                    For Each fld As TableColumn In multipleRecordQueriesCriteria
                        multipleRecordCriteriaList.Add(fld.Name)
                    Next
                End If
                readStep = 211
                Dim openedAlarm As ClassAlarmToProcess
                ' Setup succeeded, so the OpenFailure alarm for this recipe is cleared under the
                ' same name the failure paths use.
                If TimeStampIsUTC Then
                    openedAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_OpenFailure", "System", "System", 0, m_Name + " Recipe opened Database " + m_Database + " and Table " + m_TableNameComplete, False, 0, DateTime.UtcNow, 0, False, False)
                Else
                    openedAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_OpenFailure", "System", "System", 0, m_Name + " Recipe opened Database " + m_Database + " and Table " + m_TableNameComplete, False, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(openedAlarm)
                End SyncLock


            Catch ex As Exception
                ' Any setup exception, for instance no "FROM " in the read text, ends here. It
                ' raises the alarm, closes the connection and queues Failure code 2.
                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: ReadValues 45: Recipe cannot open Database " + m_Database + " and Table " + m_TableNameComplete + " Step: " + readStep.ToString() + " Exception: " + ex.Message)
                If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " ReadValues: " + m_Name + " Recipe cannot open Database " + m_Database + " and Table " + m_TableNameComplete + " Step: " + readStep.ToString() + " Exception: " + ex.Message)
                Dim myAlarm As ClassAlarmToProcess
                If TimeStampIsUTC Then
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_OpenFailure", "System", "System", 0, m_Name + " Recipe cannot open Database " + m_Database + " and Table " + m_TableNameComplete, True, 0, DateTime.UtcNow, 0, False, False)
                Else
                    myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_OpenFailure", "System", "System", 0, m_Name + " Recipe cannot open Database " + m_Database + " and Table " + m_TableNameComplete, True, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(myAlarm)
                End SyncLock
                CloseConnection()
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("Failure")
                    'ReadFailureReason.CannotOpenDatabase
                    m_DataToReturnQueue.Enqueue(New Object() {2, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
                Return
            End Try

            Try
                Dim recordReturn As Boolean = False

                Select Case m_Provider
                    Case DBProviderTypes_45.MongoDB
                        ' By default MongoDB reads up to 1000 documents. Text containing " LIMIT
                        ' 1" reads only one.
                        Dim batchSize As Integer = 1000
                        If readCmdString.Contains(" LIMIT 1") Then
                            'just want the first record
                            readCmdString = readCmdString.Replace(" LIMIT 1", "")
                            batchSize = 1
                        End If

                        With CType(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45)
                            Dim collectionName As String = selectString
                            ' The collection name is the table part with any LIMIT suffix and
                            ' surrounding double quotes removed.
                            Dim limitIndex As Integer = collectionName.IndexOf(" LIMIT ", StringComparison.OrdinalIgnoreCase)
                            If limitIndex > 0 Then
                                collectionName = collectionName.Substring(0, limitIndex)
                            End If
                            collectionName = collectionName.Trim.Trim(""""c)
                            ' The collection is opened again only when none is open or the open
                            ' one has a different name.
                            If .DBTable Is Nothing OrElse .DBTable.CollectionNamespace.CollectionName <> collectionName Then
                                .GetTable(collectionName, 1)
                            End If
                            ' Filter and batch size are applied together, and the whole cursor is
                            ' materialised into a list.
                            multipleRecordDocumentsList = .DBTable.Find(multipleRecordCriteriaClause).Limit(batchSize).ToList
                            If multipleRecordDocumentsList.Count > 0 Then recordReturn = True
                        End With
                    Case DBProviderTypes_45.InfluxDBv2
                        Dim limit As Integer = 0
                        ' The LIMIT number is captured case-insensitively; "... LIMIT 25" gives
                        ' 25. Without LIMIT, 0 is passed to ReadRows.
                        Dim match As System.Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(readCmdString, "\sLIMIT\s+(\d+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If match.Success Then
                            limit = CInt(match.Groups(1).Value)
                        End If
                        Dim table As String = selectString
                        Dim limitIndex As Integer = table.IndexOf(" LIMIT ", StringComparison.OrdinalIgnoreCase)
                        If limitIndex > 0 Then
                            table = table.Substring(0, limitIndex)
                        End If
                        ' The measurement name is cleaned the same way for InfluxDB before
                        ' ReadRows is called.
                        table = CleanDBFieldName(table.Trim.Trim(""""c), True, DBProviderTypes.InfluxDB, True, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap)
                        multipleRecordRowsList = CType(localNoSQLDatabaseConnection, ClassInfluxDB_V2DatabaseConnection_45).ReadRows(table, limit)
                        If multipleRecordRowsList IsNot Nothing AndAlso multipleRecordRowsList.Count > 0 Then recordReturn = True
                    Case Else
                        ' All other providers run the full read text against the column list
                        ' resolved above.
                        multipleRecordRowsList = localNoSQLDatabaseConnection.ExecuteReader(readCmdString, multipleRecordQueriesCriteria)
                        If multipleRecordRowsList IsNot Nothing AndAlso multipleRecordRowsList.Count > 0 Then recordReturn = True
                End Select

                ' A non-empty result clears the NoRecords alarm for this recipe.
                If recordReturn Then
                    'tell open connection primary process that the DB is working
                    'changed 3/20/2012 to only check for recipes upon read request, other database is tested on each logger request
                    Dim myAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_NoRecords", "System", "System", 0, m_Name + " Recipe has records", False, 0, DateTime.UtcNow, 0, False, False)
                    Else
                        myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_NoRecords", "System", "System", 0, m_Name + " Recipe has records", False, 0, DateTime.Now, 0, False, False)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(myAlarm)
                    End SyncLock
                Else
                    'no records retrieved
                    If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: ReadValues: Query for Table has no records.")
                    ' An empty result queues Failure code 1 and returns without sending rows.
                    SyncLock m_DataToReturnQueue
                        m_DataToReturnQueue.Enqueue("Failure")
                        'ReadFailureReason.QueryReturnedNoRecords
                        m_DataToReturnQueue.Enqueue(New Object() {1, m_LastOpenIndex, m_ConnectionState - 1})
                    End SyncLock
                    NewDataAvialble = True
                    ThereIsRecipeDataToReturn_45 = True
                    Return
                End If
            Catch ex As Exception
                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: ReadValues: Exception: " + ex.Message)
                ' A fetch exception closes the connection and queues Failure code 2, the same code
                ' setup failures use.
                CloseConnection()
                SyncLock m_DataToReturnQueue
                    m_DataToReturnQueue.Enqueue("Failure")
                    'ReadFailureReason.CannotOpenDatabase
                    m_DataToReturnQueue.Enqueue(New Object() {2, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
                Return
            End Try

            ' Set False by any per-field exception. The rows are still returned, with Nothing in
            ' the failed slots.
            Dim multipleRecordReadSuccessflag As Boolean = True

            Dim multipleRecordValuesList As New List(Of Object)
            'Place one or more array objects returned from a database query into a single array object to pass to OAS Manager through an object[] array
            Try
                Select Case m_Provider
                    Case DBProviderTypes_45.MongoDB
                        For Each doc As BsonDocument In multipleRecordDocumentsList
                            ' Each row has m_NumberOfFields slots, filled by position: slot i
                            ' takes the column named by entry i of the name list. The name order
                            ' must therefore match the field order set at OpenConnection.
                            Dim multipleRecordValues(m_NumberOfFields - 1) As Object
                            For FieldNum As Integer = 0 To m_NumberOfFields - 1
                                Try
                                    ' The name is trimmed of spaces and double quotes. A name
                                    ' missing from the document throws and is handled as a
                                    ' per-field exception.
                                    Dim element As BsonElement = doc.GetElement(multipleRecordCriteriaList(FieldNum).Trim.Trim(""""c))
                                    If element.Value.IsBsonNull Then
                                        ' With skipping on, a null becomes Nothing in its slot.
                                        ' Otherwise the whole read is abandoned and no rows are
                                        ' sent.
                                        If m_SkipNullDBValues Then
                                            multipleRecordValues(FieldNum) = Nothing 'set empty DB value to an empty default
                                        Else
                                            If m_LogRecipes Then
                                                ' The field name comes from m_FieldNames, which can
                                                ' have fewer entries than the row. The inner Try
                                                ' falls back to a message without the name.
                                                Try
                                                    LogCustom("Recipe-" + m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown from field " + m_FieldNames(FieldNum))
                                                Catch
                                                    LogCustom("Recipe-" + m_Name, "****  Error: ReadValues:  Database value is null (Empty) Field Name is unknown")
                                                End Try
                                            End If
                                            If m_LogErrors Then
                                                Try
                                                    LogError("****  Error: Recipe: Name: " + m_Name + " ReadValues: Database value is null (Empty) Field Name is unknown from field " + m_FieldNames(FieldNum))
                                                Catch
                                                    LogError("****  Error: Recipe: Name: " + m_Name + " ReadValues: Database value is null (Empty) Field Name is unknown")
                                                End Try
                                            End If
                                            ' Failure code 7 replaces the whole result, including
                                            ' rows that were already built.
                                            SyncLock m_DataToReturnQueue
                                                m_DataToReturnQueue.Enqueue("Failure")
                                                'ReadFailureReason.EmptyDatabaseValue
                                                m_DataToReturnQueue.Enqueue(New Object() {7, m_LastOpenIndex, m_ConnectionState - 1})
                                            End SyncLock
                                            NewDataAvialble = True
                                            ThereIsRecipeDataToReturn_45 = True
                                            Return 'exist ReadValues because database value is null
                                        End If
                                    Else
                                        ' BSON values are converted to their .NET equivalents
                                        ' before they are returned.
                                        multipleRecordValues(FieldNum) = MongoDB.Bson.BsonTypeMapper.MapToDotNetValue(element.Value)
                                    End If
                                Catch ex As Exception
                                    If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: ReadValues: Exception: " + ex.Message)
                                    If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " ReadValues: Exception: " + ex.Message)
                                    Dim myAlarm As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name + " ReadValues: MultipleRecords Exception: " + ex.Message, True, 0, DateTime.UtcNow, 0, False, False)
                                    Else
                                        myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name + " ReadValues: MultipleRecords Exception: " + ex.Message, True, 0, DateTime.Now, 0, False, False)
                                    End If
                                    SyncLock AlarmsToProcessQueue
                                        AlarmsToProcessQueue.Enqueue(myAlarm)
                                    End SyncLock
                                    ' The field stays Nothing and the loop moves on to the next
                                    ' field.
                                    multipleRecordReadSuccessflag = False
                                End Try
                            Next
                            multipleRecordValuesList.Add(multipleRecordValues)
                        Next
                    Case Else
                        ' Rows from the generic and InfluxDB v2 readers are looked up by the
                        ' trimmed name. A missing key throws and counts as a per-field failure.
                        For Each record As Dictionary(Of String, Object) In multipleRecordRowsList
                            Dim multipleRecordValues(m_NumberOfFields - 1) As Object
                            For FieldNum As Integer = 0 To m_NumberOfFields - 1
                                Try
                                    Dim element As Object = record(multipleRecordCriteriaList(FieldNum).Trim)
                                    ' A DBNull is treated exactly like a BSON null above: Nothing
                                    ' when skipping is on, otherwise Failure code 7.
                                    If element.Equals(DBNull.Value) Then
                                        If m_SkipNullDBValues Then
                                            multipleRecordValues(FieldNum) = Nothing 'set empty DB value to an empty default
                                        Else
                                            If m_LogRecipes Then
                                                Try
                                                    LogCustom("Recipe-" + m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown from field " + m_FieldNames(FieldNum))
                                                Catch
                                                    LogCustom("Recipe-" + m_Name, "****  Error: ReadValues: Database value is null (Empty) Field Name is unknown")
                                                End Try
                                            End If
                                            If m_LogErrors Then
                                                Try
                                                    LogError("****  Error: Recipe: Name: " + m_Name + " ReadValues: Database value is null (Empty) Field Name is unknown from field " + m_FieldNames(FieldNum))
                                                Catch
                                                    LogError("****  Error: Recipe: Name: " + m_Name + " ReadValues: Database value is null (Empty) Field Name is unknown")
                                                End Try
                                            End If
                                            SyncLock m_DataToReturnQueue
                                                m_DataToReturnQueue.Enqueue("Failure")
                                                'ReadFailureReason.EmptyDatabaseValue
                                                m_DataToReturnQueue.Enqueue(New Object() {7, m_LastOpenIndex, m_ConnectionState - 1})
                                            End SyncLock
                                            NewDataAvialble = True
                                            ThereIsRecipeDataToReturn_45 = True
                                            Return 'exist ReadValues because database value is null
                                        End If
                                    Else
                                        multipleRecordValues(FieldNum) = element
                                    End If
                                Catch ex As Exception
                                    If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "****  Error: ReadValues: Exception: " + ex.Message)
                                    If m_LogErrors Then LogError("****  Error: Recipe: Name: " + m_Name + " ReadValues: Exception: " + ex.Message)
                                    Dim myAlarm As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name + " ReadValues: MultipleRecords Exception: " + ex.Message, True, 0, DateTime.UtcNow, 0, False, False)
                                    Else
                                        myAlarm = New ClassAlarmToProcess(m_Name + "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name + " ReadValues: MultipleRecords Exception: " + ex.Message, True, 0, DateTime.Now, 0, False, False)
                                    End If
                                    SyncLock AlarmsToProcessQueue
                                        AlarmsToProcessQueue.Enqueue(myAlarm)
                                    End SyncLock
                                    multipleRecordReadSuccessflag = False
                                End Try
                            Next
                            ' The row is added even if some of its fields failed, so the row count
                            ' always equals the number of records fetched.
                            multipleRecordValuesList.Add(multipleRecordValues)
                        Next
                End Select
                ' The payload is {row arrays, success flag, m_LastOpenIndex, state - 1}. For
                ' example, two fields and records {A:1, B:2} and {A:3, B:4} give {{1, 2}, {3, 4}}.
                SyncLock m_DataToReturnQueue
                    If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "Finished ReadValues")
                    m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                    m_DataToReturnQueue.Enqueue(New Object() {multipleRecordValuesList.ToArray,
                                                multipleRecordReadSuccessflag, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
            Catch ex As Exception
                If m_LogRecipes Then LogCustom("Recipe-" + m_Name, "ReadValues Exception: " + ex.Message)
                SyncLock m_DataToReturnQueue
                    ' If building the rows throws, an empty row set is still returned with the
                    ' current flag. The caller always gets a ReadValuesReturned reply.
                    m_DataToReturnQueue.Enqueue("ReadValuesReturned")
                    m_DataToReturnQueue.Enqueue(New Object() {New Object() {},
                                                multipleRecordReadSuccessflag, m_LastOpenIndex, m_ConnectionState - 1})
                End SyncLock
                NewDataAvialble = True
                ThereIsRecipeDataToReturn_45 = True
            End Try
        Catch ex As Exception
            ' Exceptions that reach this handler queue no reply; they are only logged.
            If m_LogErrors Then LogError("Recipe: ReadValues: Main Exception: " + ex.Message)
        End Try
    End Sub
End Class
