Imports ZalreZo.oBIXCore

Namespace oBIXServer

''' <summary>One inbound oBIX request: parsed URL + headers + decoded body.
'''   Versions are pass-through. <c>Decoded</c> is the request body chosen by the
'''   client's Content-Type (same codec registry as the client side); binary bodies
'''   decode to <c>opaque</c>. Filled in by the request dispatcher, consumed by
'''   handlers (never mutated by them). <c>User</c> and <see cref="Envelope"/> are
'''   deliberate pass-throughs for the deferred white-label plugin and update envelope.</summary>
Friend NotInheritable Class ObixServerRequest

    ''' <summary>HTTP method verb (uppercase).</summary>
    Friend Property Method As String = "GET"

    ''' <summary>Scheme, <c>http</c> or <c>https</c>.</summary>
    Friend Property Scheme As String = "http"

    ''' <summary>Authority (<c>Host</c> header value), e.g. <c>localhost:8080</c>.</summary>
    Friend Property Authority As String = "localhost"

    ''' <summary>Origin-form target, path plus query, e.g. <c>/obix/History/Rays/?format=json</c>.</summary>
    Friend Property RawTarget As String = "/obix/"

    ''' <summary>Accept header value, or <c>Nothing</c> when not sent.</summary>
    Friend Property Accept As String

    ''' <summary>Content-Type header value, or <c>Nothing</c>.</summary>
    Friend Property ContentType As String

    ''' <summary>Declared body length, or <c>Nothing</c> when unknown/unsupported.</summary>
    Friend Property ContentLength As Long?

    ''' <summary>Request body stream; empty when there is no body.
    '''   For chunked framing the drain strips the chunk markers so this stream holds the
    '''   decoded body bytes and <see cref="ContentLength"/> reports their total length.</summary>
    Friend Property Body As IO.Stream

    ''' <summary>True when the body exceeded the global cap before the handler read it;
    '''   Body carries the first chunk only and the dispatcher refuses with 413.</summary>
    Friend Property BodyTooLarge As Boolean

    ''' <summary>Raw Authorization header value, or Nothing.</summary>
    Friend Property Authorization As String

    ''' <summary>Resolved caller identity: Name is Nothing in anonymous mode or before
    '''   auth resolves it; Roles feed the group-level ACL. Anonymous
    '''   exists when oBIX security resolves to none. Pass-through beyond that.</summary>
    Friend Property User As ObixServerUser = ObixServerUser.Anonymous

    ''' <summary>True when the body arrived inside a batched update envelope;
    '''   for PUT on a value target the dispatcher routes the inner atomic into the
    '''   queued batch instead of applying it directly.</summary>
    Friend Property Envelope As Boolean

    ''' <summary>Decoded request body root, or Nothing when the request had no body.</summary>
    Friend Property Decoded As ObixObject

    ''' <summary>Dispatcher internal flag for the full-path guard (outer batch atomics).
    '''   Handlers never set it.</summary>
    Friend Property Handled As Boolean

    ''' <summary>Dispatcher internal: the accepted WebSocket session, carried on the
    '''   retagged Watch-bind atomic (and its rollback) so Watch.add can locate it.</summary>
    Friend Property Session As ObixServerWsContext
End Class

End Namespace
