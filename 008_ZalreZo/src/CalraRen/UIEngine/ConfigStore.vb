' Keeps the dashboard configuration in a shared in-memory JObject and saves it to the store
' reached through OASNetwork by way of a background queue. It also manages a separate list of
' named saved configs. Callers change the cache at once and push a ConfigUpdater onto an unbounded
' channel. ExecuteAsync, the single reader, saves each item in arrival order through
' ProcessConfigSave and SetDashObject, then completes that item's CompletionSource. Reads come
' from the cache and fall back to the store, then to the built-in default, when the cache is
' empty; saved configs live as one JSON array under their own key and are limited to dashboard
' admins.
Imports System.Threading
Imports System.Threading.Channels
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.Extensions.Hosting
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CalraRen.UIEngine

    ''' <summary>
    ''' Runs as a hosted background service so the save loop lives as long as the host. All state is
    ''' Shared, so every caller shares one cache and one queue.
    ''' </summary>
    Public NotInheritable Class ConfigStore
        Inherits BackgroundService

        ''' <summary>
        ''' Parsed once and only ever handed out as deep clones, so edits to the cache never alter
        ''' the default.
        ''' </summary>
        Private Shared _defconfig As JObject = JObject.Parse(DEFAULTCONFIG)
        ''' <summary>
        ''' An empty object (Count 0) means nothing has been loaded yet, which sends GetRawConfig to
        ''' the store.
        ''' </summary>
        Private Shared _config As New JObject
        ''' <summary>
        ''' Prepended to every key read or written through GetDashObject and SetDashObject.
        ''' </summary>
        Private Const DASHPREFIX As String = "_OASDash_"
        Private Const DASHCONFIG As String = "dashconfig"
        ''' <summary>
        ''' Newtonsoft's parser accepts the unquoted property names and single-quoted strings used
        ''' here. The default holds one project with id default, no screens and the groups
        ''' DashEditors (access 1) and DashAdmins (access 2).
        ''' </summary>
        Private Const DEFAULTCONFIG As String = "{ 
            title: 'OAS Open UI Engine', logo: '/images/logos/oas_logo.png', idle: true, idletime: 30, tokenValidationInterval: 120, idlewarn: 60,
            projects: [ { id: 'default', title: 'My First Project', secgroups: [ {name:'DashEditors', access:1}, {name:'DashAdmins', access:2} ], screens: [] } ]
        }"
        Private Const DASHSTOREDCONFIGS As String = "dashstoredconfigs"

        Private Shared ReadOnly _writer As ChannelWriter(Of ConfigUpdater)
        Private Shared ReadOnly _reader As ChannelReader(Of ConfigUpdater)

        ''' <summary>
        ''' Unbounded, so WriteAsync and TryWrite succeed at once until StopAsync completes the
        ''' writer; _writer and _reader are its two ends.
        ''' </summary>
        Private Shared ReadOnly _operationQueue As Channel(Of ConfigUpdater)

        ''' <summary>
        ''' Taken only by DeleteStoredConfig and SetStoredConfig, so two requests cannot both read
        ''' the list, change it and write it back, losing one change.
        ''' </summary>
        Private Shared ReadOnly _storedConfigsLock As New Object()

        Shared Sub New()
            ' SingleReader matches the one ExecuteAsync loop; SingleWriter is False because any
            ' request thread may queue an update.
            _operationQueue = Channel.CreateUnbounded(Of ConfigUpdater)(New UnboundedChannelOptions() With {
                .SingleReader = True,
                .SingleWriter = False
            })
            _writer = _operationQueue.Writer
            _reader = _operationQueue.Reader
        End Sub

#Region "Utility Functions"

        Private Shared Function GetDashObject(key As String) As String
            Return GetDashObject(Nothing, key)
        End Function

        ''' <summary>
        ''' The lookup passes an empty username and password whatever session is given. It returns
        ''' the stored string only when the reply has at least two entries and the first is Success;
        ''' any other reply yields Nothing.
        ''' </summary>
        Private Shared Function GetDashObject(session As WebRESTSession, key As String) As String
            key = DASHPREFIX & key
            Dim username As String = ""
            Dim password As String = ""
            Dim rv As String = Nothing
            Dim rvar = OASNetwork.SecureGetOPCSystemsObject(username, password, "CustomObjectGetValue" & key, 1)
            If Not IsNothing(rvar) AndAlso rvar.Length >= 2 Then
                If CStr(rvar(0)) = "Success" Then rv = rvar(1)
            Else : Return Nothing
            End If
            Return rv
        End Function

#End Region

#Region "Config Functions"

        ''' <summary>
        ''' The cache takes the caller's object itself, not a clone, so later edits by the caller
        ''' show in the cache. The item's completion is never awaited, and once StopAsync has
        ''' completed the writer, TryWrite returns False and the update is not saved.
        ''' </summary>
        Public Shared Sub QueueDashConfigUpdate(session As WebRESTSession, config As JObject)
            _config = config
            Dim configString = config.ToString(Formatting.None)
            Dim item = New ConfigUpdater() With {
                ._session = session,
                ._configString = configString
            }
            _writer.TryWrite(item)
        End Sub

        ''' <summary>
        ''' Every return is a deep clone, so callers may edit the result without touching the cache.
        ''' On a first call against an empty store, the default is cached and queued for saving
        ''' without waiting for that save.
        ''' </summary>
        Public Shared Function GetRawConfig(session As WebRESTSession) As JObject
            If _config.Count > 0 Then
                Return _config.DeepClone()
            Else
                Dim config As String = GetDashObject(DASHCONFIG)
                If (String.IsNullOrWhiteSpace(config)) Then
                    _config = _defconfig.DeepClone()
                    ' UpdateDashConfig re-clones into _config and queues the save; its task is not
                    ' awaited here, so a save failure does not reach this caller.
                    UpdateDashConfig(session, _config)
                Else : _config = JObject.Parse(config)
                End If
                Return _config.DeepClone()
            End If
        End Function

        ''' <summary>
        ''' Only DashAdmin sessions get a list; everyone else gets Nothing. A blank store is seeded
        ''' with an empty array so later reads parse. With stripData, each entry's data payload is
        ''' removed from this parsed copy only, leaving metadata such as id and fileName while the
        ''' store stays unchanged.
        ''' </summary>
        Friend Shared Function GetStoredConfigs(session As WebRESTSession, Optional stripData As Boolean = True) As JArray
            Dim secLevel = ConfigSecurity.DashAccessLevel(session)
            If secLevel <> ConfigSecurity.DashboardAccessLevel.DashAdmin Then Return Nothing
            Dim secs As String = GetDashObject(session, DASHSTOREDCONFIGS)
            If (String.IsNullOrWhiteSpace(secs)) Then
                secs = "[]"
                SetDashObject(session, DASHSTOREDCONFIGS, secs)
            End If
            Dim jsecs As JToken = JToken.Parse(secs)
            ' A stored value that is not a top-level array also yields Nothing, which callers
            ' treat the same as no access.
            If Not jsecs.GetType() Is GetType(JArray) Then Return Nothing
            Dim jarr As JArray = jsecs
            If stripData Then
                For Each el As JObject In jarr
                    el.Property("data").Remove()
                Next
            End If
            Return jarr
        End Function

        ''' <summary>
        ''' Matches on the entry's id, not its fileName, and returns the first match's data object;
        ''' entries without data or with a blank id are skipped. Non-admins and unknown ids both get
        ''' Nothing.
        ''' </summary>
        Friend Shared Function GetStoredConfig(session As WebRESTSession, id As String) As JObject
            Dim storedConfigs = GetStoredConfigs(session, False)
            If Not IsNothing(storedConfigs) Then
                For Each el As JObject In storedConfigs
                    Dim rv As JObject = el("data")
                    If Not IsNothing(rv) Then
                        Dim lid As String = ConfigUtils.GetStringValue(el, "id")
                        If Not String.IsNullOrWhiteSpace(lid) Then
                            If lid = id Then Return rv
                        End If
                    End If
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Holds the lock across read, remove and write. i counts every element visited, skipped
        ''' ones included, so it stays the array index of the match. Non-admins get Unauthorized; an
        ''' unknown id still gets Ok with nothing changed.
        ''' </summary>
        Friend Shared Function DeleteStoredConfig(session As WebRESTSession, id As String) As IActionResult
            SyncLock _storedConfigsLock
            Dim storedConfigs = GetStoredConfigs(session, False)
            Dim i As Integer = 0
            Dim prevent As Boolean = False
            If Not IsNothing(storedConfigs) Then
                For Each el As JObject In storedConfigs
                    Dim data As JObject = el("data")
                    If Not IsNothing(data) Then
                        Dim lid As String = ConfigUtils.GetStringValue(el, "id")
                        If Not String.IsNullOrWhiteSpace(lid) Then
                            If lid = id Then
                                prevent = True
                                Exit For
                            End If
                        End If
                    End If
                    i += 1
                Next
            Else : Return New UnauthorizedResult()
            End If
            If prevent Then
                storedConfigs.RemoveAt(i)
                SetDashObject(session, DASHSTOREDCONFIGS, storedConfigs.ToString())
            End If
            Return New OkResult()
            End SyncLock
        End Function

        ''' <summary>
        ''' Requires a non-blank fileName and appends a new entry with a fresh id and timestamp. Any
        ''' exception while parsing, preparing or storing gives BadRequest; non-admins get Nothing.
        ''' </summary>
        Public Shared Function SetStoredConfig(session As WebRESTSession, data As String) As IActionResult
            SyncLock _storedConfigsLock
            Dim storedConfigs = GetStoredConfigs(session, False)
            If Not IsNothing(storedConfigs) Then
                Dim rd As New Messages.Response()
                rd.status = "OK"
                rd.messages = New List(Of String)

                Try
                    Dim cdata As JObject = JObject.Parse(data)
                    Dim fname As String = ConfigUtils.GetStringValue(cdata, "fileName")
                    ' Receives a clone of the live cache, so nothing done to that argument reaches
                    ' the cache; it runs before the fileName check.
                    ConfigUtils.populateScreens(_config.DeepClone(), cdata)
                    If String.IsNullOrWhiteSpace(fname) Then Throw New System.Exception

                    Dim uid = ConfigUtils.GetObjId()

                    If Not IsNothing(storedConfigs) Then

                        'Search for existing config name and replac it
                        Dim fid = fname
                        Dim i As Integer = 1
                        ' No existing entry is overwritten; a clashing name gets a numbered
                        ' suffix. With Plant and Plant (1) stored, Plant is found, then Plant (1),
                        ' so the new entry is saved as Plant (2). Only entries with data and a
                        ' non-blank id count as clashes.
                        Do
                            Dim found As Boolean = False
                            For Each el As JObject In storedConfigs
                                Dim eldata As JObject = el("data")
                                If Not IsNothing(eldata) Then
                                    Dim lid As String = ConfigUtils.GetStringValue(el, "id")
                                    Dim lfid = ConfigUtils.GetStringValue(el, "fileName")
                                    If Not String.IsNullOrWhiteSpace(lid) Then
                                        If lfid = fid Then
                                            found = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            If Not found Then
                                cdata("fileName") = fid
                                Exit Do
                            End If
                            fid = $"{fname} ({i})"
                            i += 1
                        Loop

                        Dim nel As JObject = JObject.Parse("{}")
                        nel("id") = uid
                        ' Local time in the host's current culture format, so the text form
                        ' depends on the server settings.
                        nel("dt") = Date.Now.ToString()
                        nel("fileName") = cdata("fileName")
                        ' The whole posted object, with its possibly renamed fileName, becomes the
                        ' payload that GetStoredConfig returns.
                        nel("data") = cdata
                        storedConfigs.Add(nel)
                        SetDashObject(session, DASHSTOREDCONFIGS, storedConfigs.ToString())
                        rd.messages.Add("Config Saved")
                        rd.data = cdata
                    End If
                Catch ex As System.Exception
                    Return New BadRequestResult()
                End Try
                Return New ObjectResult(rd)
            End If
            Return Nothing
            End SyncLock
        End Function

#End Region

#Region "Config Update Thread"

        ''' <summary>
        ''' Parses the constant afresh instead of cloning _defconfig; either way the cache gets an
        ''' independent copy.
        ''' </summary>
        Public Shared Async Function ResetDashConfig(session As WebRESTSession) As Task(Of Boolean)
            Return Await UpdateDashConfig(session, JObject.Parse(DEFAULTCONFIG))
        End Function
        Public Shared Async Function UpdateDashConfig(session As WebRESTSession, config As String) As Task(Of Boolean)
            Return Await UpdateDashConfig(session, JObject.Parse(config))
        End Function

        ''' <summary>
        ''' The cache changes before the write is queued, so readers see the new config even while
        ''' the save is pending. A write error from ProcessConfigSave faults the awaited task
        ''' instead of giving True.
        ''' </summary>
        Public Shared Async Function UpdateDashConfig(session As WebRESTSession, config As JObject) As Task(Of Boolean)
            _config = config.DeepClone()
            Dim item = New ConfigUpdater() With {
                ._session = session,
                ._configString = config.ToString(Formatting.None)
            }
            Await _writer.WriteAsync(item)
            ' Await for config update to complete
            Return Await item.CompletionSource.Task
        End Function

        ''' <summary>
        ''' Handles one item at a time in arrival order, so saves never overlap and the last queued
        ''' config is the last written. The loop ends when the channel is completed and emptied or
        ''' stoppingToken is cancelled; the outer Catch swallows the cancellation exception.
        ''' </summary>
        Protected Overrides Async Function ExecuteAsync(ByVal stoppingToken As CancellationToken) As System.Threading.Tasks.Task

            Dim cv = _reader.ReadAllAsync(stoppingToken).GetAsyncEnumerator(stoppingToken)

            Try
                While Await cv.MoveNextAsync()
                    Dim op = cv.Current
                    Try
                        Await ProcessConfigSave(op)
                        ' Releases the caller awaiting UpdateDashConfig with True; on failure that
                        ' caller's task faults with the same exception instead.
                        op.CompletionSource.SetResult(True)
                    Catch ex As Exception
                        op.CompletionSource.SetException(ex)
                    End Try
                End While
            Catch
            End Try

            ' Items still buffered after the loop stops are cancelled rather than saved, so no
            ' UpdateDashConfig caller waits forever.
            Dim pending As ConfigUpdater = Nothing
            While _reader.TryRead(pending)
                pending.CompletionSource.TrySetCanceled()
            End While

            Await cv.DisposeAsync()

        End Function

        ''' <summary>
        ''' Saves under the DASHCONFIG key, because SetDashObject falls back to it when no key is
        ''' given. The Catch only rethrows, so the exception reaches ExecuteAsync unchanged.
        ''' </summary>
        Private Async Function ProcessConfigSave(operation As ConfigUpdater) As Task

            Try
                ' The store answers a failed write with an error status, not an exception.
                Dim rvar As String() = Await SetDashObject(operation._session, operation._configString)
                If rvar Is Nothing OrElse rvar.Length = 0 OrElse rvar(0) <> "Success" Then
                    ' Uses the store's own message from the second element when there is one,
                    ' otherwise a fixed text.
                    Throw New Exception(If(rvar IsNot Nothing AndAlso rvar.Length > 1, rvar(1), "The dashboard config could not be saved."))
                End If
            Catch ex As Exception
                Throw
            End Try

        End Function

        ' Handle graceful shutdown: complete the channel so the reader loop can end cleanly
        Public Overrides Async Function StopAsync(ByVal cancellationToken As CancellationToken) As Task

            ' After this, WriteAsync throws and TryWrite returns False. The base call then cancels
            ' stoppingToken and waits for ExecuteAsync, whose drain cancels any items not yet
            ' saved.
            _writer.Complete()
            Await MyBase.StopAsync(cancellationToken)

        End Function

#End Region

#Region "OAS Set/Get Dash Object API"

        Public Shared Async Function SetDashObject(session As WebRESTSession, obj As String) As Task(Of String())
            Return Await SetDashObject(session, Nothing, obj)
        End Function

        ''' <summary>
        ''' Sends session.Username and session.CryptPassword when a session is given, otherwise
        ''' empty strings. A blank key targets the live config. The reply array is returned as is,
        ''' and its first element is Success when the write worked, as ProcessConfigSave checks.
        ''' </summary>
        Public Shared Async Function SetDashObject(session As WebRESTSession, key As String, obj As String) As Task(Of String())
            Dim username As String = ""
            Dim password As String = ""
            If (session IsNot Nothing) Then
                username = session.Username
                password = session.CryptPassword
            End If
            If String.IsNullOrWhiteSpace(key) Then key = DASHCONFIG
            Dim rvar = OASNetwork.SecureSetOPCSystemsObject(username, password, "CustomObjectSetValue",
                                                            New Object() {1, DASHPREFIX & key, obj})
            Return rvar
        End Function

        ''' <summary>
        ''' Restores the built-in default as the live config and waits until the background save
        ''' finishes or fails.
        ''' </summary>
        Public Shared Async Function ResetDashboardConfig(session As WebRESTSession, Optional remSecGroups As Boolean = True) As Task
            Await ResetDashConfig(session)
        End Function

#End Region

    End Class

End Namespace
