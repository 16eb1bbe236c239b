Imports System.Text
Imports System.Text.RegularExpressions

Namespace oBIXCore

    ''' <summary>
    '''     Resolution and sandbox rules for oBIX href URIs.
    ''' </summary>
    Public Module ObixHrefs

        ''' <summary>
        '''     Longest href accepted, in characters. A longer href is treated as not followable:
        '''     the recommended status code on such a request is
        '''     <see cref="System.Net.HttpStatusCode.RequestUriTooLong">414 Request-URI Too Long</see>.
        '''     The limit is uniform, so the check happens before any resolution and is independent of
        '''     whether the href is relative or absolute.
        ''' </summary>
        Public Const MaxHrefLength As Integer = 65519

        ' An href carries its own scheme when it starts with an IANA-style scheme
        ' ("http:", "coaps:", "x-zoom:" and so on); letter first, then letters, digits, '+', '.' and '-'.
        Private ReadOnly SchemePrefix As Regex = New Regex("^[A-Za-z][A-Za-z0-9+.\-]*:", RegexOptions.CultureInvariant)

#Region "Resolving hrefs"

        ''' <summary>Resolves <paramref name="href"/> against <paramref name="baseUri"/>.</summary>
        ''' <returns>
        '''     The absolute URI to follow, or <c>Nothing</c> when the href is missing, longer than
        '''     <see cref="MaxHrefLength"/>, or cannot be turned into an absolute URI.
        ''' </returns>
        Public Function Resolve(baseUri As Uri, href As String) As Uri
            If baseUri Is Nothing Then Throw New ArgumentNullException(NameOf(baseUri))

            ' More than MaxHrefLength (65519) characters: not resolvable. The recommended status
            ' code is 414 Request-URI Too Long. The limit is independent of whether the href is a
            ' relative path, a filename or an absolute URI.
            If href Is Nothing OrElse href.Length > MaxHrefLength Then Return Nothing

            Dim resolved As Uri = Nothing

            ' An href with its own scheme is taken as-is instead of being combined with the base
            ' address.
            If SchemePrefix.IsMatch(href) Then
                ' An href with a scheme such as "mailto:" still resolves here. Same-server checks
                ' happen elsewhere.
                Return If(Uri.TryCreate(href, UriKind.Absolute, resolved), resolved, Nothing)
            End If

            ' Combining the base with the reference: a path that does not begin at the root is
            ' relative to the parent of the document location.
            Return If(Uri.TryCreate(baseUri, href, resolved), resolved, Nothing)
        End Function

        ''' <summary>
        '''     Returns the base address of a document: the absolute <c>href</c> declared on its root
        '''     object, or else the root of the server the document was requested from.
        ''' </summary>
        Public Function DocumentBase(root As ObixObject, requestUri As Uri) As Uri
            If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
            If requestUri Is Nothing Then Throw New ArgumentNullException(NameOf(requestUri))

            Dim rootHref As String = root.Href
            Dim absolute As Uri = Nothing
            ' The root's own href is a base only when it carries its own scheme.
            ' A relative or scheme-less root href leaves the document without a base of its own.
            If rootHref IsNot Nothing AndAlso rootHref.Length <= MaxHrefLength _
               AndAlso SchemePrefix.IsMatch(rootHref) AndAlso Uri.TryCreate(rootHref, UriKind.Absolute, absolute) Then
                Return absolute
            End If

            Return New Uri(requestUri.GetLeftPart(UriPartial.Authority) & "/")
        End Function

        ''' <summary>
        '''     Resolves the href of every object of the document, in document order and with
        '''     duplicates preserved.
        ''' </summary>
        ''' <remarks>
        '''     Only resolvable URIs appear in the list; hrefs that resolve to nothing are skipped.
        ''' </remarks>
        Public Function ResolveAll(root As ObixObject, requestUri As Uri) As IReadOnlyList(Of ObixResolvedHref)
            Dim base As Uri = DocumentBase(root, requestUri)
            Dim result As New List(Of ObixResolvedHref)()

            For Each item As ObixObject In InDocumentOrder(root)
                If item.Href Is Nothing Then Continue For

                Dim resolved As Uri = Resolve(base, item.Href)
                ' Unresolvable hrefs are dropped, so the list can be shorter than the number of
                ' hrefs in the document.
                If resolved IsNot Nothing Then result.Add(New ObixResolvedHref(item, resolved))
            Next

            Return result
        End Function

        ''' <summary>
        '''     Maps a fragment href (<c>#count</c>) to the object it points to; <c>Nothing</c> when
        '''     no object of the document carries that fragment.
        ''' </summary>
        Public Function FindFragment(root As ObixObject, reference As String) As ObixObject
            If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
            ' A lone "#" or any reference not starting with '#' never matches.
            If reference Is Nothing OrElse reference.Length < 2 OrElse reference(0) <> "#"c Then Return Nothing

            For Each item As ObixObject In InDocumentOrder(root)
                ' The match is ordinal against the raw href. When several objects carry the same
                ' fragment, the first in document order wins.
                If String.Equals(item.Href, reference, StringComparison.Ordinal) Then Return item
            Next

            Return Nothing
        End Function

        ''' <summary>
        '''     Normalizes a URI for comparison: default ports dropped, percent-encoding normalized
        '''     (unreserved characters decoded, hexadecimal digits uppercased).
        ''' </summary>
        ''' <remarks>
        '''     Deliberately conservative, but stricter than merely re-serializing: <c>%7e/</c> and
        '''     <c>~/</c> become one and the same name.
        ''' </remarks>
        Public Function Normalize(uri As Uri) As Uri
            If uri Is Nothing Then Throw New ArgumentNullException(NameOf(uri))
            If Not uri.IsAbsoluteUri Then Throw New ArgumentException("The URI must be absolute.", NameOf(uri))

            Dim authority As String = uri.GetComponents(UriComponents.Scheme Or UriComponents.UserInfo Or UriComponents.Host Or UriComponents.Port, UriFormat.UriEscaped)
            Dim rest As String = uri.GetComponents(UriComponents.Path Or UriComponents.Query Or UriComponents.Fragment, UriFormat.UriEscaped)

            ' Rebuilding can throw UriFormatException; CheckInRoot turns that into NotAUri.
            Return New Uri(authority & NormalizeEscapes(rest))
        End Function

        ''' <summary>Appends a trailing slash to <paramref name="path"/> unless it already ends with one.</summary>
        Public Function WithSlash(path As String) As String
            If path Is Nothing Then Throw New ArgumentNullException(NameOf(path))
            Return If(path.EndsWith("/"c), path, path & "/")
        End Function

        ''' <summary>The same scheme, host and port: the precondition of every href rule.</summary>
        Public Function SameServer(a As Uri, b As Uri) As Boolean
            If a Is Nothing Then Throw New ArgumentNullException(NameOf(a))
            If b Is Nothing Then Throw New ArgumentNullException(NameOf(b))

            ' ws/wss count as http/https: WebSocket is an HTTP upgrade with the same authority form.
            Return HttpScheme(a) = HttpScheme(b) AndAlso
                   String.Equals(a.IdnHost, b.IdnHost, StringComparison.OrdinalIgnoreCase) AndAlso
                   a.Port = b.Port
        End Function

        ''' <summary>
        '''     The sandbox of an href: no backslashes, no <c>.</c>/<c>..</c> path segments, same
        '''     server, under the path of the root.
        ''' </summary>
        ''' <param name="resolved">The normalized target; filled in the verdict <c>Ok</c>.</param>
        Public Function CheckInRoot(root As Uri, baseUri As Uri, href As String, ByRef resolved As Uri) As ObixHrefCheck
            If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
            If baseUri Is Nothing Then Throw New ArgumentNullException(NameOf(baseUri))

            ' Cleared first, so every verdict other than Ok leaves resolved as Nothing.
            resolved = Nothing

            ' Missing or longer than MaxHrefLength: not an href that can be followed.
            If href Is Nothing OrElse href.Length > MaxHrefLength Then Return ObixHrefCheck.NotAUri

            ' Checks on the path part: everything before '?' or '#' (NOT "before the first slash":
            ' the '?' or '#' can come earlier than the path slash, e.g. "?next=/x"). The checks also
            ' look at the percent-decoded path: '\' may hide in a path as %5c.
            Dim pathLen As Integer = href.IndexOfAny(New Char() {"?"c, "#"c})
            Dim path As String = If(pathLen < 0, href, href.Substring(0, pathLen))
            ' Both checks also run on the percent-decoded path, because a raw path like "a%5cb" or
            ' "%2e%2e/x" only shows its backslash or dot segment after decoding.
            Dim pathDecoded As String = Uri.UnescapeDataString(path)

            If path.Contains("\"c) OrElse pathDecoded.Contains("\"c) Then
                Return ObixHrefCheck.Backslash
            End If
            If HasDotSegment(path) OrElse HasDotSegment(pathDecoded) Then
                Return ObixHrefCheck.DotSegment
            End If

            ' Resolution to an absolute location.
            Dim target As Uri = Resolve(baseUri, href)
            If target Is Nothing Then Return ObixHrefCheck.NotAUri

            ' The server check comes before normalization, so the path comparison only ever sees
            ' targets on the root's server.
            If Not SameServer(root, target) Then Return ObixHrefCheck.OtherServer

            Dim rootUri As Uri, targetUri As Uri
            Try
                rootUri = Normalize(root)
                targetUri = Normalize(target)
            Catch ex As UriFormatException
                ' A URI that cannot be rebuilt after normalization is not followable.
                Return ObixHrefCheck.NotAUri
            End Try

            ' A slash is added to both sides so root "/obix" becomes "/obix/". Then "/obix2/x"
            ' ("/obix2/x/") is rejected, while "/obix" itself and anything below it is accepted.
            If Not WithSlash(targetUri.AbsolutePath).StartsWith(WithSlash(rootUri.AbsolutePath), StringComparison.Ordinal) Then
                Return ObixHrefCheck.OutsideRoot
            End If

            resolved = targetUri
            Return ObixHrefCheck.Ok
        End Function

        Private Function HasDotSegment(path As String) As Boolean
            For Each segment As String In path.Split("/"c)
                ' Splitting on '/' yields empty segments for "//", and those are not dot segments.
                ' A segment like "..." is not one either.
                If segment = "." OrElse segment = ".." Then Return True
            Next
            Return False
        End Function

        ' ──────────────────────────────────────────────────────────────────────────────────
        ' WS scheme map -- WebSocket (RFC 6455) is an HTTP upgrade, and the authority form
        ' is identical to http.
        ' ──────────────────────────────────────────────────────────────────────────────────
        Private Function HttpScheme(uri As Uri) As String
            Select Case uri.Scheme.ToLowerInvariant()
                Case "ws" : Return "http"
                Case "wss" : Return "https"
                Case Else : Return uri.Scheme.ToLowerInvariant()
            End Select
        End Function

        ' ──────────────────────────────────────────────────────────────────────────────────
        ' Percent-encoding normalization: '%XX' escapes whose byte is an unreserved character
        ' decoded, hexadecimal digits uppercased.
        ' ──────────────────────────────────────────────────────────────────────────────────
        Private Function NormalizeEscapes(text As String) As String
            Dim builder As New StringBuilder(text.Length)
            Dim i As Integer = 0

            While i < text.Length
                If text(i) = "%"c AndAlso i + 2 < text.Length Then
                    Dim value As Integer
                    ' Two hex digits give a value from 0 to 255. "%7e" becomes '~' and is appended
                    ' decoded, while "%2f" becomes '/' and is re-emitted as "%2F".
                    If Integer.TryParse(text.AsSpan(i + 1, 2).ToString(), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, value) Then
                        ' Only ASCII unreserved characters are decoded. Escapes of other bytes,
                        ' including those from multi-byte UTF-8 sequences, stay escaped with
                        ' uppercase hex.
                        Dim ch As Char = ChrW(value)
                        If IsUnreserved(ch) Then
                            builder.Append(ch)
                        Else
                            builder.Append("%"c).Append(value.ToString("X2", Globalization.CultureInfo.InvariantCulture))
                        End If
                        i += 3
                        Continue While
                    End If
                End If

                ' A '%' not followed by two hex digits, such as "%zz" or a '%' near the end, is
                ' copied through unchanged.
                builder.Append(text(i))
                i += 1
            End While

            Return builder.ToString()
        End Function

        Private Function IsUnreserved(ch As Char) As Boolean
            Return Char.IsAsciiLetterOrDigit(ch) OrElse ch = "-"c OrElse ch = "."c OrElse ch = "_"c OrElse ch = "~"c
        End Function

        ' ──────────────────────────────────────────────────────────────────────────────────
        ' Document order: an object precedes its children, in the order of its child list.
        ' ──────────────────────────────────────────────────────────────────────────────────
        Private Iterator Function InDocumentOrder(root As ObixObject) As IEnumerable(Of ObixObject)
            Dim stack As New Stack(Of ObixObject)()
            stack.Push(root)

            While stack.Count > 0
                Dim current As ObixObject = stack.Pop()
                Yield current

                ' Children are pushed in reverse so the first child is popped first. This gives
                ' document order without recursion, so deep trees cannot overflow the call stack.
                For i As Integer = current.Children.Count - 1 To 0 Step -1
                    stack.Push(current.Children(i))
                Next
            End While
        End Function

#End Region

    End Module

    ''' <summary>The oBIX kinds with their canonical lowercase element names.</summary>
    Public Module ObixKinds

        ''' <summary>
        ''' Names(CInt(k)) indexes by the enum value, so the kinds must be numbered 0 to n-1 with no
        ''' gaps. Two kinds with the same name would make ToDictionary throw when the module is
        ''' first used.
        ''' </summary>
        Private ReadOnly Kinds As ObixKind() = CType([Enum].GetValues(GetType(ObixKind)), ObixKind())
        Private ReadOnly Names As String() = Kinds.Select(Function(k) k.ToString().ToLowerInvariant()).ToArray()
        Private ReadOnly ByName As Dictionary(Of String, ObixKind) = Kinds.ToDictionary(Function(k) Names(CInt(k)), Function(k) k, StringComparer.Ordinal)
        Private ReadOnly AllKinds As IReadOnlyList(Of ObixKind) = Array.AsReadOnly(Kinds)

        ''' <summary>Every oBIX kind.</summary>
        Public Function All() As IReadOnlyList(Of ObixKind)
            Return AllKinds
        End Function

        ''' <summary>Returns the canonical lowercase element name of <paramref name="kind"/>.</summary>
        Public Function ToName(kind As ObixKind) As String
            ' Rejects values outside the named kinds, including negative casts.
            If CInt(kind) < 0 OrElse CInt(kind) >= Names.Length Then
                Throw New ArgumentOutOfRangeException(NameOf(kind))
            End If
            Return Names(CInt(kind))
        End Function

        ''' <summary>Determines the oBIX kind by its canonical element name.</summary>
        Public Function TryParse(name As String, ByRef kind As ObixKind) As Boolean
            ' Obj is only the out value on failure; callers must check the return value.
            kind = ObixKind.Obj
            ' The lookup is case-sensitive, so "obj" parses and "Obj" does not.
            Return name IsNot Nothing AndAlso ByName.TryGetValue(name, kind)
        End Function

    End Module

End Namespace
