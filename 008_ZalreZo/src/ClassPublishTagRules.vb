Option Explicit On
Option Strict On

' Expands a unit's Publish Tag list rules into concrete tag ids.
'
' A Publish Tag entry is a *rule* when it is wrapped in angle brackets:
'   <GROUPPATTERN/NAMEPATTERN>
' The text before the first '/' is matched against the reference group of a
' tag and the text after it against the tag name. Both may use the '*'
' wildcard, which matches within one dot-separated element. A group pattern
' that is empty or '*' matches any group, and a group pattern ending in '.**'
' also matches every group nested below it.
'
' Expansion enumerates every defined tag and keeps those whose reference group
' and tag name match; the matched tags are returned with the ".Value" suffix.
' An alias is never available for a rule, so each expanded tag uses itself as
' its own publish id.
Friend NotInheritable Class ClassPublishTagRules

    Private Const OPEN_BRACKET As Char = "<"c
    Private Const CLOSE_BRACKET As Char = ">"c
    Private Const SUB_SUFFIX As String = ".**"

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ' True when the entry is written as a rule, i.e. wrapped in angle brackets.
    Friend Shared Function IsRule(ByVal Entry As String) As Boolean
        ' Appending an empty string turns Nothing into text, so Trim cannot throw. Three
        ' characters is the minimum: both brackets plus one inside, so "<>" is not a rule.
        Dim Trimmed As String = (Entry & "").Trim
        If Trimmed.Length < 3 Then Return False
        Return Trimmed(0) = OPEN_BRACKET AndAlso Trimmed(Trimmed.Length - 1) = CLOSE_BRACKET
    End Function

    ' The unit's plain (non-rule) Publish Tags as tag-id -> alias.
    ' The alias may be empty, in which case the tag is published under its own
    ' tag name.
    Friend Shared Function ListedTagIds(ByVal Configured() As ClassTagNamesWithAlias) As Dictionary(Of String, String)
        Dim Listed As New Dictionary(Of String, String)

        If Configured Is Nothing Then Return Listed

        For Each Entry As ClassTagNamesWithAlias In Configured
            ' The first entry for a tag name wins; a later duplicate and its alias are
            ' ignored.
            If (Not Entry Is Nothing) AndAlso (Not String.IsNullOrEmpty(Entry.TagName)) AndAlso Not IsRule(Entry.TagName) AndAlso (Not Listed.ContainsKey(Entry.TagName)) Then Listed.Add(Entry.TagName, Entry.AliasName)
        Next

        Return Listed
    End Function

    ' Resolves every rule in the unit's Publish Tag list into concrete,
    ' de-duplicated tag ids, each published under itself as its own id.
    '   Returns the list unchanged when it holds no rule.
    Friend Shared Function ResolveList(ByVal Configured() As ClassTagNamesWithAlias) As ClassTagNamesWithAlias()
        If Configured Is Nothing Then Return Configured

        Dim HasRule As Boolean = False
        For Each Entry As ClassTagNamesWithAlias In Configured
            If (Not Entry Is Nothing) AndAlso IsRule(Entry.TagName) Then
                HasRule = True
                Exit For
            End If
        Next
        ' Without a rule the same array instance is returned, not a copy.
        If Not HasRule Then Return Configured

        ' Plain tags are gathered first so an expanded tag already listed plainly, anywhere in
        ' the list, is not added twice; matching is ordinal and exact, and expanded tags end
        ' in ".Value".
        Dim Listed As New HashSet(Of String)(StringComparer.Ordinal)
        For Each Entry As ClassTagNamesWithAlias In Configured
            If (Not Entry Is Nothing) AndAlso (Not String.IsNullOrEmpty(Entry.TagName)) AndAlso Not IsRule(Entry.TagName) Then Listed.Add(Entry.TagName)
        Next

        Dim Publish As New List(Of ClassTagNamesWithAlias)
        For Each Entry As ClassTagNamesWithAlias In Configured
            If Entry Is Nothing Then Continue For
            If IsRule(Entry.TagName) Then
                For Each MemberTag As String In Expand(Entry.TagName)
                    ' Add also rejects tags an earlier rule produced, so overlapping rules
                    ' publish each tag once.
                    If Listed.Add(MemberTag) Then Publish.Add(New ClassTagNamesWithAlias(MemberTag, MemberTag))
                Next
            Else
                ' Plain entries pass through unchanged, duplicates included.
                Publish.Add(Entry)
            End If
        Next

        Return Publish.ToArray
    End Function

    ' The id an entry is published under: its alias or, when none is
    ' configured, the tag name itself.
    Friend Shared Function EffectiveId(ByVal Entry As ClassTagNamesWithAlias) As String
        If Entry Is Nothing Then Return ""
        Dim Id As String = If(Entry.AliasName, "")
        If Id.Length <> 0 Then Return Id
        Return If(Entry.TagName, "")
    End Function

    ' Reduces the Publish Tag list to one entry per (tag name, publish id).
    '   Returns the list unchanged when it holds no duplicate.
    Friend Shared Function CollapseDuplicates(ByVal Configured() As ClassTagNamesWithAlias) As ClassTagNamesWithAlias()
        If Configured Is Nothing Then Return Configured

        Dim Seen As New HashSet(Of String)(StringComparer.Ordinal)
        Dim Publish As New List(Of ClassTagNamesWithAlias)(Configured.Length)
        For Each Entry As ClassTagNamesWithAlias In Configured
            ' The NUL separator keeps ("ab","c") and ("a","bc") from forming the same key.
            If (Not Entry Is Nothing) AndAlso Seen.Add(Entry.TagName & ControlChars.NullChar & EffectiveId(Entry)) Then Publish.Add(Entry)
        Next

        ' Nothing entries are dropped too, so their presence also yields a new array.
        If Publish.Count = Configured.Length Then Return Configured
        Return Publish.ToArray
    End Function

    ' Returns the concrete tag ids (each suffixed with ".Value") that a Publish
    ' Tag rule selects.  Returns an empty list when the entry is not a rule or
    ' holds no '/'.
    Friend Shared Function Expand(ByVal Rule As String) As List(Of String)
        Dim Matched As New List(Of String)
        If Not IsRule(Rule) Then Return Matched

        Dim Text As String = Rule.Trim
        Text = Text.Substring(1, Text.Length - 2)

        ' First '/' splits the reference group(s) from the tag-name part.
        Dim Separator As Integer = Text.IndexOf("/"c)
        If Separator < 0 Then Return Matched
        Dim GroupPattern As String = Text.Substring(0, Separator)
        Dim TagPattern As String = Text.Substring(Separator + 1)

        ' Each call reads the full tag list, so every rule is a full scan.
        Dim DefinedTags() As String = OASTags.GetAllTagPaths
        If DefinedTags Is Nothing Then Return Matched

        Dim TagRegex As System.Text.RegularExpressions.Regex = GlobToRegex(TagPattern)
        Dim GroupMatcher As System.Text.RegularExpressions.Regex = GroupRegex(GroupPattern)
        For Each TagPath As String In DefinedTags
            If String.IsNullOrEmpty(TagPath) Then Continue For

            ' The reference group is everything before the last dot and the tag
            ' name everything after it.
            Dim DotIndex As Integer = TagPath.LastIndexOf("."c)
            ' Example: "Plant.Line1.Pump" gives group "Plant.Line1" and name "Pump"; a path
            ' without a dot has an empty group.
            Dim Group As String = If(DotIndex < 0, "", TagPath.Substring(0, DotIndex))
            Dim Name As String = If(DotIndex < 0, TagPath, TagPath.Substring(DotIndex + 1))

            If GroupMatcher IsNot Nothing AndAlso (Not GroupMatcher.IsMatch(Group)) Then Continue For
            If Not TagRegex.IsMatch(Name) Then Continue For

            Matched.Add(TagPath & ".Value")
        Next

        Return Matched
    End Function

    ' Reference groups use the same wildcard syntax as the tag-name part; an
    ' empty pattern or '*' matches any group, and a '.**' suffix also matches
    ' any depth of nested groups.
    Private Shared Function GroupRegex(ByVal Pattern As String) As System.Text.RegularExpressions.Regex
        If Pattern Is Nothing OrElse Pattern.Length = 0 OrElse Pattern = "*" Then Return Nothing
        If Pattern.EndsWith(SUB_SUFFIX, StringComparison.Ordinal) Then
            Dim Body As String = GlobBody(Pattern.Substring(0, Pattern.Length - SUB_SUFFIX.Length))
            ' Example: "Plant.**" becomes ^Plant(\..*)?$, matching "Plant", "Plant.Line1" and
            ' "Plant.Line1.Cell2".
            Return New System.Text.RegularExpressions.Regex("^" & Body & "(\..*)?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If
        Return GlobToRegex(Pattern)
    End Function

    Private Shared Function GlobBody(ByVal Pattern As String) As String
        ' Escape turns '*' into "\*", which becomes [^.]*, so a wildcard never crosses a dot;
        ' every other character is literal. Example: "Line*" matches "Line1" but not
        ' "Line1.Cell".
        Return System.Text.RegularExpressions.Regex.Escape(Pattern & "").Replace("\*", "[^.]*")
    End Function

    Private Shared Function GlobToRegex(ByVal Pattern As String) As System.Text.RegularExpressions.Regex
        ' Anchored at both ends and case-insensitive, unlike the ordinal de-duplication in
        ' ResolveList.
        Return New System.Text.RegularExpressions.Regex("^" & GlobBody(Pattern) & "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

End Class
