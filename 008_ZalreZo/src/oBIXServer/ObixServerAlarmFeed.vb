Option Explicit On
Option Infer Off

Imports System.Globalization

Namespace oBIXServer

  '''***************************************************************************
  ''' <summary>
  '''   Follows the alarms that match a filter, and optionally one source tag,
  '''   from one poll to the next, and reports the alarms that appeared,
  '''   changed or dropped out since the last look.
  ''' </summary>
  '''***************************************************************************
  Friend NotInheritable Class ObixServerAlarmFeed
    ''' <summary>
    ''' A copy of each held alarm as last seen, by id. When an alarm has left the feed and no longer
    ''' exists, Poll reports it from this entry.
    ''' </summary>
    Private ReadOnly m_Last As New Dictionary(Of String, ObixServerAlarm)(StringComparer.Ordinal)

    'The comparison key of each alarm as last seen, by alarm id.
    '
    Private ReadOnly m_Keys As New Dictionary(Of String, String)(StringComparer.Ordinal)

    '''***********************************************************************
    ''' <summary>
    '''   Gets the filter this feed applies.
    ''' </summary>
    '''***********************************************************************
    Friend ReadOnly Property Filter As ObixServerAlarmFilter

    '''***********************************************************************
    ''' <summary>
    '''   Gets the source tag whose alarms this feed follows, or Nothing for
    '''   the alarms of all tags.
    ''' </summary>
    '''***********************************************************************
    Friend ReadOnly Property SourceTag As String

    '''***********************************************************************
    ''' <summary>
    '''   Creates a feed for this filter and source tag.
    ''' </summary>
    '''***********************************************************************
    Friend Sub New(ByVal filter As ObixServerAlarmFilter, ByVal sourceTag As String)

      ArgumentNullException.ThrowIfNull(filter, NameOf(filter))

      Me.Filter = filter
      Me.SourceTag = sourceTag

    End Sub

    '''***********************************************************************
    ''' <summary>
    '''   Returns whether an alarm belongs to this feed: of its source tag, if
    '''   any, and matching the filter's state filters, leaving the time range
    '''   aside.
    ''' </summary>
    '''***********************************************************************
    Friend Function Holds(ByVal alarm As ObixServerAlarm) As Boolean

      ' SourceTag is matched exactly, case included. The time range is not applied here, so an
      ' alarm does not leave the feed by moving outside it; only Prime applies the range.
      If (alarm Is Nothing) Then
        Return False
      ElseIf (SourceTag IsNot Nothing) AndAlso
             (Not String.Equals(alarm.SourceTag, SourceTag, StringComparison.Ordinal)) Then
        Return False
      End If

      Return Filter.MatchesState(alarm)
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Takes the first reading of the alarms, remembers those the feed holds,
    '''   and returns those that match the whole filter, oldest first, up to the
    '''   filter's limit.
    ''' </summary>
    '''***********************************************************************
    Friend Function Prime(ByVal alarms As IReadOnlyList(Of ObixServerAlarm)) As IReadOnlyList(Of ObixServerAlarm)
      Dim held As List(Of ObixServerAlarm), given As List(Of ObixServerAlarm)

      ArgumentNullException.ThrowIfNull(alarms, NameOf(alarms))

      ' Every held alarm is remembered, including those outside the time range or beyond the
      ' limit, so the first Poll does not report them as new.
      held = HeldOf(alarms)
      Remember(held)

      given = held.Where(Function(alarm) Filter.Matches(alarm)).ToList()

      'No more than the filter's limit.
      '
      If Filter.Limit.HasValue AndAlso (given.Count > Filter.Limit.Value) Then
        ' With a limit of 2 and 5 matching alarms, RemoveRange(2, 3) keeps the first two in Oldest
        ' order. CInt cannot overflow, because the limit is below given.Count here.
        given.RemoveRange(CInt(Filter.Limit.Value), given.Count - CInt(Filter.Limit.Value))
      End If

      Return given
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Takes the next reading of the alarms and returns, oldest first, the
    '''   alarms that appeared or changed since the last look, and those that
    '''   dropped out of the feed.  With refresh, unchanged alarms are returned
    '''   too.  events is set to the number of new, changed and dropped alarms.
    ''' </summary>
    '''***********************************************************************
    Friend Function Poll(ByVal alarms As IReadOnlyList(Of ObixServerAlarm),
                         ByVal now As DateTimeOffset, ByVal refresh As Boolean,
                         ByRef events As Integer) As IReadOnlyList(Of ObixServerAlarm)
      Dim held As List(Of ObixServerAlarm), current As HashSet(Of String), given As List(Of ObixServerAlarm),
        count As Integer, existing As Dictionary(Of String, ObixServerAlarm), last As ObixServerAlarm,
        key As String

      ArgumentNullException.ThrowIfNull(alarms, NameOf(alarms))

      ' Poll applies neither the time range nor the limit.
      held = HeldOf(alarms)
      current = New HashSet(Of String)(StringComparer.Ordinal)
      given = New List(Of ObixServerAlarm)()
      count = 0

      For Each alarm As ObixServerAlarm In held
        Call current.Add(alarm.Id)

        'A new alarm, or one whose key has changed, is an event.
        '
        If (Not m_Keys.TryGetValue(alarm.Id, key)) OrElse (Not String.Equals(key, KeyOf(alarm), StringComparison.Ordinal)) Then
          Call given.Add(alarm)

          count += 1
        ElseIf refresh Then

          'On refresh an unchanged alarm is given again, but not counted as an event.
          '
          Call given.Add(alarm)
        End If
      Next alarm

      existing = New Dictionary(Of String, ObixServerAlarm)(StringComparer.Ordinal)

      ' This is built from every alarm given, not only the held ones. An alarm that still exists
      ' but no longer matches the feed is therefore given in its present state. For a repeated id
      ' the first one is kept.
      For Each alarm As ObixServerAlarm In alarms
        If (alarm Is Nothing) OrElse existing.ContainsKey(alarm.Id) Then
          Continue For
        End If

        Call existing.Add(alarm.Id, alarm)
      Next alarm

      'An alarm that has dropped out of the feed is given in its present state if it still
      'exists, otherwise as it was last seen, cleared and acknowledged.
      '
      For Each entry As KeyValuePair(Of String, ObixServerAlarm) In m_Last
        If current.Contains(entry.Key) Then
          Continue For
        End If

        last = Nothing

        Call given.Add(If(existing.TryGetValue(entry.Key, last), last, Ended(entry.Value, now)))

        count += 1
      Next entry

      ' This must come after the loop over m_Last, because it clears m_Last. A dropped alarm is
      ' forgotten here, so it is reported in one poll only.
      Call Remember(held)

      given.Sort(AddressOf ObixServerAlarms.Oldest)

      events = count

      Return given
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Returns the alarms this feed holds, each id once, oldest first.
    ''' </summary>
    '''***********************************************************************
    Private Function HeldOf(ByVal alarms As IReadOnlyList(Of ObixServerAlarm)) As List(Of ObixServerAlarm)
      Dim results As List(Of ObixServerAlarm), ids As HashSet(Of String)

      results = New List(Of ObixServerAlarm)()
      ids = New HashSet(Of String)(StringComparer.Ordinal)

      For Each alarm As ObixServerAlarm In alarms
        ' ids.Add returns False for an id seen before, so the first held alarm with each id is
        ' kept, in input order, before sorting.
        If Holds(alarm) AndAlso ids.Add(alarm.Id) Then
          Call results.Add(alarm)
        End If
      Next alarm

      results.Sort(AddressOf ObixServerAlarms.Oldest)

      Return results
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Remembers copies of the held alarms and their keys for the next look.
    ''' </summary>
    '''***********************************************************************
    Private Sub Remember(ByVal held As IEnumerable(Of ObixServerAlarm))

      m_Last.Clear()
      m_Keys.Clear()

      For Each alarm As ObixServerAlarm In held
        ' Add cannot meet a repeated id, because HeldOf keeps each id once. The results of Copy
        ' are stored rather than the caller's objects.
        Call m_Last.Add(alarm.Id, alarm.Copy())
        Call m_Keys.Add(alarm.Id, KeyOf(alarm))
      Next alarm

    End Sub

    '''***********************************************************************
    ''' <summary>
    '''   Returns a copy of an alarm that no longer exists, cleared and
    '''   acknowledged at now where it was not already.
    ''' </summary>
    '''***********************************************************************
    Private Shared Function Ended(ByVal last As ObixServerAlarm, ByVal now As DateTimeOffset) As ObixServerAlarm
      Dim snapshot As ObixServerAlarm

      snapshot = last.Copy()

      ' Times are set only where the state changes, so an alarm that was already cleared or
      ' acknowledged keeps its own times.
      If snapshot.Active Then
        snapshot.Active = False
        snapshot.ClearedTime = now
      End If

      If (Not snapshot.Acked) Then
        snapshot.Acked = True
        snapshot.AckedTime = now
        snapshot.AckedUser = ""
      End If

      Return snapshot
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Returns a key of an alarm's fields, so that a change in any of them
    '''   can be seen.  Cleared fields count only for an inactive alarm, and
    '''   acknowledged fields only for an acknowledged one.
    ''' </summary>
    '''***********************************************************************
    Friend Shared Function KeyOf(ByVal alarm As ObixServerAlarm) As String
      Dim invariant As CultureInfo, cleared As Boolean, acked As Boolean

      ArgumentNullException.ThrowIfNull(alarm, NameOf(alarm))

      invariant = CultureInfo.InvariantCulture
      ' Cleared and acknowledged fields are left out while they do not apply. Leftover values on
      ' an active or unacknowledged alarm then cannot show as a change.
      cleared = Not alarm.Active
      acked = alarm.Acked

      ' Chr(31) separates the fields so that neighbouring fields cannot run together, as "ab","c"
      ' would with "a","bc". "R" keeps every digit of a value. Times go in as UTC ticks, so the
      ' same instant in another offset is no change.
      Return String.Join(Chr(31), New String() {
        alarm.Id, alarm.Type, alarm.Group, alarm.Priority.ToString(invariant), alarm.Text,
        alarm.Active.ToString(), alarm.Acked.ToString(),
        alarm.Value.ToString("R", invariant), alarm.Limit.ToString("R", invariant),
        If(cleared, alarm.ClearedValue.ToString("R", invariant), ""),
        alarm.Comment,
        If(acked, alarm.AckedUser, ""),
        TicksOf(alarm.AlarmTime),
        If(cleared, TicksOf(alarm.ClearedTime), ""),
        If(acked, TicksOf(alarm.AckedTime), ""),
        alarm.SourceTag})
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Returns the UTC ticks of an instant, or "" for none.
    ''' </summary>
    '''***********************************************************************
    Private Shared Function TicksOf(ByVal instant As DateTimeOffset?) As String
      If (Not instant.HasValue) Then
        Return ""
      End If

      Return instant.Value.UtcTicks.ToString(CultureInfo.InvariantCulture)
    End Function

  End Class

End Namespace
