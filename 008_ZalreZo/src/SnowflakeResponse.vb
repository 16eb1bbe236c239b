Imports Newtonsoft.Json.Linq

''' <summary>
''' The result of a single Snowflake SQL API request: the HTTP status plus the
''' decoded JSON error block. A transport failure is recorded in
''' <see cref="TransportError"/> with a zero status.
''' </summary>
Friend Class SnowflakeResponse

	''' <summary>The HTTP status returned by Snowflake (0 on a transport failure).</summary>
	Friend Property StatusCode As Integer = 0

	''' <summary>The raw response body.</summary>
	Friend Property Body As String = ""

	''' <summary>Snowflake's error code.</summary>
	Friend Property ErrorCode As String = ""

	''' <summary>A human-readable error message.</summary>
	Friend Property ErrorMessage As String = ""

	''' <summary>Set when the request never produced an HTTP response.</summary>
	Friend Property TransportError As String = ""

	''' <summary>True for any HTTP 2xx status.</summary>
	Friend ReadOnly Property Success As Boolean
		Get
			Return StatusCode >= 200 AndAlso StatusCode < 300
		End Get
	End Property

	''' <summary>True for 401 (unauthorized) or 403 (forbidden).</summary>
	Friend ReadOnly Property Denied As Boolean
		Get
			Return StatusCode = 401 OrElse StatusCode = 403
		End Get
	End Property

	''' <summary>True for 404 (not found).</summary>
	Friend ReadOnly Property [NotFound] As Boolean
		Get
			Return StatusCode = 404
		End Get
	End Property

	''' <summary>True for 409 (conflict).</summary>
	Friend ReadOnly Property [Conflict] As Boolean
		Get
			Return StatusCode = 409
		End Get
	End Property

	''' <summary>True for transient statuses worth a retry: 429, 500, 503, 504, or any transport failure.</summary>
	Friend ReadOnly Property Retryable As Boolean
		Get
			' A transport failure leaves StatusCode at 0, which matches no status test, so
			' TransportError is checked first. TransportError must not be Nothing, since its
			' Length is read directly.
			Return TransportError.Length > 0 OrElse StatusCode = 429 OrElse StatusCode = 500 OrElse StatusCode = 503 OrElse StatusCode = 504
		End Get
	End Property

	''' <summary>Parses the body as JSON, or nothing when it is not valid JSON.</summary>
	Friend Function Json() As JObject
		If String.IsNullOrWhiteSpace(Body) Then Return Nothing
		Try
			' JObject.Parse also throws when the root is a JSON array or scalar, so those
			' bodies return Nothing too.
			Return JObject.Parse(Body)
		Catch
			Return Nothing
		End Try
	End Function

	''' <summary>A one-line, human-readable description of the outcome.</summary>
	Friend Function Describe() As String
		' A transport error takes precedence, because the status would read "HTTP 0".
		If TransportError.Length > 0 Then
			Return "could not reach Snowflake: " & TransportError
		End If

		' For example, status 409 with both fields set gives "HTTP 409 [code] message", and
		' each empty part is omitted.
		Dim described As String = "HTTP " & StatusCode.ToString()
		If ErrorCode.Length > 0 Then described &= " [" & ErrorCode & "]"
		If ErrorMessage.Length > 0 Then described &= " " & ErrorMessage
		Return described
	End Function

End Class
