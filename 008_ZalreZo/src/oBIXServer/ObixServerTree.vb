Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace oBIXServer

  ''' <summary>The group and tag names a user may see, fetched once per group and cached.</summary>
  ''' <remarks>
  ''' Each listing is built only from what the engine returns for the requesting user;
  ''' readability of a group's tags is checked in one pass and cached as well.
  ''' </remarks>
  Friend NotInheritable Class ObixServerTree

    Private ReadOnly m_Engine As ObixServerEngine
    Private ReadOnly m_User As ObixServerUser

    ''' <summary>
    ''' Caches keyed by group ref, with Nothing stored under the empty string. Entries are only
    ''' added here, so each listing stays as the engine first returned it for this instance's life.
    ''' </summary>
    Private ReadOnly m_Groups As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)
    Private ReadOnly m_Tags As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)
    Private ReadOnly m_Readable As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)

    Friend Sub New(ByVal engine As ObixServerEngine, ByVal user As ObixServerUser)
      ArgumentNullException.ThrowIfNull(engine, "engine")
      m_Engine = engine
      ' user is not checked and is passed to the engine as given.
      m_User = user
    End Sub

    Friend Function GroupNames(ByVal groupRef As String) As ISet(Of String)
      ' Nothing and "" share one cache entry.
      Dim key As String = If(groupRef, "")
      Dim names As HashSet(Of String) = Nothing
      If Not m_Groups.TryGetValue(key, names) Then
        names = New HashSet(Of String)(m_Engine.GroupNames(m_User, key), StringComparer.Ordinal)
        m_Groups(key) = names
      End If
      Return names
    End Function

    Friend Function TagNames(ByVal groupRef As String) As ISet(Of String)
      Dim key As String = If(groupRef, "")
      Dim names As HashSet(Of String) = Nothing
      If Not m_Tags.TryGetValue(key, names) Then
        names = New HashSet(Of String)(m_Engine.TagNames(m_User, key), StringComparer.Ordinal)
        m_Tags(key) = names
      End If
      Return names
    End Function

    Friend Function MayRead(ByVal groupRef As String, ByVal tagName As String) As Boolean
      Dim key As String = If(groupRef, "")
      Dim names As HashSet(Of String) = Nothing
      If Not m_Readable.TryGetValue(key, names) Then
        names = New HashSet(Of String)(StringComparer.Ordinal)
        ' Uses the cached listing, so readability is decided for exactly the tags TagNames
        ' reports.
        Dim tags As List(Of String) = TagNames(key).ToList
        If tags.Count > 0 Then
          Dim full As List(Of String) = tags.Select(Function(n) ObixServerTags.FullName(key, n)).ToList
          ' One engine pass for the whole group.
          Dim ok As IReadOnlyList(Of Boolean) = m_Engine.Readable(m_User, full)
          For i As Integer = 0 To tags.Count - 1
            ' Results match the tags by position. If the list is Nothing or shorter than the tags,
            ' the uncovered tags count as unreadable.
            If ok IsNot Nothing AndAlso i < ok.Count AndAlso ok(i) Then names.Add(tags(i))
          Next
        End If
        m_Readable(key) = names
      End If
      ' A name outside the group's listing is never readable.
      Return names.Contains(tagName)
    End Function

  End Class

End Namespace
