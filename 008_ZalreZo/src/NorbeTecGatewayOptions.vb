''' <summary>What one gateway answered - the status code of the response and what
''' it carried - for the NorbeTec SNMP Security Controller REST client. Five
''' verdicts rule a response into one of the forwarding sequence's branches:</summary>
Friend NotInheritable Class NorbeTecGatewayResult

    ''' <summary>The HTTP status code of the response, or 0 when no response
    ''' arrived at all.</summary>
    Friend StatusCode As Integer

    ''' <summary>The response body, verbatim.</summary>
    Friend Body As String = ""

    ''' <summary>What prevented a response from arriving at all, when none did.</summary>
    Friend TransportError As String = ""

    ''' <summary>The gateway's own account of a failure, from the response body.</summary>
    Friend ErrorMessage As String = ""

    ''' <summary>The gateway's supplied error code, from the response body.</summary>
    Friend ErrorCode As String = ""

    ''' <summary>The serial number handed back by an initiate that succeeds.</summary>
    Friend SerialNumber As String = ""

    ''' <summary>A 2xx response, positively acknowledged</summary>
    Friend ReadOnly Property Success As Boolean
        Get
            Return StatusCode >= 200 AndAlso StatusCode <= 299
        End Get
    End Property

    ''' <summary>Authentication failure - assuming the API key is incorrectly entered.</summary>
    ''' <remarks>The message on a 403 is used to verify: what makes it mean a bad
    ''' API key, rather than something else - for example, an operation not
    ''' permitted.</remarks>
    Friend ReadOnly Property Denied As Boolean
        Get
            If StatusCode = 401 Then Return True
            If StatusCode <> 403 Then Return False
            Return ErrorMessage.Length = 0 OrElse ErrorMessage.IndexOf("API key", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    ''' <summary>Uncommon failure response from the API (an error response to a call).
    ''' Any 4xx other than 408 (timeout - which is transient) - assumption being
    ''' the gateway is up but is rejecting the operation.
    ''' Common occurance - request for a cancel or termination that has already occurred</summary>
    Friend ReadOnly Property Rejected As Boolean
        Get
            If Success OrElse Denied OrElse StatusCode = 0 Then Return False
            If TargetNotFound Then Return True
            Return StatusCode >= 400 AndAlso StatusCode <= 499 AndAlso
                   StatusCode <> 408 AndAlso StatusCode <> 429
        End Get
    End Property

    ''' <summary>A response carrying the event-control error "could not find the correct target"</summary>
    Friend ReadOnly Property TargetNotFound As Boolean
        Get
            Return ErrorMessage.IndexOf("could not find the correct target",
                                        StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    ''' <summary>When a failure is not high confident a failure</summary>
    Friend ReadOnly Property Transient As Boolean
        Get
            Return Not Success AndAlso Not Denied AndAlso Not Rejected
        End Get
    End Property

    Friend Function Json() As Newtonsoft.Json.Linq.JObject

        If String.IsNullOrWhiteSpace(Body) Then Return Nothing

        Try
            Return TryCast(Newtonsoft.Json.Linq.JToken.Parse(Body), Newtonsoft.Json.Linq.JObject)
        Catch
            Return Nothing
        End Try

    End Function

    Friend Function Describe() As String

        If TransportError.Length > 0 Then Return TransportError
        If Success Then Return "OK"

        Dim description As String = "HTTP " & StatusCode.ToString(System.Globalization.CultureInfo.InvariantCulture)
        If ErrorMessage.Length > 0 Then
            description = description & " - " & ErrorMessage
            If ErrorCode.Length > 0 Then description = description & " (" & ErrorCode & ")"
        End If

        Return description

    End Function


End Class

''' <summary>The settings a gateway target is addressed and namespaced by: its address,
''' the key that admits it, and the <c>host</c>/<c>appl</c> identity its events go up
''' under.</summary>
Friend NotInheritable Class NorbeTecGatewaySettings

    Friend Enable As Boolean
    Friend Host As String = ""
    Friend Port As Integer
    Friend ApiKey As String = ""
    Friend AcceptUntrustedCertificate As Boolean
    Friend ClientHost As String = ""
    Friend AgentAppl As String = ""
    Friend EventIncludeNetworkNode As Boolean
    Friend EventIncludeAlarmGroup As Boolean
    Friend EventIncludeAlarmType As Boolean
    Friend NetworkNodes() As String = {}
    Friend AlarmGroups() As String = {}
    Friend MinPriority As Integer
    Friend MaxPriority As Integer
    Friend AlarmTypes() As String = {}

    Friend ReadOnly Property IsConfigured As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Host) AndAlso Port > 0
        End Get
    End Property

    ''' <summary>The address of the gateway</summary>
    Friend Function BaseUrl() As String

        Dim address As String = If(Me.Host, "").Trim().TrimEnd("/"c)
        If address.IndexOf("://", StringComparison.Ordinal) < 0 Then address = "https://" & address

        Return address & ":" & Port.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Friend Function TargetKey() As String
        Return BaseUrl().ToLowerInvariant() & "|" & ClientHost & "|" & AgentAppl
    End Function

    Friend Function EventName(ByVal networkNode As String,
                              ByVal group As String,
                              ByVal alarmId As String,
                              ByVal alarmType As String) As String
        Return NorbeTecGatewayOptions.JoinEventName(EventIncludeNetworkNode, EventIncludeAlarmGroup, EventIncludeAlarmType, networkNode, group, alarmId, alarmType)
    End Function

    Friend Function EventFormat() As String
        Return NorbeTecGatewayOptions.EventFormatFor(EventIncludeNetworkNode, EventIncludeAlarmGroup, EventIncludeAlarmType)
    End Function

End Class
