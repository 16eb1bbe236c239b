' Sends single SNMP Get, GetNext, GetBulk and Set requests to one agent and returns each outcome
' as a Result. The constructor normalises version, communities, timeout and retry count, and for
' v3 builds the privacy provider through BuildPrivacy; ResolveEndPoint is a separate static helper
' for producing the endpoint beforehand. Each typed operation wraps its OIDs into Variables and
' hands them to Send, which loops over attempts and calls SendOnce to build and transmit one
' message. For v3, Send and SendOnce share the cached discovery report in m_Report: SendOnce fills
' it when empty, and Send replaces or clears it when the agent answers with a report. Request ids
' come from one counter shared by all instances.
Option Strict On
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports Lextm.SharpSnmpLib
Imports Lextm.SharpSnmpLib.Messaging
Imports Lextm.SharpSnmpLib.Security

''' <summary>
''' Reusable SNMP manager client.  It holds only connection configuration —
''' version, community or v3 credentials, endpoint, timeouts — and builds one
''' self-contained request message per call, so the per-request retry count and
''' PDU id stay explicit and the timeout/retry/NotInTimeWindow behaviour is under
''' this code's control.
''' Answers come back as <see cref="Result"/>; protocol-level failures are
''' reported in it rather than thrown, so a slow or misconfigured agent never
''' aborts the caller.
''' </summary>
Friend Class SNMPAgentClient
    ''' <summary>A monotonically increasing PDU id source; ids stay positive.</summary>
    Private Shared s_NextId As Integer = New Random().Next(1, 1073741823)
    Private ReadOnly m_EndPoint As IPEndPoint
    Private ReadOnly m_Version As VersionCode
    Private ReadOnly m_ReadCommunity As OctetString
    Private ReadOnly m_WriteCommunity As OctetString
    Private ReadOnly m_User As OctetString
    Private ReadOnly m_Context As OctetString
    ''' <summary>
    ''' Set only for v3 and read only by the v3 branch of SendOnce; for v1/v2 it stays Nothing.
    ''' </summary>
    Private ReadOnly m_Privacy As IPrivacyProvider
    Private ReadOnly m_TimeoutMs As Integer
    Private ReadOnly m_Retries As Integer
    ''' <summary>A cached SNMPv3 discovery report — the agent's engine id / boots / time.</summary>
    Private m_Report As ReportMessage

    Friend ReadOnly Property EndPoint() As IPEndPoint
        Get
            Return m_EndPoint
        End Get
    End Property

    Friend ReadOnly Property Version() As VersionCode
        Get
            Return m_Version
        End Get
    End Property

    ''' <summary>
    ''' Construct from raw, already-resolved connection parameters.  A v3 agent
    ''' must carry a User and its auth/privacy key material is validated here.
    ''' </summary>
    Friend Sub New(ByVal endPoint As IPEndPoint, ByVal version As ClassOASProperties.SNMPVersions, ByVal readCommunity As String, ByVal writeCommunity As String, ByVal user As String, ByVal auth As ClassOASProperties.SNMPAuthProtocols, ByVal authPassword As String, ByVal priv As ClassOASProperties.SNMPPrivProtocols, ByVal privPassword As String, ByVal contextName As String, ByVal timeoutMs As Integer, ByVal retries As Integer)
        m_EndPoint = endPoint
        ' Any value other than v1 or v3 falls through to V2, so an unexpected setting still yields
        ' a usable community-based client.
        Select Case version
            Case ClassOASProperties.SNMPVersions.v1
                m_Version = VersionCode.V1
            Case ClassOASProperties.SNMPVersions.v3
                m_Version = VersionCode.V3
            Case Else
                m_Version = VersionCode.V2
        End Select
        m_ReadCommunity = New OctetString(If(readCommunity, ""))
        ' A null or empty write community falls back to the read community, so Set requests on
        ' v1/v2 use the read string unless a separate one is given.
        m_WriteCommunity = New OctetString(If(String.IsNullOrEmpty(writeCommunity), If(readCommunity, ""), writeCommunity))
        m_User = New OctetString(If(user, ""))
        m_Context = New OctetString(If(contextName, ""))
        ' Floors the timeout at 100 ms, e.g. a configured 50 becomes 100; a negative retry count
        ' becomes 0, which still gives Send one attempt.
        m_TimeoutMs = Math.Max(100, timeoutMs)
        m_Retries = Math.Max(0, retries)

        If m_Version = VersionCode.V3 Then
            If If(user, "") = "" Then Throw New ArgumentException("SNMPv3 needs a User.")
            ' Null passwords become empty strings so BuildPrivacy can check their length, and a
            ' non-empty auth protocol with an empty password then fails the 8-character check.
            m_Privacy = BuildPrivacy(auth, If(authPassword, ""), priv, If(privPassword, ""))
        End If
    End Sub

    ''' <summary>
    ''' Resolve a host name or IP literal plus port into a UDP endpoint,
    ''' preferring an IPv4 address.
    ''' </summary>
    Friend Shared Function ResolveEndPoint(ByVal host As String, ByVal port As Integer) As IPEndPoint
        Dim agentHost = If(host, "").Trim()
        If agentHost = "" Then Throw New ArgumentException("No agent address is set.")
        Dim address As IPAddress = Nothing
        ' An IP literal is used directly with no DNS lookup; only names are resolved.
        If Not IPAddress.TryParse(agentHost, address) Then
            Dim addresses() As IPAddress = Dns.GetHostAddresses(agentHost)
            address = addresses.FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
            ' Falls back to the first address of any family, e.g. an IPv6-only host, and throws
            ' only when the lookup returns no addresses at all.
            If address Is Nothing Then address = addresses.FirstOrDefault()
            If address Is Nothing Then Throw New ArgumentException("Cannot resolve """ & agentHost & """.")
        End If
        Return New IPEndPoint(address, port)
    End Function

    ''' <summary>Build the SharpSnmpLib privacy provider for the given SNMPv3 protocols.</summary>
    Friend Shared Function BuildPrivacy(ByVal auth As ClassOASProperties.SNMPAuthProtocols, ByVal authPassword As String, ByVal priv As ClassOASProperties.SNMPPrivProtocols, ByVal privPassword As String) As IPrivacyProvider
        Dim authProvider As IAuthenticationProvider
        Dim privacy As IPrivacyProvider
        ' With no authentication the privacy protocol and both passwords are ignored, giving a
        ' noAuthNoPriv provider.
        If auth = ClassOASProperties.SNMPAuthProtocols.None Then
            authProvider = DefaultAuthenticationProvider.Instance
            privacy = New DefaultPrivacyProvider(authProvider)
        Else
            ' A password of 7 characters throws here; the check runs before any provider is
            ' created.
            If authPassword.Length < 8 Then Throw New ArgumentException("SNMPv3 Authentication Password must be at least 8 characters.")
            Dim authPwd = New OctetString(authPassword)
            Select Case auth
                Case ClassOASProperties.SNMPAuthProtocols.MD5 : authProvider = New MD5AuthenticationProvider(authPwd)
                Case ClassOASProperties.SNMPAuthProtocols.SHA256 : authProvider = New SHA256AuthenticationProvider(authPwd)
                Case ClassOASProperties.SNMPAuthProtocols.SHA384 : authProvider = New SHA384AuthenticationProvider(authPwd)
                Case ClassOASProperties.SNMPAuthProtocols.SHA512 : authProvider = New SHA512AuthenticationProvider(authPwd)
                ' Any auth value not matched above, including SHA1 itself, selects SHA-1.
                Case Else : authProvider = New SHA1AuthenticationProvider(authPwd)
            End Select
            If priv = ClassOASProperties.SNMPPrivProtocols.None Then
                privacy = New DefaultPrivacyProvider(authProvider)
            Else
                If privPassword.Length < 8 Then Throw New ArgumentException("SNMPv3 Privacy Password must be at least 8 characters.")
                Dim privPwd = New OctetString(privPassword)
                Select Case priv
                    Case ClassOASProperties.SNMPPrivProtocols.DES : privacy = New DESPrivacyProvider(privPwd, authProvider)
                    Case ClassOASProperties.SNMPPrivProtocols.AES192 : privacy = New AES192PrivacyProvider(privPwd, authProvider)
                    Case ClassOASProperties.SNMPPrivProtocols.AES256 : privacy = New AES256PrivacyProvider(privPwd, authProvider)
                    ' Any privacy value not matched above selects the 128-bit AES provider.
                    Case Else : privacy = New AESPrivacyProvider(privPwd, authProvider)
                End Select
            End If
        End If
        Return privacy
    End Function

    ' -------- Typed operations ---------------------------------------------------

    Friend Function [Get](ByVal oids As IEnumerable(Of ObjectIdentifier)) As Result
        ' Each OID is paired with a null value, as a read request carries no data.
        Return Send(SnmpType.GetRequestPdu, oids.Select(Function(o) New Variable(o, Nothing)).ToList(), 0, 0)
    End Function

    Friend Function [GetNext](ByVal oids As IEnumerable(Of ObjectIdentifier)) As Result
        Return Send(SnmpType.GetNextRequestPdu, oids.Select(Function(o) New Variable(o, Nothing)).ToList(), 0, 0)
    End Function

    Friend Function [GetBulk](ByVal oids As IEnumerable(Of ObjectIdentifier), ByVal nonRepeaters As Integer, ByVal maxRepetitions As Integer) As Result
        ' nonRepeaters and maxRepetitions are passed through unchanged; the other operations send
        ' 0 for both because only the bulk branch of SendOnce uses them.
        Return Send(SnmpType.GetBulkRequestPdu, oids.Select(Function(o) New Variable(o, Nothing)).ToList(), nonRepeaters, maxRepetitions)
    End Function

    Friend Function [Set](ByVal vars As IList(Of Variable)) As Result
        ' Callers supply the full Variables with their values; on v1/v2 this goes out under the
        ' write community.
        Return Send(SnmpType.SetRequestPdu, vars, 0, 0)
    End Function

    ''' <summary>
    ''' Send one request, re-sending on timeout / not-in-time-window per the
    ''' retry configuration.
    ''' </summary>
    Private Function Send(ByVal pduType As SnmpType, ByVal vars As IList(Of Variable), ByVal nonRep As Integer, ByVal maxRep As Integer) As Result
        Dim result As New Result()
        Dim ntwRetries = 0
        ' The loop runs m_Retries + 1 times, so retries = 2 means up to three transmissions unless
        ' a report shifts the count.
        For attempt = 1 To m_Retries + 1
            ' Reset per attempt so TimedOut reflects only the last attempt: a timeout followed by
            ' a report leaves it False.
            result.TimedOut = False
            Try
                Dim response = SendOnce(pduType, vars, nonRep, maxRep)
                Dim report = TryCast(response, ReportMessage)
                If report IsNot Nothing Then
                    Dim rvars = report.Pdu().Variables
                    Dim rvar = If(rvars.Count > 0, rvars(0).Id, Nothing)
                    result.Message = "SNMPv3 report: " & If(rvar Is Nothing, "empty report", Messenger.GetErrorMessage(rvar))
                    ' A first or second NotInTimeWindow report is cached, as it carries the
                    ' agent's current boots and time, and the counter is stepped back so the
                    ' resend does not use up an attempt. With retries = 0 that allows three
                    ' transmissions in total.
                    If rvar IsNot Nothing AndAlso rvar.Equals(Messenger.NotInTimeWindow) AndAlso ntwRetries < 2 Then
                        ntwRetries += 1
                        m_Report = report
                        attempt -= 1
                        Continue For
                    End If
                    ' A further NotInTimeWindow, or an UnknownEngineId, drops the cache so the
                    ' next SendOnce runs discovery again; this resend does consume an attempt, and
                    ' on the last attempt the loop ends with the report text in Message.
                    If rvar IsNot Nothing AndAlso (rvar.Equals(Messenger.NotInTimeWindow) OrElse rvar.Equals(Messenger.UnknownEngineId)) Then
                        m_Report = Nothing
                        Continue For
                    End If
                    ' Any other report ends the call with Answered False and the report's error
                    ' text in Message.
                    Return result
                End If
                Dim pdu = response.Pdu()
                ' Answered is True even when the agent returns an error status; Ok separates the
                ' two.
                result.Answered = True
                result.ErrorStatus = pdu.ErrorStatus.ToInt32()
                result.ErrorIndex = pdu.ErrorIndex.ToInt32()
                result.Variables = pdu.Variables
                result.Message = If(result.ErrorStatus = 0, "", ErrorName(result.ErrorStatus))
                Return result
            Catch ex As Lextm.SharpSnmpLib.Messaging.TimeoutException
                result.TimedOut = True
                result.Message = "No response from " & m_EndPoint.ToString() & " (" & m_TimeoutMs.ToString() & " ms timeout)"
            Catch ex As Exception
                result.Message = ex.GetType().Name & ": " & ex.Message
                Return result
            End Try
        Next
        Return result
    End Function

    Friend Shared Function NextPositiveId() As Integer
        ' Clearing the sign bit keeps ids non-negative after the shared counter wraps:
        ' incrementing from Int32.MaxValue gives Int32.MinValue, which masks to 0 and is returned
        ' as 1. Interlocked keeps concurrent callers from receiving the same raw value.
        Dim id = System.Threading.Interlocked.Increment(s_NextId) And Int32.MaxValue
        Return If(id = 0, 1, id)
    End Function

    Private Function SendOnce(ByVal pduType As SnmpType, ByVal vars As IList(Of Variable), ByVal nonRep As Integer, ByVal maxRep As Integer) As ISnmpMessage
        ' A fresh request id is taken on every call, so each retry is sent with a new id.
        Dim id = NextPositiveId()
        Dim request As ISnmpMessage
        If m_Version = VersionCode.V3 Then
            ' Discovery runs only when no report is cached, i.e. on the first v3 request or after
            ' Send has cleared it; it uses two further ids from the shared counter.
            If m_Report Is Nothing Then
                m_Report = New Discovery(NextPositiveId(), NextPositiveId(), Messenger.MaxMessageSize, pduType).GetResponse(m_TimeoutMs, m_EndPoint)
            End If
            Select Case pduType
                Case SnmpType.GetRequestPdu
                    ' Every v3 request uses the cached report to obtain the agent's engine id,
                    ' boots and time, and also takes a new message id from the counter.
                    request = New GetRequestMessage(VersionCode.V3, NextPositiveId(), id, m_User, m_Context, vars, m_Privacy, Messenger.MaxMessageSize, m_Report)
                Case SnmpType.GetNextRequestPdu
                    request = New GetNextRequestMessage(VersionCode.V3, NextPositiveId(), id, m_User, m_Context, vars, m_Privacy, Messenger.MaxMessageSize, m_Report)
                Case SnmpType.GetBulkRequestPdu
                    request = New GetBulkRequestMessage(VersionCode.V3, NextPositiveId(), id, m_User, m_Context, nonRep, maxRep, vars, m_Privacy, Messenger.MaxMessageSize, m_Report)
                Case SnmpType.SetRequestPdu
                    request = New SetRequestMessage(VersionCode.V3, NextPositiveId(), id, m_User, m_Context, vars, m_Privacy, Messenger.MaxMessageSize, m_Report)
                Case Else
                    Throw New ArgumentException(pduType.ToString)
            End Select
        Else
            Select Case pduType
                Case SnmpType.GetRequestPdu
                    request = New GetRequestMessage(id, m_Version, m_ReadCommunity, vars)
                Case SnmpType.GetNextRequestPdu
                    request = New GetNextRequestMessage(id, m_Version, m_ReadCommunity, vars)
                Case SnmpType.GetBulkRequestPdu
                    request = New GetBulkRequestMessage(id, m_Version, m_ReadCommunity, nonRep, maxRep, vars)
                Case SnmpType.SetRequestPdu
                    ' Only Set uses the write community; all read operations use the read
                    ' community.
                    request = New SetRequestMessage(id, m_Version, m_WriteCommunity, vars)
                Case Else
                    Throw New ArgumentException(pduType.ToString)
            End Select
        End If
        ' Blocks until a reply arrives or the timeout elapses; SharpSnmpLib signals the latter
        ' with its TimeoutException, which Send catches.
        Return request.GetResponse(m_TimeoutMs, m_EndPoint)
    End Function

    Friend Shared Function ErrorName(ByVal status As Integer) As String
        ' A status the enum does not define, say 99, becomes "error 99" instead of a name.
        If [Enum].IsDefined(GetType(ErrorCode), status) Then
            Return CType(status, ErrorCode).ToString()
        End If
        Return "error " & status.ToString()
    End Function

    ''' <summary>Outcome of an SNMP operation.</summary>
    Friend Class Result
        ''' <summary>
        ''' True only when a non-report PDU came back; report messages, timeouts and exceptions
        ''' leave it False.
        ''' </summary>
        Friend Answered As Boolean
        ''' <summary>SNMP errorStatus — 0 is success.</summary>
        Friend ErrorStatus As Integer
        ''' <summary>
        ''' Copied from the response PDU; it is meaningful only when ErrorStatus is non-zero.
        ''' </summary>
        Friend ErrorIndex As Integer
        Friend TimedOut As Boolean
        Friend Message As String = ""
        ''' <summary>
        ''' Starts as an empty list so callers can iterate it after a failure; a successful answer
        ''' replaces it with the response PDU's variables.
        ''' </summary>
        Friend Variables As IList(Of Variable) = New List(Of Variable)

        Friend ReadOnly Property Ok() As Boolean
            Get
                ' Requires both an answer and a zero status, so a timed-out or report-only result
                ' is never Ok.
                Return Answered AndAlso ErrorStatus = 0
            End Get
        End Property
    End Class
End Class
