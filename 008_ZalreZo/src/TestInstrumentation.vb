' Counts runtime events in Long counters that code across the program bumps through the Increment
' methods. Each bump is atomic through Interlocked, and per-tag calculation counts live in a
' concurrent dictionary. GetDiagnostics merges these totals into one name-to-Long dictionary,
' together with queue depths, MQTT, driver and oBIX figures and process statistics. Counts grow
' only while Enabled is True, but Reset and the read members ignore Enabled. WaitForSteadyState
' and DiagGetAllAlarms poll live runtime state with deadlines instead of counting anything.
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Threading
Imports ZalreZo.oBIXDriver
Imports ZalreZo.oBIXServer
Imports ZalreZo.FENREVELDrivers

''' <summary>
''' TEST-ONLY telemetry counters.
''' Every entry point short-circuits when <see cref="Enabled"/> is False, which
''' is the default. Counters are read through GetDiagnostics.
''' </summary>
Module TestInstrumentation

    ''' <summary>
    ''' Every Increment reads this without locking; turning it off stops further counting but keeps
    ''' the totals already gathered.
    ''' </summary>
    Friend Enabled As Boolean = False

    Private _calcEvalCount As Long
    Private _alarmTransitionCount As Long
    Private _dataLogWriteCount As Long
    Private _tagUpdateCount As Long
    Private _clientTagPostCount As Long
    Private _writeTagCount As Long

    ''' <summary>
    ''' Maps each tag path to how many calculation evaluations it has had; only IncrementCalcEval
    ''' writes it and only Reset clears it.
    ''' </summary>
    Private ReadOnly _perTagCalcCount As New ConcurrentDictionary(Of String, Long)
    Private _routeCount As Long
    Private _dataLogPersistedCount As Long
    Private _alarmEvalCount As Long
    Private _deliverProtobufCount As Long
    Private _deliverObjectArrayCount As Long
    Private _deliverLegacyCount As Long

    ' ============================ Public API ============================

    Friend Sub IncrementCalcEval(tagPath As String)
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_calcEvalCount)
        ' A new tag starts at 1 and an existing one gains 1; AddOrUpdate retries under contention,
        ' so concurrent calls for the same tag each add one. A Nothing tagPath makes the
        ' dictionary throw after the total has already been bumped.
        _perTagCalcCount.AddOrUpdate(tagPath, 1L, Function(k, v) v + 1L)
    End Sub

    Friend Sub IncrementAlarmTransition(tagPath As String)
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_alarmTransitionCount)
    End Sub

    Friend Sub IncrementDataLogWrite(groupName As String)
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_dataLogWriteCount)
    End Sub

    Friend Sub IncrementTagUpdate(tagPath As String)
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_tagUpdateCount)
    End Sub

    Friend Sub IncrementClientTagPost(parameterPath As String)
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_clientTagPostCount)
    End Sub

    Friend Sub IncrementWriteTag(tagPath As String)
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_writeTagCount)
    End Sub

    Friend Sub IncrementRoute(tagPath As String)
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_routeCount)
    End Sub

    ' Adds rowCount to the running total of persisted data log rows.
    Friend Sub IncrementDataLogPersisted(rowCount As Integer)
        ' A zero or negative rowCount is ignored, so the total never decreases;
        ' IncrementDataLogPersisted(25) adds 25 in one atomic step.
        If Not Enabled OrElse rowCount <= 0 Then Exit Sub
        Interlocked.Add(_dataLogPersistedCount, rowCount)
    End Sub

    Friend Sub IncrementAlarmEval(tagPath As String)
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_alarmEvalCount)
    End Sub

    Friend Sub IncrementDeliverProtobuf()
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_deliverProtobufCount)
    End Sub

    Friend Sub IncrementDeliverObjectArray()
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_deliverObjectArrayCount)
    End Sub

    Friend Sub IncrementDeliverLegacy()
        If Not Enabled Then Exit Sub
        Interlocked.Increment(_deliverLegacyCount)
    End Sub

    ' ============================ Read API ============================

    Friend ReadOnly Property CalcEvalCount As Long
        Get
            ' Interlocked.Read returns the whole 64-bit value, even in a 32-bit process where a
            ' plain Long read could be torn.
            Return Interlocked.Read(_calcEvalCount)
        End Get
    End Property

    Friend ReadOnly Property AlarmTransitionCount As Long
        Get
            Return Interlocked.Read(_alarmTransitionCount)
        End Get
    End Property

    Friend ReadOnly Property DataLogWriteCount As Long
        Get
            Return Interlocked.Read(_dataLogWriteCount)
        End Get
    End Property

    Friend ReadOnly Property TagUpdateCount As Long
        Get
            Return Interlocked.Read(_tagUpdateCount)
        End Get
    End Property

    Friend ReadOnly Property ClientTagPostCount As Long
        Get
            Return Interlocked.Read(_clientTagPostCount)
        End Get
    End Property

    Friend ReadOnly Property WriteTagCount As Long
        Get
            Return Interlocked.Read(_writeTagCount)
        End Get
    End Property

    ' TEST-ONLY diagnostic: runs GetAllAlarms() on a background thread with a
    ' hard deadline, so it can never block the caller, and returns a diagnostic
    ' dictionary describing whether and with what GetAllAlarms() returned.
    Friend Function DiagGetAllAlarms() As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        Dim sw As New Stopwatch()
        ' These flags are captured before the call, so they show the state the probe started from.
        d("inRuntime") = FENREVELRuntime.m_InRuntime
        d("alarmsShouldRun") = FENREVELAlarms.m_ProcessAlarmsShouldBeRunning
        d("alarmsMasterShouldRun") = FENREVELAlarms.m_ProcessAlarmsMasterShouldBeRunning
        d("inProcessAlarmsMaster") = FENREVELAlarms.m_InProcessAlarmsMaster
        Dim outcome As Object = Nothing
        Dim returned As Boolean = False
        Dim t As New System.Threading.Thread(
            Sub()
                Try
                    outcome = FENREVELAlarms.GetAllAlarms(False)
                Catch ex As Exception
                    outcome = "Exception: " & ex.Message
                End Try
                ' The flag is set only after outcome is stored, on both the success path and the
                ' exception path.
                returned = True
            End Sub)
        t.IsBackground = True
        sw.Start()
        t.Start()
        ' Polls every 50 ms for up to 15000 ms; if time runs out, the background thread keeps
        ' running, "returned" is False, and no outcome keys are added.
        Do While Not returned AndAlso sw.ElapsedMilliseconds < 15000
            System.Threading.Thread.Sleep(50)
        Loop
        sw.Stop()
        d("elapsedMs") = sw.ElapsedMilliseconds
        d("returned") = returned
        If returned Then
            ' An array result reports its length and the text of its first element, with a null
            ' element shown as "<null>". An exception arrives as a String, so outcomeKind is
            ' "String" and outcomeStr holds the message.
            If TypeOf outcome Is Object() Then
                Dim o() As Object = CType(outcome, Object())
                d("outcomeKind") = "Object()"
                d("outcomeLen") = o.Length
                If o.Length > 0 Then d("outcome0") = If(o(0), "<null>").ToString()
            Else
                d("outcomeKind") = If(outcome Is Nothing, "Nothing", outcome.GetType().Name)
                If outcome IsNot Nothing Then d("outcomeStr") = outcome.ToString()
            End If
        End If
        Return d
    End Function

    ''' <summary>
    ''' An unknown tag returns 0, the same as a tag never evaluated or one cleared by Reset.
    ''' </summary>
    Friend Function GetPerTagCalcCount(tagPath As String) As Long
        Dim n As Long
        If _perTagCalcCount.TryGetValue(tagPath, n) Then Return n
        Return 0L
    End Function

    ''' <summary>
    ''' Boolean values are stored as 1 or 0. Each outside source sits in its own Try, so a failure
    ''' there only leaves out that source's keys.
    ''' </summary>
    Friend Function GetDiagnostics() As Dictionary(Of String, Long)
        Dim d As New Dictionary(Of String, Long)
        d("calcEvalCount") = CalcEvalCount
        d("alarmTransitionCount") = AlarmTransitionCount
        d("dataLogWriteCount") = DataLogWriteCount
        d("tagUpdateCount") = TagUpdateCount
        d("clientTagPostCount") = ClientTagPostCount
        d("writeTagCount") = WriteTagCount
        d("routeCount") = Interlocked.Read(_routeCount)
        d("dataLogPersistedCount") = Interlocked.Read(_dataLogPersistedCount)
        d("alarmEvalCount") = Interlocked.Read(_alarmEvalCount)
        d("deliverProtobufCount") = Interlocked.Read(_deliverProtobufCount)
        d("deliverObjectArrayCount") = Interlocked.Read(_deliverObjectArrayCount)
        d("deliverLegacyCount") = Interlocked.Read(_deliverLegacyCount)

        d("enabled") = If(Enabled, 1L, 0L)
        d("obix_licensed") = If(FENREVELLicense.oBIX_License, 1L, 0L)

        ' Instant queue depths at diagnostics-snapshot time. Read defensively.
        Try : d("q_AllClientRawValues") = ModuleCommon.AllClientRawValuesQueue.Count : Catch : End Try
        Try : d("q_clientTagsFromOther") = ModuleCommon.clientTagsDataFromOtherQueue.Count : Catch : End Try
        Try : d("q_clientTagsFromProcessAll") = ModuleCommon.clientTagsDataFromProcessAllClientRawValuesQueue.Count : Catch : End Try
        Try : d("q_chartDataFromProcessAll") = ModuleCommon.chartDataFromProcessAllClientRawValuesQueue.Count : Catch : End Try

        ' MQTT broker diagnostics.
        Try
            ' No server means no MQTT keys.
            Dim mqClientSesh As ClassMQTTServer = OASMQTT.m_Server
            If mqClientSesh IsNot Nothing Then mqClientSesh.AddDiagnostics(d)
        Catch
        End Try

        ' Driver diagnostics.
        Try
            ' Both driver calls share one Try, so an exception in AddRetired also skips the
            ' runtime driver figures.
            ZalreZo.oBIXDriver.ObixDriverCounters.AddRetired(d)
            FENREVELDrivers.m_DriverInterfacesRuntimeAll.AddDiagnostics(d)
        Catch
        End Try

        ' oBIX server diagnostics.
        Try
            ZalreZo.oBIXServer.ObixServerDiagnostics.Live.AddDiagnostics(d)
        Catch
        End Try
        Try
            ZalreZo.oBIXServer.ObixServerEngine.Live.Watches.AddDiagnostics(d)
        Catch
        End Try

        ' Process self-introspection at snapshot time. gc_gen0 / gc_gen1 / gc_gen2
        ' are collection counts and gc_totalMemMB is the approximate managed heap.
        d("gc_gen0") = CLng(System.GC.CollectionCount(0))
        d("gc_gen1") = CLng(System.GC.CollectionCount(1))
        d("gc_gen2") = CLng(System.GC.CollectionCount(2))
        ' Integer division truncates, so 1,572,864 bytes reports as 1 MB.
        d("gc_totalMemMB") = System.GC.GetTotalMemory(False) \ (1024L * 1024L)

        ' Thread count, working set and total CPU consumed by the process.
        Try
            ' The Using disposes the Process object once the three values are read.
            Using p = Process.GetCurrentProcess()
                d("proc_threadCount") = CLng(p.Threads.Count)
                d("proc_workingSetMB") = p.WorkingSet64 \ (1024L * 1024L)
                d("proc_cpuMs") = CLng(p.TotalProcessorTime.TotalMilliseconds)
            End Using
        Catch
        End Try

        Return d
    End Function

    ''' <summary>
    ''' Each counter is zeroed atomically, but not all of them together, so an increment running at
    ''' the same time can land between two exchanges.
    ''' </summary>
    Friend Sub Reset()
        Interlocked.Exchange(_calcEvalCount, 0L)
        Interlocked.Exchange(_alarmTransitionCount, 0L)
        Interlocked.Exchange(_dataLogWriteCount, 0L)
        Interlocked.Exchange(_tagUpdateCount, 0L)
        Interlocked.Exchange(_clientTagPostCount, 0L)
        Interlocked.Exchange(_writeTagCount, 0L)
        Interlocked.Exchange(_routeCount, 0L)
        Interlocked.Exchange(_dataLogPersistedCount, 0L)
        Interlocked.Exchange(_alarmEvalCount, 0L)
        Interlocked.Exchange(_deliverProtobufCount, 0L)
        Interlocked.Exchange(_deliverObjectArrayCount, 0L)
        Interlocked.Exchange(_deliverLegacyCount, 0L)
        _perTagCalcCount.Clear()
    End Sub

    ''' <summary>
    ''' Returns True once the three client queues read empty twice, 50 ms apart; otherwise it
    ''' rechecks every 30 ms until the deadline. A timeoutMs of zero or less returns False without
    ''' any check. The chart queue is not examined.
    ''' </summary>
    Friend Function WaitForSteadyState(timeoutMs As Integer) As Boolean
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(timeoutMs)
        While Date.UtcNow < deadline
            Dim qAllClient As Long = ModuleCommon.AllClientRawValuesQueue.Count
            Dim qOther As Long = ModuleCommon.clientTagsDataFromOtherQueue.Count
            Dim qProcDat As Long = ModuleCommon.clientTagsDataFromProcessAllClientRawValuesQueue.Count

            ' The second read catches items queued just after the first empty reading, so a single
            ' empty moment is not taken as settled.
            If qAllClient = 0 AndAlso qOther = 0 AndAlso qProcDat = 0 Then
                Threading.Thread.Sleep(50)
                qAllClient = ModuleCommon.AllClientRawValuesQueue.Count
                qOther = ModuleCommon.clientTagsDataFromOtherQueue.Count
                qProcDat = ModuleCommon.clientTagsDataFromProcessAllClientRawValuesQueue.Count
                If qAllClient = 0 AndAlso qOther = 0 AndAlso qProcDat = 0 Then
                    Return True
                End If
            End If
            Threading.Thread.Sleep(30)
        End While
        Return False
    End Function

End Module
