Imports ZalreZo.oBIXCore

Namespace oBIXServer

    ''' <summary>
    ''' Builds the oBIX server's fixed navigation pages: the lobby, the about page
    ''' and the batch operation. Each page is an ordinary <see cref="ObixObject"/>
    ''' tree like a served tag, owned here in its one builder.
    ''' </summary>
    Friend NotInheritable Class ObixServerLobby

        ''' <summary>
        ''' The fenrevel tag space's URI, listed by the lobby.
        ''' </summary>
        Friend Const FenrevelTagSpaceUri As String = "https://tagspaces.example/obix/tagspaces/main/"

        ''' <summary>
        ''' The fenrevel tag space's version instance.
        ''' </summary>
        Friend Const FenrevelTagSpaceVersion As String = "1.0"

        ''' <summary>
        ''' The HTTP binding's uri instance in the lobby's binding list.
        ''' </summary>
        Friend Const HttpBindingName As String = "http"

        ''' <summary>
        ''' The HTTP binding's human-readable display name.
        ''' </summary>
        Friend Const HttpBindingDisplayName As String = "HTTP Binding"

        ''' <summary>
        ''' The HTTP binding document.
        ''' </summary>
        Friend Const HttpBindingUri As String = "http://docs.oasis-open.org/obix/obix-rest/v1.0/obix-rest-v1.0.pdf"

        ''' <summary>
        ''' The HTTP binding document's version instance.
        ''' </summary>
        Friend Const HttpBindingVersion As String = "1.0"

        ''' <summary>
        ''' The WebSocket binding's uri instance and the name of the lobby's endpoint uri.
        ''' </summary>
        Friend Const WsBindingName As String = "ws"

        ''' <summary>
        ''' The WebSocket binding's human-readable display name.
        ''' </summary>
        Friend Const WsBindingDisplayName As String = "WebSocket Binding"

        ''' <summary>
        ''' The Latest WebSocket binding document.
        ''' </summary>
        Friend Const WsBindingUri As String = "http://docs.oasis-open.org/obix/obix-websocket/v1.0/csprd01/obix-websocket-v1.0-csprd01.html"

        ''' <summary>
        ''' The WebSocket binding document's version instance.
        ''' </summary>
        Friend Const WsBindingVersion As String = "1.0"

        ''' <summary>
        ''' The abstime value format, with the zone's offset.
        ''' </summary>
        Private Const AbstimeFormat As String = "yyyy-MM-dd'T'HH:mm:ss.fffzzz"

        ''' <summary>
        ''' Maps a root href to the fixed endpoint of a WebSocket connection.
        ''' An href that has no http or https scheme is left as it is.
        ''' </summary>
        Friend Shared Function WsEndpointOf(rootHref As String) As String
            ' Nothing stays Nothing, so the ws uri then has no value.
            If rootHref Is Nothing Then Return Nothing
            If rootHref.StartsWith("https:", StringComparison.OrdinalIgnoreCase) Then Return "wss:" & rootHref.Substring(6)
            If rootHref.StartsWith("http:", StringComparison.OrdinalIgnoreCase) Then Return "ws:" & rootHref.Substring(5)
            Return rootHref
        End Function

        ''' <summary>
        ''' No instance state, never built.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The lobby page, every child an interface href relative to the lobby. The 1.1 tags,
        ''' encodings and bindings children
        ''' describe the server to a newer version client and are left out at 1.0.
        ''' </summary>
        Friend Shared Function Lobby(version As ObixVersion,
                                     rootHref As String,
                                     Optional exposeAlarms As Boolean = True,
                                     Optional exposeAlarmLogs As Boolean = True,
                                     Optional exposeHistories As Boolean = True) As ObixObject
            Dim page As New ObixObjectBuilder(ObixKind.Obj) With {.Href = rootHref}
            page.Is.Add("obix:Lobby")
            ' Child hrefs are relative, so they resolve against the lobby's own href.
            page.Children.Add(RefTo("about", "about/", "obix:About"))
            page.Children.Add(BatchOp("batch/"))
            page.Children.Add(RefTo("watchService", "watchService/", "obix:WatchService"))
            page.Children.Add(RefTo("tags", "tags/", Nothing))
            ' A switched-off feature is left out of the lobby entirely, with no ref to it.
            If exposeAlarms Then page.Children.Add(RefTo("alarms", "alarms/", "obix:AlarmSubject"))
            If exposeAlarmLogs Then page.Children.Add(RefTo("alarmLogs", "alarmLogs/", Nothing))
            If exposeHistories Then page.Children.Add(RefTo("histories", "histories/", Nothing))

            ' Only V1_1 gets the tagspaces, encodings, bindings and ws children. Every other
            ' version gets the base page.
            If version = ObixVersion.V1_1 Then
                Dim tagspaces As ObixObjectBuilder = ListOf("tagspaces", "obix:uri")
                tagspaces.Children.Add(TagSpace("obix", ObixVersions.NamespaceOf(ObixVersion.V1_1), "1.1"))
                tagspaces.Children.Add(TagSpace("fenrevel", FenrevelTagSpaceUri, FenrevelTagSpaceVersion))
                page.Children.Add(tagspaces.Build())

                Dim encodings As ObixObjectBuilder = ListOf("encodings", "obix:str")
                encodings.Children.Add(New ObixObjectBuilder(ObixKind.Str) With {.Val = "text/xml"}.Build())
                encodings.Children.Add(New ObixObjectBuilder(ObixKind.Str) With {.Val = "application/json"}.Build())
                page.Children.Add(encodings.Build())

                Dim bindings As ObixObjectBuilder = ListOf("bindings", "obix:uri")
                Dim http As New ObixObjectBuilder(ObixKind.Uri) With {.Name = HttpBindingName, .DisplayName = HttpBindingDisplayName, .Val = HttpBindingUri}
                http.Children.Add(StrOf("version", HttpBindingVersion))
                bindings.Children.Add(http.Build())
                Dim ws As New ObixObjectBuilder(ObixKind.Uri) With {.Name = WsBindingName, .DisplayName = WsBindingDisplayName, .Val = WsBindingUri}
                ws.Children.Add(StrOf("version", WsBindingVersion))
                bindings.Children.Add(ws.Build())
                page.Children.Add(bindings.Build())

                ' Also named "ws", like the WebSocket binding. It sits on the page rather than in
                ' the bindings list, so the two names do not share a parent.
                page.Children.Add(New ObixObjectBuilder(ObixKind.Uri) With {.Name = WsBindingName, .Val = WsEndpointOf(rootHref)}.Build())
            End If
            Return page.Build()
        End Function

        ''' <summary>
        ''' The batch operation object, the same at every version.
        ''' </summary>
        Friend Shared Function BatchOp(href As String) As ObixObject
            Dim op As New ObixObjectBuilder(ObixKind.Op) With {
                .Name = "batch",
                .Href = href}
            op.In.Add("obix:BatchIn")
            op.Out.Add("obix:BatchOut")
            Return op.Build()
        End Function

        ''' <summary>
        ''' The identity page, in the engine's chosen zone and the version's shape. The ts of
        ''' abstime carries the zone's offset and, as a suffix, its IANA name - the version's
        ''' string - or no suffix at all when the zone has none.
        ''' </summary>
        Friend Shared Function About(version As ObixVersion, href As String, engine As ObixServerEngine) As ObixObject
            ' Throws ArgumentNullException for a Nothing engine.
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            Dim resolvedZone As TimeZoneInfo = engine.TimeZone
            ' An engine with no zone is served in UTC.
            If resolvedZone Is Nothing Then resolvedZone = TimeZoneInfo.Utc
            ' Can be Nothing when the zone has no IANA name. Both abstimes then carry no tz.
            Dim tz As String = IanaNameOf(resolvedZone)
            Dim page As New ObixObjectBuilder(ObixKind.Obj) With {.Href = href}
            page.Is.Add("obix:About")
            ' Any version other than V1_0 is reported as "1.1".
            page.Children.Add(StrOf("obixVersion", If(version = ObixVersion.V1_0, "1.0", "1.1")))
            page.Children.Add(StrOf("serverName", engine.ServerName))
            page.Children.Add(AbstimeOf("serverTime", engine.Now, resolvedZone, tz))
            page.Children.Add(AbstimeOf("serverBootTime", engine.BootTime, resolvedZone, tz))
            page.Children.Add(StrOf("vendorName", engine.VendorName))
            page.Children.Add(StrOf("productName", engine.ProductName))
            page.Children.Add(StrOf("productVersion", engine.ProductVersion))
            ' The tz element appears only at 1.1 and only when an IANA name was found.
            If version = ObixVersion.V1_1 AndAlso Not tz Is Nothing Then page.Children.Add(StrOf("tz", tz))
            Return page.Build()
        End Function

        ''' <summary>
        ''' The zone's IANA name - Linux names its zones in IANA form, Windows does not. The
        ''' abstime suffix and the tz element are IANA names.
        ''' </summary>
        Friend Shared Function IanaNameOf(zone As TimeZoneInfo) As String
            If zone Is Nothing Then Return Nothing
            ' HasIanaId is true for zones from the IANA database, which is the usual case on
            ' Linux.
            If zone.HasIanaId Then Return zone.Id
            Dim iana As String = Nothing
            ' A Windows zone is mapped through the runtime's table, e.g. "Pacific Standard Time"
            ' to "America/Los_Angeles". An unmapped zone gives Nothing.
            If TimeZoneInfo.TryConvertWindowsIdToIanaId(zone.Id, iana) Then Return iana
            Return Nothing ' no name - the abstime carries no suffix
        End Function

        ''' <summary>
        ''' The dateTime of instant in zone - the version's shape, shared by the abstime facet
        ''' and the history rollover.
        ''' </summary>
        Friend Shared Function AbstimeVal(instant As DateTimeOffset, zone As TimeZoneInfo) As String
            ' ConvertTime keeps the instant and changes only the offset. zzz writes it as
            ' "+02:00". The invariant culture keeps ":" as the time separator whatever the thread
            ' culture is.
            Return TimeZoneInfo.ConvertTime(instant, If(zone, TimeZoneInfo.Utc)).ToString(AbstimeFormat, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function AbstimeOf(name As String, instant As DateTimeOffset, zone As TimeZoneInfo, tz As String) As ObixObject
            Return New ObixObjectBuilder(ObixKind.Abstime) With {.Name = name, .Val = AbstimeVal(instant, zone), .Tz = tz}.Build()
        End Function

        Private Shared Function StrOf(name As String, val As String) As ObixObject
            ' A Nothing value becomes "", so every str child has a val.
            Return New ObixObjectBuilder(ObixKind.Str) With {.Name = name, .Val = If(val, "")}.Build()
        End Function

        Private Shared Function RefTo(name As String, href As String, contract As String) As ObixObject
            Dim b As New ObixObjectBuilder(ObixKind.Ref) With {.Name = name, .Href = href}
            ' A Nothing contract leaves the ref with no is list.
            If Not contract Is Nothing Then b.Is.Add(contract)
            Return b.Build()
        End Function

        Private Shared Function ListOf(name As String, contract As String) As ObixObjectBuilder
            Dim b As New ObixObjectBuilder(ObixKind.List) With {.Name = name}
            ' The list's of contract is set, but the list itself starts with no items.
            b.Of.Add(contract)
            Return b
        End Function

        Private Shared Function TagSpace(prefix As String, uri As String, version As String) As ObixObject
            Dim b As New ObixObjectBuilder(ObixKind.Uri) With {.Name = prefix, .Val = uri}
            b.Children.Add(StrOf("version", version))
            Return b.Build()
        End Function

    End Class

End Namespace
