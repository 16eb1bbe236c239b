' Relays data between a local service and the database logging, alarm logging, recipe and
' history-read objects, using four 100 ms timers that start when the instance is constructed.
' ProcessValues pulls a flat array of names and payloads from OASNetwork. It handles some payloads
' at once and queues the rest for ProcessDataLogging, ProcessAlarmLogging and ProcessRecipes,
' which create or update connections in dictionaries locked on themselves and then drive each
' connection. ProcessValues then replies with history results, recipe data and buffering status,
' and moves MQTT, Kafka, gateway and Azure IoT buffers to outgoing queues. A runtime stop raises
' close-all flags that the logging timers act on.
Imports System.Collections.Concurrent

Public Class ClassOASFramework_45

    ''' <summary>
    ''' Created in a field initializer, so the first ProcessValues callback fires 100 ms after
    ''' construction and then every 100 ms on a thread-pool thread. The three other timers below
    ''' follow the same schedule and run independently of this one and of each other.
    ''' </summary>
    Private ProcessValuesTimer As Threading.Timer = New System.Threading.Timer(AddressOf ProcessValues, Nothing, 100, 100)
    ''' <summary>
    ''' Set while a ProcessValues pass runs. A tick that sees it True does nothing, so a pass that
    ''' overruns 100 ms is not joined by the next tick's pass.
    ''' </summary>
    Private m_InProcessValues As Boolean = False
    ''' <summary>
    ''' Passed to ReturnValuesForLocalOASFramework45 to ask for the full value set rather than only
    ''' changes. It is True for the first call, reset after every call, and set again when runtime
    ''' starts after a stop.
    ''' </summary>
    Private NeedsAllValuesFromService As Boolean = True

    ''' <summary>
    ''' Progress marker written at fixed points of ProcessValues, e.g. 2 just before the service
    ''' call and 25 once the dispatch phase completes, recording how far the current pass got.
    ''' </summary>
    Private m_LastIndexInProcessValues As Integer
    Private m_SetsEotn3q35PError As Boolean

    ''' <summary>
    ''' Error flags, one per logged section. Each is set when its section logs an exception and is
    ''' cleared, together with a non-error "Main OK" entry, the next time that section completes. A
    ''' repeating failure is therefore logged on every pass, while recovery is logged once per run
    ''' of failures. StoppingService clears any flag still set.
    ''' </summary>
    Private m_SystemErrorService1 As Boolean
    Private m_SystemErrorService2 As Boolean
    Private m_SystemErrorService3 As Boolean

    Private m_SystemErrorServiceDataLogProcess1 As Boolean
    Private m_SystemErrorServiceDataLogProcess2 As Boolean
    Private m_SystemErrorServiceDataLogProcess3 As Boolean
    Private m_SystemErrorServiceDataLogProcess4 As Boolean
    Private m_SystemErrorServiceDataLogProcess5 As Boolean
    Private m_SystemErrorServiceAlarmLogProcess1 As Boolean
    Private m_SystemErrorServiceAlarmLogProcess2 As Boolean
    Private m_SystemErrorServiceAlarmLogProcess3 As Boolean
    Private m_SystemErrorServiceAlarmLogProcess4 As Boolean
    Private m_SystemErrorServiceRecipesProcess1 As Boolean
    Private m_SystemErrorServiceRecipesProcess2 As Boolean
    Private m_SystemErrorServiceHistoryProcess1 As Boolean
    Private m_SystemErrorServiceHistoryProcess2 As Boolean
    Private m_SystemErrorServiceDatabaseProcess1 As Boolean
    Private m_SystemErrorServiceDatabaseProcess2 As Boolean
    Private m_SystemErrorServiceDatabaseProcess4 As Boolean
    Private m_SystemErrorServiceDatabaseCommunications1 As Boolean
    Private m_SystemErrorLastReturnValuesForOASFramework45Count As Boolean
    Private LastReturnValuesForOASFramework45Count As Integer = 0
    Private m_SystemErrorREST01 As Boolean = False

    ' An aggregate total of all mqtt elements in a given second
    Private MQTTElementTotal As Integer

    ' Last Second For Tracking
    Private m_LastSecondForTracking As Integer

    ''' <summary>
    ''' DB logging connections keyed by the connection string that arrives with their parameters.
    ''' The dictionary is also the lock object for every change to, or pass over, DB connections. It
    ''' is Friend, so it can be reached outside this class.
    ''' </summary>
    Friend m_colDBConns As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Alarm logging connections keyed by connection string, locked on the dictionary itself in the
    ''' same way as m_colDBConns.
    ''' </summary>
    Private m_colAlarmDBConns As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Recipe connections keyed by name. ProcessRecipes fills it; TurnOffRecipeConns or a runtime
    ''' stop empties it; every access holds a lock on this dictionary.
    ''' </summary>
    Private m_colRecipeConns As New Dictionary(Of String, Object)

    ''' <summary>
    ''' RuntimeStarted as it was on the last ProcessValues pass that received data. Comparing it
    ''' with the current value detects the change from started to stopped.
    ''' </summary>
    Private m_PreviousRuntimeStarted As Boolean

    Private m_PreviousStoreDataLogBufferPath As String = ""

    ''' <summary>
    ''' Pending history data reads keyed by the name at element 2 of each request. SetReadDBs adds
    ''' them and ProcessPendingResults collects and removes them; both are called from
    ''' ProcessValues.
    ''' </summary>
    Private colReadDBs As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Finished history data results waiting to be sent back. The flag beside it tells
    ''' ProcessValues that there is something to drain.
    ''' </summary>
    Private HistoryDataResultsQueue As New ConcurrentQueue(Of Object)
    Private m_HistoryDataResultsAvailable As Boolean = False

    ''' <summary>
    ''' Alarm-history counterparts of the three fields above, filled by SetReadAlarmDBs and
    ''' ProcessPendingResults.
    ''' </summary>
    Private colReadAlarmDBs As New Dictionary(Of String, Object)
    Private HistoryAlarmResultsQueue As New ConcurrentQueue(Of Object)
    Private m_HistoryAlarmResultsAvailable As Boolean = False

    ''' <summary>
    ''' Drives ProcessRecipes every 100 ms, guarded by the flag below.
    ''' </summary>
    Private ProcessRecipesTimer As Threading.Timer = New System.Threading.Timer(AddressOf ProcessRecipes, Nothing, 100, 100)
    Private m_InProcessRecipes As Boolean = False


    ''' <summary>
    ''' Drives ProcessDataLogging every 100 ms. Its guard flag is Public, so code outside the class
    ''' can see whether a data logging pass is running.
    ''' </summary>
    Private ProcessDataLoggingTimer As Threading.Timer = New System.Threading.Timer(AddressOf ProcessDataLogging, Nothing, 100, 100)
    Public m_InProcessDataLogging As Boolean = False
    ''' <summary>
    ''' Drives ProcessAlarmLogging every 100 ms, with its own guard flag.
    ''' </summary>
    Private ProcessAlarmLoggingTimer As Threading.Timer = New System.Threading.Timer(AddressOf ProcessAlarmLogging, Nothing, 100, 100)
    Private m_InProcessAlarmLogging As Boolean = False


    ''' <summary>
    ''' Recipe payloads handed from ProcessValues to ProcessRecipes. ProcessValues sets the flag
    ''' after each enqueue and ProcessRecipes clears it before draining, so an item queued during a
    ''' drain still leaves the flag raised for the next tick.
    ''' </summary>
    Private m_RecipeDataQueue As New ConcurrentQueue(Of Object)
    Private m_RecipeDataAvailable As Boolean = False

    ''' <summary>
    ''' Hand-off queues from ProcessValues to ProcessDataLogging; each item is one received payload
    ''' array. m_DBConnsToBeRunning holds the latest desired set of connection keys, with the same
    ''' name as key and value. The flag tells ProcessDataLogging to close every connection that is
    ''' not in that set.
    ''' </summary>
    Private m_SetDBConnParametersQueue As New ConcurrentQueue(Of Object)
    Private m_SetDBConnWriteValuesQueue As New ConcurrentQueue(Of Object)
    Private m_NeedsProcessOfDBsThatShouldBeRunning As Boolean = False
    Private m_DBConnsToBeRunning As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Alarm counterparts of the queues above, drained by ProcessAlarmLogging.
    ''' </summary>
    Private m_SetAlarmConnParametersQueue As New ConcurrentQueue(Of Object)
    Private m_SetAlarmConnWriteValuesQueue As New ConcurrentQueue(Of Object)

    ''' <summary>
    ''' Each item is a String() of alarm connection keys to close and remove.
    ''' </summary>
    Private m_TurnOffAlarmConnsQueue As New ConcurrentQueue(Of Object)

    ''' <summary>
    ''' Raised by ProcessValues when runtime stops. On its next tick, each logging timer clears its
    ''' own flag, closes every connection and empties its dictionary, instead of running its normal
    ''' pass.
    ''' </summary>
    Private m_NeedToCloseAllConnections As Boolean = False
    Private m_WaitingForFinalExecution As Boolean = False
    Private m_NeedToCloseAllAlarmConnections As Boolean = False
    Private m_WaitingForFinalAlarmExecution As Boolean = False
    ''' <summary>
    ''' Set on the stop transition and consumed once RuntimeStarted is True again. Consuming it
    ''' makes the following service call ask for all values.
    ''' </summary>
    Private m_WillNeedConfigurationsOnRuntimeStarted As Boolean = False

    Private m_WriteDBConnsToProcessHashtable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Rotation state per DBConnectionNumber (ClassDBsBeingProcessed_45), used by
    ''' ProcessDBConnsMaster so that instances sharing a connection number take turns. It is only
    ''' touched while m_colDBConns is locked.
    ''' </summary>
    Private m_DBConnectionsHashtable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Logs a "Stopped" entry for each error flag that is still set, and clears that flag, so an
    ''' unresolved failure gets a closing entry when the service stops. Flags that are not set
    ''' produce no entry. An exception here is logged under code 004.
    ''' </summary>
    Friend Sub StoppingService()
        Try
            If m_SystemErrorService1 Then m_SystemErrorService1 = False : OASLogs.LogSystemError(0, False, "Framework45", "Service", "Communications", 1, OEMSettings.OEM_Engine_Service & " Stopped", False, False, "")
            If m_SystemErrorService2 Then m_SystemErrorService2 = False : OASLogs.LogSystemError(0, False, "Framework45", "Service", "002", 2, OEMSettings.OEM_Engine_Service & " Stopped", False, False, "")
            If m_SystemErrorService3 Then m_SystemErrorService3 = False : OASLogs.LogSystemError(0, False, "Framework45", "Service", "003", 3, OEMSettings.OEM_Engine_Service & " Stopped", False, False, "")

            If m_SystemErrorService5_45 Then m_SystemErrorService5_45 = False : OASLogs.LogSystemError(0, False, "Framework45", "Service", "005", 5, OEMSettings.OEM_Engine_Service & " Stopped", False, False, "")
            If m_SystemErrorService6_45 Then m_SystemErrorService6_45 = False : OASLogs.LogSystemError(0, False, "Framework45", "Service", "006", 6, OEMSettings.OEM_Engine_Service & " Stopped", False, False, "")

            If m_SystemErrorService31_45 Then m_SystemErrorService31_45 = False : OASLogs.LogSystemError(0, False, "Framework45", "Service", "031", 31, OEMSettings.OEM_Engine_Service & " Stopped", False, False, "")

            ' The database, data log, alarm log, recipe and history flags put OEM_Reports_Service
            ' in their message, while the flags above use OEM_Engine_Service.
            If m_SystemErrorServiceDatabaseProcess1 Then m_SystemErrorServiceDatabaseProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "Database", "Process - 001", 1, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDataLogProcess1 Then m_SystemErrorServiceDataLogProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 001", 1, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDataLogProcess2 Then m_SystemErrorServiceDataLogProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 002", 2, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDataLogProcess3 Then m_SystemErrorServiceDataLogProcess3 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 003", 3, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDatabaseProcess4 Then m_SystemErrorServiceDatabaseProcess4 = False : OASLogs.LogSystemError(0, False, "Service", "Framework45", "Process - 004", 4, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceAlarmLogProcess1 Then m_SystemErrorServiceAlarmLogProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "AlarmLog", "Process - 001", 1, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDataLogProcess4 Then m_SystemErrorServiceDataLogProcess4 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 004", 4, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceAlarmLogProcess2 Then m_SystemErrorServiceAlarmLogProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "AlarmLog", "Process - 002", 2, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceRecipesProcess1 Then m_SystemErrorServiceRecipesProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "Recipes", "Process - 001", 1, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDataLogProcess5 Then m_SystemErrorServiceDataLogProcess5 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 005", 5, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceAlarmLogProcess3 Then m_SystemErrorServiceAlarmLogProcess3 = False : OASLogs.LogSystemError(0, False, "Service", "AlarmLog", "Process - 003", 3, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDatabaseProcess2 Then m_SystemErrorServiceDatabaseProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "Database", "Process - 002", 2, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceHistoryProcess1 Then m_SystemErrorServiceHistoryProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "History", "Process - 001", 1, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceHistoryProcess2 Then m_SystemErrorServiceHistoryProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "History", "Process - 002", 2, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceAlarmLogProcess4 Then m_SystemErrorServiceAlarmLogProcess4 = False : OASLogs.LogSystemError(0, False, "Service", "AlarmLog", "Process - 004", 4, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceRecipesProcess2 Then m_SystemErrorServiceRecipesProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "Recipes", "Process - 002", 2, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDatabaseCommunications1 Then m_SystemErrorServiceDatabaseCommunications1 = False : OASLogs.LogSystemError(0, False, "Service", "Framework45", "Communications - 001", 1, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")
            If m_SystemErrorServiceDatabaseProcess3_45 Then m_SystemErrorServiceDatabaseProcess3_45 = False : OASLogs.LogSystemError(0, False, "Service", "Framework45", "Process - 003", 3, OEMSettings.OEM_Reports_Service & ": Stopped", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Framework45", "Service", "004", 4, "Framework45: StoppingService: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback that pulls and dispatches incoming payloads, then builds and sends a reply.
    ''' The two phases have separate Try blocks. A failure while fetching or dispatching is logged
    ''' as Process - 004 and still lets the reply go out; a failure in the reply phase is logged as
    ''' 002. [Step] is put into each exception message to show the last point reached.
    ''' </summary>
    Private Sub ProcessValues(state As Object)
        If Not m_InProcessValues Then
            m_InProcessValues = True
            Dim [Step] As Integer = 0
            Try

                m_LastIndexInProcessValues = 1
                [Step] = 3
                Try
                    m_LastIndexInProcessValues = 2
                    ' Returns a flat array of alternating names and payloads, or Nothing. When it
                    ' is Nothing, this pass skips the dispatch, the runtime-transition check and
                    ' ProcessPendingResults.
                    Dim ReturnValuesForOASFramework45 As Object() = OASNetwork.ReturnValuesForLocalOASFramework45(NeedsAllValuesFromService)
                    ' Reset right after the call, so a full set is requested only once per
                    ' trigger, even if the dispatch below throws.
                    NeedsAllValuesFromService = False
                    m_LastIndexInProcessValues = 3
                    If ReturnValuesForOASFramework45 IsNot Nothing Then
                        [Step] = 7

                        Dim n As Integer = 0

                        Dim cntSubArrays As Integer = ReturnValuesForOASFramework45.GetLength(0)
                        m_LastIndexInProcessValues = 4
                        ' Number of name/payload pairs. For example, 6 elements give 3 pairs, read
                        ' at indexes 0-1, 2-3 and 4-5.
                        n = cntSubArrays / 2
                        m_LastIndexInProcessValues = 5
                        If n > 0 Then
                            [Step] = 9
                            m_LastIndexInProcessValues = 6
                            Dim myValuesIndex As Integer = 0

                            For i = 0 To n - 1
                                Dim ObjectName As String = ReturnValuesForOASFramework45(myValuesIndex)
                                myValuesIndex = myValuesIndex + 1
                                Dim objectValues As Object = ReturnValuesForOASFramework45(myValuesIndex)
                                myValuesIndex = myValuesIndex + 1
                                ' Names not listed below are ignored. Connection parameters, write
                                ' values and alarm turn-offs are queued for the logging timers.
                                ' Recipe turn-offs, history read requests and the gateway, MQTT,
                                ' Kafka and Snowflake payloads are handled right away during this
                                ' pass.
                                Select Case ObjectName
                                    ' [Step] is set before and after each handler, so an exception
                                    ' message shows which case failed and whether it failed inside
                                    ' the call.
                                    Case "DBConnParameters" : [Step] = 35 : m_SetDBConnParametersQueue.Enqueue(CType(objectValues, Object())) : [Step] = 36
                                    Case "AlarmDBConnParameters" : [Step] = 37 : m_SetAlarmConnParametersQueue.Enqueue(CType(objectValues, Object())) : [Step] = 38
                                    ' Recipe data also sets m_RecipeDataAvailable, which
                                    ' ProcessRecipes checks before it drains the queue.
                                    Case "RecipeConnData" : [Step] = 39 : m_RecipeDataQueue.Enqueue(objectValues) : m_RecipeDataAvailable = True : [Step] = 40
                                    Case "DBConnWriteValues" : [Step] = 41 : m_SetDBConnWriteValuesQueue.Enqueue(CType(objectValues, Object())) : [Step] = 42
                                    Case "AlarmDBConnWriteValues" : [Step] = 43 : m_SetAlarmConnWriteValuesQueue.Enqueue(CType(objectValues, Object())) : [Step] = 44
                                    Case "DBConnsThatShouldBeRunning"
                                        [Step] = 45
                                        ' Replaces the whole desired set under its lock and skips
                                        ' duplicate names in the payload. The flag is raised only
                                        ' after the set is complete, so ProcessDataLogging
                                        ' compares connections against the full new list.
                                        SyncLock m_DBConnsToBeRunning
                                            m_DBConnsToBeRunning.Clear()
                                            Dim DBNames As String() = objectValues
                                            For Each DBName As String In DBNames
                                                If Not m_DBConnsToBeRunning.ContainsKey(DBName) Then m_DBConnsToBeRunning.Add(DBName, DBName)
                                            Next
                                        End SyncLock
                                        m_NeedsProcessOfDBsThatShouldBeRunning = True
                                        [Step] = 46
                                    Case "AlarmDBConnsToTurnOff" : [Step] = 47 : m_TurnOffAlarmConnsQueue.Enqueue(CType(objectValues, String())) : [Step] = 48
                                    ' Not queued: the named recipe connections are closed and
                                    ' removed immediately, under the m_colRecipeConns lock.
                                    Case "RecipeConnsToTurnOff" : [Step] = 49 : TurnOffRecipeConns(objectValues) : [Step] = 50
                                    ' History read requests are registered immediately.
                                    ' ProcessPendingResults collects their results later in this
                                    ' pass or in a later pass.
                                    Case "ReadDB" : [Step] = 51 : SetReadDBs(objectValues) : [Step] = 52
                                    Case "ReadAlarmDB" : [Step] = 53 : SetReadAlarmDBs(objectValues) : [Step] = 54
                                    Case "AWSIoTGatewayUpdateDriverInterfaceInfo"
                                        [Step] = 63
                                        Dim objectsToSet As Object() = objectValues
                                        ' Each element of the payload is itself an Object() and is
                                        ' passed whole to UpdateDriverInterfaceInfo.
                                        For Each ObjectToSet As Object() In objectsToSet
                                            AWSIoTGateway_45.UpdateDriverInterfaceInfo(ObjectToSet)
                                        Next
                                        [Step] = 64
                                    Case "AWSIoTGatewayTagConfigAll"
                                        [Step] = 68
                                        Dim objectsThatChanged As Object() = objectValues
                                        [Step] = 69
                                        ' The payload alternates tag names and Object()
                                        ' configurations. The \ operator is integer division, so 4
                                        ' elements give the pairs (0,1) and (2,3).
                                        For iii = 0 To (objectsThatChanged.GetLength(0) \ 2) - 1
                                            Dim changedObjectName As String = objectsThatChanged(iii * 2)
                                            Dim objectValue As Object() = objectsThatChanged(iii * 2 + 1)
                                            AWSIoTGateway_45.TagConfigChange(changedObjectName, objectValue)
                                        Next
                                        [Step] = 70
                                    Case "AWSIoTGatewayWriteValues" : [Step] = 73 : Dim CloudWriteValues As Object() = objectValues : AWSIoTGateway_45.WriteValues(CloudWriteValues) : [Step] = 74
                                    ' MQTT writes go straight to the runtime driver interfaces. No
                                    ' [Step] is set for this case or for the Kafka and Snowflake
                                    ' cases, so an exception in them reports the last step set
                                    ' before them.
                                    Case "MQTTWriteValues" : Dim MQTTWriteValues As Object() = objectValues : OASDrivers.m_DriverInterfacesRuntimeAll.MQTT_WriteValues(MQTTWriteValues)
                                    Case "KafkaUpdateDriverInterfaceInfo"
                                        Dim objectsToSet As Object() = objectValues
                                        For Each ObjectToSet As Object() In objectsToSet
                                            Kafka_45.UpdateDriverInterfaceInfo(ObjectToSet)
                                        Next
                                    Case "KafkaTagConfigAll"
                                        Dim objectsThatChanged As Object() = objectValues
                                        For iii = 0 To (objectsThatChanged.GetLength(0) \ 2) - 1
                                            Dim changedObjectName As String = objectsThatChanged(iii * 2)
                                            Dim objectValue As Object() = objectsThatChanged(iii * 2 + 1)
                                            Kafka_45.TagConfigChange(changedObjectName, objectValue)
                                        Next
                                    Case "KafkaWriteValues" : Dim KafkaWriteValues As Object() = objectValues : Kafka_45.WriteValues(KafkaWriteValues)
                                    Case "SnowflakeUpdateDriverInterfaceInfo"
                                        Dim objectsToSet As Object() = objectValues
                                        For Each ObjectToSet As Object() In objectsToSet
                                            SnowflakeMaster.UpdateDriverInterfaceInfo(ObjectToSet)
                                        Next
                                    Case "SnowflakeWriteValues" : Dim SnowflakeWriteValues As Object() = objectValues : SnowflakeMaster.WriteValues(SnowflakeWriteValues)
                                End Select
                            Next
                        End If

                        m_LastIndexInProcessValues = 24
                        [Step] = 75
                        ' Stop transition. Data and alarm connections are only flagged here and
                        ' are closed by their own timers, while recipe connections are closed and
                        ' cleared directly. This check runs only on passes where the service
                        ' returned data.
                        If m_PreviousRuntimeStarted And Not RuntimeStarted Then
                            [Step] = 76
                            m_NeedToCloseAllConnections = True
                            m_NeedToCloseAllAlarmConnections = True
                            SyncLock m_colRecipeConns
                                ' Uses the same lock as ProcessRecipes and the recipe reply below,
                                ' so no recipe connection is used while it is being closed.
                                For Each RCX As ClassRecipeConn_45 In m_colRecipeConns.Values
                                    RCX.CloseConnection()
                                Next
                                m_colRecipeConns.Clear()
                            End SyncLock
                            m_WillNeedConfigurationsOnRuntimeStarted = True
                            [Step] = 77
                        End If

                        [Step] = 78
                        ' Once runtime is started again, the next call asks the service for all
                        ' values instead of changes.
                        If m_WillNeedConfigurationsOnRuntimeStarted Then
                            [Step] = 79
                            If RuntimeStarted Then
                                m_WillNeedConfigurationsOnRuntimeStarted = False
                                NeedsAllValuesFromService = True
                            End If
                        End If

                        [Step] = 80

                        ' Updated after both checks, so the started-to-stopped comparison fires on
                        ' one pass only.
                        m_PreviousRuntimeStarted = RuntimeStarted

                        ' Runs before the reply is built, so history results that finish now are
                        ' queued and sent back in this same pass.
                        ProcessPendingResults()
                        [Step] = 81
                    End If

                    ' Recovery entry for the dispatch phase, logged when a pass gets this far
                    ' after a logged failure.
                    If m_SystemErrorServiceDatabaseProcess4 Then m_SystemErrorServiceDatabaseProcess4 = False : OASLogs.LogSystemError(0, False, "Service", "Framework45", "Process - 004", 4, "ClassOASFramework45: ProcessValues: Main OK", False, False, "")
                    [Step] = 82
                    m_LastIndexInProcessValues = 25
                Catch ex As Exception
                    OASLogs.LogSystemErrorWithStack(0, True, "Service", "Framework45", "Process - 004", 4, "ClassOASFramework45: ProcessValues: Step: " & [Step].ToString & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemErrorServiceDatabaseProcess4 = True
                End Try

                'Return any values needed to determine readiness
                m_LastIndexInProcessValues = 27
                [Step] = 86

                m_LastIndexInProcessValues = 28

                ' The reply is a list of alternating names and values, in the same layout as the
                ' received array.
                Dim values As New List(Of Object)
                m_LastIndexInProcessValues = 29

                [Step] = 101
                ' Return Historical Read Values
                m_LastIndexInProcessValues = 32

                [Step] = 105
                ' Drains every queued result into one array sent under HistoryDataResults. Nothing
                ' is added when the queue turns out to be empty.
                If m_HistoryDataResultsAvailable Then
                    [Step] = 106
                    m_HistoryDataResultsAvailable = False
                    Dim colValues As New List(Of Object)
                    Dim ObjectToQueue As Object
                    While HistoryDataResultsQueue.TryDequeue(ObjectToQueue)
                        colValues.Add(ObjectToQueue)
                    End While
                    If colValues.Count > 0 Then
                        [Step] = 107
                        Dim ObjectAry As Object() = colValues.ToArray
                        values.Add("HistoryDataResults")
                        values.Add(ObjectAry)
                    End If
                End If

                [Step] = 108
                ' Same as above for alarm history, sent under HistoryAlarmResults.
                If m_HistoryAlarmResultsAvailable Then
                    [Step] = 109
                    m_HistoryAlarmResultsAvailable = False
                    Dim colValues As New List(Of Object)
                    Dim ObjectToQueue As Object
                    While HistoryAlarmResultsQueue.TryDequeue(ObjectToQueue)
                        colValues.Add(ObjectToQueue)
                    End While
                    If colValues.Count > 0 Then
                        [Step] = 110
                        Dim ObjectAry As Object() = colValues.ToArray
                        values.Add("HistoryAlarmResults")
                        values.Add(ObjectAry)
                    End If
                End If
                [Step] = 111
                ' RecipeDataToReturn is added whenever the flag is set. It is paired with the name
                ' and data of only those recipe connections that have new data and a non-empty
                ' name, so the array may be empty. For example, connection A with new data and B
                ' without gives {"A", A's data}.
                If ThereIsRecipeDataToReturn_45 Then
                    [Step] = 112
                    ThereIsRecipeDataToReturn_45 = False
                    values.Add("RecipeDataToReturn")
                    Dim RecipValuesToReturn As New List(Of Object)
                    SyncLock m_colRecipeConns
                        For Each RC As ClassRecipeConn_45 In m_colRecipeConns.Values
                            If RC.NewDataAvialble Then
                                If RC.Name <> "" Then
                                    RecipValuesToReturn.Add(RC.Name)
                                    RecipValuesToReturn.Add(RC.GetDataToReturn)
                                End If
                            End If
                        Next
                    End SyncLock
                    values.Add(RecipValuesToReturn.ToArray)
                End If

                [Step] = 113
                ' The buffering status is appended on every pass. values therefore always holds at
                ' least these 12 entries, and the reply below is sent every time this point is
                ' reached.
                values.Add("DataBufferingIsActive_45")
                values.Add(DataBufferingIsActive_45)
                values.Add("InitialBufferTime_45")
                values.Add(InitialBufferTime_45)
                values.Add("LastBufferTime_45")
                values.Add(LastBufferTime_45)
                values.Add("AlarmBufferingIsActive_45")
                values.Add(AlarmBufferingIsActive_45)
                values.Add("InitialAlarmBufferTime_45")
                values.Add(InitialAlarmBufferTime_45)
                values.Add("LastAlarmBufferTime_45")
                values.Add(LastAlarmBufferTime_45)

                [Step] = 114


                ' Send MQTT Values to the OASFramework
                Dim objectsToSend As Object()

                ' Each key's ConcurrentQueue is copied to an array and queued on MQTTValuesQueue
                ' as {key, array}, then the whole table is cleared under the lock. An empty buffer
                ' gives a zero-length array, since Dim bufArry(-1) creates one. These outgoing
                ' queues are separate from the values reply.
                SyncLock MQTTValuesHashtable_45
                    If MQTTValuesHashtable_45.Count > 0 Then
                        For Each MQTTWriteKVP As KeyValuePair(Of String, Object) In MQTTValuesHashtable_45
                            Dim buf As ConcurrentQueue(Of Object) = MQTTWriteKVP.Value
                            Dim bufArry(buf.Count - 1) As Object
                            buf.CopyTo(bufArry, 0)
                            objectsToSend = {MQTTWriteKVP.Key, bufArry}
                            MQTTValuesQueue.Enqueue(objectsToSend)
                        Next
                        MQTTValuesHashtable_45.Clear()
                    End If
                End SyncLock


                ' Send Kafka Values to the OASFramework
                SyncLock KafkaValuesHashtable_45
                    If KafkaValuesHashtable_45.Count > 0 Then
                        ' Console diagnostics. For each key they show the value count and, when
                        ' the first value is an Object() whose element 1 is an Object() of more
                        ' than 2 items, the type and text of that element 2. They do not change
                        ' what is queued.
                        Console.WriteLine($"[FRAMEWORK DEBUG] Processing {KafkaValuesHashtable_45.Count} Kafka driver interfaces with pending values")
                        For Each KafkaWriteKVP As KeyValuePair(Of String, Object) In KafkaValuesHashtable_45
                            Dim buf As ConcurrentQueue(Of Object) = KafkaWriteKVP.Value
                            Dim bufArry(buf.Count - 1) As Object
                            buf.CopyTo(bufArry, 0)
                            Console.WriteLine($"[FRAMEWORK DEBUG] Driver: {KafkaWriteKVP.Key}, Value count: {bufArry.Length}")
                            If bufArry.Length > 0 Then
                                Dim firstVal = TryCast(bufArry(0), Object())
                                If firstVal IsNot Nothing AndAlso firstVal.Length > 0 Then
                                    Console.WriteLine($"[FRAMEWORK DEBUG] First value array length: {firstVal.Length}")
                                    If firstVal.Length > 1 Then
                                        Dim valueArray = TryCast(firstVal(1), Object())
                                        If valueArray IsNot Nothing AndAlso valueArray.Length > 2 Then
                                            Console.WriteLine($"[FRAMEWORK DEBUG] Value in array: Type={If(valueArray(2) Is Nothing, "NULL", valueArray(2).GetType().FullName)}, Value={If(valueArray(2) Is Nothing, "NULL", valueArray(2).ToString())}")
                                        End If
                                    End If
                                End If
                            End If
                            objectsToSend = {KafkaWriteKVP.Key, bufArry}
                            KafkaValuesQueue.Enqueue(objectsToSend)
                        Next
                        KafkaValuesHashtable_45.Clear()
                    End If
                End SyncLock

                [Step] = 116
                ' Send AWSIoTGateway Values to the OASFramework
                SyncLock AWSIoTGatewayValuesHashtable_45
                    If AWSIoTGatewayValuesHashtable_45.Count > 0 Then
                        [Step] = 117
                        For Each AWSIoTGatewayWriteKVP As KeyValuePair(Of String, Object) In AWSIoTGatewayValuesHashtable_45
                            Dim buf As ConcurrentQueue(Of Object) = AWSIoTGatewayWriteKVP.Value
                            Dim bufArry(buf.Count - 1) As Object
                            buf.CopyTo(bufArry, 0)
                            objectsToSend = {AWSIoTGatewayWriteKVP.Key, bufArry}
                            AWSIoTGatewayValuesQueue.Enqueue(objectsToSend)
                        Next
                        AWSIoTGatewayValuesHashtable_45.Clear()
                    End If
                End SyncLock

                ' Send Azure IoT Hub Values to the OASFramework
                SyncLock AzureIoTValuesHashtable
                    If AzureIoTValuesHashtable.Count > 0 Then
                        [Step] = 117
                        For Each AzureIoTWriteKVP As KeyValuePair(Of String, Object) In AzureIoTValuesHashtable
                            Dim buf As ConcurrentQueue(Of Object) = AzureIoTWriteKVP.Value
                            Dim bufArry(buf.Count - 1) As Object
                            buf.CopyTo(bufArry, 0)
                            objectsToSend = {AzureIoTWriteKVP.Key, bufArry}
                            AzureIoTValuesQueue.Enqueue(objectsToSend)
                        Next
                        AzureIoTValuesHashtable.Clear()
                    End If
                End SyncLock

                [Step] = 118
                m_LastIndexInProcessValues = 33
                ' Always True here because of the status pairs added above; this sends the reply
                ' to the service.
                If values.Count > 0 Then
                    OASNetwork.SetValuesForLocalOASFramework45(values.ToArray)
                End If

                m_LastIndexInProcessValues = 48
                ' Recovery entry for the reply phase.
                If m_SystemErrorService2 Then [Step] = 128 : m_SystemErrorService2 = False : OASLogs.LogSystemError(0, False, "Framework45", "Service", "002", 2, "ClassOASFramework45: ProcessValues: Main OK", False, False, "")
                [Step] = 129
            Catch ex As Exception
                OASLogs.LogSystemErrorWithStack(0, True, "Framework45", "Service", "002", 2, "ClassOASFramework45: ProcessValues: Step: " & [Step].ToString & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorService2 = True
            End Try

            ' Cleared outside both Try blocks, so the next tick can run even after an exception.
            m_InProcessValues = False
        End If

    End Sub

    ''' <summary>
    ''' Called from ProcessDataLogging; it holds m_colDBConns for the whole pass. It first advances
    ''' the rotation in m_DBConnectionsHashtable, then decides whether it is each connection's turn,
    ''' and drives each connection: closing it if flagged, opening or processing it on its turn, or
    ''' buffering directly otherwise. Example with instances A, B and C sharing one number: A is
    ''' made pending. When A's turn ends it joins the processed set and B is chosen, then C. Once
    ''' all three are processed the set is cleared and A goes again.
    ''' </summary>
    Private Sub ProcessDBConnsMaster()
        Try

            SyncLock m_colDBConns
                Dim myDBPending As ClassDBsBeingProcessed_45 = Nothing
                For Each DBConnText As ClassDBsBeingProcessed_45 In m_DBConnectionsHashtable.Values
                    myDBPending = DBConnText
                    ' A pending instance stays pending only while m_colDBConns has an entry under
                    ' that same key whose WriteIsPending is True. Otherwise the instance joins the
                    ' processed set and the slot is freed.
                    If myDBPending.DBPending <> "" Then
                        If m_colDBConns.ContainsKey(myDBPending.DBPending) Then
                            If Not DirectCast(m_colDBConns(myDBPending.DBPending), ClassDBConn_45).WriteIsPending Then
                                If Not myDBPending.DBsAlreadyProcessed.ContainsKey(myDBPending.DBPending) Then myDBPending.DBsAlreadyProcessed.Add(myDBPending.DBPending, myDBPending.DBPending)
                                myDBPending.DBPending = ""
                            End If
                        Else
                            If Not myDBPending.DBsAlreadyProcessed.ContainsKey(myDBPending.DBPending) Then myDBPending.DBsAlreadyProcessed.Add(myDBPending.DBPending, myDBPending.DBPending)
                            myDBPending.DBPending = ""
                        End If
                    End If

                    ' With the slot free, check whether any connection with this number and its
                    ' parameters set has not had a turn yet. If none is left, the processed set is
                    ' cleared to start a new round.
                    If myDBPending.DBPending = "" Then
                        If myDBPending.DBsAlreadyProcessed.Count > 0 Then
                            Dim DBConnProcessable As Boolean = False
                            For Each DBConnNow As ClassDBConn_45 In m_colDBConns.Values
                                If DBConnNow.DBConnectionNumber = myDBPending.DBConnectionNumber Then
                                    If DBConnNow.m_ParametersAreSet Then
                                        If Not myDBPending.DBsAlreadyProcessed.ContainsKey(DBConnNow.InstanceGUID) Then DBConnProcessable = True
                                    End If
                                End If
                            Next
                            If Not DBConnProcessable Then myDBPending.DBsAlreadyProcessed.Clear()

                        End If
                    End If
                Next

                For Each kvp As KeyValuePair(Of String, Object) In m_colDBConns
                    Dim DBConn As ClassDBConn_45 = kvp.Value
                    Dim ConnNeedsToBeOpen As Boolean = False
                    ' Connections without parameters never get a turn, but they can still be
                    ' closed below.
                    If DBConn.m_ParametersAreSet Then
                        ' MSMQ connections are driven on every pass and bypass the rotation.
                        If DBConn.IsMSMQ Then ConnNeedsToBeOpen = True : GoTo DetChecked
                        If m_DBConnectionsHashtable.ContainsKey(DBConn.DBConnectionNumber) Then
                            myDBPending = m_DBConnectionsHashtable(DBConn.DBConnectionNumber)
                            If myDBPending.DBPending = "" Then
                                If Not myDBPending.DBsAlreadyProcessed.ContainsKey(DBConn.InstanceGUID) Then
                                    ConnNeedsToBeOpen = True
                                End If
                            End If
                        Else
                            ' The first connection seen with a given number creates the rotation
                            ' entry for that number and takes the first turn.
                            myDBPending = New ClassDBsBeingProcessed_45(DBConn.DBConnectionNumber)
                            m_DBConnectionsHashtable.Add(DBConn.DBConnectionNumber, myDBPending)
                            ConnNeedsToBeOpen = True
                        End If
                    End If
DetChecked:
                    If DBConn.FlagForClosing Then
                        DBConn.CheckToClose()
                    ElseIf ConnNeedsToBeOpen Then
                        If Not DBConn.IsMSMQ Then myDBPending.DBPending = DBConn.InstanceGUID  'DB Method will not be called until the current thread finishes
                        ' LastTryWasOpening alternates the work: after an open attempt, the next
                        ' turn writes the queued values if there are any. An open is tried when
                        ' the connection is set to open again, or when its state is not Pending
                        ' and is either not Open or needs reopening for new parameters. And and Or
                        ' do not short-circuit in VB, so every property in this condition is read.
                        If Not DBConn.LastTryWasOpening And (DBConn.SetToOpenAgain Or (DBConn.ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Pending And (DBConn.ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Open Or DBConn.NeedsOpenConnectionFromNewParameters))) Then
                            DBConn.LastTryWasOpening = True
                            DBConn.StartProcessValuesMaster()
                        ElseIf DBConn.WriteQueueHasValues Then
                            DBConn.LastTryWasOpening = False
                            DBConn.ProcessRawWriteQueue()
                        Else
                            ' Nothing is queued to write, so the process is started again and
                            ' counted as an open attempt.
                            DBConn.LastTryWasOpening = True
                            DBConn.StartProcessValuesMaster()
                        End If
                    Else
                        ' It is not this connection's turn. If it is processing buffer files and
                        ' has queued writes, CheckToBufferDirectly gets a chance to handle them.
                        If DBConn.ProcesingBufferFiles AndAlso DBConn.WriteQueueHasValues Then DBConn.CheckToBufferDirectly()
                    End If
                Next

            End SyncLock

            If m_SystemErrorServiceDataLogProcess2 Then m_SystemErrorServiceDataLogProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessDBConnsMaster: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "DataLog", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessDBConnsMaster: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogProcess2 = True
        End Try
    End Sub

    ''' <summary>
    ''' There is no Try here. An exception from any ProcessValuesMaster ends the pass and is logged
    ''' by ProcessAlarmLogging.
    ''' </summary>
    Private Sub ProcessAlarmDBConnsMaster()

        SyncLock m_colAlarmDBConns
            For Each kvp As KeyValuePair(Of String, Object) In m_colAlarmDBConns
                Dim alarmDBConn As ClassAlarmDBConn_45 = kvp.Value
                alarmDBConn.ProcessValuesMaster()
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Applies one payload of alternating connection keys and parameter arrays, creating
    ''' connections as needed. It then gives each new or unnumbered instance a connection number
    ''' within its SetConnString. The local map SetConnString → connection number → instance GUIDs
    ''' is rebuilt from m_colDBConns on every call, so numbering reflects the current connections
    ''' plus those assigned earlier in the same call.
    ''' </summary>
    Private Sub SetDBConnParameters(objectValues As Object())
        Try

            If objectValues Is Nothing Then Exit Try

            ' Pair count; a payload with less than one pair changes nothing.
            Dim n As Integer = objectValues.GetLength(0) / 2

            Dim DBConnString As String
            Dim DBConnParameters As Object()

            Dim myDBConn As ClassDBConn_45

            If n < 1 Then Exit Try
            Dim index As Integer = 0

            Dim myDBConnsBeingProcessed As New Dictionary(Of String, Object)
            Dim myConnNumberList As Dictionary(Of String, Object)
            Dim myInstanceList As Dictionary(Of String, Object)   'Boolean: in process

            SyncLock m_colDBConns
                ' Existing connections are mapped first, so numbers already in use are not handed
                ' out again.
                For Each DBConnNow As ClassDBConn_45 In m_colDBConns.Values
                    If myDBConnsBeingProcessed.ContainsKey(DBConnNow.SetConnString) Then
                        myConnNumberList = myDBConnsBeingProcessed(DBConnNow.SetConnString)
                    Else
                        myConnNumberList = New Dictionary(Of String, Object)
                        myDBConnsBeingProcessed.Add(DBConnNow.SetConnString, myConnNumberList)
                    End If
                    If myConnNumberList.ContainsKey(DBConnNow.ConnNumberOnly) Then
                        myInstanceList = myConnNumberList(DBConnNow.ConnNumberOnly)
                    Else
                        myInstanceList = New Dictionary(Of String, Object)
                        myConnNumberList.Add(DBConnNow.ConnNumberOnly, myInstanceList)
                    End If
                    If Not myInstanceList.ContainsKey(DBConnNow.InstanceGUID) Then myInstanceList.Add(DBConnNow.InstanceGUID, False)
                Next

                For i = 0 To n - 1
                    Dim addTheConnection As Boolean = False
                    DBConnString = objectValues(index)
                    index = index + 1
                    DBConnParameters = objectValues(index)
                    index = index + 1
                    If m_colDBConns.ContainsKey(DBConnString) Then
                        myDBConn = m_colDBConns(DBConnString)
                        ' An existing connection that receives parameters again is no longer
                        ' flagged for closing.
                        myDBConn.FlagForClosing = False
                    Else
                        myDBConn = New ClassDBConn_45(DBConnString)
                        m_colDBConns.Add(DBConnString, myDBConn)
                    End If
                    myDBConn.SetParameters(DBConnParameters)

                    ' A number is assigned when the SetConnString has no entry yet, when the
                    ' connection has no positive number, when its number is not in use for that
                    ' string, or when its instance is not listed under that number.
                    If myDBConnsBeingProcessed.ContainsKey(myDBConn.SetConnString) Then
                        myConnNumberList = myDBConnsBeingProcessed(myDBConn.SetConnString)
                    Else
                        addTheConnection = True
                        myConnNumberList = New Dictionary(Of String, Object)
                        myDBConnsBeingProcessed.Add(myDBConn.SetConnString, myConnNumberList)
                    End If

                    If myDBConn.ConnNumberOnly > 0 Then
                        If myConnNumberList.ContainsKey(myDBConn.ConnNumberOnly) Then
                            myInstanceList = myConnNumberList(myDBConn.ConnNumberOnly)
                            If Not myInstanceList.ContainsKey(myDBConn.InstanceGUID) Then
                                addTheConnection = True
                            End If
                        Else
                            addTheConnection = True
                        End If
                    Else
                        addTheConnection = True
                    End If

                    If addTheConnection Then
                        If myDBConnsBeingProcessed.ContainsKey(myDBConn.SetConnString) Then
                            myConnNumberList = myDBConnsBeingProcessed(myDBConn.SetConnString)
                        Else
                            myConnNumberList = New Dictionary(Of String, Object)
                            myDBConnsBeingProcessed.Add(myDBConn.SetConnString, myConnNumberList)
                        End If

                        ' Below the MaxDBConnections limit, the lowest free number counting up
                        ' from 1 is used; for example, with 1 and 3 in use the new connection gets
                        ' 2. The new number starts with a fresh instance list.
                        If myConnNumberList.Count < MaxDBConnections Then
                            myInstanceList = New Dictionary(Of String, Object)
                            Dim ConnNumberNow As Integer = 1
                            Do
                                If Not myConnNumberList.ContainsKey(ConnNumberNow) Then
                                    myConnNumberList.Add(ConnNumberNow, myInstanceList)
                                    myDBConn.SetConnNumbers(myDBConn.SetConnString & "_" & ConnNumberNow.ToString, ConnNumberNow)
                                    myInstanceList.Add(myDBConn.InstanceGUID, False)
                                    Exit Do
                                Else
                                    ConnNumberNow += 1
                                End If
                            Loop
                        Else
                            ' At the limit, the number with the fewest instances is shared, and
                            ' the strict > keeps the first one found on a tie. For example, number
                            ' 1 with 3 instances and number 2 with 1 instance gives 2.
                            Dim foundConnNumberNow As Integer
                            Dim foundConnNumber As Integer
                            Dim lowestInstanceCount As Integer = Integer.MaxValue
                            For Each kvp2 As KeyValuePair(Of String, Object) In myConnNumberList
                                foundConnNumber = CInt(kvp2.Key)
                                myInstanceList = kvp2.Value
                                If lowestInstanceCount > myInstanceList.Count Then
                                    foundConnNumberNow = foundConnNumber
                                    lowestInstanceCount = myInstanceList.Count
                                End If
                            Next
                            myInstanceList = myConnNumberList(foundConnNumberNow.ToString)

                            If Not myInstanceList.ContainsKey(myDBConn.InstanceGUID) Then myInstanceList.Add(myDBConn.InstanceGUID, False)
                            ' The connection name is the SetConnString, an underscore, then the
                            ' number.
                            myDBConn.SetConnNumbers(myDBConn.SetConnString & "_" & foundConnNumberNow.ToString, foundConnNumberNow)
                        End If
                    End If
                Next
            End SyncLock

            If m_SystemErrorServiceDataLogProcess3 Then m_SystemErrorServiceDataLogProcess3 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 003", 3, "ClassOPCSystemsDatabase: SetDBConnParameters: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "DataLog", "Process - 003", 3, "ClassOPCSystemsDatabase: SetDBConnParameters: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogProcess3 = True
        End Try
    End Sub

    ''' <summary>
    ''' Alarm counterpart without numbering: each pair creates or updates an alarm connection and
    ''' sets its parameters. Existing connections that are not in the payload are left as they are.
    ''' </summary>
    Private Sub SetAlarmDBConnParameters(objectValues As Object())
        Try

            If objectValues Is Nothing Then Exit Try

            Dim n As Integer = objectValues.GetLength(0) / 2

            If n < 1 Then Exit Try
            Dim index As Integer = 0

            SyncLock m_colAlarmDBConns
                For i = 0 To n - 1
                    Dim alarmDBConnString As String = objectValues(index)
                    index = index + 1
                    Dim alarmDBConnParameters As Object() = objectValues(index)
                    index = index + 1
                    Dim myalarmDBConn As ClassAlarmDBConn_45

                    If m_colAlarmDBConns.ContainsKey(alarmDBConnString) Then
                        myalarmDBConn = m_colAlarmDBConns(alarmDBConnString)
                    Else
                        myalarmDBConn = New ClassAlarmDBConn_45(alarmDBConnString)
                        m_colAlarmDBConns.Add(alarmDBConnString, myalarmDBConn)
                    End If
                    myalarmDBConn.SetParameters(alarmDBConnParameters)
                Next
            End SyncLock

            If m_SystemErrorServiceAlarmLogProcess1 Then m_SystemErrorServiceAlarmLogProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "AlarmLog", "Process - 001", 1, "ClassOPCSystemsDatabase: SetAlarmDBConnParameters: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "AlarmLog", "Process - 001", 1, "ClassOPCSystemsDatabase: SetAlarmDBConnParameters: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceAlarmLogProcess1 = True
        End Try
    End Sub

    ''' <summary>
    ''' Closes each named alarm connection with CloseConnection(False) and removes it; names that
    ''' are not found are skipped.
    ''' </summary>
    Private Sub TurnOffAlarmDBConns(AlarmDBConnsToTurnOff As String())
        Try

            If AlarmDBConnsToTurnOff Is Nothing Then Exit Try

            SyncLock m_colAlarmDBConns
                For Each AlarmDBConnString As String In AlarmDBConnsToTurnOff
                    If m_colAlarmDBConns.ContainsKey(AlarmDBConnString) Then
                        DirectCast(m_colAlarmDBConns(AlarmDBConnString), ClassAlarmDBConn_45).CloseConnection(False)
                        m_colAlarmDBConns.Remove(AlarmDBConnString)
                    End If
                Next
            End SyncLock
            If m_SystemErrorServiceAlarmLogProcess2 Then m_SystemErrorServiceAlarmLogProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "AlarmLog", "Process - 002", 2, "ClassOPCSystemsDatabase: TurnOffAlarmDBConns: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "AlarmLog", "Process - 002", 2, "ClassOPCSystemsDatabase: TurnOffAlarmDBConns: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceAlarmLogProcess2 = True
        End Try
    End Sub


    ''' <summary>
    ''' Called directly during a ProcessValues pass, under the recipe lock; names that are not found
    ''' are skipped.
    ''' </summary>
    Private Sub TurnOffRecipeConns(RecipeConnsToTurnOff As String())
        Try

            If RecipeConnsToTurnOff Is Nothing Then Exit Try

            SyncLock m_colRecipeConns
                For Each RecipeConn As String In RecipeConnsToTurnOff
                    If m_colRecipeConns.ContainsKey(RecipeConn) Then
                        CType(m_colRecipeConns(RecipeConn), ClassRecipeConn_45).CloseConnection()
                        m_colRecipeConns.Remove(RecipeConn)
                    End If
                Next
            End SyncLock
            If m_SystemErrorServiceRecipesProcess1 Then m_SystemErrorServiceRecipesProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "Recipes", "Process - 001", 1, "ClassOPCSystemsDatabase: TurnOffRecipeConns: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "Recipes", "Process - 001", 1, "ClassOPCSystemsDatabase: TurnOffRecipeConns: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceRecipesProcess1 = True
        End Try
    End Sub

    ''' <summary>
    ''' The payload has one cell per DB, and each cell alternates connection keys and write arrays.
    ''' Cells that are Nothing are skipped, and writes for keys not in m_colDBConns are dropped. The
    ''' writes join each connection's raw write queue, which ProcessDBConnsMaster empties on that
    ''' connection's turn.
    ''' </summary>
    Private Sub SetDBConnWriteValues(objectValues As Object())
        Try

            If objectValues Is Nothing Then Exit Try

            Dim m, n As Integer

            n = objectValues.GetLength(0)
            If n < 1 Then Exit Try
            Dim cellObject As Object()
            Dim DBConnString As String
            Dim DBConnWriteValue As Object()

            Dim index As Integer = 0
            SyncLock m_colDBConns
                For i = 0 To n - 1 'A Sub Array per DB
                    cellObject = objectValues(i)
                    If cellObject IsNot Nothing Then
                        ' index restarts at 0 for each cell; for example, a cell of 4 elements
                        ' gives the pairs (0,1) and (2,3).
                        m = cellObject.GetLength(0) / 2
                        If m > 0 Then
                            index = 0
                            For j = 0 To m - 1 'A DBConnString and DBConnWriteValue Object
                                DBConnString = cellObject(index)
                                index = index + 1
                                DBConnWriteValue = cellObject(index)
                                index = index + 1
                                If m_colDBConns.ContainsKey(DBConnString) Then DirectCast(m_colDBConns(DBConnString), ClassDBConn_45).UpdateRawWriteQueue(DBConnWriteValue)
                            Next
                        End If
                    End If
                Next
            End SyncLock
            If m_SystemErrorServiceDataLogProcess5 Then m_SystemErrorServiceDataLogProcess5 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 005", 5, "ClassOPCSystemsDatabase: SetDBConnWriteValues: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "DataLog", "Process - 005", 5, "ClassOPCSystemsDatabase: SetDBConnWriteValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogProcess5 = True
        End Try
    End Sub

    ''' <summary>
    ''' Same cell layout as SetDBConnWriteValues, passed to each alarm connection's SetWriteValues.
    ''' </summary>
    Private Sub SetAlarmDBConnWriteValues(objectValues As Object())
        Try

            If objectValues Is Nothing Then Exit Try

            Dim m, n As Integer

            n = objectValues.GetLength(0)
            If n < 1 Then Exit Try
            Dim cellObject As Object()
            Dim alarmDBConnString As String
            Dim alarmDBConnWriteValue As Object()

            Dim index As Integer = 0
            SyncLock m_colAlarmDBConns
                For i = 0 To n - 1 'A Sub Array per DB
                    cellObject = objectValues(i)
                    If cellObject IsNot Nothing Then
                        m = cellObject.GetLength(0) / 2

                        If m > 0 Then
                            index = 0
                            For j = 0 To m - 1 'A DBConnString and DBConnWriteValue Object
                                alarmDBConnString = cellObject(index)
                                index = index + 1
                                alarmDBConnWriteValue = cellObject(index)
                                index = index + 1
                                If m_colAlarmDBConns.ContainsKey(alarmDBConnString) Then DirectCast(m_colAlarmDBConns(alarmDBConnString), ClassAlarmDBConn_45).SetWriteValues(alarmDBConnWriteValue)
                            Next
                        End If
                    End If
                Next
            End SyncLock
            If m_SystemErrorServiceAlarmLogProcess3 Then m_SystemErrorServiceAlarmLogProcess3 = False : OASLogs.LogSystemError(0, False, "Service", "AlarmLog", "Process - 003", 3, "ClassOPCSystemsDatabase: SetAlarmDBConnWriteValues: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "AlarmLog", "Process - 003", 3, "ClassOPCSystemsDatabase: SetAlarmDBConnWriteValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceAlarmLogProcess3 = True
        End Try
    End Sub

    ''' <summary>
    ''' Moves finished history reads into the result queues and removes reads that report
    ''' OkToDelete. Each entry has its own Try, so one failing read does not stop the others. A
    ''' failing Enqueue is ignored, but Done is still called.
    ''' </summary>
    Private Sub ProcessPendingResults()
        Try

            If colReadDBs.Count > 0 Then
                For Each ReadDB As KeyValuePair(Of String, Object) In colReadDBs
                    Try
                        Dim ReadDBLocal As ClassReadDB_45 = ReadDB.Value
                        If ReadDBLocal IsNot Nothing Then
                            ' Only reads whose data is ready and that are not already marked for
                            ' deletion are sent; Done is called after sending.
                            If ReadDBLocal.DataReady And Not ReadDBLocal.OkToDelete Then
                                If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB" & ReadDBLocal.Name, "ProcessPendingResults: Sending back values")
                                Try
                                    HistoryDataResultsQueue.Enqueue(ReadDBLocal.ResultData)
                                    m_HistoryDataResultsAvailable = True
                                Catch ex As Exception
                                End Try
                                ReadDBLocal.Done()
                            Else
                                If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB" & ReadDBLocal.Name, "ProcessPendingResults: History is pending")
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next

                ' Removing from a Dictionary during its own For Each breaks the enumeration. After
                ' each removal the loop therefore exits and rescans, until a full scan removes
                ' nothing.
                Dim NeedRescanForClosed As Boolean = True
                While NeedRescanForClosed
                    NeedRescanForClosed = False
                    For Each ReadDB As KeyValuePair(Of String, Object) In colReadDBs
                        Try
                            Dim ReadDBLocal As ClassReadDB_45 = ReadDB.Value
                            If ReadDBLocal IsNot Nothing Then
                                If ReadDBLocal.OkToDelete Then
                                    colReadDBs.Remove(ReadDB.Key)
                                    NeedRescanForClosed = True
                                    Exit For
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End While
            End If

            If colReadAlarmDBs.Count > 0 Then
                For Each ReadAlarmDB As KeyValuePair(Of String, Object) In colReadAlarmDBs
                    Try
                        Dim ReadAlarmDBLocal As ClassReadAlarmDB_45 = ReadAlarmDB.Value
                        If ReadAlarmDBLocal IsNot Nothing Then
                            If ReadAlarmDBLocal.DataReady And Not ReadAlarmDBLocal.OkToDelete Then
                                Try
                                    HistoryAlarmResultsQueue.Enqueue(ReadAlarmDBLocal.ResultData)
                                    m_HistoryAlarmResultsAvailable = True
                                Catch ex As Exception
                                End Try
                                ReadAlarmDBLocal.Done()
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' For alarm reads, the keys are collected first and removed afterwards, which
                ' gives the same result in one scan.
                Dim HistReadDBNamesToRemove As New List(Of Object)
                For Each ReadAlarmDB As KeyValuePair(Of String, Object) In colReadAlarmDBs
                    Try
                        Dim ReadAlarmDBLocal As ClassReadAlarmDB_45 = ReadAlarmDB.Value
                        If ReadAlarmDBLocal IsNot Nothing Then
                            If ReadAlarmDBLocal.OkToDelete Then
                                HistReadDBNamesToRemove.Add(ReadAlarmDB.Key)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
                For Each ReadAlarmDB As String In HistReadDBNamesToRemove
                    colReadAlarmDBs.Remove(ReadAlarmDB)
                Next
            End If
            If m_SystemErrorServiceDatabaseProcess2 Then m_SystemErrorServiceDatabaseProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "Database", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessPendingResults: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "Database", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessPendingResults: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDatabaseProcess2 = True
        End Try


    End Sub

    ''' <summary>
    ''' Registers history data read requests. Each element must be an Object() of at least 38 items
    ''' with the name at index 2; shorter entries and Nothing entries are ignored. A request with a
    ''' name already present replaces the old one.
    ''' </summary>
    Private Sub SetReadDBs(localArrayOfReadDBs As Object())

        Try
            If localArrayOfReadDBs Is Nothing Then Exit Try

            Dim n As Integer = localArrayOfReadDBs.GetLength(0)
            If n < 0 Then Exit Try

            For i = 0 To n - 1
                Dim localReadDB As Object() = localArrayOfReadDBs(i)
                If localReadDB IsNot Nothing Then
                    If localReadDB.GetLength(0) >= 38 Then
                        Dim tName As String = localReadDB(2)
                        If colReadDBs.ContainsKey(tName) Then colReadDBs.Remove(tName)
                        colReadDBs.Add(tName, New ClassReadDB_45(CType(localArrayOfReadDBs(i), Object())))
                    End If
                End If
            Next

            If m_SystemErrorServiceHistoryProcess1 Then m_SystemErrorServiceHistoryProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "History", "Process - 001", 1, "ClassOPCSystemsDatabase: SetReadDBs: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "History", "Process - 001", 1, "ClassOPCSystemsDatabase: SetReadDBs: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceHistoryProcess1 = True
        End Try
    End Sub

    ''' <summary>
    ''' Same as SetReadDBs for alarm history, with a minimum of 18 items per request.
    ''' </summary>
    Private Sub SetReadAlarmDBs(localArrayOfReadAlarmDBs As Object())

        Try
            If localArrayOfReadAlarmDBs Is Nothing Then Exit Try

            Dim n As Integer = localArrayOfReadAlarmDBs.GetLength(0)
            If n < 0 Then Exit Try

            For i = 0 To n - 1
                Dim localReadAlarmDB As Object() = localArrayOfReadAlarmDBs(i)
                If localReadAlarmDB IsNot Nothing Then
                    If localReadAlarmDB.GetLength(0) >= 18 Then
                        Dim tName As String = localReadAlarmDB(2)
                        If colReadAlarmDBs.ContainsKey(tName) Then colReadAlarmDBs.Remove(tName)
                        colReadAlarmDBs.Add(tName, New ClassReadAlarmDB_45(CType(localArrayOfReadAlarmDBs(i), Object())))
                    End If
                End If
            Next

            If m_SystemErrorServiceHistoryProcess2 Then m_SystemErrorServiceHistoryProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "History", "Process - 002", 2, "ClassOPCSystemsDatabase: SetReadAlarmDBs: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "History", "Process - 002", 2, "ClassOPCSystemsDatabase: SetReadAlarmDBs: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceHistoryProcess2 = True
        End Try
    End Sub

    ''' <summary>
    ''' Data logging timer callback. It drains both queues fully, applies every parameter payload
    ''' before any write payload so writes in the same tick find newly created connections, and
    ''' removes connections that are not in the desired set. It then either closes everything after
    ''' a runtime stop or runs ProcessDBConnsMaster.
    ''' </summary>
    Private Sub ProcessDataLogging(state As Object)
        Try
            ' Exits before taking the flag, so a skipped tick leaves the running pass's flag
            ' untouched. The flag is cleared both on success and in the Catch.
            If m_InProcessDataLogging Then Exit Sub

            m_InProcessDataLogging = True

            Dim colvalues As New List(Of Object)
            Dim ObjectToQueue As Object
            ' The queues are emptied into arrays up front, so items queued while the apply steps
            ' run wait for the next tick.
            While m_SetDBConnParametersQueue.TryDequeue(ObjectToQueue)
                colvalues.Add(ObjectToQueue)
            End While
            Dim MyDBConnParameterStrings As Object() = colvalues.ToArray
            Dim HaveDBConnParameterStrings As Boolean = (MyDBConnParameterStrings.Length > 0)


            Dim colValues2 As New List(Of Object)
            While m_SetDBConnWriteValuesQueue.TryDequeue(ObjectToQueue)
                colValues2.Add(ObjectToQueue)
            End While
            Dim MyDBConnWriteValueStrings As Object() = colValues2.ToArray
            Dim HaveDBConnWriteValueStrings As Boolean = (MyDBConnWriteValueStrings.Length > 0)

            Dim n As Integer
            If HaveDBConnParameterStrings Then
                n = MyDBConnParameterStrings.GetLength(0) - 1
                For i = 0 To n
                    SetDBConnParameters(MyDBConnParameterStrings(i))
                Next
            End If

            If HaveDBConnWriteValueStrings Then
                n = MyDBConnWriteValueStrings.GetLength(0) - 1
                For i = 0 To n
                    SetDBConnWriteValues(MyDBConnWriteValueStrings(i))
                Next
            End If

            ' Locks m_colDBConns, then m_DBConnsToBeRunning. Each connection whose key is missing
            ' from the desired set is closed, killed and flagged. Its key is removed after the
            ' scan, because the dictionary cannot change during its own For Each. For example,
            ' connections A, B and C with the desired set {A, C} removes only B.
            If m_NeedsProcessOfDBsThatShouldBeRunning Then
                Dim DBConnsToTerminate As New List(Of Object)
                SyncLock m_colDBConns
                    m_NeedsProcessOfDBsThatShouldBeRunning = False
                    SyncLock m_DBConnsToBeRunning
                        For Each DBConnKVP As KeyValuePair(Of String, Object) In m_colDBConns
                            If Not m_DBConnsToBeRunning.ContainsKey(DBConnKVP.Key) Then
                                Dim colDBConn As ClassDBConn_45 = DBConnKVP.Value
                                colDBConn.CloseConnection(False)
                                colDBConn.KillDBConn()
                                colDBConn.FlagForClosing = True
                                DBConnsToTerminate.Add(DBConnKVP.Key)
                            End If
                        Next
                    End SyncLock
                    If DBConnsToTerminate.Count > 0 Then
                        For Each DBConnName As String In DBConnsToTerminate
                            m_colDBConns.Remove(DBConnName)
                        Next
                    End If
                End SyncLock

            End If

            ' Close-all replaces the normal pass for this tick. Connections are closed with
            ' CloseConnection(True), killed and flagged, and the dictionary is emptied. They are
            ' only recreated when parameters arrive again.
            If m_NeedToCloseAllConnections Then
                m_NeedToCloseAllConnections = False
                SyncLock m_colDBConns
                    For Each DBConnKVP As KeyValuePair(Of String, Object) In m_colDBConns
                        Dim colDBConn As ClassDBConn_45 = DBConnKVP.Value
                        colDBConn.CloseConnection(True)
                        colDBConn.KillDBConn()
                        colDBConn.FlagForClosing = True
                    Next
                    m_colDBConns.Clear()
                End SyncLock
                m_WaitingForFinalExecution = False
            Else
                ProcessDBConnsMaster()
            End If

            m_InProcessDataLogging = False
            If m_SystemErrorServiceDataLogProcess1 Then m_SystemErrorServiceDataLogProcess1 = False : OASLogs.LogSystemError(0, False, "Service", "DataLog", "Process - 001", 1, "ClassOPCSystemsDatabase: ProcessDataLogging: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "DataLog", "Process - 001", 1, "ClassOASFramework_45: ProcessDataLogging: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDataLogProcess1 = True
            m_InProcessDataLogging = False
        End Try

    End Sub

    ''' <summary>
    ''' Alarm logging timer callback. It drains the three alarm queues, then applies parameters,
    ''' write values and turn-offs in that order. Finally it either closes all alarm connections
    ''' after a runtime stop or drives each one through ProcessAlarmDBConnsMaster.
    ''' </summary>
    Private Sub ProcessAlarmLogging(state As Object)
        Try
            ' Exits from inside the Try, which has no Finally, so a skipped tick never reaches the
            ' flag reset after End Try.
            If m_InProcessAlarmLogging Then Exit Sub

            m_InProcessAlarmLogging = True

            ' The Alarm DBConn Parameters

            Dim colvalues As New List(Of Object)
            Dim ObjectToQueue As Object
            ' All three queues are emptied up front; items queued later wait for the next tick.
            While m_SetAlarmConnParametersQueue.TryDequeue(ObjectToQueue)
                colvalues.Add(ObjectToQueue)
            End While
            Dim MyAlarmDBConnParameterStrings As Object() = colvalues.ToArray
            Dim HaveAlarmDBConnParameterStrings As Boolean = (MyAlarmDBConnParameterStrings.Length > 0)

            ' The Alarm DBConn Write Values
            Dim colValues2 As New List(Of Object)
            While m_SetAlarmConnWriteValuesQueue.TryDequeue(ObjectToQueue)
                colValues2.Add(ObjectToQueue)
            End While
            Dim MyAlarmDBConnWriteValues As Object() = colValues2.ToArray
            Dim HaveAlarmDBConnWriteValues As Boolean = (MyAlarmDBConnWriteValues.Length > 0)

            ' The Alarm DBConn to Turn Off

            Dim colValues3 As New List(Of Object)
            While m_TurnOffAlarmConnsQueue.TryDequeue(ObjectToQueue)
                colValues3.Add(ObjectToQueue)
            End While
            Dim MyAlarmDBConns As Object() = colValues3.ToArray
            Dim HaveAlarmDBConnsToTurnOff As Boolean = (MyAlarmDBConns.Length > 0)

            Dim n As Integer

            ' Set the Alarm DBConn Parameters
            If HaveAlarmDBConnParameterStrings Then
                n = MyAlarmDBConnParameterStrings.GetLength(0) - 1
                For i = 0 To n
                    SetAlarmDBConnParameters(MyAlarmDBConnParameterStrings(i))
                Next
            End If

            ' Set the Alarm DBConn Write Values
            If HaveAlarmDBConnWriteValues Then
                n = MyAlarmDBConnWriteValues.GetLength(0) - 1
                For i = 0 To n
                    SetAlarmDBConnWriteValues(MyAlarmDBConnWriteValues(i))
                Next
            End If

            ' Turn Off Alarm DBConns
            If HaveAlarmDBConnsToTurnOff Then
                n = MyAlarmDBConns.GetLength(0) - 1
                ' Each queued item is one String() of connection keys.
                For i = 0 To n
                    TurnOffAlarmDBConns(MyAlarmDBConns(i))
                Next
            End If

            If m_NeedToCloseAllAlarmConnections Then
                m_NeedToCloseAllAlarmConnections = False
                SyncLock m_colAlarmDBConns
                    For Each DBConnText As ClassAlarmDBConn_45 In m_colAlarmDBConns.Values
                        DBConnText.CloseConnection(True)
                    Next
                    m_colAlarmDBConns.Clear()
                End SyncLock
                m_WaitingForFinalAlarmExecution = False

            Else
                ProcessAlarmDBConnsMaster()
            End If
            If m_SystemErrorServiceAlarmLogProcess4 Then m_SystemErrorServiceAlarmLogProcess4 = False : OASLogs.LogSystemError(0, False, "Service", "AlarmLog", "Process - 004", 4, "ClassOPCSystemsDatabase: ProcessAlarmLogging: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "AlarmLog", "Process - 004", 4, "ClassOPCSystemsDatabase: ProcessAlarmLogging: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceAlarmLogProcess4 = True
        End Try
        ' Reset after the Try, so it is cleared on both success and failure.
        m_InProcessAlarmLogging = False

    End Sub

    ''' <summary>
    ''' Recipe timer callback. When ProcessValues has flagged new data, it drains the queue. For
    ''' each cell of alternating recipe names and parameter arrays, it creates the connection if
    ''' needed and calls SetData. Connections are never removed here.
    ''' </summary>
    Private Sub ProcessRecipes(state As Object)
        If m_InProcessRecipes Then Exit Sub

        m_InProcessRecipes = True
        Try
            Dim myRecipeConn As ClassRecipeConn_45
            If m_RecipeDataAvailable Then
                ' Cleared before the drain, so data queued after this point raises the flag again
                ' for the next tick.
                m_RecipeDataAvailable = False
                Dim myValues As Object() = Nothing
                Dim cntValues As Integer
                Dim cellObject As Object()
                Dim n As Integer

                Dim colvalues As New List(Of Object)
                Dim objectToQueue As Object
                While m_RecipeDataQueue.TryDequeue(objectToQueue)
                    colvalues.Add(objectToQueue)
                End While
                cntValues = colvalues.Count
                myValues = colvalues.ToArray
                If cntValues > 0 Then
                    If myValues Is Nothing Then m_InProcessRecipes = False : Exit Sub
                    SyncLock m_colRecipeConns
                        For i = 0 To cntValues - 1
                            cellObject = myValues(i)
                            ' Pair count per cell; for example, 6 elements configure 3 recipe
                            ' connections.
                            n = cellObject.GetLength(0) / 2
                            If n > 0 Then
                                Dim index As Integer = 0
                                For j = 0 To n - 1
                                    Dim recipeConnName As String = cellObject(index)
                                    index = index + 1
                                    Dim recipeConnParameters As Object() = cellObject(index)
                                    index = index + 1
                                    If m_colRecipeConns.ContainsKey(recipeConnName) Then
                                        myRecipeConn = m_colRecipeConns(recipeConnName)
                                    Else
                                        myRecipeConn = New ClassRecipeConn_45(recipeConnName)
                                        m_colRecipeConns.Add(recipeConnName, myRecipeConn)
                                    End If
                                    myRecipeConn.SetData(recipeConnParameters)
                                Next
                            End If
                        Next
                    End SyncLock
                End If

            End If

            If m_SystemErrorServiceRecipesProcess2 Then m_SystemErrorServiceRecipesProcess2 = False : OASLogs.LogSystemError(0, False, "Service", "Recipes", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessRecipes: Main OK", False, False, "")

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "Recipes", "Process - 002", 2, "ClassOPCSystemsDatabase: ProcessRecipes: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceRecipesProcess2 = True
        End Try

        ' Reset outside the Try, so an exception does not block later ticks.
        m_InProcessRecipes = False
    End Sub

End Class
