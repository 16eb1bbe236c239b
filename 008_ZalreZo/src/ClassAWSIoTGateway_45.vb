' Runs a background loop every 30 ms that drains three work queues (channel configuration, tag
' configuration and value writes) and passes each item to the matching
' ClassAWSIoTGatewayChannel_45 kept in a dictionary keyed by channel name. Callers on other
' threads only enqueue work or query channel state, so any work they add takes effect on the next
' timer tick. Channels are created lazily by either an "Update" item or a tag configuration for an
' unknown name. The loop also clears accumulated device reads and asks every channel to check
' itself for being stuck about once per 32 ticks.
Imports System.Threading
Public Class ClassAWSIoTGateway_45

    ''' <summary>
    ''' Set on the first exception in TimerRoutine so that only one error is logged per run of
    ''' failures; the next clean pass logs an OK entry and clears it.
    ''' </summary>
    Dim m_SystemErrorDriverInterfaceConfig01 As Boolean = False
    ''' <summary>
    ''' Starts firing 30 ms after this instance is built and then every 30 ms on thread-pool
    ''' threads, so callbacks can overlap when a pass runs longer than the period.
    ''' </summary>
    Dim localTimer As Timer = New Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Guards against overlapping timer callbacks: a callback that finds it True returns at once
    ''' and skips that tick.
    ''' </summary>
    Dim m_InTimerRoutine As Boolean = False
    Dim m_TimerRoutineLock As New Object

    Dim m_DriverInterfaceQueue As New Concurrent.ConcurrentQueue(Of Object)
    Dim m_TagConfigQueue As New Concurrent.ConcurrentQueue(Of Object)
    Dim m_WriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Each queue has its own lock because the timer replaces the queue object while draining it;
    ''' enqueuing under the same lock keeps an item from landing in a queue that has already been
    ''' copied and discarded.
    ''' </summary>
    Dim m_DriverInterfaceQueueLock As New Object
    Dim m_TagConfigQueueLock As New Object
    Dim m_WriteValuesQueueLock As New Object


    Dim m_MainListOfChannels As New Dictionary(Of String, Object)

    Dim m_CheckStuckCount As Integer = 0


    Sub New()

    End Sub

    ''' <summary>
    ''' The array is queued as one item; element 0 is read later as the function name ("Remove" or
    ''' "Update") and element 1 as the channel name.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(DriverInterfaceInfo As Object())

        SyncLock m_DriverInterfaceQueueLock
            m_DriverInterfaceQueue.Enqueue(DriverInterfaceInfo)
        End SyncLock

    End Sub
    ''' <summary>
    ''' Returns Nothing rather than False when no channel with that name exists yet, so callers can
    ''' tell "unknown" from "not failing over".
    ''' </summary>
    Friend Function IsUsingFailover(DriverInterfaceName As String) As Boolean?

        SyncLock m_MainListOfChannels
            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                Dim DriverInterface As ClassAWSIoTGatewayChannel_45 = m_MainListOfChannels(DriverInterfaceName)
                Return DriverInterface.IsUsingFailoverParameters
            End If
        End SyncLock

        Return Nothing

    End Function

    Friend Sub SetForceFailover(DriverInterfaceName As String, Forced As Boolean, ForcePrimary As Boolean)

        SyncLock m_MainListOfChannels
            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                Dim DriverInterface As ClassAWSIoTGatewayChannel_45 = m_MainListOfChannels(DriverInterfaceName)
                DriverInterface.ForceFailover = Forced
                DriverInterface.ForcePrimary = ForcePrimary
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Checks in order: unknown channel gives "connecting", a comm error gives "error" even if
    ''' connected, a connected client gives "connected", otherwise "connecting"; any exception gives
    ''' "na".
    ''' </summary>
    Friend Function GetUIStatus(DriverInterfaceName As String) As String

        Try

            Dim DriverInterface As ClassAWSIoTGatewayChannel_45 = Nothing

            SyncLock m_MainListOfChannels
                If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                    DriverInterface = m_MainListOfChannels(DriverInterfaceName)
                End If
            End SyncLock


            If DriverInterface Is Nothing Then
                Return "connecting"
            End If

            If DriverInterface.HasCommError Then
                Return "error"
            End If

            If DriverInterface.ClientConnected Then
                Return "connected"
            End If

            Return "connecting"

        Catch

            Return "na"

        End Try

    End Function

    Friend Sub TagConfigChange(DriverInterfaceName As String, TagConfigs As Object())

        SyncLock m_TagConfigQueueLock
            ' Name and configs are wrapped together so the timer can find or create the channel
            ' before applying them.
            m_TagConfigQueue.Enqueue(New ClassDriverInterfaceAutomatedSolutionsTagConfig_45(DriverInterfaceName, TagConfigs))
        End SyncLock

    End Sub


    ''' <summary>
    ''' Each element of the outer array is queued as a separate write; element 1 of each inner array
    ''' must be the channel name.
    ''' </summary>
    Friend Sub WriteValues(FullWriteValuesArray As Object())

        SyncLock m_WriteValuesQueueLock
            For Each WriteArray As Object() In FullWriteValuesArray
                m_WriteValuesQueue.Enqueue(WriteArray)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Reads are appended per channel name and kept until the next timer pass clears the whole
    ''' dictionary, which is also the lock object for it.
    ''' </summary>
    Private m_DeviceReadsForChannels As New Dictionary(Of String, Object)
    Friend Sub UpdateDeviceReads(DriverInterfaceName As String, localArrayOfItems() As ClassDriverInterfaceTagAndDelegate_45)

        SyncLock m_DeviceReadsForChannels

            Dim ValueArray As List(Of Object)

            If m_DeviceReadsForChannels.ContainsKey(DriverInterfaceName) Then
                ValueArray = m_DeviceReadsForChannels(DriverInterfaceName)
            Else
                ValueArray = New List(Of Object)
                m_DeviceReadsForChannels.Add(DriverInterfaceName, ValueArray)
            End If

            ValueArray.AddRange(localArrayOfItems)

        End SyncLock

    End Sub

    Private Sub TimerRoutine(state As Object)

        SyncLock m_TimerRoutineLock
            If m_InTimerRoutine Then Exit Sub
            m_InTimerRoutine = True
        End SyncLock

        ' Records how far the pass got, so the error log shows the step at which an exception was
        ' thrown.
        Dim step_timer As Integer = 0

        Try

            '----------------------- Process New DriverInterface Configuration -----------------------

            Dim Work() As Object = {}

            step_timer = 1

            '   Checking for new  pushes or configurations that need to be made
            SyncLock m_DriverInterfaceQueueLock
                step_timer = 2
                If m_DriverInterfaceQueue.Count > 0 Then
                    ' Sized from Count under the lock; for example three queued items give an
                    ' upper bound of 2 and a three-slot array for CopyTo.
                    ReDim Work(m_DriverInterfaceQueue.Count - 1)
                    step_timer = 3
                    m_DriverInterfaceQueue.CopyTo(Work, 0)
                    step_timer = 4
                    ' Swapping in a fresh queue empties it in one step, so each item is processed
                    ' in exactly one pass.
                    m_DriverInterfaceQueue = New Concurrent.ConcurrentQueue(Of Object)
                End If
            End SyncLock

            step_timer = 5
            If Work.GetLength(0) > 0 Then
                step_timer = 6
                For Each WorkArray() As Object In Work

                    Dim [Function] As String = WorkArray(0)
                    Dim DriverInterfaceName As String = WorkArray(1)

                    step_timer = 7
                    ' Only "Remove" and "Update" are acted on; any other function name is skipped.
                    ' "Remove" shuts the channel down but leaves its entry in the dictionary.
                    If [Function] = "Remove" Then
                        step_timer = 8
                        SyncLock m_MainListOfChannels
                            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                                Dim DriverInterface As ClassAWSIoTGatewayChannel_45 = m_MainListOfChannels(DriverInterfaceName)
                                DriverInterface.Shutdown()
                            End If

                        End SyncLock


                    ElseIf [Function] = "Update" Then
                        Dim DriverInterface As ClassAWSIoTGatewayChannel_45 = Nothing
                        step_timer = 9
                        SyncLock m_MainListOfChannels
                            Dim DoAdd As Boolean = False
                            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                                DriverInterface = m_MainListOfChannels(DriverInterfaceName)
                            Else
                                DoAdd = True
                            End If
                            If DoAdd Then
                                DriverInterface = New ClassAWSIoTGatewayChannel_45(DriverInterfaceName)
                                m_MainListOfChannels.Add(DriverInterfaceName, DriverInterface)
                            End If
                            ' Runs inside the dictionary lock, so the new or existing channel gets
                            ' its configuration before any other thread can look it up.
                            DriverInterface.UpdateDriverInterfaceInfo(WorkArray)
                        End SyncLock

                    End If

                Next
            End If

            '----------------------- Process New DriverInterface Configuration -----------------------

            '----------------------- Processing New Tag Configurations -----------------------

            Dim WorkConfigs() As ClassDriverInterfaceAutomatedSolutionsTagConfig_45 = {}

            step_timer = 10
            SyncLock m_TagConfigQueueLock
                step_timer = 11
                If m_TagConfigQueue.Count > 0 Then
                    ReDim WorkConfigs(m_TagConfigQueue.Count - 1)
                    ' The queue holds Object, so every queued item must be a
                    ' ClassDriverInterfaceAutomatedSolutionsTagConfig_45 to fit this typed array.
                    m_TagConfigQueue.CopyTo(WorkConfigs, 0)
                    m_TagConfigQueue = New Concurrent.ConcurrentQueue(Of Object)
                End If
            End SyncLock

            step_timer = 12
            If WorkConfigs.GetLength(0) > 0 Then

                step_timer = 13

                step_timer = 14
                For Each ConfigChange As ClassDriverInterfaceAutomatedSolutionsTagConfig_45 In WorkConfigs

                    step_timer = 15
                    Dim DriverInterface As ClassAWSIoTGatewayChannel_45 = Nothing
                    Dim DoAdd As Boolean = False

                    SyncLock m_MainListOfChannels
                    If m_MainListOfChannels.ContainsKey(ConfigChange.DriverInterfaceName) Then
                        step_timer = 16
                        DriverInterface = m_MainListOfChannels(ConfigChange.DriverInterfaceName)

                    Else

                        DoAdd = True


                    End If

                    If DoAdd Then
                        step_timer = 17
                        DriverInterface = New ClassAWSIoTGatewayChannel_45(ConfigChange.DriverInterfaceName)
                        step_timer = 18
                        m_MainListOfChannels.Add(ConfigChange.DriverInterfaceName, DriverInterface)
                    End If
                    End SyncLock

                    step_timer = 19
                    Dim TagConfigs() As Object = ConfigChange.m_TagConfigAll

                    step_timer = 20
                    step_timer = 21
                    ' Called outside the dictionary lock, so a slow tag change does not block
                    ' status queries from other threads.
                    DriverInterface.TagConfigChange(TagConfigs)

                Next
            End If

            '----------------------- Processing New Tag Configurations -----------------------


            '----------------------- Write Routines -----------------------

            step_timer = 22
            Dim Writes() As Object = {}
            SyncLock m_WriteValuesQueueLock

                If m_WriteValuesQueue.Count > 0 Then
                    step_timer = 23
                    ReDim Writes(m_WriteValuesQueue.Count - 1)
                    m_WriteValuesQueue.CopyTo(Writes, 0)
                    m_WriteValuesQueue = New Concurrent.ConcurrentQueue(Of Object)
                End If

            End SyncLock

            step_timer = 24
            If Writes.GetLength(0) > 0 Then
                step_timer = 25
                Dim DriverInterfaceName As String
                For Each WriteArray() As Object In Writes

                    step_timer = 26
                    DriverInterfaceName = WriteArray(1)
                    ' Writes for a channel name not yet in the dictionary are dropped, not
                    ' requeued.
                    If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                        Dim Driver As ClassAWSIoTGatewayChannel_45 = m_MainListOfChannels(DriverInterfaceName)
                        Driver.WriteValue(WriteArray)
                    End If

                Next
            End If

            '----------------------- Write Routines -----------------------

            step_timer = 27
            SyncLock m_DeviceReadsForChannels

                ' Accumulated reads are discarded each pass once any exist.
                If m_DeviceReadsForChannels.Count > 0 Then

                    step_timer = 28

                    step_timer = 33
                    m_DeviceReadsForChannels.Clear()
                End If

            End SyncLock

            ' The counter rises once per tick from 0; at 31 the next tick exceeds 30, resets it
            ' and runs CheckIfStuck, so the check happens every 32 ticks, about 960 ms at the 30
            ' ms period.
            If m_CheckStuckCount > 30 Then
                m_CheckStuckCount = 0
                For Each DriverInterface As ClassAWSIoTGatewayChannel_45 In m_MainListOfChannels.Values
                    DriverInterface.CheckIfStuck()
                Next
            Else
                m_CheckStuckCount += 1
            End If

            ' A clean pass after a logged failure records recovery and re-arms error logging.
            If m_SystemErrorDriverInterfaceConfig01 Then
                m_SystemErrorDriverInterfaceConfig01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", "AWSIoTGateway_45 Master", "DriverInterface - 001", 1, "MainDriver: TimerRoutine: OK", False, False, "")
            End If

        Catch Exce As Exception

            ' Only the first failure in a run is logged, so a fault that repeats every 30 ms does
            ' not flood the log.
            If Not m_SystemErrorDriverInterfaceConfig01 Then

                m_SystemErrorDriverInterfaceConfig01 = True

                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", "AWSIoTGateway_45 Master", "DriverInterface - 001", 1, "MainDriver: TimerRoutine: Step: " & step_timer.ToString & " Exception: " & Exce.Message, False, False, "", New Diagnostics.StackFrame(0, True))
            End If
        End Try

        ' Reached after both success and a caught exception, so the next tick can run again.
        m_InTimerRoutine = False

    End Sub

End Class
