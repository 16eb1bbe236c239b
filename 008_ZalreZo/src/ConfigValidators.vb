' Checks a would-be-saved configuration and reports each problem as a three-string array: the
' level ("error" or "warning"), a message, and the property the problem belongs to. Each Friend
' Validate function reads values only through a caller-supplied name-to-value lookup, using the
' Norm and IsOn helpers, and returns a fresh list. Shared helpers for database user, provider and
' port checks append into a list the caller passes in, so the data logging and recipe validators
' reuse the same rules. Tag checks repeat for every tag prefix and branch on the tag's source to
' check address syntax and whether the source and tag data types fit. Each Validate function wraps
' its work in a Try with an empty Catch, so an exception stops checking and returns whatever
' issues were already gathered.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

''' <summary>
''' Save-time validators. Each takes a getValue(propertyName) => current value from the would-be-saved
''' configuration and returns (level, message, propertyname) issues; level is "error" or "warning".
''' </summary>
Friend Module ConfigValidators

    ''' <summary>
    ''' Providers whose configuration needs a server name and, unless Windows Authentication is on,
    ''' a user name. Lookups ignore case, so a stored "mysql" still matches. Firebase is absent, so
    ''' it never triggers the server or user checks.
    ''' </summary>
    Private ReadOnly s_DBNeedsServer As New HashSet(Of String)(
        {"SQLServer", "Oracle", "mySQL", "MongoDB", "Cassandra", "PostgreSQL",
         "MariaDB", "InfluxDB", "Redshift"}, StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Pairs of a port property name and the label used in its message. Redshift is in the server
    ''' set but has no entry here, so its port is never range-checked.
    ''' </summary>
    Private ReadOnly s_DBPortFields As (String, String)() = {
        ("SQLServerPort", "SQL Server"),
        ("OraclePort", "Oracle"),
        ("mySQLPort", "mySQL"),
        ("MariaDBPort", "MariaDB"),
        ("PostgreSQLPort", "PostgreSQL"),
        ("CassandraPort", "Cassandra"),
        ("MongoDBPort", "MongoDB"),
        ("InfluxDBPort", "InfluxDB")}

    ''' <summary>
    ''' A missing value (Nothing) becomes "" and surrounding whitespace is removed. Every emptiness
    ''' test in this module compares the result with "", so a value of only spaces counts as unset.
    ''' </summary>
    Private Function Norm(getValue As Func(Of String, String), key As String) As String
        Return If(getValue(key), "").Trim()
    End Function

    ''' <summary>
    ''' Accepts "true", "1" or "yes" in any case after trimming. Anything else, including missing,
    ''' "on" or "0", counts as off. For example, " Yes " becomes "yes", which is on.
    ''' </summary>
    Private Function IsOn(getValue As Func(Of String, String), key As String) As Boolean
        Dim v = Norm(getValue, key).ToLowerInvariant()
        Return v = "true" OrElse v = "1" OrElse v = "yes"
    End Function

    ''' <summary>
    ''' Adds an error only when the value parses as an Integer outside 1–65535. An empty value or
    ''' one that fails to parse, such as "abc" or a number too large for Integer, adds nothing. For
    ''' example, "70000" parses and exceeds 65535, so it is reported, while "0" is reported for
    ''' being below 1.
    ''' </summary>
    Private Sub AddPortRangeIssue(getValue As Func(Of String, String), key As String, label As String, [out] As List(Of String()))
        Dim v = Norm(getValue, key)
        Dim n As Integer
        If v <> "" AndAlso Integer.TryParse(v, n) AndAlso (n < 1 OrElse n > 65535) Then
            [out].Add({"error", $"{label} port {n.ToString()} is out of range — a TCP port must be between 1 and 65535.", key})
        End If
    End Sub

    ''' <summary>
    ''' Checks the port field of every listed provider, not only the selected DBProvider, so a stale
    ''' out-of-range port left on another provider is still reported.
    ''' </summary>
    Friend Sub AddDBPortIssues(getValue As Func(Of String, String), [out] As List(Of String()))
        For Each f In s_DBPortFields
            AddPortRangeIssue(getValue, f.Item1, f.Item2, [out])
        Next
    End Sub

    Private Function LooksLikeEmail(addr As String) As Boolean
        If addr = "" Then Return True
        If addr.IndexOf(" "c) >= 0 OrElse addr.IndexOf(vbTab) >= 0 Then Return False
        Dim parts = addr.Split("@"c)
        If parts.Length <> 2 OrElse parts(0).Length = 0 OrElse parts(1).Length = 0 Then Return False
        Dim dot = parts(1).IndexOf("."c)
        Return dot > 0 AndAlso dot < parts(1).Length - 1
    End Function

    ''' <summary>
    ''' The order of the early returns matters: providers outside s_DBNeedsServer, InfluxDB v2,
    ''' Windows Authentication and a filled-in user name each suppress the error. The error names
    ''' DBUserName and starts with the caller's context text.
    ''' </summary>
    Friend Sub AddDBUserIssue(getValue As Func(Of String, String), context As String, [out] As List(Of String()))
        ' The provider token has every "_x_" removed before lookup. The same normalization is
        ' repeated wherever DBProvider is read, so that set lookups and name comparisons agree.
        Dim dbp = Norm(getValue, "DBProvider").Replace("_x_", "")
        If Not s_DBNeedsServer.Contains(dbp) Then Return
        If IsInfluxDBV2(getValue, dbp) Then Return
        If IsOn(getValue, "UseWinNTAuthentication") Then Return
        If Norm(getValue, "DBUserName") <> "" Then Return
        [out].Add({"error", context & ", but no database username is set (and Windows Authentication is off).", "DBUserName"})
    End Sub

    ''' <summary>
    ''' Requires the provider to be InfluxDB (ignoring case) and InfluxDBVersion to equal exactly
    ''' "V2" once its spaces are removed. For example, "V 2" matches, but lowercase "v2" does not.
    ''' </summary>
    Private Function IsInfluxDBV2(getValue As Func(Of String, String), provider As String) As Boolean
        Return provider.Equals("InfluxDB", StringComparison.OrdinalIgnoreCase) AndAlso
               Norm(getValue, "InfluxDBVersion").Replace(" ", "") = "V2"
    End Function

    ''' <summary>
    ''' Database checks run only when LogToDB is on; the CSV check further down is independent of
    ''' it.
    ''' </summary>
    Friend Function ValidateDBLoggingProps(getValue As Func(Of String, String)) As List(Of String())
        Dim [out] As New List(Of String())
        Try
            If IsOn(getValue, "LogToDB") Then
                Dim dbp = Norm(getValue, "DBProvider").Replace("_x_", "")
                ' Firebase and InfluxDB v2 are configured without a server/database pair, so both
                ' the server and database-name checks below are skipped for them and a URL is
                ' required instead.
                Dim schemeless = dbp.Equals("Firebase", StringComparison.OrdinalIgnoreCase) OrElse IsInfluxDBV2(getValue, dbp)
                ' A server is demanded only for providers in s_DBNeedsServer, so an unlisted
                ' provider skips this check but still needs a database name.
                If Not schemeless AndAlso s_DBNeedsServer.Contains(dbp) AndAlso Norm(getValue, "DBServerName") = "" Then
                    [out].Add({"error", "Log to Database is on, but no database server is set.", "DBServerName"})
                End If
                If Not schemeless AndAlso Norm(getValue, "DatabaseName") = "" Then
                    [out].Add({"error", "Log to Database is on, but no database name is set.", "DatabaseName"})
                End If
                ' A table name is required for every provider, including the schemeless ones.
                If Norm(getValue, "TableName") = "" Then
                    [out].Add({"error", "Log to Database is on, but no table name is set.", "TableName"})
                End If
                ' Adds user-name, provider-specific and port-range issues through the shared
                ' helpers, so the recipe validator reports the same rules with its own context
                ' text.
                AddDBUserIssue(getValue, "Log to Database is on", [out])
                AddDBProviderIssues(getValue, "Log to Database", [out])
                AddDBPortIssues(getValue, [out])
                ' Repeats the test that IsInfluxDBV2 performs, so it only fires for InfluxDB whose
                ' version normalizes to exactly "V2".
                If dbp.Equals("InfluxDB", StringComparison.OrdinalIgnoreCase) AndAlso
                   Norm(getValue, "InfluxDBVersion").Replace(" ", "") = "V2" AndAlso
                   Norm(getValue, "InfluxDBUrl") = "" Then
                    [out].Add({"error", "Log to Database (InfluxDB v2) is on, but no InfluxDB URL is set.", "InfluxDBUrl"})
                End If
                If dbp.Equals("Firebase", StringComparison.OrdinalIgnoreCase) AndAlso Norm(getValue, "Url") = "" Then
                    [out].Add({"error", "Log to Database (Firebase) is on, but no URL is set.", "Url"})
                End If
            End If
            ' A CSV file name is needed only when the name is not taken from a tag value.
            If IsOn(getValue, "LogToCSV") AndAlso Not IsOn(getValue, "UseTagValueToChangeCSVFileName") AndAlso
               Norm(getValue, "CSVFileName") = "" Then
                [out].Add({"error", "Log to CSV is on, but no CSV file name is set.", "CSVFileName"})
            End If
        Catch
        End Try
        Return [out]
    End Function

    ''' <summary>
    ''' The ch argument builds the property names, so "SMS" reads keys such as SMSAlarms and
    ''' SMSToNumber, and "Voice" reads VoiceAlarms and VoiceToNumber. Nothing is checked unless that
    ''' channel's Alarms switch is on.
    ''' </summary>
    Private Sub AddNotifyChannelIssues(getValue As Func(Of String, String), ch As String, [out] As List(Of String()))
        If Not IsOn(getValue, ch & "Alarms") Then Return
        ' Any channel other than "SMS" is labelled "Voice" in messages.
        Dim label = If(ch = "SMS", "SMS", "Voice")
        ' The recipient number may come from a tag value instead, in which case an empty ToNumber
        ' is allowed. The From number below has no such option and is always required.
        If Not IsOn(getValue, "UseTagValueFor" & ch & "ToNumber") AndAlso Norm(getValue, ch & "ToNumber") = "" Then
            [out].Add({"error", label & " notification is on, but no recipient (To) number is set.", ch & "ToNumber"})
        End If
        If Norm(getValue, ch & "FromNumber") = "" Then
            [out].Add({"error", label & " notification is on, but no sender (From) number is set.", ch & "FromNumber"})
        End If
        If IsOn(getValue, ch & "Resend") AndAlso Not IsOn(getValue, "UseTagValueFor" & ch & "ResendToNumber") AndAlso
           Norm(getValue, ch & "ResendToNumber") = "" Then
            [out].Add({"error", label & " resend is on, but no resend recipient number is set.", ch & "ResendToNumber"})
        End If
        ' The provider token is normalized by removing "_x_" and spaces. Providers other than
        ' Twilio and ClickSend get no credential checks.
        Dim prov = Norm(getValue, ch & "Provider").Replace("_x_", "").Replace(" ", "")
        If prov.Equals("Twilio", StringComparison.OrdinalIgnoreCase) Then
            If Norm(getValue, ch & "AccountSID") = "" Then
                [out].Add({"error", label & " notification uses Twilio, but no Account SID is set.", ch & "AccountSID"})
            End If
            If Norm(getValue, ch & "AuthenticationToken") = "" Then
                [out].Add({"error", label & " notification uses Twilio, but no Auth Token is set.", ch & "AuthenticationToken"})
            End If
        ElseIf prov.Equals("ClickSend", StringComparison.OrdinalIgnoreCase) Then
            If Norm(getValue, ch & "AccountUsername") = "" Then
                [out].Add({"error", label & " notification uses ClickSend, but no account username is set.", ch & "AccountUsername"})
            End If
            If Norm(getValue, ch & "AccountAPIKey") = "" Then
                [out].Add({"error", label & " notification uses ClickSend, but no account API key is set.", ch & "AccountAPIKey"})
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Select Case True form runs only the first branch whose condition holds, so at most one
    ''' provider's rules apply. Providers not named here add nothing.
    ''' </summary>
    Friend Sub AddDBProviderIssues(getValue As Func(Of String, String), context As String, [out] As List(Of String()))
        Dim dbp = Norm(getValue, "DBProvider").Replace("_x_", "")
        Select Case True
            Case dbp.Equals("InfluxDB", StringComparison.OrdinalIgnoreCase)
                If Norm(getValue, "InfluxDBVersion").Replace(" ", "") = "V2" Then
                    ' For InfluxDB v2, each missing bucket, organization or token is reported
                    ' separately, using the friendly word from the second tuple item and the
                    ' property name from the first.
                    For Each f In New (String, String)() {("InfluxDBBucket", "bucket"), ("InfluxDBOrg", "organization"), ("InfluxDBToken", "token")}
                        If Norm(getValue, f.Item1) = "" Then
                            [out].Add({"error", $"{context} uses InfluxDB v2, but no {f.Item2} is set.", f.Item1})
                        End If
                    Next
                End If
            Case dbp.Equals("Redshift", StringComparison.OrdinalIgnoreCase)
                For Each f In New (String, String)() {("Cluster", "cluster"), ("AccessKey", "access key"), ("SecretKey", "secret key")}
                    If Norm(getValue, f.Item1) = "" Then
                        [out].Add({"error", $"{context} uses Redshift, but no {f.Item2} is set.", f.Item1})
                    End If
                Next
            ' A Firebase database without a secret key is reported only as a warning, because the
            ' message allows that access rules may permit it.
            Case dbp.Equals("Firebase", StringComparison.OrdinalIgnoreCase)
                If Norm(getValue, "SecretKey") = "" Then
                    [out].Add({"warning", $"{context} uses Firebase, but no secret key is set - this only works if the database's rules allow access without one.", "SecretKey"})
                End If
            Case dbp.Equals("Oracle", StringComparison.OrdinalIgnoreCase)
                ' The TNS folder is required only when the TNS names file option is on.
                If IsOn(getValue, "OracleUseTNSNamesFile") AndAlso Norm(getValue, "OracleTNSNamesFolder") = "" Then
                    [out].Add({"error", $"{context} is set to use an Oracle TNS names file, but no TNS names folder is set.", "OracleTNSNamesFolder"})
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Collects email, SMS, voice and webhook issues. Email checks run only when EMailAlarms is on,
    ''' and each helper call below applies its own on-switch.
    ''' </summary>
    Friend Function ValidateAlarmNotificationProps(getValue As Func(Of String, String)) As List(Of String())
        Dim [out] As New List(Of String())
        Try
            If IsOn(getValue, "EMailAlarms") Then

                If Norm(getValue, "EMailOutgoingMailServer") = "" Then
                    [out].Add({"error", "Email notification is on, but no outgoing mail server (SMTP) is set.", "EMailOutgoingMailServer"})
                End If

                ' An empty From address gets the "not set" error; otherwise the address goes
                ' through LooksLikeEmail. The ElseIf keeps both errors from being added for the
                ' same value.
                Dim fromAddr = Norm(getValue, "EMailFromAddress")
                If fromAddr = "" Then
                    [out].Add({"error", "Email notification is on, but no From address is set.", "EMailFromAddress"})
                ElseIf Not LooksLikeEmail(fromAddr) Then
                    [out].Add({"error", $"The From address ""{fromAddr}"" isn't a valid e-mail address — it needs a single @ and a dotted domain, with no spaces.", "EMailFromAddress"})
                End If

                Dim toAddr = Norm(getValue, "EMailToAddress")
                If toAddr <> "" Then
                    ' The To field may list several addresses separated by ";" or ",". Empty
                    ' pieces from doubled or trailing separators are skipped, and only the first
                    ' bad address is reported because of Exit For.
                    For Each addr In toAddr.Split({";"c, ","c})
                        Dim a = addr.Trim()
                        If a <> "" AndAlso Not LooksLikeEmail(a) Then
                            [out].Add({"error", $"The To address ""{a}"" isn't a valid e-mail address — it needs a single @ and a dotted domain, with no spaces.", "EMailToAddress"})
                            Exit For
                        End If
                    Next
                End If

                ' Port values are range-checked only if present and numeric. The incoming port
                ' matters only when acknowledgement by e-mail is enabled.
                AddPortRangeIssue(getValue, "EMailOutgoingPortNumber", "The outgoing mail (SMTP)", [out])
                If IsOn(getValue, "EMailEnableAcknowledge") Then
                    AddPortRangeIssue(getValue, "EMailIncomingPortNumber", "The incoming mail", [out])
                End If

                ' A blank To address is an error unless the recipient comes from a tag value. This
                ' runs after the per-address format check, which does nothing when the field is
                ' empty.
                If Not IsOn(getValue, "UseTagValueForEMailToAddress") AndAlso Norm(getValue, "EMailToAddress") = "" Then
                    [out].Add({"error", "Email notification is on, but no recipient (To) address is set.", "EMailToAddress"})
                End If

                ' With credentials on, a missing user name is an error. A user name without a
                ' password is only a warning, and the two conditions cannot both fire.
                If IsOn(getValue, "EMailUseCredentials") Then
                    If Norm(getValue, "EMailUsername") = "" Then
                        [out].Add({"error", "SMTP authentication is on, but no email username is set.", "EMailUsername"})
                    End If
                    If Norm(getValue, "EMailUsername") <> "" AndAlso Norm(getValue, "EMailPassword") = "" Then
                        [out].Add({"warning", "SMTP authentication has a username but no password — most servers require both.", "EMailPassword"})
                    End If
                End If

                ' The same pattern applies to the incoming mailbox used for acknowledgements: a
                ' user name is required, and a missing password is only a warning.
                If IsOn(getValue, "EMailEnableAcknowledge") Then
                    If Norm(getValue, "EMailIncomingUsername") = "" Then
                        [out].Add({"error", "Acknowledge from E-Mail is on, but no incoming (mailbox) username is set.", "EMailIncomingUsername"})
                    End If
                    If Norm(getValue, "EMailIncomingUsername") <> "" AndAlso Norm(getValue, "EMailIncomingPassword") = "" Then
                        [out].Add({"warning", "The incoming mailbox has a username but no password.", "EMailIncomingPassword"})
                    End If
                End If
            End If

            ' SMS, voice and webhook checks run even when email notification is off, because each
            ' has its own on-switch.
            AddNotifyChannelIssues(getValue, "SMS", [out])
            AddNotifyChannelIssues(getValue, "Voice", [out])

            AddWebhookIssues(getValue, [out])
        Catch
        End Try
        Return [out]
    End Function

    ''' <summary>
    ''' Reads WebhookEndpoints as a JSON array of objects with Enabled and Url. At most one
    ''' endpoint-related error is added; acknowledge-link warnings are independent of that.
    ''' </summary>
    Private Sub AddWebhookIssues(getValue As Func(Of String, String), [out] As List(Of String()))
        If Not IsOn(getValue, "WebhookAlarms") Then Return
        Dim raw = Norm(getValue, "WebhookEndpoints")
        If raw = "" Then
            [out].Add({"error", "Webhook notification is on, but no endpoints are configured.", "WebhookEndpoints"})
            Return
        End If
        Dim eps As JArray = Nothing
        Try
            ' Text that is not a JSON array makes JArray.Parse throw. This is caught here so the
            ' user gets a specific message instead of silently ending the whole notification
            ' check.
            eps = JArray.Parse(raw)
        Catch
            [out].Add({"error", "The webhook endpoints aren't valid — the list couldn't be read.", "WebhookEndpoints"})
            Return
        End Try
        Dim anyEnabled As Boolean = False, badUrl As String = "", anyBad As Boolean = False
        ' An endpoint without an Enabled member stays enabled. When Enabled is present but is not
        ' "True" or "False", Boolean.TryParse sets the value to False, so that endpoint is treated
        ' as disabled.
        For Each ep In eps
            Dim enabled As Boolean = True
            Dim ev = ep("Enabled")
            If ev IsNot Nothing Then Boolean.TryParse(ev.ToString(), enabled)
            If Not enabled Then Continue For
            anyEnabled = True
            Dim u = If(ep("Url") Is Nothing, "", ep("Url").ToString().Trim())
            If u = "" OrElse (Not u.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso Not u.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
                badUrl = u
                anyBad = True
            End If
        Next
        ' "No endpoint enabled" takes priority over a bad URL, so the URL error appears only when
        ' at least one endpoint is enabled.
        If Not anyEnabled Then
            [out].Add({"error", "Webhook notification is on, but no endpoint is enabled.", "WebhookEndpoints"})
        ElseIf anyBad Then
            [out].Add({"error", $"A webhook endpoint URL ""{badUrl}"" isn't valid — it must start with http:// or https://.", "WebhookEndpoints"})
        End If
        ' Acknowledge-link problems are warnings, not errors, since the cards still send and only
        ' the link is affected.
        If IsOn(getValue, "WebhookEnableAcknowledge") Then
            Dim ackBase = Norm(getValue, "WebhookAckBaseUrl")
            If ackBase = "" Then
                [out].Add({"warning", "The webhook acknowledge link is enabled, but no OAS base URL is set — the ""Open / Acknowledge in OAS"" link won't be added to cards.", "WebhookAckBaseUrl"})
            ElseIf Not ackBase.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not ackBase.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                [out].Add({"warning", "The webhook acknowledge base URL should start with http:// or https:// (e.g. http://localhost:58725).", "WebhookAckBaseUrl"})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each prefix names one value/alarm section of a tag. Every property checked in
    ''' ValidateTagsProps is the prefix joined to a base name, for example "HiHi_" with
    ''' "AlarmEnableTag" gives "HiHi_AlarmEnableTag".
    ''' </summary>
    Private ReadOnly s_TagPrefixes As String() = {"Value_", "HiHi_", "Hi_", "Lo_", "LoLo_", "Dig_", "ROC_"}

    ''' <summary>
    ''' Each triple holds an on/off property, the property naming the tag that gates it, and the
    ''' label used in the message. Every triple is tried under every prefix.
    ''' </summary>
    Private ReadOnly s_TagGates As (String, String, String)() = {
        ("DriverInterfaceEnableComm", "DriverInterfaceEnableCommTag", "Enable Comm by Tag"),
        ("OPCEnableComm", "OPCEnableCommTag", "Enable OPC Comm by Tag"),
        ("EnableDeviceRead", "DeviceReadTag", "Device Read"),
        ("DriverInterfaceEnableDeviceRead", "DriverInterfaceDeviceReadTag", "Device Read"),
        ("AlarmEnableWithTag", "AlarmEnableTag", "Enable Alarm with Tag"),
        ("ResetTimeOnAndCount", "ResetTimeOnAndCountTag", "Reset Time-On & Count by Tag"),
        ("QualityStatsResetByTag", "QualityStatsResetTag", "Reset Quality Stats by Tag"),
        ("JSONStructureFromTag", "JSONStructureTag", "JSON Structure from Tag"),
        ("Total_Active_By_Tag", "Total_Active_Tag", "Totalizer Active by Tag"),
        ("Total_Gain_By_Tag", "Total_Gain_Tag", "Totalizer Gain by Tag"),
        ("Total_Reset_By_Tag", "Total_Reset_Tag", "Totalizer Reset by Tag")}

    ''' <summary>
    ''' A tag reference counts as unset when it is blank or is the word "None" in any case.
    ''' </summary>
    Private Function IsUnsetTag(getValue As Func(Of String, String), key As String) As Boolean
        Dim v = Norm(getValue, key)
        Return v = "" OrElse String.Equals(v, "None", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' For every prefix, this checks gate tags, the source address, redirect targets and dynamic
    ''' alarm text. Source/tag data type compatibility is checked only for the "Value_" prefix,
    ''' since ValidateValueTypeCompat reads only Value_ properties.
    ''' </summary>
    Friend Function ValidateTagsProps(getValue As Func(Of String, String)) As List(Of String())
        Dim [out] As New List(Of String())
        Try
            For Each pfx In s_TagPrefixes

                For Each g In s_TagGates
                    If IsOn(getValue, pfx & g.Item1) AndAlso IsUnsetTag(getValue, pfx & g.Item2) Then
                        ' The issue points at the missing gate tag property, not at the switch
                        ' that turned it on.
                        [out].Add({"error", $"Required when {g.Item3} is on — enter the tag that gates it (or turn {g.Item3} off).", pfx & g.Item2})
                    End If
                Next

                [out].AddRange(ValidateTagAddress(getValue, pfx))

                If pfx = "Value_" Then [out].AddRange(ValidateValueTypeCompat(getValue))

                If IsOn(getValue, pfx & "TargetEnable") Then
                    ' The redirect destination is normalized by removing "_x_" and spaces before
                    ' matching. An unrecognized destination adds nothing.
                    Select Case Norm(getValue, pfx & "TargetDestinationType").Replace("_x_", "").Replace(" ", "")
                        Case "MQTT"
                            If Norm(getValue, pfx & "TargetMQTTTopic") = "" Then
                                [out].Add({"error", "Redirect to MQTT is on for this tag, but no target topic is set.", pfx & "TargetMQTTTopic"})
                            End If
                        Case "OPC"
                            If Norm(getValue, pfx & "TargetOPCItem") = "" Then
                                [out].Add({"error", "Redirect to OPC is on for this tag, but no target OPC Item is set.", pfx & "TargetOPCItem"})
                            End If
                        Case "Tag"
                            If IsUnsetTag(getValue, pfx & "TargetTag") Then
                                [out].Add({"error", "Redirect to a Tag is on for this tag, but no destination tag is set.", pfx & "TargetTag"})
                            End If
                        Case "AzureIoT"
                            If Norm(getValue, pfx & "TargetAzureIoTDriverInterface") = "" Then
                                [out].Add({"error", "Redirect to Azure IoT is on for this tag, but no Azure IoT driver interface is selected.", pfx & "TargetAzureIoTDriverInterface"})
                            End If
                    End Select
                End If

                ' Calculation mode needs calculation text. The three tag-based modes need an
                ' alarm-text tag that is not blank or "None". Other modes add nothing.
                Dim satType = Norm(getValue, pfx & "SetAlarmTextType").Replace("_x_", "").Replace(" ", "")
                If satType = "Calculation" AndAlso Norm(getValue, pfx & "SetAlarmTextCalculation") = "" Then
                    [out].Add({"error", "Dynamic Alarm Text is set to Calculation, but no calculation is entered.", pfx & "SetAlarmTextCalculation"})
                ElseIf (satType = "PresetAlarmText" OrElse satType = "OverwriteAlarmText" OrElse satType = "AppendAlarmText") AndAlso
                       IsUnsetTag(getValue, pfx & "SetAlarmTextTag") Then
                    ' The message quotes the raw SetAlarmTextType value, not the normalized one
                    ' used for matching.
                    [out].Add({"error", "Dynamic Alarm Text is set to " & Norm(getValue, pfx & "SetAlarmTextType") & ", but no alarm-text tag is set.", pfx & "SetAlarmTextTag"})
                End If
            Next
        Catch
        End Try
        Return [out]
    End Function

    ''' <summary>
    ''' An empty value is accepted. A numeric value is checked with Enum.IsDefined against the
    ''' enum's defined numbers. Any other text must equal one of the enum's member names, ignoring
    ''' case.
    ''' </summary>
    Private Function IsoBIXMember(enumType As Type, value As String) As Boolean
        If value = "" Then Return True
        Dim i As Integer
        If Integer.TryParse(value, i) Then Return [Enum].IsDefined(enumType, i)
        For Each nm In [Enum].GetNames(enumType)
            If String.Equals(nm, value, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Matches one or two letters, optional digits, then either ":n" with an optional ".word" and
    ''' optional "/n", or just "/n". For example, N7:0, B3:0/5, T4:0.ACC and B3/5 match, but N7
    ''' alone does not.
    ''' </summary>
    Private ReadOnly s_ABClassicAddr As New Regex("^[A-Za-z]{1,2}\d*(:\d+(\.[A-Za-z0-9]+)?(/\d+)?|/\d+)$", RegexOptions.Compiled)
    ''' <summary>
    ''' Needs an optional leading dot and at least two all-digit parts separated by dots. For
    ''' example, "1.3.6.1.2.1.1.3.0" and ".1.3" match, while "1" and "sysUpTime.0" do not.
    ''' </summary>
    Private ReadOnly s_SnmpOid As New Regex("^\.?\d+(\.\d+)+$", RegexOptions.Compiled)

    ''' <summary>
    ''' Returns a new list of issues for one prefix. The ParameterSource token is normalized by
    ''' removing "_x_" and spaces, and a source not named in the cases adds nothing.
    ''' </summary>
    Private Function ValidateTagAddress(getValue As Func(Of String, String), p As String) As List(Of String())
        Dim [out] As New List(Of String())
        Select Case Norm(getValue, p & "ParameterSource").Replace("_x_", "").Replace(" ", "")

            Case "SNMP"
                Dim oid = Norm(getValue, p & "SNMPOid")
                If oid = "" Then
                    [out].Add({"error", "No OID is set for this tag.", p & "SNMPOid"})
                ElseIf Not s_SnmpOid.IsMatch(oid) Then
                    [out].Add({"error", $"The OID ""{oid}"" is not in numeric dotted form, e.g. 1.3.6.1.2.1.1.3.0. MIB names are not supported.", p & "SNMPOid"})
                End If

            Case "ABLogix", "ABSmart"
                If Norm(getValue, p & "ABAddress") = "" Then
                    [out].Add({"error", "No device address is set for this tag.", p & "ABAddress"})
                End If

            ' An address that fails the pattern is only a warning, because the regex covers common
            ' forms and may not cover every valid one.
            Case "ABClassic"
                Dim ab = Norm(getValue, p & "ABAddress")
                If ab = "" Then
                    [out].Add({"error", "No device address is set for this tag.", p & "ABAddress"})
                ElseIf Not s_ABClassicAddr.IsMatch(ab) Then
                    [out].Add({"warning", $"Address ""{ab}"" doesn't look like an AB Classic data-file address — use forms like N7:0, F8:0, B3:0/5, or T4:0.ACC. A malformed address takes the whole driver offline.", p & "ABAddress"})
                End If

            ' An unparseable address or bit position is not reported here. Only a numeric value
            ' outside its range is.
            Case "Modbus"
                Dim mbAddr As Integer
                If Integer.TryParse(Norm(getValue, p & "ModbusAddress"), mbAddr) Then
                    Dim zeroBased = IsOn(getValue, p & "ModbusZeroBasedAddressing")
                    ' The allowed range shifts by one with the addressing mode. For example,
                    ' address 0 is valid zero-based (0–65535) but reported one-based (1–65536),
                    ' and 65536 is the reverse.
                    Dim abMin = If(zeroBased, 0, 1)
                    Dim abMax = If(zeroBased, 65535, 65536)
                    If mbAddr < abMin OrElse mbAddr > abMax Then
                        [out].Add({"error", $"Modbus address {mbAddr.ToString()} is out of range ({abMin.ToString()}–{abMax.ToString()} for {If(zeroBased, "zero", "one")}-based addressing) — an out-of-range address makes the whole driver go Bad.", p & "ModbusAddress"})
                    End If
                End If
                Dim mbBit As Integer
                If Integer.TryParse(Norm(getValue, p & "ModbusBitPosition"), mbBit) AndAlso (mbBit < 0 OrElse mbBit > 15) Then
                    [out].Add({"error", $"Modbus bit position {mbBit.ToString()} is out of range (0–15).", p & "ModbusBitPosition"})
                End If

            Case "Siemens"
                Dim saddr = Norm(getValue, p & "SiemensAddress")
                If saddr = "" Then
                    [out].Add({"error", "No device address is set for this tag.", p & "SiemensAddress"})
                Else
                    ' Both width helpers return "" when the width can't be determined, and a
                    ' warning is raised only when both are known and differ. For example,
                    ' "DB1.DBW4" gives w16 while data type "Int32" gives d32, so a mismatch is
                    ' reported.
                    Dim aw = SiemensAddressWidth(saddr)
                    Dim saType = Norm(getValue, p & "SiemensDataType")
                    Dim dw = SiemensDataTypeWidth(saType)
                    If aw <> "" AndAlso dw <> "" AndAlso aw <> dw Then
                        [out].Add({"warning", $"Address ""{saddr}"" is {SiemensSizeLabel(aw)}, but the Siemens Data Type ""{saType}"" is {SiemensSizeLabel(dw)}. Use {SiemensAddrSuggestion(dw)} for a {saType}, or change the Data Type to {SiemensTypeSuggestion(aw)}.", p & "SiemensDataType"})
                    End If
                End If

            Case "MQTT"
                If Norm(getValue, p & "MQTTTopic") = "" Then
                    [out].Add({"error", "No MQTT topic is set for this tag — it has nothing to subscribe to.", p & "MQTTTopic"})
                End If

            Case "SparkplugB"
                If Norm(getValue, p & "SpBClientMetricName") = "" Then
                    [out].Add({"error", "No Sparkplug B metric name is set for this tag — it has no metric to read.", p & "SpBClientMetricName"})
                End If

            Case "Kafka"
                If Norm(getValue, p & "KafkaTopic") = "" Then
                    [out].Add({"error", "No Kafka topic is set for this tag — it has nothing to consume.", p & "KafkaTopic"})
                End If

            Case "AWSIoTGateway"
                If Norm(getValue, p & "AWSIoTGatewayTopic") = "" Then
                    [out].Add({"error", "No AWS IoT topic is set for this tag — it has nothing to subscribe to.", p & "AWSIoTGatewayTopic"})
                End If

            Case "MTConnect"
                If Norm(getValue, p & "MTConnect_Name") = "" Then
                    [out].Add({"error", "No MTConnect data item name is set for this tag.", p & "MTConnect_Name"})
                End If
                If Norm(getValue, p & "MTConnectDataType").Replace("_x_", "").Replace(" ", "") = "DataItem" AndAlso
                   Norm(getValue, p & "MTConnect_Id") = "" Then
                    [out].Add({"error", "No MTConnect data item Id is set for this tag.", p & "MTConnect_Id"})
                End If

            Case "BACnet"
                ' Warns only when the property is exactly "Custom" and the number is exactly "0",
                ' so a blank number is not flagged.
                If Norm(getValue, p & "BACnet_Property") = "Custom" AndAlso Norm(getValue, p & "BACnet_PropertyNumber") = "0" Then
                    [out].Add({"warning", "Property is Custom but Property Number is 0 (acked-transitions). Enter the BACnet property identifier you want.", p & "BACnet_PropertyNumber"})
                End If

            Case "Calculation"
                If Norm(getValue, p & "Calculation") = "" Then
                    [out].Add({"error", "This tag's source is Calculation, but no calculation is entered.", p & "Calculation"})
                End If

            Case "OPC"
                If Norm(getValue, p & "OPCItem") = "" Then
                    [out].Add({"error", "This tag's source is OPC, but no OPC Item is set.", p & "OPCItem"})
                End If

            Case "Tag"
                If Norm(getValue, p & "TagClientItem") = "" Then
                    [out].Add({"error", "This tag's source is another Tag, but no source tag is set.", p & "TagClientItem"})
                End If

            Case "UDPClientTag"
                If Norm(getValue, p & "UDPClientItem") = "" Then
                    [out].Add({"error", "This tag's source is a UDP Client Tag, but no UDP item is set.", p & "UDPClientItem"})
                End If

            Case "OPCUA"
                If Norm(getValue, p & "OPCUANodeID") = "" Then
                    [out].Add({"error", "This tag's source is OPC UA, but no Node Id is set.", p & "OPCUANodeID"})
                End If

            Case "Database"
                If Not IsOn(getValue, p & "UseTagValueForTableName") AndAlso Norm(getValue, p & "TableName") = "" Then
                    [out].Add({"error", "No database table is set for this tag.", p & "TableName"})
                End If
                If Norm(getValue, p & "FieldName") = "" Then
                    [out].Add({"error", "No database field is set for this tag.", p & "FieldName"})
                End If

            Case "oBIX"
                ' Blank values pass IsoBIXMember, so only a non-empty name or number that isn't in
                ' the enum is reported.
                If Not IsoBIXMember(GetType(ClassOASProperties.oBIXTagFields), Norm(getValue, p & "oBIX_Field")) Then
                    [out].Add({"error", $"The oBIX field ""{Norm(getValue, p & "oBIX_Field")}"" is not one of Value, Status, AlarmRecord, Display or Units.", p & "oBIX_Field"})
                End If
                If Not IsoBIXMember(GetType(ClassOASProperties.oBIXWriteMethods), Norm(getValue, p & "oBIX_WriteMethod")) Then
                    [out].Add({"error", $"The oBIX write method ""{Norm(getValue, p & "oBIX_WriteMethod")}"" is not one of Auto, WritePoint, PutValue or Operation.", p & "oBIX_WriteMethod"})
                End If
                Dim ovrDur As Long
                ' Parsing as Long lets values above Integer.MaxValue still be read and reported,
                ' rather than being skipped as unparseable. Non-numeric text is not reported.
                If Long.TryParse(Norm(getValue, p & "oBIX_OverrideDuration"), ovrDur) Then
                    If ovrDur < 0 OrElse ovrDur > Integer.MaxValue Then
                        [out].Add({"error", $"The oBIX override duration must be 0 or more seconds, up to {Integer.MaxValue.ToString()}.", p & "oBIX_OverrideDuration"})
                    End If
                End If

        End Select
        Return [out]
    End Function

    ''' <summary>
    ''' Compares the protocol data type with the tag's Value_DataType and reports at most one issue,
    ''' attached to the source data type field. Only Modbus, Siemens, AB, Database and SNMP sources
    ''' are checked, and a blank type on either side adds nothing.
    ''' </summary>
    Private Function ValidateValueTypeCompat(getValue As Func(Of String, String)) As List(Of String())
        Dim [out] As New List(Of String())
        Dim p As String = Norm(getValue, "Value_ParameterSource").Replace("_x_", "").Replace(" ", "")
        Dim srcField As String, srcLabel As String
        Select Case p
            Case "Modbus" : srcField = "Value_ModbusDataType" : srcLabel = "Modbus Data Type"
            Case "Siemens" : srcField = "Value_SiemensDataType" : srcLabel = "Siemens Data Type"
            Case "ABLogix", "ABSmart" : srcField = "Value_ABLogixDataType" : srcLabel = "AB Data Type"
            Case "Database" : srcField = "Value_FieldDataType" : srcLabel = "Field Data Type"
            Case "SNMP" : srcField = "Value_SNMPWriteType" : srcLabel = "SNMP Write Type"
            Case Else : Return [out]
        End Select
        Dim srcTok = Norm(getValue, srcField)
        Dim dstTok = Norm(getValue, "Value_DataType")
        If srcTok = "" OrElse dstTok = "" Then Return [out]
        ' SNMP types follow different rules, so they are handled entirely by SnmpTypeCompat.
        If p = "SNMP" Then Return SnmpTypeCompat(srcTok, dstTok, srcField)

        Dim srcK As String = "", srcB As Integer = 0
        Dim dstK As String = "", dstB As Integer = 0
        ' Both calls classify tokens as "int", "float", "bool", "string" or "special" with a bit
        ' width. An unrecognized token, or AB "Auto", leaves the kind "" and ends the check with
        ' no issue.
        TypeKind(p, srcTok, srcK, srcB)
        OasKind(dstTok, dstK, dstB)
        If srcK = "" OrElse dstK = "" Then Return [out]

        ' A String tag accepts any source, and a Boolean source fits any numeric tag, so both
        ' cases end without an issue.
        If dstK = "string" Then Return [out]

        If srcK = "bool" Then Return [out]

        Dim srcPretty = Pretty(srcTok), dstPretty = Pretty(dstTok)
        Dim sev As String = "", msg As String = ""
        ' The checks run in priority order: text or special sources into numeric or Boolean tags
        ' are errors, while numeric into Boolean, float into int, and narrowing ints or floats are
        ' warnings. Other combinations, such as int into float, add nothing.
        If srcK = "string" OrElse srcK = "special" Then
            Dim kindWord = If(srcK = "string", "a text value", "a " & srcPretty & " value")
            sev = "error"
            msg = $"The {srcLabel} is ""{srcPretty}"" but the tag's Data Type is ""{dstPretty}"" — {kindWord} can't be stored as {If(dstK = "bool", "a Boolean", "a number")}, so the tag reads Bad. Set the tag Data Type to String (convert with a calculation if needed)."
        ElseIf dstK = "bool" Then
            sev = "warning"
            msg = $"The {srcLabel} is ""{srcPretty}"" but the tag's Data Type is Boolean — any non-zero reading becomes True. {If(p = "Modbus", "If you meant a single bit, use an ""As Boolean"" Modbus type; ", "")}otherwise choose a numeric tag Data Type."
        ElseIf dstK = "int" AndAlso srcK = "float" Then
            sev = "warning"
            msg = $"The {srcLabel} is ""{srcPretty}"" but the tag's Data Type is ""{dstPretty}"" — the fractional part is dropped when a decimal is stored as a whole number. Use a Float tag Data Type to keep decimals."
        ElseIf dstK = "int" AndAlso srcK = "int" AndAlso srcB > dstB Then
            sev = "warning"
            msg = $"The {srcLabel} is ""{srcPretty}"" ({srcB.ToString()}-bit) but the tag's Data Type is ""{dstPretty}"" ({dstB.ToString()}-bit) — values that don't fit will overflow. Widen the tag Data Type."
        ElseIf dstK = "float" AndAlso srcK = "float" AndAlso srcB > dstB Then
            sev = "warning"
            msg = $"The {srcLabel} is ""{srcPretty}"" (64-bit) but the tag's Data Type is ""{dstPretty}"" (32-bit) — precision is reduced. Use Double Float to keep full precision."
        End If
        If sev <> "" Then [out].Add({sev, msg, srcField})
        Return [out]
    End Function

    ''' <summary>
    ''' Tokens are normalized by removing "_x_" and spaces and converting to upper case. An empty or
    ''' AUTO SNMP type, an unknown tag type and a String tag all produce no issue.
    ''' </summary>
    Private Function SnmpTypeCompat(srcTok As String, dstTok As String, srcField As String) As List(Of String())
        Dim [out] As New List(Of String())
        Dim st As String = srcTok.Replace("_x_", "").Replace(" ", "").ToUpperInvariant()
        Dim dt As String = dstTok.Replace("_x_", "").Replace(" ", "").ToUpperInvariant()
        If st = "" OrElse st = "AUTO" Then Return [out]
        Dim dstK As String = "", dstB As Integer = 0
        OasKind(dstTok, dstK, dstB)
        If dstK = "" OrElse dstK = "string" Then Return [out]

        Dim srcPretty = Pretty(srcTok), dstPretty = Pretty(dstTok)
        If st = "OCTETSTRING" OrElse st = "IPADDRESS" OrElse st = "OBJECTIDENTIFIER" Then
            [out].Add({"error", $"The SNMP type is ""{srcPretty}"" but the tag's Data Type is ""{dstPretty}"" — a text value can't be stored as {If(dstK = "bool", "a Boolean", "a number")}, so the tag reads Bad. Set the tag Data Type to String (use Browse… to pick the OID again and it sets this for you).", srcField})
        ElseIf dstK = "bool" Then
            [out].Add({"warning", "SNMP has no Boolean type, and the tag's Data Type is Boolean — any non-zero reading becomes True, including a TruthValue's false(2). Use an Integer Data Type and test the value (e.g. a calculation [tag] = 1).", srcField})
        ElseIf st = "COUNTER32" OrElse st = "GAUGE32" OrElse st = "TIMETICKS" Then
            ' A 32-bit tag counts as too small only when its token is exactly INTEGER. For
            ' example, Counter32 into "Integer" is warned, but into "Unsigned Integer"
            ' (UNSIGNEDINTEGER) or a 64-bit type it is not.
            If dstK = "int" AndAlso (dstB < 32 OrElse (dstB = 32 AndAlso dt = "INTEGER")) Then
                [out].Add({"warning", $"The SNMP type is ""{srcPretty}"" (0 to 4,294,967,295) but the tag's Data Type is ""{dstPretty}"" — larger readings overflow{If(st = "COUNTER32", ", and traffic counters get there quickly", "")}. Use Long Integer (or Unsigned Integer).", srcField})
            ElseIf dstK = "float" AndAlso dstB = 32 Then
                [out].Add({"warning", $"The SNMP type is ""{srcPretty}"" but the tag's Data Type is Single Float — it keeps only about 7 significant digits, so large readings are rounded. Use Long Integer or Double Float.", srcField})
            End If
        ElseIf st = "COUNTER64" Then
            If dstK = "int" AndAlso dstB < 64 Then
                [out].Add({"warning", $"The SNMP type is Counter64 but the tag's Data Type is ""{dstPretty}"" — 64-bit counters overflow it. Use Unsigned Long Integer.", srcField})
            ElseIf dstK = "float" AndAlso dstB = 32 Then
                [out].Add({"warning", "The SNMP type is Counter64 but the tag's Data Type is Single Float — it keeps only about 7 significant digits, so the counter is rounded. Use Unsigned Long Integer.", srcField})
            End If
        ElseIf st = "INTEGER32" AndAlso dstK = "int" AndAlso dstB < 32 Then
            [out].Add({"warning", $"The SNMP type is Integer32 but the tag's Data Type is ""{dstPretty}"" ({dstB.ToString()}-bit) — values that don't fit will overflow. Use Integer.", srcField})
        End If
        Return [out]
    End Function

    ''' <summary>
    ''' Fills kind and bits through ByRef parameters, resetting both first so an unmatched protocol
    ''' or token always leaves ("", 0). The token is upper-cased with "_x_" and spaces removed
    ''' before matching.
    ''' </summary>
    Private Sub TypeKind(protocol As String, tok As String, ByRef kind As String, ByRef bits As Integer)
        kind = "" : bits = 0
        Dim t As String = tok.Replace("_x_", "").Replace(" ", "").ToUpperInvariant()
        Select Case protocol
            Case "Modbus"
                Select Case t
                    Case "INT16", "UINT16" : kind = "int" : bits = 16
                    Case "INT32", "UINT32" : kind = "int" : bits = 32
                    Case "INT64", "UINT64" : kind = "int" : bits = 64
                    Case "FLOAT32" : kind = "float" : bits = 32
                    Case "FLOAT64" : kind = "float" : bits = 64
                    ' The "As Boolean" Modbus types classify as bool, which
                    ' ValidateValueTypeCompat accepts for any tag type.
                    Case "INT16ASBOOLEAN", "INT32ASBOOLEAN", "INT64ASBOOLEAN" : kind = "bool"
                    Case "STRING" : kind = "string"
                End Select
            Case "Siemens"
                Select Case t
                    Case "BYTE", "SBYTE", "BCD8" : kind = "int" : bits = 8
                    Case "INT16", "UINT16", "BCD16" : kind = "int" : bits = 16
                    Case "INT32", "UINT32", "BCD32" : kind = "int" : bits = 32
                    Case "SINGLE" : kind = "float" : bits = 32
                    Case "STRING", "WSTRING" : kind = "string"
                    ' These Siemens types are marked "special" because they are neither numeric
                    ' nor plain text, so putting them into a numeric or Boolean tag is an error.
                    Case "STRUCTURE", "DATE", "DT", "DTL", "TIME", "TIMEOFDAY", "TIMER", "COUNTER",
                         "ERRORSTRUCT", "IECCOUNTER", "IECDCOUNTER", "IECSCOUNTER", "IECTIMER",
                         "IECUCOUNTER", "IECUDCOUNTER", "IECUSCOUNTER"
                        kind = "special"
                End Select
            Case "ABLogix", "ABSmart"
                Select Case t
                    Case "AUTO" : kind = ""
                    Case "BOOL" : kind = "bool"
                    Case "SINT", "USINT" : kind = "int" : bits = 8
                    Case "INT", "UINT" : kind = "int" : bits = 16
                    Case "DINT", "UDINT", "DWORD" : kind = "int" : bits = 32
                    Case "LINT", "ULINT" : kind = "int" : bits = 64
                    Case "REAL" : kind = "float" : bits = 32
                    Case "LREAL" : kind = "float" : bits = 64
                    Case "STR" : kind = "string"
                End Select
            Case "Database"

                Select Case t
                    Case "BYTE" : kind = "int" : bits = 8
                    Case "SHORT" : kind = "int" : bits = 16
                    Case "INTEGER" : kind = "int" : bits = 32
                    Case "LONG" : kind = "int" : bits = 64
                    Case "SINGLE" : kind = "float" : bits = 32
                    Case "DOUBLE" : kind = "float" : bits = 64
                    Case "BOOLEAN" : kind = "bool"
                    Case "STRING" : kind = "string"
                    Case "DATETIME" : kind = "special"
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Classifies the tag's own Data Type the same way TypeKind does, with signed and unsigned
    ''' variants sharing a width. For example, "Unsigned Short Integer" normalizes to
    ''' UNSIGNEDSHORTINTEGER, which gives int 16.
    ''' </summary>
    Private Sub OasKind(tok As String, ByRef kind As String, ByRef bits As Integer)
        kind = "" : bits = 0
        Dim t As String = tok.Replace("_x_", "").Replace(" ", "").ToUpperInvariant()
        Select Case t
            Case "DOUBLEFLOAT" : kind = "float" : bits = 64
            Case "SINGLEFLOAT" : kind = "float" : bits = 32
            Case "SBYTE", "BYTE" : kind = "int" : bits = 8
            Case "SHORTINTEGER", "UNSIGNEDSHORTINTEGER" : kind = "int" : bits = 16
            Case "INTEGER", "UNSIGNEDINTEGER" : kind = "int" : bits = 32
            Case "LONGINTEGER", "UNSIGNEDLONGINTEGER" : kind = "int" : bits = 64
            Case "BOOLEAN" : kind = "bool"
            Case "STRING" : kind = "string"
        End Select
    End Sub

    ''' <summary>
    ''' Turns a stored token into display text by replacing each "_x_" with a space.
    ''' </summary>
    Private Function Pretty(tok As String) As String
        Return tok.Replace("_x_", " ").Trim()
    End Function

    ''' <summary>
    ''' Returns "b8", "w16" or "d32" for byte, word or double-word addresses, and "" when the width
    ''' can't be told from the address. Bit addresses (a trailing ".n" or DBX), and addresses
    ''' starting with T or C followed by digits, return "".
    ''' </summary>
    Private Function SiemensAddressWidth(addr As String) As String
        Dim s As String = addr.Trim().ToUpperInvariant()
        If Regex.IsMatch(s, "\.\d+\s*$") OrElse s.Contains("DBX") Then Return ""
        If Regex.IsMatch(s, "^[TC]\d+") Then Return ""
        ' Tries the data-block form first, then the area form. For example, "DB1.DBD8" gives D and
        ' "MW20" gives W. The longer PI/PE/PQ/PA prefixes come before the single letters so "PIW4"
        ' is matched as a whole.
        Dim m As Match = Regex.Match(s, "^DB\d+\.DB([BWD])\d+$")
        If Not m.Success Then m = Regex.Match(s, "^(?:PI|PE|PQ|PA|I|E|Q|A|M|F)([BWD])\d+$")
        If Not m.Success Then Return ""
        Select Case m.Groups(1).Value
            Case "B" : Return "b8"
            Case "W" : Return "w16"
            Case "D" : Return "d32"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The comparison is case-sensitive and uses the exact display names. A type not listed, such
    ''' as String, returns "" and suppresses the mismatch warning.
    ''' </summary>
    Private Function SiemensDataTypeWidth(dt As String) As String
        Select Case dt.Trim()
            Case "Byte", "SByte", "BCD8" : Return "b8"
            Case "Int16", "UInt16", "BCD16" : Return "w16"
            Case "Int32", "UInt32", "BCD32", "Single" : Return "d32"
        End Select
        Return ""
    End Function

    Private Function SiemensSizeLabel(w As String) As String
        Select Case w
            Case "b8" : Return "an 8-bit byte (B)"
            Case "w16" : Return "a 16-bit word (W)"
            Case "d32" : Return "a 32-bit double-word (D)"
        End Select
        Return w
    End Function

    Private Function SiemensAddrSuggestion(dw As String) As String
        Select Case dw
            Case "b8" : Return "a B (byte) address"
            Case "w16" : Return "a W (word) address, e.g. DBW…"
            Case "d32" : Return "a D (double-word) address, e.g. DBD…"
        End Select
        Return "a matching-width address"
    End Function

    Private Function SiemensTypeSuggestion(aw As String) As String
        Select Case aw
            Case "b8" : Return "Byte/SByte"
            Case "w16" : Return "Int16/UInt16"
            Case "d32" : Return "Int32/UInt32/Single"
        End Select
        Return "a matching-width type"
    End Function

    ''' <summary>
    ''' Database checks start as soon as any of database name, table name or query is set, or the
    ''' query comes from a tag value. Only a value of "True", ignoring case, turns that option on
    ''' here; "1" or "yes" do not.
    ''' </summary>
    Friend Function ValidateRecipeProps(getValue As Func(Of String, String)) As List(Of String())
        Dim [out] As New List(Of String())
        Try

            Dim hasDB = Norm(getValue, "DatabaseName") <> ""
            Dim hasTable = Norm(getValue, "TableName") <> ""
            Dim useFLQuerySetting = Norm(getValue, "UseTagValueForQueryString").Equals("True", StringComparison.OrdinalIgnoreCase)
            Dim hasQuery = Norm(getValue, "QueryString") <> "" OrElse useFLQuerySetting
            If hasDB OrElse hasTable OrElse hasQuery Then
                Dim dbp = Norm(getValue, "DBProvider").Replace("_x_", "")
                Dim schemeless = dbp.Equals("Firebase", StringComparison.OrdinalIgnoreCase) OrElse IsInfluxDBV2(getValue, dbp)
                If Not schemeless AndAlso s_DBNeedsServer.Contains(dbp) AndAlso Norm(getValue, "DBServerName") = "" Then
                    [out].Add({"error", "This recipe reads from a database, but no database server is set.", "DBServerName"})
                End If
                If Not schemeless AndAlso Not hasDB Then
                    [out].Add({"error", "This recipe reads from a database, but no database name is set.", "DatabaseName"})
                End If
                ' Either a table name or a query is enough, and the error is attached to
                ' TableName.
                If Not hasTable AndAlso Not hasQuery Then
                    [out].Add({"error", "This recipe reads from a database, but neither a table name nor a query is set.", "TableName"})
                End If
                AddDBUserIssue(getValue, "This recipe reads from a database", [out])
                AddDBProviderIssues(getValue, "This recipe", [out])
                AddDBPortIssues(getValue, [out])
                If IsInfluxDBV2(getValue, dbp) AndAlso Norm(getValue, "InfluxDBUrl") = "" Then
                    [out].Add({"error", "This recipe reads from InfluxDB v2, but no InfluxDB URL is set.", "InfluxDBUrl"})
                End If
                If dbp.Equals("Firebase", StringComparison.OrdinalIgnoreCase) AndAlso Norm(getValue, "Url") = "" Then
                    [out].Add({"error", "This recipe reads from Firebase, but no URL is set.", "Url"})
                End If
            End If
        Catch
        End Try
        Return [out]
    End Function

    Friend Function ValidateAEOPCProps(getValue As Func(Of String, String)) As List(Of String())
        Dim [out] As New List(Of String())
        Try
            ' The server must be selected only while Classic OPC is enabled.
            If IsOn(getValue, "ClassicOPC") AndAlso Norm(getValue, "OPCClassicServer") = "" Then
                [out].Add({"error", "Classic OPC is enabled, but no Classic OPC Alarm and Events server is selected.", "OPCClassicServer"})
            End If
        Catch
        End Try
        Return [out]
    End Function

    Friend Function ValidateUDPBroadcastProps(getValue As Func(Of String, String)) As List(Of String())
        Dim [out] As New List(Of String())
        Try
            ' With Send All Tags off, an explicit tag list is also required.
            If IsOn(getValue, "EnableUDPBroadcast") Then
                If Norm(getValue, "ClientIPsAndPorts") = "" Then
                    [out].Add({"error", "UDP Broadcast is enabled, but no client IP addresses / ports are set.", "ClientIPsAndPorts"})
                End If
                If Not IsOn(getValue, "UDPSendAllTags") AndAlso Norm(getValue, "UDPTagsToSend") = "" Then
                    [out].Add({"error", "UDP Broadcast is enabled with Send All Tags off, but no tags to send are selected.", "UDPTagsToSend"})
                End If
            End If
        Catch
        End Try
        Return [out]
    End Function

    ''' <summary>
    ''' Each triple holds a load-on-startup switch, the file path property it needs, and the label
    ''' used in the message.
    ''' </summary>
    Private ReadOnly s_OptionsLoadDefaults As (String, String, String)() = {
        ("LoadDefaultTagConfiguration", "TagConfigurationFilePath", "Tag"),
        ("LoadDefaultDBConfiguration", "DBConfigurationFilePath", "Data Logging"),
        ("LoadDefaultAlarmDBConfiguration", "AlarmDBConfigurationFilePath", "Alarm Logging"),
        ("LoadDefaultAlarmNotificationConfiguration", "AlarmNotificationConfigurationFilePath", "Alarm Notification"),
        ("LoadDefaultReportConfiguration", "ReportConfigurationFilePath", "Report"),
        ("LoadDefaultRecipeConfiguration", "RecipeConfigurationFilePath", "Recipe"),
        ("LoadDefaultDataRouteConfiguration", "DataRouteConfigurationFilePath", "Data Route"),
        ("LoadDefaultUDPBroadcastConfiguration", "UDPBroadcastConfigurationFilePath", "UDP Broadcast"),
        ("LoadDefaultUDPReceiveConfiguration", "UDPReceiveConfigurationFilePath", "UDP Receive"),
        ("LoadDefaultRemoteSCADAServersConfiguration", "RemoteSCADAHostServersConfigurationFilePath", "Remote SCADA Host"),
        ("LoadDefaultAEOPCServersConfiguration", "AEOPCServersConfigurationFilePath", "A&E OPC Servers")}

    Friend Function ValidateOptionsProps(getValue As Func(Of String, String)) As List(Of String())
        Dim [out] As New List(Of String())
        Try

            If IsOn(getValue, "RESTWebUseSSL") AndAlso Norm(getValue, "RESTWebCertWin") = "" Then
                [out].Add({"error", "REST/Web SSL is enabled, but no certificate is selected.", "RESTWebCertWin"})
            End If

            ' The broker certificate is inspected only when SSL is on and a certificate path is
            ' set. It is read as a PFX with its password, and is expected to be the server's own
            ' identity.
            If IsOn(getValue, "OASMQTTBrokerEnableSSL") AndAlso Norm(getValue, "MQTTCertFile") <> "" Then
                [out].AddRange(ValidateCertField(getValue, "MQTTCertFile", "MQTTPrivateKeyPassword", True,
                                                 CertExpectedRole.OwnServerIdentity, "OAS MQTT Broker certificate"))
            End If

            For Each ld In s_OptionsLoadDefaults
                If IsOn(getValue, ld.Item1) AndAlso Norm(getValue, ld.Item2) = "" Then
                    [out].Add({"error", $"Load Default {ld.Item3} Configuration is on, but no configuration file path is set — there's nothing to load on startup.", ld.Item2})
                End If
            Next
        Catch
        End Try
        Return [out]
    End Function

    ''' <summary>
    ''' Builds an inspection request from the configured paths and turns its findings into issues. A
    ''' blank certificate path returns no issues without inspecting anything.
    ''' </summary>
    Friend Function ValidateCertField(getValue As Func(Of String, String), pathKey As String, pwdKey As String,
                                      isPfx As Boolean, role As CertExpectedRole, label As String,
                                      Optional hostKey As String = "", Optional keyPathKey As String = "") As List(Of String())
        Dim [out] As New List(Of String())
        Try
            Dim certPath = Norm(getValue, pathKey)
            If certPath = "" Then Return [out]

            Dim spec As New CertInspectSpec()
            spec.CertPath = certPath
            spec.ExpectedRole = role

            If isPfx Then
                spec.SourceKind = CertSourceKind.Pfx
                ' The password is not trimmed, unlike other values, so its surrounding spaces are
                ' kept; a missing value becomes "".
                If pwdKey <> "" Then spec.Password = If(getValue(pwdKey), "")
            Else
                spec.SourceKind = CertSourceKind.PublicCert
                ' A non-PFX certificate becomes a PEM pair only when a key path property is named
                ' and has a value; otherwise it is treated as a public certificate alone.
                If keyPathKey <> "" Then
                    Dim keyPath = Norm(getValue, keyPathKey)
                    If keyPath <> "" Then
                        spec.SourceKind = CertSourceKind.PemPair
                        spec.KeyPath = keyPath
                    End If
                End If
            End If
            If hostKey <> "" Then spec.ExpectedHost = Norm(getValue, hostKey)

            Dim report = CertInspector.Inspect(spec)
            For Each f In report.Findings
                ' Info findings are dropped, Critical becomes an error, and every other severity
                ' becomes a warning. All issues point at the certificate path property, with the
                ' fix text appended when present.
                If f.Severity = CertSeverity.Info Then Continue For
                Dim level As String = If(f.Severity = CertSeverity.Critical, "error", "warning")
                Dim msg As String = $"{label}: {f.What}"
                If f.FirstFix <> "" Then msg &= " " & f.FirstFix
                [out].Add({level, msg, pathKey})
            Next
        Catch
        End Try
        Return [out]
    End Function

End Module
