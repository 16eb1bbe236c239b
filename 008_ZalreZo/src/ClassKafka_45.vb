' Callers put work on three concurrent queues: driver interface updates, tag configuration changes
' and write values. A 30 ms thread-pool timer drains them in a fixed order on each pass: interface
' updates first, then tag configs, then writes, then the collected device reads are cleared. After
' that, at most once per second, orphaned handles are swept on every channel. Channels live in a
' dictionary keyed by driver interface name. They are created on demand and shut down when an
' interface is removed or changed. A channel whose close is still pending after removal is kept on
' a side list and swept until its close finishes. A reentrancy flag stops timer ticks from
' overlapping. An error flag logs the first failure of a run and a single recovery message.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Text.Json

''' <summary>
''' Plain holder for one topic value, with its timestamp and quality flag; the constructor copies
''' the four arguments into the fields.
''' </summary>
Public Class ClassKafkaValue_45
    Friend Topic As String
    Friend Value As Object
    Friend Timestamp As Date
    Friend Quality As Boolean

    Public Sub New(NewTopic As String, NewValue As Object, NewTimestamp As Date, NewQuality As Boolean)
        Topic = NewTopic
        Value = NewValue
        Timestamp = NewTimestamp
        Quality = NewQuality
    End Sub
End Class

Public Class ClassKafka_45

    'Main objects for managing tasks for this protocol and each handled on a timer routine
    Private m_SystemErrorDriverInterfaceConfig01 As Boolean = False
    ''' <summary>
    ''' The timer starts as soon as the object is constructed, first firing after 30 ms and then
    ''' every 30 ms. Thread-pool ticks can overlap, which is why TimerRoutine guards entry.
    ''' </summary>
    Private localTimer As Threading.Timer = New Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Set under m_TimerRoutineLock when a pass starts and cleared at the end of that pass; while
    ''' it is True, other ticks return without doing anything.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    Private ReadOnly m_TimerRoutineLock As New Object
    ''' <summary>
    ''' Each queue has its own lock because the timer replaces the queue object after copying it.
    ''' Enqueueing under the same lock keeps an item from landing in a queue that has already been
    ''' copied and is about to be dropped.
    ''' </summary>
    Private ReadOnly m_DriverInterfaceQueueLock As New Object
    Private ReadOnly m_TagConfigQueueLock As New Object
    Private ReadOnly m_WriteValuesQueueLock As New Object
    Private m_DriverInterfaceQueue As Concurrent.ConcurrentQueue(Of Object) = New Concurrent.ConcurrentQueue(Of Object)

    Private m_TagConfigQueue As Concurrent.ConcurrentQueue(Of Object) = New Concurrent.ConcurrentQueue(Of Object)
    Private m_WriteValuesQueue As Concurrent.ConcurrentQueue(Of Object) = New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Maps a driver interface name to a ClassKafkaChannel_45 stored as Object; the dictionary
    ''' instance itself is the lock object for every access under SyncLock.
    ''' </summary>
    Private m_MainListOfChannels As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Channels already taken out of m_MainListOfChannels whose close has not finished; the list is
    ''' its own lock and is pruned after each sweep.
    ''' </summary>
    Private m_ChannelsAwaitingClose As New List(Of ClassKafkaChannel_45)
    ''' <summary>
    ''' MinValue makes the first timer pass run the orphan sweep immediately.
    ''' </summary>
    Private m_LastOrphanSweepUtc As DateTime = DateTime.MinValue
    Private Const OrphanSweepIntervalMs As Integer = 1000
    Private m_DeviceReadsForChannels As New Generic.Dictionary(Of String, Object)

    ''' <summary>
    ''' Element 0 of the array is the command ("Remove" or "Update"), element 1 is the interface
    ''' name and, for "Update", element 2 is an Int32 code; TimerRoutine reads this layout.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(DriverInterfaceInfo As Object())
        SyncLock (m_DriverInterfaceQueueLock)
            m_DriverInterfaceQueue.Enqueue(DriverInterfaceInfo)
        End SyncLock
    End Sub

    Friend Sub TagConfigChange(DriverInterfaceName As String, TagConfigs As Object())
        SyncLock (m_TagConfigQueueLock)
            m_TagConfigQueue.Enqueue(New ClassDriverInterfaceAutomatedSolutionsTagConfig_45(DriverInterfaceName, TagConfigs))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The array is only queued here, and the split by interface name happens in TimerRoutine. The
    ''' array holds groups of four elements, with the interface name at offset 1 of each group.
    ''' </summary>
    Friend Sub WriteValues(FullWriteValuesArray() As Object)
        'This code will get just one full array of tags to write 
        'from the master.  This array will be separated by the DriverInterfaceName
        'Then the array will be added to the queue based on the DriverInterfaceName
        'so that all values for a device will be written together.

        SyncLock (m_WriteValuesQueueLock)
            m_WriteValuesQueue.Enqueue(FullWriteValuesArray)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than False when no channel has this name, so a caller can tell an
    ''' unknown interface from one not using failover.
    ''' </summary>
    Friend Function IsUsingFailover(DriverInterfaceName As String) As Boolean?
        SyncLock (m_MainListOfChannels)
            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                Return DirectCast(m_MainListOfChannels.Item(DriverInterfaceName), ClassKafkaChannel_45).IsUsingFailoverParameters
            End If
        End SyncLock
        Return Nothing
    End Function

    Friend Sub SetForceFailover(DriverInterfaceName As String, Forced As Boolean, ForcePrimary As Boolean)
        SyncLock (m_MainListOfChannels)
            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                Dim localChannel = DirectCast(m_MainListOfChannels.Item(DriverInterfaceName), ClassKafkaChannel_45)
                localChannel.ForceFailover = Forced
                localChannel.ForcePrimary = ForcePrimary
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The channel fills Connected and Buffering; when the name is unknown the result is False and
    ''' both ByRef arguments keep the values the caller passed in.
    ''' </summary>
    Friend Function GetCommStatus(DriverInterfaceName As String, ByRef Connected As Boolean, ByRef Buffering As Boolean) As Boolean
        SyncLock (m_MainListOfChannels)
            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                Return DirectCast(m_MainListOfChannels.Item(DriverInterfaceName), ClassKafkaChannel_45).GetCommStatus(Connected, Buffering)
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Returns "connected", "connecting", "error", or "na" for a Kafka driver instance.
    ''' Uses HasCommError to decide on "error".
    ''' </summary>
    Friend Function GetUIStatus(DriverInterfaceName As String) As String
        Try
            Dim localChannel As ClassKafkaChannel_45 = Nothing
            SyncLock (m_MainListOfChannels)
                If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                    localChannel = DirectCast(m_MainListOfChannels.Item(DriverInterfaceName), ClassKafkaChannel_45)
                End If
            End SyncLock

            ' An interface with no channel yet reports "connecting", not "na"; "na" is returned
            ' only when an exception is thrown.
            If localChannel Is Nothing Then Return "connecting"

            ' The error check comes before the connected check, so a channel that is connected but
            ' has a comm error reports "error".
            If localChannel.HasCommError Then Return "error"
            If localChannel.ClientConnected Then Return "connected"

            Return "connecting"
        Catch
            Return "na"
        End Try
    End Function

    ''' <summary>
    ''' Items are appended to a per-name list created on first use; the timer clears all lists on
    ''' its next pass, so they accumulate for at most one pass.
    ''' </summary>
    Friend Sub UpdateDeviceReads(DriverInterfaceName As String, localArrayOfItems() As ClassDriverInterfaceTagAndDelegate_45)
        SyncLock (m_DeviceReadsForChannels)
            Dim localQueueList As List(Of Object)
            If m_DeviceReadsForChannels.ContainsKey(DriverInterfaceName) = True Then
                localQueueList = CType(m_DeviceReadsForChannels.Item(DriverInterfaceName), List(Of Object))
            Else
                localQueueList = New List(Of Object)
                m_DeviceReadsForChannels.Add(DriverInterfaceName, localQueueList)
            End If
            localQueueList.AddRange(localArrayOfItems)
        End SyncLock
    End Sub

    Private Sub TimerRoutine(State As Object)
        ' The check and the set are made under one lock, so two ticks cannot both enter.
        Dim localEnter As Boolean = False
        SyncLock m_TimerRoutineLock
            If m_InTimerRoutine = False Then
                m_InTimerRoutine = True
                localEnter = True
            End If
        End SyncLock
        If localEnter Then
            ' Records the last step reached so the exception log can say where the pass failed.
            Dim stepNumber As Integer = 0
            Try
                'Step 1: Process any driver interface updates
                Dim localDriverInterfaceArray(-1) As Object
                stepNumber = 1
                SyncLock (m_DriverInterfaceQueueLock)
                    stepNumber = 2
                    ' Count, CopyTo and the queue replacement all happen under the lock that
                    ' enqueuers take, so the count cannot change between sizing the array and
                    ' copying into it. For example, three queued items give an array of length 3.
                    If m_DriverInterfaceQueue.Count > 0 Then
                        ReDim localDriverInterfaceArray((m_DriverInterfaceQueue.Count - 1))
                        stepNumber = 3
                        m_DriverInterfaceQueue.CopyTo(localDriverInterfaceArray, 0)
                        stepNumber = 4
                        m_DriverInterfaceQueue = New Concurrent.ConcurrentQueue(Of Object)
                    End If
                End SyncLock
                stepNumber = 5
                If localDriverInterfaceArray.GetLength(0) > 0 Then
                    stepNumber = 6
                    ' Each queued item must be an Object() array; any other type throws here and
                    ' ends the whole pass, which is then logged in the Catch below.
                    For Each localSubArray As Object() In localDriverInterfaceArray
                        Dim Command As String = CType(localSubArray(0), String)
                        Dim DiName As String = CType(localSubArray(1), String)
                        stepNumber = 7
                        ' On "Remove" the channel is shut down but left in the dictionary, and it
                        ' is not put on the awaiting-close list.
                        If (Command = "Remove") Then
                            stepNumber = 8
                            Dim localChannel As ClassKafkaChannel_45 = Nothing
                            SyncLock (m_MainListOfChannels)
                                If m_MainListOfChannels.ContainsKey(DiName) = True Then
                                    localChannel = CType(m_MainListOfChannels.Item(DiName), ClassKafkaChannel_45)
                                End If
                            End SyncLock
                            If localChannel IsNot Nothing Then
                                localChannel.Shutdown()
                            End If
                        ElseIf (Command = "Update") Then
                            stepNumber = 9
                            ' Code 16 either reuses the existing channel or creates and registers
                            ' a new one, both under the dictionary lock, then hands it the full
                            ' update array.
                            If (CType(localSubArray(2), Int32) = 16) Then
                                'This one is the tag service
                                SyncLock (m_MainListOfChannels)
                                    Dim localChannel As ClassKafkaChannel_45
                                    If m_MainListOfChannels.ContainsKey(DiName) = True Then
                                        'Channel already exists
                                        localChannel = CType(m_MainListOfChannels.Item(DiName), ClassKafkaChannel_45)
                                    Else
                                        'Create a new channel
                                        localChannel = New ClassKafkaChannel_45(DiName)
                                        m_MainListOfChannels.Add(DiName, localChannel)
                                    End If
                                    localChannel.UpdateDriverInterfaceInfo(localSubArray)
                                End SyncLock
                            Else
                                'There was some change to the record that is not the tag_service
                                'at this time just remove and flag for rebooting
                                'This will only work for protocol drivers that allow multiple
                                'instences of on device type
                                Dim oldChannel As ClassKafkaChannel_45 = Nothing
                                ' For any other code the channel is taken out of the dictionary
                                ' under the lock and shut down outside it. Nothing is recreated
                                ' here; a later tag-service update or tag change creates a fresh
                                ' channel under the same name.
                                SyncLock (m_MainListOfChannels)
                                    If m_MainListOfChannels.ContainsKey(DiName) = True Then
                                        oldChannel = CType(m_MainListOfChannels.Item(DiName), ClassKafkaChannel_45)
                                        m_MainListOfChannels.Remove(DiName)
                                    End If
                                End SyncLock
                                If oldChannel IsNot Nothing Then
                                    oldChannel.Shutdown()
                                    ' A channel that still has a pending close after Shutdown is
                                    ' kept here so the periodic sweep keeps visiting it.
                                    If oldChannel.HasPendingClose Then
                                        SyncLock (m_ChannelsAwaitingClose)
                                            m_ChannelsAwaitingClose.Add(oldChannel)
                                        End SyncLock
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                'Step 2: Process tag changes
                Dim localTagConfigArray(-1) As ClassDriverInterfaceAutomatedSolutionsTagConfig_45
                stepNumber = 10
                ' Same snapshot-and-replace pattern as step 1, under the tag config lock.
                SyncLock (m_TagConfigQueueLock)
                    stepNumber = 11
                    If m_TagConfigQueue.Count > 0 Then
                        ReDim localTagConfigArray((m_TagConfigQueue.Count - 1))
                        m_TagConfigQueue.CopyTo(localTagConfigArray, 0)
                        m_TagConfigQueue = New Concurrent.ConcurrentQueue(Of Object)
                    End If
                End SyncLock
                stepNumber = 12
                If localTagConfigArray.GetLength(0) > 0 Then
                    stepNumber = 13
                    stepNumber = 14
                    ' A tag change for an unknown name creates and registers its channel, so tag
                    ' configs can arrive before the interface update.
                    For Each localTagConfigInfo In localTagConfigArray
                        stepNumber = 15
                        Dim localChannel As ClassKafkaChannel_45
                        SyncLock (m_MainListOfChannels)
                        If (m_MainListOfChannels.ContainsKey(localTagConfigInfo.DriverInterfaceName) = True) Then
                            'Channel already exists
                            stepNumber = 16
                            localChannel = CType(m_MainListOfChannels.Item(localTagConfigInfo.DriverInterfaceName), ClassKafkaChannel_45)
                        Else
                            stepNumber = 17
                            localChannel = New ClassKafkaChannel_45(localTagConfigInfo.DriverInterfaceName)
                            stepNumber = 18
                            m_MainListOfChannels.Add(localTagConfigInfo.DriverInterfaceName, localChannel)
                        End If
                        End SyncLock
                        stepNumber = 19
                        Dim localTagConfigs() = localTagConfigInfo.m_TagConfigAll
                        stepNumber = 20
                        stepNumber = 21
                        localChannel.TagConfigChange(localTagConfigs)
                    Next
                End If
                stepNumber = 22

                'Step 3: Process tag write value
                Dim localArrayOfWriteValues(-1) As Object
                SyncLock m_WriteValuesQueueLock
                    If m_WriteValuesQueue.Count > 0 Then
                        stepNumber = 23
                        ReDim localArrayOfWriteValues((m_WriteValuesQueue.Count - 1))
                        m_WriteValuesQueue.CopyTo(localArrayOfWriteValues, 0)
                        m_WriteValuesQueue = New Concurrent.ConcurrentQueue(Of Object)
                    End If
                End SyncLock

                stepNumber = 24
                If localArrayOfWriteValues.GetLength(0) > 0 Then
                    stepNumber = 25
                    'Seperate the array in sub arrays for each DriverInterfaceName
                    Dim localArrayOfChannels As New Generic.Dictionary(Of String, Object)
                    'Step 1: Separate out the values by the DriverInterfaceName into subarrays
                    For Each localArrayX As Object() In localArrayOfWriteValues
                        ' Walks the array in groups of four. For example, an 8-element array gives
                        ' x = 0 and 1, which reads indices 0-3 and then 4-7, with the name at
                        ' indices 1 and 5.
                        For x = 0 To (CType(localArrayX.GetLength(0) / 4, Int32) - 1)
                            Dim DriverInterfaceName As String = CType(localArrayX(x * 4 + 1), String)
                            Dim localQueueList As List(Of Object)
                            If localArrayOfChannels.ContainsKey(DriverInterfaceName) = True Then
                                localQueueList = CType(localArrayOfChannels.Item(DriverInterfaceName), List(Of Object))
                            Else
                                localQueueList = New List(Of Object)
                                localArrayOfChannels.Add(DriverInterfaceName, localQueueList)
                            End If
                            ' Six slots are allocated and the four values of the group are copied
                            ' into slots 0-3; slots 4 and 5 stay Nothing.
                            Dim QueueItem(5) As Object
                            QueueItem(0) = localArrayX(x * 4)
                            QueueItem(1) = localArrayX(x * 4 + 1)
                            QueueItem(2) = localArrayX(x * 4 + 2)
                            QueueItem(3) = localArrayX(x * 4 + 3)
                            localQueueList.Add(QueueItem)
                        Next
                    Next
                    'Step 2: Send the array to the Channel object
                    For Each localEntry As KeyValuePair(Of String, Object) In localArrayOfChannels
                        Dim DriverInterfaceName As String = localEntry.Key
                        Dim localQueueList As List(Of Object) = CType(localEntry.Value, List(Of Object))
                        Dim localQueueArray() As Object = localQueueList.ToArray
                        ' Writes for a name that has no channel are dropped without notice.
                        If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                            'Write values to the channel
                            Dim localChannel As ClassKafkaChannel_45 = CType(m_MainListOfChannels(DriverInterfaceName), ClassKafkaChannel_45)
                            localChannel.WriteValue(localQueueArray)
                        End If
                    Next
                End If

                'Step 4: Discard the device reads collected since the last pass
                stepNumber = 27
                ' Entries collected by UpdateDeviceReads are discarded here without being read.
                SyncLock (m_DeviceReadsForChannels)
                    If m_DeviceReadsForChannels.Count > 0 Then
                        stepNumber = 28
                        stepNumber = 33
                        m_DeviceReadsForChannels.Clear()
                    End If
                End SyncLock

                ' Periodic orphan sweep on each channel. This covers the channels still in
                ' m_MainListOfChannels and the channels that were removed from the dictionary
                ' but still have a pending close (kept on m_ChannelsAwaitingClose and
                ' re-swept every cycle until their close completes).
                stepNumber = 34
                ' The timestamp is updated before sweeping, so a sweep that throws still waits a
                ' full second before it runs again.
                If DateTime.UtcNow.Subtract(m_LastOrphanSweepUtc).TotalMilliseconds >= OrphanSweepIntervalMs Then
                    m_LastOrphanSweepUtc = DateTime.UtcNow
                    ' Targets are copied out under each lock and swept after both locks are
                    ' released, so SweepOrphanedHandles never runs while either lock is held.
                    Dim sweepTargets As New List(Of ClassKafkaChannel_45)()
                    SyncLock (m_MainListOfChannels)
                        For Each kv In m_MainListOfChannels.Values
                            sweepTargets.Add(DirectCast(kv, ClassKafkaChannel_45))
                        Next
                    End SyncLock
                    SyncLock (m_ChannelsAwaitingClose)
                        sweepTargets.AddRange(m_ChannelsAwaitingClose)
                    End SyncLock
                    For Each localChannel In sweepTargets
                        localChannel.SweepOrphanedHandles()
                    Next
                    SyncLock (m_ChannelsAwaitingClose)
                        ' Channels whose close has completed are dropped; the rest stay on the
                        ' list for the next sweep.
                        m_ChannelsAwaitingClose.RemoveAll(Function(localChannel) Not localChannel.HasPendingClose)
                    End SyncLock
                End If

                ' After a failed pass, the first pass that completes logs a single "OK" message
                ' and resets the flag.
                If m_SystemErrorDriverInterfaceConfig01 = True Then
                    m_SystemErrorDriverInterfaceConfig01 = False
                    'Send the system normal code here
                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", "Kafka_45 Master", "DriverInterface - 001", 1, "MainDriver: TimerRoutine: OK", False, False, "")
                End If
            Catch ex As Exception
                ' Only the first exception in a run of failures is logged, together with the step
                ' number, so a fault that repeats every 30 ms does not flood the log.
                If m_SystemErrorDriverInterfaceConfig01 = False Then
                    m_SystemErrorDriverInterfaceConfig01 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", "Kafka_45 Master", "DriverInterface - 001", 1, "MainDriver: TimerRoutine: Step: " & stepNumber.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                End If
            End Try
            ' Cleared after the Try, which also handles any caught exception, so the next tick can
            ' enter once this pass finishes.
            m_InTimerRoutine = False
        End If
    End Sub

End Class
