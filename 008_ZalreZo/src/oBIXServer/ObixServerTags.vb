Option Strict On
Option Infer Off

Imports System.Globalization
Imports System.Text
Imports ZalreZo.oBIXCore

Namespace oBIXServer
''' -----------------------------------------------------------------------
''' <summary>
''' Builds the oBIX listing of an engine group: its subgroups and the tags
''' the user may read, each tag with the point contracts its type and
''' writability allow.
''' </summary>
''' -----------------------------------------------------------------------
Friend NotInheritable Class ObixServerTags

#Region "Constants"
  '-- appended to a tag's path segment when a sibling group carries the
  '-- same name
  Friend Const TagMarker As String = ".tag"

#End Region

#Region "Constructors"
  ''' <summary>
  ''' The class has only shared members.
  ''' </summary>
  Private Sub New()
  End Sub

#End Region

#Region "Functions"
  '-----------------------------------------------------------------------
  ' The engine's root group, without surrounding blanks and dots
  '-----------------------------------------------------------------------
  Friend Shared Function RootGroupOf(ByVal engine As ObixServerEngine) As String

    ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

    ' For example, " .Plant.Area. " becomes "Plant.Area". Dots inside the name are kept.
    Return If(engine.RootGroup, "").Trim.Trim("."c).Trim

  End Function

  '-----------------------------------------------------------------------
  ' An item's full name: the group and the item's name, joined by a dot
  '-----------------------------------------------------------------------
  Friend Shared Function FullName(ByVal groupRef As String, ByVal name As String) As String

    ' An empty or Nothing group is the root, so the name stands alone. For example, "Area" and
    ' "Pump1" give "Area.Pump1".
    If groupRef IsNot Nothing AndAlso groupRef.Length > 0 Then Return groupRef & "." & name

    Return name

  End Function

  '-----------------------------------------------------------------------
  ' The escaped path segment of an item, closed with a slash
  '-----------------------------------------------------------------------
  Friend Shared Function Segment(ByVal name As String) As String

    ' For example, "Pump 1" becomes "Pump%201/". A "/" inside a name is escaped, so it cannot
    ' split the path.
    Return Uri.EscapeDataString(name) & "/"

  End Function

  '-----------------------------------------------------------------------
  ' The path segment of a tag; a tag named like a sibling group gets the
  ' tag marker
  '-----------------------------------------------------------------------
  Friend Shared Function TagSegment(ByVal name As String, ByVal siblingGroups As IEnumerable(Of String)) As String

    ' With the marker, a tag "Pump" next to a group "Pump" gets "Pump.tag/", so its href differs
    ' from the group's "Pump/".
    If siblingGroups IsNot Nothing AndAlso siblingGroups.Contains(name) Then Return Uri.EscapeDataString(name) & TagMarker & "/"

    Return Segment(name)

  End Function

  '-----------------------------------------------------------------------
  ' The listing of a group: a reference for each subgroup and for each
  ' readable tag, the tags with their contracts and descriptions
  '-----------------------------------------------------------------------
  Friend Shared Function Listing(ByVal user As ObixServerUser, ByVal groupRef As String, ByVal href As String, ByVal engine As ObixServerEngine) As ZalreZo.oBIXCore.ObixObject

    ArgumentNullException.ThrowIfNull(user, NameOf(user))
    ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

    ' Nothing becomes "", so FullName gives bare names at the root.
    groupRef = If(groupRef, "")

    Dim groups As IReadOnlyList(Of String) = engine.GroupNames(user, groupRef)

    '-- only the tags the user may read
    Dim tags As IReadOnlyList(Of String) = ReadableTags(user, groupRef, engine.TagNames(user, groupRef), engine)

    '-- all tags' details in a single request, and their writability in
    '-- a single check
    Dim details As IReadOnlyDictionary(Of String, ObixServerTagInfo) = ObixServerTagInfo.None
    Dim writable As ISet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)

    If tags.Count > 0 Then

      Dim fullTags As New List(Of String)(tags.Count)

      For Each tag As String In tags
        fullTags.Add(FullName(groupRef, tag))
      Next tag

      ' A Nothing answer falls back to the empty map, so the lookups below need no null check.
      details = If(engine.TagInfo(user, fullTags), ObixServerTagInfo.None)

      Dim writables As New List(Of String)

      For Each fullTag As String In fullTags
        Dim tagInfo As ObixServerTagInfo = Nothing
        ' A tag without details is never offered for the write check.
        If details.TryGetValue(fullTag, tagInfo) AndAlso Not tagInfo.IsReadOnly Then writables.Add(fullTag)
      Next fullTag

      '-- only tags that are known and not read-only are checked
      writable = WritableTags(user, writables, engine)

    End If

    ' Groups go first, then tags. The loops below depend on this order: group i has name
    ' fullChildren(i) and tag t has name fullChildren(groups.Count + t).
    Dim children As New List(Of String)(groups.Count + tags.Count)

    children.AddRange(groups)
    children.AddRange(tags)

    '-- unique, valid names for all children, groups first
    Dim fullChildren As String() = NamesOf(children)

    ' This comparison is ordinal, so a tag that differs from a group only in letter case gets no
    ' marker.
    Dim siblings As New HashSet(Of String)(groups, StringComparer.Ordinal)

    ' At the root, LastName gives Nothing, so the listing has no display name.
    Dim builder As New ObixObjectBuilder(ObixKind.Obj) With {.Href = href, .DisplayName = LastName(groupRef)}

    For i As Integer = 0 To groups.Count - 1
      ' Only Name is made valid and unique. Href and DisplayName keep the raw group text.
      builder.Children.Add((New ObixObjectBuilder(ObixKind.Ref) With {.Name = fullChildren(i), .Href = Segment(groups(i)), .DisplayName = groups(i)}).Build())
    Next i

    For t As Integer = 0 To tags.Count - 1

      Dim tag As String = tags(t)

      Dim ref As New ObixObjectBuilder(ObixKind.Ref) With {.Name = fullChildren(groups.Count + t), .Href = TagSegment(tag, siblings), .DisplayName = tag}

      Dim tagInfo As ObixServerTagInfo = Nothing

      ' A tag without details still gets a reference, but with no contracts and no display text.
      If details.TryGetValue(FullName(groupRef, tag), tagInfo) Then

        For Each contract As String In ContractsOf(tagInfo, writable.Contains(FullName(groupRef, tag)))
          ref.[Is].Add(contract)
        Next contract

        '-- the description, where there is one, is shown to the client
        If tagInfo.Description.Length > 0 Then ref.Display = tagInfo.Description

      End If

      builder.Children.Add(ref.Build())

    Next t

    Return builder.Build()

  End Function

  '-----------------------------------------------------------------------
  ' The oBIX kind of a tag's value by the engine's data type; Nothing for
  ' an unknown type
  '-----------------------------------------------------------------------
  Friend Shared Function KindOf(ByVal details As ObixServerTagInfo) As ObixKind?

    ArgumentNullException.ThrowIfNull(details, NameOf(details))

    Select Case details.DataType
      Case "Float", "Single"
        Return ObixKind.Real
      Case "Integer", "SByte", "Byte", "Short", "UShort", "UInteger", "Long", "ULong"
        Return ObixKind.Int
      Case "Boolean"
        Return ObixKind.Bool
      Case "String"
        ' Enumerated matters only for strings. An enumerated Integer stays Int.
        Return If(details.Enumerated, ObixKind.[Enum], ObixKind.Str)
      Case "JSON", "ObjectType"
        Return ObixKind.Str
      Case "ArrayDouble", "ArrayInteger", "ArrayString", "ArraySingle", "ArrayByte", "ArrayBool"
        Return ObixKind.List
      Case Else
        ' An unknown type gets no contracts in ContractsOf.
        Return CType(Nothing, ObixKind?)
    End Select

  End Function

  '-----------------------------------------------------------------------
  ' The point contracts of a tag: booleans, reals and strings are points,
  ' writable ones also writable points; enumerated tags are plain points
  '-----------------------------------------------------------------------
  Friend Shared Function ContractsOf(ByVal details As ObixServerTagInfo, ByVal mayWrite As Boolean) As IReadOnlyList(Of String)

    ' Int and List tags get no contracts at all, whether or not they may be written.
    Dim kind As ObixKind? = KindOf(details)

    If Not kind.HasValue Then Return Array.Empty(Of String)()

    Select Case kind.Value
      Case ObixKind.Bool, ObixKind.Real, ObixKind.Str
        ' Both must allow writing: the tag itself must not be read-only, and the user's write
        ' check must pass.
        If details.IsReadOnly OrElse Not mayWrite Then Return New String() {"obix:Point"}
        Return New String() {"obix:Point", "obix:WritablePoint"}
      Case ObixKind.[Enum]
        ' An enumerated tag is never offered as writable, even when the user may write it.
        Return New String() {"obix:Point"}
      Case Else
        Return Array.Empty(Of String)()
    End Select

  End Function

  '-----------------------------------------------------------------------
  ' The tags of a group the user may read, checked by their full names in
  ' a single request
  '-----------------------------------------------------------------------
  Friend Shared Function ReadableTags(ByVal user As ObixServerUser, ByVal groupRef As String, ByVal tags As IReadOnlyList(Of String), ByVal engine As ObixServerEngine) As IReadOnlyList(Of String)

    ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

    If tags Is Nothing OrElse tags.Count = 0 Then Return Array.Empty(Of String)()

    Dim fullNames As New List(Of String)(tags.Count)

    For Each tag As String In tags
      fullNames.Add(FullName(groupRef, tag))
    Next tag

    ' The answers match the names by position. A missing or short answer list counts as refused.
    Dim answers As IReadOnlyList(Of Boolean) = engine.Readable(user, fullNames)

    Dim allowedTags As New List(Of String)(tags.Count)

    For i As Integer = 0 To tags.Count - 1
      ' Readable tags keep their original order.
      If Allowed(answers, i) Then allowedTags.Add(tags(i))
    Next i

    Return allowedTags

  End Function

  '-----------------------------------------------------------------------
  ' Whether the user may read the tag of the given full name
  '-----------------------------------------------------------------------
  Friend Shared Function MayRead(ByVal user As ObixServerUser, ByVal fullName As String, ByVal engine As ObixServerEngine) As Boolean

    ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

    Return Allowed(engine.Readable(user, New String() {fullName}), 0)

  End Function

  '-----------------------------------------------------------------------
  ' The full tag names the user may write; none if the engine allows no
  ' writes
  '-----------------------------------------------------------------------
  Friend Shared Function WritableTags(ByVal user As ObixServerUser, ByVal fullNames As IReadOnlyList(Of String), ByVal engine As ObixServerEngine) As ISet(Of String)

    ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

    Dim allowedNames As ISet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)

    ' When the engine allows no writes, the engine is not asked at all.
    If fullNames Is Nothing OrElse fullNames.Count = 0 OrElse Not engine.AllowWrites Then Return allowedNames

    Dim answers As IReadOnlyList(Of Boolean) = engine.Writable(user, fullNames)

    For i As Integer = 0 To fullNames.Count - 1
      If Allowed(answers, i) Then allowedNames.Add(fullNames(i))
    Next i

    Return allowedNames

  End Function

  Private Shared Function Allowed(ByVal answers As IReadOnlyList(Of Boolean), ByVal i As Integer) As Boolean

    ' Nothing or an index past the end counts as refused.
    Return answers IsNot Nothing AndAlso i < answers.Count AndAlso answers(i)

  End Function

  '-----------------------------------------------------------------------
  ' Unique, valid oBIX names for the given texts, in their order:
  '
  ' 1) a valid text is its own name, the first time it occurs
  ' 2) any other text gets its invalid characters replaced with "_" and
  '    a leading "_" if it is empty or starts with a digit
  ' 3) a name already taken gets "_2", "_3", ... appended
  '-----------------------------------------------------------------------
  Friend Shared Function NamesOf(ByVal texts As IReadOnlyList(Of String)) As String()

    ArgumentNullException.ThrowIfNull(texts, NameOf(texts))

    ' With no texts, this is an empty array.
    Dim names(0 To texts.Count - 1) As String

    Dim used As New HashSet(Of String)(StringComparer.Ordinal)

    '-- valid texts first, so they keep their names
    For i As Integer = 0 To texts.Count - 1
      ' Only the first occurrence of a valid text keeps it. For example, {"A", "A", "1x", "_1x"}
      ' gives {"A", "A_2", "_1x_2", "_1x"}. "_1x" stays itself because valid texts are placed
      ' before any made-up name.
      If IsValidName(texts(i)) AndAlso used.Add(texts(i)) Then names(i) = texts(i)
    Next i

    For i As Integer = 0 To texts.Count - 1
      If names(i) IsNot Nothing Then Continue For

      Dim baseName As String = ValidNameOf(texts(i))
      Dim name As String = baseName

      Dim collisions As Integer = 2

      ' A suffix may itself be taken by a valid text, in which case the count goes on: "A_2" is
      ' taken, so "A_3" is tried. Each try is new, so the loop ends.
      While Not used.Add(name)
        name = baseName & "_" & collisions.ToString(CultureInfo.InvariantCulture)
        collisions += 1
      End While

      names(i) = name
    Next i

    Return names

  End Function

  '-----------------------------------------------------------------------
  ' Whether a text is a valid name: letters, digits and "_", not starting
  ' with a digit
  '-----------------------------------------------------------------------
  Friend Shared Function IsValidName(ByVal text As String) As Boolean

    ' Only ASCII letters count, so "Ä" makes a text invalid.
    If String.IsNullOrEmpty(text) OrElse IsDigit(text(0)) Then Return False

    For Each ch As Char In text
      If Not IsNameChar(ch) Then Return False
    Next ch

    Return True

  End Function

  '-----------------------------------------------------------------------
  ' A valid name made of a text
  '-----------------------------------------------------------------------
  Friend Shared Function ValidNameOf(ByVal text As String) As String

    Dim sb As New StringBuilder((If(text, "")).Length + 1)

    For Each ch As Char In If(text, "")
      ' Each UTF-16 unit that is not allowed becomes one "_". For example, "Pump 1.A" becomes
      ' "Pump_1_A".
      sb.Append(If(IsNameChar(ch), ch, "_"c))
    Next ch

    ' For example, "" becomes "_" and "2nd" becomes "_2nd".
    If sb.Length = 0 OrElse IsDigit(sb(0)) Then sb.Insert(0, "_"c)

    Return sb.ToString()

  End Function

  Private Shared Function IsNameChar(ByVal ch As Char) As Boolean

    ' AndAlso binds tighter than OrElse, so each range test pairs up as written.
    Return ch >= "a"c AndAlso ch <= "z"c OrElse ch >= "A"c AndAlso ch <= "Z"c OrElse IsDigit(ch) OrElse ch = "_"c

  End Function

  Private Shared Function IsDigit(ByVal ch As Char) As Boolean

    Return ch >= "0"c AndAlso ch <= "9"c

  End Function

  '-----------------------------------------------------------------------
  ' The last part of a group's full name; Nothing for the root
  '-----------------------------------------------------------------------
  Private Shared Function LastName(ByVal groupRef As String) As String

    If String.IsNullOrEmpty(groupRef) Then Return Nothing

    ' For example, "Area.Pump" gives "Pump". A name with no dot is returned whole.
    Return groupRef.Substring(groupRef.LastIndexOf("."c) + 1)

  End Function

#End Region

End Class
End Namespace
