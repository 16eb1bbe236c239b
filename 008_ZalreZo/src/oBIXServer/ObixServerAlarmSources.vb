Option Explicit On
Option Infer Off

Imports System.Text
Imports ZalreZo.oBIXCore

Namespace oBIXServer

  '''***************************************************************************
  ''' <summary>
  '''   Builds the oBIX hrefs of the tags that alarms come from, for one
  '''   request.
  ''' </summary>
  '''***************************************************************************
  Friend NotInheritable Class ObixServerAlarmSources
    Private ReadOnly m_Request As ObixServerRequest
    Private ReadOnly m_Prefix As String
    Private ReadOnly m_Root As String
    Private ReadOnly m_Engine As ObixServerEngine
    ''' <summary>
    ''' Group names by group, kept for the life of this builder, which serves one request and so one
    ''' user.
    ''' </summary>
    Private ReadOnly m_Groups As New Dictionary(Of String, IReadOnlyList(Of String))(StringComparer.Ordinal)

    '''***********************************************************************
    ''' <summary>
    '''   Creates the builder for a request, an oBIX version and an engine.
    ''' </summary>
    '''***********************************************************************
    Friend Sub New(ByVal request As ObixServerRequest, ByVal version As ObixVersion,
                   ByVal engine As ObixServerEngine)
      ArgumentNullException.ThrowIfNull(request, NameOf(request))
      ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

      m_Request = request
      m_Prefix = ObixServerHandler.PrefixOf(version)
      m_Engine = engine
      m_Root = ObixServerTags.RootGroupOf(engine)
    End Sub

    '''***********************************************************************
    ''' <summary>
    '''   Returns the absolute href of a source tag, or Nothing when the tag is
    '''   empty, lies outside the root group, or has an empty segment.
    ''' </summary>
    '''***********************************************************************
    Friend Function HrefOf(ByVal sourceTag As String) As String
      Dim segments As String(), building As StringBuilder, group As String

      If String.IsNullOrEmpty(sourceTag) Then
        Return Nothing
      End If

      'The root group is cut off the tag's name; a tag outside it has no href.
      '
      Dim stem As String = sourceTag

      ' With root Plant, Plant.Line1.Temp leaves Line1.Temp, while Plant itself and Other.Temp
      ' have no href. An empty root keeps the whole name.
      If m_Root.Length > 0 Then
        If (Not sourceTag.StartsWith(m_Root + ".", StringComparison.Ordinal)) Then
          Return Nothing
        End If

        stem = sourceTag.Substring(m_Root.Length + 1)
      End If

      segments = stem.Split("."c)
      building = New StringBuilder(m_Prefix + "tags/")
      group = m_Root

      ' Every segment but the last is a group. An empty one, as in Line1..Temp, gives no href.
      For index As Integer = 0 To segments.Length - 2
        If (segments(index).Length = 0) Then
          Return Nothing
        End If

        Call building.Append(ObixServerTags.Segment(segments(index)))

        group = ObixServerTags.FullName(group, segments(index))
      Next index

      'The last segment is the tag itself, within the group that holds it.
      '
      Dim tagName As String = segments(segments.Length - 1)
      ' Split always returns at least one item, so this index exists; a trailing dot leaves it
      ' empty.
      If (tagName.Length = 0) Then
        Return Nothing
      End If
      Call building.Append(ObixServerTags.TagSegment(tagName, GroupsOf(group)))
      Return ObixServerHandler.AbsoluteHref(m_Request, building.ToString())

    End Function

    '''***********************************************************************
    ''' <summary>
    '''   Returns the names of the groups within a group, cached per group, or
    '''   none when they cannot be read.
    ''' </summary>
    '''***********************************************************************
    Private Function GroupsOf(ByVal groupRef As String) As IReadOnlyList(Of String)
      Dim cached As IReadOnlyList(Of String)
      cached = Nothing

      If m_Groups.TryGetValue(groupRef, cached) Then
        Return cached
      End If

      ' Any failure counts as no groups and is cached as well, so a failing group is asked for
      ' only once by this builder.
      Try
        cached = m_Engine.GroupNames(m_Request.User, groupRef)
      Catch ex As Exception
        cached = Array.Empty(Of String)()
      End Try

      m_Groups(groupRef) = cached

      Return cached
    End Function

  End Class

End Namespace
