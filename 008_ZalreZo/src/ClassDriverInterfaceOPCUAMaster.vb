' Routes OPC UA driver-interface work from calling threads onto a single timer thread. Callers
' only enqueue interface commands, tag configurations and writes, or add device reads to a
' per-name list. Every 30 ms, TimerRoutine drains those inputs in a fixed order and hands each one
' to the ClassDriverInterfaceOPCUA object for that driver interface name, creating the object when
' it is missing. Writes aimed at an unknown name are answered with a failure instead of being
' forwarded. ClassDriverInterfaceOPCUAUpdate holds one tag's OPC UA settings and passes value
' updates to a delegate in a reused array.
Imports System.Collections.Concurrent


Public Class ClassDriverInterfaceOPCUAMaster
    ''' <summary>
    ''' Latch for the timer's error log: set when a tick fails, so a failure is logged once and a
    ''' single "OK" entry is logged on the next tick that succeeds.
    ''' </summary>
    Private m_SystemErrorDriverInterfaceConfig01 As Boolean = False
    ''' <summary>
    ''' First fires after 30 ms and then every 30 ms. Threading.Timer callbacks run on pool threads,
    ''' so ticks can overlap, which is why TimerRoutine checks m_InTimerRoutine.
    ''' </summary>
    Dim localTimer As New Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    Dim m_InTimerRoutine As Boolean = False
    Dim m_DriverInterfaceQueue As New ConcurrentQueue(Of Object)
    Dim m_TagConfigQueue As New ConcurrentQueue(Of Object)
    Dim m_WriteValuesQueue As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Keyed by driver interface name. Every value is cast to ClassDriverInterfaceOPCUA wherever it
    ''' is read.
    ''' </summary>
    Dim m_MainListOfChannels As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Device read items gathered per driver interface name between ticks. The timer pushes them to
    ''' the matching channel and then empties this dictionary.
    ''' </summary>
    Dim m_DeviceReadsForChannels As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Element 0 of the array is read as the command ("Remove" or "Update") and element 1 as the
    ''' driver interface name. The work only happens on the next timer tick.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo As Object())
        'Switch to the UA thread
        SyncLock m_DriverInterfaceQueue
            m_DriverInterfaceQueue.Enqueue(DriverInterfaceInfo)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only queues the change. The timer later creates the channel for DriverInterfaceName if no
    ''' Update has created it yet.
    ''' </summary>
    Friend Sub TagConfigChange(ByVal DriverInterfaceName As String, ByVal TagConfigs As Dictionary(Of String, Object))
        SyncLock m_TagConfigQueue
            m_TagConfigQueue.Enqueue(New ClassDriverInterfaceAutomatedSolutionsTagConfig(DriverInterfaceName, TagConfigs))
        End SyncLock
        If m_LogTransactionsOPCUA Then LogTransaction("ClassDriverInterfaceOPCUAMaster TagConfigChange")
    End Sub
    ''' <summary>
    ''' The timer reads element 1 as the name. Elements 11 to 16 are read only when no channel
    ''' exists, to fail the write.
    ''' </summary>
    Friend Sub WriteValue(ByVal DriverSpecificInfo As Object())
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing, not False, when the name has no channel yet, for example before the timer
    ''' has processed its first Update.
    ''' </summary>
    Friend Function IsUsingFailover(ByVal DriverInterfaceName As String) As Boolean?
        SyncLock m_MainListOfChannels
            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                Return (DirectCast(m_MainListOfChannels(DriverInterfaceName), ClassDriverInterfaceOPCUA)).IsUsingFailoverParameters
            End If
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Does nothing for a name with no channel, so forcing before the channel exists has no effect.
    ''' </summary>
    Friend Sub SetForceFailover(ByVal DriverInterfaceName As String, ByVal Forced As Boolean, ByVal ForcePrimary As Boolean)
        SyncLock m_MainListOfChannels
            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                With DirectCast(m_MainListOfChannels(DriverInterfaceName), ClassDriverInterfaceOPCUA)
                    .ForceFailover = Forced
                    .ForcePrimary = ForcePrimary
                End With
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' A missing channel reports "connecting", the same as a channel that is not yet UIConnected.
    ''' Any exception reports "na".
    ''' </summary>
    Friend Function GetUIStatus(ByVal DriverInterfaceName As String) As String
        Try
            Dim localOPCUA As ClassDriverInterfaceOPCUA = Nothing
            SyncLock m_MainListOfChannels
                If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                    localOPCUA = DirectCast(m_MainListOfChannels(DriverInterfaceName), ClassDriverInterfaceOPCUA)
                End If
            End SyncLock
            If localOPCUA Is Nothing Then Return ("connecting")
            If localOPCUA.UIConnected Then Return ("connected") Else Return ("connecting")
        Catch
            Return ("na")
        End Try
    End Function
    ''' <summary>
    ''' Calls for the same name between ticks add to one list, and duplicate items are kept. The
    ''' whole list is handed over on the next tick.
    ''' </summary>
    Friend Sub UpdateDeviceReads(ByVal DriverInterfaceName As String, ByVal localArrayOfItems() As ClassDriverInterfaceTagAndDelegate)
        SyncLock m_DeviceReadsForChannels
            Dim localDeviceReadsForChannel As List(Of Object)
            If m_DeviceReadsForChannels.ContainsKey(DriverInterfaceName) Then
                localDeviceReadsForChannel = m_DeviceReadsForChannels.Item(DriverInterfaceName)
            Else
                localDeviceReadsForChannel = New List(Of Object)
                m_DeviceReadsForChannels.Add(DriverInterfaceName, localDeviceReadsForChannel)
            End If
            localDeviceReadsForChannel.AddRange(localArrayOfItems)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Drains its inputs in a fixed order: interface commands, tag configurations, writes, then
    ''' device reads. An Update queued before a write therefore creates the channel before that
    ''' write is routed in the same tick.
    ''' </summary>
    Private Sub TimerRoutine(State As Object)
        SyncLock localTimer
            ' Drops this tick if the previous one is still running.
            If m_InTimerRoutine Then Return
            m_InTimerRoutine = True
        End SyncLock
        ' Records progress so that an exception message names the stage that failed.
        Dim Step1 As Integer = 0
        Try
            ' Zero-length array, so GetLength(0) is 0 when nothing was queued.
            Dim localDriverInterfaceInfoArray(-1) As Object
            Step1 = 1
            SyncLock m_DriverInterfaceQueue
                Step1 = 2
                If m_DriverInterfaceQueue.Count > 0 Then
                    ' Takes the queued items in queue order. Anything queued after this is
                    ' handled on the next tick.
                    Dim localDriverInterfaceInfoList As New List(Of Object)
                    Dim localDriverInterfaceInfo As Object = Nothing
                    Step1 = 3
                    While m_DriverInterfaceQueue.TryDequeue(localDriverInterfaceInfo)
                        localDriverInterfaceInfoList.Add(localDriverInterfaceInfo)
                    End While
                    Step1 = 4
                    localDriverInterfaceInfoArray = localDriverInterfaceInfoList.ToArray
                End If
            End SyncLock
            Step1 = 5
            If localDriverInterfaceInfoArray.GetLength(0) > 0 Then
                Step1 = 6
                ' Commands other than "Remove" and "Update" fall through both branches and are
                ' ignored.
                For Each localObjectData As Object() In localDriverInterfaceInfoArray
                    Dim Command As String = localObjectData(0)
                    Dim DriverInterfaceName As String = localObjectData(1)
                    Dim localOPCUA As ClassDriverInterfaceOPCUA
                    Step1 = 7
                    If Command = "Remove" Then
                        Step1 = 8
                        SyncLock m_MainListOfChannels
                            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                                localOPCUA = DirectCast(m_MainListOfChannels(DriverInterfaceName), ClassDriverInterfaceOPCUA)
                                ' The channel is shut down before it leaves the dictionary, so it
                                ' is not dropped while still running. A Remove for an unknown name
                                ' is ignored.
                                localOPCUA.Shutdown()
                                m_MainListOfChannels.Remove(DriverInterfaceName)
                            End If
                        End SyncLock
                    ElseIf Command = "Update" Then
                        Step1 = 9
                        SyncLock m_MainListOfChannels
                            If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                                localOPCUA = DirectCast(m_MainListOfChannels(DriverInterfaceName), ClassDriverInterfaceOPCUA)
                            Else
                                ' The first Update for a name creates its channel, and later
                                ' Updates reuse it.
                                localOPCUA = New ClassDriverInterfaceOPCUA(DriverInterfaceName)
                                m_MainListOfChannels.Add(DriverInterfaceName, localOPCUA)
                            End If
                            localOPCUA.UpdateDriverInterfaceInfo(localObjectData)
                        End SyncLock
                    End If
                Next

            End If
            'Update Tag Config
            Dim localTagConfigInfoArray(-1) As ClassDriverInterfaceAutomatedSolutionsTagConfig
            Step1 = 10
            SyncLock m_TagConfigQueue
                Step1 = 11
                If m_TagConfigQueue.Count > 0 Then
                    ' Snapshot, then clear. With 3 items queued, the array is re-dimensioned to
                    ' indexes 0 to 2 and filled in queue order.
                    ReDim localTagConfigInfoArray(m_TagConfigQueue.Count - 1)
                    m_TagConfigQueue.CopyTo(localTagConfigInfoArray, 0)
                    m_TagConfigQueue.Clear()
                End If
            End SyncLock
            Step1 = 12
            If localTagConfigInfoArray.GetLength(0) > 0 Then
                Step1 = 13
                Step1 = 14
                For Each localClassDriverInterfaceAutomatedSolutionsTagConfig As ClassDriverInterfaceAutomatedSolutionsTagConfig In localTagConfigInfoArray
                    Dim localOPCUA As ClassDriverInterfaceOPCUA
                    Step1 = 15
                    SyncLock m_MainListOfChannels
                    ' Tag configuration can arrive before any Update, so the channel is created
                    ' here too, with the same name as its key.
                    If m_MainListOfChannels.ContainsKey(localClassDriverInterfaceAutomatedSolutionsTagConfig.DriverInterfaceName) Then
                        Step1 = 16
                        localOPCUA = DirectCast(m_MainListOfChannels(localClassDriverInterfaceAutomatedSolutionsTagConfig.DriverInterfaceName), ClassDriverInterfaceOPCUA)
                    Else
                        Step1 = 17
                        localOPCUA = New ClassDriverInterfaceOPCUA(localClassDriverInterfaceAutomatedSolutionsTagConfig.DriverInterfaceName)
                        Step1 = 18
                        m_MainListOfChannels.Add(localClassDriverInterfaceAutomatedSolutionsTagConfig.DriverInterfaceName, localOPCUA)
                    End If
                    End SyncLock
                    Step1 = 19
                    ' Element 0 holds the tag names and element 1 the matching tag-and-delegate
                    ' array.
                    Dim objectData() As Object = localClassDriverInterfaceAutomatedSolutionsTagConfig.GetTagConfigAll
                    Dim localTagNameArray() As String
                    Dim localDriverInterfaceTagAndDelegateArray() As ClassDriverInterfaceTagAndDelegate
                    Step1 = 20
                    localTagNameArray = objectData(0)
                    localDriverInterfaceTagAndDelegateArray = objectData(1)
                    Step1 = 21
                    ' Called outside the dictionary lock, so channel work does not block the
                    ' callers' locked lookups.
                    localOPCUA.TagConfigChange(localTagNameArray, localDriverInterfaceTagAndDelegateArray)
                    If m_LogTransactionsOPCUA Then LogTransaction("ClassDriverInterfaceOPCUAMaster TimerRoutine: localOPCUA.TagConfigChange")
                Next
            End If
            'Update write values
            Step1 = 22
            ' Array of object arrays; each element is one queued WriteValue payload.
            Dim localWriteValues(-1)() As Object
            SyncLock m_WriteValuesQueue
                If m_WriteValuesQueue.Count > 0 Then
                    Step1 = 23
                    ReDim localWriteValues(m_WriteValuesQueue.Count - 1)
                    m_WriteValuesQueue.CopyTo(localWriteValues, 0)
                    m_WriteValuesQueue.Clear()
                End If
            End SyncLock
            Step1 = 24
            If localWriteValues.GetLength(0) > 0 Then
                Step1 = 25
                For Each localObject As Object() In localWriteValues
                    Step1 = 26
                    Dim DriverInterfaceName As String = localObject(1)
                    ' A write for a name with a channel is forwarded whole. Otherwise the steps
                    ' below complete it as a failure so nothing waits on it.
                    If m_MainListOfChannels.ContainsKey(DriverInterfaceName) Then
                        DirectCast(m_MainListOfChannels(DriverInterfaceName), ClassDriverInterfaceOPCUA).WriteValue(localObject)
                    Else
                        'Cancel transaction if there is one pending
                        If localObject(11) Then
                            Try
                                Dim localData As ClassOPCUAWriteData = localObject(12)
                                If localData.okToUse Then
                                    DirectCast(DirectCast(localData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(localData.operationHandle, DirectCast(localData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadNoCommunication, False)
                                End If
                            Catch
                            End Try
                        End If
                        ' Element 14 asks for a result to be reported, with element 15 as the
                        ' numeric ID and element 16 as the string ID.
                        Dim WaitToUpdate As Boolean = localObject(14)
                        If WaitToUpdate Then
                            Dim IDNumber As Integer = localObject(15)
                            Dim IDString As String = localObject(16)
                            SetWriteTagsResult(WaitToUpdate, IDString, IDNumber, 20)
                        End If
                        Try
                            ' Element 13 is the caller's quality delegate, invoked with False for
                            ' the failed write.
                            DirectCast(localObject(13), DelegateQualityUpdate).Invoke(False)
                        Catch
                        End Try
                    End If
                Next
            End If
            Step1 = 27
            'Go through the device reads and update the reads to the master - this will trigger the configuration from the private threads
            SyncLock m_DeviceReadsForChannels
                ' Each name with a channel gets its list converted to a
                ' ClassDriverInterfaceTagAndDelegate array. Items for names without a channel are
                ' discarded by the Clear below.
                If m_DeviceReadsForChannels.Count > 0 Then
                    Step1 = 28
                    For Each KVPair As KeyValuePair(Of String, Object) In m_DeviceReadsForChannels
                        Step1 = 29
                        If m_MainListOfChannels.ContainsKey(KVPair.Key) Then
                            Dim localOPCUA As ClassDriverInterfaceOPCUA
                            Step1 = 30
                            localOPCUA = m_MainListOfChannels(KVPair.Key)
                            Step1 = 31
                            Dim localItems As List(Of Object) = KVPair.Value
                            Step1 = 32
                            localOPCUA.UpateDeviceReadItems(Array.ConvertAll(Of Object, ClassDriverInterfaceTagAndDelegate)(localItems.ToArray, Function(DriverInterfaceUpdateObjects As Object) CType(DriverInterfaceUpdateObjects, ClassDriverInterfaceTagAndDelegate)))
                        End If
                    Next
                    Step1 = 33
                    ' Clearing after the loop avoids changing the dictionary while For Each
                    ' enumerates it.
                    m_DeviceReadsForChannels.Clear()
                End If
            End SyncLock
            ' First successful tick after a failure: clears the latch and logs the recovery once.
            If m_SystemErrorDriverInterfaceConfig01 Then
                m_SystemErrorDriverInterfaceConfig01 = False
                LogSystemError(EnumLogMsgTypes.msgTypeError, False, "DriverInterface", "OPCUA Master Configuration", "DriverInterface - 001", 1, "OPCUA Master: TimerRoutine: OK", False, False, "")
            End If
        Catch ex As Exception
            ' Only the first failure is logged, with its Step1 value and stack. Later failures
            ' stay silent until a tick succeeds.
            If Not m_SystemErrorDriverInterfaceConfig01 Then
                m_SystemErrorDriverInterfaceConfig01 = True
                LogSystemErrorWithStack(EnumLogMsgTypes.msgTypeError, True, "DriverInterface", "OPCUA Master Configuration", "DriverInterface - 001", 1, "OPCUA Master: TimerRoutine: Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try
        ' Reached after success and after a caught exception, so later ticks are not blocked by a
        ' failed one.
        m_InTimerRoutine = False
    End Sub
End Class

''' <summary>
''' Holds one tag's OPC UA node and monitoring settings, and forwards value updates through
''' UpdateDelegate in a fixed-layout array.
''' </summary>
Public Class ClassDriverInterfaceOPCUAUpdate
    Friend UpdateDelegate As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues
    Private m_DriverInterfaceName As String
    Friend OPCUANodeID As String
    Friend OPCUANamespace As String
    Friend OPCUAIdType As ClassParameterOPCUATag.IdTypes
    Friend OPCUARegisterNodeID As Boolean
    Friend OPCUAQueueSize As UInteger
    Friend OPCUADiscardOldest As Boolean
    Friend OPCUASamplingInterval As Double
    Friend OPCUADataChangeTrigger As ClassOASProperties.OPCUADataChangeTriggerTypes
    Friend OPCUADeadbandType As ClassOASProperties.OPCUADeadbandTypes
    Friend OPCUADeadband As Double

    ''' <summary>
    ''' Slots 0 to 3 hold the name, node ID, namespace and ID type. Slots 4 to 6 hold value, JSON
    ''' value and JSON quality. Slots 7 to 9 hold queue size, discard-oldest and sampling interval.
    ''' </summary>
    Private m_ValueUpdateArray(9) As Object
    ''' <summary>
    ''' Once set, it stays True for the object's lifetime.
    ''' </summary>
    Dim m_FailedUpdate As Boolean = False
    ''' <summary>
    ''' NewOPCUAIdType arrives as an Integer and is converted to the IdTypes field. Register-node,
    ''' trigger and deadband settings are kept in fields only, not in the update array.
    ''' </summary>
    Sub New(ByVal NewDriverInterfaceName As String, ByVal NewOPCUANodeID As String, ByVal NewOPCUANamespace As String, ByVal NewOPCUAIdType As Integer, ByVal NewOPCUARegisterNodeID As Boolean, ByVal NewOPCUAQueueSize As UInteger, ByVal NewOPCUADiscardOldest As Boolean, ByVal NewOPCUASamplingInterval As Double, ByVal NewOPCUADataChangeTrigger As ClassOASProperties.OPCUADataChangeTriggerTypes, ByVal NewOPCUADeadbandType As ClassOASProperties.OPCUADeadbandTypes, ByVal NewOPCUADeadband As Double)
        m_DriverInterfaceName = NewDriverInterfaceName
        OPCUANodeID = NewOPCUANodeID
        OPCUANamespace = NewOPCUANamespace
        OPCUAIdType = NewOPCUAIdType
        OPCUARegisterNodeID = NewOPCUARegisterNodeID
        OPCUAQueueSize = NewOPCUAQueueSize
        OPCUADiscardOldest = NewOPCUADiscardOldest
        OPCUASamplingInterval = NewOPCUASamplingInterval
        OPCUADataChangeTrigger = NewOPCUADataChangeTrigger
        OPCUADeadbandType = NewOPCUADeadbandType
        OPCUADeadband = NewOPCUADeadband

        ' The fixed slots are written once here. UpdateValue overwrites only slots 4 to 6.
        m_ValueUpdateArray(0) = m_DriverInterfaceName
        m_ValueUpdateArray(1) = OPCUANodeID
        m_ValueUpdateArray(2) = OPCUANamespace
        m_ValueUpdateArray(3) = OPCUAIdType
        m_ValueUpdateArray(7) = OPCUAQueueSize
        m_ValueUpdateArray(8) = OPCUADiscardOldest
        m_ValueUpdateArray(9) = OPCUASamplingInterval
    End Sub
    Friend Sub UpdateValue(ByVal Value As Object, ByVal JSONValue As Object, ByVal TimeStamp As DateTime, ByVal Quality As Boolean, ByVal JSONQuality As Boolean)
        ' After a delegate has thrown once, every later update is ignored.
        If m_FailedUpdate Then Return
        m_ValueUpdateArray(4) = Value
        m_ValueUpdateArray(5) = JSONValue
        m_ValueUpdateArray(6) = JSONQuality
        Try
            ' The same array object is passed on every call, so the receiver sees slots 4 to 6
            ' change on the next update. Quality and TimeStamp go as separate arguments, not in
            ' the array.
            UpdateDelegate(m_ValueUpdateArray, TimeStamp, Quality, False)
        Catch ex As Exception
            m_FailedUpdate = True
        End Try
    End Sub
End Class
