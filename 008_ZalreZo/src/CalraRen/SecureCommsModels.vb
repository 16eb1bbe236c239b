Namespace CalraRen
Public Class SecureCommsInterface
    ' One listener / egress that carries plaintext traffic. key matches the ConfigMgr settings key.
    Public Property key As String
    Public Property name As String
    Public Property family As String
    ''' <summary>
    ''' Nullable, so "no port" stays distinct from port 0 and from plaintextEnabled.
    ''' </summary>
    Public Property plaintextPort As Integer?
    Public Property plaintextEnabled As Boolean
    Public Property securePort As Integer?
    Public Property secureEnabled As Boolean
    Public Property secureAvailable As Boolean        ' does this interface support TLS/mTLS?
    Public Property secureConnections As Integer?     ' active secured (TLS) connections; null = unknown
    Public Property plaintextConnections As Integer?  ' active plaintext connections; 0 on a secure endpoint
    Public Property detail As String                  ' short reason-for-state (NOT / DISABLED ...)
    Public Property docPath As String                 ' Help topic path, for a per-row blue (i)
End Class

Public Class OpcUaClientAudit
    ' Audit of an outgoing OPC UA client connection (device driver / federation). The OPC UA client is the
    ' one-sided Host<->Tunnel exception - when Host and Tunnel share a server certificate and the connector
    ' runs in non-secure (outbound-control-channel) mode, the authenticator/encryptor are stripped from the
    ' OAS<->OAS leg. That unavoidable strip is an *accepted risk* (level "accepted-risk"), surfaced and
    ' justified rather than flagged as a plain vulnerability, so the tool can certify the product is set up
    ' as securely as possible while acknowledging it "as long as you are using OAS on both end points".
    ' level: "secure" | "accepted-risk" (unavoidable + documented) | "plaintext" (chosen downgrade).
    ' Points at the exact fix in reasons so the user isn't hunting through driver config, and addresses
    ' *all* setups even a default one that would only be discovered later.
    Public Property name As String
    Public Property server As String
    Public Property connected As Boolean
    Public Property securityProfile As String
    Public Property bestSecurity As Boolean
    Public Property allowInvalidCert As Boolean
    Public Property disableEndpointValidation As Boolean
    Public Property authType As String
    Public Property failoverEnabled As Boolean
    Public Property level As String
    ''' <summary>
    ''' Created with the object, so reasons can be appended straight away.
    ''' </summary>
    Public Property reasons As New List(Of String)()
End Class

Public Class OpcDaEndpoint
    ' OPC DA client with no transport security (the DA bridge is plain RPC/DCOM). On a Local OPC DA
    ' connection, a leg that stays entirely on the local machine/node is accepted risk (LUA/RBAC-locked); a
    ' *networked* leg must come via an OAS DA generic driver instead. Surfaced as an audit reported finding -
    ' never auto-remediated, since rerouting the connection is structural and risky.
    Public Property server As String = ""
    Public Property node As String = ""
    Public Property networked As Boolean
    Public Property tagCount As Integer
    ''' <summary>
    ''' New rows default to level "local", so a networked row must have its level set explicitly.
    ''' </summary>
    Public Property level As String = "local"
End Class

Public Class DriverSecurityAudit
    ' Audits the individual PLC/forwarding drivers - whether the connection is secured, not merely what
    ' port the interface claims. detail is the actual security fact (dialect / security policy / CIP Sign /
    ' Serial RTS/CTS / ...); remediation, when present, says exactly how to fix the row.
    Public Property name As String = ""
    Public Property type As String = ""      ' OPC UA client / IEC 61850 client / MQTT / Serial <proto> ...
    ''' <summary>
    ''' Defaults to "", which matches none of the listed levels until it is set.
    ''' </summary>
    Public Property level As String = ""     ' "secure" | "vulnerability" | "accepted-risk" | "disabled"
    Public Property secured As Boolean
    Public Property enabled As Boolean
    Public Property detail As String = ""
    Public Property remediation As String = ""
End Class

Public Class SecureCommsStatus
    ''' <summary>
    ''' Defaults to False, so a status that is never filled in reads as not ok.
    ''' </summary>
    Public Property ok As Boolean
    Public Property restUseSsl As Boolean
    Public Property restPort As Integer
    Public Property secureConfigPort As Integer
    ' Node TLS certificate. Read-only here; rotation lives in Certificate Management.
    Public Property nodeCertSource As String
    Public Property nodeCertRef As String
    ''' <summary>
    ''' Empty until set. It is a string, not a date, so parse it before comparing.
    ''' </summary>
    Public Property nodeCertNotAfter As String = ""
    ''' <summary>
    ''' Defaults to Integer.MaxValue, so a report that never sets it reads as furthest from expiry,
    ''' and a threshold test such as "&lt; 30" will not flag it.
    ''' </summary>
    Public Property nodeCertDaysToExpiry As Integer = Integer.MaxValue
    Public Property mtlsEnabled As Boolean
    Public Property mtlsAvailable As Boolean
    ''' <summary>
    ''' These lists start empty rather than Nothing, so callers can add or loop without a null
    ''' check. An empty list means no rows of that kind.
    ''' </summary>
    Public Property interfaces As New List(Of SecureCommsInterface)()
    Public Property opcuaClients As New List(Of OpcUaClientAudit)()
    Public Property opcdaEndpoints As New List(Of OpcDaEndpoint)()
    Public Property driverSecurity As New List(Of DriverSecurityAudit)()
End Class
End Namespace
