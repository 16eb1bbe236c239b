' Buffers driver-interface configuration messages and write requests from callers in two
' concurrent queues, then applies them on a 30 ms timer thread so callers never touch channels
' directly. Each tick first drains configuration messages, which create, update or shut down
' ClassSnowflakeChannel objects keyed by interface name. It then drains write batches, regroups
' them per interface and hands each group to its channel. The channel dictionary is shared by the
' timer thread and the status queries, so every access to it takes a lock on the dictionary
' itself.
Imports System.Collections.Concurrent
Imports System.Threading

Public Class ClassSnowflake

    '*******************************************************************************************************
    '
    '   Properties
    '
    '*******************************************************************************************************

    Private m_SystemErrorTimer As Boolean = False

    '*******************************************************************************************************
    '
    '   Timer
    '
    '*******************************************************************************************************

    Private ReadOnly m_Timer As New Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Guards against overlapping ticks. A tick that starts while the previous one still runs
    ''' returns at once, and the queued items wait for the next tick.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    Private ReadOnly m_TimerLock As New Object

    '*******************************************************************************************************
    '
    '   Input/Output Queues
    '
    '*******************************************************************************************************

    Private m_DriverInterfaceQueue As New ConcurrentQueue(Of Object)
    Private m_WriteValuesQueue As New ConcurrentQueue(Of Object)

    '*******************************************************************************************************
    '
    '   Channels
    '
    '*******************************************************************************************************

    Private ReadOnly m_MainListOfChannels As New Dictionary(Of String, ClassSnowflakeChannel)

    '*******************************************************************************************************
    '
    '   Instance Information
    '
    '*******************************************************************************************************

    Friend Sub UpdateDriverInterfaceInfo(DriverInterfaceInfo() As Object)
        ' Only enqueued here. The channel is created or changed on the next timer tick, so it may
        ' not exist yet when this returns.
        m_DriverInterfaceQueue.Enqueue(DriverInterfaceInfo)
    End Sub

    Friend Sub WriteValues(FullWriteValuesArray() As Object)
        ' The array holds groups of four elements, and element 1 of each group names the driver
        ' interface. It is applied on the next tick.
        m_WriteValuesQueue.Enqueue(FullWriteValuesArray)
    End Sub

    Friend Function GetUIStatus(DriverInterfaceName As String) As String
        Try
            Dim OpcChannel As ClassSnowflakeChannel = Nothing
            SyncLock m_MainListOfChannels
                m_MainListOfChannels.TryGetValue(DriverInterfaceName, OpcChannel)
            End SyncLock
            ' An interface not yet in the dictionary reads as connecting. This includes one whose
            ' Update is still waiting in the queue.
            If OpcChannel Is Nothing Then
                Return "connecting"
            ElseIf OpcChannel.HasCommError = True Then
                Return "error"
            ElseIf OpcChannel.ClientConnected = True Then
                Return "connected"
            Else
                Return "connecting"
            End If
        Catch
            ' Any exception, such as the one TryGetValue raises on a Nothing name, yields "na"
            ' instead of propagating to the caller.
            Return "na"
        End Try
    End Function

    Friend Function GetLastError(DriverInterfaceName As String) As String
        Try
            Dim OpcChannel As ClassSnowflakeChannel = Nothing
            SyncLock m_MainListOfChannels
                m_MainListOfChannels.TryGetValue(DriverInterfaceName, OpcChannel)
            End SyncLock
            If OpcChannel Is Nothing Then
                ' An unknown interface has no error text, so the empty string is returned.
                Return ""
            Else
                Return OpcChannel.LastErrorText
            End If
        Catch
            Return ""
        End Try
    End Function

    '*******************************************************************************************************
    '
    '   Timer Routine (Main Routine)
    '
    '*******************************************************************************************************

    Private Sub TimerRoutine(State As Object)

        SyncLock m_TimerLock
            ' Returns without touching the flag, which still belongs to the tick that is running.
            If m_InTimerRoutine = True Then Return
            m_InTimerRoutine = True
        End SyncLock

        ' Records the stage that was running, so a logged exception names it.
        Dim Step1 As Integer = 0
        Try

            Step1 = 1
            Dim NewDriverInterfaceInfo As Object = Nothing
            ' Configuration is drained completely before writes. A write for an interface created
            ' in this same tick therefore finds its channel.
            Do While m_DriverInterfaceQueue.TryDequeue(NewDriverInterfaceInfo) = True
                Step1 = 2
                ApplyDriverInterfaceInfo(NewDriverInterfaceInfo)
            Loop

            Step1 = 3
            Dim WriteBatch As Object = Nothing
            ' Built fresh each tick. Writes from several batches for one interface are merged into
            ' a single array in arrival order.
            Dim DriverInterfaceWriteLists As New Dictionary(Of String, List(Of Object))
            Do While m_WriteValuesQueue.TryDequeue(WriteBatch) = True
                Step1 = 4
                SplitWritesByDriver(WriteBatch, DriverInterfaceWriteLists)
            Loop

            'Send values to each driver interface
            Step1 = 5
            If DriverInterfaceWriteLists.Count > 0 Then
                For Each DriverInterfacePair In DriverInterfaceWriteLists
                    Dim DriverChannel As ClassSnowflakeChannel = Nothing
                    SyncLock m_MainListOfChannels
                        m_MainListOfChannels.TryGetValue(DriverInterfacePair.Key, DriverChannel)
                    End SyncLock
                    ' Writes for an interface with no channel, for example one already removed,
                    ' are dropped.
                    If DriverChannel IsNot Nothing Then
                        DriverChannel.WriteValue(DriverInterfacePair.Value.ToArray)
                    End If
                Next
            End If

            ' After a logged failure, the first successful tick logs an OK entry and clears the
            ' flag. While the flag is set, further exceptions are not logged again, which avoids
            ' an entry every 30 ms.
            If m_SystemErrorTimer = True Then
                m_SystemErrorTimer = False
                OASLogs.LogSystemError(0, False, "DriverInterface", "Snowflake Master", "DriverInterface - 001", 1, "MainDriver: TimerRoutine: OK", False, False, "")
            End If

        Catch ex As Exception
            If m_SystemErrorTimer = False Then
                m_SystemErrorTimer = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", "Snowflake Master", "DriverInterface - 001", 1, "MainDriver: TimerRoutine: Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try

        m_InTimerRoutine = False

    End Sub

    '*******************************************************************************************************
    '
    '   Instance Update
    '
    '*******************************************************************************************************

    Private Sub ApplyDriverInterfaceInfo(DriverInterfaceInfo() As Object)

        ' Element 0 is the command and element 1 the interface name. Shorter arrays are ignored.
        If DriverInterfaceInfo Is Nothing OrElse DriverInterfaceInfo.GetLength(0) < 2 Then Return

        Dim DriverVersion As String = DriverInterfaceInfo(0)
        Dim InterfaceName As String = DriverInterfaceInfo(1)

        ' The channel is taken out of the dictionary under the lock but shut down after the lock
        ' is released.
        If DriverVersion = "Remove" Then
            Dim OpcChannel As ClassSnowflakeChannel = Nothing
            SyncLock m_MainListOfChannels
                If m_MainListOfChannels.TryGetValue(InterfaceName, OpcChannel) = True Then
                    m_MainListOfChannels.Remove(InterfaceName)
                End If
            End SyncLock
            If OpcChannel IsNot Nothing Then
                OpcChannel.Shutdown()
            End If
        ElseIf DriverVersion = "Update" AndAlso DriverInterfaceInfo.GetLength(0) >= 3 Then
            ' Any value in element 2 other than 20 handles Update like Remove. Only 20 creates or
            ' updates a channel. A non-numeric value makes CInt throw, and TimerRoutine catches
            ' it. Commands other than Remove and Update, and an Update with fewer than three
            ' elements, do nothing.
            If CInt(DriverInterfaceInfo(2)) <> 20 Then
                Dim OpcChannel As ClassSnowflakeChannel = Nothing
                SyncLock m_MainListOfChannels
                    If m_MainListOfChannels.TryGetValue(InterfaceName, OpcChannel) = True Then
                        m_MainListOfChannels.Remove(InterfaceName)
                    End If
                End SyncLock
                If OpcChannel IsNot Nothing Then
                    OpcChannel.Shutdown()
                End If
            Else
                Dim OpcChannel As ClassSnowflakeChannel
                SyncLock m_MainListOfChannels
                    If m_MainListOfChannels.TryGetValue(InterfaceName, OpcChannel) = False Then
                        ' A channel is created on the first qualifying Update for a name. Later
                        ' Updates reuse it.
                        OpcChannel = New ClassSnowflakeChannel(InterfaceName)
                        m_MainListOfChannels.Add(InterfaceName, OpcChannel)
                    End If
                End SyncLock
                ' Called outside the lock, with the whole info array, for both new and existing
                ' channels.
                OpcChannel.UpdateDriverInterfaceInfo(DriverInterfaceInfo)
            End If
        End If

    End Sub

    '*******************************************************************************************************
    '
    '   Write Values
    '
    '*******************************************************************************************************

    Private Shared Sub SplitWritesByDriver(WriteBatch() As Object, Target As Dictionary(Of String, List(Of Object)))
        If WriteBatch IsNot Nothing Then
            ' Integer division drops any trailing partial group. For example, a length of 10 gives
            ' two groups, indices 0 to 7, and elements 8 and 9 are ignored.
            For WriteIndex = 0 To (WriteBatch.GetLength(0) \ 4) - 1
                ' Element 1 of each group is the grouping key. All four elements are then copied,
                ' so the channel receives the same four-element layout.
                Dim DriverInterface As String = WriteBatch(WriteIndex * 4 + 1)
                Dim SourceList As List(Of Object) = Nothing
                If Target.TryGetValue(DriverInterface, SourceList) = False Then
                    SourceList = New List(Of Object)
                    Target.Add(DriverInterface, SourceList)
                End If
                SourceList.Add(WriteBatch(WriteIndex * 4))
                SourceList.Add(WriteBatch(WriteIndex * 4 + 1))
                SourceList.Add(WriteBatch(WriteIndex * 4 + 2))
                SourceList.Add(WriteBatch(WriteIndex * 4 + 3))
            Next
        End If
    End Sub

End Class
