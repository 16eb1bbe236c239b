' Moves configuration and logging data between a network service (FENREVELNetwork) and local
' connection objects for data logging, alarm logging, recipes and history reads.
' GetValuesFromService polls the service every 30 ms, queues each returned array, and sends back
' history results, recipe data and buffering state. ProcessValues drains that queue and routes
' each name/value pair to a per-purpose queue or a direct call. ProcessDataLogging,
' ProcessAlarmLogging and ProcessRecipes each run on their own 100 ms timer, drain those queues
' and drive the connection dictionaries, while ProcessDatabases starts queued deletions and
' periodic disk-buffer checks. Each timer callback skips its tick when the previous one is still
' running, and StoppingService blocks until the logging timers have closed their connections.
Imports System.Threading

Public Class ClassOPCSystemsDatabase

    ''' <summary>
    ''' Each m_SystemError flag is set True in a Catch after an exception is logged under one
    ''' category and process code. The next pass that gets through the same code, or
    ''' StoppingService, logs a non-error entry with that category and code and clears the flag, so
    ''' a recovery entry is written only after an error.
    ''' </summary>
    Private m_SystemErrorServiceDataLogProcess1 As Boolean
    Private m_SystemErrorServiceDataLogProcess2 As Boolean
    Private m_SystemErrorServiceDataLogProcess3 As Boolean
    Private m_SystemErrorServiceDataLogProcess4 As Boolean
    Private m_SystemErrorServiceDataLogProcess5 As Boolean
    Private m_SystemErrorServiceDataLogProcess6 As Boolean
    Private m_SystemErrorServiceAlarmLogProcess1 As Boolean
    Private m_SystemErrorServiceAlarmLogProcess2 As Boolean
    Private m_SystemErrorServiceAlarmLogProcess3 As Boolean
    Private m_SystemErrorServiceAlarmLogProcess4 As Boolean
    Private m_SystemErrorServiceRecipesProcess1 As Boolean
    Private m_SystemErrorServiceRecipesProcess2 As Boolean
    Private m_SystemErrorServiceReportsProcess1 As Boolean
    Private m_SystemErrorServiceReportsProcess2 As Boolean
    Private m_SystemErrorServiceReportsGetList1 As Boolean
    Private m_SystemErrorServiceHistoryProcess1 As Boolean
    Private m_SystemErrorServiceHistoryProcess2 As Boolean
    Private m_SystemErrorServiceDatabaseProcess1 As Boolean
    Private m_SystemErrorServiceDatabaseProcess2 As Boolean
    Private m_SystemErrorServiceDatabaseProcess4 As Boolean

    Private GetOPCSystemsTryCount As Integer = 0
    ''' <summary>
    ''' System.Threading.Timer callbacks run on thread-pool threads and start from the field
    ''' initializers, so polling begins as soon as the instance is constructed: first after 30 ms,
    ''' then every 30 ms. A tick can begin while the previous one is still running, which is why
    ''' m_InGetValuesFromService guards the callback.
    ''' </summary>
    Private GetValuesFromServiceTimer As Timer = New Timer(AddressOf GetValuesFromService, Nothing, 30, 30)
    Private m_InGetValuesFromService As Boolean = False
    Private ProcessValuesTimer As Timer = New Timer(AddressOf ProcessValues, Nothing, 30, 30)
    Private m_InProcessValues As Boolean = False
    ''' <summary>
    ''' Producer is GetValuesFromService, which enqueues whole Object() arrays; the consumer is
    ''' ProcessValues. The queue object is also used as the SyncLock target that protects
    ''' NeedsAllValuesFromService.
    ''' </summary>
    Private m_ValuesFromServiceQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Starts True so the first poll asks the service for the full set of values. ProcessValues
    ''' sets it again when the runtime restarts, and GetValuesFromService sets it again when a full
    ''' request fails.
    ''' </summary>
    Private NeedsAllValuesFromService As Boolean = True

    ''' <summary>
    ''' Keyed by DBConnString, with ClassDBConn values. Every loop over it in this class holds
    ''' SyncLock on the dictionary itself, and ProcessDBConnsMaster, SetDBConnParameters,
    ''' SetDBConnWriteValues and ProcessDataLogging all take that lock.
    ''' </summary>
    Friend m_colDBConns As New Dictionary(Of String, Object)
    Private m_colAlarmDBConns As New Dictionary(Of String, Object)

    Private m_colRecipeConns As New Dictionary(Of String, Object)

    'History
    Private m_PreviousRuntimeStarted As Boolean
    ''' <summary>
    ''' Keyed by the request name taken from element 2 of the request array. SetReadDBs and
    ''' ProcessPendingResults, the only users shown, are both called from ProcessValues, so no
    ''' SyncLock is taken on it.
    ''' </summary>
    Private colReadDBs As New Dictionary(Of String, Object)
    Private HistoryDataResultsQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Set by ProcessPendingResults after it enqueues a result; cleared by GetValuesFromService
    ''' before it drains HistoryDataResultsQueue into the outgoing array.
    ''' </summary>
    Private m_HistoryDataResultsAvailable As Boolean = False
    Private colReadAlarmDBs As New Dictionary(Of String, Object)
    Private HistoryAlarmResultsQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_HistoryAlarmResultsAvailable As Boolean = False

    'Recipes
    Private ProcessRecipesTimer As Timer = New Timer(AddressOf ProcessRecipes, Nothing, 100, 100)
    Private m_InProcessRecipes As Boolean = False

    ''' <summary>
    ''' Both logging timers fire every 100 ms. Each one owns one connection dictionary: m_colDBConns
    ''' for data logging and m_colAlarmDBConns for alarm logging.
    ''' </summary>
    Private ProcessDataLoggingTimer As Timer = New Timer(AddressOf ProcessDataLogging, Nothing, 100, 100)
    Private m_InProcessDataLogging As Boolean = False
    Private ProcessAlarmLoggingTimer As Timer = New Timer(AddressOf ProcessAlarmLogging, Nothing, 100, 100)
    Private m_InProcessAlarmLogging As Boolean = False

    'Recipes
    Private m_RecipeDataQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Set by ProcessValues when a "RecipeConnData" item is queued. ProcessRecipes drains
    ''' m_RecipeDataQueue only when this flag is True.
    ''' </summary>
    Private m_RecipeDataAvailable As Boolean = False

    'Data Logging
    Private m_SetDBConnParametersQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_SetDBConnWriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Raised by ProcessValues after it replaces m_DBConnsToBeRunning. Cleared by
    ''' ProcessDataLogging while it holds the m_colDBConns lock, just before it compares the running
    ''' set against the open connections.
    ''' </summary>
    Private m_NeedsProcessOfDBsThatShouldBeRunning As Boolean = False
    ''' <summary>
    ''' Set of group names, stored with key equal to value. It is replaced wholesale on every
    ''' "DBConnsThatShouldBeRunning" message and read under its own lock by ProcessDataLogging.
    ''' </summary>
    Private m_DBConnsToBeRunning As New Dictionary(Of String, Object)

    'Alarm Logging
    Private m_SetAlarmConnParametersQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_SetAlarmConnWriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_TurnOffAlarmConnsQueue As New Concurrent.ConcurrentQueue(Of Object)

    ''' <summary>
    ''' StoppingService and the runtime-stop branch of ProcessValues raise the close flags. Each
    ''' logging timer clears its close flag, closes and empties its dictionary, then clears the
    ''' matching waiting flag that StoppingService is spinning on.
    ''' </summary>
    Private m_NeedToCloseAllConnections As Boolean = False
    Private m_WaitingForFinalExecution As Boolean = False
    Private m_NeedToCloseAllAlarmConnections As Boolean = False
    Private m_WaitingForFinalAlarmExecution As Boolean = False

    ''' <summary>
    ''' Remembers that a runtime stop cleared the connections. When RuntimeStarted turns True again,
    ''' ProcessValues requests the full value set so that every configuration is sent again.
    ''' </summary>
    Private m_WillNeedConfigurationsOnRuntimeStarted As Boolean = False

    Private m_WriteDBConnsToProcessHashtable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keyed by DBConnectionNumber, with ClassDBsBeingProcessed values that hold round-robin state.
    ''' That state is DBPending, the instance currently writing, and DBsAlreadyProcessed, the
    ''' instances that have had a turn this round.
    ''' </summary>
    Private m_DBConnectionsHashtable As New Dictionary(Of String, Object)

    Friend DatabaseConnectionsHastable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Group name of the delete most recently started by ProcessDatabases.
    ''' </summary>
    Friend DatabaseDeletePendingName As String = ""
    Friend RecipeDatabaseConnectionsHastable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Counts ProcessDatabases ticks while the runtime is started, capped at 1000. Queued deletes
    ''' are considered only once it has reached 1000, and this class never lowers it.
    ''' </summary>
    Friend ProcessDataLoggingCountSinceDelete As Integer = 0
    Friend DatabaseDeletePending As Boolean = False
    ''' <summary>
    ''' Holds ClassDBDelete items. ProcessDatabases dequeues at most one per tick, and only while
    ''' DatabaseDeletePending is False.
    ''' </summary>
    Friend DatebaseDeleteQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_DBConnDelete As ClassDBConnDelete

    ''' <summary>
    ''' GetValuesFromService reads and clears this flag, then sends data from every recipe
    ''' connection that reports NewDataAvialble.
    ''' </summary>
    Friend ThereIsRecipeDataToReturn As Boolean = False

    ''' <summary>
    ''' These buffering state values are sent to the service on every poll, whether or not they
    ''' changed.
    ''' </summary>
    Friend DataBufferingIsActive As Boolean
    Friend AlarmBufferingIsActive As Boolean
    Friend InitialBufferTime As DateTime
    Friend LastBufferTime As DateTime

    Friend ListOfDConnsBuffering As New Dictionary(Of String, Object)
    Friend InitialAlarmBufferTime As DateTime
    Friend LastAlarmBufferTime As DateTime

    Friend ListOfAConnsBuffering As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Runs every 100 ms. With m_ProcessDatabasesTarget at 1000 the counter steps from 0 to 1000
    ''' and is reset on the following tick, so CheckForOutLimitDiskBuffering is reached once every
    ''' 1001 completed ticks, about every 100 seconds.
    ''' </summary>
    Private m_ProcessDatabasesTimer As Timer = New Timer(AddressOf ProcessDatabases, Nothing, 100, 100)
    Private m_InProcessDatabase As Boolean = False
    Private m_ProcessDatabasesCount As Integer = 0
    Private m_ProcessDatabasesTarget As Integer = 1000

    ''' <summary>
    ''' Timer callback with two jobs. While the runtime is started it may start one queued database
    ''' delete per tick. Independently, it counts ticks and runs the disk-buffering limit check when
    ''' the count reaches its target.
    ''' </summary>
    Private Sub ProcessDatabases(ByVal state As Object)

        ' Reentrancy guard: a tick that starts while another is still running returns at once and
        ' leaves the flag to the running tick.
        If m_InProcessDatabase Then
            Exit Sub
        End If
        m_InProcessDatabase = True

        Try

            If ModuleCommon.RuntimeStarted Then
                ' The cap keeps the counter from growing without limit. Once it reaches 1000 it
                ' stays there, so every later tick may start a delete.
                If ProcessDataLoggingCountSinceDelete < 1000 Then
                    ProcessDataLoggingCountSinceDelete += 1
                End If
                If ProcessDataLoggingCountSinceDelete >= 1000 Then

                    ' No new delete is started while DatabaseDeletePending is True. At most one
                    ' item is taken from the queue per tick.
                    If Not m_OPCSystemsDatabase.DatabaseDeletePending Then
                        Try
                            Dim DBDelete As ClassDBDelete
                            Dim objectValue As Object = Nothing
                            If m_OPCSystemsDatabase.DatebaseDeleteQueue.TryDequeue(objectValue) Then
                                DBDelete = DirectCast(objectValue, ClassDBDelete)

                                'Deleting DBs needs to be done carefully to avoid occupying FENREVEL and not allowing it to do the rest of tasks
                                m_DBConnDelete = Nothing
                                ' The group name is stored before the delete object is built, so
                                ' DatabaseDeletePendingName already names this group while the
                                ' constructor runs.
                                m_OPCSystemsDatabase.DatabaseDeletePendingName = DBDelete.GroupName
                                m_DBConnDelete = New ClassDBConnDelete(DBDelete.GroupName, DBDelete.ConnectionString, DBDelete.Provider, DBDelete.DeleteString, DBDelete.OracleUseTNSNamesFile, DBDelete.OracleTNSNamesFolder)
                            End If
                        Catch ex As Exception

                        End Try

                    End If
                End If
            End If

            ' The counter resets only when it reaches the target. An exception raised earlier in
            ' the Try skips this counting for that tick.
            If m_ProcessDatabasesCount >= m_ProcessDatabasesTarget Then
                m_ProcessDatabasesCount = 0

                'If the Engine service needed to do this, it did not call this routine.
                If ModuleCommon.LimitDiskBuffering Then
                    CheckForOutLimitDiskBuffering()
                End If

            Else
                m_ProcessDatabasesCount += 1
            End If

        Catch ex As Exception
            If m_LogErrors Then
                LogError("OPCSystemsDatabase:ModuleOPCSystems: ProcessDatabases: Main Exception: " & ex.Message)
            End If
        End Try
        ' Cleared outside the Try, so even a tick that threw releases the guard for the next one.
        m_InProcessDatabase = False
    End Sub

    ''' <summary>
    ''' Shutdown sequence. First, every error flag that is still set gets a non-error "Service:
    ''' Stopped" entry and is cleared. Then it raises both close flags, closes recipe connections
    ''' directly, and polls every 500 ms until ProcessDataLogging and ProcessAlarmLogging report
    ''' that they have closed everything. It therefore needs both logging timers to keep running
    ''' until the waits end. Any exception is swallowed.
    ''' </summary>
    Friend Sub StoppingService()
        Try
            If m_SystemErrorServiceDatabaseProcess1 Then
                m_SystemErrorServiceDatabaseProcess1 = False
                LogSystemError(0, False, "MainService", "Database", "Process - 001", 1, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceDataLogProcess1 Then
                m_SystemErrorServiceDataLogProcess1 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 001", 1, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceDataLogProcess2 Then
                m_SystemErrorServiceDataLogProcess2 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 002", 2, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceDataLogProcess3 Then
                m_SystemErrorServiceDataLogProcess3 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 003", 3, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceDatabaseProcess4 Then
                m_SystemErrorServiceDatabaseProcess4 = False
                LogSystemError(0, False, "MainService", "Database", "Process - 004", 4, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceAlarmLogProcess1 Then
                m_SystemErrorServiceAlarmLogProcess1 = False
                LogSystemError(0, False, "MainService", "AlarmLog", "Process - 001", 1, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceDataLogProcess4 Then
                m_SystemErrorServiceDataLogProcess4 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 004", 4, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceAlarmLogProcess2 Then
                m_SystemErrorServiceAlarmLogProcess2 = False
                LogSystemError(0, False, "MainService", "AlarmLog", "Process - 002", 2, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceRecipesProcess1 Then
                m_SystemErrorServiceRecipesProcess1 = False
                LogSystemError(0, False, "MainService", "Recipes", "Process - 001", 1, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceReportsProcess1 Then
                m_SystemErrorServiceReportsProcess1 = False
                LogSystemError(0, False, "MainService", "Reports", "Process - 001", 1, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceReportsGetList1 Then
                m_SystemErrorServiceReportsGetList1 = False
                LogSystemError(0, False, "MainService", "Reports", "GetList - 001", 1, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceDataLogProcess5 Then
                m_SystemErrorServiceDataLogProcess5 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 005", 5, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceAlarmLogProcess3 Then
                m_SystemErrorServiceAlarmLogProcess3 = False
                LogSystemError(0, False, "MainService", "AlarmLog", "Process - 003", 3, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceDatabaseProcess2 Then
                m_SystemErrorServiceDatabaseProcess2 = False
                LogSystemError(0, False, "MainService", "Database", "Process - 002", 2, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceHistoryProcess1 Then
                m_SystemErrorServiceHistoryProcess1 = False
                LogSystemError(0, False, "MainService", "History", "Process - 001", 1, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceHistoryProcess2 Then
                m_SystemErrorServiceHistoryProcess2 = False
                LogSystemError(0, False, "MainService", "History", "Process - 002", 2, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceAlarmLogProcess4 Then
                m_SystemErrorServiceAlarmLogProcess4 = False
                LogSystemError(0, False, "MainService", "AlarmLog", "Process - 004", 4, "Service: Stopped", False, False, "")
            End If

            If m_SystemErrorServiceRecipesProcess2 Then
                m_SystemErrorServiceRecipesProcess2 = False
                LogSystemError(0, False, "MainService", "Recipes", "Process - 002", 2, "Service: Stopped", False, False, "")
            End If

            ' Setting both flags asks the next data-logging tick to close and clear every
            ' ClassDBConn; the waiting flag is what that tick clears once it is done.
            m_NeedToCloseAllConnections = True
            m_WaitingForFinalExecution = True

            ' Recipe connections have no timer-driven close path, so they are closed here under
            ' their lock. They stay in m_colRecipeConns.
            SyncLock m_colRecipeConns
                For Each RecipeConn As ClassRecipeConn In m_colRecipeConns.Values
                    RecipeConn.CloseConnection()
                Next
            End SyncLock

            m_NeedToCloseAllAlarmConnections = True
            m_WaitingForFinalAlarmExecution = True

            ' The data-logging wait comes first and the alarm wait second. Each wait ends only
            ' when its logging timer clears the flag.
            While m_WaitingForFinalExecution
                Thread.Sleep(500)
            End While

            While m_WaitingForFinalAlarmExecution
                Thread.Sleep(500)
            End While

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Timer callback that exchanges values with the service. It asks FENREVELNetwork for new
    ''' values, sending the full-set request when one is pending, and queues the result for
    ''' ProcessValues. It then builds a flat name/value array containing any history results, recipe
    ''' data to return, and the buffering state, and sends it back with
    ''' SetValuesForLocalOPCSystemsDatabase.
    ''' </summary>
    Private Sub GetValuesFromService(ByVal state As Object)

        ' Same reentrancy guard pattern as the other timer callbacks.
        If m_InGetValuesFromService Then
            Exit Sub
        End If
        m_InGetValuesFromService = True

        Dim NeedsAll As Boolean = False
        Try
            'First Step: get new values - we always get new values even if we do not process them due to RuntimeStarted = false
            'These values are start/stop of databases and pending results
            'One of the values could be another update for new parameters
            SyncLock m_ValuesFromServiceQueue
                ' The flag is read and cleared under the lock, so a full request raised by
                ' ProcessValues between the read and the clear is not lost.
                NeedsAll = NeedsAllValuesFromService
                NeedsAllValuesFromService = False
            End SyncLock
            ' The result is queued for ProcessValues rather than processed here, which keeps this
            ' 30 ms poll short. A Nothing result queues nothing.
            Dim NewValuesLocal() As Object = DirectCast(FENREVELNetwork.ReturnValuesForLocalOPCSystemsDatabase(NeedsAll), Object())
            ' Reset as soon as the call has returned, so the Catch below asks for the full set
            ' again only when the call or the cast itself failed, not when a later step fails.
            NeedsAll = False
            If Not NewValuesLocal Is Nothing Then
                m_ValuesFromServiceQueue.Enqueue(NewValuesLocal)
            End If

            ' The outgoing array alternates a name string with its value, the same layout
            ' ProcessValues reads on the incoming side, e.g. {"HistoryDataResults", results(),
            ' "DataBufferingIsActive", True, ...}.
            Dim objectArray As New List(Of Object)

            'Add Values here adding a String with the functionality followed by an object

            If m_HistoryDataResultsAvailable Then
                m_HistoryDataResultsAvailable = False
                Dim objectValue As Object
                Dim tempArray As New List(Of Object)
                While HistoryDataResultsQueue.TryDequeue(objectValue)
                    tempArray.Add(objectValue)
                End While
                ' The name/value pair is added only when something was dequeued, so no empty
                ' "HistoryDataResults" entry is sent.
                If tempArray.Count > 0 Then
                    Dim objectValues() As Object = tempArray.ToArray
                    objectArray.Add("HistoryDataResults")
                    objectArray.Add(objectValues)
                End If
            End If

            If m_HistoryAlarmResultsAvailable Then
                m_HistoryAlarmResultsAvailable = False
                Dim objectValue As Object
                Dim tempArray As New List(Of Object)
                While HistoryAlarmResultsQueue.TryDequeue(objectValue)
                    tempArray.Add(objectValue)
                End While
                ' Same rule for alarm history: the pair is sent only when at least one result was
                ' dequeued.
                If tempArray.Count > 0 Then
                    Dim objectValues() As Object = tempArray.ToArray
                    objectArray.Add("HistoryAlarmResults")
                    objectArray.Add(objectValues)
                End If
            End If

            'There is a current recipe data loaded in the service, add it
            If ThereIsRecipeDataToReturn Then
                ThereIsRecipeDataToReturn = False
                ' The name is added before the data is gathered, so the pair always has a value,
                ' possibly an empty array. Inside it, entries alternate connection name and
                ' GetDataToReturn.
                objectArray.Add("RecipeDataToReturn")
                Dim tempArray As New List(Of Object)
                SyncLock m_colRecipeConns
                    For Each RecipeConn As ClassRecipeConn In m_colRecipeConns.Values
                        ' Connections with a blank Name are skipped, including one created in
                        ' ProcessRecipes from a blank ConnName.
                        If RecipeConn.NewDataAvialble AndAlso RecipeConn.Name <> "" Then
                            tempArray.Add(RecipeConn.Name)
                            tempArray.Add(RecipeConn.GetDataToReturn)
                        End If
                    Next
                End SyncLock
                objectArray.Add(tempArray.ToArray)
            End If

            ' These six name/value pairs are appended on every poll, so each send carries at least
            ' 12 entries even when nothing else changed.
            objectArray.Add("DataBufferingIsActive")
            objectArray.Add(DataBufferingIsActive)
            objectArray.Add("InitialBufferTime")
            objectArray.Add(InitialBufferTime)
            objectArray.Add("LastBufferTime")
            objectArray.Add(LastBufferTime)

            objectArray.Add("AlarmBufferingIsActive")
            objectArray.Add(AlarmBufferingIsActive)
            objectArray.Add("InitialAlarmBufferTime")
            objectArray.Add(InitialAlarmBufferTime)
            objectArray.Add("LastAlarmBufferTime")
            objectArray.Add(LastAlarmBufferTime)

            If objectArray.Count > 0 Then
                FENREVELNetwork.SetValuesForLocalOPCSystemsDatabase(objectArray.ToArray)
            End If

            ' Logs recovery only after a previous failure in this method.
            If m_SystemErrorServiceDatabaseProcess1 Then
                m_SystemErrorServiceDatabaseProcess1 = False
                LogSystemError(0, False, "MainService", "Database", "Process - 001", 1, "ClassOPCSystemsDatabase: ProcessValues: Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' If the full-set request was in progress when the failure happened, the flag is
            ' raised again so the next poll repeats it.
            LogSystemErrorWithStack(0, True, "MainService", "Database", "Process - 001", 1, "ClassOPCSystemsDatabase: ProcessValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDatabaseProcess1 = True
            If NeedsAll Then
                NeedsAllValuesFromService = True
            End If
        End Try
        m_InGetValuesFromService = False


    End Sub

    ''' <summary>
    ''' Timer callback that drains m_ValuesFromServiceQueue and unpacks each queued Object() array
    ''' as name/value pairs. Parameters and write values go to the logging queues, and recipe data
    ''' goes to its queue. Turn-off lists and history read requests are applied directly. After each
    ''' array it checks for runtime start or stop transitions and calls ProcessPendingResults.
    ''' </summary>
    Private Sub ProcessValues(ByVal state As Object)


        If m_InProcessValues Then
            Exit Sub
        End If
        m_InProcessValues = True


        Try
            Dim tempArray As New List(Of Object)
            Dim queuedValue As Object

            'Get Queued Values
            While m_ValuesFromServiceQueue.TryDequeue(queuedValue)
                tempArray.Add(queuedValue)
            End While
            ' The guard is cleared here because this early exit skips the reset at the end.
            If tempArray.Count = 0 Then
                'There is nothing to process
                m_InProcessValues = False
                Exit Sub
            End If
            Dim QueuedValues() As Object = tempArray.ToArray

            Try

                ' For Each casts each queued element to Object(). An element of another type
                ' raises into the inner Catch, and the remaining arrays of this batch, already
                ' dequeued, are not processed.
                For Each NewValues As Object() In QueuedValues

                    If Not NewValues Is Nothing Then

                        Dim NewValuesLength As Integer = 0
                        Dim NewValuesIndex As Integer = 0
                        Dim ReadValue As String

                        Dim ObjectValue As Object

                        'Second Step - Set all NewValues

                        Dim unArrayLength As Integer = NewValues.GetLength(0)
                        ' The array must alternate name and value, so its length is even. For
                        ' example, 6 elements give 3 pairs, read at indices 0/1, 2/3 and 4/5.
                        If unArrayLength >= 0 Then NewValuesLength = CType(unArrayLength / 2, Integer)
                        If NewValuesLength > 0 Then

                            NewValuesIndex = 0
                            Dim x As Integer
                            For x = 0 To NewValuesLength - 1

                                ReadValue = CStr(NewValues(NewValuesIndex))
                                NewValuesIndex += 1
                                ObjectValue = NewValues(NewValuesIndex)
                                NewValuesIndex += 1

                                ' Names not listed here are ignored.
                                Select Case ReadValue
                                    ' Parameters are only queued here; ProcessDataLogging applies
                                    ' them on its next tick, together with any write values that
                                    ' arrive with them.
                                    Case "DBConnParameters"
                                        Dim NewParameters() As Object = DirectCast(ObjectValue, Object())
                                        m_SetDBConnParametersQueue.Enqueue(NewParameters)
                                    Case "AlarmDBConnParameters"
                                        Dim NewParameters() As Object = DirectCast(ObjectValue, Object())
                                        m_SetAlarmConnParametersQueue.Enqueue(NewParameters)
                                    ' Recipe data is queued as it arrives, without a cast.
                                    ' ProcessRecipes checks the flag before draining the queue.
                                    Case "RecipeConnData"
                                        m_RecipeDataQueue.Enqueue(ObjectValue)
                                        m_RecipeDataAvailable = True
                                    Case "DBConnWriteValues"
                                        Dim NewWriteValues() As Object = DirectCast(ObjectValue, Object())
                                        m_SetDBConnWriteValuesQueue.Enqueue(NewWriteValues)
                                    Case "AlarmDBConnWriteValues"
                                        Dim NewWriteValues() As Object = DirectCast(ObjectValue, Object())
                                        m_SetAlarmConnWriteValuesQueue.Enqueue(NewWriteValues)
                                    Case "DBConnsThatShouldBeRunning"
                                        ' The set is replaced, not merged: a group left out of
                                        ' this list is closed by ProcessDataLogging. Duplicate
                                        ' names in the list collapse to one key, and the lock
                                        ' matches the one ProcessDataLogging takes while reading
                                        ' the set.
                                        SyncLock m_DBConnsToBeRunning
                                            m_DBConnsToBeRunning.Clear()
                                            Dim DBConnsToBeRunning() As String = DirectCast(ObjectValue, String())
                                            For Each GroupName As String In DBConnsToBeRunning
                                                If Not m_DBConnsToBeRunning.ContainsKey(GroupName) Then
                                                    m_DBConnsToBeRunning.Add(GroupName, GroupName)
                                                End If
                                            Next
                                        End SyncLock

                                        ' Raised after the lock is released. A logging tick that
                                        ' sees the flag then reads the complete new set.
                                        m_NeedsProcessOfDBsThatShouldBeRunning = True

                                    ' Alarm turn-offs are queued, so ProcessAlarmLogging applies
                                    ' them after any parameters and write values from the same
                                    ' tick.
                                    Case "AlarmDBConnsToTurnOff"
                                        Dim AlarmDBConnsToTurnOff As String() = DirectCast(ObjectValue, String())
                                        m_TurnOffAlarmConnsQueue.Enqueue(AlarmDBConnsToTurnOff)
                                    ' Recipe turn-offs take effect immediately, under the recipe
                                    ' lock.
                                    Case "RecipeConnsToTurnOff"
                                        Dim RecipeConnsToTurnOff As String() = DirectCast(ObjectValue, String())
                                        TurnOffRecipeConns(RecipeConnsToTurnOff)

                                    ' History read requests are registered at once. Their results
                                    ' are collected by ProcessPendingResults at the end of this
                                    ' same array.
                                    Case "ReadDB"
                                        If m_LogTransactionsReadDB Then LogCustomString("ReadDB", "Reached ProcessValues")
                                        Dim localArrayOfReadDBs() As Object = DirectCast(ObjectValue, Object())
                                        SetReadDBs(localArrayOfReadDBs)
                                    Case "ReadAlarmDB"
                                        Dim localArrayOfReadAlarmDBs() As Object = DirectCast(ObjectValue, Object())
                                        SetReadAlarmDBs(localArrayOfReadAlarmDBs)

                                End Select


                            Next
                        End If

                        ' Detects a True-to-False change of RuntimeStarted. It is checked only
                        ' when a queued array arrives, so the change is seen on the next array
                        ' after the stop.
                        If m_PreviousRuntimeStarted And Not RuntimeStarted Then
                            'Service just stopped, close the connections
                            m_NeedToCloseAllConnections = True
                            m_NeedToCloseAllAlarmConnections = True
                            SyncLock m_colRecipeConns
                                For Each RecipeConn As ClassRecipeConn In m_colRecipeConns.Values
                                    RecipeConn.CloseConnection()
                                Next
                                ' Unlike StoppingService, a runtime stop also empties the recipe
                                ' dictionary, so recipe connections are created afresh from the
                                ' next recipe data.
                                m_colRecipeConns.Clear()
                            End SyncLock

                            m_WillNeedConfigurationsOnRuntimeStarted = True
                        End If

                        ' On the first array seen after the runtime restarts, the next poll asks
                        ' the service for the full set, which rebuilds the connections cleared
                        ' above.
                        If m_WillNeedConfigurationsOnRuntimeStarted AndAlso RuntimeStarted Then
                            m_WillNeedConfigurationsOnRuntimeStarted = False
                            SyncLock m_ValuesFromServiceQueue
                                NeedsAllValuesFromService = True
                            End SyncLock
                        End If

                        m_PreviousRuntimeStarted = RuntimeStarted

                        ' Runs once per queued array, so finished history reads are collected even
                        ' when the array carried no "ReadDB" entries.
                        ProcessPendingResults()
                    End If

                    ' Logs recovery after each array that gets through, once a previous failure
                    ' has set the flag.
                    If m_SystemErrorServiceDatabaseProcess4 Then
                        m_SystemErrorServiceDatabaseProcess4 = False
                        LogSystemError(0, False, "MainService", "Database", "Process - 004", 4, "ClassOPCSystemsDatabase: ProcessValues: Main OK", False, False, "")
                    End If

                Next

            Catch ex2 As Exception
                LogSystemErrorWithStack(0, True, "MainService", "Database", "Process - 004", 4, "ClassOPCSystemsDatabase: ProcessValues: Main Exception: " & ex2.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorServiceDatabaseProcess4 = True
            End Try

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "Database", "Process - 004", 4, "ClassOPCSystemsDatabase: ProcessValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDatabaseProcess4 = True
        End Try
        m_InProcessValues = False


    End Sub

    ''' <summary>
    ''' Round-robin write scheduling for data-logging connections that share a DBConnectionNumber.
    ''' Only one non-MSMQ instance per number is pending at a time, and each instance with
    ''' parameters set gets one turn before a new round begins. A first pass frees finished slots
    ''' and resets finished rounds; a second pass gives free slots to the next instance and tells
    ''' each chosen instance to open or write. Called from ProcessDataLogging under normal
    ''' operation.
    ''' </summary>
    Private Sub ProcessDBConnsMaster()

        Try
            'Loop must Call All-The-Time DBConnections to Allow them to check Open status, etc
            SyncLock m_colDBConns

                'Trying to call a connection as per a "Round Robin", we add all the connections to a Public Dictionary
                'among all DBConns to make sure the database is not called more than once at the same time.
                '"ConnString_DBConnNumber" is the key, a pointer to DBConnsInProcess is used to know if the connection is 
                'already in progress
                Dim DBConnProcessed As ClassDBConn
                Dim DBsBeingProcessed As ClassDBsBeingProcessed

                ' First pass: release slots whose pending instance no longer has a write pending,
                ' and start a new round where everyone has had a turn.
                For Each DBsBeingProcessed In m_DBConnectionsHashtable.Values

                    If DBsBeingProcessed.DBPending <> "" Then
                        If m_colDBConns.ContainsKey(DBsBeingProcessed.DBPending) Then
                            ' A write is finished when the pending instance reports WriteIsPending
                            ' False. It is then recorded as having had its turn, and the slot is
                            ' freed.
                            If Not DirectCast(m_colDBConns(DBsBeingProcessed.DBPending), ClassDBConn).WriteIsPending Then
                                If Not DBsBeingProcessed.DBsAlreadyProcessed.ContainsKey(DBsBeingProcessed.DBPending) Then
                                    DBsBeingProcessed.DBsAlreadyProcessed.Add(DBsBeingProcessed.DBPending, DBsBeingProcessed.DBPending)
                                End If
                                DBsBeingProcessed.DBPending = "" 'The Write has completed, this connection can write a new Write when available
                            End If
                        Else 'This DBConn object seems to be closed, Clear cue and only fill it with new DBConns when they are done being processed
                            ' When the pending name is not a key of m_colDBConns, the instance is
                            ' marked as done and the slot is freed without waiting.
                            If Not DBsBeingProcessed.DBsAlreadyProcessed.ContainsKey(DBsBeingProcessed.DBPending) Then
                                DBsBeingProcessed.DBsAlreadyProcessed.Add(DBsBeingProcessed.DBPending, DBsBeingProcessed.DBPending)
                            End If
                            DBsBeingProcessed.DBPending = ""
                        End If
                    End If

                    'If Empty, we can add a new process if it exists
                    If DBsBeingProcessed.DBPending = "" Then
                        ' Round completion check. For example, number 3 has instances A, B and C
                        ' with parameters set: with {A, B} already processed, C is missing, so the
                        ' round continues; with {A, B, C} the set is cleared and A can go again.
                        If DBsBeingProcessed.DBsAlreadyProcessed.Count > 0 Then
                            'This is a check to make sure there is no second connection with a write pending
                            Dim SecondOneToProcess As Boolean = False
                            For Each DBConnInList As ClassDBConn In m_colDBConns.Values
                                If DBConnInList.DBConnectionNumber = DBsBeingProcessed.DBConnectionNumber Then 'This is the only check inside this "for" to make sure we check only connections from the same database
                                    If DBConnInList.m_ParametersAreSet Then
                                        If Not DBsBeingProcessed.DBsAlreadyProcessed.ContainsKey(DBConnInList.InstanceGUID) Then
                                            SecondOneToProcess = True
                                        End If
                                    End If
                                End If
                            Next
                            If Not SecondOneToProcess Then
                                DBsBeingProcessed.DBsAlreadyProcessed.Clear()
                            End If
                        End If
                    End If

                Next

                'Do a "Round Robin Call"
                For Each DBConnKeyValue As KeyValuePair(Of String, Object) In m_colDBConns

                    DBConnProcessed = DirectCast(DBConnKeyValue.Value, ClassDBConn)
                    'Is PendingAndAlreadyExists is true, this connection is already on process
                    Dim PendingAndAlreadyExists As Boolean = False

                    If DBConnProcessed.m_ParametersAreSet Then

                        ' MSMQ connections skip the round-robin entirely: they are eligible every
                        ' tick and are never recorded in DBPending.
                        If DBConnProcessed.IsMSMQ Then
                            PendingAndAlreadyExists = True
                        Else
                            If m_DBConnectionsHashtable.ContainsKey(DBConnProcessed.DBConnectionNumber) Then
                                DBsBeingProcessed = DirectCast(m_DBConnectionsHashtable(DBConnProcessed.DBConnectionNumber), ClassDBsBeingProcessed)
                                ' Eligible only when the slot is free and this instance has not
                                ' had a turn in the current round.
                                If DBsBeingProcessed.DBPending = "" Then
                                    If Not DBsBeingProcessed.DBsAlreadyProcessed.ContainsKey(DBConnProcessed.InstanceGUID) Then
                                        PendingAndAlreadyExists = True
                                    End If
                                Else
                                    'this shouldn't happen
                                End If
                            Else
                                'this shouldn't happen
                                DBsBeingProcessed = New ClassDBsBeingProcessed(DBConnProcessed.DBConnectionNumber)
                                m_DBConnectionsHashtable.Add(DBConnProcessed.DBConnectionNumber, DBsBeingProcessed)
                                PendingAndAlreadyExists = True 'This one is new and no other connections are in progress
                            End If
                        End If


                    End If

                    ' Closing takes priority: a connection flagged for closing only gets
                    ' CheckToClose, never an open or a write.
                    If DBConnProcessed.FlagForClosing Then
                        DBConnProcessed.CheckToClose()
                    ElseIf PendingAndAlreadyExists Then
                        If Not DBConnProcessed.IsMSMQ Then
                            DBsBeingProcessed.DBPending = DBConnProcessed.InstanceGUID
                        End If

                        ' And binds tighter than Or, and neither short-circuits. It reads: not
                        ' LastTryWasOpening, and (SetToOpenAgain, or (not Pending, and (not Open
                        ' or new parameters))). For example, a Closed connection whose last turn
                        ' was a write is opened. An Open one with no new parameters writes when
                        ' its queue has values, so opening and writing alternate through
                        ' LastTryWasOpening.
                        If Not DBConnProcessed.LastTryWasOpening And (DBConnProcessed.SetToOpenAgain Or Not (DBConnProcessed.ConnectionState = ConnectionStateTypes.Pending) And (Not (DBConnProcessed.ConnectionState = ConnectionStateTypes.Open) Or DBConnProcessed.NeedsOpenConnectionFromNewParameters)) Then
                            DBConnProcessed.LastTryWasOpening = True
                            DBConnProcessed.StartProcessValuesMaster()
                        Else
                            If DBConnProcessed.WriteQueueHasValues Then
                                DBConnProcessed.LastTryWasOpening = False
                                DBConnProcessed.ProcessRawWriteQueue()
                            Else
                                DBConnProcessed.LastTryWasOpening = True
                                DBConnProcessed.StartProcessValuesMaster()
                            End If
                        End If
                    ElseIf DBConnProcessed.ProcesingBufferFiles Then
                        If DBConnProcessed.WriteQueueHasValues Then
                            DBConnProcessed.CheckToBufferDirectly()
                        End If
                    End If
                Next

            End SyncLock

            If m_SystemErrorServiceDataLogProcess2 Then
                m_SystemErrorServiceDataLogProcess2 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessDBConnsMaster: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "DataLog", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessDBConnsMaster: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogProcess2 = True
        End Try


    End Sub

    ''' <summary>
    ''' Every alarm connection is processed on every tick, with no round-robin. Exceptions reach the
    ''' Catch in ProcessAlarmLogging.
    ''' </summary>
    Private Sub ProcessAlarmDBConnsMaster()

        SyncLock m_colAlarmDBConns
            For Each DBConn As ClassAlarmDBConn In m_colAlarmDBConns.Values
                DBConn.ProcessValuesMaster()
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Applies one parameter array: pairs of DBConnString and parameter Object(). It creates or
    ''' reuses each ClassDBConn, sets its parameters, and gives it a connection number among
    ''' instances that share its SetConnString. New numbers are allowed up to MaxDBConnections;
    ''' beyond that limit the least-loaded number is reused. The chosen name and number are set with
    ''' SetConnNumbers.
    ''' </summary>
    Private Sub SetDBConnParameters(ByVal objectValues() As Object)

        Dim objectValuesLength As Integer
        Dim x As Integer

        Try
            If objectValues Is Nothing Then Exit Sub
            'Here we must dimension and fill values for LocalDBConns
            'But not necessarily change DBConn objects

            Dim IndexInObjectValue As Integer
            Dim DBConnString As String
            Dim objectValue As Object()
            Dim LocalDBConn As ClassDBConn
            ' Pairs again: an even-length array of n×2 elements yields n connections. An array too
            ' short to form a pair returns without changes.
            objectValuesLength = CType(objectValues.GetLength(0) / 2, Integer)

            If objectValuesLength < 1 Then Exit Sub


            'DBConnString - a unique key of the type "ConnName_AccessType_ConnectionString"
            'ConnName = The name of the DataBase that is associated with a DataLogging Group (Software Name)
            'AccessType = MSMQ, SQLServer, Oracle, etc.
            'ConnectionString = The string we used to logon to the Database
            IndexInObjectValue = 0

            'Next we iterate LocalDBConns to determine a new ConnNumber for new DBconns.

            'LocalDBConns can have multiple replicas for each name-accessType-connString 
            'Using MaxDBConnections to determine if we iterate replicas of not.  if 1, we do not iterate replicas.
            'Using DBConnsAllowedPerProcessor to set a maximum number for replicas of name-accessType-connString 

            Dim ListOf1DConns As New Dictionary(Of String, Object)

            Dim Dic1 As Dictionary(Of String, Object)
            Dim DicGUID As Dictionary(Of String, Object)

            ' The lock is held across the map build and all updates, so the map stays consistent
            ' with m_colDBConns while numbers are assigned.
            SyncLock m_colDBConns

                'This loop is used to fill ListOf1DConns to determine if there is a replica available to use
                For Each DBConn As ClassDBConn In m_colDBConns.Values

                    If ListOf1DConns.ContainsKey(DBConn.SetConnString) Then
                        Dic1 = DirectCast(ListOf1DConns(DBConn.SetConnString), Dictionary(Of String, Object))
                    Else
                        Dic1 = New Dictionary(Of String, Object)
                        ListOf1DConns.Add(DBConn.SetConnString, Dic1)
                    End If

                    If Dic1.ContainsKey(DBConn.ConnNumberOnly) Then
                        DicGUID = DirectCast(Dic1(DBConn.ConnNumberOnly), Dictionary(Of String, Object))
                    Else
                        DicGUID = New System.Collections.Generic.Dictionary(Of String, Object)
                        Dic1.Add(DBConn.ConnNumberOnly, DicGUID)
                    End If

                    If Not DicGUID.ContainsKey(DBConn.InstanceGUID) Then
                        DicGUID.Add(DBConn.InstanceGUID, False)
                    End If

                Next


                For x = 0 To objectValuesLength - 1

                    DBConnString = CStr(objectValues(IndexInObjectValue))
                    IndexInObjectValue += 1
                    objectValue = DirectCast(objectValues(IndexInObjectValue), Object())
                    IndexInObjectValue += 1

                    Dim AssignNewConnNumber As Boolean = False

                    'If A ConnNumber Cannot Be Found, This Flag is Set to 1 to Get the New One
                    If m_colDBConns.ContainsKey(DBConnString) Then
                        LocalDBConn = DirectCast(m_colDBConns(DBConnString), ClassDBConn)
                        ' A connection named again in the parameters is no longer closed by
                        ' ProcessDBConnsMaster, even if an earlier tick had flagged it.
                        LocalDBConn.FlagForClosing = False
                    Else
                        LocalDBConn = New ClassDBConn(DBConnString)
                        m_colDBConns.Add(DBConnString, LocalDBConn)
                    End If

                    'This Will Set The Parameters For the New DBConn or the Current DBConn
                    'If the parameters are returned as blank, a timer handling system will notice and the DBConn will be removed
                    LocalDBConn.SetParameters(objectValue)

                    If ListOf1DConns.ContainsKey(LocalDBConn.SetConnString) Then
                        Dic1 = DirectCast(ListOf1DConns(LocalDBConn.SetConnString), Dictionary(Of String, Object))
                    Else
                        ' A SetConnString that no existing connection used always needs a number.
                        AssignNewConnNumber = True
                        Dic1 = New Dictionary(Of String, Object)
                        ListOf1DConns.Add(LocalDBConn.SetConnString, Dic1)
                    End If

                    ' The current number is kept only when the map already lists this instance
                    ' under that number. A number of 0 or less always means a new number is
                    ' assigned.
                    If LocalDBConn.ConnNumberOnly > 0 Then

                        If Dic1.ContainsKey(LocalDBConn.ConnNumberOnly) Then
                            DicGUID = DirectCast(Dic1(LocalDBConn.ConnNumberOnly), Dictionary(Of String, Object))
                            If DicGUID.ContainsKey(LocalDBConn.InstanceGUID) Then
                            Else
                                AssignNewConnNumber = True
                            End If
                        Else
                            AssignNewConnNumber = True
                        End If

                    Else
                        'the system already got a new connNumber and it needs to be reprocessed
                        AssignNewConnNumber = True
                    End If

                    'This DBConn could not have a ConnNumber set for any of the reasons below
                    If AssignNewConnNumber Then
                        'There Is No Associated Number for New DBconn OR This is a DBConn That is acting as the master with a new OPC Connection Name
                        If ListOf1DConns.ContainsKey(LocalDBConn.SetConnString) Then
                            Dic1 = DirectCast(ListOf1DConns(LocalDBConn.SetConnString), Dictionary(Of String, Object))
                        Else
                            Dic1 = New Dictionary(Of String, Object)
                            ListOf1DConns.Add(LocalDBConn.SetConnString, Dic1)
                        End If
                        ' Under the limit, the lowest unused number from 1 upward is taken. For
                        ' example, with MaxDBConnections 3 and numbers {1, 3} in use, the count of
                        ' 2 is under 3, 1 is taken and 2 is free, so the name becomes
                        ' SetConnString & "_2".
                        If Dic1.Count < MaxDBConnections Then
                            'We can add a new ConnNumber because we are under the limit
                            'we add a 1 to a nulled Dictionary anyway so later the second part of the If always works
                            DicGUID = New Dictionary(Of String, Object)
                            Dim LocalConnNumber As Integer = 1
                            Dim FoundOneAvailable As Boolean = True
                            While FoundOneAvailable
                                If Not Dic1.ContainsKey(LocalConnNumber) Then
                                    Dic1.Add(LocalConnNumber, DicGUID)
                                    LocalDBConn.SetConnNumbers(LocalDBConn.SetConnString & "_" & LocalConnNumber.ToString, LocalConnNumber)
                                    DicGUID.Add(LocalDBConn.InstanceGUID, False)
                                    Exit While
                                Else
                                    LocalConnNumber += 1
                                End If
                            End While
                        Else
                            'We need to find which available ConnNumber (if any) has the lesser number of DBConns
                            Dim ConnNumberWithLessDBConns As Integer = Integer.MaxValue
                            Dim ConnNumberOfConnNumberWithLessDBConns As Integer
                            Dim ConnNumber As Integer
                            Dim DictionaryOfGUIDs As Dictionary(Of String, Object)
                            For Each DBConns As KeyValuePair(Of String, Object) In Dic1
                                ConnNumber = CType(DBConns.Key, Integer)
                                DictionaryOfGUIDs = DirectCast(DBConns.Value, Dictionary(Of String, Object))
                                If ConnNumberWithLessDBConns > DictionaryOfGUIDs.Count Then
                                    ConnNumberOfConnNumberWithLessDBConns = ConnNumber
                                    ConnNumberWithLessDBConns = DictionaryOfGUIDs.Count
                                End If
                            Next
                            'At this moment we should have which ConnNumber makes the most sense to use
                            DicGUID = DirectCast(Dic1(ConnNumberOfConnNumberWithLessDBConns.ToString), Dictionary(Of String, Object))
                            If Not DicGUID.ContainsKey(LocalDBConn.InstanceGUID) Then
                                DicGUID.Add(LocalDBConn.InstanceGUID, False)
                            End If
                            LocalDBConn.SetConnNumbers(LocalDBConn.SetConnString & "_" & ConnNumberOfConnNumberWithLessDBConns.ToString, ConnNumberOfConnNumberWithLessDBConns)
                        End If
                    End If

                Next

            End SyncLock

            If m_SystemErrorServiceDataLogProcess3 Then
                m_SystemErrorServiceDataLogProcess3 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 003", 3, "ClassOPCSystemsDatabase: SetDBConnParameters: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "DataLog", "Process - 003", 3, "ClassOPCSystemsDatabase: SetDBConnParameters: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogProcess3 = True
        End Try
    End Sub
    ''' <summary>
    ''' Applies one alarm parameter array of AlarmDBConnString and parameter Object() pairs. Each
    ''' ClassAlarmDBConn is created if missing, then receives its parameters. No connection
    ''' numbering is done for alarms.
    ''' </summary>
    Private Sub SetAlarmDBConnParameters(ByVal objectValues() As Object)

        Dim objectValuesLength As Integer
        Dim x As Integer

        Try
            If objectValues Is Nothing Then Exit Sub

            ' Same even-length pair layout as the data-logging parameters.
            objectValuesLength = CType(objectValues.GetLength(0) / 2, Integer)

            If objectValuesLength < 1 Then Exit Sub


            Dim IndexInObjectValue As Integer = 0
            Dim AlarmDBConnString As String
            Dim objectValue As Object()
            Dim LocalAlarmDBConn As ClassAlarmDBConn


            ' Held for the whole batch so ProcessAlarmDBConnsMaster never sees a connection added
            ' partway through.
            SyncLock m_colAlarmDBConns
                For x = 0 To objectValuesLength - 1

                    AlarmDBConnString = CStr(objectValues(IndexInObjectValue))
                    IndexInObjectValue += 1
                    objectValue = DirectCast(objectValues(IndexInObjectValue), Object())
                    IndexInObjectValue += 1


                    If m_colAlarmDBConns.ContainsKey(AlarmDBConnString) Then
                        LocalAlarmDBConn = DirectCast(m_colAlarmDBConns(AlarmDBConnString), ClassAlarmDBConn)
                    Else
                        LocalAlarmDBConn = New ClassAlarmDBConn(AlarmDBConnString)
                        m_colAlarmDBConns.Add(AlarmDBConnString, LocalAlarmDBConn)
                    End If

                    'This Will Set The Paramters For the New DBConn or the Current DBConn
                    'If the parameters are returned as blank, a timer handling system will notice and the DBConn will be removed
                    LocalAlarmDBConn.SetParameters(objectValue)

                Next
            End SyncLock

            If m_SystemErrorServiceAlarmLogProcess1 Then
                m_SystemErrorServiceAlarmLogProcess1 = False
                LogSystemError(0, False, "MainService", "AlarmLog", "Process - 001", 1, "ClassOPCSystemsDatabase: SetAlarmDBConnParameters: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "AlarmLog", "Process - 001", 1, "ClassOPCSystemsDatabase: SetAlarmDBConnParameters: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceAlarmLogProcess1 = True
        End Try
    End Sub

    ''' <summary>
    ''' Closes each named alarm connection with CloseConnection(False) and removes it from
    ''' m_colAlarmDBConns. Names that are not present are ignored; a Nothing list does nothing.
    ''' </summary>
    Private Sub TurnOffAlarmDBConns(ByVal AlarmDBConnsToTurnOff As String())
        Try

            If AlarmDBConnsToTurnOff Is Nothing Then Exit Sub

            SyncLock m_colAlarmDBConns
                For Each AlarmDBConnString As String In AlarmDBConnsToTurnOff
                    If m_colAlarmDBConns.ContainsKey(AlarmDBConnString) Then
                        DirectCast(m_colAlarmDBConns(AlarmDBConnString), ClassAlarmDBConn).CloseConnection(False)
                        m_colAlarmDBConns.Remove(AlarmDBConnString)
                    End If
                Next
            End SyncLock

            If m_SystemErrorServiceAlarmLogProcess2 Then
                m_SystemErrorServiceAlarmLogProcess2 = False
                LogSystemError(0, False, "MainService", "AlarmLog", "Process - 002", 2, "ClassOPCSystemsDatabase: TurnOffAlarmDBConns: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "AlarmLog", "Process - 002", 2, "ClassOPCSystemsDatabase: TurnOffAlarmDBConns: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceAlarmLogProcess2 = True
        End Try
    End Sub

    ''' <summary>
    ''' Closes and removes each named recipe connection under the recipe lock. Unknown names are
    ''' skipped.
    ''' </summary>
    Private Sub TurnOffRecipeConns(ByVal RecipeConnsToTurnOff As String())
        Try

            If RecipeConnsToTurnOff Is Nothing Then Exit Sub

            SyncLock m_colRecipeConns
                For Each RecipeString As String In RecipeConnsToTurnOff
                    If m_colRecipeConns.ContainsKey(RecipeString) Then
                        DirectCast(m_colRecipeConns(RecipeString), ClassRecipeConn).CloseConnection()
                        m_colRecipeConns.Remove(RecipeString)
                    End If
                Next
            End SyncLock

            If m_SystemErrorServiceRecipesProcess1 Then
                m_SystemErrorServiceRecipesProcess1 = False
                LogSystemError(0, False, "MainService", "Recipes", "Process - 001", 1, "ClassOPCSystemsDatabase: TurnOffRecipeConns: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "Recipes", "Process - 001", 1, "ClassOPCSystemsDatabase: TurnOffRecipeConns: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceRecipesProcess1 = True
        End Try

    End Sub

    ''' <summary>
    ''' Routes write values to data-logging connections. The input is an array of records, and each
    ''' record alternates DBConnString and value Object(). For example, {{"A", vA, "B", vB}} gives
    ''' one record with two pairs. Values for a DBConnString not in m_colDBConns are dropped, which
    ''' is why ProcessDataLogging applies parameters first.
    ''' </summary>
    Private Sub SetDBConnWriteValues(ByVal objectValues() As Object)

        Dim arrayLength As Integer
        Dim x As Integer


        Try
            If objectValues Is Nothing Then Exit Sub

            Dim ObjectLength As Integer = objectValues.GetLength(0)
            If ObjectLength < 1 Then Exit Sub

            Dim LocalDBConn As ClassDBConn
            Dim ReadValues() As Object
            Dim RecordIndex As Integer = 0
            Dim DBConnString As String

            SyncLock m_colDBConns

                For RecordIndex = 0 To ObjectLength - 1

                    ReadValues = DirectCast(objectValues(RecordIndex), Object())

                    ' A Nothing record is skipped, and the records after it are still processed.
                    If Not ReadValues Is Nothing Then

                        arrayLength = CType(ReadValues.GetLength(0) / 2, Integer)

                        If arrayLength > 0 Then

                            Dim ValueIndex As Integer = 0

                            For x = 0 To arrayLength - 1

                                DBConnString = CStr(ReadValues(ValueIndex))
                                ValueIndex += 1

                                Dim ObjectValue As Object() = DirectCast(ReadValues(ValueIndex), Object())
                                ValueIndex += 1
                                ' Only existing connections receive values, through
                                ' UpdateRawWriteQueue. ProcessDBConnsMaster later drains them with
                                ' ProcessRawWriteQueue or CheckToBufferDirectly.
                                If m_colDBConns.ContainsKey(DBConnString) Then
                                    LocalDBConn = DirectCast(m_colDBConns(DBConnString), ClassDBConn)
                                    LocalDBConn.UpdateRawWriteQueue(ObjectValue)
                                End If

                            Next
                        End If
                    End If

                Next
            End SyncLock

            If m_SystemErrorServiceDataLogProcess5 Then
                m_SystemErrorServiceDataLogProcess5 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 005", 5, "ClassOPCSystemsDatabase: SetDBConnWriteValues: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "DataLog", "Process - 005", 5, "ClassOPCSystemsDatabase: SetDBConnWriteValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogProcess5 = True
        End Try
    End Sub

    ''' <summary>
    ''' Alarm counterpart of SetDBConnWriteValues. It uses the same record and pair layout, hands
    ''' values to SetWriteValues on existing ClassAlarmDBConn objects, and drops values for unknown
    ''' names.
    ''' </summary>
    Private Sub SetAlarmDBConnWriteValues(ByVal objectValues() As Object)

        Dim arrayLength As Integer
        Dim x As Integer


        Try
            If objectValues Is Nothing Then Exit Sub

            Dim ObjectLength As Integer = objectValues.GetLength(0)
            If ObjectLength < 1 Then Exit Sub

            Dim LocalDBConn As ClassAlarmDBConn
            Dim ReadValues() As Object
            Dim RecordIndex As Integer = 0
            Dim DBConnString As String

            SyncLock m_colAlarmDBConns

                For RecordIndex = 0 To ObjectLength - 1

                    ReadValues = DirectCast(objectValues(RecordIndex), Object())

                    If Not ReadValues Is Nothing Then

                        arrayLength = CType(ReadValues.GetLength(0) / 2, Integer)

                        If arrayLength > 0 Then

                            Dim ValueIndex As Integer = 0

                            For x = 0 To arrayLength - 1

                                DBConnString = CStr(ReadValues(ValueIndex))
                                ValueIndex += 1

                                Dim ObjectValue As Object() = DirectCast(ReadValues(ValueIndex), Object())
                                ValueIndex += 1

                                If m_colAlarmDBConns.ContainsKey(DBConnString) Then
                                    LocalDBConn = DirectCast(m_colAlarmDBConns(DBConnString), ClassAlarmDBConn)
                                    LocalDBConn.SetWriteValues(ObjectValue)
                                End If

                            Next
                        End If
                    End If

                Next
            End SyncLock

            If m_SystemErrorServiceAlarmLogProcess3 Then
                m_SystemErrorServiceAlarmLogProcess3 = False
                LogSystemError(0, False, "MainService", "AlarmLog", "Process - 003", 3, "ClassOPCSystemsDatabase: SetAlarmDBConnWriteValues: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "AlarmLog", "Process - 003", 3, "ClassOPCSystemsDatabase: SetAlarmDBConnWriteValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceAlarmLogProcess3 = True
        End Try
    End Sub

    ''' <summary>
    ''' Collects finished history reads. Each data or alarm read that is DataReady and not yet
    ''' OkToDelete has its ResultData queued for GetValuesFromService, and Done is called on it.
    ''' Reads marked OkToDelete are then removed from their dictionary.
    ''' </summary>
    Private Sub ProcessPendingResults()


        Try
            If Me.colReadDBs.Count > 0 Then
                For Each entry As KeyValuePair(Of String, Object) In Me.colReadDBs

                    Try
                        Dim ReadDB As ClassReadDB = DirectCast(entry.Value, ClassReadDB)

                        If ReadDB IsNot Nothing Then

                            ' And does not short-circuit, so both properties are read. A read is
                            ' sent once, provided Done makes OkToDelete True.
                            If ReadDB.DataReady And Not ReadDB.OkToDelete Then

                                If m_LogTransactionsReadDB Then LogCustomString("ReadDB" & ReadDB.Name, "ProcessPendingResults: Sending back values to " & OEMSettings.OEM_Engine_Service)

                                Try
                                    HistoryDataResultsQueue.Enqueue(ReadDB.ResultData)
                                    m_HistoryDataResultsAvailable = True
                                Catch ex As Exception

                                End Try

                                ' Done runs even when queueing the result threw, because that
                                ' inner Catch swallows the error.
                                ReadDB.Done()
                            Else
                                If m_LogTransactionsReadDB Then LogCustomString("ReadDB" & ReadDB.Name, "ProcessPendingResults: History is pending")
                            End If
                        End If

                    Catch ex As Exception

                    End Try

                Next

                ' remove candidates
                Dim CandidatesRemoved As Boolean = True

                ' A Dictionary cannot be changed while For Each runs over it. Each removal
                ' therefore ends the loop and the scan restarts, so n removable entries take up to
                ' n restarts plus one final scan.
                While CandidatesRemoved
                    CandidatesRemoved = False

                    For Each entry As KeyValuePair(Of String, Object) In Me.colReadDBs

                        Try
                            Dim ReadDB As ClassReadDB = DirectCast(entry.Value, ClassReadDB)

                            If Not ReadDB Is Nothing Then

                                If ReadDB.OkToDelete Then
                                    colReadDBs.Remove(entry.Key)
                                    CandidatesRemoved = True
                                    Exit For
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next

                End While
            End If
            If Me.colReadAlarmDBs.Count > 0 Then
                For Each entry As KeyValuePair(Of String, Object) In Me.colReadAlarmDBs

                    Try
                        Dim ReadAlarmDB As ClassReadAlarmDB = DirectCast(entry.Value, ClassReadAlarmDB)

                        If Not ReadAlarmDB Is Nothing Then


                            If ReadAlarmDB.DataReady And Not ReadAlarmDB.OkToDelete Then

                                Try
                                    HistoryAlarmResultsQueue.Enqueue(ReadAlarmDB.ResultData)
                                    Me.m_HistoryAlarmResultsAvailable = True
                                Catch ex As Exception

                                End Try
                                ReadAlarmDB.Done()
                            End If
                        End If

                    Catch ex As Exception

                    End Try
                Next

                ' The alarm side avoids the restarts by collecting keys first and removing them
                ' after the scan.
                Dim RemovalList As New List(Of Object)

                For Each entry As KeyValuePair(Of String, Object) In Me.colReadAlarmDBs
                    Try
                        Dim ReadAlarmDB As ClassReadAlarmDB = DirectCast(entry.Value, ClassReadAlarmDB)

                        If ReadAlarmDB IsNot Nothing Then

                            If ReadAlarmDB.OkToDelete Then
                                RemovalList.Add(entry.Key)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next

                ' remove candidates

                For Each Key As String In RemovalList
                    colReadAlarmDBs.Remove(Key)
                Next

            End If

            If m_SystemErrorServiceDatabaseProcess2 Then
                m_SystemErrorServiceDatabaseProcess2 = False
                LogSystemError(0, False, "MainService", "Database", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessPendingResults: Main OK", False, False, "")
            End If


        Catch ex2 As Exception
            LogSystemErrorWithStack(0, True, "MainService", "Database", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessPendingResults: Main Exception: " & ex2.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDatabaseProcess2 = True
        End Try

    End Sub

    ''' <summary>
    ''' Registers history data read requests. Each element must be an Object() with at least 38
    ''' entries, indices 0 through 37. The name at index 2 keys colReadDBs, and a new request
    ''' replaces any pending one with the same name. Shorter or Nothing elements are ignored, and an
    ''' empty array changes nothing.
    ''' </summary>
    Private Sub SetReadDBs(ByVal localArrayOfReadDBs() As Object)
        Try

            If localArrayOfReadDBs Is Nothing Then Exit Sub
            Dim localArrayOfReadDBsLength As Integer = localArrayOfReadDBs.GetLength(0)
            If localArrayOfReadDBsLength < 0 Then Exit Sub

            For X As Integer = 0 To localArrayOfReadDBsLength - 1
                Dim ReadDBObject() As Object = DirectCast(localArrayOfReadDBs(X), Object())
                If Not ReadDBObject Is Nothing AndAlso ReadDBObject.GetLength(0) >= 38 Then '37 is the index to the last variable that comes from the service
                    Dim ReadDBName As String = CStr(ReadDBObject(2))
                    If colReadDBs.ContainsKey(ReadDBName) Then
                        colReadDBs.Remove(ReadDBName)
                    End If
                    ' The stored ClassReadDB is built from the full request array, and
                    ' ProcessPendingResults later reads its DataReady and ResultData.
                    colReadDBs.Add(ReadDBName, New ClassReadDB(DirectCast(localArrayOfReadDBs(X), Object())))
                End If
            Next

            If m_SystemErrorServiceHistoryProcess1 Then
                m_SystemErrorServiceHistoryProcess1 = False
                LogSystemError(0, False, "MainService", "History", "Process - 001", 1, "ClassOPCSystemsDatabase: SetReadDBs: Main OK", False, False, "")
            End If


        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "History", "Process - 001", 1, "ClassOPCSystemsDatabase: SetReadDBs: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceHistoryProcess1 = True
        End Try
    End Sub

    ''' <summary>
    ''' Alarm history counterpart of SetReadDBs. It requires at least 18 entries, indices 0 through
    ''' 17, and also takes the name from index 2; a request with an existing name replaces the old
    ''' one.
    ''' </summary>
    Private Sub SetReadAlarmDBs(ByVal localArrayOfReadAlarmDBs() As Object)
        Try

            If localArrayOfReadAlarmDBs Is Nothing Then Exit Sub
            Dim localArrayOfReadAlarmDBsLength As Integer = localArrayOfReadAlarmDBs.GetLength(0)
            If localArrayOfReadAlarmDBsLength < 0 Then Exit Sub


            For X As Integer = 0 To localArrayOfReadAlarmDBsLength - 1

                Dim ReadAlarmDBObject() As Object = DirectCast(localArrayOfReadAlarmDBs(X), Object())
                If Not ReadAlarmDBObject Is Nothing AndAlso ReadAlarmDBObject.GetLength(0) >= 18 Then '17 is the index to the last variable that comes from the service
                    Dim ReadAlarmDBName As String = CStr(ReadAlarmDBObject(2))
                    If colReadAlarmDBs.ContainsKey(ReadAlarmDBName) Then
                        colReadAlarmDBs.Remove(ReadAlarmDBName)
                    End If
                    colReadAlarmDBs.Add(ReadAlarmDBName, New ClassReadAlarmDB(DirectCast(localArrayOfReadAlarmDBs(X), Object())))
                End If
            Next

            If m_SystemErrorServiceHistoryProcess2 Then
                m_SystemErrorServiceHistoryProcess2 = False
                LogSystemError(0, False, "MainService", "History", "Process - 002", 2, "ClassOPCSystemsDatabase: SetReadAlarmDBs: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "History", "Process - 002", 2, "ClassOPCSystemsDatabase: SetReadAlarmDBs: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceHistoryProcess2 = True
        End Try
    End Sub

    ''' <summary>
    ''' Data-logging timer tick. It drains the parameter and write-value queues into snapshots and
    ''' applies all parameter arrays before any write arrays. It then closes connections whose group
    ''' is no longer in the running set, and finally either closes everything for a stop or runs one
    ''' round-robin pass. StepErrorProtection holds the last step reached and goes into the error
    ''' message, e.g. "Step: 7" for a failure while closing a removed group.
    ''' </summary>
    Private Sub ProcessDataLogging(ByVal state As Object)

        Dim StepErrorProtection As Integer = 0
        Try
            StepErrorProtection = 1
            ' The guard is inside the Try, but Exit Sub leaves at once without reaching the reset
            ' at the end, so a skipped tick does not clear the flag of the tick still running.
            If m_InProcessDataLogging Then
                Exit Sub
            End If
            m_InProcessDataLogging = True

            Dim i As Integer
            ' Setup
            Dim tempArray As New List(Of Object)
            Dim objectValue As Object
            ' Only what is queued now is taken. Arrays that arrive during this tick wait for the
            ' next one.
            While m_SetDBConnParametersQueue.TryDequeue(objectValue)
                tempArray.Add(objectValue)
            End While
            Dim SetDBConnParametersValues() As Object = tempArray.ToArray
            Dim HasSetDBConnParameters As Boolean = CBool(SetDBConnParametersValues.Length > 0)

            StepErrorProtection = 2
            Dim tempArray4 As New List(Of Object)
            Dim ObjectValue4 As Object
            While m_SetDBConnWriteValuesQueue.TryDequeue(ObjectValue4)
                tempArray4.Add(ObjectValue4)
            End While
            Dim SetDBConnWriteValuesValues() As Object = tempArray4.ToArray
            Dim HasSetDBConnWriteValues As Boolean = CBool(SetDBConnWriteValuesValues.Length > 0)

            '************************************************************************
            ' ---------------------------------------------------------------------
            ' Master Process is the listing of DB DBConns that are at the heart of the data logging system
            ' Client and Gateway Systems filter data based on DBConns Referencing the DB Here
            ' Client and Gateway Systems Local Data Logging based on DBConns Referencing the DB and Software also coming from here     

            StepErrorProtection = 3
            ' Parameters go first so that a connection created in this tick already exists when
            ' its write values are routed below; values for an unknown connection would be
            ' dropped.
            If HasSetDBConnParameters Then
                Dim Count As Integer = SetDBConnParametersValues.GetLength(0) - 1
                For i = 0 To Count
                    Dim Part() As Object = DirectCast(SetDBConnParametersValues(i), Object())
                    SetDBConnParameters(Part)
                Next
            End If

            StepErrorProtection = 4
            If HasSetDBConnWriteValues Then
                Dim Count As Integer = SetDBConnWriteValuesValues.GetLength(0) - 1
                For i = 0 To Count
                    Dim Part() As Object = DirectCast(SetDBConnWriteValuesValues(i), Object())
                    SetDBConnWriteValues(Part)
                Next
            End If

            StepErrorProtection = 5
            If m_NeedsProcessOfDBsThatShouldBeRunning Then

                Dim RemovalList As New List(Of Object)

                'The following code will remove DBConns marked for removal or add them if they are new.  It also checks if a DBConn needs to be cloned
                SyncLock m_colDBConns
                    m_NeedsProcessOfDBsThatShouldBeRunning = False

                    SyncLock m_DBConnsToBeRunning
                        For Each kvpDBConn As KeyValuePair(Of String, Object) In m_colDBConns
                            StepErrorProtection = 6
                            Dim LocalConnString As String = kvpDBConn.Key
                            'We close the connections for Groups removed from the DB, this allows the source to stop logging
                            If LocalConnString = "" Then
                                LogSystemErrorWithStack(0, True, "MainService", "DataLog", "Process - 006", 1, "ClassOPCSystemsDatabase: ProcessDataLogging: key in m_colDBConns was blank when stopping data logging group", False, False, "", New StackFrame(0, True))
                                m_SystemErrorServiceDataLogProcess6 = True
                            Else
                                If m_SystemErrorServiceDataLogProcess6 Then
                                    LogSystemError(0, False, "MainService", "DataLog", "Process - 006", 1, "Data logging group was stopped", False, False, "")
                                    m_SystemErrorServiceDataLogProcess6 = False
                                End If

                                StepErrorProtection = 7
                                ' Any connection whose key is missing from the running set is
                                ' closed, killed and flagged for closing. Its key is collected so
                                ' it can be removed after the enumeration, since the dictionary
                                ' cannot change during For Each.
                                If Not m_DBConnsToBeRunning.ContainsKey(LocalConnString) Then
                                    Dim DBConn As ClassDBConn = DirectCast(kvpDBConn.Value, ClassDBConn)
                                    DBConn.CloseConnection(False)
                                    DBConn.KillDBConn()
                                    DBConn.FlagForClosing = True
                                    RemovalList.Add(LocalConnString)
                                End If
                            End If
                        Next
                    End SyncLock

                    If RemovalList.Count > 0 Then
                        StepErrorProtection = 8
                        For Each LocalConnString As String In RemovalList
                            m_colDBConns.Remove(LocalConnString)
                        Next
                    End If
                End SyncLock
            End If


            ' check for general close of all connections
            '*****************************************
            If m_NeedToCloseAllConnections Then
                StepErrorProtection = 9
                m_NeedToCloseAllConnections = False

                SyncLock m_colDBConns
                    For Each DBConn As ClassDBConn In m_colDBConns.Values
                        DBConn.CloseConnection(True)
                        DBConn.KillDBConn()
                        DBConn.FlagForClosing = True
                    Next
                    m_colDBConns.Clear()
                End SyncLock
                m_WaitingForFinalExecution = False

            Else
                '*****************************************
                ' NORMAL OPERATION
                ' 1 times every 100ms
                '*****************************************

                StepErrorProtection = 10
                ' Normal path: one round-robin pass per tick in which no close-all is pending.
                ProcessDBConnsMaster()

            End If

            StepErrorProtection = 11
            If m_SystemErrorServiceDataLogProcess1 Then
                m_SystemErrorServiceDataLogProcess1 = False
                LogSystemError(0, False, "MainService", "DataLog", "Process - 001", 1, "ProcessDataLogging: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "DataLog", "Process - 001", 1, "ProcessDataLogging: Step: " & StepErrorProtection.ToString & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogProcess1 = True
        End Try


        ' Cleared outside the Try, so a tick that threw still releases the guard.
        m_InProcessDataLogging = False


    End Sub

    ''' <summary>
    ''' Alarm-logging timer tick. It snapshots three queues: parameters, write values and turn-off
    ''' lists. It applies them in that order, so values queued for a connection are handed over
    ''' before the same tick closes it. Finally it either closes and clears every alarm connection
    ''' for a stop, or calls ProcessValuesMaster on each one.
    ''' </summary>
    Private Sub ProcessAlarmLogging(ByVal state As Object)

        Try

            ' As in ProcessDataLogging, Exit Sub here does not reach the reset at the end, so a
            ' skipped tick leaves the running tick's flag alone.
            If m_InProcessAlarmLogging Then
                Exit Sub
            End If
            m_InProcessAlarmLogging = True
            Dim i As Integer
            ' Second Process
            Dim tempArray As New List(Of Object)
            Dim objectValue As Object
            While m_SetAlarmConnParametersQueue.TryDequeue(objectValue)
                tempArray.Add(objectValue)
            End While
            Dim SetAlarmConnParametersValues() As Object = tempArray.ToArray
            Dim HasSetAlarmConnParameters As Boolean = CBool(SetAlarmConnParametersValues.Length > 0)

            Dim tempArray2 As New List(Of Object)
            Dim ObjectValue2 As Object
            While m_SetAlarmConnWriteValuesQueue.TryDequeue(ObjectValue2)
                tempArray2.Add(ObjectValue2)
            End While
            Dim SetAlarmConnWriteValues() As Object = tempArray2.ToArray
            Dim HasSetAlarmWriteValues As Boolean = CBool(SetAlarmConnWriteValues.Length > 0)

            Dim tempArray3 As New List(Of Object)
            Dim ObjectValue3 As Object
            While m_TurnOffAlarmConnsQueue.TryDequeue(ObjectValue3)
                tempArray3.Add(ObjectValue3)
            End While
            Dim TurnOffAlarmConnsValues() As Object = tempArray3.ToArray
            Dim HasTurnOffAlarmConns As Boolean = CBool(TurnOffAlarmConnsValues.Length > 0)

            '************************************************************************

            ' Master Process is the listing of DBs that are at the heart of the data logging system
            ' Client and Gateway Systems filter data based on DBransactions Referencing the DB Here
            ' Client and Gateway Systems Local Data Logging based on Transactions Referencing the DB and Software also coming from here     

            If HasSetAlarmConnParameters Then
                Dim Count As Integer = SetAlarmConnParametersValues.GetLength(0) - 1
                For i = 0 To Count
                    Dim Part() As Object = DirectCast(SetAlarmConnParametersValues(i), Object())
                    SetAlarmDBConnParameters(Part)
                Next
            End If

            If HasSetAlarmWriteValues Then
                Dim Count As Integer = SetAlarmConnWriteValues.GetLength(0) - 1
                For i = 0 To Count
                    Dim Part() As Object = DirectCast(SetAlarmConnWriteValues(i), Object())
                    SetAlarmDBConnWriteValues(Part)
                Next
            End If

            ' Turn-offs are applied after writes from the same tick. A connection that is turned
            ' off and then given new parameters in a later tick is created again by
            ' SetAlarmDBConnParameters.
            If HasTurnOffAlarmConns Then
                Dim Count As Integer = TurnOffAlarmConnsValues.GetLength(0) - 1
                For i = 0 To Count
                    Dim Part() As String = DirectCast(TurnOffAlarmConnsValues(i), String())
                    TurnOffAlarmDBConns(Part)
                Next
            End If
            ' check for general close of all connections
            '*****************************************
            If m_NeedToCloseAllAlarmConnections Then
                m_NeedToCloseAllAlarmConnections = False

                SyncLock m_colAlarmDBConns
                    For Each DBConn As ClassAlarmDBConn In m_colAlarmDBConns.Values
                        DBConn.CloseConnection(True)
                    Next
                    m_colAlarmDBConns.Clear()
                End SyncLock
                m_WaitingForFinalAlarmExecution = False

            Else
                '*****************************************
                ' NORMAL OPERATION
                '*****************************************
                ProcessAlarmDBConnsMaster()

            End If

            If m_SystemErrorServiceAlarmLogProcess4 Then
                m_SystemErrorServiceAlarmLogProcess4 = False
                LogSystemError(0, False, "MainService", "AlarmLog", "Process - 004", 4, "ClassOPCSystemsDatabase: ProcessAlarmLogging: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "AlarmLog", "Process - 004", 4, "ClassOPCSystemsDatabase: ProcessAlarmLogging: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceAlarmLogProcess4 = True
        End Try

        m_InProcessAlarmLogging = False
    End Sub

    ''' <summary>
    ''' Recipe timer tick. When new recipe data has been flagged, it drains m_RecipeDataQueue. Each
    ''' item is read as pairs of connection name and data array; the ClassRecipeConn for each name
    ''' is created if missing, then receives the data through SetData.
    ''' </summary>
    Private Sub ProcessRecipes(ByVal state As Object)

        'This system will not start inside the Class of each connection unless a command is sent to do so.

        If m_InProcessRecipes Then
            Exit Sub
        End If
        m_InProcessRecipes = True


        Try

            If m_RecipeDataAvailable Then
                ' Cleared before draining, so data queued during the drain either goes in this
                ' pass or raises the flag again for the next tick.
                m_RecipeDataAvailable = False


                Dim tempArray As New List(Of Object)
                Dim objectValue As Object
                While m_RecipeDataQueue.TryDequeue(objectValue)
                    tempArray.Add(objectValue)
                End While
                Dim LengthOfLocalRecipeData As Integer = tempArray.Count
                Dim localRecipeData() As Object = DirectCast(tempArray.ToArray, Object())

                '{ ConnName, New String() {RecipeFilePath, FileNameBase, TagString, TagValueString, TagCommandString, RecipeNumber, RecipeStructure} }
                'One condition is that the ConnName should be found inside m_ColRecipeConns or it has to be created - it should only be deleted with a stop command.
                'its possible with ConnName = "", this is when when a trasaction file is returned with no data - the Process command only calls process.

                'Key is (Name (GroupName)), Value is the array returned from above

                If LengthOfLocalRecipeData > 0 Then

                    If localRecipeData Is Nothing Then

                        ' This early exit resets the guard itself because it skips the reset at
                        ' the end.
                        m_InProcessRecipes = False
                        Exit Sub
                    End If

                    Dim RecipeConn As ClassRecipeConn
                    Dim NewValue() As Object
                    Dim ObjectLength As Integer

                    ' The lock is held for the whole batch, matching GetValuesFromService, which
                    ' gathers return data under the same lock.
                    SyncLock m_colRecipeConns

                        For x As Integer = 0 To LengthOfLocalRecipeData - 1

                            NewValue = DirectCast(localRecipeData(x), Object())

                            'ObjectLength will allways be 2.  Index 0 = Name, Index 1 = Data Array
                            'The Following Code will allways happen unless in a rare "Out of Memory" situation or other unforeseen problem

                            ObjectLength = CType(NewValue.GetLength(0) / 2, Integer)
                            'There should be no chance at all for this "if" to not be true unless a serios memory problem
                            If ObjectLength > 0 Then

                                Dim ConnName As String
                                Dim ValueIndex As Integer = 0
                                Dim Value() As Object

                                For y As Integer = 0 To ObjectLength - 1

                                    ConnName = CStr(NewValue(ValueIndex))
                                    ValueIndex += 1

                                    Value = DirectCast(NewValue(ValueIndex), Object())
                                    ValueIndex += 1

                                    ' A blank ConnName still creates or reuses a connection keyed
                                    ' by "". GetValuesFromService later skips connections with a
                                    ' blank Name when returning data.
                                    If m_colRecipeConns.ContainsKey(ConnName) Then
                                        RecipeConn = DirectCast(m_colRecipeConns(ConnName), ClassRecipeConn)
                                    Else
                                        RecipeConn = New ClassRecipeConn(ConnName)
                                        m_colRecipeConns.Add(ConnName, RecipeConn)
                                    End If
                                    RecipeConn.SetData(Value)

                                Next

                            End If
                        Next

                    End SyncLock

                End If

            End If

            If m_SystemErrorServiceRecipesProcess2 Then
                m_SystemErrorServiceRecipesProcess2 = False
                LogSystemError(0, False, "MainService", "Recipes", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessRecipes: Main OK", False, False, "")
            End If

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MainService", "Recipes", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessRecipes: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceRecipesProcess2 = True
        End Try

        ' Cleared outside the Try, so a failed tick still lets the next one run.
        m_InProcessRecipes = False
    End Sub

End Class
