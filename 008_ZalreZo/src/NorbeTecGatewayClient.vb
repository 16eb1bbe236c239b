Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' A thin HTTP client for the NorbeTec SNMP Security Controller REST API:
''' <code>X-API-Key</code> header, a <code>host</code>/<code>appl</code>/<code>inst</code>
''' identity and an <code>event</code> identity. Four paths are used -
''' <code>/admin/detail</code> to check the agent, and
''' <code>/event/initiate</code>, <code>/event/ack</code> and
''' <code>/event/terminate</code> to tell it to raise or clear an alarm.
'''
''' <para>This client performs exactly one request for each call: no retries and no
''' queued backlog.</para>
'''
''' <para>A connection, once established, is reused by every call.</para>
'''
''' <para>It reads the API endpoint whether it is HTTP or HTTPS. It does NOT validate
''' the tls Certificate when <c>Settings.AcceptUntrustedCertificate</c> is set, since
''' the appliance almost always serves a certificate issued for something other than
''' the address it is reached at.</para>
'''
''' <para>One client serves one controller target; it owns the underlying
''' <see cref="HttpClient"/> and must be disposed with it.</para>
''' </summary>
Friend NotInheritable Class NorbeTecGatewayClient
    Implements IDisposable

    ''' <summary>What the gateway calls the event name field.</summary>
    Private Const EventNameField As String = "alarm"

    ''' <summary>Longest event name the gateway entertains; longer is truncated</summary>
    Friend Const MaxEventNameLength As Integer = 2000

    ''' <summary>Longest single <c>userText</c> string the gateway accepts</summary>
    Friend Const MaxUserTextLength As Integer = 255

    ''' <summary>Most <c>userText</c> strings the gateway entertains (excess are ignored)</summary>
    Friend Const MaxUserTextItems As Integer = 20

    ''' <summary>How long to wait connecting, so that a reimaged controller is
    ''' picked back up within a short time without hanging the forwarder while it
    ''' is unreachable</summary>
    Private Const ConnectTimeoutSeconds As Integer = 10

    ''' <summary>How long to give the whole of an exchange to be answered</summary>
    Private Const RequestTimeoutSeconds As Integer = 15

    ''' <summary>Longest amount of a response body that is written out verbatim</summary>
    Private Const MaxLoggedBodyLength As Integer = 2000

    Private ReadOnly m_BaseUrl As String
    Private ReadOnly m_ApiKey As String
    Private ReadOnly m_AgentAppl As String
    Private ReadOnly m_Http As HttpClient
    Private m_Disposed As Boolean = False

    Friend Sub New(ByVal settings As NorbeTecGatewaySettings)
        m_BaseUrl = settings.BaseUrl()
        m_ApiKey = If(settings.ApiKey, "")
        m_AgentAppl = If(settings.AgentAppl, "")

        Dim settingsHandler As New SocketsHttpHandler() With {
            .ConnectTimeout = TimeSpan.FromSeconds(ConnectTimeoutSeconds),
            .PooledConnectionLifetime = TimeSpan.FromMinutes(10)
        }

        If settings.AcceptUntrustedCertificate Then
            settingsHandler.SslOptions.RemoteCertificateValidationCallback =
                Function(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) True
        End If

        m_Http = New HttpClient(settingsHandler, disposeHandler:=True) With {
            .Timeout = TimeSpan.FromSeconds(RequestTimeoutSeconds)
        }
    End Sub

    ''' <summary>Checks the agent (<c>/admin/detail</c>).</summary>
    Friend Function Detail() As NorbeTecGatewayResult
        Return Send(HttpMethod.Get, "/admin/detail", Nothing)
    End Function

    ''' <summary>Initiates an event. The reply - and a success only - carries the
    ''' gateway-assigned serial number in <c>SerialNumber</c>, the handle every
    ''' later call for this alarm works against.</summary>
    Friend Function Initiate(ByVal host As String,
                             ByVal eventName As String,
                             ByVal userText() As String) As NorbeTecGatewayResult

        Dim result As NorbeTecGatewayResult = Send(HttpMethod.Post, "/event/initiate", BuildInitiate(host, eventName, userText))

        If result.Success Then
            result.SerialNumber = ReadSerialNumber(result.Json())
            If result.SerialNumber.Length = 0 Then
                result.StatusCode = 422
                result.ErrorMessage = "The gateway accepted the event but returned no serial number."
            End If
        End If

        Return result

    End Function

    Friend Function Acknowledge(ByVal serialNumber As String,
                                ByVal userText() As String) As NorbeTecGatewayResult
        Return Send(HttpMethod.Post, "/event/ack", BuildAcknowledge(serialNumber, userText))
    End Function

    Friend Function Terminate(ByVal serialNumber As String) As NorbeTecGatewayResult
        Return Send(HttpMethod.Post, "/event/terminate", BuildTerminate(serialNumber))
    End Function

    Private Function BuildInitiate(ByVal host As String,
                                   ByVal eventName As String,
                                   ByVal userText() As String) As JObject
        Dim root As New JObject From {
            {"host", host},
            {"appl", m_AgentAppl},
            {"inst", ""},
            {EventNameField, eventName}
        }
        AddUserText(root, userText)
        Return root
    End Function

    Private Shared Function BuildAcknowledge(ByVal serialNumber As String,
                                             ByVal userText() As String) As JObject
        Dim root As New JObject From {
            {"serialNumber", serialNumber}
        }
        AddUserText(root, userText)
        Return root
    End Function

    Private Shared Function BuildTerminate(ByVal serialNumber As String) As JObject
        Return New JObject From {
            {"serialNumber", serialNumber},
            {"disableTermMsg", False}
        }
    End Function

    ''' <summary>Puts the supplied strings on the request, in order - the operator's
    ''' initial qualifiers on Initiate, the operator's acknowledgement text on Ack.
    ''' Only non-null strings are carried, every one is cut down to
    ''' <see cref="MaxUserTextLength"/>, and not more than
    ''' <see cref="MaxUserTextItems"/> of them.</summary>
    Private Shared Sub AddUserText(ByVal o As JObject, ByVal userText() As String)

        If userText Is Nothing OrElse userText.Length = 0 Then Exit Sub

        Dim items As New JArray()
        For Each text As String In userText
            If items.Count >= MaxUserTextItems Then Exit For
            If text Is Nothing Then Continue For
            If text.Length > MaxUserTextLength Then text = text.Substring(0, MaxUserTextLength)
            items.Add(text)
        Next

        If items.Count > 0 Then o("userText") = items

    End Sub

    ''' <summary>The serial number a (successful) intiate hands back, tolerating
    ''' the placements it uses for it.</summary>
    Private Shared Function ReadSerialNumber(ByVal json As JObject) As String

        If json Is Nothing Then Return ""

        Dim token As JToken = json("serialNumber")
        If token Is Nothing OrElse token.Type = JTokenType.Null Then
            Dim inner As JObject = TryCast(json("result"), JObject)
            If inner IsNot Nothing Then token = inner("serialNumber")
        End If

        If token Is Nothing OrElse token.Type = JTokenType.Null Then Return ""

        Return token.ToString().Trim()

    End Function

    ''' <summary>Makes one attempt to carry out the request, and reads the answer
    ''' back - a single request, not a retry of anything.</summary>
    Private Function Send(ByVal method As HttpMethod,
                          ByVal path As String,
                          ByVal body As JObject) As NorbeTecGatewayResult

        Dim result As New NorbeTecGatewayResult()

        Dim outbound As String = If(body Is Nothing, Nothing, body.ToString(Newtonsoft.Json.Formatting.None))

        ClassNorbeTecGatewayForwarder.Log("--> " & method.Method & " " & m_BaseUrl & path & If(outbound Is Nothing, "", "  " & outbound))

        Dim stopWatch As Stopwatch = Stopwatch.StartNew()

        Try
            Using request As New HttpRequestMessage(method, m_BaseUrl & path)
                request.Headers.TryAddWithoutValidation("X-API-Key", m_ApiKey)
                request.Headers.TryAddWithoutValidation("Accept", "application/json")
                If outbound IsNot Nothing Then
                    request.Content = New StringContent(outbound, Encoding.UTF8, "application/json")
                End If

                Using response As HttpResponseMessage = m_Http.Send(request)
                    result.StatusCode = CInt(response.StatusCode)
                    Using reader As New System.IO.StreamReader(response.Content.ReadAsStream(), Encoding.UTF8)
                        result.Body = reader.ReadToEnd()
                    End Using
                End Using
            End Using

            If Not result.Success Then ReadError(result)
        Catch ex As TaskCanceledException
            result.StatusCode = 0
            result.TransportError = "The gateway did not answer in time."
        Catch ex As HttpRequestException
            result.StatusCode = 0
            result.TransportError = Innermost(ex)
        Catch ex As Exception
            result.StatusCode = 0
            result.TransportError = Innermost(ex)
        End Try

        If ClassNorbeTecGatewayForwarder.Logging Then
            Dim elapsed As String = " (" & stopWatch.ElapsedMilliseconds.ToString(CultureInfo.InvariantCulture) & " ms)"
            If result.StatusCode = 0 Then
                ClassNorbeTecGatewayForwarder.Log("<-- no response" & elapsed & ": " & result.TransportError)
            Else
                ClassNorbeTecGatewayForwarder.Log("<-- HTTP " & result.StatusCode.ToString(CultureInfo.InvariantCulture) & elapsed & "  " & BodyForLog(result.Body))
            End If
        End If

        Return result

    End Function

    ''' <summary>The response body as it is written out in the journal - cut down,
    ''' since a body may be large, but present in full when it is not.</summary>
    Private Shared Function BodyForLog(ByVal body As String) As String

        If String.IsNullOrEmpty(body) Then Return "(no body)"

        Dim text As String = body.Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ")
        If text.Length > MaxLoggedBodyLength Then
            text = text.Substring(0, MaxLoggedBodyLength) & " ... (" & body.Length.ToString(CultureInfo.InvariantCulture) & " characters)"
        End If

        Return text

    End Function

    ''' <summary>Takes the error message and code out of a failing response's
    ''' body, wherever the gateway has chosen to put them.</summary>
    Private Shared Sub ReadError(ByVal result As NorbeTecGatewayResult)

        Dim json As JObject = result.Json()
        If json Is Nothing Then Exit Sub

        Dim errorToken As JToken = json("error")
        If errorToken Is Nothing Then errorToken = json("statusMessage")

        Dim codeToken As JToken = json("code")

        Dim status As JObject = TryCast(json("status"), JObject)
        If status IsNot Nothing Then

            If errorToken Is Nothing Then errorToken = status("statusMessage")
            If codeToken Is Nothing Then codeToken = status("statusCode")

        End If

        If errorToken IsNot Nothing AndAlso errorToken.Type <> JTokenType.Null Then result.ErrorMessage = errorToken.ToString()
        If codeToken IsNot Nothing AndAlso codeToken.Type <> JTokenType.Null Then result.ErrorCode = codeToken.ToString()

    End Sub

    Private Shared Function Innermost(ByVal ex As Exception) As String
        Dim current As Exception = ex
        Do While current.InnerException IsNot Nothing
            current = current.InnerException
        Loop
        Return current.Message
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose

        If m_Disposed Then Exit Sub
        m_Disposed = True

        Try
            m_Http.Dispose()
        Catch
        End Try

    End Sub

End Class
