Imports System.Threading
Imports ZalreZo.oBIXCore

Namespace oBIXDriver
''' <summary>
''' Sends the acks that OAS holds for oBIX alarms to the server, one at a time, taking them from the
''' queue of the <see cref="ObixAlarmTracker"/>.
''' </summary>
''' <remarks>
''' <list type="bullet">
''' <item>An ack that the server accepted may carry the alarm's record back; the record is applied to
''' the tracker.</item>
''' <item>An ack that the server refused is logged and dropped; the alarm stays acked in OAS.</item>
''' <item>An ack that may be sent again (see <see cref="ObixHttpSession.WriteMayRepeat"/>) is put back
''' on the queue and waits for the next pass.</item>
''' </list>
''' </remarks>
Friend NotInheritable Class ObixAlarmAcks

    Private ReadOnly m_Session As IObixTransport
    Private ReadOnly m_LobbyUri As Uri
    Private ReadOnly m_Tracker As ObixAlarmTracker

    ''' <summary>
    ''' Cancelled by StopAsync to end a waiting Write, and disposed by FinishAsync only after the
    ''' loop has ended.
    ''' </summary>
    Private ReadOnly m_Stop As New CancellationTokenSource

    ''' <summary>
    ''' Completed once the send loop has stopped.
    ''' </summary>
    Private ReadOnly m_Ended As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

    ''' <summary>
    ''' There is one sender and it is not re-entrant: "ready" says whether the queue may be sent yet,
    ''' "running" whether a pass is sending it now. Both are guarded by m_Lock.
    ''' </summary>
    Private ReadOnly m_Lock As New Object
    Private m_Ready As Boolean
    Private m_Running As Boolean

    ''' <summary>
    ''' Raised in the lock when a kick arrives while a pass is running; the running pass then makes
    ''' another pass instead of a second loop being started.
    ''' </summary>
    Private m_Again As Boolean
    ''' <summary>
    ''' Set once and never cleared. SendAsync reads it outside the lock with Volatile.Read.
    ''' </summary>
    Private m_Stopped As Boolean
    ''' <summary>
    ''' The last loop started. It is written only in the lock, together with m_Running.
    ''' </summary>
    Private m_Loop As Task

    ''' <summary>
    ''' Builds the ack sender.
    ''' </summary>
    ''' <param name="session">For the <c>Write</c> each ack is sent with.</param>
    ''' <param name="lobbyUri">
    '''   The base URI of the set of alarms, used to read an alarm record that the server sends back.
    ''' </param>
    ''' <param name="tracker">The alarms that OAS knows with their oBIX records, and the queue of
    ''' acks to send.
    ''' </param>
    Friend Sub New(session As IObixTransport, lobbyUri As Uri, tracker As ObixAlarmTracker)
        ArgumentNullException.ThrowIfNull(session, NameOf(session))
        ArgumentNullException.ThrowIfNull(lobbyUri, NameOf(lobbyUri))
        ArgumentNullException.ThrowIfNull(tracker, NameOf(tracker))

        m_Session = session
        m_LobbyUri = lobbyUri
        m_Tracker = tracker
    End Sub

    ''' <summary>
    ''' Lets the queue of acks be sent, and starts a pass.
    ''' </summary>
    Friend Sub Ready()
        SyncLock m_Lock
            m_Ready = True
        End SyncLock

        Kick()
    End Sub

    ''' <summary>
    ''' Starts a pass over the queued acks, or asks the running pass for another one.
    ''' </summary>
    Friend Sub Kick()
        SyncLock m_Lock
            ' Kicks before Ready or after a stop are dropped. Ready kicks on its own, so acks
            ' queued earlier are still sent.
            If m_Stopped OrElse Not m_Ready Then Exit Sub

            If m_Running Then
                ' A pass is still running; tell it to make another pass of the queue.
                m_Again = True
                Exit Sub
            End If

            ' Set in the lock before the task starts, so a second Kick only raises m_Again and
            ' cannot start a second loop.
            m_Running = True
            m_Loop = Task.Run(Function() RunAsync())
        End SyncLock
    End Sub


    ''' <summary>
    ''' Stops sending the queue to the server; the task completes when the loop has stopped.
    ''' </summary>
    Friend Function StopAsync() As Task

        Dim running As Task

        SyncLock m_Lock
            ' A second call waits on the same task as the first.
            If m_Stopped Then Return m_Ended.Task

            m_Stopped = True
            ' Once m_Stopped is set, no Kick starts a new loop, so this is the only loop left to
            ' wait for.
            running = m_Loop
        End SyncLock

        ' If the loop is waiting for the reply of a Write, this frees it.
        m_Stop.Cancel()

        ' Not awaited here. It catches the loop's failure itself, and callers wait on m_Ended
        ' instead.
        FinishAsync(running)

        Return m_Ended.Task
    End Function

    ''' <summary>
    ''' The path of <paramref name="source"/> when it is a full URI with a host; otherwise
    ''' <paramref name="source"/> itself.
    ''' </summary>
    Private Shared Function Shown(source As String) As String
        Dim absolute As Uri = Nothing
        If Uri.TryCreate(source, UriKind.Absolute, absolute) AndAlso absolute.IsAbsoluteUri AndAlso Not String.IsNullOrEmpty(absolute.Host) Then Return absolute.AbsolutePath

        Return source
    End Function

    ''' <summary>
    ''' Takes an ack off the queue <i>for good</i> and records the fact in the log.
    ''' </summary>
    ''' <remarks>
    ''' For when the server has refused the ack, or sending it failed in a way that sending it again
    ''' would not mend. The ack is not put back on the queue.
    ''' </remarks>
    Private Sub RefuseAck(item As ObixAckItem, reason As String)
        m_Tracker.Counters.AckRefused()
        m_Tracker.LogAck(item.AlarmId, item.Key, item.User, "refused, " & reason)
        Warn("ack|" & item.AlarmId & "|refused", "the ack of " & Shown(item.Source) & " failed, " & reason & "; the alarm stays acked in OAS")
    End Sub

    Private Sub Warn(key As String, message As String)
        m_Tracker.WriteLog.Warn(m_Session.InterfaceName, key, message)
    End Sub

    Private Async Function FinishAsync(running As Task) As Task
        Try
            ' running is Nothing when no loop was ever started; the stop then completes at once.
            Await (If(running, Task.CompletedTask)).ConfigureAwait(False)

        Catch ex As Exception
            ' A loop failure is logged here and not rethrown, so m_Ended always completes with
            ' True.
            Warn("ack|failed", "the alarm acks failed: " & ex.GetBaseException().Message)
        Finally
            m_Stop.Dispose()
            m_Ended.TrySetResult(True)
        End Try
    End Function


    Private Async Function RunAsync() As Task
        Dim closing As CancellationToken = m_Stop.Token

        Try
            Do
                SyncLock m_Lock
                    ' Cleared before the acks are taken, so an ack queued after TakeAcks raises
                    ' m_Again again and gets its own pass.
                    m_Again = False
                End SyncLock

                ' Each ack taken here ends up sent, refused and dropped, or in failed to be put
                ' back.
                Dim queue As IReadOnlyList(Of ObixAckItem) = m_Tracker.TakeAcks()

                ' Acks that may be sent again are put back after the pass and wait for the next kick.
                Dim failed As New List(Of ObixAckItem)

                Dim i As Integer = 0
                Do While i < queue.Count

                    ' On stop, the acks not yet sent are put back instead of being lost.
                    If closing.IsCancellationRequested Then
                        failed.AddRange(queue.Skip(i))
                        Exit Do
                    End If

                    Try
                        If Not Await SendAsync(queue(i), closing) Then failed.Add(queue(i))

                    Catch ex As Exception When closing.IsCancellationRequested
                        failed.AddRange(queue.Skip(i))
                        Exit Do

                    Catch ex As Exception
                        ' The ack is dropped; the alarm stays acked in OAS and the failure is logged.
                        RefuseAck(queue(i), ex.Message)
                    End Try

                    i += 1
                Loop

                ' Held acks go back only after the pass, so one is never retried within the same
                ' pass. Putting them back does not by itself start another pass.
                If failed.Count > 0 Then m_Tracker.PutBack(failed)

                ' Make another pass only if a kick arrived during this one.
                SyncLock m_Lock
                    ' Cleared in the same lock that Kick checks, so a kick after this point starts
                    ' a new loop and none is lost.
                    If m_Stopped OrElse Not m_Again Then
                        m_Running = False
                        Exit Do
                    End If
                End SyncLock
            Loop

        Catch
            ' Cleared on an unexpected failure so a later Kick can start a loop again. The failure
            ' stays on m_Loop until StopAsync awaits it.
            SyncLock m_Lock
                m_Running = False
            End SyncLock

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends an <c>obix:AckAlarmIn</c> with the user who acked the alarm, and applies the alarm
    ''' record that the reply carries back.
    ''' </summary>
    ''' <returns>True when the server's answer was final and the ack is not to be sent again; False
    ''' when the ack is to wait to be sent again.</returns>
    Private Async Function SendAsync(item As ObixAckItem, ct As CancellationToken) As Task(Of Boolean)
        Dim lobby As New ObixObjectBuilder(ObixKind.Obj)
        lobby.Is.Add("obix:AckAlarmIn")
        lobby.Children.Add((New ObixObjectBuilder(ObixKind.Str) With {.Name = "ackUser", .Val = item.User}).Build())

        ' closing cancels the wait for this reply when StopAsync is called.
        Dim measured As ObixResponse = Await m_Session.WriteAsync(Net.Http.HttpMethod.Post, item.Record.AckUri.AbsoluteUri, lobby.Build(), ct).ConfigureAwait(False)
        If Not measured.Succeeded Then
            Dim described As String = ObixReplies.Describe(measured)

            If ObixHttpSession.WriteMayRepeat(measured) Then
                ' The server may not have got the ack; send it again later.
                m_Tracker.LogAck(item.AlarmId, item.Key, item.User, "held, " & described)
                Warn("ack|" & item.AlarmId & "|held", "the ack of " & Shown(item.Source) & " did not reach the server, " & described & "; it waits to be sent again")
                Return False
            Else
                ' Refused for good: log it and do not send it again.
                RefuseAck(item, described)
                ' True keeps a refused ack out of failed, so it is never sent again.
                Return True
            End If
        End If

        m_Tracker.Counters.AckSent()
        m_Tracker.LogAck(item.AlarmId, item.Key, item.User, "sent")

        ' The reply may carry the alarm with its new state.
        Dim returnAlarm As ObixObject = measured.Document?.Root?.Child("alarm")
        ' Once stopping, a returned record is no longer applied to the tracker. The ack still
        ' counts as sent.
        If returnAlarm Is Nothing OrElse Volatile.Read(m_Stopped) Then Return True

        Dim failure As String = Nothing

        ' When Read returns Nothing, the record is skipped; the ack has already been counted as
        ' sent.
        Dim refused As ObixAlarmRecord = ObixAlarmRecord.Read(returnAlarm, ObixReplies.BaseOf(measured), m_LobbyUri, failure)
        If refused IsNot Nothing Then m_Tracker.Apply(refused, item.Source)

        Return True
    End Function

End Class
End Namespace
