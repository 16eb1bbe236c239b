' Appends a readable trace of MCP HTTP traffic to a daily log file under the common application
' data folder. LogRequest assigns a sequence number and writes the request line, headers with
' credentials shortened, and a body with string values under params masked. The caller passes that
' number to LogResponse or LogError so entries for one exchange can be matched. Every write goes
' through WriteLine, which appends under one shared lock and discards any exception. Public
' methods return early when Enabled is false, and LogRequest then returns 0.
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports Microsoft.AspNetCore.Http
Imports Newtonsoft.Json.Linq

''' <summary>
''' Centralized debug logger for MCP protocol messages.
''' Logs all requests and responses to a dedicated file for troubleshooting.
''' </summary>
Friend Class MCPDebugLogger

    Public Shared Property Enabled As Boolean = True

    Private Shared ReadOnly _lock As New Object()
    ''' <summary>
    ''' Cached after first use, so the date in the file name is the one at first call, and later
    ''' days in the same process keep writing to that file.
    ''' </summary>
    Private Shared _logPath As String = Nothing
    Private Shared _requestCounter As Integer = 0

    ''' <summary>
    ''' Creates the folder if needed and builds the file name once, returning the cached value
    ''' afterwards.
    ''' </summary>
    Private Shared Function GetLogPath() As String
        If _logPath Is Nothing Then
            Dim logDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DataHub")
            If Not Directory.Exists(logDir) Then
                Directory.CreateDirectory(logDir)
            End If
            _logPath = Path.Combine(logDir, $"MCP_Debug_{DateTime.Now:yyyy-MM-dd}.log")
        End If
        Return _logPath
    End Function

    Private Shared Sub WriteLine(message As String)
        If Not Enabled Then Return
        Try
            SyncLock _lock
                ' The lock covers one line only, so multi-line entries from concurrent requests
                ' may interleave line by line.
                File.AppendAllText(GetLogPath(), message & Environment.NewLine)
            End SyncLock
        Catch
            ' Don't let logging errors affect the server
        End Try
    End Sub

    Private Shared Sub WriteSeparator(Optional separatorChar As Char = "="c)
        WriteLine(New String(separatorChar, 80))
    End Sub

    ''' <summary>
    ''' Used for response bodies, which are pretty-printed without masking; blank input gives
    ''' "(empty)" and non-JSON text is returned unchanged.
    ''' </summary>
    Private Shared Function FormatJson(json As String) As String
        Try
            If String.IsNullOrWhiteSpace(json) Then Return "(empty)"
            Dim obj = JToken.Parse(json)
            Return obj.ToString(Newtonsoft.Json.Formatting.Indented)
        Catch
            Return json ' Return as-is if not valid JSON
        End Try
    End Function

    Private Shared Function FormatRequestBody(json As String) As String
        Try
            If String.IsNullOrWhiteSpace(json) Then Return "(empty)"
            Dim obj = JToken.Parse(json)
            ' Masking applies only when the body is a JSON object with an object or array
            ' "params"; otherwise it is printed as parsed. For params
            ' {"name":"query","arguments":{"sql":"select 1","limit":5}}, name stays "query", sql
            ' becomes "***", and the number 5 is kept.
            Dim container = TryCast(TryCast(obj, JObject)?("params"), JContainer)
            If container IsNot Nothing Then
                ' The values are copied to a list before any of them is rewritten.
                For Each v In container.Descendants().OfType(Of JValue)().ToList()
                    Dim prop = TryCast(v.Parent, JProperty)
                    ' Only a "name" directly under params is kept, so a nested "name" inside
                    ' arguments is still masked.
                    Dim isToolName = prop IsNot Nothing AndAlso prop.Name = "name" AndAlso prop.Parent Is container
                    If v.Type = JTokenType.String AndAlso Not isToolName Then v.Value = "***"
                Next
            End If
            Return obj.ToString(Newtonsoft.Json.Formatting.Indented)
        Catch
            ' On a parse failure only the length is written, so unparsed body text never reaches
            ' the file.
            Return $"(unparsed body, {json.Length} chars)"
        End Try
    End Function

    ''' <summary>
    ''' Log an incoming HTTP request with full details
    ''' </summary>
    Public Shared Function LogRequest(request As HttpRequest, body As String) As Integer
        If Not Enabled Then Return 0

        ' Interlocked keeps numbers unique across concurrent requests; they start at 1, leaving 0
        ' for the disabled case.
        Dim requestId As Integer = Interlocked.Increment(_requestCounter)

        WriteSeparator("="c)
        WriteLine($"[{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}] REQUEST #{requestId}")
        WriteSeparator("-"c)

        WriteLine($"Method: {request.Method}")
        WriteLine($"Path: {request.Path}{request.QueryString}")
        WriteLine($"Protocol: {request.Protocol}")
        WriteLine($"Host: {request.Host}")
        WriteLine($"ContentType: {request.ContentType}")
        WriteLine($"ContentLength: {request.ContentLength}")

        WriteLine("")
        WriteLine("HEADERS:")
        For Each header In request.Headers
            ' Headers with several values are joined with ", ".
            Dim value = String.Join(", ", header.Value.ToArray())
            ' Obscure auth values for security
            If header.Key.Equals("Authorization", StringComparison.OrdinalIgnoreCase) Then
                If value.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then
                    ' Seven is the length of "Bearer ". A 40-character token is logged as its
                    ' first 10 characters, "...", and its last 5; tokens of 15 characters or fewer
                    ' are written whole.
                    Dim token = value.Substring(7)
                    If token.Length > 15 Then
                        value = "Bearer " & token.Substring(0, 10) & "..." & token.Substring(token.Length - 5)
                    End If
                End If
            ElseIf header.Key.Equals("X-MCP-API-Key", StringComparison.OrdinalIgnoreCase) Then
                If value.Length > 15 Then
                    value = value.Substring(0, 10) & "..." & value.Substring(value.Length - 5)
                End If
            End If
            WriteLine($"  {header.Key}: {value}")
        Next

        WriteLine("")
        WriteLine("BODY:")
        WriteLine(FormatRequestBody(body))

        ' Try to extract and log the MCP method
        Try
            ' Parses the original, unmasked body again only to print method and id; a body that is
            ' not a JSON object skips the summary.
            If Not String.IsNullOrWhiteSpace(body) Then
                Dim jsonObj = JObject.Parse(body)
                Dim method = jsonObj.Value(Of String)("method")
                Dim id = jsonObj("id")?.ToString()
                WriteLine("")
                WriteLine($">> MCP Method: {method}, ID: {If(id, "null")}")
            End If
        Catch
        End Try

        Return requestId
    End Function

    ''' <summary>
    ''' Log an outgoing HTTP response
    ''' </summary>
    Public Shared Sub LogResponse(requestId As Integer, statusCode As Integer, body As String, elapsed As TimeSpan)
        If Not Enabled Then Return

        WriteLine("")
        WriteSeparator("-"c)
        WriteLine($"[{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}] RESPONSE #{requestId}")
        WriteLine($"Status: {statusCode}")
        ' Two decimal places, for example 12.35ms.
        WriteLine($"Elapsed: {elapsed.TotalMilliseconds:F2}ms")

        WriteLine("")
        WriteLine("BODY:")
        WriteLine(FormatJson(body))

        ' Try to extract error or result info
        Try
            If Not String.IsNullOrWhiteSpace(body) Then
                Dim jsonObj = JObject.Parse(body)
                ' If "error" is not an object, reading "message" throws and the summary is
                ' skipped; with neither error nor result, no summary line is written.
                If jsonObj("error") IsNot Nothing Then
                    WriteLine("")
                    WriteLine($"<< MCP ERROR: {jsonObj("error")("message")}")
                ElseIf jsonObj("result") IsNot Nothing Then
                    WriteLine("")
                    WriteLine("<< MCP Result: OK")
                End If
            End If
        Catch
        End Try

        WriteSeparator("="c)
        WriteLine("")
    End Sub

    ''' <summary>
    ''' Log an error during request processing
    ''' </summary>
    Public Shared Sub LogError(requestId As Integer, ex As Exception)
        If Not Enabled Then Return

        WriteLine("")
        WriteSeparator("-"c)
        WriteLine($"[{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}] ERROR #{requestId}")
        WriteLine($"Exception: {ex.GetType().Name}")
        WriteLine($"Message: {ex.Message}")
        WriteLine("")
        WriteLine("Stack Trace:")
        ' A missing stack trace writes an empty line.
        WriteLine(ex.StackTrace)
        WriteSeparator("="c)
        WriteLine("")
    End Sub

    ''' <summary>
    ''' Log a general message
    ''' </summary>
    Public Shared Sub Log(message As String)
        If Not Enabled Then Return
        WriteLine($"[{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}] {message}")
    End Sub

    ''' <summary>
    ''' Log server start
    ''' </summary>
    Public Shared Sub LogSessionStart()
        If Not Enabled Then Return
        WriteLine("")
        WriteLine("")
        WriteSeparator("*"c)
        WriteLine($"MCP DEBUG SESSION STARTED: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        ' Calling GetLogPath here creates the folder and fixes the file name for the process.
        WriteLine($"Log File: {GetLogPath()}")
        WriteSeparator("*"c)
        WriteLine("")
    End Sub

    ''' <summary>
    ''' Get the current log file path for display
    ''' </summary>
    Public Shared Function GetCurrentLogPath() As String
        ' Creates the folder on first call even when Enabled is false.
        Return GetLogPath()
    End Function

End Class
