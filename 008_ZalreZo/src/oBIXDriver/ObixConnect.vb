Imports System.Threading
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ' The outcome of DiscoverAsync. Lobby holds the Lobby when the connect
    ' succeeded; Error and Message carry the failure, Response the failed
    ' request's reply and Step the request that failed.

    Friend NotInheritable Class ObixDiscovery

        Property [Error] As ObixConnectError
            Get
                Return _Error
            End Get
            Set(value As ObixConnectError)
                _Error = value
            End Set
        End Property
        Private _Error As ObixConnectError

        Property Response As ObixResponse
            Get
                Return _Response
            End Get
            Set(value As ObixResponse)
                _Response = value
            End Set
        End Property
        Private _Response As ObixResponse

        Property Message As String
            Get
                Return _Message
            End Get
            Set(value As String)
                _Message = value
            End Set
        End Property
        Private _Message As String = ""

        Property Lobby As ObixLobbyInfo
            Get
                Return _Lobby
            End Get
            Set(value As ObixLobbyInfo)
                _Lobby = value
            End Set
        End Property
        Private _Lobby As ObixLobbyInfo

        Property [Step] As String
            Get
                Return _Step
            End Get
            Set(value As String)
                _Step = value
            End Set
        End Property
        Private _Step As String = ""

        ReadOnly Property Succeeded As Boolean
            Get
                ' Success is judged from Error alone, not from whether Lobby is set.
                Return Me.[Error] = ObixConnectError.None
            End Get
        End Property

    End Class

    ' The Lobby as a connect found it: the endpoint that answered, the version
    ' and encoding the server speaks, the binding the connection runs over,
    ' and what a driver needs after that: the about object, and the services
    ' the Lobby lists.

    Friend NotInheritable Class ObixLobbyInfo

        Property LobbyUri As Uri
            Get
                Return _LobbyUri
            End Get
            Set(value As Uri)
                _LobbyUri = value
            End Set
        End Property
        Private _LobbyUri As Uri

        Property Version As ObixVersion
            Get
                Return _Version
            End Get
            Set(value As ObixVersion)
                _Version = value
            End Set
        End Property
        Private _Version As ObixVersion

        Property Encoding As ObixEncoding
            Get
                Return _Encoding
            End Get
            Set(value As ObixEncoding)
                _Encoding = value
            End Set
        End Property
        Private _Encoding As ObixEncoding

        Property Binding As ClassFENREVELProperties.oBIXBindings
            Get
                Return _Binding
            End Get
            Set(value As ClassFENREVELProperties.oBIXBindings)
                _Binding = value
            End Set
        End Property
        Private _Binding As ClassFENREVELProperties.oBIXBindings

        Property AboutUri As Uri
            Get
                Return _AboutUri
            End Get
            Set(value As Uri)
                _AboutUri = value
            End Set
        End Property
        Private _AboutUri As Uri

        Property WatchServiceUri As Uri
            Get
                Return _WatchServiceUri
            End Get
            Set(value As Uri)
                _WatchServiceUri = value
            End Set
        End Property
        Private _WatchServiceUri As Uri

        Property BatchUri As Uri
            Get
                Return _BatchUri
            End Get
            Set(value As Uri)
                _BatchUri = value
            End Set
        End Property
        Private _BatchUri As Uri

        ' The content types the Lobby lists under its encodings object.

        Property Encodings As IReadOnlyList(Of String)
            Get
                Return _Encodings
            End Get
            Set(value As IReadOnlyList(Of String))
                _Encodings = value
            End Set
        End Property
        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so a 1.0 Lobby that never sets it still
        ''' answers Any and Count.
        ''' </summary>
        Private _Encodings As IReadOnlyList(Of String) = Array.Empty(Of String)()

        ' The bindings the Lobby lists. each entry names a binding. Only oBIX 1.1
        ' has the element; under 1.0 this stays empty.

        Property Bindings As IReadOnlyList(Of String)
            Get
                Return _Bindings
            End Get
            Set(value As IReadOnlyList(Of String))
                _Bindings = value
            End Set
        End Property
        ''' <summary>
        ''' Stays empty rather than Nothing under 1.0, for the same reason as Encodings.
        ''' </summary>
        Private _Bindings As IReadOnlyList(Of String) = Array.Empty(Of String)()

        ' Whether the bindings list the WebSocket binding. Under 1.0 this
        ' stays false.

        Property WebSocketListed As Boolean
            Get
                Return _WebSocketListed
            End Get
            Set(value As Boolean)
                _WebSocketListed = value
            End Set
        End Property
        Private _WebSocketListed As Boolean

        ' The about object, read while connecting: system identification, an
        ' object per key with its name and value.

        Property About As ObixObject
            Get
                Return _About
            End Get
            Set(value As ObixObject)
                _About = value
            End Set
        End Property
        Private _About As ObixObject

        ' The Lobby object, the entry point everything else leads from.

        Property LobbyObject As ObixObject
            Get
                Return _LobbyObject
            End Get
            Set(value As ObixObject)
                _LobbyObject = value
            End Set
        End Property
        Private _LobbyObject As ObixObject

        ' The base the Lobby resolved its references against. every href below
        ' resolves against it unless it is absolute.

        Property BaseUri As Uri
            Get
                Return _BaseUri
            End Get
            Set(value As Uri)
                _BaseUri = value
            End Set
        End Property
        Private _BaseUri As Uri

        ''' <summary>
        '''  The version a connect version setting asks for, nothing when the
        '''  setting is the auto selection.
        ''' </summary>
        Private Shared Function FromSetting(ByVal setting As ClassFENREVELProperties.oBIXVersions) As ObixVersion?

            Select Case setting
                Case ClassFENREVELProperties.oBIXVersions.V1_1
                    Return New Nullable(Of ObixVersion)(ObixVersion.V1_1)
                Case ClassFENREVELProperties.oBIXVersions.V1_0
                    Return New Nullable(Of ObixVersion)(ObixVersion.V1_0)
                ' The auto selection gives Nothing, so DiscoverAsync accepts whichever version the
                ' Lobby reports.
                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        '''  Whether a binding entry lists the WebSocket binding: by its name,
        '''  by its value ws, or by the address of the WebSocket specification.
        ''' </summary>
        Private Shared Function IsWebSocket(ByVal entry As ObixObject) As Boolean
            ' The name is tested before the value, and a match on either is enough.
            If String.Equals(entry.Name, "ws", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            ' Val may be Nothing, so it becomes empty here and Trim cannot fail.
            Dim contract As String = If(entry.Val, "").Trim()

            If String.Equals(contract, "ws", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            Dim parsed As Uri = Nothing

            ' A relative or unparsable value fails TryCreate and yields False. Host and path are
            ' compared ignoring case, so any address under that path on that host counts.
            Return Uri.TryCreate(contract, UriKind.Absolute, parsed) AndAlso
                   String.Equals(parsed.Host, "docs.oasis-open.org", StringComparison.OrdinalIgnoreCase) AndAlso
                   parsed.AbsolutePath.StartsWith("/obix/obix-websocket/", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        '''  The non empty entries of an object list: encodings lists the content
        '''  types of each child and a child might be unnamed.
        ''' </summary>
        Private Shared Function Entries(ByVal list As ObixObject,
                                        ByVal value As Func(Of ObixObject, String)) As IReadOnlyList(Of String)

            ' A missing list yields an empty array, never Nothing.
            If list Is Nothing Then Return Array.Empty(Of String)()

            ' The selector runs once per child. Children for which it returns Nothing or empty are
            ' dropped rather than kept as blanks.
            Return list.Children.Select(value).Where(Function(v) Not String.IsNullOrEmpty(v)).ToArray()
        End Function

        ''' <summary>
        '''  The address a named Lobby entry names, resolved against its
        '''  base. nothing when the entry is missing or has no href.
        ''' </summary>
        Private Shared Function EntryUri(ByVal root As ObixObject, ByVal name As String,
                                         ByVal base As Uri) As Uri

            Dim entry As ObixObject = root.Child(name)

            ' Returning Nothing here is what tells the caller that the about, watch or batch
            ' address is absent.
            If entry Is Nothing OrElse String.IsNullOrEmpty(entry.Href) Then
                Return Nothing
            End If

            Return ObixHrefs.Resolve(base, entry.Href)
        End Function

        ''' <summary>
        '''  Names a reply's root so that failing a connect says what was found
        '''  instead of a response code: the kind and the contract it claims.
        ''' </summary>
        Private Shared Function Describe(ByVal root As ObixObject) As String

            ' An empty Is reads as no contract. Two contracts a and b give "<kind> with is a b",
            ' with the kind lower-cased.
            Dim contract As String = If(root.[Is].Count = 0, " with no contract",
            " with is " & String.Join(" ", root.[Is]))

            Return "<" & root.Kind.ToString().ToLowerInvariant() & ">" & contract
        End Function

        ''' <summary>
        '''  The success line a connect logs once the binding and encoding are
        '''  settled.
        ''' </summary>
        Friend Shared Function ConnectedText(ByVal info As ObixLobbyInfo,
                                             ByVal endpoint As Uri) As String

            Dim bindingText As String = If(info.Binding = ClassFENREVELProperties.oBIXBindings.WebSocket,
            " over WebSocket" & If(endpoint Is Nothing, "", " at " & endpoint.GetLeftPart(UriPartial.Path)) & ".",
            " over REST.")

            ' Any encoding other than Json prints as XML. LobbyUri must be set before this is
            ' called.
            Dim result As String = "connected to " & info.LobbyUri.AbsoluteUri & ", oBIX " &
                           ObixVersions.ToText(info.Version) & ", " &
                           If(info.Encoding = ObixEncoding.Json, "JSON", "XML") & bindingText

            If info.About Is Nothing Then Return result

            ' Only About children with both a name and a value appear. An About with none of them
            ' still appends " About: " with nothing after it.
            Dim attributes As IEnumerable(Of String) = info.About.Children.Where(
            Function(c) Not String.IsNullOrEmpty(c.Name) AndAlso
                        Not String.IsNullOrEmpty(c.Val)).Select(Function(c) c.Name & " " & c.Val)

            Return result & " About: " & String.Join(", ", attributes)
        End Function

        ''' <summary>
        '''  A discovery for a request that did not answer. The failed request's
        '''  reply rides along; the message names the request, its status and
        '''  the server's reason.
        ''' </summary>
        Private Shared Function RequestFailed(ByVal session As ObixHttpSession,
                                              ByVal [step] As String,
                                              ByVal reply As ObixResponse,
                                              ByVal requested As Uri) As ObixDiscovery

            ' The address the reply reports wins over the one requested. The Lobby request passes
            ' Nothing, so when the reply has no address the message names no target.
            Dim endpoint As Uri = If(reply.Uri, requested)
            Dim target As String = If(endpoint Is Nothing, "", " to " & endpoint.AbsoluteUri)
            Dim result As ObixDiscovery = Failed(session, ObixConnectError.Request,
                                                 "the " & [step] & " request" & target & " failed, " &
                                                 ObixHttpSession.FailureName(reply.Failure) & ": " & reply.Message)
            ' Response and Step are set only for request failures. Other failures leave them at
            ' their defaults.
            result.Response = reply
            result.[Step] = [step]

            Return result
        End Function


        ''' <summary>
        '''  A discovery for a connect that stopped, message prefixed with the
        '''  interface.
        ''' </summary>
        Private Shared Function Failed(ByVal session As ObixHttpSession,
                                       ByVal [error] As ObixConnectError,
                                       ByVal message As String) As ObixDiscovery
            ' This uses the same prefix as the warnings and the success line, so every line from
            ' one interface starts alike.
            Return New ObixDiscovery() With {.[Error] = [error],
                                             .Message = "oBIX driver interface " &
                                             session.InterfaceName & ": " & message}
        End Function

        ''' <summary>
        '''  The oBIX implementation behind one connect. Reads the Lobby and
        '''  returns what it found, or the error and message of a connect that
        '''  stopped. It logs the warnings and, over REST, the success line.
        ''' </summary>
        Friend Shared Async Function DiscoverAsync(ByVal session As ObixHttpSession,
                                                   ByVal versionSetting As ClassFENREVELProperties.oBIXVersions,
                                                   ByVal encodingSetting As ClassFENREVELProperties.oBIXEncodings,
                                                   ByVal bindingSetting As ClassFENREVELProperties.oBIXBindings,
                                                   ByVal ct As CancellationToken) As Task(Of ObixDiscovery)
            ' A null session throws before any request is made. Below, the encoding is forced to
            ' XML for the Lobby read, whatever the setting.
            ArgumentNullException.ThrowIfNull(session, NameOf(session))

            ' The Lobby and the setup reads are plain reads. the configured
            ' format applies to the data reads, not here.

            session.Encoding = ObixEncoding.Xml

            ' The entry page answers with the Lobby. Its root names the version
            ' the server speaks.

            Dim rootResponse As ObixResponse = Await session.GetAsync("", ct).ConfigureAwait(False)

            ' A failed Lobby request gives a Request error, not NotALobby.
            If Not rootResponse.Succeeded Then
                Return RequestFailed(session, "Lobby", rootResponse, Nothing)
            End If

            ' Every message and the base below use the address the reply reports.
            Dim lobbyAddress As Uri = rootResponse.Uri

            ' A reply that succeeded but carried no document fails as NotALobby.
            If rootResponse.Document Is Nothing Then
                Return Failed(session, ObixConnectError.NotALobby,
                              "the reply from " & lobbyAddress.AbsoluteUri & " is empty, not an oBIX Lobby")
            End If

            Dim root As ObixObject = rootResponse.Document.Root

            ' The version comes from the document. No version means the root is not a Lobby, and
            ' Describe reports what the root is instead.
            Dim found As ObixVersion? = ObixVersions.FromLobby(rootResponse.Document)

            If Not found.HasValue Then
                Return Failed(session, ObixConnectError.NotALobby,
                              "the reply from " & lobbyAddress.AbsoluteUri & " is not an oBIX Lobby; its root is " & Describe(root))
            End If

            Dim discovered As ObixVersion = found.Value
            Dim configured? As ObixVersion = FromSetting(versionSetting)

            ' Only a fixed setting is checked, and a mismatch fails the connect rather than
            ' falling back.
            If configured.HasValue AndAlso configured.Value <> discovered Then
                Return Failed(session, ObixConnectError.Version,
                              "the Lobby at " & lobbyAddress.AbsoluteUri & " is oBIX " &
                              ObixVersions.ToText(discovered) & ", but the oBIX Version property is " &
                              ObixVersions.ToText(configured.Value))
            End If

            Dim info As New ObixLobbyInfo()
            info.LobbyUri = lobbyAddress
            info.Version = discovered

            ' REST binding. Only oBIX 1.1 lists encodings and bindings.

            info.Binding = ClassFENREVELProperties.oBIXBindings.REST

            ' Under 1.0 the lists keep their empty defaults and WebSocketListed stays False, which
            ' later makes JSON and WebSocket unavailable.
            If discovered = ObixVersion.V1_1 Then

                info.Encodings = Entries(root.Child("encodings"), Function(entry) entry.Val)
                Dim bindingList As ObixObject = root.Child("bindings")
                ' A binding is named by its Name, or by its Val when the child is unnamed.
                info.Bindings = Entries(bindingList, Function(entry) If(String.IsNullOrEmpty(entry.Name), entry.Val, entry.Name))
                info.WebSocketListed = bindingList IsNot Nothing AndAlso bindingList.Children.Any(AddressOf IsWebSocket)
            End If

            ' A content type that FromContentType cannot map counts as XML, so only a recognised
            ' JSON type turns this on. Under 1.0 the list is empty, so this is False.
            Dim json As Boolean = info.Encodings.Any(
            Function(e) ObixNegotiation.FromContentType(e).GetValueOrDefault(ObixEncoding.Xml) = ObixEncoding.Json)

            ' XML always succeeds. JSON fails the connect unless it is listed. Any other setting
            ' takes JSON when it is listed and XML otherwise.
            Select Case encodingSetting
                Case ClassFENREVELProperties.oBIXEncodings.XML
                    info.Encoding = ObixEncoding.Xml

                Case ClassFENREVELProperties.oBIXEncodings.JSON
                    If Not json Then
                        ' The message separates a 1.0 Lobby, which cannot list encodings, from a
                        ' 1.1 Lobby that leaves JSON out.
                        Dim reason As String = If(discovered = ObixVersion.V1_0,
                                            " is oBIX 1.0, which has no JSON encoding",
                                            " does not list the JSON encoding (application/json)")
                        Return Failed(session, ObixConnectError.Encoding,
                                      "the Lobby at " & lobbyAddress.AbsoluteUri & reason &
                                      ", but the oBIX Encoding property is JSON")
                    End If

                    info.Encoding = ObixEncoding.Json


                Case Else
                    info.Encoding = If(json, ObixEncoding.Json, ObixEncoding.Xml)
            End Select

            ' From here on the connect is a session that runs. The session knows
            ' the version and encoding the reads carry, and the Lobby is what
            ' the watch and batch requests run on.

            Dim base As Uri = lobbyAddress
            ' A root href rebases the references. If it does not resolve, the answering address
            ' stays the base.
            If Not String.IsNullOrEmpty(root.Href) Then
                base = If(ObixHrefs.Resolve(lobbyAddress, root.Href), lobbyAddress)
            End If

            info.LobbyObject = root
            info.BaseUri = base
            info.AboutUri = EntryUri(root, "about", base)
            info.WatchServiceUri = EntryUri(root, "watchService", base)
            info.BatchUri = EntryUri(root, "batch", base)

            ' These are set only after negotiation, so the about read below already travels in the
            ' chosen encoding.
            session.Version = discovered
            session.Encoding = info.Encoding

            ' The setup reads gather their warnings, which are logged once
            ' below. A missing about is a warning; a failed about request
            ' fails the connect.

            Dim warnings As New List(Of String)

            ' A Lobby without an about entry only produces a warning, and the connect goes on
            ' without About.
            If info.AboutUri Is Nothing Then
                warnings.Add("the Lobby at " & lobbyAddress.AbsoluteUri & " has no about; it is not read")
            Else
                Dim aboutResponse As ObixResponse = Await session.GetAsync(info.AboutUri.AbsoluteUri, ct).ConfigureAwait(False)

                ' A failed about request fails the connect, naming the about address when the
                ' reply has none.
                If Not aboutResponse.Succeeded Then
                    Return RequestFailed(session, "about", aboutResponse, info.AboutUri)
                End If

                ' A successful about with no document leaves About as Nothing, and the success
                ' line then omits its About part.
                info.About = aboutResponse.Document?.Root
            End If

            ' The WebSocket binding is used only with a 1.1 Lobby that lists
            ' it; otherwise REST answers the request, with a warning.

            If bindingSetting = ClassFENREVELProperties.oBIXBindings.WebSocket Then

                ' Any other binding setting keeps REST with no warning. WebSocket needs both a 1.1
                ' Lobby and a listing, and missing either keeps REST and adds a warning.
                If discovered = ObixVersion.V1_0 Then
                    warnings.Add("the Lobby at " & lobbyAddress.AbsoluteUri &
                             " is oBIX 1.0, which has no WebSocket binding; REST is used")
                ElseIf Not info.WebSocketListed Then
                    warnings.Add("the Lobby at " & lobbyAddress.AbsoluteUri &
                             " does not list the WebSocket binding; REST is used")
                Else
                    info.Binding = ClassFENREVELProperties.oBIXBindings.WebSocket
                End If
            End If

            ' The warnings are logged here, before the success line.

            Dim prefix As String = "oBIX driver interface " & session.InterfaceName & ": "

            ' Warnings go through the error log with a warning marker, in the order they were
            ' gathered and before the success line.
            For Each reason As String In warnings
                session.Log.Error(prefix & "warning, " & reason)
            Next

            ' Over REST the success line is logged here. Over the WebSocket
            ' binding it is not logged here.

            If info.Binding = ClassFENREVELProperties.oBIXBindings.REST Then
                ' REST needs no endpoint in the line. Over WebSocket nothing is logged here, and
                ' ConnectedText takes an endpoint for that case.
                session.Log.Error(prefix & ConnectedText(info, Nothing))
            End If

            ' A success carries only Lobby, while Message and Step keep their empty defaults.
            Return New ObixDiscovery() With {.Lobby = info}
        End Function

    End Class

End Namespace
