' Registers default configuration properties for several driver types: failover credentials and
' certificates for MQTT-style connections, MTConnect, oBIX, OPC UA and a few PLC communication
' options. Each one is added through the class's Add helpers with a key, a display name, a
' description, an optional default or input type, and a visibility string. Each private method
' adds one group and returns nothing, so the properties build up in whatever the Add helpers fill.
' The visibility strings link the groups: after "Visible," they name the selected driver and other
' properties by key, joined with &, | and !. As a result, an entry in one group can depend on a
' key registered by another group.
Imports BrateRa
Imports ToolboxVB.OASProperties

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Adds the failover versions of the connection credentials and certificate files. Every
    ''' condition includes EnableFailover.IsChecked, so none of these entries shows while failover
    ''' is off. The client and server file entries split on Failover_CreateCertificate: the
    ''' certificate and private key paths need it checked, while the PFX paths and passwords need it
    ''' unchecked, so at most one set shows at a time. MQTT and Sparkplug B also require
    ''' SSL.IsChecked, but the IoT gateway driver does not.
    ''' </summary>
    Private Sub GetDefaultDriversMQTTFailoverConfig(Version As Integer)

        ' Unlike the certificate entries below, the user name and password conditions include oBIX
        ' and ignore SSL. They show for any of the three drivers once failover is enabled.
        AddStr("Failover_UserName", "Failover User Name", "The User Name for the MQTT connection when in failover mode.", "Visible,EnableFailover.IsChecked & (Driver.MQTT | Driver.Sparkplug_x_B | Driver.oBIX)")
        AddStr("Failover_Password", "Failover Password", "The Password for the MQTT connection when in failover mode.", ClassProperty.ePropInputType.Password, "Visible,EnableFailover.IsChecked & (Driver.MQTT | Driver.Sparkplug_x_B | Driver.oBIX)")

        ' The default of True puts the certificate and private key path entries in view first. The
        ' conditions that follow refer to this key as Failover_CreateCertificate.IsChecked, so
        ' renaming it means editing those strings as well.
        AddBool("Failover_CreateCertificate", "Failover Create Certificate", "Create certificate using Certificate File and Private Key for AWS.  Set to disabled and define PFX Certificate File when running on Linux.", True, "Visible,(Driver.MQTT & SSL.IsChecked & EnableFailover.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & EnableFailover.IsChecked) | (Driver.AWS_x_IoT_x_Gateway & EnableFailover.IsChecked)")
        AddStr("Failover_CertificateFilePath", "Failover Client Certificate File", "The file path for the client certificate when in failover mode.", ClassProperty.ePropInputType.FilePath, "Visible,(Driver.AWS_x_IoT_x_Gateway & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.MQTT & SSL.IsChecked & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked)")
        AddStr("Failover_PrivateKeyFilePath", "Failover Client Private Key File", "The file path for the client private key when in failover mode.", ClassProperty.ePropInputType.FilePath, "Visible,(Driver.AWS_x_IoT_x_Gateway & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.MQTT & SSL.IsChecked & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked)")
        ' Worked case: driver MQTT, SSL checked, failover enabled and Failover_CreateCertificate
        ' unchecked. The second clause of this condition is true, so this path and its password
        ' show, while the certificate and key path conditions above come out false and those
        ' entries hide.
        AddStr("Failover_PFXCertificateFilePath", "Failover Client PFX Certificate File", "The file path for the client pfx certificate file to load when in failover mode.", ClassProperty.ePropInputType.FilePath, "Visible,(Driver.AWS_x_IoT_x_Gateway & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.MQTT & SSL.IsChecked & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked)")
        AddStr("Failover_PFXCertificatePassword", "Failover Client PFX Certificate Password", "The password for the client pfx certificate file to load when in failover mode.", ClassProperty.ePropInputType.Password, "Visible,(Driver.MQTT & SSL.IsChecked & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.AWS_x_IoT_x_Gateway & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked)")
        ' The server certificate path uses the same condition as the client certificate and key,
        ' not the PFX entries, so it is hidden whenever the PFX route is chosen.
        AddStr("Failover_ServerCertificateFilePath", "Failover Server Certificate File", "The file path for the certificate when in failover mode.", ClassProperty.ePropInputType.FilePath, "Visible,(Driver.AWS_x_IoT_x_Gateway & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.MQTT & SSL.IsChecked & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked)")
        AddStr("Failover_ServerPFXCertificateFilePath", "Failover Server PFX Certificate File", "The file path for the server pfx certificate file to load when in failover mode.", ClassProperty.ePropInputType.FilePath, "Visible,(Driver.AWS_x_IoT_x_Gateway & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.MQTT & SSL.IsChecked & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked)")
        AddStr("Failover_ServerPFXCertificatePassword", "Failover Server PFX Certificate Password", "The password for the server pfx certificate file to load when in failover mode.", ClassProperty.ePropInputType.Password, "Visible,(Driver.MQTT & SSL.IsChecked & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked) | (Driver.AWS_x_IoT_x_Gateway & !Failover_CreateCertificate.IsChecked & EnableFailover.IsChecked)")

    End Sub

    ''' <summary>
    ''' Adds the primary MTConnect settings, and each one is visible only while the MTConnect driver
    ''' is selected.
    ''' </summary>
    Private Sub GetDefaultDriversMTConnectConfig(Version As Integer)

        AddBool("MTConnect_Enable", "Enable", "Enable MTConnect interface for automated tag creation and communications.", True, "Visible,Driver.MTConnect")

        AddBool("MTConnect_AddTagsAutomatically", "Add Tags Automatically", "Automatically add all tags from MTConnect schema.", True, "Visible,Driver.MTConnect")
        ' This AddStr call passes a default value before the condition, so a new configuration
        ' starts with this address already filled in rather than blank.
        AddStr("MTConnect_LiveDataUrl", "Live Data Url", "Url for Live Data MTConnect updates.", "http://mtconnect.mazakcorp.com:5610", "Visible,Driver.MTConnect")

        ' The key has no MTConnect prefix, and only its Driver.MTConnect condition ties it to this
        ' driver. The value is a Double in seconds, so the default 0.5 is half a second.
        AddDouble("Interval", "Interval", "Interval for MTConnect client.", 0.5, "Visible,Driver.MTConnect", "Seconds")

    End Sub

    ''' <summary>
    ''' Adds the failover Live Data URL, shown only when failover is enabled and MTConnect is the
    ''' driver. Its default matches the default of the primary URL.
    ''' </summary>
    Private Sub GetDefaultDriversMTConnectFailoverConfig(Version As Integer)

        AddStr("Failover_MTConnect_LiveDataUrl", "Failover Live Data Url", "Url for Live Data MTConnect updates when in failover mode.", "http://mtconnect.mazakcorp.com:5610", "Visible,EnableFailover.IsChecked & Driver.MTConnect")

    End Sub

    ''' <summary>
    ''' Adds the oBIX connection, read and alarm-import settings. Detail attaches longer help text
    ''' to the entry just added and is chained on the value each Add call returns. Several
    ''' conditions test enum members by name, such as oBIX_Version.V1_0 or oBIX_ReadMode.Batch, so
    ''' the enum member names and these strings must stay in step.
    ''' </summary>
    Private Sub GetDefaultDriversoBIXConfig(Version As Integer)

        ' The empty default means no server is set until the user enters a Lobby URL.
        AddStr("oBIX_LobbyUrl", "Lobby URL", "URL of the oBIX server's Lobby, for example https://host/obix/.", "", "Visible,Driver.oBIX").
            Detail("An https URL turns TLS on. Plain http works, but credentials and values travel in clear text and a warning is logged.")
        AddEnum(Of oBIXVersions)("oBIX_Version", "oBIX Version", "oBIX version the server speaks.", oBIXVersions.Auto, "Visible,Driver.oBIX").
            Detail("Auto: read the version from the Lobby." & vbCrLf & "V1_1: oBIX 1.1." & vbCrLf & "V1_0: oBIX 1.0. The driver uses XML over REST only.")
        ' Binding and Encoding are both hidden when the version is V1_0, which fits the help text
        ' saying 1.0 uses XML over REST only. With Auto or V1_1 both entries show.
        AddEnum(Of oBIXBindings)("oBIX_Binding", "Binding", "Transport used to talk to the server.", oBIXBindings.REST, "Visible,Driver.oBIX & !oBIX_Version.V1_0").
            Detail("REST: HTTP requests." & vbCrLf & "WebSocket: one WebSocket connection. Falls back to REST when the server doesn't list the binding.")
        AddEnum(Of oBIXEncodings)("oBIX_Encoding", "Encoding", "Encoding of requests and replies.", oBIXEncodings.Auto, "Visible,Driver.oBIX & !oBIX_Version.V1_0").
            Detail("Auto: JSON when the Lobby lists it, otherwise XML.")
        AddEnum(Of oBIXReadModes)("oBIX_ReadMode", "Read Mode", "How values are read from the server.", oBIXReadModes.Auto, "Visible,Driver.oBIX").
            Detail("Auto: a watch when the server supports watches, otherwise a Lobby batch, otherwise one request per point." & vbCrLf & "Watch: the server reports changes to a watch that the driver polls." & vbCrLf & "Batch: each poll reads the points in Lobby batch requests." & vbCrLf & "Get: each poll reads each point with its own request.")
        ' Shown unless the read mode is Batch or Get, so it appears for Auto and Watch. For
        ' example, with ReadMode set to Get, !oBIX_ReadMode.Get is false, so the whole condition
        ' fails and the lease is hidden. This AddInt overload takes an input type before the
        ' condition, while the one used for the next entry does not.
        AddInt("oBIX_WatchLease", "Watch Lease", "Lease of the driver's watch on the server.", 60, ClassProperty.ePropInputType.DefaultInput, "Visible,Driver.oBIX & !oBIX_ReadMode.Batch & !oBIX_ReadMode.Get", "Seconds").
            Detail("The server deletes a watch that isn't polled within its lease. The driver raises the lease above the slowest poll rate plus the timeout.")
        AddInt("oBIX_MaxItemsPerRequest", "Max Items per Request", "Most points added to a watch, or read or written in a batch, in one request.", 100, "Visible,Driver.oBIX", "")

        ' Defaults to off. Every alarm entry below includes oBIX_ImportAlarms.IsChecked, so they
        ' all stay hidden until this box is checked.
        AddBool("oBIX_ImportAlarms", "Import Alarms", "Merge the server's alarms into the OAS real-time alarms.", False, "Visible,Driver.oBIX")
        AddStr("oBIX_AlarmSubjectHref", "Alarm Subject Href", "Href of the server's alarm subject whose alarms are merged. Leave blank to use the first one found.", "", "Visible,Driver.oBIX & oBIX_ImportAlarms.IsChecked")
        AddEnum(Of AEAlarmTypes)("oBIX_AlarmType", "Alarm Type", "OAS alarm type given to merged alarms.", AEAlarmTypes.Digital, "Visible,Driver.oBIX & oBIX_ImportAlarms.IsChecked")
        ' This value decides which of the next two entries shows: Static shows Alarm Group, Child
        ' shows Alarm Group Child, and Source shows neither.
        AddEnum(Of oBIXAlarmGroupSources)("oBIX_AlarmGroupSource", "Alarm Group Source", "Where a merged alarm's group comes from.", oBIXAlarmGroupSources.Static, "Visible,Driver.oBIX & oBIX_ImportAlarms.IsChecked").
            Detail("Static: the Alarm Group name." & vbCrLf & "Source: the path of the alarm source's parent." & vbCrLf & "Child: a child of the alarm record, named in Alarm Group Child.")
        AddStr("oBIX_AlarmGroup", "Alarm Group", "Group of merged alarms. Leave blank to use the driver interface name.", "", "Visible,Driver.oBIX & oBIX_ImportAlarms.IsChecked & oBIX_AlarmGroupSource.Static")
        AddStr("oBIX_AlarmGroupChild", "Alarm Group Child", "Child of the alarm record used as the group, for example the alarm class.", "", "Visible,Driver.oBIX & oBIX_ImportAlarms.IsChecked & oBIX_AlarmGroupSource.Child")
        ' Works together with the default priority entry that follows: this one names the child to
        ' read, and that one supplies the value when the record has no such child.
        AddStr("oBIX_AlarmPriorityChild", "Alarm Priority Child", "Child of the alarm record used as the priority.", "priority", "Visible,Driver.oBIX & oBIX_ImportAlarms.IsChecked")
        AddInt("oBIX_AlarmDefaultPriority", "Default Alarm Priority", "Priority of a merged alarm whose record has no priority child.", 1, "Visible,Driver.oBIX & oBIX_ImportAlarms.IsChecked", "")
        ' Defaults to False, so unless it is changed, acknowledgements flow only from the server
        ' toward the merged alarms.
        AddBool("oBIX_AlarmAckRemote", "Acknowledge Remote Alarm", "Acknowledging a merged alarm in OAS also acknowledges it on the server.", False, "Visible,Driver.oBIX & oBIX_ImportAlarms.IsChecked").
            Detail("Off: OAS acknowledgements are local only. Acknowledgements made on the server still reach OAS.")

    End Sub

    ''' <summary>
    ''' Adds only the failover Lobby URL for oBIX. The failover user name and password for oBIX come
    ''' from the MQTT failover group, whose conditions include Driver.oBIX.
    ''' </summary>
    Private Sub GetDefaultDriversoBIXFailoverConfig(Version As Integer)

        AddStr("Failover_oBIX_LobbyUrl", "Failover Lobby URL", "URL of the failover server's Lobby, used while the primary is offline.", "", "Visible,EnableFailover.IsChecked & Driver.oBIX")

    End Sub

    ''' <summary>
    ''' Adds the OPC UA endpoint, authentication, security and timing settings. The authentication
    ''' entries depend on the OPCUAAuthenticationType value: Username shows the user name and
    ''' password, Certificate shows the PFX file and password, and Anonymous, the default, shows
    ''' neither. Timing values are Doubles in seconds, except for the notification count and the
    ''' priority.
    ''' </summary>
    Private Sub GetDefaultDriversOPCUAConfig(Version As Integer)

        ' This AddStr call gives no default value. Example attaches a sample URL to the help next
        ' to the Detail text.
        AddStr("OPCUAServer", "Server Url", "Endpoint URL of the OPC UA server to connect to.", "Visible,Driver.OPC_x_UA").
            Detail("Use the opc.tcp scheme with the server host and port.").
            Example("opc.tcp://localhost:4840")
        AddStr("OPCUAEndPoint", "Security Profile", "The OPC UA Server Security EndPoint.", ClassProperty.ePropInputType.SelectionString, "Visible,Driver.OPC_x_UA")
        AddBool("OPCUADisableEndpointValidation", "Disable Endpoint Validation", "Enable this option to bypass endpoint validation for OPC UA servers that are not handling their endpoints correctly." & vbCrLf & "Enabling this option will account for servers that have Mismatch of Endpoints returned by GetEndpoints and CreateSession", False, "Visible,Driver.OPC_x_UA")
        AddEnum(Of OPCUAAuthenticationTypes)("OPCUAAuthenticationType", "Authentication", "The authentication type to use in the OPC UA connection.", OPCUAAuthenticationTypes.Anonymous, "Visible,Driver.OPC_x_UA")
        AddStr("OPCUAUsername", "Username", "The user name for OPC UA server authentication, used when the Authentication Type is Username.", "Visible,Driver.OPC_x_UA & OPCUAAuthenticationType.Username")
        AddStr("OPCUAPassword", "Password", "The password for OPC UA server authentication, used when the Authentication Type is Username.", ClassProperty.ePropInputType.Password, "Visible,Driver.OPC_x_UA & OPCUAAuthenticationType.Username")
        AddStr("OPCUAPFXCertificateFilePath", "PFX Certificate File", "The file path for the pfx certificate file to load.", ClassProperty.ePropInputType.FilePath, "Visible,Driver.OPC_x_UA & OPCUAAuthenticationType.Certificate")
        AddStr("OPCUAPFXCertificatePassword", "PFX Certificate Password", "The password for the pfx certificate file to load.", ClassProperty.ePropInputType.Password, "Visible,Driver.OPC_x_UA & OPCUAAuthenticationType.Certificate")
        AddBool("OPCUAUseSecurity", "Best Security", "Enables the automatic selection of the best security for UA transport.", False, "Visible,Driver.OPC_x_UA")
        AddStr("OPCUADomainNameSecurityOverride", "Domain Name Override", "Domain name override when Security is enabled and security certificate is rejected to allow connection.", "Visible,Driver.OPC_x_UA")
        ' This entry is registered in the OPC UA group, but its condition also covers MQTT and
        ' Sparkplug B with SSL checked, and oBIX with any Lobby URL. Moving or removing this call
        ' therefore affects those drivers too.
        AddBool("AllowInvalidCertificate", "Allow Invalid Certificate", "Accept a server or broker certificate that fails security verification.", False, "Visible,Driver.OPC_x_UA | (Driver.MQTT & SSL.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked) | Driver.oBIX").
            Detail("When enabled, an invalid certificate is accepted instead of rejected. Applies to OPC UA, to MQTT / Sparkplug B when TLS is enabled, and to oBIX when the Lobby URL is https. For oBIX, prefer trusting a self-signed station with Server Certificate File; an accepted invalid certificate is logged as a warning. Leave off unless you trust the endpoint.")

        ' The timeout defaults range from 60 to 1200 seconds. Lifetime's 1200 is twice the 600 of
        ' Session Timeout, and Operation and Secure Channel both default to 120.
        AddDouble("OPCUAWatchdogTimeout", "Watchdog Timeout", "Watchdog Timeout for OPC UA connection", 60.0, "Visible,Driver.OPC_x_UA", "Seconds")
        AddDouble("OPCUASessionTimeout", "Session Timeout", "Session Timeout for OPC UA connection", 600.0, "Visible,Driver.OPC_x_UA", "Seconds")
        AddDouble("OPCUAOperationTimeout", "Operation Timeout", "Operation Timeout for OPC UA connection", 120.0, "Visible,Driver.OPC_x_UA", "Seconds")
        AddDouble("OPCUAPublishTimeout", "Publish Timeout", "Publish Timeout for OPC UA connection", 60.0, "Visible,Driver.OPC_x_UA", "Seconds")
        AddDouble("OPCUASecureChannelTimeout", "Secure Channel Timeout", "Secure Channel Timeout for OPC UA connection", 120.0, "Visible,Driver.OPC_x_UA", "Seconds")
        ' With the default keep-alive of 100 seconds, the three-times rule in the description
        ' allows a publishing interval of up to about 33 seconds.
        AddDouble("OPCUAMaxKeepAliveTime", "Max Keep Alive Time", "Max Keep Alive Time for OPC UA connection" & vbCrLf & "This value should be at least 3 times or more of the publishing interval.", 100.0, "Visible,Driver.OPC_x_UA", "Seconds")
        AddDouble("OPCUALifetime", "Lifetime", "Lifetime for OPC UA connection", 1200.0, "Visible,Driver.OPC_x_UA", "Seconds")
        ' The value is unsigned, so it cannot hold a negative count. 0UI is the UInt32 literal for
        ' zero.
        AddUInt32("OPCUAMaxNotificationsPerPublish", "Max Notifications Per Publish", "Max Notifications Per Publish for OPC UA connection.  0 is unlimited.", 0UI, "Visible,Driver.OPC_x_UA")
        ' As a Byte, the priority is limited to the range 0 through 255.
        AddByte("OPCUAPriority", "Priority", "Priority for OPC UA connection", 0, "Visible,Driver.OPC_x_UA")
        AddDouble("OPCUAWatchdogCycleTime", "Watchdog Cycle Time", "Watchdog Cycle Time for OPC UA connection", 30.0, "Visible,Driver.OPC_x_UA", "Seconds")
        ' Reconnect Delay and Reconnect Timeout both default to 60 seconds, the same as Watchdog
        ' Timeout.
        AddDouble("OPCUAReconnectDelay", "Reconnect Delay", "Reconnect Delay for OPC UA connection", 60.0, "Visible,Driver.OPC_x_UA", "Seconds")
        AddDouble("OPCUAReconnectTimeout", "Reconnect Timeout", "Reconnect Timeout for OPC UA connection", 60.0, "Visible,Driver.OPC_x_UA", "Seconds")

    End Sub

    ''' <summary>
    ''' Adds failover versions of the OPC UA server, endpoint, authentication and security settings,
    ''' each gated on EnableFailover.IsChecked and the OPC UA driver. The authentication entries
    ''' test Failover_OPCUAAuthenticationType rather than the primary type, so the failover server
    ''' can use a different authentication method. The timing values have no failover copies in this
    ''' group.
    ''' </summary>
    Private Sub GetDefaultDriversOPCUAFailoverConfig(Version As Integer)

        ' Like the primary server URL, this is added without a default value, so it stays empty
        ' until the user fills it in.
        AddStr("Failover_OPCUAServer", "Failover Server Url", "The OPC UA Server when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.OPC_x_UA")
        AddStr("Failover_OPCUAEndPoint", "Failover Security Profile", "The OPC UA Server Security EndPoint when in failover mode.", ClassProperty.ePropInputType.SelectionString, "Visible,EnableFailover.IsChecked & Driver.OPC_x_UA")
        AddEnum(Of OPCUAAuthenticationTypes)("Failover_OPCUAAuthenticationType", "Failover Authentication", "The authentication type to use in the OPC UA failover connection.", OPCUAAuthenticationTypes.Anonymous, "Visible,EnableFailover.IsChecked & Driver.OPC_x_UA")
        AddStr("Failover_OPCUAUsername", "Failover Username", "The user name for the failover OPC UA server, used when the primary is unavailable and the Authentication Type is Username.", "Visible,EnableFailover.IsChecked & Driver.OPC_x_UA & Failover_OPCUAAuthenticationType.Username")
        AddStr("Failover_OPCUAPassword", "Failover Password", "The password for the failover OPC UA server, used when the primary is unavailable and the Authentication Type is Username.", ClassProperty.ePropInputType.Password, "Visible,EnableFailover.IsChecked & Driver.OPC_x_UA & Failover_OPCUAAuthenticationType.Username")
        AddStr("Failover_OPCUAPFXCertificateFilePath", "Failover PFX Certificate File", "The file path for the pfx certificate file to load.", ClassProperty.ePropInputType.FilePath, "Visible,EnableFailover.IsChecked & Driver.OPC_x_UA & Failover_OPCUAAuthenticationType.Certificate")
        AddStr("Failover_OPCUAPFXCertificatePassword", "Failover PFX Certificate Password", "The password for the pfx certificate file to load.", ClassProperty.ePropInputType.Password, "Visible,EnableFailover.IsChecked & Driver.OPC_x_UA & Failover_OPCUAAuthenticationType.Certificate")
        AddBool("Failover_OPCUAUseSecurity", "Failover Best Security", "Enables the automatic selection of the best security for UA transport when in failover mode.", False, "Visible,EnableFailover.IsChecked & Driver.OPC_x_UA")

    End Sub

    ''' <summary>
    ''' This is a separate group with a single integer entry that defaults to 2. Its empty last
    ''' argument is the units text, where the timeouts pass Seconds.
    ''' </summary>
    Private Sub GetDefaultDriversOPCUADefaultNamespaceConfig(Version As Integer)

        AddInt("OPCUADefaultNamespaceIndex", "Default Namespace Index", "The Namespace Index to use if the OPC UA Server does not contain the Namespace defined in the tag.", 2, ClassProperty.ePropInputType.DefaultInput, "Visible,Driver.OPC_x_UA", "")

    End Sub

    ''' <summary>
    ''' Adds the offline-on-error option for the Logix, Classic and Siemens drivers. AB_x_Smart and
    ''' oBIX get the write options below but are not listed here.
    ''' </summary>
    Private Sub GetDefaultDriversPLCOfflineConfig(Version As Integer)

        ' Defaults to True, so a channel or device error takes every variable of those drivers
        ' offline unless the user clears it.
        AddBool("OfflineOnError", "Offline On Error", "Force the communications of all variables to offline on channel or device error.", True, "Visible,Driver.AB_x_Logix | Driver.AB_x_Classic | Driver.Siemens")

    End Sub

    ''' <summary>
    ''' Adds three write-behavior flags that share one condition across the Logix, Smart, Classic,
    ''' Siemens and oBIX drivers. All three default to False, so writes keep the full pending queue,
    ''' go together and get no follow-up read unless changed.
    ''' </summary>
    Private Sub GetDefaultDriversPLCWriteConfig(Version As Integer)

        AddBool("WriteLatestValueOnly", "Write Latest Value Only", "When enabled only the last value in the pending queue of writes will be written to the controller.  This property is useful to account for slow networks or slow responding controllers.", False, "Visible,Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.Siemens | Driver.oBIX")
        AddBool("SingleWrite", "Single Write", "When enabled each value will be written one at a time to the device.  When disabled all values will be written together to the device.", False, "Visible,Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.Siemens | Driver.oBIX")
        ' Read After Write is independent of Single Write, so with both enabled, each single write
        ' is followed by its own read.
        AddBool("ReadAfterWrite", "Read After Write", "When enabled a synchronuous read will be called after each write to the controller.", False, "Visible,Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.Siemens | Driver.oBIX")

    End Sub

End Class
