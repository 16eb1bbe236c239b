Imports System.Collections.Concurrent

Namespace oBIXDriver
''' <summary>
''' The <see cref="IObixAlarmSink"/> that hands an alarm to the engine.
''' </summary>
''' <remarks>
''' <see cref="ToEngine"/> puts an alarm's group into <c><see cref="ModuleCommon.colAlarmGroups"/></c>
''' and the alarm onto <c><see cref="OASAlarms.AlarmsToProcessQueue"/></c>.
'''
''' The alarm time placed on the engine is <i>when it happened at the source</i>
''' (<see cref="ObixAlarmPost.AlarmTime"/>), not when OAS noticed it.
'''
''' Whether the engine holds its times in UTC is decided by the plugin instance. This class asks it
''' each time it converts a time, and keeps no copy of the answer.
''' </remarks>
Friend NotInheritable Class ObixAlarmPosting
    Implements IObixAlarmSink

    Private ReadOnly m_Enqueue As Action(Of ClassAlarmToProcess)
    Private ReadOnly m_Acked As Action(Of String, DateTime)
    Private ReadOnly m_UtcTimes As Func(Of Boolean)

    ''' <summary>
    ''' Gives <paramref name="enqueue"/> the alarm and <paramref name="acked"/> the id and time of an
    ''' alarm that arrives acked. <paramref name="utcTimes"/> is asked each time whether the engine
    ''' holds its times in UTC.
    ''' </summary>
    Friend Sub New(enqueue As Action(Of ClassAlarmToProcess), acked As Action(Of String, DateTime), utcTimes As Func(Of Boolean))
        ArgumentNullException.ThrowIfNull(enqueue, NameOf(enqueue))
        ArgumentNullException.ThrowIfNull(acked, NameOf(acked))
        ArgumentNullException.ThrowIfNull(utcTimes, NameOf(utcTimes))

        m_Enqueue = enqueue
        m_Acked = acked
        m_UtcTimes = utcTimes
    End Sub

    ''' <summary>
    ''' Puts an alarm on the engine's queue.
    ''' </summary>
    Friend Shared Sub ToEngine(alarm As ClassAlarmToProcess)
        ' The check and the add share one lock, so two alarms of the same new group cannot both
        ' add it. The group name is both key and value, and an alarm with no group adds nothing.
        SyncLock colAlarmGroups
            If CStr(alarm.Group) <> "" AndAlso Not colAlarmGroups.ContainsKey(alarm.Group) Then colAlarmGroups.Add(alarm.Group, alarm.Group)
        End SyncLock

        ' The engine may replace AlarmsToProcessQueue. A queue read before the lock can be stale
        ' once the lock is held, so the loop retries until the alarm goes onto the current queue.
        Do
            Dim queue As ConcurrentQueue(Of Object) = OASAlarms.AlarmsToProcessQueue
            SyncLock queue
                ' Only the queue that is still current under its own lock takes the alarm. An
                ' alarm put on a replaced queue would never reach the engine.
                If queue Is OASAlarms.AlarmsToProcessQueue Then
                    queue.Enqueue(alarm)
                    Exit Do
                End If
            End SyncLock
        Loop
    End Sub

    Public Sub Post(alarm As ObixAlarmPost) Implements IObixAlarmSink.Post
        ArgumentNullException.ThrowIfNull(alarm, NameOf(alarm))

        ' The alarm is placed on the engine at the time the source says it happened.
        Dim alarmTimeLocal As DateTime = EngineTime(alarm.AlarmTime)

        ' Both the change time and the alarm time go through EngineTime, so they match the
        ' engine's choice of UTC or local time.
        Dim item As New ClassAlarmToProcess(alarm.AlarmID,
                                                alarm.AlarmType,
                                                alarm.Group,
                                                alarm.Priority,
                                                alarm.Text,
                                                "",
                                                alarm.Active,
                                                alarm.Value,
                                                EngineTime(alarm.ChangeTime),
                                                0,
                                                alarm.Acked,
                                                alarm.ForceNew,
                                                0,
                                                0,
                                                0,
                                                0,
                                                0,
                                                0,
                                                0,
                                                0,
                                                alarm.TagName,
                                                "",
                                                "",
                                                0,
                                                0,
                                                alarm.Document,
                                                "",
                                                True,
                                                alarmTimeLocal)
        ' The alarm is queued before its ack is passed on, so the ack always follows an alarm
        ' already handed to the engine.
        m_Enqueue.Invoke(item)

        ' An alarm that arrives acked is acknowledged in the engine too.
        If alarm.Acked Then m_Acked.Invoke(alarm.AlarmID, alarmTimeLocal)
    End Sub

    ''' <summary>
    ''' Converts a time set by the server to a time held by the local engine.
    ''' </summary>
    Private Function EngineTime(time As DateTimeOffset) As DateTime
        ' Asked on every call, so a change of the engine's setting applies to the next time
        ' converted. For example, 14:00 +02:00 becomes 12:00 UTC, or 13:00 on a machine at UTC+1.
        If m_UtcTimes.Invoke() Then
            Return time.UtcDateTime
        Else
            Return time.LocalDateTime
        End If
    End Function

End Class
End Namespace
