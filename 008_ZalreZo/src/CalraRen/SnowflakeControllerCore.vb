' Serves the Snowflake settings screen. GetPresets lists the stock column maps, and GenerateDdl
' turns a column map into CREATE TABLE SQL after normalising its field types. GenerateKey makes an
' RSA key pair and either returns the private key or writes it under the engine's ConfigFiles
' folder. Connect runs ConnectAsync synchronously. ConnectAsync adds checks to a
' SnowflakeCapabilities report in a fixed order (configuration, private key, streaming endpoint)
' and returns at the first failure with a summary. Add and DescribeHostFailure build the report
' entries and the messages shown to the operator.
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports ToolboxVB
Imports ZalreZo.CalraRen.Messages


Namespace CalraRen

''' <summary>
''' Snowflake column map presets, landing table DDL, key pair generation and
''' connection testing.
''' </summary>
Friend Class SnowflakeControllerCore

    ''' <summary>
    ''' The named, ready-to-use column maps for a streaming target.
    ''' </summary>
    Friend Shared Function GetPresets() As Object
        Dim Presets As New List(Of Object)
        For Each Name As String In SnowflakeColumnContracts.PresetNames
            Dim Source As String = SnowflakeColumnContracts.PresetByName(Name)
            ' A map that fails to parse is still listed, with a columnCount of 0, so a bad preset
            ' does not hide the others.
            Dim Columns As JArray = SnowflakeColumnContracts.ParseColumns(Source)
            Presets.Add(New With {.name = Name,
                                  .title = TitleFor(Name),
                                  .columnCount = If(Columns Is Nothing, 0, Columns.Count),
                                  .columnMap = Source})
        Next
        Return Presets
    End Function

    Private Shared Function TitleFor(Name As String) As String
        ' The match ignores case, so "ISA95Lite" gives "ISA-95 Lite". Unknown names, and Nothing,
        ' are returned unchanged.
        Select Case (If(Name, "")).ToLowerInvariant()
            Case "default" : Return "Default"
            Case "isa95lite" : Return "ISA-95 Lite"
            Case Else : Return Name
        End Select
    End Function

    ''' <summary>
    ''' Builds the SQL that creates the landing table a column map writes into.
    ''' </summary>
    Friend Shared Function GenerateDdl(Request As SnowflakeDdlRequest) As Object
        ' A null request gets a SQL comment in place of DDL, so the caller always receives a ddl
        ' string.
        If Request Is Nothing Then Return New With {.ddl = "-- No request.", .columnCount = 0}
        Dim Columns As JArray = SnowflakeColumnContracts.ParseColumns(Request.columnMap)
        'Build the landing table from the types that would actually be chosen.
        If Columns IsNot Nothing Then SnowflakeColumnContracts.NormaliseFieldTypes(Columns)
        ' Missing lists the parts of database, schema and table that the request left out. It is
        ' computed apart from the DDL.
        Return New With {.ddl = SnowflakeDdlGenerator.GenerateCreateTableDDL(Columns,
                                                                             Request.database,
                                                                             Request.schemaName,
                                                                             Request.table),
                         .columnCount = If(Columns Is Nothing, 0, Columns.Count),
                         .missing = SnowflakeDdlGenerator.MissingTargetParts(Request.database,
                                                                              Request.schemaName,
                                                                              Request.table)}
    End Function

    ''' <summary>
    ''' Creates a key pair for a Snowflake user, returning the public key for
    ''' assignment and the private key either to disk or back to the operator.
    ''' </summary>
    Friend Shared Function GenerateKey(Request As SnowflakeKeyRequest) As SnowflakeKeyResult
        Dim Result As New SnowflakeKeyResult
        If Request Is Nothing Then
            Result.errorText = "No request was supplied."
            Return Result
        End If

        Dim Bits As Integer = Request.keySizeBits
        ' Zero or a negative size falls back to a 2048-bit key.
        If Bits <= 0 Then Bits = 2048

        Try
            Dim Pair As SnowflakeKeyPair = SnowflakeKeyPairGenerator.Generate(Bits, If(Request.passphrase, ""))

            Result.publicKeyPem = Pair.PublicKeyPem
            Result.fingerprint = Pair.Fingerprint
            Result.alterUserStatement = Pair.AlterUserStatement(If(Request.user, ""))
            Result.encrypted = Pair.Encrypted
            Result.keySizeBits = Pair.KeySizeBits

            ' A blank or whitespace-only path means the private key goes back in the response and
            ' is never written to disk. The two outcomes are exclusive.
            Dim [to] As String = (If(Request.writeToPath, "")).Trim()
            If [to].Length > 0 Then
                'The key is kept inside the engine's ConfigFiles folder; a relative path is taken from there.
                Dim Root As String = Path.GetFullPath(OASSystem.configFilesDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                ' The root always ends with a separator, so a sibling such as ConfigFilesX cannot
                ' pass the prefix test. GetFullPath collapses "..", so "../x.p8" lands above the
                ' root and is refused. An absolute path replaces the root in Path.Combine and must
                ' still fall inside it.
                [to] = Path.GetFullPath(Path.Combine(Root, [to]))
                ' This exception is caught by the first handler below and is reported in errorText
                ' rather than thrown to the caller.
                If Not [to].StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then Throw New UnauthorizedAccessException("The key must be written inside " & Root)
                Dim Folder As String = Path.GetDirectoryName([to])
                If Not String.IsNullOrEmpty(Folder) AndAlso Not Directory.Exists(Folder) Then
                    Directory.CreateDirectory(Folder)
                End If
                File.WriteAllText([to], Pair.PrivateKeyPem)
                Result.writtenToPath = [to]
            Else
                Result.privateKeyPem = Pair.PrivateKeyPem
            End If
            ' Set last, so any failure above leaves ok False, with only errorText and whatever
            ' fields were filled before it.
            Result.ok = True
        Catch ex As UnauthorizedAccessException
            Result.errorText = "The engine is not permitted to write to that path:  " & ex.Message
        Catch ex As IOException
            Result.errorText = "The key could not be written:  " & ex.Message
        Catch ex As Exception
            Result.errorText = ex.Message
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Tests a set of Snowflake connection details and returns what was found.
    ''' </summary>
    Friend Shared Function Connect(Probe As SnowflakeProbe) As SnowflakeCapabilities
        ' Blocks the calling thread until the async probe finishes. ConfigureAwait(False) inside
        ' means the continuation does not need this thread.
        Return ConnectAsync(Probe).GetAwaiter().GetResult()
    End Function

    Private Shared Function Blank(Value As String) As Boolean
        Return String.IsNullOrWhiteSpace(Value)
    End Function

    Private Shared Sub Add(Report As SnowflakeCapabilities,
                           Name As String,
                           State As String,
                           Detail As String)
        Dim Entry As New SnowflakeCheck
        Entry.name = Name
        Entry.state = State
        ' Keeps detail non-null, so every check serialises with a string.
        Entry.detail = If(Detail, "")
        Report.checks.Add(Entry)
    End Sub

    Private Shared Function DescribeHostFailure(Result As SnowflakeResponse) As String
        ' Checked in order: a network fault wins over a denial, which wins over not-found.
        ' TransportError must be non-null, because its Length is read.
        If Result.TransportError.Length > 0 Then
            Return "Could not reach Snowflake: " & Result.TransportError &
                   ".  Check the Account Identifier and any firewall or proxy between here and Snowflake."
        End If
        If Result.Denied Then
            Return "Snowflake rejected the credential.  For a key pair, confirm the public key is " &
                   "registered against this user with ALTER USER, and that the clock on this machine is correct.  " &
                   "For a token, confirm it has not expired."
        End If
        If Result.NotFound Then
            Return "Snowpipe Streaming is not available on this account, or the Account Identifier is wrong.  " &
                   "It should be the ORGNAME-ACCOUNTNAME form, not a URL and not the legacy account locator."
        End If
        ' The fallback for any other failure includes the response's own description.
        Return "Could not resolve the streaming endpoint: " & Result.Describe()
    End Function

    Private Shared Async Function ConnectAsync(Probe As SnowflakeProbe) _
                                               As Task(Of SnowflakeCapabilities)
        Dim Report As New SnowflakeCapabilities
        Report.userAgent = SnowflakeConstants.UserAgent

        ' A null probe yields a report with one failed "request" check and no configuration check.
        If Probe Is Nothing Then
            Add(Report, "request", "failed", "No connection details were supplied.")
            Report.summary = "No connection details were supplied."
            Return Report
        End If

        'Checks the properties before connecting, so a first-time user sees the
        'field that is missing.
        Dim Missing As New List(Of String)
        ' A host override is enough on its own in place of an Account Identifier.
        If Blank(Probe.accountIdentifier) AndAlso Blank(Probe.accountHostOverride) Then
            Missing.Add("Account Identifier")
        End If
        ' Any authType containing "Programmatic", in any letter case, selects token auth.
        ' Everything else, including a blank value, is treated as a key pair.
        Dim ProgrammaticToken As Boolean = String.Equals(If(Probe.authType, ""),
                                                         "Programmatic_x_Access_x_Token",
                                                         StringComparison.OrdinalIgnoreCase) OrElse
                                           If(Probe.authType, "").IndexOf("Programmatic",
                                                                          StringComparison.OrdinalIgnoreCase) >= 0

        If ProgrammaticToken Then
            If Blank(Probe.programmaticAccessToken) Then Missing.Add("Programmatic Access Token")
        Else
            ' A key pair needs either inline PEM or a key file path, plus a user. For example, a
            ' blank user and a blank key gives "Missing: Private Key, User".
            If Blank(Probe.privateKeyPem) AndAlso Blank(Probe.privateKeyPath) Then Missing.Add("Private Key")
            If Blank(Probe.user) Then Missing.Add("User")
        End If

        ' All missing fields are gathered before returning, so the operator sees them in one
        ' message.
        If Missing.Count > 0 Then
            Add(Report, "configuration", "failed", "Missing: " & String.Join(", ", Missing))
            Report.summary = "Fill in " & String.Join(", ", Missing) & " before testing the connection."
            Return Report
        End If
        Add(Report, "configuration", "ok", "")

        ' Stays Nothing for token auth. The client below takes the token string instead.
        Dim Jwt As SnowflakeJwtBuilder = Nothing
        If Not ProgrammaticToken Then
            Try
                Jwt = New SnowflakeJwtBuilder(Probe.accountIdentifier,
                                              Probe.user,
                                              Probe.privateKeyPem,
                                              Probe.privateKeyPath,
                                              Probe.privateKeyPassphrase)
                ' Building a token here makes an unreadable key, a wrong passphrase or a bad path
                ' show up as a "private key" failure before any network call.
                Jwt.Token()
                Add(Report, "private key", "ok", "")
            Catch ex As Exception
                Add(Report, "private key", "failed", ex.Message)
                Report.summary = ex.Message
                Return Report
            End Try
        Else
            Add(Report, "private key", "skipped", "Using a programmatic access token.")
        End If

        Dim type As ClassOASProperties.SnowflakeAuthTypes =
            If(ProgrammaticToken, ClassOASProperties.SnowflakeAuthTypes.Programmatic_x_Access_x_Token,
                                  ClassOASProperties.SnowflakeAuthTypes.Key_x_Pair_x_JWT)

        ' The JWT builder and the token are both passed in; which one is used depends on type.
        Using Client As New SnowflakeRestClient(Probe.accountIdentifier,
                                                Probe.accountHostOverride,
                                                Probe.ingestHostOverride,
                                                type,
                                                If(Probe.programmaticAccessToken, ""),
                                                ClassOASProperties.SnowflakeCompressionTypes.Gzip,
                                                30000,
                                                Jwt)
            ' Recorded before the network call, so the resolved host appears in the report even
            ' when the probe fails.
            Report.accountHost = Client.AccountHost

            'Resolving the streaming endpoint reaches the account and exercises
            'the credential.
            Dim Result As SnowflakeResponse = Await Client.DiscoverIngestHostAsync().ConfigureAwait(False)
            ' A single successful endpoint lookup marks the account both reachable and
            ' authenticated.
            If Result.Success Then
                Report.reachable = True
                Report.authenticated = True
                Report.ingestHost = Client.IngestHost
                Add(Report, "streaming endpoint", "ok", "Snowpipe Streaming is available on this account.")
            Else
                ' A response that arrives but is denied still counts as reachable. Only a
                ' transport error marks it unreachable.
                Report.reachable = (Result.TransportError.Length = 0)
                Add(Report, "streaming endpoint", If(Result.Denied, "denied", "failed"), Result.Describe())
                Report.summary = DescribeHostFailure(Result)
                Return Report
            End If
        End Using

        ' On full success summary is never assigned here, and the checks list tells the outcome.
        Return Report
    End Function

End Class

End Namespace
