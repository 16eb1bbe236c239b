' Gates each front-end call for the multi-node engine update behind a permission check, then
' passes the request to OASMultiNodeUpdate and wraps its reply. Every public method first calls
' Denied and returns that result when it is not Nothing. Runtime calls that return a message
' string treat an empty string as success, which becomes an OK response; any other text becomes an
' ERROR response. Test and StartUpdate pass a credential resolver built from the request, which
' the runtime can call with a node name.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
' One-to-many engine updater (MultiNodeUpdate.*). Translates the front end's
' calls (config/state/run/folder/test) onto the OASMultiNodeUpdate runtime
' in the engine; no route attributes here.
Public Class MultiNodeUpdateControllerCore

    Public Class NodeConfig
        Public Property node As String
        Public Property selected As Boolean = True
        Public Property user As String
    End Class
    Public Class ConfigRequest
        Public Property nodes As List(Of NodeConfig)
        Public Property engineVersion As String
        Public Property downloadMissing As Boolean = True
        Public Property skipCurrent As Boolean = True
    End Class
    Public Class NodeCredential
        Public Property node As String
        Public Property user As String
        Public Property password As String
    End Class
    Public Class CredsRequest
        Public Property sharedUser As String
        Public Property sharedPassword As String
        Public Property creds As List(Of NodeCredential)
    End Class
    Public Class PasswordsRequest
        Public Property savePasswords As Boolean
        Public Property sharedUser As String
        Public Property sharedPassword As String
        Public Property passwords As List(Of NodeCredential)
    End Class
    Public Class TestRequest : Inherits CredsRequest
        Public Property nodes As List(Of String)
    End Class

    ''' <summary>
    ''' Returns Nothing when the caller may proceed. An empty username, or failing the
    ''' "UpdateOASVersion" check, yields 401, so callers must return any non-Nothing result
    ''' unchanged.
    ''' </summary>
    Private Shared Function Denied(ByVal session As WebRESTSession) As IActionResult
        If session.Username = "" Then Return New UnauthorizedResult()
        Dim temp As String = ""
        If Not OASUsers.ValidUserID(session.Username, session.CryptPassword, "UpdateOASVersion", temp, True) Then Return New UnauthorizedResult()
        Return Nothing
    End Function
    Private Shared Function Ok(Optional ByVal message As String = "") As IActionResult
        ' An empty message still produces a one-item list holding "", not an empty list.
        Dim r As New Messages.Response : r.status = "OK" : r.messages = New List(Of String)({message}) : Return New ObjectResult(r)
    End Function
    Private Shared Function Err(ByVal message As String) As IActionResult
        Dim r As New Messages.Response : r.status = "ERROR" : r.messages = New List(Of String)({message}) : Return New ObjectResult(r)
    End Function
    ''' <summary>
    ''' Builds a node-to-credential lookup with this precedence: a complete per-node entry from the
    ''' request, then the saved row credential, then the shared pair from the request, then the
    ''' saved shared credential, then the session user's own hash.
    ''' </summary>
    Private Shared Function CredResolver(ByVal session As WebRESTSession, ByVal req As CredsRequest) As Func(Of String, OASMultiNodeUpdate.NodeCred)
        Dim byNode As New Dictionary(Of String, NodeCredential)(StringComparer.OrdinalIgnoreCase)
        If Not req?.creds Is Nothing Then
            For Each nc In req.creds
                ' Node keys are trimmed and matched case-insensitively. If two entries name the
                ' same node, the later one overwrites the earlier.
                If Not nc Is Nothing AndAlso Not String.IsNullOrWhiteSpace(nc.node) Then byNode(nc.node.Trim()) = nc
            Next
        End If
        ' The shared user is trimmed but the password is not, so spaces inside a password survive.
        ' A null request leaves both values as "".
        Dim sharedUser As String = If(req?.sharedUser, "").Trim()
        Dim sharedPassword As String = If(req?.sharedPassword, "")
        ' These values are copied into locals here, so the returned function uses the session
        ' identity as it was when the resolver was built.
        Dim fallbackUser As String = session.Username : Dim fallbackHash As String = session.CryptPassword
        Return Function(node)
                   Dim nc As NodeCredential = Nothing
                   ' A per-node entry counts only when it has a non-blank user and a non-empty
                   ' password. For example, {node "A", user "x", password ""} falls through to the
                   ' saved row credential for "A".
                   If byNode.TryGetValue(node, nc) Then
                       If Not String.IsNullOrWhiteSpace(nc.user) AndAlso Not String.IsNullOrEmpty(nc.password) Then Return OASMultiNodeUpdate.NodeCred.FromPlain(nc.user.Trim(), nc.password)
                   End If
                   Dim savedRow = OASMultiNodeUpdate.SavedRowCred(node)
                   If Not savedRow Is Nothing Then Return savedRow
                   ' Both shared values must be non-empty; a shared user without a password skips
                   ' to the saved shared credential.
                   If sharedUser <> "" AndAlso sharedPassword <> "" Then Return OASMultiNodeUpdate.NodeCred.FromPlain(sharedUser, sharedPassword)
                   Dim saved = OASMultiNodeUpdate.SavedSharedCred()
                   If Not saved Is Nothing Then Return saved
                   ' Final fallback: the session user with its stored hash rather than a plain
                   ' password.
                   Return New OASMultiNodeUpdate.NodeCred() With {.User = fallbackUser, .Hash = fallbackHash}
               End Function
    End Function

    Public Shared Function GetState(ByVal session As WebRESTSession) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        Return New ObjectResult(OASMultiNodeUpdate.GetState())
    End Function
    Public Shared Function SaveConfig(ByVal session As WebRESTSession, ByVal req As ConfigRequest) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        If req Is Nothing Then Return Err("Missing configuration.")
        ' A null node list is sent as an empty sequence, and null entries are dropped before each
        ' is reduced to a (node, selected, user) tuple.
        Dim msg As String = OASMultiNodeUpdate.SaveConfig((If(req.nodes, New List(Of NodeConfig)())).Where(Function(n) Not n Is Nothing).Select(Function(n) Tuple.Create(n.node, n.selected, n.user)), req.engineVersion, req.downloadMissing, req.skipCurrent)
        Return If(msg = "", Ok(""), Err(msg))
    End Function
    Public Shared Function SavePasswords(ByVal session As WebRESTSession, ByVal req As PasswordsRequest) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        If req Is Nothing Then Return Err("Missing settings.")
        ' Only the node and password of each entry are forwarded; the per-entry user is not used
        ' here.
        Dim pairs = (If(req.passwords, New List(Of NodeCredential)())).Where(Function(c) Not c Is Nothing).Select(Function(c) Tuple.Create(c.node, c.password))
        Dim msg As String = OASMultiNodeUpdate.SavePasswordSettings(req.savePasswords, req.sharedUser, req.sharedPassword, pairs)
        Return If(msg = "", Ok(""), Err(msg))
    End Function
    Public Shared Function Folder(ByVal session As WebRESTSession) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        Return New ObjectResult(OASMultiNodeUpdate.FolderListing())
    End Function
    Public Shared Function CheckLatest(ByVal session As WebRESTSession, Optional ByVal prereleaseKey As String = "", Optional ByVal clearPrerelease As Boolean = False) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        Dim msg As String = OASMultiNodeUpdate.CheckLatest(prereleaseKey, clearPrerelease)
        Return If(msg = "", Ok(""), Err(msg))
    End Function
    Public Shared Function Test(ByVal session As WebRESTSession, ByVal req As TestRequest) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        ' An empty or missing node list is rejected before the runtime is touched.
        If req Is Nothing OrElse req.nodes Is Nothing OrElse req.nodes.Count = 0 Then Return Err("No engines to test.")
        OASMultiNodeUpdate.Test(req.nodes, CredResolver(session, req))
        ' Returns the full runtime state after the test instead of an OK message.
        Return New ObjectResult(OASMultiNodeUpdate.GetState())
    End Function
    Public Shared Function StartUpdate(ByVal session As WebRESTSession, ByVal req As CredsRequest) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        ' req may be Nothing here; the resolver's null-conditional reads let every node fall back
        ' to saved or session credentials.
        Dim msg As String = OASMultiNodeUpdate.StartUpdate(CredResolver(session, req))
        Return If(msg = "", Ok("Update started."), Err(msg))
    End Function
    Public Shared Function StopRun(ByVal session As WebRESTSession) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        ' Only asks the run to stop and answers OK at once, without waiting for the stop to
        ' finish.
        OASMultiNodeUpdate.RequestStop() : Return Ok("")
    End Function
    Public Shared Function CancelVerify(ByVal session As WebRESTSession, ByVal node As String) As IActionResult
        Dim d = Denied(session) : If Not d Is Nothing Then Return d
        ' A null node becomes "" before trimming, so the runtime never receives Nothing.
        OASMultiNodeUpdate.CancelVerify((If(node, "")).Trim()) : Return Ok("")
    End Function


End Class
End Namespace
