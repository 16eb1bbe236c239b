' Registers the default settings for the SNMP, Snowflake and Sparkplug B drivers. Each method adds
' one group of properties to ClassOASProperties through the AddInt, AddStr, AddBool, AddDouble,
' AddEnum and AddStrArr helpers. Each call passes a property key, a display name, a tooltip, a
' default value, and sometimes an input type and a units label. Each call also passes a condition
' string of the form "Visible,<terms>", whose terms test other properties by key and value. These
' conditions link the groups: credential fields depend on a version or authentication choice,
' failover fields on EnableFailover.IsChecked, and tag selectors on their own check box. Of these
' methods, only GetDefaultDriversSparkplugBConfig reads its Version argument.
Imports System.ComponentModel
Imports BrateRa
Imports BrilaRel

#Disable Warning IDE1006 ' Naming Styles

Partial Public Class ClassOASProperties
	''' <summary>
	''' Adds the SNMP driver properties; the Version argument is not read here. Every condition
	''' starts with Driver.SNMP, so none of these fields appear for another driver. The v1/v2c
	''' credentials and the v3 credentials are gated on SNMP_Version with opposite signs, so only
	''' one set shows at a time.
	''' </summary>
	Private Sub GetDefaultDriversSNMPConfig(Version As Integer)
		'Property, Display Name, Tip/Description, Default Value, ePropInputType, ConditionalVisibility, Unis
		'Any parameter will accept "&" for AND. (ANDs must come immediately before a Property)
		'The "!" for NOT is used immediately prior the Property
		'The "|" can be used to include OR to a property 

		AddInt("SNMP_Port", "Port", "UDP port of the SNMP agent.", 161, ClassProperty.ePropInputType.None, "Visible,Driver.SNMP", "").Detail("Agents listen on 161 unless reconfigured.")
		' The default is v2c, which shows the community fields and hides every v3 field. The
		' Detail text is one string, joined with vbCrLf so each version gets its own line.
		AddEnum(Of SNMPVersions)("SNMP_Version", "SNMP Version", "SNMP protocol version used to talk to the agent.", SNMPVersions.v2c, "Visible,Driver.SNMP").Detail("v1: oldest devices only; no 64-bit counters and one bad OID fails the whole request." & vbCrLf & _
						    "v2c: most common; community string sent in clear text." & vbCrLf & _
						    "v3: user-based authentication and optional encryption. Use v3 when the device supports it.")
		' "!SNMP_Version.v3" negates a single term. For example, v1 or v2c gives Driver.SNMP true
		' and NOT v3 true, so the field shows; v3 makes the second term false, so it hides. The
		' Password input type applies to the community strings as well.
		AddStr("SNMP_ReadCommunity", "Read Community", "Community string for reads (v1/v2c). A wrong community gets no reply at all, so it shows as a timeout.", "public", ClassProperty.ePropInputType.Password, "Visible,Driver.SNMP & !SNMP_Version.v3")
		' The default is blank because the tooltip has an empty write community fall back to the
		' read community. The field has the same condition as the read community, so the two
		' always show or hide together.
		AddStr("SNMP_WriteCommunity", "Write Community", "Community string for writes (v1/v2c). Leave blank to write with the read community. Writes with a read-only community time out.", "", ClassProperty.ePropInputType.Password, "Visible,Driver.SNMP & !SNMP_Version.v3")
		' This is the positive form of the condition used on the community fields. As a result, a
		' user name is asked for only when the version is v3.
		AddStr("SNMP_V3User", "User", "SNMPv3 user (security name) configured on the agent.", "", "Visible,Driver.SNMP & SNMP_Version.v3")
		' The default is SHA1. Choosing None in this list hides both the authentication password
		' and the whole privacy section below, because each of them carries
		' "!SNMP_V3AuthProtocol.None".
		AddEnum(Of SNMPAuthProtocols)("SNMP_V3AuthProtocol", "Authentication", "SNMPv3 authentication protocol. Must match the user's setting on the agent.", SNMPAuthProtocols.SHA1, "Visible,Driver.SNMP & SNMP_Version.v3").Detail("None: no authentication (noAuthNoPriv)." & vbCrLf & _
						    "MD5, SHA1: supported by almost every agent but considered weak." & vbCrLf & _
						    "SHA256, SHA384, SHA512: preferred where the agent supports them.")
		' The field needs all three terms. For example, v3 with SHA256 shows it, while v3 with
		' None hides it, since the agent then expects no authentication passphrase.
		AddStr("SNMP_V3AuthPassword", "Authentication Password", "SNMPv3 authentication passphrase (at least 8 characters).", "", ClassProperty.ePropInputType.Password, "Visible,Driver.SNMP & SNMP_Version.v3 & !SNMP_V3AuthProtocol.None")
		' The privacy choice is gated on authentication not being None. This follows the tooltip's
		' rule that privacy requires authentication, so a combination of encryption without
		' authentication cannot be entered here.
		AddEnum(Of SNMPPrivProtocols)("SNMP_V3PrivProtocol", "Privacy", "SNMPv3 privacy (encryption) protocol. Requires authentication. Must match the user's setting on the agent.", SNMPPrivProtocols.AES128, "Visible,Driver.SNMP & SNMP_Version.v3 & !SNMP_V3AuthProtocol.None").Detail("None: values travel in clear text (authNoPriv)." & vbCrLf & _
						    "DES: legacy, weak." & vbCrLf & _
						    "AES128, AES192, AES256: preferred.")
		' This is the longest chain in the SNMP group: four AND terms, two of them negated. For
		' example, v3, SHA1 and AES128 show it; v3, SHA1 and None hide it; v2c hides it whatever
		' the other two values are.
		AddStr("SNMP_V3PrivPassword", "Privacy Password", "SNMPv3 privacy passphrase (at least 8 characters).", "", ClassProperty.ePropInputType.Password, "Visible,Driver.SNMP & SNMP_Version.v3 & !SNMP_V3AuthProtocol.None & !SNMP_V3PrivProtocol.None")
		' The default is blank; the field shows for every v3 setup whatever the security level.
		AddStr("SNMP_V3ContextName", "Context Name", "SNMPv3 context name. Leave blank unless the agent documents one.", "", "Visible,Driver.SNMP & SNMP_Version.v3")
		' The default is 20 OIDs per GET. By the tooltip, a tooBig reply makes the driver halve
		' the batch, so this value is the starting size rather than a fixed one.
		AddInt("SNMP_MaxOidsPerRequest", "Max OIDs per Request", "Most tags read in one GET. Agents with small buffers answer large requests with tooBig; the driver halves the batch when that happens.", 20, ClassProperty.ePropInputType.None, "Visible,Driver.SNMP", "")
		' Writing "!SNMP_Version.v1" keeps one term that covers both v2c and v3. The default is 10
		' rows per GETBULK.
		AddInt("SNMP_MaxRepetitions", "Max Repetitions", "Rows fetched per GETBULK request when browsing (v2c/v3).", 10, ClassProperty.ePropInputType.None, "Visible,Driver.SNMP & !SNMP_Version.v1", "")
		' The units label "Milliseconds" is shown with the value. The default of 3000 gives each
		' request three seconds before a retry.
		AddInt("SNMP_Timeout", "Timeout", "How long to wait for each SNMP response before retrying (Number of Retries) and then marking the tags bad.", 3000, ClassProperty.ePropInputType.None, "Visible,Driver.SNMP", "Milliseconds").Detail("Embedded agents on printers, UPS and PDU cards can take over a second per request; raise this if tags flicker bad on a slow agent.")
		' This is off by default, which also hides Trap Port. The Detail text sets the matching
		' rules: the sender's address must match, and the version and credentials must agree with
		' the SNMP fields above.
		AddBool("SNMP_ReceiveTraps", "Receive Traps", "Listen for traps and informs from this agent. A trap at once updates any tag whose OID it carries, then every tag on this driver is re-polled, so alarms on those tags fire without waiting for the next poll.", False, "Visible,Driver.SNMP").Detail("Set the device's trap target to this OAS server. Traps are matched to the driver by the sender's address (IP Address or Failover IP Address). A v1/v2c driver accepts v1/v2c traps carrying its Read Community; a v3 driver accepts only v3 traps from its v3 user at its security level - set the device's trap version to match.")
		' ".IsChecked" is the suffix used to test a Boolean property in a condition. This field
		' shows only once Receive Traps is ticked, and defaults to 162.
		AddInt("SNMP_TrapPort", "Trap Port", "UDP port traps are received on. Drivers that share a port share one listener.", 162, ClassProperty.ePropInputType.None, "Visible,Driver.SNMP & SNMP_ReceiveTraps.IsChecked", "").Detail("162 is the standard trap port. On Linux, ports below 1024 need the engine to run with elevated rights. The Windows SNMP Trap service, if running, also uses 162 - stop it or pick another port.")

	End Sub
	''' <summary>
	''' Adds the primary Snowflake driver properties; the Version argument is not read. Most fields
	''' depend only on Driver.Snowflake. The credential fields split on Snowflake_AuthType, and the
	''' validation-output fields are gated on Snowflake_EnableValidation plus their own check box.
	''' </summary>
	Private Sub GetDefaultDriversSnowflakeConfig(Version As Integer)
		' The default is REST_x_API. The condition names this property's own value Hide, and every
		' failover field in GetDefaultDriversSnowflakeFailoverConfig repeats that term.
		AddEnum(Of SnowflakeTransportTypes)("Snowflake_TransportType", "Transport", "How the driver communicates with Snowflake.", SnowflakeTransportTypes.REST_x_API, "Visible,Snowflake_TransportType.Hide")

		' The default is blank and there is no input-type argument. Everything after the tip
		' text's first line is a worked example and a list of values not to use, kept in the
		' tooltip itself.
		AddStr("Snowflake_AccountIdentifier", "Account Identifier", "Take it from your Snowflake account URL - it is the whole subdomain, everything before  .snowflakecomputing.com" & vbCrLf & _
							  "  https://abcdefg-xy12345.snowflakecomputing.com   ->   abcdefg-xy12345" & vbCrLf & _
							  "To see that URL:  Snowsight -> Admin -> Accounts -> the  ...  menu on your account -> Manage URLs.  It is also the address bar whenever you are signed in to the account itself." & vbCrLf & _
							  "Include the hyphen, and copy both halves.  Case does not matter." & vbCrLf & _
							  "Do NOT use the LOCATOR column on the Accounts page - it is a different, legacy value and authentication will fail with it." & vbCrLf & _
							  "Do NOT paste a full URL, and not an app.snowflake.com link.", "", "Visible,Driver.Snowflake")
		' This is optional, with a blank default; when filled, it replaces the host otherwise
		' built from Account Identifier. The tooltip asks for a bare host name, the same form as
		' Ingest Host Override.
		AddStr("Snowflake_AccountHostOverride", "Account Host Override", "Optional.  Replaces the hostname the driver would otherwise build from the Account Identifier." & vbCrLf & _
							  "Enter a host name only, with no scheme or path." & vbCrLf & _
							  "Use for PrivateLink, government regions, or a legacy account locator that needs region and cloud segments." & vbCrLf & _
							  "Example: myaccount.privatelink.snowflakecomputing.com", "", "Visible,Driver.Snowflake")
		' The condition refers to Snowflake_AuthType by its key string, although that property is
		' added on the next call. With the default Key_x_Pair_x_JWT the field shows; with
		' Programmatic_x_Access_x_Token it hides.
		AddStr("Snowflake_User", "User", "The Snowflake service user that will stream data." & vbCrLf & _
							  "Key Pair JWT:  required.  The public half of the key pair must also be registered against this same user in Snowflake, with  ALTER USER <user> SET RSA_PUBLIC_KEY='<public key>';  run in a Snowsight worksheet by an account admin.  Authentication fails until that is done." & vbCrLf & _
							  "Programmatic Access Token:  not used.  The token identifies the user by itself, so this field is hidden.", "", "Visible,Driver.Snowflake & Snowflake_AuthType.Key_x_Pair_x_JWT")
		' The default Key_x_Pair_x_JWT selects the key-pair fields below and hides the access
		' token field. Switching the type swaps which of the two credential sets is on screen.
		AddEnum(Of SnowflakeAuthTypes)("Snowflake_AuthType", "Authentication Type", "Key Pair JWT: Sign a token with an RSA private key registered to the Snowflake user.  The credential does not expire, which is why it is the default for a driver that runs unattended." & vbCrLf & _
							  "Programmatic Access Token: Use a token generated in Snowsight.  Simpler to set up, but the token has an expiry date and streaming stops when it is reached.", SnowflakeAuthTypes.Key_x_Pair_x_JWT, "Visible,Driver.Snowflake")
		' This field and Private Key Path share one condition, so both show together. By the
		' tooltips, a non-blank PEM takes precedence and the path is read only when the PEM is
		' blank.
		AddStr("Snowflake_PrivateKeyPem", "Private Key PEM", "The RSA private key in PEM format used to sign the authentication token.  Paste the full contents including the BEGIN and END lines." & vbCrLf & _
							  "Leave blank to load the key from Private Key Path instead.", "", "Visible,Driver.Snowflake & Snowflake_AuthType.Key_x_Pair_x_JWT")
		' The FilePath input type applies to this key file location. The failover path field uses
		' the same input type.
		AddStr("Snowflake_PrivateKeyPath", "Private Key Path", "Path to a file containing the RSA private key in PEM format.  Used when Private Key PEM is left blank.", "", ClassProperty.ePropInputType.FilePath, "Visible,Driver.Snowflake & Snowflake_AuthType.Key_x_Pair_x_JWT")
		AddStr("Snowflake_PrivateKeyPassphrase", "Private Key Passphrase", "The passphrase protecting the private key.  Leave blank if the key is not encrypted.", "", "Visible,Driver.Snowflake & Snowflake_AuthType.Key_x_Pair_x_JWT")
		' This is the only primary credential gated on Programmatic_x_Access_x_Token, so it never
		' shows alongside the key-pair fields.
		AddStr("Snowflake_ProgrammaticAccessToken", "Programmatic Access Token", "The token generated for this user in Snowsight." & vbCrLf & _
							  "Note that programmatic access tokens expire.  When the token expires the driver will stop streaming and report an authentication failure, so record the expiry date and replace the token before it is reached.", "", "Visible,Driver.Snowflake & Snowflake_AuthType.Programmatic_x_Access_x_Token")
		' The default is blank, which keeps host discovery on. A non-blank value turns discovery
		' off: by the tooltip, the driver then reports a failure instead of looking up another
		' host.
		AddStr("Snowflake_IngestHostOverride", "Ingest Host Override", "Leave blank unless a network restriction requires otherwise." & vbCrLf & _
							  "Snowflake assigns each account a separate host for streaming, unrelated to the account name, and the driver asks Snowflake for it automatically every time it connects.  Setting this replaces that answer with a fixed host name." & vbCrLf & _
							  "Only needed where the discovered host cannot be reached, such as a private network connection to Snowflake." & vbCrLf & _
							  "When set, the driver uses this host exactly as entered and does not ask Snowflake for one.  If it stops working the driver reports the failure rather than quietly finding another host, so the value has to be corrected here." & vbCrLf & _
							  "Enter a host name only, with no scheme or path.", "", "Visible,Driver.Snowflake")
		AddStr("Snowflake_Database", "Database", "The Snowflake database containing the target table.", "", "Visible,Driver.Snowflake")
		' The default is left blank instead of being set to PUBLIC; the tooltip's second line
		' gives the reason.
		AddStr("Snowflake_SchemaName", "Schema", "The schema within the database containing the target table." & vbCrLf & _
							  "Deliberately blank rather than defaulting to PUBLIC:  a pre-filled schema that is wrong for this account looks chosen, and the driver would stream at the wrong table until someone noticed.", "", "Visible,Driver.Snowflake")
		AddStr("Snowflake_Table", "Table", "The table that tag values will be streamed into.", "", "Visible,Driver.Snowflake")
		' A blank value selects the pipe Snowflake names <TABLE>-STREAMING. For example, a Table
		' of READINGS would use READINGS-STREAMING.
		AddStr("Snowflake_Pipe", "Pipe", "The pipe to stream through." & vbCrLf & _
							  "Leave blank to use the default pipe Snowflake creates automatically for every table, named <TABLE>-STREAMING." & vbCrLf & _
							  "Set a name only when using a custom pipe that performs in-flight transformation or pre-clustering.", "", "Visible,Driver.Snowflake")
		' A blank value has the name built from the node and driver interface names. The tooltip's
		' last line is why an entered name has to be unique per pipe.
		AddStr("Snowflake_ChannelName", "Channel Name", "The streaming channel name for this driver interface." & vbCrLf & _
							  "Leave blank to generate one automatically from the node and driver interface names." & vbCrLf & _
							  "Two engines using the same channel name against the same pipe will disconnect each other.", "", "Visible,Driver.Snowflake")
		' This is off by default, so the table must already exist. The tooltip explains that a
		' failed create stops the driver, that existing tables are never changed, and that the
		' column check at start is advisory.
		AddBool("Snowflake_CreateTableIfMissing", "Create Table If Missing", "When enabled, the target table is checked before streaming begins and created from the Column Mapping if it is not there." & vbCrLf & _
							  "The check and the create both use the Snowflake database API, which requires more privileges than streaming alone - see Snowflake documentation for granting table creation privileges." & vbCrLf & _
							  "If the table cannot be created the driver stops and reports the error, and no data is sent.  Fix the privilege, create the table by hand, or turn this option off." & vbCrLf & _
							  "OAS never alters or drops an existing table.  A table whose columns do not match the Column Mapping is left alone." & vbCrLf & _
							  "When disabled the table must already exist and OAS creates nothing." & vbCrLf & _
							  "The table's columns are still read once at start either way, to warn when the Column Mapping names a column the table does not have.  That check is advisory: a credential that cannot read table metadata still streams.", False, "Visible,Driver.Snowflake")
		' This is off by default, so rows still in flight from a previous session do not stop a
		' channel from opening or dropping.
		AddBool("Snowflake_FailOnUncommittedRows", "Fail On Uncommitted Rows", "When opening or dropping a channel, fail if rows from a previous session are still in flight rather than proceeding.", False, "Visible,Driver.Snowflake")

		' The default is blank. The mapping is stored as a JSON string in an ordinary string
		' property, and the column check under Create Table If Missing is made against it.
		AddStr("Snowflake_ColumnMap", "Column Mapping", "JSON mapping that defines which tag property populates each table column." & vbCrLf & _
							  "Sources include tag value, timestamp, name, path, quality, data type, ISA-95 equipment level, a named custom tag property, a literal, or the full record as a JSON payload.", "", "Visible,Driver.Snowflake")

		' The default evaluates to 3 * 1024 * 1024 = 3,145,728 bytes of uncompressed data per
		' append request. By the tooltip, this stays below Snowflake's own hard limit.
		AddInt("Snowflake_MaxRequestBytes", "Max Request Bytes", "The maximum uncompressed size of a single append request.  Snowflake enforces a hard limit above this value, so leaving headroom is deliberate.", 3 * 1024 * 1024, ClassProperty.ePropInputType.None, "Visible,Driver.Snowflake", "Bytes")
		' This is the third trigger for sending a batch, after the row count and the byte limit
		' from Max Request Bytes. With the default of 1000 ms, rows wait at most about one second.
		AddInt("Snowflake_MaxLatencyMs", "Max Latency", "How long to accumulate rows before sending, when neither the row count nor the byte limit has been reached." & vbCrLf & _
							  "Lower values reduce latency.  Higher values produce larger, better compressed batches that are cheaper to query in Snowflake.", 1000, ClassProperty.ePropInputType.None, "Visible,Driver.Snowflake", "ms")
		' The default is Gzip. The options run from None to Zstd, trading CPU time for a smaller
		' payload, as the tip text lists.
		AddEnum(Of SnowflakeCompressionTypes)("Snowflake_Compression", "Compression", "Compression applied to the data sent to Snowflake." & vbCrLf & _
							  "Tag data repeats the same field names on every row, so it compresses very well and the bandwidth saved far outweighs the processor time spent compressing it." & vbCrLf & _
							  "None: No compression.  Largest data overhead.  Best for debugging, because the data can be read as it is sent." & vbCrLf & _
							  "Gzip: Good compression, much reduced data overhead.  A safe choice on any platform." & vbCrLf & _
							  "Zstd: Best compression, smallest data overhead.  About half the size of Gzip for the same amount of processor time.", SnowflakeCompressionTypes.Gzip, "Visible,Driver.Snowflake")
		' The default is 30000 ms, or 30 seconds per request, before a request counts as failed
		' and may be retried under Max Retries.
		AddInt("Snowflake_RequestTimeoutMs", "Request Timeout", "How long to wait for a response before treating a request as failed.", 30000, ClassProperty.ePropInputType.None, "Visible,Driver.Snowflake", "ms")
		' By the tooltip, this counts retries only for failures that may clear on their own. With
		' the default of 3, a request can be sent up to four times in all.
		AddInt("Snowflake_MaxRetries", "Max Retries", "How many times to retry a request that failed for a reason that may resolve on its own, such as a rate limit or a temporary server error.", 3, ClassProperty.ePropInputType.None, "Visible,Driver.Snowflake", "")
		' The default of 500 ms is the delay before the first retry only. The tooltip says later
		' delays grow from this start.
		AddInt("Snowflake_RetryBackoffMs", "Retry Backoff", "The initial delay before the first retry.  The delay increases with each subsequent attempt.", 500, ClassProperty.ePropInputType.None, "Visible,Driver.Snowflake", "ms")

		' This is off by default, which hides Validation Interval, On Row Errors and all five
		' output pairs below. OEMSettings.OEM_Engine_Service is joined into the text when this
		' method runs, so the product name comes from there.
		AddBool("Snowflake_EnableValidation", "Enable Validation", "Poll Snowflake for the status of this channel." & vbCrLf & _
							  vbCrLf & _
							  "Off by default.  It is the only setting on this driver that sends a repeating request to Snowflake for as long as the driver is enabled.  Nothing else the driver does repeats a request you did not ask for." & vbCrLf & _
							  vbCrLf & _
							  "Turn it on when you need to know that rows are actually landing.  Snowflake accepts rows immediately and validates them against the table afterwards, so a value that does not fit its column is rejected on the Snowflake side with no indication in " & OEMSettings.OEM_Engine_Service & ".  Polling is the only way to see that." & vbCrLf & _
							  vbCrLf & _
							  "This does not detect a column NAME that is in the mapping but not in the table.  Snowflake discards a value with no matching column and reports no error, so the row lands with that column empty.  Check the column names against the table." & vbCrLf & _
							  vbCrLf & _
							  "IMPORTANT:  Enabling this may incur additional charges on your Snowflake account.  How Snowflake meters and prices its services is set by Snowflake and can change." & vbCrLf & _
							  "Review your Snowflake agreement and confirm the cost with Snowflake before enabling this - particularly at a short interval, or across many drivers.", False, "Visible,Driver.Snowflake")
		' AddDouble is used here with units in seconds. The counts in the tip follow from 86,400
		' seconds per day: 86,400 / 300 = 288 and 86,400 / 30 = 2,880. A 300-second interval takes
		' up to 5 minutes to notice a rejection, against 30 seconds at the short interval, which
		' is the tooltip's nine minutes.
		AddDouble("Snowflake_ValidationInterval", "Validation Interval", "How often to poll Snowflake for channel status." & vbCrLf & _
							  "This directly sets how many requests the driver sends.  Every driver instance polls on its own interval." & vbCrLf & _
							  vbCrLf & _
							  "300 seconds is roughly 288 requests per day per driver." & vbCrLf & _
							  "30 seconds is roughly 2,880 requests per day per driver - ten times as many requests, for detection that is nine minutes faster." & vbCrLf & _
							  vbCrLf & _
							  "Shorten it when rejected rows must be caught quickly.  Lengthen it to send fewer requests." & vbCrLf & _
							  vbCrLf & _
							  "IMPORTANT:  This directly multiplies how often the driver contacts Snowflake, which may affect what you are charged.  See Enable Validation.", 300.0, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked", "Seconds")
		' The default is Raise_x_System_x_Error, the middle of the three actions. The field is
		' hidden while validation is off, because no row errors are reported then.
		AddEnum(Of SnowflakeValidationErrorActions)("Snowflake_ValidationErrorAction", "On Row Errors", "What to do when Snowflake reports that rows were rejected." & vbCrLf & _
							  "Log Only: Record the error in the transaction log." & vbCrLf & _
							  "Raise System Error: Report a system error carrying the message from Snowflake." & vbCrLf & _
							  "Raise And Set Comm Bad: Also set the driver interface to a communication failure state, which triggers store and forward when enabled.", SnowflakeValidationErrorActions.Raise_x_System_x_Error, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked")

		' Each validation output is a pair: a Boolean whose label ends in "-->", then a tag
		' selector with an empty display name. The selector's condition adds the Boolean's
		' IsChecked term, so it shows only when both the Boolean and validation are on.
		AddBool("Snowflake_Validation_RowsInserted", "Rows Inserted -->", "Write the number of rows Snowflake has committed for this channel to a Tag.", False, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked")
		' The SelectTagInternal input type is used for all five tag selectors in this group. The
		' empty display name is shared by all five as well.
		AddStr("Snowflake_Validation_RowsInsertedTag", "", "The Tag to set with the number of rows inserted.", ClassProperty.ePropInputType.SelectTagInternal, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked & Snowflake_Validation_RowsInserted.IsChecked")

		' This pair follows the same pattern. Its Boolean reports the count of rejected rows,
		' which the tooltip suggests alarming on.
		AddBool("Snowflake_Validation_RowsErrorCount", "Row Error Count -->", "Write the number of rows Snowflake has rejected for this channel to a Tag.  Alarm on this Tag to be notified of a schema mismatch.", False, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked")
		AddStr("Snowflake_Validation_RowsErrorCountTag", "", "The Tag to set with the row error count.", ClassProperty.ePropInputType.SelectTagInternal, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked & Snowflake_Validation_RowsErrorCount.IsChecked")

		' This pair follows the same pattern. Its tag receives the latest error text from
		' Snowflake.
		AddBool("Snowflake_Validation_LastErrorMessage", "Last Error Message -->", "Write the most recent error message reported by Snowflake to a Tag.", False, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked")
		AddStr("Snowflake_Validation_LastErrorMessageTag", "", "The Tag to set with the last error message.", ClassProperty.ePropInputType.SelectTagInternal, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked & Snowflake_Validation_LastErrorMessage.IsChecked")

		' This pair follows the same pattern. Its value is an average processing time in
		' milliseconds.
		AddBool("Snowflake_Validation_LatencyMs", "Processing Latency -->", "Write the average time Snowflake takes to process rows for this channel to a Tag.", False, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked")
		AddStr("Snowflake_Validation_LatencyMsTag", "", "The Tag to set with the average processing latency in milliseconds.", ClassProperty.ePropInputType.SelectTagInternal, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked & Snowflake_Validation_LatencyMs.IsChecked")

		' This is the last pair. Its tag receives the offset token Snowflake has committed for the
		' channel.
		AddBool("Snowflake_Validation_LastCommittedOffset", "Last Committed Offset -->", "Write the last offset token Snowflake has committed for this channel to a Tag.", False, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked")
		AddStr("Snowflake_Validation_LastCommittedOffsetTag", "", "The Tag to set with the last committed offset token.", ClassProperty.ePropInputType.SelectTagInternal, "Visible,Driver.Snowflake & Snowflake_EnableValidation.IsChecked & Snowflake_Validation_LastCommittedOffset.IsChecked")

	End Sub

	''' <summary>
	''' Adds the failover counterparts of the Snowflake connection fields; the Version argument is
	''' not read. Every condition joins the transport term, EnableFailover.IsChecked and
	''' Driver.Snowflake with AND, so nothing here shows until failover is enabled. Tuning,
	''' validation and column-mapping settings have no failover copy.
	''' </summary>
	Private Sub GetDefaultDriversSnowflakeFailoverConfig(Version As Integer)
		AddStr("Snowflake_Failover_AccountIdentifier", "Failover Account Identifier", "The Snowflake account identifier to use when in failover mode, in the form organisation-account.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake")
		AddStr("Snowflake_Failover_AccountHostOverride", "Failover Account Host Override", "Optional.  Replaces the hostname built from the Failover Account Identifier.  Host name only, no scheme.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake")
		' There is no failover authentication type. The failover credential fields test the
		' primary Snowflake_AuthType, so both sides always use the same method.
		AddStr("Snowflake_Failover_User", "Failover User", "The Snowflake service user to use when in failover mode." & vbCrLf & _
							  "As with the primary user, the public half of the failover key pair must be registered against this user in Snowflake.  Not used with a programmatic access token, which identifies its own user.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake & Snowflake_AuthType.Key_x_Pair_x_JWT")
		' This field shares its condition with the path and passphrase below, mirroring the
		' primary key-pair fields.
		AddStr("Snowflake_Failover_PrivateKeyPem", "Failover Private Key PEM", "The RSA private key in PEM format to use when in failover mode.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake & Snowflake_AuthType.Key_x_Pair_x_JWT")
		AddStr("Snowflake_Failover_PrivateKeyPath", "Failover Private Key Path", "Path to the RSA private key file to use when in failover mode.", "", ClassProperty.ePropInputType.FilePath, "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake & Snowflake_AuthType.Key_x_Pair_x_JWT")
		AddStr("Snowflake_Failover_PrivateKeyPassphrase", "Failover Private Key Passphrase", "The passphrase protecting the failover private key.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake & Snowflake_AuthType.Key_x_Pair_x_JWT")
		' This is gated on Programmatic_x_Access_x_Token, so on the failover side it is also the
		' only credential shown for token authentication.
		AddStr("Snowflake_Failover_ProgrammaticAccessToken", "Failover Programmatic Access Token", "The programmatic access token to use when in failover mode.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake & Snowflake_AuthType.Programmatic_x_Access_x_Token")
		AddStr("Snowflake_Failover_Database", "Failover Database", "The Snowflake database to use when in failover mode.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake")
		AddStr("Snowflake_Failover_SchemaName", "Failover Schema", "The schema to use when in failover mode.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake")
		AddStr("Snowflake_Failover_Table", "Failover Table", "The table to stream into when in failover mode.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake")
		' A blank value picks the default pipe of the failover table, not the primary one. This
		' matches the <TABLE>-STREAMING rule on Snowflake_Pipe.
		AddStr("Snowflake_Failover_Pipe", "Failover Pipe", "The pipe to stream through when in failover mode.  Leave blank to use the default pipe for the failover table.", "", "Visible,Snowflake_TransportType.Hide & EnableFailover.IsChecked & Driver.Snowflake")
	End Sub

	''' <summary>
	''' Adds the Sparkplug B broker address; the Version argument is not read. The key is plain
	''' "Host", and the default is localhost. Detail and Example are chained on the returned
	''' property.
	''' </summary>
	Private Sub GetDefaultDriversSparkplugBHostConfig(Version As Integer)
		AddStr("Host", "Host", "Address of the MQTT broker this Sparkplug B edge node connects to.", "localhost", "Visible,Driver.Sparkplug_x_B").Detail("Enter a host name or IP address reachable from this engine.").Example("broker.example.com")
	End Sub

	''' <summary>
	''' The failover broker address, also defaulting to localhost, shows only when EnableFailover is
	''' checked and the driver is Sparkplug_x_B.
	''' </summary>
	Private Sub GetDefaultDriversSparkplugBFailoverHostConfig(Version As Integer)
		AddStr("Failover_Host", "Failover Host", "Host Address when in failover mode.", "localhost", "Visible,EnableFailover.IsChecked & Driver.Sparkplug_x_B")
	End Sub

	''' <summary>
	''' Adds the filters that choose which local tags an edge node publishes; the Version argument
	''' is not read. All three conditions end with SpBMode.Edge_x_Node, so these fields are hidden
	''' in Host App and Client App mode.
	''' </summary>
	Private Sub GetDefaultDriversSparkplugBPublishFiltersConfig(Version As Integer)
		' The default Group ID is "Group". A tag is published when its Host Group ID matches this
		' value.
		AddStr("Publish_SpB_Group_ID_Filter", "Group ID", "Publish tags with matching Host Group ID.", "Group", "Visible,Driver.Sparkplug_x_B & SpBMode.Edge_x_Node")
		' The default is "Node". Together with Group ID, it selects the tags to publish.
		AddStr("Publish_SpB_Edge_Node_ID_Filter", "Edge Node ID", "Publish tags with matching Host Edge Node ID.", "Node", "Visible,Driver.Sparkplug_x_B & SpBMode.Edge_x_Node")
		AddStr("Publish_SpB_Device_ID_Filter", "Device ID Filter", "Publish only tags with matching Host Device ID." & vbCrLf & "Leave blank to publish all tags with Host Group ID and Host Edge Node ID specified.", "Visible,Driver.Sparkplug_x_B & SpBMode.Edge_x_Node")

	End Sub

	''' <summary>
	''' Adds the core Sparkplug B settings. It is the only method here that reads Version, and it
	''' uses it to pick the editor type for the four filter lists. The SpBMode value decides which
	''' of the other fields appear: Host App and Client App get the subscription and auto-add
	''' settings, while Edge Node gets the SCADA host mode.
	''' </summary>
	Private Sub GetDefaultDriversSparkplugBConfig(Version As Integer)
		' The default is Host_x_App. With that value, Subscribe, Reorder Timeout and the auto-add
		' settings show, and the Edge Node fields here and in the publish filters stay hidden.
		AddEnum(Of SpBModes)("SpBMode", "Mode", "The operations mode for Sparkplug B." & vbCrLf & _
							 "Host App: Publishes STATE for Edge Nodes designated to the Host ID.  Enables ability to send and recieve data from Edge Nodes connected to host." & vbCrLf & _
							 "Client App: Enables ability to send and recieve data from Edge Nodes connected to host.  Does not publish STATE, will rely on external Host App to control Edge Nodes." & vbCrLf & _
							 "Edge Node: Publishes values of defined tags matching defined Group, Edge Node, and optional Device filter.  Can also recieve NCMD and DCMD commands to update tags with matching Metric name", SpBModes.Host_x_App, "Visible,Driver.Sparkplug_x_B")
		' This is visible only in Edge Node mode. The default Self_x_Hosted selects the mode in
		' which this engine publishes STATE itself, as the tip text describes.
		AddEnum(Of SpBSCADAHostModes)("SpBSCADAHostMode", "Host Mode", "The SCADA Host mode to be used for OAS EoN publishing." & vbCrLf & _
									  "If Self Hosted the STATE is published related to OAS Runtime mode as ONLINE or OFFLINE for SpB V2.2 and online as true or false for V3.0 with the specified SCADA Host ID." & vbCrLf & _
									  "If Remote Hosted the STATE from the Remote SCADA Host is monitored using the SCADA Host ID for " & OEMSettings.OEM_Short_Product_Name & " EoN publishing.", SpBSCADAHostModes.Self_x_Hosted, "Visible,Driver.Sparkplug_x_B & SpBMode.Edge_x_Node")
		' The default is built at runtime from OEMSettings.OEM_Short_Product_Name, with spaces
		' changed to underscores and "_Host" appended. For example, a name "A B" gives "A_B_Host".
		AddStr("SpBSCADAHostID", "Host ID", "The SCADA Host ID.", OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Host", "Visible,Driver.Sparkplug_x_B")
		' The parentheses group the OR, so the condition reads Sparkplug_x_B AND (Host_x_App OR
		' Client_x_App). For example, Edge_x_Node makes the group false and hides the field.
		AddStr("SpBSubscribe", "Subscribe ", "The subscription pattern to use when subscribing for topics from the broker." & vbCrLf & "Use spBv1.0/# (Default) to subscribe to everthing." & vbCrLf & "Use spBv1.0/GroupName/# to subscribe to a specific group.", "spBv1.0/#", "Visible,Driver.Sparkplug_x_B & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
		' The default is V3_0. By the tooltip, this choice also sets the MQTT protocol version.
		AddEnum(Of SpBVersions)("SpBVersion", "Sparkplug B Version", "The version of Sparkplug B to use." & vbCrLf & "If set to Version 2.2 MQTT version 3.11 will be used." & vbCrLf & "If set to Version 3.0 MQTT version 5.0 will be used.", SpBVersions.V3_0, "Visible,Driver.Sparkplug_x_B")
		' The default is 5000 ms. By the tooltip, zero or a negative value turns off sequence
		' checking rather than waiting forever.
		AddInt("SpBReorderTimeout", "Reorder Timeout", "The time delay to wait when an Edge of Node sequence number is out of order before requesting a rebirth on the node." & vbCrLf & "A value of 0 or less will ignore sequence number validation and except all messages received." & vbCrLf & "Data will be lost if Reorder Timeout is set to 0 or less and network packets are dropped.", 5000, ClassProperty.ePropInputType.None, "Visible,Driver.Sparkplug_x_B & (SpBMode.Host_x_App | SpBMode.Client_x_App)", "ms")
		' The default is True, so in Host App or Client App mode the four filter lists below show
		' at once. Clearing it hides all four, since each of their conditions includes
		' AddTagsAutomatically.IsChecked.
		AddBool("AddTagsAutomatically", "Add Client Tags Automatically", "Automatically add tags from data metrics received from Sparkplug B Edge Nodes." & vbCrLf & "Limit what Groups, Edge Nodes, and Devices are added with the Filter to Add lists", True, "Visible,Driver.Sparkplug_x_B & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
		' Both branches add the same four keys with the same labels and conditions; only the input
		' type differs. For example, Version 4 or above gives SelectGroups, and Version 3 gives
		' StringArray.
		If Version >= 4 Then
			AddStrArr("SpBFilterGroups", "Filter Groups to Add - leave blank for all", "Specify a list of Sparkplug B Groups to include to automatically add to the tag configuration.  Leave blank to include all SpB Groups from the broker.", ClassProperty.ePropInputType.SelectGroups, "Visible,Driver.Sparkplug_x_B & AddTagsAutomatically.IsChecked & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
			AddStrArr("SpBFilterEdgeNodes", "Filter Edge Nodes to Add - leave blank for all", "Specify a list of Sparkplug B Edge Nodes to include to automatically add to the tag configuration.  Leave blank to include all SpB Edge Nodes from the broker.", ClassProperty.ePropInputType.SelectGroups, "Visible,Driver.Sparkplug_x_B & AddTagsAutomatically.IsChecked & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
			AddStrArr("SpBFilterDevices", "Filter Devices to Add - leave blank for all", "Specify a list of Sparkplug B Devices to include to automatically add to the tag configuration.  Leave blank to include all SpB Devices from the broker.", ClassProperty.ePropInputType.SelectGroups, "Visible,Driver.Sparkplug_x_B & AddTagsAutomatically.IsChecked & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
			AddStrArr("SpBExcludeMetrics", "Metrics to Exclude - leave blank to include all", "Specify a list of Sparkplug B Metrics to exclude from automatically adding to the tag configuration.  Leave blank to include all SpB Metrics from the broker.", ClassProperty.ePropInputType.SelectGroups, "Visible,Driver.Sparkplug_x_B & AddTagsAutomatically.IsChecked & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
		Else
			AddStrArr("SpBFilterGroups", "Filter Groups to Add - leave blank for all", "Specify a list of Sparkplug B Groups to include to automatically add to the tag configuration.  Leave blank to include all SpB Groups from the broker.", ClassProperty.ePropInputType.StringArray, "Visible,Driver.Sparkplug_x_B & AddTagsAutomatically.IsChecked & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
			AddStrArr("SpBFilterEdgeNodes", "Filter Edge Nodes to Add - leave blank for all", "Specify a list of Sparkplug B Edge Nodes to include to automatically add to the tag configuration.  Leave blank to include all SpB Edge Nodes from the broker.", ClassProperty.ePropInputType.StringArray, "Visible,Driver.Sparkplug_x_B & AddTagsAutomatically.IsChecked & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
			AddStrArr("SpBFilterDevices", "Filter Devices to Add - leave blank for all", "Specify a list of Sparkplug B Devices to include to automatically add to the tag configuration.  Leave blank to include all SpB Devices from the broker.", ClassProperty.ePropInputType.StringArray, "Visible,Driver.Sparkplug_x_B & AddTagsAutomatically.IsChecked & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
			AddStrArr("SpBExcludeMetrics", "Metrics to Exclude - leave blank to include all", "Specify a list of Sparkplug B Metrics to exclude fromo automatically adding to the tag configuration.  Leave blank to include all SpB Metrics from the broker.", ClassProperty.ePropInputType.StringArray, "Visible,Driver.Sparkplug_x_B & AddTagsAutomatically.IsChecked & (SpBMode.Host_x_App | SpBMode.Client_x_App)")
		End If
	End Sub

End Class
#Enable Warning IDE1006 ' Naming Styles
