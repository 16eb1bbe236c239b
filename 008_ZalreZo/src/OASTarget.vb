' Other threads hand target writes to this class through a queue and a removal set, and a 100 ms
' timer callback applies them to a dictionary of targets keyed by source tag. The same callback
' then decides which targets are due and routes their values to one of four places: a batched
' local tag write, a client tag write, the shared MQTT queue, or per-interface Azure IoT lists.
' Outside runtime, each tick discards all targets and anything pending instead of writing. The
' second class keeps count and time-on totals and saves or restores them in a SerializationInfo.
' Its keys carry a per-tag suffix so several instances can share one info object.
Option Explicit On
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports ZalreZo.ClassParameterTarget

''' <summary>
''' Every member is Shared, so the whole process uses one queue, one removal set, one target
''' dictionary and one timer. The timer is created by its field initializer when the class's shared
''' fields are initialized.
''' </summary>
Friend Class OASTarget

    Friend Shared m_ProcessTargetOPCShouldBeRunning As Boolean 'this is set to false at system startup, set to true at system start - tells application is TimeOnAndCount Watch dog timer should be running 
    Friend Shared m_LastProcessTargetOPCCount As Integer 'Last recorded m_ProcessTargetOPCCount value used in watch dog timer
    ''' <summary>
    ''' The callback wraps this counter rather than letting it grow. It starts at 0, runs 1, 2 …
    ''' 1001, and on the next tick the value 1001 is above 1000, so it goes back to 1.
    ''' </summary>
    Friend Shared m_ProcessTargetOPCCount As Integer 'Incremented with each loop thru the ProcessTargetOPCMaster routine
    Friend Shared m_ThreadWatchProcessTargetOPC As Integer
    ''' <summary>
    ''' Each entry is an Object array in one of two shapes. If element 0 is True, element 1 is a
    ''' ClassTargetWriteValues holding full settings. If element 0 is False, elements 1 to 5 are
    ''' source tag, value, force-update, quality and time. The callback drains the queue by swapping
    ''' in a new instance, not by dequeuing.
    ''' </summary>
    Friend Shared m_TargetWriteValuesQueue As ConcurrentQueue(Of Object) = New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Holds one ClassTargetWrite per source tag, kept across ticks. A removal only sets Disable on
    ''' the entry, so the entry stays and can be re-enabled by a later update for the same tag.
    ''' </summary>
    Friend Shared colTargetWrites As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Acts as a set of source tags waiting to be disabled, with the tag stored as both key and
    ''' value. The callback copies its keys and clears it each tick.
    ''' </summary>
    Friend Shared m_RemoveTargetWriteHashtable As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' The two 100 arguments are the due time and period in milliseconds. The callback runs on a
    ''' pool thread, and a new tick can start while the previous one is still running;
    ''' m_InProcessTargetOPCMaster makes such a tick do nothing.
    ''' </summary>
    Private Shared ProcessTargetOPCTimer As Threading.Timer = New Threading.Timer(AddressOf ProcessTargetOPCMaster, Nothing, 100, 100) 'Timer that fires every 100 ticks to read Targets
    ''' <summary>
    ''' Set at the start of a tick and cleared on both exit paths, so overlapping timer callbacks
    ''' skip their work.
    ''' </summary>
    Private Shared m_InProcessTargetOPCMaster As Boolean = False

    ''' <summary>
    ''' Set when a tick throws. The next tick that completes logs an OK message once and clears it
    ''' again, so each failure produces a single recovery entry.
    ''' </summary>
    Private Shared m_SystemErrorDataRoute01 As Boolean

    ''' <summary>
    ''' Queues a full settings record for a source tag. At the next tick it either creates the
    ''' target or overwrites every setting of the existing one. The parameter order here differs
    ''' from the ClassTargetWrite constructor's, which is filled later by position.
    ''' </summary>
    Friend Shared Sub AddTargetWrite(SourceTag As String, OPCItem As String, OPCAccessPath As String, OPCUpdateRate As Integer, Value As Object, TargetWriteContinuously As Boolean,
                              TargetWriteContinuouslyFrequency As Double, localOPCQuality As Short,
                              localTargetDestinationType As ClassParameterTarget.TargetDestinationTypes, localTargetTag As String,
                              localTargetAzureIoTDriverInterface As String, localSourceTagQuality As Boolean,
                              localSourceTagDataType As String, ForceUpdate As Boolean, SourceTime As DateTime, MQTTDriverInterface As String,
                              MQTTTopic As String, MQTTQoS As Integer, MQTTIncludeTimeStamp As Boolean, MQTTIncludeQuality As Boolean)
        'Sets write to valve/tag based on connector out

        Dim ArrayWriteValues(1) As Object
        ' True marks element 1 as a full ClassTargetWriteValues record rather than the value-only
        ' layout.
        ArrayWriteValues(0) = True
        ArrayWriteValues(1) = New ClassTargetWriteValues(SourceTag, OPCItem, OPCAccessPath, OPCUpdateRate, Value, TargetWriteContinuously,
                                                         TargetWriteContinuouslyFrequency, localOPCQuality, localTargetDestinationType,
                                                         localTargetTag, localTargetAzureIoTDriverInterface, localSourceTagQuality,
                                                         localSourceTagDataType, ForceUpdate, SourceTime, MQTTDriverInterface, MQTTTopic, MQTTQoS,
                                                         MQTTIncludeTimeStamp, MQTTIncludeQuality)

        ' The callback swaps this field for a new queue while holding the same lock, so the
        ' enqueue also goes through the lock.
        SyncLock m_TargetWriteValuesQueue
            m_TargetWriteValuesQueue.Enqueue(ArrayWriteValues)
        End SyncLock

    End Sub
    ''' <summary>
    ''' Changes only value, quality, time and force-update for a target. It takes effect only if
    ''' that source tag already has a target when the tick runs; otherwise it is dropped. The queue
    ''' keeps arrival order, so a full AddTargetWrite queued earlier in the same tick is applied
    ''' first and this value then lands on the new target.
    ''' </summary>
    Friend Shared Sub AddTargetWriteValueOnly(SourceTag As String, Value As Object, ForceUpdate As Boolean, SourceQuality As Boolean, SourceTime As DateTime)
        'Updates values value to write on next loop thru Process Target OPC
        'Does not affect settings
        Dim ArrayWriteValues(5) As Object
        ' False selects the value-only layout. Indices 1 to 5 are read back by position in
        ' ProcessTargetOPCMaster, so the order here and there must stay the same.
        ArrayWriteValues(0) = False
        ArrayWriteValues(1) = SourceTag
        ArrayWriteValues(2) = Value
        ArrayWriteValues(3) = ForceUpdate
        ArrayWriteValues(4) = SourceQuality
        ArrayWriteValues(5) = SourceTime

        SyncLock m_TargetWriteValuesQueue
            m_TargetWriteValuesQueue.Enqueue(ArrayWriteValues)
        End SyncLock

    End Sub
    ''' <summary>
    ''' An empty tag is ignored, and a tag already pending is not added twice. Removals are applied
    ''' before queued writes in the same tick. So if a removal and an AddTargetWrite for one tag
    ''' arrive together, the target ends up enabled.
    ''' </summary>
    Friend Shared Sub RemoveTargetWrite(SourceTag As String)
        If SourceTag <> "" Then
            SyncLock m_RemoveTargetWriteHashtable
                If m_RemoveTargetWriteHashtable.ContainsKey(SourceTag) = False Then
                    m_RemoveTargetWriteHashtable.Add(SourceTag, SourceTag)
                End If
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Each tick runs in four steps. It disables removed tags, applies queued updates in arrival
    ''' order, decides which enabled targets are due, and sends the collected writes after the
    ''' dictionary lock is released. All due checks compare against the single time taken at the
    ''' start.
    ''' </summary>
    Private Shared Sub ProcessTargetOPCMaster(ByVal state As Object)
        'this should be the only piece of code that calls OPC Write routines

        Dim TargetWriteValue As ClassTargetWrite
        Dim ToWrite As Boolean

        ' A tick that finds a previous one still running returns at once without counting or
        ' writing.
        If m_InProcessTargetOPCMaster = False Then
            m_InProcessTargetOPCMaster = True
            ' This counts ticks that got past the guard, including ones that only clear state
            ' because runtime is off.
            OASProcess.ThreadCountProcessTargetOPCMaster = OASProcess.ThreadCountProcessTargetOPCMaster + 1

            'add one to count as long as it is <= 1000
            'if count >1000, than likly the thread has hung and should be restarted
            'hung thread will cause count to stop incrementing
            If m_ProcessTargetOPCCount > 1000 Then
                m_ProcessTargetOPCCount = 1
            Else
                m_ProcessTargetOPCCount = m_ProcessTargetOPCCount + 1
            End If

            Try
                ' When runtime is off, everything known or pending is discarded: targets, queued
                ' writes and queued removals. Nothing queued before runtime starts is applied
                ' later.
                If OASRuntime.m_InRuntime = False Then
                    SyncLock colTargetWrites
                        If colTargetWrites.Count > 0 Then
                            colTargetWrites.Clear()
                        End If
                    End SyncLock
                    SyncLock m_TargetWriteValuesQueue
                        If m_TargetWriteValuesQueue.Count > 0 Then
                            ' Replacing the queue discards every pending entry in one step.
                            m_TargetWriteValuesQueue = New ConcurrentQueue(Of Object)
                        End If
                    End SyncLock
                    SyncLock m_RemoveTargetWriteHashtable
                        If m_RemoveTargetWriteHashtable.Count > 0 Then
                            m_RemoveTargetWriteHashtable.Clear()
                        End If
                    End SyncLock
                    ' Exit Sub skips the reset at the end of the method, so the flag is cleared
                    ' here; otherwise every later tick would be skipped.
                    m_InProcessTargetOPCMaster = False
                    Exit Sub
                End If

                ' One time value is used for the whole tick, so all targets are measured against
                ' the same instant.
                Dim TimeNowUTC As DateTime = DateTime.UtcNow
                Dim localArray() As String = {}
                ' The lock is held only long enough to copy and clear the keys. Removals that
                ' arrive while the rest of the tick runs wait for the next tick.
                SyncLock m_RemoveTargetWriteHashtable
                    If m_RemoveTargetWriteHashtable.Count > 0 Then
                        ReDim localArray(m_RemoveTargetWriteHashtable.Count - 1)
                        m_RemoveTargetWriteHashtable.Keys.CopyTo(localArray, 0)
                        m_RemoveTargetWriteHashtable.Clear()
                    End If
                End SyncLock
                ' Tags with no entry in colTargetWrites are ignored.
                If localArray.GetLength(0) > 0 Then
                    'loop colTargetWrites, delete all targets

                    SyncLock colTargetWrites
                        Dim stringLoop As String
                        For Each stringLoop In localArray
                            If colTargetWrites.ContainsKey(stringLoop) = True Then
                                TargetWriteValue = colTargetWrites.Item(stringLoop)
                                ' The entry is kept with its settings. A later full or value-only
                                ' update for the same tag sets Disable back to False.
                                TargetWriteValue.Disable = True
                            End If
                        Next
                    End SyncLock
                End If

                Dim ArrayWriteValues() As Object = {}
                SyncLock m_TargetWriteValuesQueue
                    If m_TargetWriteValuesQueue.Count > 0 Then
                        ' CopyTo keeps queue order, so updates for one tag are applied oldest
                        ' first and the last one queued wins.
                        ReDim ArrayWriteValues(m_TargetWriteValuesQueue.Count - 1)
                        m_TargetWriteValuesQueue.CopyTo(ArrayWriteValues, 0)
                        m_TargetWriteValuesQueue = New ConcurrentQueue(Of Object)
                    End If
                End SyncLock
                If ArrayWriteValues.GetLength(0) > 0 Then
                    SyncLock colTargetWrites
                        ' Both record shapes are Object arrays, so each element can be cast to
                        ' Object() here before element 0 is checked.
                        For Each ArrayWriteValuesLoop As Object() In ArrayWriteValues
                            If CType(ArrayWriteValuesLoop(0), Boolean) = True Then
                                Dim localTargetWriteValues As ClassTargetWriteValues = ArrayWriteValuesLoop(1)
                                ' For an existing target, every setting from the record replaces
                                ' the stored one.
                                If colTargetWrites.ContainsKey(localTargetWriteValues.SourceTag) Then
                                    TargetWriteValue = colTargetWrites.Item(localTargetWriteValues.SourceTag)
                                    TargetWriteValue.TargetOPCItem = localTargetWriteValues.OPCItem
                                    TargetWriteValue.TargetOPCAccessPath = localTargetWriteValues.OPCAccessPath
                                    TargetWriteValue.TargetOPCUpdateRate = localTargetWriteValues.OPCUpdateRate
                                    TargetWriteValue.WriteValue = localTargetWriteValues.Value
                                    TargetWriteValue.TargetWriteContinuously = localTargetWriteValues.TargetWriteContinuously
                                    TargetWriteValue.TargetWriteContinuouslyFrequency = localTargetWriteValues.TargetWriteContinuouslyFrequency
                                    If localTargetWriteValues.TargetWriteContinuously = False Then
                                        'if this target is written continuously, the LastWriteAttemptTimeInTicks is set to zero on ever loop thru processing
                                        'so LastWriteAttemptTimeInTicks is not set to zero here
                                        If localTargetWriteValues.ForceUpdate = True Then
                                            ' Setting the time to zero makes the elapsed ticks
                                            ' equal to the current tick count. That exceeds any
                                            ' interval, so the target is due in this same tick's
                                            ' scheduling pass.
                                            TargetWriteValue.LastWriteAttemptTimeInTicks = 0
                                        End If
                                    End If

                                    ' Whether the target is a local tag is worked out again only
                                    ' when the destination type or target tag changes; otherwise
                                    ' the stored value is kept.
                                    Dim ResetTargetIsLocalTag As Boolean = False

                                    If TargetWriteValue.TargetDestinationType <> localTargetWriteValues.localTargetDestinationType Then
                                        ResetTargetIsLocalTag = True
                                    End If
                                    If TargetWriteValue.TargetTag <> localTargetWriteValues.localTargetTag Then
                                        ResetTargetIsLocalTag = True
                                    End If

                                    TargetWriteValue.TargetDestinationType = localTargetWriteValues.localTargetDestinationType
                                    TargetWriteValue.OPCQuality = localTargetWriteValues.localOPCQuality
                                    TargetWriteValue.TargetTag = localTargetWriteValues.localTargetTag
                                    TargetWriteValue.TargetAzureIoTDriverInterface = localTargetWriteValues.localTargetAzureIoTDriverInterface
                                    'code to add MQTT Parameters to Target Values
                                    TargetWriteValue.TargetMQTTDriverInterface = localTargetWriteValues.MQTTDriverInterface
                                    TargetWriteValue.TargetMQTTTopic = localTargetWriteValues.MQTTTopic
                                    TargetWriteValue.TargetMQTTQoS = localTargetWriteValues.MQTTQoS
                                    TargetWriteValue.TargetMQTTIncludeTimeStamp = localTargetWriteValues.MQTTIncludeTimeStamp
                                    TargetWriteValue.TargetMQTTIncludeQuality = localTargetWriteValues.MQTTIncludeQuality
                                    TargetWriteValue.SourceTagQuality = localTargetWriteValues.localSourceTagQuality
                                    TargetWriteValue.SourceTagDataType = localTargetWriteValues.localSourceTagDataType
                                    TargetWriteValue.SourceTimeStamp = localTargetWriteValues.SourceTime

                                    Dim targetIsLocalTag As Boolean = False

                                    ' A destination counts as local only if it is a Tag
                                    ' destination, the path does not start with "\\", and the path
                                    ' does not contain "RemoteSCADAHosting.". For example,
                                    ' "Area.Pump.Value" is local, while "\\Host\Area.Pump.Value"
                                    ' is not. Local targets are written with the batched tag call;
                                    ' all others go to the client tags.
                                    If ResetTargetIsLocalTag = True Then

                                        If localTargetWriteValues.localTargetDestinationType = TargetDestinationTypes.Tag Then
                                            If localTargetWriteValues.localTargetTag.StartsWith("\\", StringComparison.Ordinal) = False Then
                                                If localTargetWriteValues.localTargetTag.Contains("RemoteSCADAHosting.") = False Then
                                                    'target tag must be in same project if not hosting / pull relationship
                                                    targetIsLocalTag = True
                                                End If
                                            End If
                                        End If

                                        ' For a type or tag change away from Tag, this resets the
                                        ' flag to False, so the target is no longer treated as
                                        ' local.
                                        TargetWriteValue.TargetIsLocalTag = targetIsLocalTag

                                    End If

                                    'does this next line cause init to stop
                                    TargetWriteValue.HasNewValue = True
                                    ' HasNewValue lets a non-continuous local tag be written on
                                    ' its next due tick. Clearing Disable undoes any earlier
                                    ' removal.
                                    TargetWriteValue.Disable = False
                                Else
                                    ' Arguments are positional and must match the ClassTargetWrite
                                    ' constructor. There the source tag comes eleventh, the MQTT
                                    ' settings follow the data type, and the source time comes
                                    ' last.
                                    colTargetWrites.Add(localTargetWriteValues.SourceTag, New ClassTargetWrite(localTargetWriteValues.OPCItem,
                                                                                                                           localTargetWriteValues.OPCAccessPath,
                                                                                                                           localTargetWriteValues.OPCUpdateRate,
                                                                                                                           localTargetWriteValues.Value,
                                                                                                                           localTargetWriteValues.TargetWriteContinuously,
                                                                                                                           localTargetWriteValues.TargetWriteContinuouslyFrequency,
                                                                                                                           localTargetWriteValues.localOPCQuality,
                                                                                                                           localTargetWriteValues.localTargetDestinationType,
                                                                                                                           localTargetWriteValues.localTargetTag,
                                                                                                                           localTargetWriteValues.localTargetAzureIoTDriverInterface,
                                                                                                                           localTargetWriteValues.SourceTag,
                                                                                                                           localTargetWriteValues.localSourceTagQuality,
                                                                                                                           localTargetWriteValues.localSourceTagDataType,
                                                                    localTargetWriteValues.MQTTDriverInterface,
                                                                    localTargetWriteValues.MQTTTopic,
                                                                    localTargetWriteValues.MQTTQoS,
                                                                    localTargetWriteValues.MQTTIncludeTimeStamp,
                                                                    localTargetWriteValues.MQTTIncludeQuality,
                                                                                                                           localTargetWriteValues.SourceTime))
                                End If
                            Else
                                ' These indices mirror the array built in AddTargetWriteValueOnly.
                                Dim localSourceTag As String = ArrayWriteValuesLoop(1)
                                Dim localValue As Object = ArrayWriteValuesLoop(2)
                                Dim localForceUpdate As Boolean = ArrayWriteValuesLoop(3)
                                Dim localSourceQuality As Boolean = ArrayWriteValuesLoop(4)
                                Dim localSourceTime As DateTime = ArrayWriteValuesLoop(5)

                                ' A value for a source tag with no target is dropped without
                                ' notice.
                                If colTargetWrites.ContainsKey(localSourceTag) Then
                                    TargetWriteValue = colTargetWrites.Item(localSourceTag)
                                    TargetWriteValue.WriteValue = localValue

                                    ' The continuous flag comes from the stored target, because
                                    ' the value-only record does not carry one.
                                    If TargetWriteValue.TargetWriteContinuously = False Then
                                        'if this target is written continuously, the LastWriteAttemptTimeInTicks is set to zero on ever loop thru processing
                                        'so LastWriteAttemptTimeInTicks is not set to zero here
                                        If localForceUpdate = True Then
                                            TargetWriteValue.LastWriteAttemptTimeInTicks = 0
                                        End If
                                    End If
                                    TargetWriteValue.SourceTagQuality = localSourceQuality
                                    TargetWriteValue.SourceTimeStamp = localSourceTime

                                    'does this next line cause init to stop
                                    TargetWriteValue.HasNewValue = True
                                    TargetWriteValue.Disable = False
                                End If
                            End If
                        Next
                    End SyncLock
                End If

                'loop the colTargetWrite collection to write data
                Dim localTarget As ClassTargetWrite
                Dim AzureIoTWriteValue() As Object

                'Collate MQTT Writes into one array
                Dim listMQTTWrites As New List(Of Object)

                Dim listTagWritePath As New List(Of String)
                Dim listTagWriteValue As New List(Of Object)
                Dim listClientTagWritePath As New List(Of String)
                Dim listClientTagWriteValue As New List(Of Object)
                Dim timeInTicks As Long = TimeNowUTC.Ticks
                SyncLock colTargetWrites
                    If colTargetWrites.Count > 0 Then

                        For Each localTarget In colTargetWrites.Values
                            If localTarget.Disable = False Then
                                ' Elapsed time since the last attempt, in 100 ns ticks. It is
                                ' negative if the system clock has moved back since then.
                                Dim localTicks As Long = timeInTicks - localTarget.LastWriteAttemptTimeInTicks
                                ToWrite = False
                                If localTarget.TargetWriteContinuously = True Then
                                    ' The continuous frequency is in seconds, so 0.5 gives
                                    ' 5,000,000 ticks. Because the timer fires every 100 ms, the
                                    ' real spacing is rounded up to whole ticks of the timer. A
                                    ' clock jump back of more than 10 s (-100,000,000 ticks) also
                                    ' counts as due, so the target does not stall.
                                    If localTicks >= (localTarget.TargetWriteContinuouslyFrequency * 10000000) Or localTicks < -100000000 Then
                                        ToWrite = True
                                    End If
                                Else
                                    If localTarget.TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                        ' The OPC update rate is in milliseconds. A rate of 1000
                                        ' gives 10,000,000 ticks, so the target is due once a
                                        ' second, or after the clock moves back by a second or
                                        ' more. With a rate of 0, both tests together hold for any
                                        ' elapsed value, so the target is due every tick.
                                        If localTicks >= (localTarget.TargetOPCUpdateRate * 10000) Or
                                    localTicks <= (-1 * (localTarget.TargetOPCUpdateRate * 10000)) Then
                                            ToWrite = True
                                        End If
                                    Else
                                        'set minimum WriteFrequency to 1 second for non OPC Targets
                                        Dim writeFrequencyInTicks As Long = 1 * 10000000
                                        ' Tag, MQTT and Azure IoT targets that are not continuous
                                        ' are checked at most once per second.
                                        If localTicks >= writeFrequencyInTicks Or
                                    localTicks <= -writeFrequencyInTicks Then
                                            ToWrite = True
                                        End If
                                    End If

                                End If
                                If ToWrite = True Then
                                    ' The time is recorded on every due tick, even when nothing is
                                    ' queued, so the next check waits a full interval.
                                    localTarget.LastWriteAttemptTimeInTicks = timeInTicks

                                    If localTarget.TargetDestinationType <> ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                        If localTarget.TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then

                                            ' Local tags are written only when a new value arrived
                                            ' or the target is continuous. Client tags receive the
                                            ' current value on every due tick, whether or not it
                                            ' changed.
                                            If localTarget.TargetIsLocalTag Then
                                                'target tag is in the same project, add to write
                                                If localTarget.HasNewValue = True OrElse localTarget.TargetWriteContinuously = True Then
                                                    ' Path and value are added together, so index i of
                                                    ' the two lists always refers to the same target.
                                                    listTagWritePath.Add(localTarget.TargetTag)
                                                    listTagWriteValue.Add(localTarget.WriteValue)
                                                End If
                                            Else
                                                'target is either not a tag or it is remoteSCADA data
                                                listClientTagWritePath.Add(localTarget.TargetTag)
                                                listClientTagWriteValue.Add(localTarget.WriteValue)
                                            End If

                                        ElseIf localTarget.TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.MQTT Then
                                            ' Each MQTT target adds nine consecutive entries in a
                                            ' fixed order, starting with the "MQTT" marker, to one
                                            ' flat list. The order of these Add calls defines that
                                            ' record layout.
                                            listMQTTWrites.Add("MQTT")
                                            listMQTTWrites.Add(localTarget.TargetMQTTDriverInterface)
                                            listMQTTWrites.Add(localTarget.TargetMQTTTopic)
                                            ' The QoS is added as an Integer.
                                            Dim local_int As Integer = CType(localTarget.TargetMQTTQoS, Integer)
                                            listMQTTWrites.Add(local_int)
                                            listMQTTWrites.Add(localTarget.TargetMQTTIncludeTimeStamp)
                                            listMQTTWrites.Add(localTarget.TargetMQTTIncludeQuality)
                                            listMQTTWrites.Add(localTarget.WriteValue)
                                            listMQTTWrites.Add(localTarget.SourceTimeStamp)
                                            listMQTTWrites.Add(localTarget.SourceTagQuality)

                                        ElseIf localTarget.TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.AzureIoT Then
                                            'Code to treat Azure IoT like older drivers

                                            ReDim AzureIoTWriteValue(8)
                                            ' ReDim creates a new nine-element array on every
                                            ' pass, so arrays already added to an interface's list
                                            ' are not overwritten by later targets. Element 6
                                            ' takes the continuous flag, and elements 7 and 8 are
                                            ' always False.
                                            AzureIoTWriteValue(0) = localTarget.SourceTag 'source tag
                                            AzureIoTWriteValue(1) = localTarget.TargetAzureIoTDriverInterface
                                            AzureIoTWriteValue(2) = localTarget.WriteValue  'value
                                            AzureIoTWriteValue(3) = localTarget.SourceTagQuality
                                            AzureIoTWriteValue(4) = localTarget.SourceTagDataType 'data type
                                            AzureIoTWriteValue(5) = localTarget.SourceTimeStamp
                                            AzureIoTWriteValue(6) = localTarget.TargetWriteContinuously  'send data immediatly - do not buffer data
                                            AzureIoTWriteValue(7) = False 'file transfer
                                            AzureIoTWriteValue(8) = False 'mtconnect


                                            ' Without an interface name the array is built but
                                            ' never queued.
                                            If localTarget.TargetAzureIoTDriverInterface <> "" Then
                                                SyncLock ModuleCommon.WritesToAzureIoTHashtable
                                                    Dim listWriteValues As List(Of Object)
                                                    ' Each interface name gets its own list, created the
                                                    ' first time that interface has a write.
                                                    If ModuleCommon.WritesToAzureIoTHashtable.ContainsKey(localTarget.TargetAzureIoTDriverInterface) Then
                                                        listWriteValues = ModuleCommon.WritesToAzureIoTHashtable.Item(localTarget.TargetAzureIoTDriverInterface)
                                                    Else
                                                        listWriteValues = New List(Of Object)
                                                        ModuleCommon.WritesToAzureIoTHashtable.Add(localTarget.TargetAzureIoTDriverInterface, listWriteValues)
                                                    End If
                                                    listWriteValues.Add(AzureIoTWriteValue)
                                                End SyncLock
                                            End If

                                        End If
                                    End If

                                    ' Cleared on every due tick whatever the destination, so a
                                    ' later write of a non-continuous local tag needs a fresh
                                    ' update.
                                    localTarget.HasNewValue = False

                                End If
                            End If
                        Next
                    End If
                End SyncLock

                'Write data to the MQTT interface
                If listMQTTWrites.Count > 0 Then
                    ' The MQTT and tag writes run after the colTargetWrites lock is released, so
                    ' the writers do not hold up callers that wait on that lock.
                    SyncLock ModuleCommon.MQTTWriteValuesQueue
                        ModuleCommon.MQTTWriteValuesQueue.AddRange(listMQTTWrites)
                    End SyncLock
                End If

                'write to tags
                If listTagWritePath.Count > 0 Then

                    ' All local tag writes of the tick go out in one call, as parallel path and
                    ' value arrays.
                    OASWriteTagValues.WriteTagValues(listTagWritePath.ToArray, listTagWriteValue.ToArray, True)

                End If

                If listClientTagWritePath.Count > 0 Then

                    ' All non-local tag writes of the tick go out in one call, as parallel path
                    ' and value arrays.
                    OASClientTags.AllClientTags.WriteValues(listClientTagWritePath.ToArray, listClientTagWriteValue.ToArray)

                End If

                If m_SystemErrorDataRoute01 = True Then
                    m_SystemErrorDataRoute01 = False
                    ' Logged once, on the first tick that completes after a failure.
                    OASLogs.LogSystemError(0, False, "DataRoute", "Processing", "Main", 1,
                                  "ModuleCommon: ProcessTargetOPCMaster: OK", False, False, "")
                End If
            Catch ex As System.Exception
                ' Any exception ends the rest of the tick. Writes and removals already taken from
                ' the queue and the removal set in this tick are not put back.
                m_SystemErrorDataRoute01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DataRoute", "Processing", "Main", 1,
                              "ModuleCommon: ProcessTargetOPCMaster: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End Try
            ' Reached after both normal completion and a caught exception, so the guard is always
            ' released.
            m_InProcessTargetOPCMaster = False
        End If
    End Sub
End Class

''' <summary>
''' Holds count and time-on state for one tag and parameter type. The constructor and GetObjectData
''' take two extra name arguments, so they do not match the standard ISerializable members and must
''' be called explicitly. Those names form a key suffix, which lets many instances share one
''' SerializationInfo.
''' </summary>
<Serializable()>
Public Class ClassTimeOnAndCountForStoring

    'used to store information about the last conditions when data was stored
    'used to check if event has occured and to update count and timeon information
    Friend FullTagPath As String
    Friend ParameterType As String
    Friend CountCurrentDay As Integer = 0
    Friend CountPeriod1 As Integer = 0
    Friend CountPeriod2 As Integer = 0
    Friend CountTotal As Integer = 0
    Friend PreviousValue As Boolean = False
    Friend TimeStarted As DateTime
    Friend CurrentDayTimeStarted As DateTime
    Friend LastCurrentDayResetDay As Integer = 0
    ''' <summary>
    ''' The three lists store plain Objects. On restore, the constructor copies them item by item
    ''' from whatever enumerable was saved.
    ''' </summary>
    Friend CurrentDayTimeOnArray As New List(Of Object)      'Current time on value
    Friend CurrentDayTimeOnTotal As Double = 0
    Friend Period1TimeOnArray As New List(Of Object)       'Current time on value
    Friend Period1TimeOnTotal As Double = 0
    Friend Period1TimeOnFirstStartTimeInQueue As DateTime
    Friend Period1TimeOnFirstEndTimeInQueue As DateTime
    Friend Period2TimeOnArray As New List(Of Object)       'Current time on value
    Friend Period2TimeOnTotal As Double = 0
    Friend Period2TimeOnFirstStartTimeInQueue As DateTime
    Friend Period2TimeOnFirstEndTimeInQueue As DateTime
    Friend TotalTimeOnTotal As Double = 0

    ''' <summary>
    ''' Used for new state. All counters and totals start at their field defaults, and the lists
    ''' start empty.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Every key is a field name followed by FullTagPathName and ParameterTypeName. For tag
    ''' "Line1.Motor" and type "Running", the total count is read from
    ''' "CountTotalLine1.MotorRunning". If a key is missing from a version-1 record, the outer catch
    ''' stops reading, so fields read before it keep their values and the rest keep their defaults.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
        ByVal context As System.Runtime.Serialization.StreamingContext, FullTagPathName As String, ParameterTypeName As String)

        Try
            Dim localversion As Integer
            Dim localName As String = FullTagPathName & ParameterTypeName
            Try
                ' If the version key is absent, GetInt32 throws. The constructor then returns with
                ' every field at its default, which lets state missing for one tag load as fresh
                ' state.
                localversion = info.GetInt32("TimeAndCountVersion" & localName)
            Catch ex As Exception
                Exit Sub
            End Try
            ' Versions 1 and above are all read with the same key layout.
            If localversion >= 1 Then

                FullTagPath = info.GetString("FullTagPath" & localName)
                ParameterType = info.GetString("ParameterType" & localName)
                CountCurrentDay = info.GetInt32("CountCurrentDay" & localName)
                CountPeriod1 = info.GetInt32("CountPeriod1" & localName)
                CountPeriod2 = info.GetInt32("CountPeriod2" & localName)
                CountTotal = info.GetInt32("CountTotal" & localName)
                PreviousValue = info.GetBoolean("PreviousValue" & localName)
                TimeStarted = info.GetDateTime("TimeStarted" & localName)
                CurrentDayTimeStarted = info.GetDateTime("CurrentDayTimeStarted" & localName)
                LastCurrentDayResetDay = info.GetInt32("LastCurrentDayResetDay" & localName)
                ' A list saved as Nothing comes back as Nothing and becomes an empty list.
                ' Otherwise its items are copied into a new List owned by this instance.
                Dim localArrayList As System.Collections.IEnumerable = info.GetValue("CurrentDayTimeOnArray" & localName, GetType(Object))
                CurrentDayTimeOnArray = New List(Of Object)
                If localArrayList IsNot Nothing Then
                    For Each value In localArrayList
                        CurrentDayTimeOnArray.Add(value)
                    Next
                End If
                CurrentDayTimeOnTotal = info.GetDouble("CurrentDayTimeOnTotal" & localName)
                Dim localArrayList2 As System.Collections.IEnumerable = info.GetValue("Period1TimeOnArray" & localName, GetType(Object))
                Period1TimeOnArray = New List(Of Object)
                If localArrayList2 IsNot Nothing Then
                    For Each value In localArrayList2
                        Period1TimeOnArray.Add(value)
                    Next
                End If
                Period1TimeOnTotal = info.GetDouble("Period1TimeOnTotal" & localName)
                Period1TimeOnFirstStartTimeInQueue = info.GetDateTime("Period1TimeOnFirstStartTimeInQueue" & localName)
                Period1TimeOnFirstEndTimeInQueue = info.GetDateTime("Period1TimeOnFirstEndTimeInQueue" & localName)
                Dim localArrayList3 As System.Collections.IEnumerable = info.GetValue("Period2TimeOnArray" & localName, GetType(Object))
                Period2TimeOnArray = New List(Of Object)
                If localArrayList3 IsNot Nothing Then
                    For Each value In localArrayList3
                        Period2TimeOnArray.Add(value)
                    Next
                End If
                Period2TimeOnTotal = info.GetDouble("Period2TimeOnTotal" & localName)
                Period2TimeOnFirstStartTimeInQueue = info.GetDateTime("Period2TimeOnFirstStartTimeInQueue" & localName)
                Period2TimeOnFirstEndTimeInQueue = info.GetDateTime("Period2TimeOnFirstEndTimeInQueue" & localName)
                TotalTimeOnTotal = info.GetDouble("TotalTimeOnTotal" & localName)

            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassTimeOnAndCountForStoring: New: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Writes version 1 and every field under the same suffixed keys the constructor reads. Adding
    ''' or renaming a field means changing both methods to match.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo,
    ByVal context As System.Runtime.Serialization.StreamingContext, FullTagPathName As String, ParameterTypeName As String)

        Try
            Dim localName As String = FullTagPathName & ParameterTypeName

            Dim localversion As Integer = 1

            ' The version is the key the constructor checks first; without it, the constructor
            ' ignores every other key.
            info.AddValue("TimeAndCountVersion" & localName, localversion)
            info.AddValue("FullTagPath" & localName, FullTagPath)
            info.AddValue("ParameterType" & localName, ParameterType)
            info.AddValue("CountCurrentDay" & localName, CountCurrentDay)
            info.AddValue("CountPeriod1" & localName, CountPeriod1)
            info.AddValue("CountPeriod2" & localName, CountPeriod2)
            info.AddValue("CountTotal" & localName, CountTotal)
            info.AddValue("PreviousValue" & localName, PreviousValue)
            info.AddValue("TimeStarted" & localName, TimeStarted)
            info.AddValue("CurrentDayTimeStarted" & localName, CurrentDayTimeStarted)
            info.AddValue("LastCurrentDayResetDay" & localName, LastCurrentDayResetDay)
            ' The list object itself is stored. The constructor reads it back only as an
            ' IEnumerable, so any enumerable the formatter returns will do.
            info.AddValue("CurrentDayTimeOnArray" & localName, CurrentDayTimeOnArray)
            info.AddValue("CurrentDayTimeOnTotal" & localName, CurrentDayTimeOnTotal)
            info.AddValue("Period1TimeOnArray" & localName, Period1TimeOnArray)
            info.AddValue("Period1TimeOnTotal" & localName, Period1TimeOnTotal)
            info.AddValue("Period1TimeOnFirstStartTimeInQueue" & localName, Period1TimeOnFirstStartTimeInQueue)
            info.AddValue("Period1TimeOnFirstEndTimeInQueue" & localName, Period1TimeOnFirstEndTimeInQueue)
            info.AddValue("Period2TimeOnArray" & localName, Period2TimeOnArray)
            info.AddValue("Period2TimeOnTotal" & localName, Period2TimeOnTotal)
            info.AddValue("Period2TimeOnFirstStartTimeInQueue" & localName, Period2TimeOnFirstStartTimeInQueue)
            info.AddValue("Period2TimeOnFirstEndTimeInQueue" & localName, Period2TimeOnFirstEndTimeInQueue)
            info.AddValue("TotalTimeOnTotal" & localName, TotalTimeOnTotal)

        Catch ex As Exception
            ' Errors are only logged, not rethrown. The info object may be left holding only the
            ' values added before the failure.
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassTimeOnAndCountForStoring: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

End Class
