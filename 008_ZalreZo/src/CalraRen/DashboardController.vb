' Serves and changes the live dashboard config and stored configs, plus group properties, under
' one shared reader-writer lock. The config reads and the group lookup take the read lock, so they
' can run together. Reset, update, save, delete and load take the write lock, which waits for
' readers and excludes every other call. Each action releases its lock in a Finally, so early 401
' returns and parse exceptions still free it. Request bodies are read fully into a string before
' they are parsed or handed to DashboardControllerCore or UIEngine.ConfigStore.
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
    ''' <summary>
    ''' Handles importing and exporting dashboard compatible config files
    ''' </summary>
    Public Class DashboardController
        Inherits RESTControllerBase

#Region "Members"
        ''' <summary>
        ''' A single static lock for this dashboard config, to guard against race conditions 
        ''' </summary>
        Private Shared ReadOnly _configLock As New ReaderWriterLockSlim()
#End Region

#Region "GET"

        <Route("dash/config"), Route("dash/config/{proj}"), Route("dash/config/{proj}/{scr}"), HttpGet()>
        Public Function GetDashboardConfig(<FromRoute> Optional proj As String = Nothing, <FromRoute> Optional scr As String = Nothing) As IActionResult
            ' The lock is Shared, and each request gets a new controller instance, so only a
            ' static lock lets concurrent requests see one another's read and write locks.
            _configLock.EnterReadLock()
            Try
                Dim ret As JObject = DashboardControllerCore.GetDashboardConfig(session, proj, scr)
                ' Any security section is removed from the returned object before it is sent, so
                ' this route never returns it; a Nothing config is returned as is.
                If ret IsNot Nothing AndAlso ret("security") IsNot Nothing Then ret.Remove("security")
                Return New ObjectResult(ret)
            Finally
                _configLock.ExitReadLock()
            End Try
        End Function

#End Region

#Region "DELETE"
        <Route("dash/config"), HttpDelete()>
        Public Function ResetDashboardConfig() As IActionResult
            _configLock.EnterWriteLock()
            Try
                ' A missing session and a session without dashboard access both get 401. The check
                ' runs inside the write lock, so even a refused call first waits for readers to
                ' finish.
                If session Is Nothing OrElse Not UIEngine.ConfigSecurity.HasDashAccess(session) Then
                    Return New UnauthorizedResult
                End If
                Return New ObjectResult(UIEngine.ConfigStore.ResetDashboardConfig(session, True))
            Finally
                _configLock.ExitWriteLock()
            End Try
        End Function
#End Region

#Region "POST"
        <Route("dash/update/{act}"), HttpPost()>
        Public Function UpdateDashboard(<FromRoute()> act As String) As IActionResult
            _configLock.EnterWriteLock()
            Try
                If session Is Nothing Then Return New UnauthorizedResult
                Dim strmRdr As New StreamReader(Me.Request.Body)
                Dim body As String = strmRdr.ReadToEnd()
                strmRdr.Close()
                ' The body is read before this check. Callers without dashboard access are
                ' rejected.
                If UIEngine.ConfigSecurity.DashAccessLevel(session) <= UIEngine.ConfigSecurity.DashboardAccessLevel.NOACCESS Then
                    Return New UnauthorizedResult
                End If
                ' JToken.Parse throws on malformed JSON, and the Finally still releases the write
                ' lock.
                Dim delta As JToken = JToken.Parse(body)
                ' An empty route action or the literal UpdateDashboard falls back to the body's
                ' action property, so POST dash/update/UpdateDashboard with {"action":"x"} runs
                ' action x.
                If String.IsNullOrWhiteSpace(act) OrElse act = "UpdateDashboard" Then act = delta.Value(Of String)("action")
                ' .Result waits for the core task, so the write lock stays held until the whole
                ' update has finished.
                Return DashboardControllerCore.UpdateDashboard(session, delta, act).Result
            Finally
                _configLock.ExitWriteLock()
            End Try
        End Function

        <Route("dash/save"), HttpPost()>
        Public Function SetStoredConfig() As IActionResult
            _configLock.EnterWriteLock()
            Try
                If session Is Nothing Then Return New UnauthorizedResult
                Dim strmRdr As New StreamReader(Me.Request.Body)
                Dim body As String = strmRdr.ReadToEnd()
                strmRdr.Close()
                ' The body is passed on as raw text, without any parsing at this level.
                Return UIEngine.ConfigStore.SetStoredConfig(session, body)
            Finally
                _configLock.ExitWriteLock()
            End Try
        End Function

        <Route("dash/load"), HttpGet()>
        Public Function GetStoredConfigs() As IActionResult
            _configLock.EnterReadLock()
            Try
                If session Is Nothing Then Return New UnauthorizedResult()
                Dim storedconfig As JArray = UIEngine.ConfigStore.GetStoredConfigs(session, True)
                ' A Nothing list from the store is reported as 401, not as an empty list.
                If storedconfig Is Nothing Then Return New UnauthorizedResult
                Return New ObjectResult(storedconfig)
            Finally
                _configLock.ExitReadLock()
            End Try
        End Function

        <Route("dash/load/{id}"), HttpGet()>
        Public Function GetStoredConfig(<FromRoute()> id As String) As IActionResult
            _configLock.EnterReadLock()
            Try
                If session Is Nothing Then Return New UnauthorizedResult()
                Dim storedconfig As JObject = UIEngine.ConfigStore.GetStoredConfig(session, id)
                ' Nothing from the store, for any id, yields 401 rather than 404.
                If storedconfig Is Nothing Then Return New UnauthorizedResult
                Return New ObjectResult(storedconfig)
            Finally
                _configLock.ExitReadLock()
            End Try
        End Function

        <Route("dash/load/{id}"), HttpDelete()>
        Public Function DeleteStoredConfig(<FromRoute()> id As String) As IActionResult
            _configLock.EnterWriteLock()
            Try
                If session Is Nothing Then Return New UnauthorizedResult
                Return UIEngine.ConfigStore.DeleteStoredConfig(session, id)
            Finally
                _configLock.ExitWriteLock()
            End Try
        End Function

        <Route("dash/load"), HttpPost()>
        Public Function LoadConfig(<FromQuery()> Optional retainProjects As Boolean = False) As IActionResult

            _configLock.EnterWriteLock()
            Try
                If session Is Nothing Then Return New UnauthorizedResult
                Dim strmRdr As New StreamReader(Me.Request.Body)
                Dim body As String = strmRdr.ReadToEnd()
                strmRdr.Close()
                ' JObject.Parse rejects a body whose top level is not a JSON object, such as an
                ' array.
                Dim ImportConfig As JObject = JObject.Parse(body)
                ' retainProjects is False when the query omits it, and .Result keeps the write
                ' lock until the import completes.
                Return DashboardControllerCore.ImportConfig(session, ImportConfig, retainProjects).Result
            Finally
                _configLock.ExitWriteLock()
            End Try
        End Function

        ''' <summary>
        ''' Routed Get retrieves Group Properties from Driver
        ''' </summary>
        <Route("sgrps"), HttpGet()>
        Public Function GetGroups(<FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult
            _configLock.EnterReadLock()
            Try
                If session Is Nothing Then Return New UnauthorizedResult()
                ' Group properties are fetched with the session's own username and encrypted
                ' password; the read lock lets this run alongside config reads but never during a
                ' write.
                Return SecurityControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
            Finally
                _configLock.ExitReadLock()
            End Try
        End Function
#End Region

    End Class
End Namespace
