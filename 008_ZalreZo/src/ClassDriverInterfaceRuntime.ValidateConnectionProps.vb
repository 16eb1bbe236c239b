' Checks a driver's saved connection settings and returns a list of problems. Each problem is a
' three-string array: a severity such as "error" or "warning", the message text, and the property
' name to highlight. All values come through the getValue callback, so the function reads no
' controls or driver objects and can run on any saved set of fields. Simulate mode returns at
' once, and the enable-tag and failover-tag checks run before the driver is known. The driver name
' is then parsed into DriverTypes, certificate fields from CertFieldCatalog are checked, and two
' Select Case blocks add per-driver issues. Helpers in ConfigValidators, KafkaBootstrapServers,
' SnowflakeColumnContracts and PublishTopicPattern add to the same list.
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Net
Imports System.Reflection
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports NModbus
Imports BrilaRel
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ZalreZo.EasyZstd
Imports ZalreZo.ProgressBarV2

Partial Public Class ClassDriverInterfaceRuntime

    ''' <summary>
    ''' Validates a driver's connection-page properties (the saved values, fetched through <paramref name="getValue"/> by field name) and returns one {type, message, propName} entry per issue, so the caller can highlight the matching control.
    ''' </summary>
    ''' <remarks>
    ''' Any unexpected exception ends the checks and returns the issues found so far.
    ''' </remarks>
    Friend Shared Function ValidateConnectionProps(getValue As Func(Of String, String)) As List(Of String())
        ' Every check appends to this one list in a fixed order, so the caller sees issues in the
        ' order the checks run. It is returned both on normal completion and after the Catch, so
        ' the caller always gets a list, possibly empty.
        Dim issues As New List(Of String())
        ' Only the three Allen-Bradley driver types compare against this value, in the first
        ' Select Case.
        Const CipChassisBackplane As Integer = 1 ' the CIP chassis backplane
        Try
            ' Reads a flag field as a Boolean. Only the text "True" in any letter case counts as
            ' on, so "true" is on, while "1", "Yes", an empty string or a missing field are all
            ' off.
            Dim v As Func(Of String, Boolean) = Function(field) String.Equals(getValue(field), "True", StringComparison.OrdinalIgnoreCase)

            ' In Simulate mode nothing is checked at all, not even the enable-tag or certificate
            ' rules, and an empty list comes back.
            If v("Simulate") Then Return issues

            ' Enable By Tag without an enable tag leaves the driver on its plain Enable state.
            If v("Enable") AndAlso v("EnableByTag") AndAlso getValue("EnableTag") = "" Then
                ' This needs Enable, EnableByTag and an empty EnableTag together; with Enable off
                ' the missing tag is not reported.
                issues.Add({"error", "Enable By Tag is on, but no enable tag is set — the driver is running on its plain Enable state instead, so the tag-driven enable/disable never takes effect. Choose an enable tag, or turn Enable By Tag off.", "EnableTag"})
            End If

            ' Force Failover By Tag without a tag never forces failover.
            If v("EnableFailover") AndAlso v("ForceFailoverByTag") AndAlso
               getValue("ForceFailoverTag") = "" Then
                ' The check is guarded by EnableFailover as well, so a leftover Force Failover By
                ' Tag flag on a driver without failover stays silent.
                issues.Add({"error", "Force Failover By Tag is on, but no force failover tag is set, so failover is never forced. Choose a Boolean tag, or turn Force Failover By Tag off.", "ForceFailoverTag"})
            End If

            ' A driver value that does not parse skips all driver-specific checks.
            Dim drv As DriverTypes
            ' Spaces are stripped and case is ignored before parsing, so a display text such as
            ' "AB Logix" or "ablogix" maps to the ABLogix member. Everything below depends on drv,
            ' so a driver name that fails to parse returns only the two tag issues above.
            If Not System.Enum.TryParse(Of DriverTypes)(getValue("Driver").Replace(" ", ""), True, drv) Then Return issues

            ' Captured once because it filters certificate roles in the loop below.
            Dim sslOn As Boolean = v("SSL")
            ' Captured once for the certificate filter and for the oBIX failover Lobby URL check.
            ' The Kafka block reads the same field again through v.
            Dim failoverOn As Boolean = v("EnableFailover")

            ' Certificates for the drivers that can hold one; failover roles only with failover on, SSL roles only with SSL on.
            For Each s In CertFieldCatalog.DriverCertFields(drv)
                ' A certificate role flagged as failover is skipped when failover is off, so an
                ' unused backup certificate path raises nothing.
                If s.IsFailover AndAlso Not failoverOn Then Continue For
                ' The SSL filter is applied independently of the failover one, so a failover SSL
                ' certificate needs both switches on to be checked.
                If s.RequiresSsl AndAlso Not sslOn Then Continue For
                ' Each catalog entry supplies the field keys for the path, password and private
                ' key, plus the PFX flag, role and label. ValidateCertField may return several
                ' issues for one certificate, so AddRange is used.
                issues.AddRange(ConfigValidators.ValidateCertField(getValue, s.PathKey, s.PwdKey, s.IsPfx, s.Role, s.Label, "", s.KeyPathKey))
            Next

            ' The comparison ignores case and needs the exact word, so only "Ethernet" enables the
            ' IP address checks in the PLC group; any other connection text skips them.
            Dim ethernet As Boolean = String.Equals(getValue("Connection"), "Ethernet", StringComparison.OrdinalIgnoreCase)
            ' Read once and shared: it is the device IP for the PLC drivers and the broker address
            ' for MQTT and Sparkplug B. SNMP reads IPAddress again itself.
            Dim device As String = getValue("IPAddress")

            ' This first Select Case covers only the chassis addressing of the Allen-Bradley
            ' drivers; every other driver passes through with no issue from it.
            Select Case drv
                Case DriverTypes.ABLogix, DriverTypes.ABSmart, DriverTypes.ABClassic
                    Dim backplane As Integer
                    ' Only a value that parses as an integer is checked, so an empty or
                    ' non-numeric Backplane adds nothing. For example, "2" gives the error "Must
                    ' be 1 ... (currently 2)", while "1" passes.
                    If Integer.TryParse(getValue("Backplane"), backplane) AndAlso backplane <> CipChassisBackplane Then
                        issues.Add({"error", "Must be 1 for the CIP chassis (currently " & backplane.ToString() & ").", "Backplane"})
                    End If
                    ' The processor slot is zero-based; a standard chassis has slots 0 through 16.
                    Dim slot As Integer
                    ' A Slot that does not parse is skipped, like Backplane.
                    If Integer.TryParse(getValue("Slot"), slot) Then
                        ' A negative slot is a hard error, since no chassis position can be below
                        ' zero.
                        If slot < 0 Then
                            issues.Add({"error", "The CPU slot cannot be negative (currently " & slot.ToString() & ").", "Slot"})
                        ElseIf slot > 16 Then
                            ' Above 16 is only a warning, because the processor could sit in a
                            ' larger rack; for example, 17 warns, while 0 through 16 pass
                            ' silently.
                            issues.Add({"warning", "CPU slot " & slot.ToString() & " is outside a standard chassis — slots are zero-based and the largest ControlLogix chassis is 17 slots (0-16). If the processor really is at this slot, ignore this; otherwise the connection will fail with no route to the CPU.", "Slot"})
                        End If
                    End If
            End Select

            ' 0 is the Modbus broadcast address; 248-255 are reserved.
            Dim slaveAddress As Integer
            ' Only Modbus is checked, and only when the unit ID parses. For example, 0 gives the
            ' broadcast warning, 248 gives the reserved-range warning, and 1 through 247 pass.
            If drv = DriverTypes.Modbus AndAlso Integer.TryParse(getValue("ModbusSlaveDeviceAddress"), slaveAddress) Then
                If slaveAddress = 0 Then
                    ' This is a warning rather than an error because some TCP gateways accept 0,
                    ' as the message says.
                    issues.Add({"warning", "Unit ID 0 is the Modbus broadcast address — devices do not reply to it, so reads will never return data. Set the device's actual unit ID (1-247). Some TCP gateways accept 0 as ""ignore""; if yours does, this is safe to ignore.", "ModbusSlaveDeviceAddress"})
                ElseIf slaveAddress > 247 Then
                    ' The reserved range is reported as a warning with the value quoted, e.g.
                    ' "Unit ID 250 is in the reserved range".
                    issues.Add({"warning", "Unit ID " & slaveAddress.ToString() & " is in the reserved range — the Modbus spec allows 1-247 for devices (248-255 are reserved).", "ModbusSlaveDeviceAddress"})
                End If
            End If

            ' S7 racks are 0-7 and slots 0-31.
            If drv = DriverTypes.Siemens Then
                ' The Siemens rack and slot are checked independently, so both can be reported at
                ' once.
                Dim siemensRack As Integer
                ' A rack that does not parse is skipped; one that parses must lie in 0 through 7,
                ' so 8 or -1 is an error.
                If Integer.TryParse(getValue("SiemensRack"), siemensRack) Then
                    If siemensRack < 0 OrElse siemensRack > 7 Then
                        issues.Add({"error", "Rack " & siemensRack.ToString() & " is not addressable — S7 racks are 0-7 (0 for almost all installations).", "SiemensRack"})
                    End If
                End If
                ' The slot follows the same pattern as the rack, with its own range of 0 through
                ' 31.
                Dim siemensSlot As Integer
                If Integer.TryParse(getValue("SiemensSlot"), siemensSlot) Then
                    ' For example, slot 32 is an error, while 2 passes.
                    If siemensSlot < 0 OrElse siemensSlot > 31 Then
                        issues.Add({"error", "Slot " & siemensSlot.ToString() & " is not addressable — S7 slots are 0-31 (typically 2 for S7-300/400, 0 or 1 for S7-1200/1500).", "SiemensSlot"})
                    End If
                End If
            End If

            ' A Custom AVRO output format needs a schema to build messages from.
            Dim customAvroMissing As Boolean = getValue("AvroSchema") = "" AndAlso
                getValue("OutputFormat").Replace(" ", "_").Replace("_x_", "_").IndexOf("Custom", StringComparison.OrdinalIgnoreCase) >= 0

            ' This second Select Case holds the address, credential and format checks. Its groups
            ' are exclusive, so each driver runs at most one branch.
            Select Case drv
                Case DriverTypes.Modbus, DriverTypes.ABLogix, DriverTypes.ABClassic, DriverTypes.Siemens, DriverTypes.ABSmart
                    ' This stays empty for every driver except AB Classic, where it carries the
                    ' normalised Classic Type into the address helper below.
                    Dim classicType As String = ""
                    If drv = DriverTypes.ABClassic Then
                        ' Upper-casing and turning spaces into underscores makes the comparison
                        ' independent of display form, e.g. "clg dh" becomes "CLG_DH" and "Csp"
                        ' becomes "CSP".
                        classicType = getValue("ABDriver").ToUpper().Replace(" ", "_")
                        ' The processor type is compared ignoring case, and the combination raises
                        ' only a warning, so the user can still save it.
                        If classicType = "CSP" AndAlso String.Equals(getValue("ABClassicProcessorType"), "MicroLogix", StringComparison.OrdinalIgnoreCase) Then
                            issues.Add({"warning", "Classic Type CSP does not support MicroLogix — CSP is for PLC5 and SLC 5/05 direct connections. Use EIP (MicroLogix 1100 and newer), ENI (via a 1761-NET-ENI module), or CLG DH (via a ControlLogix Gateway).", "ABDriver"})
                        End If
                    End If
                    ' Address and port checks apply only to an Ethernet connection. Otherwise only
                    ' a Modbus serial connection is checked, for its port name, and other
                    ' connection values get no checks in this group.
                    If ethernet Then
                        ' The address checks form one If-ElseIf chain, so at most one address
                        ' issue is added: empty first, then the placeholder, then the
                        ' driver-specific format check.
                        If device = "" Then
                            issues.Add({"error", "No IP address is set for the device.", "IPAddress"})
                        ElseIf device = "111.111.111.111" Then
                            ' The placeholder is caught before any format check, so it gets this
                            ' specific warning instead of passing as a well-formed IP.
                            issues.Add({"warning", "The IP address is still the default placeholder (111.111.111.111) — set the device IP.", "IPAddress"})
                        ElseIf drv = DriverTypes.ABClassic Then
                            ' AB Classic addresses are handed to a separate validator with the
                            ' Classic Type, so the plain IsValidDeviceAddress rule below does not
                            ' apply to them.
                            ValidateABClassicDeviceAddress(classicType, device, issues)
                        ElseIf Not IsValidDeviceAddress(device) Then
                            ' The bad value is quoted in the message so the user can spot the
                            ' typo.
                            issues.Add({"error", "The device address """ & device & """ is not a valid IP address — check for a typo (an octet over 255, or a missing/extra part).", "IPAddress"})
                        End If
                        ' The TCP port is checked only for Modbus; the other PLC drivers in this
                        ' group have no port field here.
                        Dim tcpPort As Integer
                        ' A port that does not parse is skipped; a parsed 0 or 70000 falls outside
                        ' 1 through 65535 and is an error.
                        If drv = DriverTypes.Modbus AndAlso Integer.TryParse(getValue("TCPPortNumber"), tcpPort) AndAlso (tcpPort < 1 OrElse tcpPort > 65535) Then
                            issues.Add({"error", "The TCP port " & tcpPort.ToString() & " is out of range — a TCP port must be between 1 and 65535 (Modbus is usually 502).", "TCPPortNumber"})
                        End If
                    ElseIf drv = DriverTypes.Modbus AndAlso String.Equals(getValue("Connection"), "Serial", StringComparison.OrdinalIgnoreCase) AndAlso getValue("SerialPortName") = "" Then
                        ' Reached only when the connection is not Ethernet and is exactly "Serial"
                        ' in any case.
                        issues.Add({"error", "No serial port is set for the Modbus device.", "SerialPortName"})
                    End If

                ' MQTT and Sparkplug B share these broker checks; only the AVRO check below is
                ' limited to plain MQTT.
                Case DriverTypes.MQTT, DriverTypes.SparkplugB
                    ' IPAddress holds the broker address.
                    If device = "" Then
                        ' Unlike the PLC group, an empty broker address is only a warning, because
                        ' a local or built-in broker may need none.
                        issues.Add({"warning", "No broker address is set — enter the broker's hostname or IP (unless this connects to a local / built-in broker).", "IPAddress"})
                    ElseIf device = "111.111.111.111" Then
                        ' As in the PLC group, the placeholder is caught before the format check.
                        issues.Add({"warning", "The broker address is still the default placeholder (111.111.111.111) — set the MQTT broker's address.", "IPAddress"})
                    ElseIf Not IsValidDeviceAddress(device) Then
                        ' The same IsValidDeviceAddress helper is used for broker addresses, and
                        ' this message speaks of a hostname as well as an IP.
                        issues.Add({"error", "The broker address """ & device & """ is not a valid IP address or hostname — check for a typo (an octet over 255, or a missing/extra part).", "IPAddress"})
                    End If
                    ' User name and password are read once for the pairing rules below.
                    Dim mqttUser As String = getValue("UserName")
                    Dim mqttPass As String = getValue("Password")
                    ' Both empty is a single warning on UserName. A password without a user name
                    ' is a different warning, and a user name without a password raises nothing.
                    If mqttUser = "" AndAlso mqttPass = "" Then
                        issues.Add({"warning", "No broker username or password is set — enter them if the broker requires authentication (leave blank only for an anonymous broker).", "UserName"})
                    ElseIf mqttPass <> "" AndAlso mqttUser = "" Then
                        issues.Add({"warning", "A broker password is set but no username — set the username the broker expects.", "UserName"})
                    End If

                    ' This fires only when both publish flags are on and the payload name is
                    ' empty, so turning either flag off removes the issue.
                    If v("Publish_Selected_Tags") AndAlso v("Publish_All_Tags_As_One_Topic") AndAlso getValue("Publish_Payload_Name") = "" Then
                        issues.Add({"error", "Publishing all tags as one topic is on, but no publish topic name is set.", "Publish_Payload_Name"})
                    End If
                    ' The Custom AVRO check applies only to plain MQTT and only when publishing
                    ' selected tags; Sparkplug B never gets it.
                    If drv = DriverTypes.MQTT AndAlso v("Publish_Selected_Tags") Then
                        ' The flag was computed before this Select Case from AvroSchema and
                        ' OutputFormat. OutputFormat has spaces turned into underscores and "_x_"
                        ' collapsed, and then any occurrence of "Custom", in any case, counts. For
                        ' example, "Custom AVRO Schema" with an empty schema sets it. Kafka reuses
                        ' it below.
                        If customAvroMissing Then
                            issues.Add({"error", "Output Format is Custom AVRO Schema, but no AVRO schema is set - there is nothing to build messages from. Use Edit to define the schema, or choose a different Output Format.", "AvroSchema"})
                        End If
                    End If

                    Dim mqttPort As Integer
                    ' A port that does not parse is skipped; one that parses must be 1 through
                    ' 65535, so 0 is an error.
                    If Integer.TryParse(getValue("MQTTPort"), mqttPort) Then
                        If mqttPort < 1 OrElse mqttPort > 65535 Then
                            issues.Add({"error", "The broker port " & mqttPort.ToString() & " is out of range — a TCP port must be between 1 and 65535 (MQTT is usually 1883, or 8883 for TLS).", "MQTTPort"})
                        End If
                    End If
                    ' A .pem client certificate carries no private key, so the key file must be set.
                    If v("SSL") AndAlso v("CreateCertificate") AndAlso getValue("CertificateFilePath") <> "" AndAlso
                       getValue("CertificateFilePath").ToLowerInvariant().EndsWith(".pem") AndAlso getValue("PrivateKeyFilePath") = "" Then
                        ' The extension test runs on the lower-cased path, so ".PEM" also counts,
                        ' while a ".crt" or ".pfx" path raises nothing. SSL and CreateCertificate
                        ' must both be on.
                        issues.Add({"error", "The Client Certificate File is a .pem, but no Client Private Key File is set — a PEM certificate needs its private key. Set the private-key file.", "PrivateKeyFilePath"})
                    End If

                ' OPC UA needs a server URL, and then credentials that match the chosen
                ' authentication type.
                Case DriverTypes.OPCUA
                    Dim serverUrl As String = getValue("OPCUAServer")
                    ' An empty URL, a URL without the opc.tcp scheme and a URL without a port are
                    ' exclusive, so at most one URL issue is added.
                    If serverUrl = "" Then
                        issues.Add({"error", "No OPC UA server URL is set.", "OPCUAServer"})
                    ElseIf Not serverUrl.StartsWith("opc.tcp://", StringComparison.OrdinalIgnoreCase) Then
                        ' The scheme test ignores case; the value is quoted so the user sees what
                        ' was typed.
                        issues.Add({"warning", "The OPC UA server URL should start with ""opc.tcp://"" — got """ & serverUrl & """.", "OPCUAServer"})
                    Else
                        Dim hostAuthority As String = serverUrl.Substring("opc.tcp://".Length).Split("/"c)(0)
                        If hostAuthority <> "" AndAlso Not hostAuthority.Contains(":"c) Then
                            issues.Add({"warning", "The OPC UA server URL has no port — most servers need it spelled out, e.g. opc.tcp://" & hostAuthority & ":4840. Use Discover to find the exact endpoint URL.", "OPCUAServer"})
                        End If
                    End If
                    ' Username mode needs credentials; Certificate mode needs the client PFX.
                    If String.Equals(getValue("OPCUAAuthenticationType"), "Username", StringComparison.OrdinalIgnoreCase) Then
                        ' A missing user name is an error, but a missing password below is only a
                        ' warning, since some servers accept a blank one.
                        If getValue("OPCUAUsername") = "" Then
                            issues.Add({"error", "Authentication Type is Username, but no username is set — the server will reject the session. Enter the credentials, or switch to Anonymous if the server allows it.", "OPCUAUsername"})
                        End If
                        If getValue("OPCUAPassword") = "" Then
                            issues.Add({"warning", "Authentication Type is Username, but no password is set — most servers reject an empty password. Enter the password, or confirm the server allows a blank one.", "OPCUAPassword"})
                        End If
                    ElseIf String.Equals(getValue("OPCUAAuthenticationType"), "Certificate", StringComparison.OrdinalIgnoreCase) AndAlso
                           getValue("OPCUAPFXCertificateFilePath") = "" Then
                        ' Certificate mode is checked only for the PFX path; other authentication
                        ' type values, such as Anonymous, add nothing.
                        issues.Add({"error", "Authentication Type is Certificate, but no client PFX certificate file is set.", "OPCUAPFXCertificateFilePath"})
                    End If

                ' The AWS IoT gateway checks its endpoint and then one of two certificate forms,
                ' chosen by CreateCertificate.
                Case DriverTypes.AWSIoTGateway
                    ' AWS IoT always needs a client certificate: a certificate and key file pair, or a PFX file.
                    If getValue("IoTEndPoint") = "" Then
                        ' The endpoint check is independent of the certificate checks, so both can
                        ' be reported together.
                        issues.Add({"error", "No AWS IoT endpoint is set.", "IoTEndPoint"})
                    End If
                    ' With CreateCertificate on, the certificate and key pair is required; with it
                    ' off, only the PFX path is checked.
                    If v("CreateCertificate") Then
                        ' The certificate is checked before the key, so with both empty only the
                        ' missing certificate is reported, and the key issue appears once a
                        ' certificate is set.
                        If getValue("CertificateFilePath") = "" Then
                            issues.Add({"error", "AWS IoT requires a client certificate, but no Certificate File is set — AWS will refuse the connection. Set the device certificate (or turn off Create Certificate to use a PFX file).", "CertificateFilePath"})
                        ElseIf getValue("PrivateKeyFilePath") = "" Then
                            issues.Add({"error", "AWS IoT: a Certificate File is set but no Private Key File — the client certificate needs its private key. Set the private-key file.", "PrivateKeyFilePath"})
                        End If
                    Else
                        ' In PFX mode the certificate and key file paths are ignored.
                        If getValue("PFXCertificateFilePath") = "" Then
                            issues.Add({"error", "AWS IoT requires a client certificate, but no PFX Certificate File is set — AWS will refuse the connection. Set the PFX file (or turn on Create Certificate to use a certificate + private-key file).", "PFXCertificateFilePath"})
                        End If
                    End If

                ' SNMP checks the agent address and then either the v3 user settings or the
                ' community strings, depending on the version.
                Case DriverTypes.SNMP
                    ' Only SNMPv3 with authentication and privacy keeps values off the wire in clear text.
                    If getValue("IPAddress") = "" Then
                        ' Only emptiness is checked here; the address format is not validated for
                        ' SNMP.
                        issues.Add({"error", "No agent IP Address is set.", "IPAddress"})
                    End If
                    ' The comparison below is exact and case-sensitive, so only "v3" takes the v3
                    ' branch, and any other value, including empty, is treated as community-based.
                    Dim snmpVersion As String = getValue("SNMP_Version")
                    If snmpVersion = "v3" Then
                        ' The v3 checks are independent of each other, so one configuration can
                        ' collect several of them.
                        If getValue("SNMP_V3User") = "" Then
                            issues.Add({"error", "SNMPv3 needs a User.", "SNMP_V3User"})
                        End If
                        ' The eight-character minimum applies only when an authentication protocol
                        ' is selected; with "None" the password is not checked.
                        If getValue("SNMP_V3AuthProtocol") <> "None" AndAlso getValue("SNMP_V3AuthPassword").Length < 8 Then
                            issues.Add({"error", "The SNMPv3 Authentication Password must be at least 8 characters.", "SNMP_V3AuthPassword"})
                        End If
                        ' The privacy password is checked only when both authentication and
                        ' privacy protocols are set, since privacy is used with authentication
                        ' here.
                        If getValue("SNMP_V3AuthProtocol") <> "None" AndAlso getValue("SNMP_V3PrivProtocol") <> "None" AndAlso getValue("SNMP_V3PrivPassword").Length < 8 Then
                            issues.Add({"error", "The SNMPv3 Privacy Password must be at least 8 characters.", "SNMP_V3PrivPassword"})
                        End If
                        ' Either protocol being "None" gives the clear-text warning, on the
                        ' privacy field, in addition to any password errors.
                        If getValue("SNMP_V3AuthProtocol") = "None" OrElse getValue("SNMP_V3PrivProtocol") = "None" Then
                            issues.Add({"warning", "SNMPv3 without both authentication and privacy sends values in clear text. Use authPriv (e.g. SHA256 + AES128) where the agent supports it.", "SNMP_V3PrivProtocol"})
                        End If
                    Else
                        ' For non-v3 versions the read community is required.
                        If getValue("SNMP_ReadCommunity") = "" Then
                            issues.Add({"error", "No Read Community is set.", "SNMP_ReadCommunity"})
                        End If
                        ' This warning is added for every non-v3 configuration, whatever the
                        ' community values, and the message names the selected version.
                        issues.Add({"warning", "SNMP " & snmpVersion & " sends the community string and every value in clear text. Use SNMPv3 where the device supports it, or keep the agent on an isolated network.", "SNMP_Version"})
                        ' A read community of "public" or a write community of "private" gives one
                        ' shared warning on the read community field.
                        If getValue("SNMP_ReadCommunity") = "public" OrElse getValue("SNMP_WriteCommunity") = "private" Then
                            issues.Add({"warning", "The agent uses a default community string (public/private) that anyone on the network can guess.", "SNMP_ReadCommunity"})
                        End If
                    End If

                ' The MTConnect agent URL is checked with one If-ElseIf chain: empty, then the
                ' public demo host, then the scheme, so at most one issue is added.
                Case DriverTypes.MTConnect
                    Dim liveDataUrl As String = getValue("MTConnect_LiveDataUrl")
                    If liveDataUrl = "" Then
                        ' An empty URL is the only error here; the other two outcomes are
                        ' warnings.
                        issues.Add({"error", "No MTConnect agent URL is set.", "MTConnect_LiveDataUrl"})
                    ElseIf liveDataUrl.IndexOf("mazakcorp.com", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' the public demo agent, not the user's machine
                        issues.Add({"warning", "The MTConnect agent URL is still the Mazak public demo (" & liveDataUrl & ") — this polls Mazak's internet demo agent, not your machine. Set your agent's URL, e.g. http://<agent-host>:5000.", "MTConnect_LiveDataUrl"})
                    ElseIf Not liveDataUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
                           Not liveDataUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                        issues.Add({"warning", "The MTConnect agent URL should start with ""http://"" or ""https://"" — got """ & liveDataUrl & """.", "MTConnect_LiveDataUrl"})
                    End If

                ' BACnet checks the local UDP port, the BBMD registration and the local bind
                ' address, each on its own.
                Case DriverTypes.BACnet
                    Dim bacnetPort As String = getValue("BACnet_LocalPort")
                    ' Empty means the BACnet/IP standard default applies — only a set value is checked.
                    Dim bacnetPortNumber As Integer
                    ' Unlike the other port checks, a non-numeric value here is an error rather
                    ' than being skipped. For example, "abc" or "0" is reported, while "47808" or
                    ' an empty value passes.
                    If bacnetPort <> "" AndAlso (Not Integer.TryParse(bacnetPort, bacnetPortNumber) OrElse bacnetPortNumber < 1 OrElse bacnetPortNumber > 65535) Then
                        issues.Add({"error", "Local UDP Port must be between 1 and 65535 (47808 is the BACnet standard).", "BACnet_LocalPort"})
                    End If
                    ' Registering as a foreign device requires the BBMD address it registers with.
                    If v("BACnet_UseBBMD") AndAlso getValue("BACnet_BBMDAddress") = "" Then
                        ' The BBMD address is required only while BBMD registration is on, and
                        ' only its presence is checked.
                        issues.Add({"error", "Register with BBMD is on but no BBMD Address is set.", "BACnet_BBMDAddress"})
                    End If
                    ' Empty binds all interfaces; a value must be an IPv4 address.
                    Dim bacnetLocal As String = getValue("BACnet_LocalAddress")
                    If bacnetLocal <> "" Then
                        Dim parsedLocal As System.Net.IPAddress = Nothing
                        If Not System.Net.IPAddress.TryParse(bacnetLocal, parsedLocal) OrElse parsedLocal.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then
                            issues.Add({"error", "Local IP Address must be an IPv4 address of this computer, or empty to bind all interfaces.", "BACnet_LocalAddress"})
                        End If
                    End If

                ' The Database driver checks one provider-specific required field, then always
                ' runs the shared provider and port checks.
                Case DriverTypes.Database
                    ' The required connection field depends on the provider.
                    Dim dbProvider As String = getValue("DBProvider").Replace("_x_", "")
                    ' InfluxDB counts as version 2 only when InfluxDBVersion, with spaces removed,
                    ' is exactly "V2", so "V 2" matches and "v2" does not. Other InfluxDB versions
                    ' fall through to the generic database-name branch.
                    Dim isInfluxV2 As Boolean = dbProvider.Equals("InfluxDB", StringComparison.OrdinalIgnoreCase) AndAlso getValue("InfluxDBVersion").Replace(" ", "") = "V2"
                    Dim isFirebase As Boolean = dbProvider.Equals("Firebase", StringComparison.OrdinalIgnoreCase)
                    ' These branches are exclusive, so each provider is held to exactly one
                    ' required field.
                    If isInfluxV2 Then
                        If getValue("InfluxDBUrl") = "" Then
                            issues.Add({"error", "No InfluxDB URL is set.", "InfluxDBUrl"})
                        End If
                    ElseIf isFirebase Then
                        If getValue("Url") = "" Then
                            issues.Add({"error", "No Firebase URL is set.", "Url"})
                        End If
                    ElseIf dbProvider.Equals("MSAccess", StringComparison.OrdinalIgnoreCase) Then
                        If getValue("DatabaseName") = "" Then
                            issues.Add({"error", "No Access database file is set.", "DatabaseName"})
                        End If
                    ElseIf dbProvider.Equals("ODBC", StringComparison.OrdinalIgnoreCase) Then
                        If getValue("DatabaseName") = "" Then
                            issues.Add({"error", "No ODBC data source name (DSN) is set.", "DatabaseName"})
                        End If
                    Else
                        ' Only the generic branch also runs the user-name check; InfluxDB V2,
                        ' Firebase, Access and ODBC skip it.
                        If getValue("DatabaseName") = "" Then
                            issues.Add({"error", "No database name is set.", "DatabaseName"})
                        End If
                        ConfigValidators.AddDBUserIssue(getValue, "This driver reads/writes a database", issues)
                    End If

                    ' This runs for every provider, including the special ones above.
                    ConfigValidators.AddDBProviderIssues(getValue, "This driver", issues)

                    ' Port checks are delegated entirely to ConfigValidators, which reads the
                    ' fields it needs through getValue.
                    ConfigValidators.AddDBPortIssues(getValue, issues)

                ' Snowflake needs an account, database, schema, table, column map and credentials,
                ' and most of these issues take the enable-dependent severity below.
                Case DriverTypes.Snowflake
                    ' With the driver disabled the missing settings are only warnings.
                    Dim sfDown As String = If(v("Enable"), "error", "warning")
                    ' Either the account identifier or the host override is enough, so the issue
                    ' appears only when both are empty.
                    If getValue("Snowflake_AccountIdentifier") = "" AndAlso getValue("Snowflake_AccountHostOverride") = "" Then
                        issues.Add({sfDown, "No Snowflake account identifier is set. It is the subdomain of your Snowflake account URL - for https://abcdefg-xy12345.snowflakecomputing.com it is abcdefg-xy12345. Find the URL under Admin, Accounts, Manage URLs. Not the LOCATOR column on that page, and not a full URL.", "Snowflake_AccountIdentifier"})
                    End If
                    If getValue("Snowflake_Database") = "" Then
                        issues.Add({sfDown, "No database is set - the driver has nowhere to stream.", "Snowflake_Database"})
                    End If
                    If getValue("Snowflake_SchemaName") = "" Then
                        issues.Add({sfDown, "No schema is set. There is no default: a schema pre-filled with the wrong value would look chosen and the driver would stream at the wrong table.", "Snowflake_SchemaName"})
                    End If
                    ' A pipe name also satisfies this check, so the table is reported only when
                    ' both table and pipe are empty.
                    If getValue("Snowflake_Table") = "" AndAlso getValue("Snowflake_Pipe") = "" Then
                        issues.Add({sfDown, "No table is set. The table must already exist - the driver does not create it.", "Snowflake_Table"})
                    End If
                    Dim sfColumnMap As String = getValue("Snowflake_ColumnMap")
                    ' The column map is checked in three steps: empty, not bracketed like a JSON
                    ' array, then parsed for brace characters in column names.
                    If sfColumnMap = "" Then
                        issues.Add({sfDown, "No columns are mapped, so the driver has nothing to send and will not connect. Open the Column Mapping editor and choose a preset or load the table from Snowflake.", "Snowflake_ColumnMap"})
                    ElseIf Not (sfColumnMap.StartsWith("[") AndAlso sfColumnMap.EndsWith("]")) Then
                        issues.Add({sfDown, "The column mapping is not a JSON array. Open the Column Mapping editor to rebuild it - a driver whose mapping cannot be parsed never connects.", "Snowflake_ColumnMap"})
                    Else
                        ' If ParseColumns returns Nothing, the column-name check is skipped and no
                        ' further issue is added.
                        Dim sfColumns As JArray = SnowflakeColumnContracts.ParseColumns(sfColumnMap)
                        If sfColumns IsNot Nothing Then
                            Dim nameBraces As New List(Of String)
                            ' Elements that are not JSON objects are skipped by OfType, and a
                            ' missing fieldName reads as an empty string, which never matches.
                            For Each sfCol As JObject In sfColumns.OfType(Of JObject)()
                                Dim sfFieldName As String = If(sfCol.Value(Of String)("fieldName"), "")
                                ' Any "{" or "}" in a name collects it; for example, "line{1}" is
                                ' listed and "line_1" is not.
                                If sfFieldName.IndexOfAny({"{"c, "}"c}) >= 0 Then nameBraces.Add(sfFieldName)
                            Next
                            If nameBraces.Count > 0 Then
                                ' All offending names are joined into a single error, always at
                                ' "error" severity regardless of Enable.
                                issues.Add({"error", "Variables are not allowed in a column name: " & String.Join(", ", nameBraces) & ". A column name is the table's column, used exactly as written. To fill a column from variables, give it a plain name and set its source to Custom Format.", "Snowflake_ColumnMap"})
                            End If
                        End If
                    End If
                    ' Programmatic access token, or key-pair authentication.
                    If getValue("Snowflake_AuthType").IndexOf("Programmatic", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' Any auth type containing "Programmatic" in any case takes this branch;
                        ' every other value, including empty, is treated as key-pair
                        ' authentication.
                        If getValue("Snowflake_ProgrammaticAccessToken") = "" Then
                            issues.Add({sfDown, "Programmatic access token authentication is selected, but no token is set.", "Snowflake_ProgrammaticAccessToken"})
                        End If
                    Else
                        ' A pasted PEM key or a key file path is enough, so the key is reported
                        ' only when both are empty.
                        If getValue("Snowflake_PrivateKeyPem") = "" AndAlso getValue("Snowflake_PrivateKeyPath") = "" Then
                            issues.Add({sfDown, "Key-pair authentication is selected, but no private key is set. Paste a key, point at a key file, or use Generate Key.", "Snowflake_PrivateKeyPem"})
                        End If
                        ' The user is checked separately from the key, so both can be reported.
                        If getValue("Snowflake_User") = "" Then
                            issues.Add({sfDown, "Key-pair authentication needs the Snowflake user the public key is registered against.", "Snowflake_User"})
                        End If
                    End If

                ' Kafka checks the primary and failover bootstrap servers, the schema registry,
                ' the AVRO schema, the subject name and the SASL credentials in turn.
                Case DriverTypes.Kafka
                    If getValue("Kafka_BootstrapServers") = "" Then
                        issues.Add({"error", "No Kafka bootstrap servers are set.", "Kafka_BootstrapServers"})
                    ElseIf getValue("Kafka_BootstrapServers").Replace(" ", "").Equals("localhost:9092", StringComparison.OrdinalIgnoreCase) Then
                        issues.Add({"warning", "The bootstrap servers are still the default (localhost:9092) - set your broker's host and port, e.g. broker1.example.com:9092. Separate multiple brokers with commas.", "Kafka_BootstrapServers"})
                    End If
                    ' Every entry message returned by DescribeBadEntries becomes its own error, so
                    ' several bad brokers give several issues.
                    For Each badEntry As String In KafkaBootstrapServers.DescribeBadEntries(getValue("Kafka_BootstrapServers"))
                        issues.Add({"error", badEntry, "Kafka_BootstrapServers"})
                    Next
                    ' Failover brokers are checked only when failover is on.
                    If v("EnableFailover") Then
                        For Each failoverBadEntry As String In KafkaBootstrapServers.DescribeBadEntries(getValue("Kafka_Failover_BootstrapServers"))
                            ' The helper's message prefix is rewritten so the user can tell the
                            ' failover list's entries from the primary list's in the same issue
                            ' list.
                            issues.Add({"error", failoverBadEntry.Replace("Bootstrap Servers entry", "Failover Bootstrap Servers entry"), "Kafka_Failover_BootstrapServers"})
                        Next
                    End If

                    ' The schema registry needs its URL, and a failover URL when failover is on.
                    If v("Kafka_EnableSchemaRegistry") Then
                        ' The registry URL is required and should carry an http or https scheme,
                        ' tested ignoring case.
                        Dim registryUrl As String = getValue("Kafka_SchemaRegistryUrl")
                        If registryUrl = "" Then
                            issues.Add({"error", "Schema Registry is enabled, but no Schema Registry URL is set - schema registration and lookup have nowhere to go. Set the URL, or turn Enable Schema Registry off.", "Kafka_SchemaRegistryUrl"})
                        ElseIf Not registryUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
                               Not registryUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                            issues.Add({"warning", "The Schema Registry URL should start with http:// or https:// - got """ & registryUrl & """.", "Kafka_SchemaRegistryUrl"})
                        End If
                        ' The failover registry URL is required only when both the schema registry
                        ' and failover are on.
                        If v("EnableFailover") Then
                            Dim failoverRegistryUrl As String = getValue("Kafka_Failover_SchemaRegistryUrl")
                            If failoverRegistryUrl = "" Then
                                issues.Add({"error", "Schema Registry and failover are both enabled, but no Failover Schema Registry URL is set - the failover site could never publish AVRO, so the driver will not relocate to it. Set the URL (the same address as the primary if one registry serves both broker clusters), or turn Enable Schema Registry off.", "Kafka_Failover_SchemaRegistryUrl"})
                            ElseIf Not failoverRegistryUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
                                   Not failoverRegistryUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                                issues.Add({"warning", "The Failover Schema Registry URL should start with http:// or https:// - got """ & failoverRegistryUrl & """.", "Kafka_Failover_SchemaRegistryUrl"})
                            End If
                        End If
                    End If

                    ' Unlike MQTT, Kafka checks Custom AVRO regardless of the publish flags.
                    If customAvroMissing Then
                        issues.Add({"error", "Output Format is Custom AVRO Schema, but no AVRO schema is set - there is nothing to build messages from. Use Edit to define the schema, or choose a different Output Format.", "AvroSchema"})
                    End If

                    ' A topic pattern gives many topics, so the schema needs one subject name to register under.
                    Dim topicId As String = getValue("Publish_Topic_ID")
                    ' The brace test runs first, so PublishTopicPattern.Parse is reached only for
                    ' IDs containing "{". The issue needs the registry on, all tags published as
                    ' one topic, a pattern ID and an empty subject name.
                    If v("Kafka_EnableSchemaRegistry") AndAlso v("Publish_All_Tags_As_One_Topic") AndAlso topicId.IndexOf("{"c) >= 0 AndAlso
                       PublishTopicPattern.Parse(topicId).IsPattern AndAlso getValue("Kafka_SchemaSubjectName") = "" Then
                        issues.Add({"error", "Publish Topic Id is a topic pattern, so it gives many topics, and Enable Schema Registry is on with no Schema Subject Name - nothing will be published until a subject name is set. Name the subject the schema is registered under, or turn Enable Schema Registry off.", "Kafka_SchemaSubjectName"})
                    End If
                    ' The subject name is read again for the brace check, which is independent of
                    ' the pattern rule above.
                    Dim subjectName As String = getValue("Kafka_SchemaSubjectName")
                    ' Either brace in any position warns, but only while the schema registry is
                    ' on.
                    If v("Kafka_EnableSchemaRegistry") AndAlso subjectName.IndexOfAny({"{"c, "}"c}) >= 0 Then
                        issues.Add({"warning", "Variables are not allowed in Schema Subject Name. The schema is registered once, under exactly this name with any braces kept as typed, and every topic's messages carry its ID. Use a plain name, such as plant-value.", "Kafka_SchemaSubjectName"})
                    End If

                    ' A SASL security protocol needs the SASL credentials.
                    If getValue("Kafka_SecurityProtocol").Replace(" ", "").StartsWith("Sasl", StringComparison.OrdinalIgnoreCase) Then
                        ' The user name is checked first, and the password below is checked only
                        ' once a user name exists, so the two issues never appear together.
                        If getValue("Kafka_SaslUsername") = "" Then
                            issues.Add({"error", "A SASL security protocol is selected, but no SASL username is set — the broker will refuse the connection.", "Kafka_SaslUsername"})
                        End If
                        ' A missing password is only a warning, as the message says some brokers
                        ' may not require both.
                        If getValue("Kafka_SaslUsername") <> "" AndAlso getValue("Kafka_SaslPassword") = "" Then
                            issues.Add({"warning", "A SASL username is set but no SASL password — most brokers require both.", "Kafka_SaslPassword"})
                        End If
                    End If

                ' oBIX checks the primary and failover Lobby URLs, then the numeric read settings.
                Case DriverTypes.oBIX
                    ' The Lobby URL is where the driver connects to the station.
                    Dim lobbyUrl As String = getValue("oBIX_LobbyUrl")
                    If lobbyUrl = "" Then
                        issues.Add({"error", "No Lobby URL is set, so the driver has no station to connect to. Enter the station's oBIX Lobby URL, for example https://station/obix/.", "oBIX_LobbyUrl"})
                    ElseIf Not IsoBIXLobbyUrl(lobbyUrl) Then
                        issues.Add({"error", "The Lobby URL """ & lobbyUrl & """ is not an absolute http:// or https:// address, for example https://station/obix/.", "oBIX_LobbyUrl"})
                    End If
                    ' The failover Lobby URL is checked only when EnableFailover was on, as
                    ' captured earlier.
                    If failoverOn Then
                        Dim failoverLobbyUrl As String = getValue("Failover_oBIX_LobbyUrl")
                        If failoverLobbyUrl = "" Then
                            issues.Add({"error", "Failover is on, but no failover Lobby URL is set. Enter the backup station's oBIX Lobby URL, or turn failover off.", "Failover_oBIX_LobbyUrl"})
                        ElseIf Not IsoBIXLobbyUrl(failoverLobbyUrl) Then
                            issues.Add({"error", "The failover Lobby URL """ & failoverLobbyUrl & """ is not an absolute http:// or https:// address, for example https://backup/obix/.", "Failover_oBIX_LobbyUrl"})
                        End If
                    End If
                    ' The watch lease only applies when reading neither by Batch nor by Get.
                    Dim readMode As String = getValue("oBIX_ReadMode")
                    ' Parsing as Long lets values above Integer.MaxValue parse and be reported
                    ' rather than silently skipped. For example, "3000000000" parses, exceeds
                    ' 2147483647, and gives an error.
                    Dim watchLease As Long
                    ' The read-mode tests ignore case, so "batch" and "GET" also skip the
                    ' watch-lease check.
                    If Not String.Equals(readMode, "Batch", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not String.Equals(readMode, "Get", StringComparison.OrdinalIgnoreCase) AndAlso
                       Long.TryParse(getValue("oBIX_WatchLease"), watchLease) Then
                        If watchLease < 1 OrElse watchLease > Integer.MaxValue Then
                            issues.Add({"error", "The watch lease must be 1 or more seconds, up to " & Integer.MaxValue.ToString() & ".", "oBIX_WatchLease"})
                        End If
                    End If
                    ' The same Long parse and 1 to Integer.MaxValue range apply to max items per
                    ' request, whatever the read mode.
                    Dim maxItems As Long
                    If Long.TryParse(getValue("oBIX_MaxItemsPerRequest"), maxItems) Then
                        If maxItems < 1 OrElse maxItems > Integer.MaxValue Then
                            issues.Add({"error", "The max items per request must be 1 or more, up to " & Integer.MaxValue.ToString() & ".", "oBIX_MaxItemsPerRequest"})
                        End If
                    End If
                    Dim alarmPriority As Long
                    ' The alarm priority is checked only when alarm import is on, and 0 is
                    ' allowed, unlike the lease and item count.
                    If v("oBIX_ImportAlarms") AndAlso Long.TryParse(getValue("oBIX_AlarmDefaultPriority"), alarmPriority) Then
                        If alarmPriority < 0 OrElse alarmPriority > Integer.MaxValue Then
                            issues.Add({"error", "The default alarm priority must be 0 or more, up to " & Integer.MaxValue.ToString() & ".", "oBIX_AlarmDefaultPriority"})
                        End If
                    End If
            End Select
        Catch
        End Try

        ' An empty list means nothing was found. It is also what comes back in Simulate mode, and
        ' for a driver name that does not parse when neither tag rule fired.
        Return issues
    End Function

End Class
