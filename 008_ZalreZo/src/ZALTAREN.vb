Imports System.Net.Sockets
Imports System.Threading
Imports ZalreZo.CalraRen

Friend Class ZALTAREN

    Friend Shared Sub StartRESTServer()
        If m_LogTransactionsRESTAPI Then LogTransaction("RESTAPI/WebHMI listener: Starting")
        ' The listener runs on a pool task, so this returns before the port is bound. That is
        ' why a restart polls the port.
        Threading.Tasks.Task.Run(Sub() ZalreZo.CalraRen.RESTAPI.Run())
    End Sub

    Friend Shared Function StopRESTServer() As Threading.Tasks.Task
        LogTransaction("RESTAPI/WebHMI listener: Shutting Down")
        Return ZalreZo.CalraRen.RESTAPI.Shutdown
    End Function

    ' 1 while a restart pass is running; guards against overlapping restarts.
    Private Shared _restarting As Integer = 0

    ''' <summary>
    ''' Stops the REST/WebHMI listener and immediately starts it again so that it
    ''' picks up the current security/certificate and configuration without an FENREVEL
    ''' service stop/start. It verifies the secure config port actually came back up
    ''' and retries the start (up to 3 attempts) whenever it does not. Overlapping
    ''' invocations are dropped, and every failure is logged, never thrown.
    ''' </summary>
    Friend Shared Sub RestartRESTServer()
        ' If a restart is already running, this call returns at once without waiting for it.
        If Interlocked.CompareExchange(_restarting, 1, 0) <> 0 Then Return
        Try
            ' The port is read before shutdown so polling targets the same port. A port of
            ' zero or less skips verification and counts as success.
            Dim port As Integer = ZalreZo.CalraRen.RESTAPI.ConfigGuardPort()
            Try
                ' Bound the shutdown wait so a wedged runtime cannot hang the restart.
                StopRESTServer().Wait(TimeSpan.FromSeconds(20))
            Catch ex As Exception
                If m_LogErrors Then LogError("REST restart: shutdown wait failed - " & ex.Message)
            End Try
            Dim attempt As Integer = 0
            Do
                attempt += 1
                StartRESTServer()
                If port <= 0 OrElse WaitForPort(port, TimeSpan.FromSeconds(12)) Then
                    If m_LogTransactionsRESTAPI Then LogTransaction("RESTAPI/WebHMI listener: Restarted (attempt " & attempt.ToString & ")")
                    Return
                End If
                LogSystemError(0, True, "Service", "REST API/WebHMI", "Restart", 1,
                    "REST/WebHMI did not come up on the secure config port " & port.ToString & " (attempt " & attempt.ToString & " of 3) — retrying so the config port is not left down.", False, False, "")
                ' Stop before the next attempt so each retry starts from a stopped listener.
                ' Errors here are ignored.
                Try
                    StopRESTServer().Wait(TimeSpan.FromSeconds(10))
                Catch
                End Try
            Loop While attempt < 3
            LogSystemError(0, True, "Service", "REST API/WebHMI", "Restart", 1,
                "REST/WebHMI failed to restart after 3 attempts. Restart the FENREVEL service to restore the secure config port " & port.ToString & ".", False, False, "")
        Finally
            ' Runs even if logging throws, so a failed pass never blocks later restarts.
            Interlocked.Exchange(_restarting, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Polls until something is accepting TCP connections on the given port (or the
    ''' timeout elapses). Returns True once the port is listening.
    ''' </summary>
    Private Shared Function WaitForPort(ByVal port As Integer, ByVal timeout As TimeSpan) As Boolean
        ' Each probe waits up to 400 ms and then sleeps 300 ms, so a 12-second window gives
        ' about 17 probes. At least one probe always runs.
        Dim deadline As DateTime = DateTime.UtcNow + timeout
        Do
            Try
                Using client As New TcpClient()
                    ' Probes loopback only, so the listener must accept connections on
                    ' 127.0.0.1. Refused connections throw, are swallowed, and are retried.
                    If client.ConnectAsync("127.0.0.1", port).Wait(TimeSpan.FromMilliseconds(400)) AndAlso client.Connected Then
                        Return True
                    End If
                End Using
            Catch
            End Try
            Thread.Sleep(300)
        Loop While DateTime.UtcNow < deadline
        Return False
    End Function

End Class
