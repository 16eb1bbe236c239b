' Discovers SNMP agents and plans tags for a driver's agent, behind two wrappers that check the
' caller's BrowseOPCServers permission and turn any exception into an {"Error", text} result.
' Discovery turns the range text into a de-duplicated host list, builds the credential list, then
' probes hosts in parallel; each probe fills its own slot of an array, so results come back in
' range order. Every answer is matched against a snapshot of the existing SNMP driver interfaces,
' taken once under their lock. Tag planning walks one driver's agent and turns each walked value
' into a flat row through the MIB dictionary.
Imports System.Globalization
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports Lextm.SharpSnmpLib

' ================================================================================
' SNMPDiscovery — engine backend for finding SNMP agents on a subnet.
'
' Every address of the range is asked for the MIB-2 system group (sysDescr,
' sysObjectID, sysUpTime, sysName) and ifNumber with each given credential in
' turn; the first credential an agent answers is the one reported. A blank range
' returns the IPv4 subnets of this machine's interfaces as suggestions instead.
' ================================================================================
Friend Class SNMPDiscovery

    ' Wire shape of one found agent: Ip, Version, Credential, SysName, SysDescr, SysObjectId,
    ' Vendor, UpTime, Interfaces, ExistingDriver, Note.
    Friend Const DeviceFields As Integer = 11
    ''' <summary>
    ''' A /22 holds exactly 1024 addresses, so it is the widest network ParseRange accepts; its 1022
    ''' hosts stay under the limit.
    ''' </summary>
    Friend Const MaxHosts As Integer = 1024
    ''' <summary>
    ''' Caps how many hosts Parallel.For probes at once; each probe may wait the full timeout for
    ''' each credential.
    ''' </summary>
    Private Const Parallelism As Integer = 64

    ''' <summary>
    ''' The four MIB-2 system objects and ifNumber below are asked for in one Get; their ToString
    ''' forms are also the keys ValueText looks up in an answer.
    ''' </summary>
    Private Shared ReadOnly SysDescr As New ObjectIdentifier("1.3.6.1.2.1.1.1.0")
    Private Shared ReadOnly SysObjectId As New ObjectIdentifier("1.3.6.1.2.1.1.2.0")
    Private Shared ReadOnly SysUpTime As New ObjectIdentifier("1.3.6.1.2.1.1.3.0")
    Private Shared ReadOnly SysName As New ObjectIdentifier("1.3.6.1.2.1.1.5.0")
    Private Shared ReadOnly IfNumber As New ObjectIdentifier("1.3.6.1.2.1.2.1.0")
    ''' <summary>
    ''' The trailing dot makes "1.3.6.1.4.12…" fall outside the prefix, so only the enterprises
    ''' subtree matches.
    ''' </summary>
    Private Const EnterprisesPrefix As String = "1.3.6.1.4.1."

    ''' <summary>
    ''' Secure wrapper. Values(0)=action, (1)=range, (2)=mode v1|v2c|v3, (3)=communities,
    ''' (4)=v3 user, (5)=auth protocol, (6)=auth password, (7)=privacy protocol, (8)=privacy
    ''' password, (9)=timeout ms, (10)=port. Returns Object() {Result, flat devices, suggestions,
    ''' scanned, message}, or {"Error", text}.
    ''' </summary>
    Friend Shared Function SecureSNMPDiscover(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Values() As Object, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        Try
            Dim ErrorString As String = ""
            ' Both wrappers require the same permission name; on failure the text from ValidUserID
            ' follows a blank line in the error.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) = False Then
                Return New Object() {"Error", "Invalid Security Access for browsing SNMP agents" & vbCrLf & vbCrLf & ErrorString}
            End If
            Return localSNMPDiscover(Values)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("SNMPDiscovery: SecureSNMPDiscover: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error discovering SNMP agents"}
        End Try
    End Function

    ''' <summary>
    ''' Secure wrapper. Values(0)=action, (1)=driver name. Walks the driver's agent from
    ''' 1.3.6.1 (MIB-2 and the enterprise objects) and plans one tag per value found. Returns
    ''' Object() {Result, flat planned tags, message}, or {"Error", text}.
    ''' </summary>
    Friend Shared Function SecureSNMPTagPlan(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Values() As Object, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        Try
            Dim ErrorString As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) = False Then
                Return New Object() {"Error", "Invalid Security Access for browsing SNMP agents" & vbCrLf & vbCrLf & ErrorString}
            End If
            ' Only the driver name is read from Values; index 0 and the credentials are not used
            ' on this path.
            Return localSNMPTagPlan(Text(Values, 1))
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("SNMPDiscovery: SecureSNMPTagPlan: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error planning SNMP tags"}
        End Try
    End Function

    ' Wire shape of one planned tag: Path, Oid, SnmpType, DataType, WriteType, Description,
    ' Units, Category, Value, Access.
    Friend Const PlannedTagFields As Integer = 10
    Private Const TagPlanRoot As String = "1.3.6.1"

    Private Shared Function localSNMPTagPlan(ByVal driverName As String) As Object()
        Dim found As New List(Of Variable)()
        Dim message As String = ""
        Dim truncated As Boolean = False
        ' The walk fills found and may put a note in message that is kept after the count; a
        ' non-empty return means nothing is planned.
        Dim walkErr As String = OASSNMP.WalkDriverAgent(driverName, New ObjectIdentifier(TagPlanRoot), OASSNMP.DefaultMaxResults, found, message, truncated)
        If walkErr <> "" Then Return New Object() {"Error", walkErr}

        ' Rows are flattened PlannedTagFields strings at a time, so the client splits the array
        ' every 10 entries; the capacity assumes one row per walked value.
        Dim flat As New List(Of String)(found.Count * PlannedTagFields)
        For Each v As Variable In found
            Dim row As String() = PlanTag(v.Id.ToString(), v.Data)
            If row IsNot Nothing Then flat.AddRange(row)
        Next
        ' Exception values yield no row, so the count can be lower than found.Count; for example
        ' 30 flat strings give 3 tags.
        Dim count As Integer = flat.Count \ PlannedTagFields
        ' Trim drops the trailing space when the walk left no message.
        message = (count.ToString(CultureInfo.InvariantCulture) & " tag" & If(count = 1, "", "s") & " planned. " & message).Trim()
        ' A dictionary load failure is still reported, since tags then get dotted-number paths and
        ' empty descriptions.
        If SNMPMibDictionary.LoadError <> "" Then message = message & " " & SNMPMibDictionary.LoadError
        Return New Object() {"Success", flat.ToArray(), message}
    End Function

    ''' <summary>
    ''' One planned tag for a walked value; Nothing for an exception value. The path is the
    ''' object's MIB name, with the instance (dots as "_") as the tag under it for a table cell;
    ''' the category is its MIB module. An OID no MIB object covers gets its dotted number.
    ''' </summary>
    Friend Shared Function PlanTag(ByVal oid As String, ByVal data As ISnmpData) As String()
        ' An agent reports a missing object with these type codes rather than an error, so they
        ' are not real values and produce no tag.
        Select Case data.TypeCode
            Case SnmpType.NoSuchObject, SnmpType.NoSuchInstance, SnmpType.EndOfMibView, SnmpType.Null
                Return Nothing
        End Select
        Dim instance As String = ""
        Dim entry As SNMPMibDictionary.Entry = SNMPMibDictionary.Resolve(oid, instance)
        ' Only a scalar or column entry describes the value itself; a node above it only names it.
        Dim obj As SNMPMibDictionary.Entry = If(entry IsNot Nothing AndAlso (entry.Kind = "scalar" OrElse entry.Kind = "column"), entry, Nothing)
        Dim path As String
        ' Without a named entry the full OID becomes the path, e.g. "1.3.6.1.9.9" becomes
        ' "1_3_6_1_9_9".
        If entry Is Nothing OrElse entry.Name = "" Then
            path = oid.Replace("."c, "_"c)
        ElseIf instance = "" OrElse (instance = "0" AndAlso obj IsNot Nothing AndAlso obj.Kind = "scalar") Then
            path = entry.Name
        Else
            ' A table cell keeps its instance with dots made underscores; for a column entry named
            ' N with instance 2.5 the path is N.2_5.
            path = entry.Name & "." & instance.Replace("."c, "_"c)
        End If
        Return New String() {
            path,
            oid,
            data.TypeCode.ToString(),
            TagDataType(data.TypeCode).ToString().Replace("_x_", " "),
            TagWriteType(data.TypeCode).ToString(),
            If(obj Is Nothing, "", obj.Description),
            If(obj Is Nothing, "", obj.Units),
            If(entry Is Nothing, "", entry.ModuleName),
            OASSNMP.FormatValue(data, entry),
            If(obj Is Nothing, "", obj.Access)}
    End Function

    ''' <summary>The tag data type that holds what ClassSNMPChannel.ToOASValue reads for the type.</summary>
    Friend Shared Function TagDataType(ByVal code As SnmpType) As ClassOASProperties.DataType
        Select Case code
            ' Counter32, Gauge32 and TimeTicks are unsigned 32-bit, so they need a Long to hold
            ' values above Integer's range; Counter64 needs the unsigned 64-bit type.
            Case SnmpType.Integer32 : Return ClassOASProperties.DataType.Integer
            Case SnmpType.Counter32, SnmpType.Gauge32, SnmpType.TimeTicks : Return ClassOASProperties.DataType.Long_x_Integer
            Case SnmpType.Counter64 : Return ClassOASProperties.DataType.Unsigned_x_Long_x_Integer
            Case Else : Return ClassOASProperties.DataType.String
        End Select
    End Function

    ''' <summary>The SNMP write type of the same name as the type; Auto for one it has no member for.</summary>
    Friend Shared Function TagWriteType(ByVal code As SnmpType) As ClassOASProperties.SNMPValueTypes
        ' The library spells the type IPAddress while the write type is IpAddress, so the name
        ' match below would miss it.
        If code = SnmpType.IPAddress Then Return ClassOASProperties.SNMPValueTypes.IpAddress
        Return OASSNMP.ParseEnum(code.ToString(), ClassOASProperties.SNMPValueTypes.Auto)
    End Function

    Private Shared Function Text(ByVal Values() As Object, ByVal index As Integer) As String
        ' A short array, a missing element or Nothing all read as "", which callers treat as "not
        ' given".
        If Values Is Nothing OrElse Values.Length <= index OrElse Values(index) Is Nothing Then Return ""
        Return CStr(Values(index)).Trim()
    End Function

    Private Shared Function Number(ByVal Values() As Object, ByVal index As Integer, ByVal fallback As Integer) As Integer
        Dim n As Integer
        ' Only a plain invariant integer is taken; anything else, including "", gives the
        ' fallback. A parsed 0 or negative is left for the caller to reject.
        If Integer.TryParse(Text(Values, index), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
        Return fallback
    End Function

    Private Shared Function localSNMPDiscover(ByVal Values() As Object) As Object()
        Dim range As String = Text(Values, 1)
        ' A blank range probes nothing: it returns empty devices, this machine's subnets as
        ' suggestions and a scanned count of 0.
        If range = "" Then
            Dim suggestions As String() = SuggestRanges()
            Return New Object() {"Success", New String() {}, suggestions, 0,
                                 If(suggestions.Length = 0, "Enter a range to probe.", "Enter a range to probe, for example one of this machine's subnets.")}
        End If

        Dim hosts As List(Of IPAddress) = Nothing
        ' ParseRange resolves host names and enforces the MaxHosts limit before any probe starts.
        Dim rangeErr As String = ParseRange(range, hosts)
        If rangeErr <> "" Then Return New Object() {"Error", rangeErr}

        ' v2c is passed as the fallback version when index 2 is blank.
        Dim version As ClassOASProperties.SNMPVersions = OASSNMP.ParseEnum(Text(Values, 2), ClassOASProperties.SNMPVersions.v2c)
        Dim timeoutMs As Integer = Number(Values, 9, 800)
        ' Zero or negative timeouts fall back to 800 ms, and ports outside 1–65535 to 161, rather
        ' than being rejected.
        If timeoutMs <= 0 Then timeoutMs = 800
        Dim port As Integer = Number(Values, 10, 161)
        If port <= 0 OrElse port > 65535 Then port = 161

        ' One credential per attempt: each community for v1 and v2c, the user for v3.
        Dim credentials As New List(Of String)
        If version = ClassOASProperties.SNMPVersions.v3 Then
            ' v3 has no default user, unlike v1/v2c which fall back to "public".
            If Text(Values, 4) = "" Then Return New Object() {"Error", "SNMPv3 discovery needs a User."}
            credentials.Add(Text(Values, 4))
        Else
            ' Communities may be separated by comma, semicolon, space or tab; duplicates are
            ' dropped so an agent is not asked twice with the same one.
            For Each c As String In Text(Values, 3).Split(New Char() {","c, ";"c, " "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If Not credentials.Contains(c) Then credentials.Add(c)
            Next
            If credentials.Count = 0 Then credentials.Add("public")
        End If
        Dim auth As ClassOASProperties.SNMPAuthProtocols = OASSNMP.ParseEnum(Text(Values, 5), ClassOASProperties.SNMPAuthProtocols.SHA1)
        Dim priv As ClassOASProperties.SNMPPrivProtocols = OASSNMP.ParseEnum(Text(Values, 7), ClassOASProperties.SNMPPrivProtocols.AES128)

        ' Taken once before probing, so every parallel probe reads the same dictionary without
        ' locking it.
        Dim existing As Dictionary(Of String, List(Of String)) = ExistingDrivers()
        ' One slot per host: each parallel iteration writes only its own index, so no lock is
        ' needed and order follows the host list.
        Dim found As String()() = New String(hosts.Count - 1)() {}
        Dim options As New Threading.Tasks.ParallelOptions With {.MaxDegreeOfParallelism = Parallelism}
        Threading.Tasks.Parallel.For(0, hosts.Count, options,
            Sub(i As Integer)
                ' The v3 passwords are read from Values inside each iteration; Values is only read
                ' here.
                found(i) = Probe(hosts(i), port, version, credentials, auth, Text(Values, 6), priv, Text(Values, 8), timeoutMs, existing)
            End Sub)

        Dim flat As New List(Of String)
        Dim count As Integer = 0
        For Each row As String() In found
            ' A Nothing slot is a host that answered no credential; it is neither listed nor
            ' counted.
            If row Is Nothing Then Continue For
            flat.AddRange(row)
            count += 1
        Next
        Dim message As String = count.ToString(CultureInfo.InvariantCulture) & " agent" & If(count = 1, "", "s") & " answered out of " &
                                hosts.Count.ToString(CultureInfo.InvariantCulture) & " address" & If(hosts.Count = 1, "", "es") & " probed."
        ' The suggestions slot is empty and the scanned count is the host count, e.g. "3 agents
        ' answered out of 254 addresses probed."
        Return New Object() {"Success", flat.ToArray(), New String() {}, hosts.Count, message}
    End Function

    ''' <summary>
    ''' Asks one address with each credential until one is answered. Nothing when no credential
    ''' got an answer.
    ''' </summary>
    Private Shared Function Probe(ByVal host As IPAddress, ByVal port As Integer, ByVal version As ClassOASProperties.SNMPVersions, ByVal credentials As List(Of String),
                                  ByVal auth As ClassOASProperties.SNMPAuthProtocols, ByVal authPassword As String,
                                  ByVal priv As ClassOASProperties.SNMPPrivProtocols, ByVal privPassword As String,
                                  ByVal timeoutMs As Integer, ByVal existing As Dictionary(Of String, List(Of String))) As String()
        ' Credentials are tried in order and the first answered one is reported, so list order
        ' decides which credential a device shows.
        For Each credential As String In credentials
            Dim r As SNMPAgentClient.Result
            Try
                Dim client As SNMPAgentClient
                If version = ClassOASProperties.SNMPVersions.v3 Then
                    ' For v3 the credential fills the user argument along with both passwords; for
                    ' v1/v2c it fills the community argument and the passwords are blank.
                    client = New SNMPAgentClient(New IPEndPoint(host, port), version, "", "", credential, auth, authPassword, priv, privPassword, "", timeoutMs, 0)
                Else
                    client = New SNMPAgentClient(New IPEndPoint(host, port), version, credential, "", "", auth, "", priv, "", "", timeoutMs, 0)
                End If
                r = client.Get(New ObjectIdentifier() {SysDescr, SysObjectId, SysUpTime, SysName, IfNumber})
            Catch
                ' A failure building the client or sending the request only skips that credential;
                ' the next one is still tried.
                Continue For
            End Try
            ' No answer within the timeout means this credential is wrong or the host is silent,
            ' so the next credential is tried.
            If Not r.Answered Then Continue For

            ' Answers are keyed by OID text so ValueText can find each object regardless of the
            ' order the agent returned them.
            Dim values As New Dictionary(Of String, ISnmpData)(StringComparer.Ordinal)
            For Each v As Variable In r.Variables
                If v IsNot Nothing AndAlso v.Data IsNot Nothing Then values(v.Id.ToString()) = v.Data
            Next
            Dim objectId As String = ValueText(values, SysObjectId)
            Dim ip As String = host.ToString()
            Return New String() {
                ip,
                VersionText(version),
                credential,
                ValueText(values, SysName),
                ValueText(values, SysDescr),
                objectId,
                Vendor(objectId),
                UpTimeText(values),
                ValueText(values, IfNumber),
                If(existing.ContainsKey(ip), String.Join(", ", existing(ip)), ""),
                If(r.ErrorStatus <> 0, "The agent answered with " & SNMPAgentClient.ErrorName(r.ErrorStatus) & ".", "")}
        Next
        Return Nothing
    End Function

    Private Shared Function VersionText(ByVal version As ClassOASProperties.SNMPVersions) As String
        Select Case version
            Case ClassOASProperties.SNMPVersions.v1 : Return "v1"
            Case ClassOASProperties.SNMPVersions.v3 : Return "v3"
            Case Else : Return "v2c"
        End Select
    End Function

    ''' <summary>The value as text; "" when the agent has no such object.</summary>
    Private Shared Function ValueText(ByVal values As Dictionary(Of String, ISnmpData), ByVal oid As ObjectIdentifier) As String
        Dim data As ISnmpData = Nothing
        If Not values.TryGetValue(oid.ToString(), data) Then Return ""
        Select Case data.TypeCode
            Case SnmpType.NoSuchObject, SnmpType.NoSuchInstance, SnmpType.EndOfMibView, SnmpType.Null
                Return ""
        End Select
        ' Uses the same conversion as the SNMP channel, so the text matches what a tag would show;
        ' invariant culture keeps numbers free of local separators.
        Return Convert.ToString(ClassSNMPChannel.ToOASValue(data), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>sysUpTime (hundredths of a second) as d.hh:mm:ss.</summary>
    Private Shared Function UpTimeText(ByVal values As Dictionary(Of String, ISnmpData)) As String
        Dim ticks As Long
        ' A missing or non-numeric sysUpTime gives "" rather than a zero time.
        If Not Long.TryParse(ValueText(values, SysUpTime), NumberStyles.Integer, CultureInfo.InvariantCulture, ticks) Then Return ""
        ' Ticks are hundredths of a second, so ×10 gives milliseconds; 8640000 ticks is 86400000
        ' ms, shown as "1.00:00:00".
        Return TimeSpan.FromMilliseconds(ticks * 10).ToString("d\.hh\:mm\:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The enterprise a sysObjectID sits under, by the MIB dictionary's name for its
    ''' enterprises.N node, else "enterprise N"; "" outside the enterprises subtree.
    ''' </summary>
    Private Shared Function Vendor(ByVal objectId As String) As String
        ' A leading dot, as in ".1.3.6.1.4.1.9.1.5", is dropped first so the prefix test still
        ' matches.
        Dim oid As String = objectId.TrimStart("."c)
        If Not oid.StartsWith(EnterprisesPrefix, StringComparison.Ordinal) Then Return ""
        Dim rest As String = oid.Substring(EnterprisesPrefix.Length)
        Dim dot As Integer = rest.IndexOf("."c)
        ' Only the number right after enterprises is kept; for "1.3.6.1.4.1.9.1.5" the enterprise
        ' is "9".
        Dim enterprise As String = If(dot < 0, rest, rest.Substring(0, dot))
        Dim instance As String = ""
        Dim entry As SNMPMibDictionary.Entry = SNMPMibDictionary.Resolve(EnterprisesPrefix & enterprise, instance)
        ' The name is used only when the dictionary resolves the enterprises.N node itself with no
        ' leftover instance; otherwise the number is shown as "enterprise 9".
        If entry IsNot Nothing AndAlso instance = "" AndAlso entry.Name <> "" Then Return entry.Name
        Return "enterprise " & enterprise
    End Function

    ''' <summary>The SNMP driver interfaces by the address they poll (as an IP literal).</summary>
    Private Shared Function ExistingDrivers() As Dictionary(Of String, List(Of String))
        Dim byAddress As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        ' The shared driver interface dictionary is locked while it is read so it cannot change
        ' during iteration.
        SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
            For Each kv As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                Dim di As ClassDriverInterface = TryCast(kv.Value, ClassDriverInterface)
                If di Is Nothing OrElse di.DriverTypeAsString <> "SNMP" Then Continue For
                Dim address As String = If(di.GetPropertySet().IPAddress, "").Trim()
                Dim parsed As IPAddress = Nothing
                ' An address that parses is re-printed in canonical form so it matches
                ' host.ToString() in Probe; a host name is kept as typed and never equals a probed
                ' IP.
                If IPAddress.TryParse(address, parsed) Then address = parsed.ToString()
                If address = "" Then Continue For
                ' Several interfaces may poll one address, so each key holds a list of interface
                ' names.
                If Not byAddress.ContainsKey(address) Then byAddress(address) = New List(Of String)
                byAddress(address).Add(kv.Key)
            Next
        End SyncLock
        Return byAddress
    End Function

    ''' <summary>
    ''' The IPv4 subnets of this machine's running interfaces, loopback left out. A subnet wider
    ''' than the host limit is narrowed to the /24 around the interface's address.
    ''' </summary>
    Friend Shared Function SuggestRanges() As String()
        Dim result As New List(Of String)
        Try
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                ' Only interfaces that are up are used, and the loopback adapter is skipped.
                If nic.OperationalStatus <> OperationalStatus.Up OrElse nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                For Each ua As UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                    If ua.Address.AddressFamily <> AddressFamily.InterNetwork OrElse IPAddress.IsLoopback(ua.Address) Then Continue For
                    Dim prefix As Integer = ua.PrefixLength
                    If prefix < 22 OrElse prefix > 32 Then prefix = 24
                    Dim network As UInteger = ToUInt(ua.Address) And Mask(prefix)
                    Dim cidr As String = FromUInt(network).ToString() & "/" & prefix.ToString(CultureInfo.InvariantCulture)
                    ' Two addresses on the same subnet give the same CIDR text, which is listed
                    ' once.
                    If Not result.Contains(cidr) Then result.Add(cidr)
                Next
            Next
        Catch
        End Try
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Reads a range: comma-separated parts, each a.b.c.d/n, a.b.c.d-e, a.b.c.d-w.x.y.z or one
    ''' address or host name. A /n network of more than two addresses leaves out its network and
    ''' broadcast addresses. Returns "" or why the range cannot be used.
    ''' </summary>
    Friend Shared Function ParseRange(ByVal range As String, ByRef hosts As List(Of IPAddress)) As String
        hosts = New List(Of IPAddress)
        ' Seen addresses are tracked as integers so overlapping parts add each host only once.
        Dim seen As New HashSet(Of UInteger)
        For Each rawPart As String In range.Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim part As String = rawPart.Trim()
            If part = "" Then Continue For
            Dim first As UInteger, last As UInteger
            Dim slash As Integer = part.IndexOf("/"c)
            Dim dash As Integer = part.IndexOf("-"c)
            Dim a As IPAddress = Nothing
            ' slash > 0 requires text before the "/", so a leading "/" is not taken as a network.
            If slash > 0 Then
                Dim prefix As Integer
                If Not IPAddress.TryParse(part.Substring(0, slash), a) OrElse a.AddressFamily <> AddressFamily.InterNetwork OrElse
                   Not Integer.TryParse(part.Substring(slash + 1), prefix) OrElse prefix < 0 OrElse prefix > 32 Then
                    Return """" & part & """ is not an IPv4 network such as 192.168.1.0/24."
                End If
                first = ToUInt(a) And Mask(prefix)
                last = first Or Not Mask(prefix)
                If prefix <= 30 Then
                    first += 1UI
                    last -= 1UI
                End If
            ElseIf dash > 0 AndAlso IPAddress.TryParse(part.Substring(0, dash).Trim(), a) AndAlso a.AddressFamily = AddressFamily.InterNetwork Then
                first = ToUInt(a)
                Dim upper As String = part.Substring(dash + 1).Trim()
                Dim b As IPAddress = Nothing
                Dim octet As Integer
                ' A bare number such as "40" would also parse as an address, so a dot is required
                ' here and plain numbers go to the last-octet branch.
                If IPAddress.TryParse(upper, b) AndAlso b.AddressFamily = AddressFamily.InterNetwork AndAlso upper.Contains("."c) Then
                    last = ToUInt(b)
                ElseIf Integer.TryParse(upper, octet) AndAlso octet >= 0 AndAlso octet <= 255 Then
                    last = (first And &HFFFFFF00UI) Or CUInt(octet)
                Else
                    Return """" & part & """ is not an address range such as 192.168.1.10-40."
                End If
                If last < first Then Return "The range """ & part & """ ends before it starts."
            Else
                If Not IPAddress.TryParse(part, a) Then
                    Try
                        ' Only the first IPv4 address a name resolves to is probed; a lookup
                        ' failure becomes an error below.
                        a = Dns.GetHostAddresses(part).FirstOrDefault(Function(x) x.AddressFamily = AddressFamily.InterNetwork)
                    Catch
                        a = Nothing
                    End Try
                End If
                If a Is Nothing OrElse a.AddressFamily <> AddressFamily.InterNetwork Then Return "Cannot resolve """ & part & """ to an IPv4 address."
                first = ToUInt(a)
                last = first
            End If
            ' last − first is one less than the part's size, so the test fails when size plus
            ' already-seen hosts exceeds 1024. Overlapping parts still count in full, and the math
            ' is done in Long to avoid overflow.
            If CLng(last) - CLng(first) + CLng(seen.Count) >= MaxHosts Then
                Return "The range holds more than " & MaxHosts.ToString(CultureInfo.InvariantCulture) & " addresses; probe a smaller range (at most a /22)."
            End If
            Dim n As UInteger = first
            Do
                If seen.Add(n) Then hosts.Add(FromUInt(n))
                If n = last Then Exit Do
                n += 1UI
            Loop
        Next
        ' Can be reached when every part is blank, e.g. a range of only commas.
        If hosts.Count = 0 Then Return "The range holds no addresses."
        Return ""
    End Function

    Private Shared Function Mask(ByVal prefix As Integer) As UInteger
        ' Prefix 0 masks nothing; for /24 the all-ones value shifted by 8 and cut to 32 bits gives
        ' &HFFFFFF00.
        If prefix <= 0 Then Return 0UI
        Return CUInt((&HFFFFFFFFUL << (32 - prefix)) And &HFFFFFFFFUL)
    End Function

    Private Shared Function ToUInt(ByVal address As IPAddress) As UInteger
        Dim b As Byte() = address.GetAddressBytes()
        Return (CUInt(b(0)) << 24) Or (CUInt(b(1)) << 16) Or (CUInt(b(2)) << 8) Or CUInt(b(3))
    End Function

    Private Shared Function FromUInt(ByVal value As UInteger) As IPAddress
        ' The reverse of ToUInt: each octet is shifted down and masked to one byte, high octet
        ' first.
        Return New IPAddress(New Byte() {CByte(value >> 24), CByte((value >> 16) And &HFFUI), CByte((value >> 8) And &HFFUI), CByte(value And &HFFUI)})
    End Function

End Class
