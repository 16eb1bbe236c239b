' Stands in for MTConnectHttpClient of the MTConnect.NET library (MTConnect.Clients): reads an
' MTConnect agent over HTTP - GET probe, then current, then sample from the next sequence on
' every interval - parses each XML answer and hands the documents to the delegates set.

Imports System.Net.Http
Imports System.Threading
Imports System.Threading.Tasks
Imports MTConnect.Devices
Imports MTConnect.Streams

Namespace MTConnect.Clients

    ''' <summary>The agent answered with an MTConnectError document.</summary>
    Public Class MTConnectErrorException
        Inherits Exception

        Public ReadOnly Property ErrorCode As String

        Public Sub New(errorCode As String, message As String)
            MyBase.New("MTConnect agent error " & errorCode & ": " & message)
            Me.ErrorCode = errorCode
        End Sub
    End Class

    Public Class MTConnectHttpClient

        Private ReadOnly m_BaseUrl As String
        Private ReadOnly m_Device As String
        Private m_Stop As CancellationTokenSource
        Private m_Worker As Task

        ''' <summary>Time allowed for one request, in milliseconds.</summary>
        Public Property Timeout As Integer = 5000
        ''' <summary>Time between two sample requests, in milliseconds.</summary>
        Public Property Interval As Integer = 500
        ''' <summary>The count a sample request asks for.</summary>
        Public Property MaximumSampleCount As Integer = 1000
        ''' <summary>Accept-Encoding values sent; Nothing sends none.</summary>
        Public Property ContentEncodings As IEnumerable(Of String)

        Public OnProbeReceived As EventHandler(Of IDevicesResponseDocument)
        Public OnCurrentReceived As EventHandler(Of IStreamsResponseDocument)
        Public OnSampleReceived As EventHandler(Of IStreamsResponseDocument)
        Public OnClientStopped As EventHandler
        ''' <summary>
        ''' Agent error documents reach this delegate too, as MTConnectErrorException, because this
        ''' stub has no delegate for them; the library's client reports an MTConnectError document
        ''' through a separate one.
        ''' </summary>
        Public OnConnectionError As EventHandler(Of Exception)

        ''' <param name="baseUrl">The agent's address, e.g. http://host:5000.</param>
        ''' <param name="device">A device name or uuid to read only that device; empty reads all.</param>
        ''' <param name="documentFormat">XML, the format the agent is asked for.</param>
        Public Sub New(baseUrl As String, Optional device As String = Nothing, Optional documentFormat As String = "XML")
            If String.IsNullOrWhiteSpace(baseUrl) Then Throw New ArgumentNullException(NameOf(baseUrl))
            ' Only XML is accepted here, and any other format throws NotSupportedException, while
            ' the library's client can also ask for and read JSON documents.
            If Not String.Equals(If(documentFormat, "XML"), "XML", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Only XML MTConnect documents are read, not " & documentFormat)
            m_BaseUrl = baseUrl.Trim().TrimEnd("/"c)
            m_Device = If(device, "").Trim()
        End Sub

        Private Function RequestUrl(request As String) As String
            Return m_BaseUrl & If(m_Device.Length > 0, "/" & Uri.EscapeDataString(m_Device), "") & "/" & request
        End Function

        Public Sub Start()
            [Stop]()
            m_Stop = New CancellationTokenSource()
            Dim token = m_Stop.Token
            m_Worker = Task.Run(Function() RunAsync(token))
        End Sub

        Public Sub [Stop]()
            Dim cts = m_Stop
            Dim worker = m_Worker
            If cts Is Nothing Then Return
            m_Stop = Nothing
            m_Worker = Nothing
            cts.Cancel()
            Try
                worker?.Wait(Math.Max(Timeout, 1000) + 1000)
            Catch
            End Try
            cts.Dispose()
            OnClientStopped?.Invoke(Me, EventArgs.Empty)
        End Sub

        Private Async Function RunAsync(token As CancellationToken) As Task
            Using http As New HttpClient() With {.Timeout = Threading.Timeout.InfiniteTimeSpan}
                If ContentEncodings IsNot Nothing Then
                    For Each encoding In ContentEncodings
                        http.DefaultRequestHeaders.AcceptEncoding.ParseAdd(encoding)
                    Next
                End If
                While Not token.IsCancellationRequested
                    Try
                        Dim probe = DevicesResponseDocument.Parse(Await GetAsync(http, RequestUrl("probe"), token).ConfigureAwait(False))
                        OnProbeReceived?.Invoke(Me, probe)
                        Dim current = StreamsResponseDocument.Parse(Await GetAsync(http, RequestUrl("current"), token).ConfigureAwait(False))
                        OnCurrentReceived?.Invoke(Me, current)
                        Dim nextSequence As ULong = current.NextSequence
                        While Not token.IsCancellationRequested
                            ' Samples are polled here: each pass waits Interval, then sends a new
                            ' sample request from the last nextSequence, whereas the library's
                            ' client normally keeps one streaming sample request open to the
                            ' agent.
                            Await Task.Delay(Math.Max(1, Interval), token).ConfigureAwait(False)
                            Dim url = RequestUrl("sample?from=" & nextSequence & "&count=" & Math.Max(1, MaximumSampleCount))
                            Dim sample As StreamsResponseDocument = Nothing
                            Try
                                sample = StreamsResponseDocument.Parse(Await GetAsync(http, url, token).ConfigureAwait(False))
                            Catch ex As MTConnectErrorException When ex.ErrorCode = "OUT_OF_RANGE"
                            End Try
                            If sample Is Nothing Then
                                ' The agent's buffer moved past the next sequence: read the current state anew.
                                current = StreamsResponseDocument.Parse(Await GetAsync(http, RequestUrl("current"), token).ConfigureAwait(False))
                                OnCurrentReceived?.Invoke(Me, current)
                                nextSequence = current.NextSequence
                                Continue While
                            End If
                            If sample.NextSequence > 0 Then nextSequence = sample.NextSequence
                            OnSampleReceived?.Invoke(Me, sample)
                        End While
                    Catch ex As OperationCanceledException When token.IsCancellationRequested
                        Exit While
                    Catch ex As Exception
                        OnConnectionError?.Invoke(Me, ex)
                    End Try
                    ' After an error the agent is read again from its probe, after one interval
                    ' (at least a second).
                    Try
                        Await Task.Delay(Math.Max(1000, Interval), token).ConfigureAwait(False)
                    Catch ex As OperationCanceledException
                        Exit While
                    End Try
                End While
            End Using
        End Function

        ''' <summary>One GET within Timeout; the root element of the XML answer. An MTConnectError document throws.</summary>
        Private Async Function GetAsync(http As HttpClient, url As String, token As CancellationToken) As Task(Of XElement)
            Using limit = CancellationTokenSource.CreateLinkedTokenSource(token)
                limit.CancelAfter(Math.Max(1, Timeout))
                Dim text As String
                Try
                    Using response = Await http.GetAsync(url, limit.Token).ConfigureAwait(False)
                        text = Await response.Content.ReadAsStringAsync(limit.Token).ConfigureAwait(False)
                        If Not response.IsSuccessStatusCode AndAlso text.IndexOf("MTConnectError", StringComparison.Ordinal) < 0 Then
                            Throw New HttpRequestException("MTConnect agent " & url & " answered HTTP " & CInt(response.StatusCode) & " " & response.ReasonPhrase)
                        End If
                    End Using
                Catch ex As OperationCanceledException When Not token.IsCancellationRequested
                    Throw New TimeoutException("MTConnect agent " & url & " did not answer within " & Timeout & " ms")
                End Try
                Dim root = XDocument.Parse(text).Root
                If root.Name.LocalName = "MTConnectError" Then
                    Dim err = root.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Error")
                    Dim code = If(err Is Nothing, "", DevicesResponseDocument.Attr(err, "errorCode"))
                    Throw New MTConnectErrorException(code, If(err Is Nothing, "", err.Value.Trim()))
                End If
                Return root
            End Using
        End Function

    End Class

End Namespace
