Imports System.Net.Http
Imports System.Threading

Imports ZalreZo.oBIXCore

Namespace oBIXDriver

''' <summary>The oBIX alarm subject of the configured Lobby: the <c>obix:AlarmSubject</c> that carries
''' a <c>query</c> op and, optionally, an event <c>feed</c>.</summary>
''' <remarks>
''' <para>The subject is either read from a configured href or searched for in the Lobby object and up to
''' two levels of references below it.</para>
''' <para>The resolved subject must implement <c>obix:AlarmSubject</c> and its <c>query</c> must be an op
''' on the same server as the Lobby. A <c>feed</c> that leaves the server is dropped. A subject without
''' such a query is rejected.</para>
''' </remarks>
Friend NotInheritable Class ObixAlarmSubject

    ' Caps the reads of the lobby-level scan so a broad or slow server cannot hold up the driver.
    Friend Const MaxObjects As Integer = 200

    ''' <summary>
    ''' The constructor is private, so every instance comes from Usable and always carries a checked
    ''' on-server query.
    ''' </summary>
    Private Sub New(subjectUri As Uri, subjectSource As String, subjectQuery As Uri, subjectFeed As Uri)
        _Uri = subjectUri
        _Source = subjectSource
        _QueryUri = subjectQuery
        _FeedUri = subjectFeed
    End Sub

    ''' <summary>The absolute URI of the usable subject object.</summary>
    Public ReadOnly Property Uri As Uri
    ''' <summary>The source key of the subject, built from the Lobby URI and the subject URI.</summary>
    Public ReadOnly Property Source As String
    ''' <summary>The absolute URI of the subject's query op on the same server.</summary>
    Public ReadOnly Property QueryUri As Uri
    ''' <summary>The absolute URI of the subject's feed on the same server, or <c>Nothing</c> if it has
    ''' none or its feed leaves the server.</summary>
    Public ReadOnly Property FeedUri As Uri

    ''' <summary>A referenced child to scan, with the base its href resolves against.</summary>
    Private NotInheritable Class Entry
        Public Property Listed As ObixObject
        ''' <summary>The base the child's href resolves against.</summary>
        Public Property BaseUri As Uri
    End Class

    ''' <summary>Collects the children of a page that carry an href, so the scan can follow them.</summary>
    ''' <param name="parent">The page whose children are listed, or <c>Nothing</c>.</param>
    ''' <param name="base">The base the children's hrefs resolve against.</param>
    ''' <returns>The entries to scan; empty when there is no page.</returns>
    Private Shared Function Listed(parent As ObixObject, base As Uri) As List(Of Entry)
        Dim entries As New List(Of Entry)
        ' A missing page yields no entries, so a Lobby without a parsed object gives an empty scan
        ' rather than an error.
        If parent Is Nothing Then Return entries

        For Each child As ObixObject In parent.Children
            ' Only ref and obj children with an href are followed; ops, values and children
            ' without an href are not scanned.
            If child.Kind = ObixKind.Ref OrElse child.Kind = ObixKind.Obj Then
                If Not String.IsNullOrEmpty(child.Href) Then
                    entries.Add(New Entry With {.Listed = child, .BaseUri = base})
                End If
            End If
        Next
        Return entries
    End Function

    ''' <summary>Finds the alarm subject, from the configured href when one is given and by scanning the
    ''' Lobby otherwise, and logs a warning when none is usable.</summary>
    ''' <param name="session">The session rooted at the lobby page.</param>
    ''' <param name="lobby">The verified lobby information the search begins from.</param>
    ''' <param name="href">The configured subject href, or <c>Nothing</c> when no href is given.</param>
    ''' <param name="ct">The token that cancels the search.</param>
    ''' <returns>The search result with the validated subject, or a warning and whether to retry later.</returns>
    Friend Shared Async Function FindAsync(session As IObixTransport, lobby As ObixLobbyInfo, href As String,
                                     ct As CancellationToken) As Task(Of ObixAlarmSubjectSearch)
        ArgumentNullException.ThrowIfNull(session, "session")
        ArgumentNullException.ThrowIfNull(lobby, "lobby")
        Dim result As ObixAlarmSubjectSearch
        If String.IsNullOrWhiteSpace(href) Then
            result = Await SearchAsync(session, lobby, ct).ConfigureAwait(False)
        Else
            ' The href is trimmed, and a blank or whitespace-only href falls back to the Lobby
            ' scan above.
            result = Await ReadSetAsync(session, lobby, href.Trim(), ct).ConfigureAwait(False)
        End If
        If result.Subject Is Nothing Then
            session.Log.Error("oBIX driver interface " & session.InterfaceName & ": warning, " & result.Warning)
        End If
        Return result
    End Function

    ''' <summary>Reads the alarm subject at the configured href.</summary>
    ''' <param name="session">The session the href is fetched over.</param>
    ''' <param name="lobby">The verified lobby information.</param>
    ''' <param name="href">The configured subject href.</param>
    ''' <param name="ct">The session lifetime token.</param>
    ''' <returns>The validated subject, or a warning whenever the href does not name one.</returns>
    Private Shared Async Function ReadSetAsync(session As IObixTransport, lobby As ObixLobbyInfo, href As String, ct As CancellationToken) As Task(Of ObixAlarmSubjectSearch)
        Dim result As New ObixAlarmSubjectSearch
        ' Relative hrefs resolve against the Lobby's base, or against the Lobby URI when it
        ' reports none.
        Dim baseUri As Uri = If(lobby.BaseUri, lobby.LobbyUri)
        Dim subjectUri As Uri = ObixHrefs.Resolve(baseUri, href)
        If subjectUri Is Nothing Then
            result.Warning = "the alarm subject href " & href & " is no URI; no alarms are imported"
            Return result
        End If

        Dim response As ObixResponse = Await session.AsideAsync(HttpMethod.Get, subjectUri.AbsoluteUri, Nothing, ct).ConfigureAwait(False)
        ' The read is counted even when it fails.
        result.ObjectsRead = 1
        If Not response.Succeeded Then
            ' Only connection, TLS or timeout failures ask for a retry; an error the server
            ' answered with is final.
            result.RetryLater = Lost(response)
            result.Warning = "the alarm subject at " & subjectUri.AbsoluteUri & " could not be read, " & ObixReplies.Describe(response) & "; no alarms are imported"
            Return result
        End If

        If response.Document IsNot Nothing Then
            ' The subject's own hrefs resolve against the base the reply reports, not against the
            ' configured href.
            result.Subject = Usable(response.Document.Root, ObixReplies.BaseOf(response), subjectUri, lobby)
        End If
        If result.Subject Is Nothing Then
            result.Warning = "the object at " & subjectUri.AbsoluteUri & " is not an AlarmSubject with a query; no alarms are imported"
        End If
        Return result
    End Function

    ''' <summary>The lobby-level scan: first the objects the Lobby references, then the objects referenced
    ''' by those pages, preferring children that declare themselves an AlarmSubject.</summary>
    ''' <param name="session">The session rooted at the lobby page.</param>
    ''' <param name="lobby">The verified lobby information.</param>
    ''' <param name="ct">The session lifetime token.</param>
    ''' <returns>The first validated subject the scan finds, or a warning and whether to retry later.</returns>
    Private Shared Async Function SearchAsync(session As IObixTransport, lobby As ObixLobbyInfo, ct As CancellationToken) As Task(Of ObixAlarmSubjectSearch)
        Dim result As New ObixAlarmSubjectSearch
        ' the Lobby's well-known pages are never read as candidates
        Dim scanned As New HashSet(Of String)(StringComparer.Ordinal)
        ' The Lobby's own pages are marked as scanned up front, so the set-add check below skips
        ' them like duplicates.
        For Each known As Uri In {lobby.LobbyUri, lobby.AboutUri, lobby.WatchServiceUri, lobby.BatchUri}
            If known IsNot Nothing Then scanned.Add(ObixReplies.KeyOf(known))
        Next

        Dim baseUri As Uri = If(lobby.BaseUri, lobby.LobbyUri)
        Dim entries As List(Of Entry) = Listed(lobby.LobbyObject, baseUri)
        For level As Integer = 1 To 2
            Dim nextLevel As New List(Of Entry)
            ' OrderBy is stable, so children declaring obix:AlarmSubject come first and all others
            ' keep their listed order.
            For Each candidate As Entry In entries.OrderBy(Function(e) If(ObixContracts.Implements(e.Listed, "obix:AlarmSubject"), 0, 1))
                Dim childUri As Uri = ObixHrefs.Resolve(candidate.BaseUri, candidate.Listed.Href)
                ' The scanned key is added only after the URI resolves on the Lobby's server, so
                ' each on-server URI is read at most once across both levels.
                If childUri Is Nothing OrElse Not ObixHrefs.SameServer(lobby.LobbyUri, childUri) OrElse
                   Not scanned.Add(ObixReplies.KeyOf(childUri)) Then Continue For

                ' a child that declares itself a usable subject is taken without a read
                result.Subject = Usable(candidate.Listed, childUri, childUri, lobby)
                If result.Subject IsNot Nothing Then Return result

                ' The cap is checked before each read, so at most MaxObjects reads happen, but a
                ' child that declares a usable subject is still taken past the cap.
                If result.ObjectsRead >= MaxObjects Then
                    result.Warning = "no AlarmSubject found in the first " & MaxObjects.ToString(Globalization.CultureInfo.InvariantCulture) & " objects below the Lobby; set the alarm subject href to import alarms"
                    Return result
                End If

                ' any other child is read to check if it is a subject
                Dim response As ObixResponse = Await session.AsideAsync(HttpMethod.Get, childUri.AbsoluteUri, Nothing, ct).ConfigureAwait(False)
                result.ObjectsRead += 1
                ' A lost call stops the whole search; a page the server refuses or cannot parse is
                ' only skipped.
                If Lost(response) Then
                    result.RetryLater = True
                    result.Warning = "the search for an AlarmSubject stopped at " & childUri.AbsoluteUri & ", " &
                                     ObixReplies.Describe(response) & "; no alarms are imported"
                    Return result
                End If
                If response.Succeeded AndAlso response.Document IsNot Nothing Then
                    Dim root As ObixObject = response.Document.Root
                    Dim rootBase As Uri = ObixReplies.BaseOf(response)
                    result.Subject = Usable(root, rootBase, childUri, lobby)
                    If result.Subject IsNot Nothing Then Return result
                    ' the children of a page read at the first level are scanned at the second
                    If level = 1 Then nextLevel.AddRange(Listed(root, rootBase))
                End If
            Next
            ' After the second level this list is empty, since children are collected only at
            ' level 1.
            entries = nextLevel
        Next

        result.Warning = "no AlarmSubject found in the Lobby or one level below it; no alarms are imported"
        Return result
    End Function

    ''' <summary>Validates an object as a usable alarm subject.</summary>
    ''' <param name="obj">The object to validate.</param>
    ''' <param name="base">The base its child hrefs resolve against.</param>
    ''' <param name="subjectUri">The absolute URI of the object.</param>
    ''' <param name="lobby">The verified lobby information.</param>
    ''' <returns>The subject if the object implements <c>obix:AlarmSubject</c> and has an on-server query
    ''' op, <c>Nothing</c> otherwise.</returns>
    Private Shared Function Usable(obj As ObixObject, base As Uri, subjectUri As Uri,
                                   lobby As ObixLobbyInfo) As ObixAlarmSubject
        If Not ObixContracts.Implements(obj, "obix:AlarmSubject") Then Return Nothing

        Dim query As ObixObject = obj.Child("query")
        ' A query child that is a ref or obj rather than an op disqualifies the subject.
        If query Is Nothing OrElse query.Kind <> ObixKind.Op Then Return Nothing
        Dim subjectQuery As Uri = OnServer(query, base, lobby)
        ' a subject without an on-server query is rejected
        If subjectQuery Is Nothing Then Return Nothing

        Dim subjectSource As String = ObixAlarmRecord.SourceKey(lobby.LobbyUri, subjectUri, subjectUri.AbsoluteUri)
        ' A source key that cannot be built or is longer than 1024 characters rejects the subject.
        If subjectSource Is Nothing OrElse subjectSource.Length > 1024 Then Return Nothing

        ' the feed is optional; one that leaves the server is dropped
        Return New ObixAlarmSubject(subjectUri, subjectSource, subjectQuery, OnServer(obj.Child("feed"), base, lobby))
    End Function

    ''' <summary>Resolves a child's href to a URI on the same server as the lobby; <c>Nothing</c> when the
    ''' child or its href is missing, the href does not resolve, or it leaves the server.</summary>
    Private Shared Function OnServer(child As ObixObject, base As Uri, lobby As ObixLobbyInfo) As Uri
        If child Is Nothing OrElse String.IsNullOrEmpty(child.Href) Then Return Nothing
        Dim resolved As Uri = ObixHrefs.Resolve(base, child.Href)
        ' On-server is judged against the Lobby URI, not the subject URI, so the query and feed
        ' must stay on the Lobby's server.
        Return If(resolved IsNot Nothing AndAlso ObixHrefs.SameServer(lobby.LobbyUri, resolved), resolved, Nothing)
    End Function

    ''' <summary>Tells whether the call failed at the connection, TLS or a timeout rather than being
    ''' answered by the server, so that the search is retried later.</summary>
    Private Shared Function Lost(reply As ObixResponse) As Boolean
        ' Any other failure kind counts as answered by the server.
        Return reply.Failure = ObixFailure.Connect OrElse reply.Failure = ObixFailure.Tls OrElse
               reply.Failure = ObixFailure.Timeout
    End Function
End Class
End Namespace
