Option Explicit On
Option Infer Off

Imports System.Globalization
Imports ZalreZo.oBIXCore

Namespace oBIXServer

  '''***************************************************************************
  ''' <summary>
  '''   An oBIX alarm filter: a limit, a time range given by start and end, and
  '''   the system's own filters on group, priority, type, active state and
  '''   acknowledged state.
  ''' </summary>
  '''***************************************************************************
  Friend NotInheritable Class ObixServerAlarmFilter

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets the largest number of alarms given, or Nothing for no limit.
    ''' </summary>
    '''***********************************************************************
    Friend Property Limit As Long?

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets the earliest alarm time given, or Nothing for no bound.
    ''' </summary>
    '''***********************************************************************
    Friend Property Start As DateTimeOffset?

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets the latest alarm time given, or Nothing for no bound.
    ''' </summary>
    '''***********************************************************************
    Friend Property [End] As DateTimeOffset?

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets the alarm group this filters by, or Nothing for any.
    '''   Compared case-insensitively.
    ''' </summary>
    '''***********************************************************************
    Friend Property Group As String

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets the lowest priority given, inclusive, or Nothing for no
    '''   lower bound.
    ''' </summary>
    '''***********************************************************************
    Friend Property MinPriority As Long?

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets the highest priority given, inclusive, or Nothing for no
    '''   upper bound.
    ''' </summary>
    '''***********************************************************************
    Friend Property MaxPriority As Long?

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets the alarm types this filters by, or Nothing for any.
    '''   Compared case-insensitively.
    ''' </summary>
    '''***********************************************************************
    Friend Property Types As IReadOnlyList(Of String)

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets whether only active or only inactive alarms are given,
    '''   or Nothing for both.
    ''' </summary>
    '''***********************************************************************
    Friend Property Active As Boolean?

    '''***********************************************************************
    ''' <summary>
    '''   Gets or sets whether only acknowledged or only unacknowledged alarms
    '''   are given, or Nothing for both.
    ''' </summary>
    '''***********************************************************************
    Friend Property Acked As Boolean?

    '''***********************************************************************
    ''' <summary>
    '''   Reads a filter out of a request body.  The recognised elements are
    '''   limit, start and end, and the system's own oas_group, oas_minPriority,
    '''   oas_maxPriority, oas_types, oas_active and oas_acked.  Returns Nothing
    '''   and sets failure when an element is malformed.
    ''' </summary>
    '''***********************************************************************
    Friend Shared Function Read(ByVal body As ObixObject, ByVal zone As TimeZoneInfo,
                                ByRef failure As String) As ObixServerAlarmFilter
      ' Each reader sets its out value to Nothing before it looks. That lets number, instant and
      ' state be reused for each element without carrying an earlier value over.
      Dim filter As ObixServerAlarmFilter, number As Long?, instant As DateTimeOffset?,
        groupName As String, state As Boolean?
      failure = Nothing

      filter = New ObixServerAlarmFilter()

      If (body Is Nothing) Then
        Return filter
      End If

      If (body.Kind <> ObixKind.Obj) Then
        failure = "The body is " & ObixKinds.ToName(body.Kind) & ", but the filter is an obj."

        Return Nothing
      End If

      'A null obj is no filter at all.
      '
      If (body.IsNull) Then
        Return filter
      End If

      ' Elements are read in this fixed order, and the first bad one ends the read. Failure
      ' therefore names the earliest malformed element in this order.
      If (Not IntOf(body, "limit", number, failure)) Then
        Return Nothing
      ElseIf (number.HasValue AndAlso (number.Value < 0)) Then
        failure = "The limit may not be less than zero."

        Return Nothing
      End If

      filter.Limit = number

      If (Not AbstimeOf(body, "start", zone, instant, failure)) Then
        Return Nothing
      End If

      filter.Start = instant

      If (Not AbstimeOf(body, "end", zone, instant, failure)) Then
        Return Nothing
      End If

      ' Start and End are not compared with each other. With Start after End, Matches lets no
      ' alarm through.
      filter.End = instant
      groupName = Nothing

      ' A str with no val gives an empty group. That is a real filter, unlike an oas_group that is
      ' left out or null.
      If (Not StrOf(body, "oas_group", groupName, failure)) Then
        Return Nothing
      End If

      filter.Group = groupName

      If (Not IntOf(body, "oas_minPriority", number, failure)) Then
        Return Nothing
      End If

      filter.MinPriority = number

      If (Not IntOf(body, "oas_maxPriority", number, failure)) Then
        Return Nothing
      End If

      ' MinPriority above MaxPriority is kept as well, and then no alarm matches.
      filter.MaxPriority = number

      ' An oas_types list that is empty, or that holds only null strs, sets Types to an empty list
      ' rather than Nothing, and an empty list matches no alarm at all.
      If (Not TypesOf(body, filter, failure)) Then
        Return Nothing
      ElseIf (Not BoolOf(body, "oas_active", state, failure)) Then
        Return Nothing
      End If

      filter.Active = state

      If (Not BoolOf(body, "oas_acked", state, failure)) Then
        Return Nothing
      End If

      filter.Acked = state

      Return filter
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Returns whether an alarm lies within the time range and matches the
    '''   state filters.  An alarm without a time is outside any range.
    ''' </summary>
    '''***********************************************************************
    Friend Function Matches(ByVal alarm As ObixServerAlarm) As Boolean
      ArgumentNullException.ThrowIfNull(alarm, NameOf(alarm))

      ' Both bounds are inclusive. An alarm without a time fails only when a bound is set; with
      ' neither bound it is judged on its state alone.
      If Start.HasValue OrElse [End].HasValue Then
        If (Not alarm.AlarmTime.HasValue) Then
          Return False
        End If

        ' DateTimeOffset compares instants, so 10:00+02:00 and 08:00Z count as equal whatever
        ' offsets the alarm and the bound carry.
        If Start.HasValue AndAlso (alarm.AlarmTime.Value < Start.Value) Then
          Return False
        End If

        If [End].HasValue AndAlso (alarm.AlarmTime.Value > [End].Value) Then
          Return False
        End If
      End If

      Return MatchesState(alarm)
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Returns whether an alarm matches the group, priority, type, active and
    '''   acknowledged filters, leaving the time range aside.
    ''' </summary>
    '''***********************************************************************
    Friend Function MatchesState(ByVal alarm As ObixServerAlarm) As Boolean
      Dim found As Boolean

      ArgumentNullException.ThrowIfNull(alarm, NameOf(alarm))

      ' Group and types are compared ignoring case, whereas ObixServerAlarmFeed compares the
      ' source tag exactly.
      If (Group IsNot Nothing) AndAlso
         (Not String.Equals(alarm.Group, Group, StringComparison.OrdinalIgnoreCase)) Then
        Return False
      End If

      If MinPriority.HasValue AndAlso (alarm.Priority < MinPriority.Value) Then
        Return False
      End If

      If MaxPriority.HasValue AndAlso (alarm.Priority > MaxPriority.Value) Then
        Return False
      End If

      If (Types IsNot Nothing) Then
        found = False

        For Each typeName As String In Types
          If String.Equals(alarm.Type, typeName, StringComparison.OrdinalIgnoreCase) Then
            found = True

            Exit For
          End If
        Next typeName

        If (Not found) Then
          Return False
        End If
      End If

      If Active.HasValue AndAlso (alarm.Active <> Active.Value) Then
        Return False
      End If

      If Acked.HasValue AndAlso (alarm.Acked <> Acked.Value) Then
        Return False
      End If

      Return True
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Gets the child of the body with this name.  Returns False and sets
    '''   failure when the child is of another kind; a missing or null child
    '''   comes back as Nothing.
    ''' </summary>
    '''***********************************************************************
    Friend Shared Function ChildOf(ByVal body As ObixObject, ByVal name As String,
                                   ByVal kind As ObixKind, ByRef child As ObixObject,
                                   ByRef failure As String) As Boolean
      ' Read only calls the readers with a body that is not Nothing.
      child = body.Child(name)

      ' The kind is checked before IsNull, so a null child of the wrong kind is still a failure
      ' and is not treated as an absent element.
      If (child Is Nothing) Then
        Return True
      ElseIf (child.Kind <> kind) Then
        failure = "The filter's " & name & " is " & ObixKinds.ToName(child.Kind) & ", but it is " &
          ObixKinds.ToName(kind) & "."

        Return False
      End If

      'A null child counts as no child.
      '
      If (child.IsNull) Then
        child = Nothing
      End If

      Return True
    End Function

    ''' <summary>
    '''   Sets the failure for an element whose value is not of its kind.
    ''' </summary>
    Private Shared Function NotOfKind(ByVal name As String, ByVal kind As ObixKind,
                                      ByRef failure As String) As Boolean
      Dim article As String

      ' Abstime and Int take "an" and the other kinds take "a". The result is always False, so a
      ' reader can return it as its own.
      article = If((kind = ObixKind.Abstime) OrElse (kind = ObixKind.Int), "an ", "a ")
      failure = "The filter's " & name & " is not " & article & ObixKinds.ToName(kind) & "."

      Return False
    End Function

    ''' <summary>
    '''   Reads the int element of this name into number, Nothing when absent.
    ''' </summary>
    Friend Shared Function IntOf(ByVal body As ObixObject, ByVal name As String,
                                 ByRef number As Long?, ByRef failure As String) As Boolean
      Dim field As ObixObject

      number = Nothing
      field = Nothing

      If (Not ChildOf(body, name, ObixKind.Int, field, failure)) Then
        Return False
      ElseIf (field Is Nothing) Then
        Return True
      End If

      ' An int that is present and not null, but whose value cannot be read, is a failure and not
      ' an absent element.
      number = field.IntValue

      Return If(number.HasValue, True, NotOfKind(name, ObixKind.Int, failure))
    End Function

    ''' <summary>
    '''   Reads the bool element of this name into state, Nothing when absent.
    ''' </summary>
    Private Shared Function BoolOf(ByVal body As ObixObject, ByVal name As String,
                                   ByRef state As Boolean?, ByRef failure As String) As Boolean
      Dim field As ObixObject

      state = Nothing
      field = Nothing

      If (Not ChildOf(body, name, ObixKind.Bool, field, failure)) Then
        Return False
      ElseIf (field Is Nothing) Then
        Return True
      End If

      state = field.BoolValue

      Return If(state.HasValue, True, NotOfKind(name, ObixKind.Bool, failure))
    End Function

    ''' <summary>
    '''   Reads the str element of this name into text, Nothing when absent.
    ''' </summary>
    Friend Shared Function StrOf(ByVal body As ObixObject, ByVal name As String,
                                 ByRef text As String, ByRef failure As String) As Boolean
      Dim field As ObixObject

      text = Nothing
      field = Nothing

      If (Not ChildOf(body, name, ObixKind.Str, field, failure)) Then
        Return False
      End If

      If (field IsNot Nothing) Then
        ' Unlike the other readers, a present str never fails; a missing val becomes "".
        text = If(field.Val, "")
      End If

      Return True
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Reads the abstime element of this name into instant, Nothing when
    '''   absent, for example
    '''   <example>
    '''     <code lang="xml">
    '''       &lt;abstime name="start" val="2024-06-03T14:32:07.123Z"/&gt;
    '''     </code>
    '''   </example>
    '''   A time without a zone is taken in zone.
    ''' </summary>
    '''***********************************************************************
    Friend Shared Function AbstimeOf(ByVal body As ObixObject, ByVal name As String,
                                     ByVal zone As TimeZoneInfo, ByRef instant As DateTimeOffset?,
                                     ByRef failure As String) As Boolean
      Dim field As ObixObject, text As String

      instant = Nothing
      field = Nothing

      If (Not ChildOf(body, name, ObixKind.Abstime, field, failure)) Then
        Return False
      ElseIf (field Is Nothing) Then
        Return True
      End If

      ' A present abstime with no val gives Nothing, which ParseAbstime rejects, so it becomes a
      ' failure.
      text = field.Val
      instant = ParseAbstime(text, zone)

      Return If(instant.HasValue, True, NotOfKind(name, ObixKind.Abstime, failure))
    End Function

    ''' <summary>
    '''   Reads the oas_types list of this filter, each item a str, into Types.
    ''' </summary>
    Private Shared Function TypesOf(ByVal body As ObixObject, ByVal filter As ObixServerAlarmFilter,
                                    ByRef failure As String) As Boolean
      Dim field As ObixObject, items As List(Of String)

      field = Nothing

      If (Not ChildOf(body, "oas_types", ObixKind.List, field, failure)) Then
        Return False
      ElseIf (field Is Nothing) Then
        Return True
      End If

      items = New List(Of String)()

      For Each child As ObixObject In field.Children
        ' Any item that is not a str fails the whole filter, even a null one, because the kind is
        ' checked first.
        If (child.Kind <> ObixKind.Str) Then
          failure = "The filter's oas_types holds " & ObixKinds.ToName(child.Kind) & ", but each type is str."

          Return False
        End If

        'A null str is skipped.
        '
        If (Not child.IsNull) Then
          items.Add(If(child.Val, ""))
        End If
      Next child

      filter.Types = items

      Return True
    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Parses an ISO 8601 date and time.  A time ending in Z or carrying an
    '''   offset is read as given; one without either is taken in zone, or in
    '''   UTC when zone is Nothing.  Returns Nothing when the text cannot be read.
    ''' </summary>
    '''***********************************************************************
    Friend Shared Function ParseAbstime(ByVal text As String,
                                        ByVal zone As TimeZoneInfo) As DateTimeOffset?
      Dim value As String, body As String, instant As DateTimeOffset, parsed As DateTime,
        wire As TimeZoneInfo

      If (text Is Nothing) Then
        Return Nothing
      End If

      ' The shortest text accepted is a date and time to the second: 19 characters with T at index
      ' 10, as in 2024-06-03T14:32:07. A date alone or a lower-case t is refused here. Only the
      ' length and the T are checked here, and the parse below checks the digits.
      value = text.Trim()

      'At least a full date and time, with a T between them.
      '
      If (value.Length() < 19) OrElse (value(10) <> "T"c) Then
        Return Nothing
      End If

      ' Only the part after T is searched for a sign, because the date part always holds hyphens.
      ' A Z, + or - there means the text carries its own zone, so 14:32:07+02:00 is read as given,
      ' which is 12:32:07 UTC.
      body = value.Substring(11)

      'A time with Z or an offset carries its own zone.
      '
      If body.EndsWith("Z", StringComparison.Ordinal) OrElse body.Contains("+"c) OrElse
         body.Contains("-"c) Then
        If DateTimeOffset.TryParse(value, CultureInfo.InvariantCulture,
                                   DateTimeStyles.AllowWhiteSpaces, instant) Then
          Return instant
        End If

        Return Nothing
      End If

      'A time without a zone is taken in the given zone.
      '
      If (Not DateTime.TryParse(value, CultureInfo.InvariantCulture,
                                DateTimeStyles.AllowWhiteSpaces, parsed)) Then
        Return Nothing
      End If

      ' The DateTimeOffset constructor refuses an offset that does not fit a Local or Utc kind.
      ' Clearing the kind lets the zone's offset be used whatever it is.
      parsed = DateTime.SpecifyKind(parsed, DateTimeKind.Unspecified)
      ' With a zone of UTC+01:00, 2024-01-15T08:00:00 becomes 08:00+01:00, which is 07:00 UTC.
      ' With zone Nothing it is 08:00 UTC.
      wire = If(zone, TimeZoneInfo.Utc)

      Return New DateTimeOffset(parsed, wire.GetUtcOffset(parsed))
    End Function

  End Class

End Namespace
