Option Explicit On
Option Strict On
Imports System.Globalization

Namespace oBIXServer

  '===============================================================================================================
  '===============================================================================================================
  '
  '    CLASS: ObixServerAlarmMirror
  '
  ' A subscription's copy of the engine's active alarm set.  The packets drained from an
  ' engine alarm subscription are replayed into a table keyed by the alarm's unique Id,
  ' so that it holds the alarms that are live now.  A full packet replaces the whole
  ' set, a change packet patches it, and a row whose text is "DELETEALARM" removes the
  ' alarm.
  '
  ' Each packet names its own version, type and row count.  The version gives the number
  ' of columns per row; the columns are read by their position within the row.
  '
  ' Each alarm keeps the tag its polling comes from, resolved once when it first arrives.
  '
  ' PUBLIC methods:
  ' Reset            - Discards the mirror and its primed state, so the next apply
  '                    rebuilds the set from a fresh full packet.
  ' Alarms           - A copy of the live alarms, to be converted to obix:Alarm.
  ' Matching         - The live alarms the predicate keeps, as copies.
  ' Any              - Whether the predicate keeps one live alarm.
  ' Apply            - Replays a drained batch of packets into the mirror.
  ' ApplyPacket      - Replays one packet argument array into the mirror.
  ' FieldsPerAlarm   - The wire version's column count per alarm table row.
  ' Primed           - Whether a full packet has been applied.
  '
  '===============================================================================================================
  '===============================================================================================================
  Friend NotInheritable Class ObixServerAlarmMirror
    '
    '===============================================================================================================
    '  DECLARATIONS
    '===============================================================================================================
    '
    ' A packet begins with five header items: the version is the first, the packet's type
    ' the third and the row count the fourth.  The rows follow.
    '
    Private Const HeaderRows As Integer = 5
    '
    ' A packet's type: the whole set, or a change.
    '
    Private Const FullPacket As Integer = 0
    Private Const ChangePacket As Integer = 1
    '
    ' The text the engine writes in a row as an alarm leaves the active set.  The mirror
    ' removes such an alarm.
    '
    Friend Const DeletedText As String = "DELETEALARM"
    '
    '===============================================================================================================
    '  DECLARATIONS - Private
    '===============================================================================================================
    '
    ' The live alarms, materialised, keyed by their unique Id.
    '
    Private ReadOnly m_Rows As Dictionary(Of String, ObixServerAlarm)
    '
    ' Whether a full packet has been applied, so the set is the whole set.
    '
    Private m_Primed As Boolean
    '
    '===============================================================================================================
    '================================= START OF METHODS =========================================================
    '===============================================================================================================
    '
    '===============================================================================================================
    '    SUB-PROCEDURE: ObixServerAlarmMirror (Constructor)
    '===============================================================================================================
    '
    Public Sub New()
      '
      '~~~ Begin with an empty set.
      '
      m_Rows = New Dictionary(Of String, ObixServerAlarm)(StringComparer.Ordinal)
    End Sub
    '
    '===============================================================================================================
    '    PROPERTY: Primed (Read Only)
    '===============================================================================================================
    '
    ' True once a full packet has been applied.
    '
    Friend ReadOnly Property Primed As Boolean
      Get
        Return m_Primed
      End Get
    End Property
    '
    '===============================================================================================================
    '    SUB-PROCEDURE: Reset
    '===============================================================================================================
    '
    ' Discards the gathered set and the primed state: the next full packet applied builds
    ' the set anew.
    '
    Friend Sub Reset()
      '
      '~~~ Clear the set, then the primed flag.
      '
      m_Rows.Clear()
      ' Change packets applied after a reset patch the empty set, but Primed stays false until a
      ' full packet arrives.
      m_Primed = False
    End Sub
    '
    '===============================================================================================================
    '    FUNCTION: Alarms
    '===============================================================================================================
    '
    ' Returns the live alarms as copies, so that the caller may read them while the
    ' mirror is applied to again.
    '
    Friend Function Alarms() As IReadOnlyList(Of ObixServerAlarm)
      '
      '~~~ Copy the set out: the alarms' objects belong to the mirror.
      '
      Dim Rows As New List(Of ObixServerAlarm)(m_Rows.Count)
      '
      For Each Held As ObixServerAlarm In m_Rows.Values
        ' Each alarm is copied, so a caller may change what it gets back without touching the
        ' mirror.
        Rows.Add(Held.Copy())
      Next Held
      '
      Return Rows
    End Function
    '
    '===============================================================================================================
    '    FUNCTION: Matching
    '===============================================================================================================
    '
    ' Returns, as copies, the live alarms the predicate keeps.
    '
    Friend Function Matching(match As Func(Of ObixServerAlarm, Boolean)) As List(Of ObixServerAlarm)
      '
      '~~~ Copy out the kept alarms only.
      '
      ArgumentNullException.ThrowIfNull(match, NameOf(match))
      Dim Held As New List(Of ObixServerAlarm)()
      '
      For Each Path As ObixServerAlarm In m_Rows.Values
        ' The predicate is given the held alarm itself; only the alarms it keeps are copied.
        If match(Path) Then Held.Add(Path.Copy())
      Next Path
      '
      Return Held
    End Function
    '
    '===============================================================================================================
    '    FUNCTION: Any
    '===============================================================================================================
    '
    ' Returns whether the predicate keeps one of the live alarms.
    '
    Friend Function Any(match As Func(Of ObixServerAlarm, Boolean)) As Boolean
      ArgumentNullException.ThrowIfNull(match, NameOf(match))
      '
      For Each Path As ObixServerAlarm In m_Rows.Values
        ' Stops at the first kept alarm and copies nothing.
        If match(Path) Then Return True
      Next Path
      '
      Return False
    End Function
    '
    '===============================================================================================================
    '    SUB-PROCEDURE: Apply
    '===============================================================================================================
    '
    ' Replays the drained items, from the third on, into the mirror.
    '
    Friend Sub Apply(drained() As Object, utc As Boolean, zone As TimeZoneInfo,
                     sourceOf As Func(Of String, String))
      '
      '~~~ Pass each packet on in order; an item that is not an argument array is ignored.
      '
      ArgumentNullException.ThrowIfNull(sourceOf, NameOf(sourceOf))

      ' A missing batch leaves the set and the primed state as they are.
      If drained Is Nothing Then Exit Sub

      ' The first two drained items are never replayed; a batch of two items or fewer applies
      ' nothing.
      For Cursor As Integer = 2 To drained.Length - 1
        Dim Arguments As Object() = TryCast(drained(Cursor), Object())
        ' Packets are applied in drained order, since a change packet patches whatever the earlier
        ' packets left.
        If Arguments IsNot Nothing Then ApplyPacket(Arguments, utc, zone, sourceOf)
      Next Cursor
    End Sub
    '
    '===============================================================================================================
    '    SUB-PROCEDURE: ApplyPacket
    '===============================================================================================================
    '
    ' Materialises the packet's rows into the mirror; columns not read are passed by.
    '
    Friend Sub ApplyPacket(packet() As Object, utc As Boolean, zone As TimeZoneInfo,
                           sourceOf As Func(Of String, String))
      '
      '~~~ The header occupies the first five items, of which the version, type and row
      '    count are wanted.
      '
      ArgumentNullException.ThrowIfNull(packet, NameOf(packet))
      ArgumentNullException.ThrowIfNull(sourceOf, NameOf(sourceOf))
      ' A packet too short to hold its header is passed by, and the mirror is left unchanged.
      If packet.Length < ObixServerAlarmMirror.HeaderRows Then Exit Sub
      '
      '~~~ Read the packet's version, type, and rows; a packet of another type, under a
      '    version with too few columns for the contents read below, or with rows the
      '    packet does not carry, is not used.
      '
      Dim Version As Integer = IntOf(packet(0))
      ' IntOf gives -1 for a non-numeric item, so a bad type, count or version fails the checks
      ' below.
      Dim Type As Integer = IntOf(packet(2))
      Dim Count As Integer = IntOf(packet(3))
      '
      Dim FieldCount As Integer
      '
      If Type <> FullPacket AndAlso Type <> ChangePacket Then Exit Sub

      FieldCount = FieldsPerAlarm(Version)
      ' Columns up to 17 are read, so versions below 5 (13 to 15 columns) are refused whole. The
      ' packet must also carry every row it claims: version 6 with 3 rows needs 5 + 3 * 20 = 65
      ' items.
      If FieldCount < 18 OrElse Count < 0 OrElse packet.Length < HeaderRows + (Count * FieldCount) Then Exit Sub
      '
      '~~~ A full packet is the whole set, so the mirror is discarded; the previous set
      '    is kept to the foot of the packet, the source of any row added again.
      '
      Dim Previous As Dictionary(Of String, ObixServerAlarm) = Nothing

      If Type = ObixServerAlarmMirror.FullPacket Then
        ' The copy is taken before clearing, so alarms repeated by the full packet keep their
        ' source tag and need no new lookup.
        Previous = New Dictionary(Of String, ObixServerAlarm)(m_Rows, StringComparer.Ordinal)
        m_Rows.Clear()
        ' Primed is set even for zero rows: an empty full packet means no alarm is live.
        m_Primed = True
      End If
      '
      '~~~ Read each row into the alarm held under its Id; a row whose text marks a
      '    removal discards the held alarm.
      '
      For Row As Integer = 0 To Count - 1
        ' Row 2 under version 6 starts at 5 + 2 * 20 = 45, and its last column read is at 62.
        Dim At As Integer = HeaderRows + (Row * FieldCount)
        ' StringOf never returns Nothing, so the length test below cannot fail on a null.
        Dim Id As String = StringOf(packet(At + 0))
        '
        '~~~ An alarm with no Id cannot be distinguished, and is not held.
        '
        If Id.Length = 0 Then Continue For
        '
        If StringOf(packet(At + 4)) = ObixServerAlarmMirror.DeletedText Then
          ' Removing an Id not held does nothing; within a full packet a deleted row is simply not
          ' added.
          m_Rows.Remove(Id)
        Else
          ' The source of an alarm already held stands; of an alarm held before a full
          ' packet, the previous set gives it; and it is otherwise resolved, once.
          Dim Held As ObixServerAlarm = Nothing
          Dim SourceTag As String

          ' The current set is searched first, then the set held before a full packet.
          If Not m_Rows.TryGetValue(Id, Held) AndAlso Previous IsNot Nothing Then Previous.TryGetValue(Id, Held)

          If Held Is Nothing Then
            ' sourceOf is called only for an alarm not held before; a null answer is kept as empty
            ' text.
            SourceTag = If(sourceOf(Id), "")  '.............................................................  Which tag's polling feeds the alarm?
          Else
            SourceTag = Held.SourceTag  '...................................................................  Which tag's polling fed it?
          End If

          ' The whole alarm is replaced. If an Id repeats within a packet, the later row wins but
          ' keeps the first row's source tag. Columns 7, 14, 16 and any past 17 are not read.
          m_Rows(Id) = New ObixServerAlarm With {
            .Id = Id,
            .Type = StringOf(packet(At + 1)),
            .Group = StringOf(packet(At + 2)),
            .Priority = IntOf(packet(At + 3)),
            .Text = StringOf(packet(At + 4)),
            .Active = BoolOf(packet(At + 5)),
            .Acked = BoolOf(packet(At + 6)),
            .Value = DoubleOf(packet(At + 8)),
            .ClearedValue = DoubleOf(packet(At + 9)),
            .AlarmTime = TimeOf(packet(At + 10), utc, zone),
            .ClearedTime = TimeOf(packet(At + 11), utc, zone),
            .AckedTime = TimeOf(packet(At + 12), utc, zone),
            .AckedUser = StringOf(packet(At + 13)),
            .Limit = DoubleOf(packet(At + 15)),
            .Comment = StringOf(packet(At + 17)),
            .SourceTag = SourceTag
          }
        End If

      Next Row
    End Sub
    '
    '===============================================================================================================
    '    FUNCTION: FieldsPerAlarm
    '===============================================================================================================
    '
    ' Returns the column count per row of a packet under a given wire version.
    '
    Friend Shared Function FieldsPerAlarm(version As Integer) As Integer
      '
      '~~~ Each newer version carries more columns.
      '
      If version >= 6 Then Return 20
      ' For example, version 5 gives 18 columns, version 4 gives 15, and versions 2 and 3 give 14.
      If version >= 5 Then Return 18
      If version >= 4 Then Return 15
      If version > 1 Then Return 14
      ' Version 1 and below, including the -1 of an unreadable version, give 13, which ApplyPacket
      ' refuses.
      Return 13
    End Function
    '
    '===============================================================================================================
    '    SUB-PROCEDURE: Text conversion
    '===============================================================================================================
    '
    Private Shared Function StringOf(value As Object) As String
      '
      '~~~ This section of the code returns text.
      '
      If value Is Nothing Then Return ""
      ' Never returns Nothing, so callers may compare and measure the result directly.
      Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function
    '
    Private Shared Function IntOf(value As Object) As Integer
      '
      '~~~ This section of the code returns a whole number, or -1 where the value is not
      '    a number.
      '
      Try
        Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
      Catch ex As Exception
        ' -1 is never a valid packet type or row count, so a bad header value refuses the packet.
        Return -1
      End Try
    End Function
    '
    Private Shared Function BoolOf(value As Object) As Boolean
      '
      '~~~ This section of the code returns a flag.
      '
      Try
        Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
      Catch ex As Exception
        ' A bad flag reads as false rather than dropping the row.
        Return False
      End Try
    End Function
    '
    Private Shared Function DoubleOf(value As Object) As Double
      '
      '~~~ This section of the code returns a real number.
      '
      Try
        Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
      Catch ex As Exception
        ' A bad number reads as 0 rather than dropping the row.
        Return 0.0
      End Try
    End Function
    '
    Private Shared Function TimeOf(value As Object, utc As Boolean, zone As TimeZoneInfo) As DateTimeOffset?
      '
      '~~~ This section of the code returns the instant; and nothing where the column is
      '    not a date.
      '
      If TypeOf value Is DateTime Then
        ' Only values already typed as DateTime count; a date sent as text reads as no time.
        Return ObixServerReading.InstantOf(DirectCast(value, DateTime), utc, zone)
      End If
      Return Nothing
    End Function
  End Class

End Namespace
