Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit
Imports ZalreZo

''' <summary>
''' Data, alarms and the rest (jobs 35-40, 42, 43, 45, 46), in process through the engine's own
''' Shared classes, behind the program's own start (EngineFixture: licence scanned, runtime on).
''' </summary>
<Collection("Engine")>
Public Class DataAlarmTests
    Implements IClassFixture(Of EngineFixture)

    Private Shared Function AddNotificationGroup(prefix As String, types As String(), values As Object()) As String
        Dim name = prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Success", OASAlarmNotification.SecureAddAlarmNotification("", "", name, True, True)(0))
        ' The engine's own CSV import sets a group's parameters the same way (CallDirectly, master override).
        Assert.Equal("Success", OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values("", "", types, values, name, 2, True, True)(0))
        Return name
    End Function

    ' Job 43: the webhook test of a notification group posts a sample alarm to each enabled endpoint.
    <Fact>
    Public Sub AlarmNotificationWebhookPostsToEndpoint()
        Dim port = EngineFixture.FreePort()
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/hook/")
            listener.Start()
            Dim received = Task.Run(Function()
                                        Dim ctx = listener.GetContext()
                                        Dim body = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                        ctx.Response.StatusCode = 200
                                        ctx.Response.Close()
                                        Return body
                                    End Function)
            Dim endpoints = $"[{{""Label"":""ops"",""Url"":""http://127.0.0.1:{port}/hook/"",""Format"":3,""Enabled"":true}}]"
            Dim name = AddNotificationGroup("DAT_Hook_", {"WebhookAlarms", "WebhookEndpoints"}, {True, endpoints})
            Try
                Dim result = OASAlarmNotification.localTestWebhookAlarmNotification(name, True)
                Assert.True(received.Wait(10000))
                Assert.Equal("Success", result(0))
                Assert.Contains("1 of 1 endpoint(s) succeeded.", result(1))
                Assert.Contains(name & " (test)", received.Result)
            Finally
                OASAlarmNotification.localRemoveAlarmNotificationProcess(name)
            End Try
        End Using
    End Sub

    ' Job 43: the e-mail test of a notification group goes out through the Limilabs client to the configured SMTP server.
    <Fact>
    Public Sub AlarmNotificationEmailReachesSmtpServer()
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim port = CType(server.LocalEndpoint, IPEndPoint).Port
        Dim dialog = Task.Run(Function() SmtpSession(server))
        Dim name = AddNotificationGroup("DAT_Mail_", {"EMailAlarms", "EMailFromAddress", "EMailToAddress", "EMailOutgoingMailServer", "EMailOutgoingPortNumber", "AlternateMailConnection"},
                                        {True, "engine@example.test", "ops@example.test", "127.0.0.1", port, True})
        Try
            Assert.Equal("Success", OASAlarmNotification.localTestEMailAlarmNotification(name, True)(0))
            Assert.True(dialog.Wait(15000))
            Assert.Contains("RCPT TO:<ops@example.test>", dialog.Result)
            Assert.Contains("Notification Group: " & name, dialog.Result)
        Finally
            server.Stop()
            OASAlarmNotification.localRemoveAlarmNotificationProcess(name)
        End Try
    End Sub

    ' Job 43: a resend over the alternate mail connection with the SSL3 option opens a TLS connection
    ' (its first byte a TLS handshake record) that a current mail server can answer.
    <Fact>
    Public Sub AlarmNotificationResendWithSsl3OptionStartsTls()
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim port = CType(server.LocalEndpoint, IPEndPoint).Port
        Dim hello = Task.Run(Function()
                                 Using client = server.AcceptTcpClient()
                                     Dim head(5) As Byte
                                     Return If(client.GetStream().ReadAtLeast(head, 6, False) = 6, head, Nothing)
                                 End Using
                             End Function)
        Dim name = AddNotificationGroup("DAT_Resend_", {"EMailFromAddress", "EMailOutgoingMailServer", "EMailOutgoingPortNumber", "AlternateMailConnection", "EmailSSL3", "EMailResend", "EMailResendToAddress"},
                                        {"engine@example.test", "127.0.0.1", port, True, True, True, "ops@example.test"})
        Try
            Dim resend = CType(Field(name, "m_HashTableEmailResend"), Dictionary(Of String, Object))
            SyncLock resend
                resend.Add("DAT_Resend", New ClassEMail("level high", "Plant", Date.UtcNow.AddHours(-1), True, False))
            End SyncLock
            Assert.True(hello.Wait(15000))
            Assert.Equal(CByte(&H16), hello.Result(0))
        Finally
            server.Stop()
            OASAlarmNotification.localRemoveAlarmNotificationProcess(name)
        End Try
    End Sub

    ' Job 43: a reply in the acknowledgement mailbox acknowledges the group's pending alarms when it
    ' comes from an address the alarm e-mails go to, not from anyone else.
    <Fact>
    Public Sub EMailAcknowledgementTakesTheRecipientsReplyOnly()
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim name = AddNotificationGroup("DAT_Ack_", {"EMailToAddress", "EMailEnableAcknowledge", "EMailIncomingMailServer", "EMailIncomingPortNumber", "EMailIncomingUsername", "EMailIncomingPassword"},
                                        {"ops@example.test", True, "127.0.0.1", CType(server.LocalEndpoint, IPEndPoint).Port, "ack", "ack"})
        Try
            Dim pending = CType(Field(name, "m_PreviousAlarmIDsSentForAck"), Dictionary(Of String, Object))
            SyncLock pending
                pending("DAT_Ack") = "DAT_Ack"
            End SyncLock
            For Each sender In {"visitor@example.test", "ops@example.test"}
                Dim accepted = server.AcceptTcpClientAsync()
                Assert.True(accepted.Wait(30000))
                Assert.Equal(1, pending.Count)
                Using client = accepted.Result
                    Pop3Session(client, sender)
                End Using
            Next
            Assert.True(EngineFixture.WaitFor(Function() pending.Count = 0, 10))
        Finally
            server.Stop()
            OASAlarmNotification.localRemoveAlarmNotificationProcess(name)
        End Try
    End Sub

    ' Job 36: the index of data log files buffered to disk outlives a restart: what was queued is
    ' loaded again at start-up (OASProcess.Init) and handed out oldest first.
    <Fact>
    Public Sub StoreAndForwardIndexSurvivesRestart()
        Dim dir = Path.Combine(Path.GetTempPath(), "dat_sf_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        Dim saved = FENREVELStoreAndForward.StoreDataLogBufferPathToUse
        FENREVELStoreAndForward.StoreDataLogBufferPathToUse = dir
        Try
            Dim before As New ClassBufferListForDisk()
            before.AddDataQueue("node1", "DataSrc_a.dlb")
            before.AddDataQueue("node1", "DataSrc_b.dlb")
            Dim after As New ClassBufferListForDisk()
            after.LoadDiskBufferFile()
            Assert.Equal("DataSrc_a.dlb", after.GetDataQueueFileName("node1", True))
            Assert.Equal("DataSrc_b.dlb", after.GetDataQueueFileName("node1", True))
            Assert.Equal("", after.GetDataQueueFileName("node1", True))
        Finally
            FENREVELStoreAndForward.StoreDataLogBufferPathToUse = saved
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' Job 35: with the engine started and runtime on, an active logging group for SQLite and CSV
    ' is refused by the scanned licence (no data logging licence): the group's send logs
    ' "Not Licensed"; no row reaches the table and no CSV file is written.
    <Fact>
    Public Sub DataLoggingRefusedWithoutLicence()
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_InRuntime AndAlso Not OASRuntime.m_FullyStopped, 60))
        Dim name = "DAT_Run_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim dir = Path.Combine(Path.GetTempPath(), name)
        Dim file = Path.Combine(dir, "log.db")
        Directory.CreateDirectory(dir)
        Sqlite(file, "CREATE TABLE Readings (DateAndTime TEXT, ms INTEGER, Flow REAL)")
        Assert.Equal("Success", OASDataLog.SecureAddDB("", "", name, True, True)(0))
        Try
            Assert.Equal("Success", OASDataLog.SecureSetDB_Parameter_Values("", "", {"LogToDB", "DBProvider", "DatabaseName", "TableName", "CreateAndVerifyTable", "LogToCSV", "PathForCSVFileName", "CSVFileName", "LoggingRate", "LoggingActive"},
                                                                            {True, "SQLite", file, "Readings", False, True, dir, "log", 1.0, True}, name, 2, False, True, True)(0))
            Assert.Equal("Success", OASDataLog.localAddDataLoggingField("Flow", "DAT.Run.Value", "Double", 0, name, True)(0))

            Assert.True(EngineFixture.WaitFor(Function() SystemError("DataLog", name, "License - 001").StartsWith("ClassDBRuntime: SendLogData: Not Licensed")))
            Assert.Equal(0L, CLng(Sqlite(file, "SELECT COUNT(*) FROM Readings")))
            Assert.Empty(Directory.GetFiles(dir, "*.csv"))
        Finally
            OASDataLog.DBs.RemoveDB(name)
            System.Data.SQLite.SQLiteConnection.ClearAllPools()
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' Job 35: a tag listed under two aliases in a narrow data change group (which the group's
    ' alias list allows) is still registered for monitoring by the group's runtime.
    <Fact>
    Public Sub DataChangeGroupMonitorsATagListedUnderTwoAliases()
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_InRuntime AndAlso Not OASRuntime.m_FullyStopped, 60))
        Dim name = "DAT_Alias_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim tag = name & ".Value"
        Assert.Equal("Success", OASDataLog.SecureAddDB("", "", name, True, True)(0))
        Try
            Assert.Equal("Success", OASDataLog.SecureSetDB_Parameter_Values("", "", {"LogToDB", "LoggingType", "LoggingActive"},
                                                                            {False, "DataChangeNarrow", True}, name, 2, False, True, True)(0))
            Assert.Equal("Success", OASDataLog.localAddDataLoggingTagAlias(tag, "First", name, True)(0))
            Assert.Equal("Success", OASDataLog.localAddDataLoggingTagAlias(tag, "Second", name, True)(0))
            Assert.True(EngineFixture.WaitFor(Function()
                                                  SyncLock OASDataLog.ListOfTagsForDBs
                                                      Return OASDataLog.ListOfTagsForDBs.ContainsKey(tag)
                                                  End SyncLock
                                              End Function))
        Finally
            OASDataLog.DBs.RemoveDB(name)
        End Try
    End Sub

    ' Job 35: a group's CSV file that exists but is empty (as a user or an interrupted start can
    ' leave it) gets the header and the group's row, as a new file would.
    <Fact>
    Public Sub CsvLogWritesIntoAnEmptyExistingFile()
        Dim dir = Path.Combine(Path.GetTempPath(), "DAT_Csv_" & Guid.NewGuid().ToString("N").Substring(0, 8)) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        File.WriteAllText(dir & "log.csv", "")
        Try
            Dim fields = {New ClassDBField("Flow", Nothing, ClassOASProperties.DataTypeDBTypes.IntegerData, 0, False)}
            ' One row of one field: five header slots (slot 2 = 1, rows, columns), then time and value.
            Dim values As Object() = {0, 0, 1, 1, 1, New Date(2026, 1, 2, 3, 4, 5), 45}
            Dim batch As New ClassCSVLogData("DAT_Csv", dir, "log", False, False, False, False, False, False, ",", True, "DateAndTime", False, "", False, "", False, "",
                                             fields, values, False, "", False, "", False, False, 0, False, "", False, True, False, ".csv", False, "yyyy-MM-dd", "HH:mm:ss")
            Dim lastWrite = Date.MinValue, lastRow = -1
            Assert.Equal(FileStateTypes.SuccesfulWrite, batch.WriteDataToFile(lastWrite, -1, lastRow))
            Assert.Equal({"DateAndTime,Flow", "2026-01-02 03:04:05,45"}, File.ReadAllLines(dir & "log.csv"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' Job 35: a batch of logged rows, one with an empty string value, reaches an SQLite table with
    ' every value in its own column (the data log's batch insert through its connection).
    <Fact>
    Public Sub BatchInsertKeepsColumnsAfterAnEmptyValue()
        Dim file = Path.Combine(Path.GetTempPath(), "DAT_Batch_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".db")
        Sqlite(file, "CREATE TABLE Readings (Flow REAL, Label TEXT, Level REAL)")
        Dim conn As New ClassSQLiteDatabaseConnection_45
        Try
            conn.Connect(New ClassDBConnectionProperties With {.Database = file})
            conn.DBTableComplete = "Readings"
            Dim cols As New List(Of TableColumn) From {New TableColumn("Flow", "Flow", ClassOASProperties.DataTypeDBTypes.DoubleFloatData),
                New TableColumn("Label", "Label", ClassOASProperties.DataTypeDBTypes.StringData), New TableColumn("Level", "Level", ClassOASProperties.DataTypeDBTypes.DoubleFloatData)}
            Assert.True(conn.InsertManyRecords(cols, New List(Of List(Of Object)) From {New List(Of Object) From {1.5, "", 2.5}}))
            Assert.Equal(2.5, CDbl(Sqlite(file, "SELECT Level FROM Readings")))
        Finally
            conn.CloseConnection()
            System.Data.SQLite.SQLiteConnection.ClearAllPools()
            IO.File.Delete(file)
        End Try
    End Sub

    ' Job 35: the data log's delete of rows older than a date, for an InfluxDB group, asks the
    ' server to delete only the points before that date.
    <Fact>
    Public Sub InfluxDeleteOfOldRowsKeepsNewerPoints()
        Dim port = EngineFixture.FreePort()
        Dim queries As New Concurrent.ConcurrentQueue(Of String)
        Using stopServer As New Threading.CancellationTokenSource()
            Dim http = DriverTestsB.Serve(port, Function(m, p, b)
                                                    queries.Enqueue(WebUtility.UrlDecode(b))
                                                    Return "{""results"":[{""statement_id"":0}]}"
                                                End Function, stopServer.Token)
            Dim purge As New ClassDBConnDelete_45("DAT_Influx", "plant", "Host=127.0.0.1;Port=" & port, ClassEnumerations_45.DBProviderTypes_45.InfluxDB,
                                                  "DELETE FROM [Readings] WHERE [DateAndTime] < '2026-01-01 00:00:00'", False, False, "", "")
            stopServer.Cancel()
            http.Close()
        End Using
        Dim delete = queries.First(Function(q) q.StartsWith("q=DELETE", StringComparison.OrdinalIgnoreCase))
        Assert.Contains("WHERE time <", delete, StringComparison.OrdinalIgnoreCase)
    End Sub

    ' Job 35: a data logging group set up for SQLite connects to its database file and checks its
    ' table against the group's field map (the configuration's connection test and table check).
    <Fact>
    Public Sub DataLogGroupChecksSqliteTable()
        Dim name = "DAT_Log_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim file = Path.Combine(Path.GetTempPath(), name & ".db")
        Assert.Equal("Success", OASDataLog.SecureAddDB("", "", name, True, True)(0))
        Try
            Assert.Equal("Success", OASDataLog.SecureSetDB_Parameter_Values("", "", {"LogToDB", "DBProvider", "DatabaseName", "TableName", "UseDateAndTimeField", "DateTimeFieldName", "CreateAndVerifyTable"},
                                                                            {True, "SQLite", file, "Readings", True, "Stamp", True}, name, 2, False, True, True)(0))
            Assert.Equal("Success", OASDataLog.localAddDataLoggingField("Flow", "Plant.Flow.Value", "Double", 0, name, True)(0))
            Dim db = OASDataLog.DBs.GetDB(name)
            Assert.Equal("ok", db.TestConnection()(0))

            Dim verify = db.VerifyTable()
            Assert.Equal("warning", CStr(Prop(verify, "status")))
            Assert.Equal({"Stamp", "ms", "Flow"}, CType(Prop(verify, "missing"), String()))

            Sqlite(file, "CREATE TABLE Readings (Stamp TEXT, ms INTEGER, flow REAL)")
            verify = db.VerifyTable()
            Assert.Equal("ok", CStr(Prop(verify, "status")))
        Finally
            OASDataLog.DBs.RemoveDB(name)
            System.Data.SQLite.SQLiteConnection.ClearAllPools()
            IO.File.Delete(file)
        End Try
    End Sub

    ' Job 35: the connection test of a MySQL data logging group whose user name holds a ";" gets
    ' as far as the connect (refused here: nothing listens on the port).
    <Fact>
    Public Sub DataLogMySqlTestConnectionTakesUserWithSemicolon()
        Dim name = "DAT_My_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Success", OASDataLog.SecureAddDB("", "", name, True, True)(0))
        Try
            Assert.Equal("Success", OASDataLog.SecureSetDB_Parameter_Values("", "", {"LogToDB", "DBProvider", "DBServerName", "mySQLPort", "DatabaseName", "DBUserName", "DBPassword"},
                                                                            {True, "mySQL", "127.0.0.1", EngineFixture.FreePort(), "plant", "ops;line1", "pw"}, name, 2, False, True, True)(0))
            Dim result = OASDataLog.DBs.GetDB(name).TestConnection()
            Assert.Equal("error", result(0))
            Assert.Contains("Unable to connect", result(1))
        Finally
            OASDataLog.DBs.RemoveDB(name)
        End Try
    End Sub

    ' Job 35: a Redshift logging connection whose Data API can't be reached (no cloud service
    ' here) ends in ErrorOpeningDB, so the group backs off and opens again later.
    <Fact>
    Public Sub RedshiftConnectToUnreachableServiceFails()
        Dim conn As New ClassRedshiftDatabaseConnection_45()
        conn.Connect(New ClassDBConnectionProperties() With {.Cluster = "plant", .Database = "dev", .UserId = "ops", .AccessKeyId = "key", .SecretAccessKey = "secret", .AmazonRegion = "us-east-1"})
        Assert.Equal(ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB, conn.State)
    End Sub

    ' Job 35: the narrow-table value field name of a data logging group, sent through the REST
    ' update, reaches the group.
    <Fact>
    Public Sub DataLogRestUpdateSetsNarrowValueFieldName()
        Dim name = "DAT_Narrow_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim old = OASSecurity.Securities
        Assert.Equal("Success", OASDataLog.SecureAddDB("", "", name, True, True)(0))
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("datrest", "DatRest-1")
            Dim res = CType(CalraRen.DataLogControllerCore.UpdateGroup(New WebRESTSession("datrest", "DatRest-1"), name,
                                                                        New CalraRen.Messages.DataLog With {.DataChangeValueFieldName = "Reading"}), Microsoft.AspNetCore.Mvc.ObjectResult)
            Assert.Equal("OK", CType(res.Value, CalraRen.Messages.Response).status)
            Assert.Equal("Reading", OASDataLog.DBs.GetDB(name).DataChangeValueFieldName)
        Finally
            OASSecurity.Securities = old
            OASDataLog.DBs.RemoveDB(name)
        End Try
    End Sub

    ' Job 35: the data logging groups' CSV import, as the REST import calls it, goes on past a row
    ' whose port cell is empty and a quoted last cell followed by a space; the later rows are applied.
    <Fact>
    Public Sub DataLogCsvImportGoesOnPastAnEmptyPortCell()
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim names = {"DAT_ImpA_" & id, "DAT_ImpB_" & id, "DAT_ImpC_" & id}
        Dim old = OASSecurity.Securities
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("datimp", "DatImp-1")
            Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("datimp")
            Dim lines = {"Logging Group Name,SQL Server Port,Database Name", names(0) & ",,dbA", names(1) & ",1434,""dbB"" ", names(2) & ",1435,dbC"}
            Dim result = OASDataLog.SecureCSVImportDBs("datimp", pw, lines, True)
            Assert.StartsWith("Errors in Rows:1" & vbCrLf, result(1))
            Assert.NotNull(OASDataLog.DBs.GetDB(names(1)))
            Assert.Equal(1435, OASDataLog.DBs.GetDB(names(2)).SQLServerPort)
            Assert.Equal("dbC", OASDataLog.DBs.GetDB(names(2)).DatabaseName)
        Finally
            OASSecurity.Securities = old
            For Each name In names
                OASDataLog.DBs.RemoveDB(name)
            Next
        End Try
    End Sub

    ' Job 35: the tag block of a narrow group in the CSV import with fields ends in a blank line, as a
    ' file's trailing newline gives; the group still gets its tags.
    <Fact>
    Public Sub DataLogCsvImportTakesTagBlockEndingInBlankLine()
        Dim name = "DAT_ImpTags_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim old = OASSecurity.Securities
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("datimp", "DatImp-1")
            Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("datimp")
            Dim values As Object() = {New String() {"Logging Group Name,Logging Type", name & ",DataChangeNarrow"}, name, New String() {"Tag,Alias", "Plant.Flow.Value,Flow", ""}}
            Assert.Equal("Success", OASDataLog.SecureCSVImportDBsWithFields("datimp", pw, values, True, Nothing, False)(0))
            Assert.Equal({"Plant.Flow.Value", "Flow"}, OASDataLog.DBs.GetDB(name).DataChangeTagsWithAlias)
        Finally
            OASSecurity.Securities = old
            OASDataLog.DBs.RemoveDB(name)
        End Try
    End Sub

    ' Job 35: adding several fields to a data logging group with fewer tag names than field names
    ' is reported as an error, not as a success.
    <Fact>
    Public Sub AddingFieldsWithTooFewTagNamesIsAnError()
        Dim name = "DAT_Fields_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Success", OASDataLog.SecureAddDB("", "", name, True, True)(0))
        Try
            Assert.Equal("Error", OASDataLog.localAddDataLoggingFields({"Flow", "Level"}, {"Plant.Flow.Value"}, {"Double", "Double"}, {0, 0}, name, True)(0))
        Finally
            OASDataLog.DBs.RemoveDB(name)
        End Try
    End Sub

    ' Job 38: a data logging read by a caller whom no field's trend history is open to (security not
    ' set up yet) is answered at once with the access error, not after the read's 10-minute wait.
    <Fact>
    Public Sub DataLoggingReadWithoutTrendAccessIsAnsweredWithTheAccessError()
        Dim name = "DAT_Read_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim old = OASSecurity.Securities
        Assert.Equal("Success", OASDataLog.SecureAddDB("", "", name, True, True)(0))
        Try
            OASSecurity.Securities = New ClassSecurities
            Dim read = Task.Run(Function() OASTrends.SecureGetDataLoggingData("", "", name, Date.Now.AddHours(-1), Date.Now))
            Assert.True(read.Wait(TimeSpan.FromSeconds(60)))
            Assert.Equal(New Object() {"Error", "Invalid Security Access for the Data Logging Group fields"}, read.Result)
        Finally
            OASSecurity.Securities = old
            OASDataLog.DBs.RemoveDB(name)
        End Try
    End Sub

    ' Job 45: the users CSV as the export writes it (password left blank) imports back; a row whose
    ' security group the engine refuses is listed as an error row and not counted as updated.
    <Fact>
    Public Sub UsersCsvImportListsARowWhoseValueIsRefused()
        Dim file = Path.Combine(OASSystem.configFilesDir, "FENREVEL.Security")
        Dim kept = If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
        Dim old = OASSecurity.Securities
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("datcsv", "DatCsv-1")
            Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("datcsv")
            Assert.Equal("Success", OASUsers.SecureAddUser("datcsv", pw, "datcsvop")(0))
            Dim rows = OASUsers.SecureGetCSVUserStrings("datcsv", pw)
            Assert.Equal("Success", rows(0))
            Dim lines = {OASUsers.CSVUserHeaderString(), rows.Single(Function(r) r.StartsWith("datcsv,")), "datcsvop,,Bad*Group,,,,,Last Column"}
            Assert.Equal({"Error", "Errors in Rows:2" & vbCrLf & "0 Security Users Added " & vbCrLf & "1 Security Users Updated"},
                         OASUsers.SecureCSVImportUsers("datcsv", pw, lines))
        Finally
            OASSecurity.Securities = old
            If kept Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllBytes(file, kept)
        End Try
    End Sub

    ' Job 37: data route is behind the licence: once a route group is configured, the engine's
    ' routing pass reports it is not licensed and leaves the source values queued.
    <Fact>
    Public Sub DataRouteRefusedWithoutLicence()
        Dim name = "DAT_Route_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Success", OASDataRoute.SecureAddDataRoute("", "", name, True, True)(0))
        Dim raw As Object() = {"DAT.Route.Source", 1.5, True, Date.Now, 0}
        Try
            Assert.True(EngineFixture.WaitFor(Function() SystemError("Data Route", "License", "Error").StartsWith("Data Route is not licensed")))
            FENREVELClientTags.DataRouteRawValuesQueue.Enqueue(raw)
            OASDataRoute.DataRoutes.ProcessValues(True)
            Assert.Contains(raw, FENREVELClientTags.DataRouteRawValuesQueue)
        Finally
            OASDataRoute.DataRoutes.RemoveDataRoute(name)
            OASDataRoute.DataRoutes.ProcessValues(True)
        End Try
    End Sub

    ' Job 37: a route group whose name holds the CSV delimiter is exported quoted, and importing
    ' that export finds the group again instead of splitting its name.
    <Fact>
    Public Sub DataRouteCsvImportTakesQuotedGroupName()
        Dim name = "DAT_Route_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ModuleCommon.CSVDelimiter & " Tank A"
        Dim old = OASSecurity.Securities
        Assert.Equal("Success", OASDataRoute.SecureAddDataRoute("", "", name, True, True)(0))
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("datroute", "DatRoute-1")
            Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("datroute")
            Dim export = OASDataRoute.SecureGetCSVDataRouteStrings("datroute", pw, True)
            Assert.Equal("Success", export(0))
            Dim row = export.Skip(1).Single(Function(l) l.Contains(name))
            Assert.Equal("Success", OASDataRoute.SecureCSVImportDataRoutes("datroute", pw, {OASDataRoute.CSVDataRouteHeaderString(), row}, True)(0))
        Finally
            OASSecurity.Securities = old
            OASDataRoute.DataRoutes.RemoveDataRoute(name)
        End Try
    End Sub

    ' Job 37: the field rows of a route group are imported when the lines end with a blank line,
    ' and a row whose first field is empty brings in no field.
    <Fact>
    Public Sub DataRouteCsvImportWithFieldsTakesRowsAroundBlankLine()
        Dim name = "DAT_Route_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim old = OASSecurity.Securities
        Assert.Equal("Success", OASDataRoute.SecureAddDataRoute("", "", name, True, True)(0))
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("datroute", "DatRoute-1")
            Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("datroute")
            Dim fields As String() = {"Destination Tag,Use Source Tag,Source Tag,Source Value,Source Value Data Type,Delay Time",
                                      "DAT.Dest.Value,1,DAT.Src.Value,0,Double,0",
                                      ",1,DAT.Other.Value,0,Double,0",
                                      ""}
            OASDataRoute.SecureCSVImportDataRoutesWithFields("datroute", pw, New Object() {New String() {OASDataRoute.CSVDataRouteHeaderString()}, name, fields}, True, Nothing, False)
            Dim field = Assert.Single(OASDataRoute.DataRoutes.GetDataRoute(name).DataRouteFields)
            Assert.Equal("DAT.Dest.Value", field.DestinationTag)
            Assert.Equal("DAT.Src.Value", field.SourceTag)
        Finally
            OASSecurity.Securities = old
            OASDataRoute.DataRoutes.RemoveDataRoute(name)
        End Try
    End Sub

    ' Job 40: a report set to take its output folder from a tag gets the tag's value through the
    ' event-tag update the client tags hand each report.
    <Fact>
    Public Sub ReportTakesOutputPathFromTag()
        Dim name = "DAT_Rep_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Success", OASReports.SecureAddReport("", "", name, ModuleCommon.NewStartInstanceGUID, True)(0))
        Try
            Assert.Equal("Success", OASReports.SecureSetReport_Parameter_Values("", "", {"OutputPath", "UseTagValueForOutputPath", "TagForOutputPath"},
                                                                               {"/srv/reports", True, "Plant.ReportDir.Value"}, name, 2, True, ModuleCommon.NewStartInstanceGUID)(0))
            Dim report = OASReports.Reports.GetReport(name)
            report.DBEventTagUpdate("OPCSystemsClassReport_TagForOutputPathXX_" & name, "/srv/night", True, Date.Now)
            Assert.Equal("/srv/night", report.OutputPath)
        Finally
            OASReports.Reports.RemoveReport(name)
        End Try
    End Sub

    ' Job 40: renaming a report to the name of another report is refused; both stay under their own names.
    <Fact>
    Public Sub RenamingAReportToAnExistingNameKeepsIt()
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim names = {"DAT_RepA_" & id, "DAT_RepB_" & id}
        Try
            For Each name In names
                Assert.Equal("Success", OASReports.SecureAddReport("", "", name, ModuleCommon.NewStartInstanceGUID, True)(0))
            Next
            OASReports.SecureSetReport_Parameter_Values("", "", {"Name"}, {names(1)}, names(0), 2, True, ModuleCommon.NewStartInstanceGUID)
            Assert.Equal(names(0), OASReports.Reports.GetReport(names(0)).Name)
            Assert.Equal(names(1), OASReports.Reports.GetReport(names(1)).Name)
        Finally
            OASReports.Reports.RemoveReports(names)
        End Try
    End Sub

    ' Job 39: renaming a recipe to the name of another recipe is refused; both stay under their own names.
    <Fact>
    Public Sub RenamingARecipeToAnExistingNameKeepsIt()
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim names = {"DAT_RecA_" & id, "DAT_RecB_" & id}
        Try
            For Each name In names
                Assert.Equal("Success", OASRecipes.SecureAddRecipe("", "", name, True, True)(0))
            Next
            OASRecipes.SecureSetRecipe_Parameter_Values("", "", {"Name"}, {names(1)}, names(0), 2, True, True)
            Assert.Equal(names(0), OASRecipes.Recipes.GetRecipe(names(0)).Name)
            Assert.Equal(names(1), OASRecipes.Recipes.GetRecipe(names(1)).Name)
        Finally
            OASRecipes.Recipes.RemoveRecipes(names)
        End Try
    End Sub

    ' Job 40: a CSV import of reports lists a row with an empty Execution Rate as an error row and
    ' goes on; a row whose last column is empty is imported with that column empty.
    <Fact>
    Public Sub ReportCsvImportGoesOnPastAnEmptyExecutionRate()
        OASSecurity.Securities.SetAdminUser("repadmin", "RepAdmin1")
        Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("repadmin")
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim names = {"DAT_CsvA_" & id, "DAT_CsvB_" & id, "DAT_CsvC_" & id}
        Try
            Dim result = OASReports.SecureCSVImportReports("repadmin", pw, {"Report Name,Execution Rate,Filter Type",
                                                                           names(0) & ",30,CurrentDay",
                                                                           names(1) & ",,CurrentDay",
                                                                           names(2) & ",60,"}, ModuleCommon.NewStartInstanceGUID)
            Assert.Equal("Error", result(0))
            Assert.StartsWith("Errors in Rows:2" & vbCrLf, result(1))
            Assert.Equal(30, OASReports.Reports.GetReport(names(0)).ExecutionRate)
            Dim last = OASReports.Reports.GetReport(names(2))
            Assert.Equal(60, last.ExecutionRate)
            Assert.Equal(ClassReport.FilterTypes.None, last.FilterType)
        Finally
            OASReports.Reports.RemoveReports(names)
        End Try
    End Sub

    ' Job 40: loading a report configuration file that is not there is an error and keeps the
    ' reports already loaded.
    <Fact>
    Public Sub LoadingAMissingReportFileKeepsTheReports()
        Dim name = "DAT_Rep_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Success", OASReports.SecureAddReport("", "", name, ModuleCommon.NewStartInstanceGUID, True)(0))
        Try
            Assert.Equal("Error", OASReports.SecureLoadReportConfiguration("", "", name & "_missing", True, ModuleCommon.NewStartInstanceGUID)(0))
            Assert.Equal(name, OASReports.Reports.GetReport(name).Name)
        Finally
            OASReports.Reports.RemoveReport(name)
        End Try
    End Sub

    ' Job 43: the CSV export of notification groups writes the incoming mail password in its column.
    <Fact>
    Public Sub NotificationCsvExportHoldsIncomingPassword()
        Dim name = AddNotificationGroup("DAT_Csv_", {"EMailIncomingMailServer", "EMailIncomingPassword"}, {"pop.example.test", "InPw77"})
        Try
            Dim row = OASAlarmNotification.localGetCSVAlarmNotificationStringsProcess().Single(Function(l) l.Contains(name))
            Assert.Contains(",InPw77,", row)
        Finally
            OASAlarmNotification.localRemoveAlarmNotificationProcess(name)
        End Try
    End Sub

    ' Job 46: the engine reads how the updater (part 001) ended from the UpdateStatus.txt it writes in
    ' the engine's folder; a status line after a failure replaces it. The update itself needs a user
    ' allowed to update the version.
    <Fact>
    Public Sub VersionUpdateStatusAndAccess()
        Dim status = OASSystem.baseDir & "UpdateStatus.txt"
        Try
            File.WriteAllLines(status, {"2026-12-15 10:00:00.000 Starting update.", "Failure: Update Failed - View System Status for cause of failure."})
            JalbeRaVersion.ReadUpdateStatus()
            Assert.True(JalbeRaVersion.VersionUpdateFailure)
            Assert.False(JalbeRaVersion.VersionUpdateSuccess)
            Assert.Equal(2, JalbeRaVersion.VersionUpdateList.Count)

            File.AppendAllLines(status, {"Success:"})
            JalbeRaVersion.ReadUpdateStatus()
            Assert.True(JalbeRaVersion.VersionUpdateSuccess)
            Assert.False(JalbeRaVersion.VersionUpdateFailure)
        Finally
            File.Delete(status)
            JalbeRaVersion.ReadUpdateStatus()
        End Try

        BeforeAnAdministrator(Sub()
                                  Dim refused = JalbeRaVersion.SecureUpdateOASVersion("nobody", "", {1, New Byte() {1}, New Byte() {2}, "oas-linux", "oas-update-linux"})
                                  Assert.Equal("Error", CStr(refused(0)))
                                  Assert.StartsWith("Invalid Security Access for updating version", CStr(refused(1)))
                              End Sub)
        Assert.False(JalbeRaVersion.StartUpdate)
    End Sub

    ' Job 45: without a licence file the licence is not loaded; the start-up scan leaves the engine in
    ' its time-limited developer mode with the features off. Until an administrator exists a
    ' caller without rights is refused.
    <Fact>
    Public Sub LicenceAndSecurityRefuse()
        Dim demo As Boolean
        Assert.False(OASLicense.LoadLicenseFile(demo))
        Assert.StartsWith("No license file", CStr(OASLicense.LoadErrors(0)))
        Assert.True(OASLicense.LicenseScanned AndAlso OASLicense.DeveloperLicense)
        Assert.False(OASLicense.DataLog_License OrElse OASLicense.Recipe_License OrElse OASLicense.Report_License)

        BeforeAnAdministrator(Sub()
                                  Dim answer = OASDataLog.SecureTestDBConnection("nobody", "", "Any")
                                  Assert.Equal("error", answer(0))
                                  Assert.StartsWith("Invalid Security Access", answer(1))
                              End Sub)
    End Sub

    ' Job 45: the audit trail viewer asked for entries up to a time returns those at or before it, though
    ' the day's file ends with more entries after that time than the viewer reads back.
    <Fact>
    Public Sub AuditViewerRangeReturnsEntriesBeforeLaterOnes()
        Dim id = "DAT_Audit_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim upTo = DateTime.UtcNow.AddHours(1).Ticks
        AuditTrail.RecordEntryForced(New AuditEntry With {.TimestampUtcTicks = upTo, .User = "test", .TargetType = "Tag", .TargetName = id})
        For n = 1 To 30
            AuditTrail.RecordEntryForced(New AuditEntry With {.TimestampUtcTicks = upTo + TimeSpan.TicksPerHour, .User = "test", .TargetType = "Tag", .TargetName = id & "_later"})
        Next
        AuditTrail.Flush()
        Assert.Contains("""" & id & """", AuditTrail.BuildJsonForViewer(5, 0, upTo))
    End Sub

    ' Job 45: a certificate signing request for an organisation whose name holds a comma is made,
    ' with that name in its subject.
    <Fact>
    Public Sub CsrTakesAnOrganisationNameWithAComma()
        Dim old = OASSecurity.Securities
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("datcsr", "DatCsr-1")
            Dim req As New CalraRen.CertCsrRequest With {.commonName = "plant.example.test", .organization = "Acme, Inc."}
            Dim res = CType(CType(CalraRen.CertControllerCore.GenerateCsr(New WebRESTSession("datcsr", "DatCsr-1"), req, True), Microsoft.AspNetCore.Mvc.ObjectResult).Value, CalraRen.CertCsrResult)
            Assert.True(res.ok, res.message)
            Dim csr = System.Security.Cryptography.X509Certificates.CertificateRequest.LoadSigningRequestPem(res.csrPem, System.Security.Cryptography.HashAlgorithmName.SHA256)
            Assert.Contains(csr.SubjectName.EnumerateRelativeDistinguishedNames(), Function(r) r.GetSingleElementType().Value = "2.5.4.10" AndAlso r.GetSingleElementValue() = "Acme, Inc.")
        Finally
            OASSecurity.Securities = old
        End Try
    End Sub

    ' Job 26: a Snowflake private key asked for at a relative path is written inside the engine's ConfigFiles folder.
    <Fact>
    Public Sub SnowflakeKeyAtARelativePathIsWrittenInConfigFiles()
        Dim folder = "DAT_Keys_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim res = CalraRen.SnowflakeControllerCore.GenerateKey(New CalraRen.Messages.SnowflakeKeyRequest With {.writeToPath = Path.Combine(folder, "sf.p8")})
        Try
            Assert.True(res.ok, res.errorText)
            Assert.Equal(Path.GetFullPath(Path.Combine(OASSystem.configFilesDir, folder, "sf.p8")), res.writtenToPath)
            Assert.StartsWith("-----BEGIN", File.ReadAllText(res.writtenToPath))
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            If Directory.Exists(Path.Combine(OASSystem.configFilesDir, folder)) Then Directory.Delete(Path.Combine(OASSystem.configFilesDir, folder), True)
        End Try
    End Sub

    ' Job 41: a version 1 alarm packet (13 entries an alarm) reaches a client in either format with
    ' every alarm whole, and no acknowledging user read from the next alarm.
    <Fact>
    Public Sub Version1AlarmPacketReachesClientWhole()
        Dim packet As New List(Of Object) From {1, "0", 0, 2, 0}
        For Each id In {"DAT_V1_A", "DAT_V1_B"}
            packet.AddRange(New Object() {id, "High", "Plant", 10, "level high", True, False, 0, 5.0, Nothing, Date.Now, Nothing, Nothing})
        Next
        For Each binary In {True, False}
            Dim client As New ClassAlarmDataSendThread With {.UseProtobuf = binary}
            client.SetAlarmTypes({"High"})
            client.SetUser("", True)
            client.AddRawData(packet.ToArray())
            Dim sent As Object = Nothing
            Assert.True(client.queueSyncMessages.TryDequeue(sent))
            If binary Then
                Dim alarms = CType(sent, BrilaRel.Alarm_Packet).Alarms
                Assert.Equal({"DAT_V1_A", "DAT_V1_B"}, alarms.Select(Function(a) a.AlarmID))
                Assert.All(alarms, Sub(a) Assert.True(String.IsNullOrEmpty(a.AckedUser)))
            Else
                Dim rows = CType(sent, Object())
                Assert.Equal(2, CInt(rows(3)))
                Assert.Equal("DAT_V1_A", CStr(rows(5)))
                Assert.Equal("DAT_V1_B", CStr(rows(5 + 13)))
            End If
        Next
    End Sub

    ' Job 41: an active alarm with a time delay, acknowledged directly and with a time stamp offset of
    ' two hours, is raised once its delay is over with the offset in its time and no cleared time.
    <Fact>
    Public Sub DelayedDirectlyAckedAlarmTakesTimeStampOffset()
        Dim id = "DAT_Delay_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim MakeEvent = Function(active As Boolean) New ClassAlarmToProcess(id, "High", "Plant", 10, "level high", "", active, 5.0, Date.Now, 1, True, False,
                                                                            0, 0, 0, 0, 0, 0, 0, 0, "", "", "", 2, 4.0, "", "", False, Date.Now)
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60))
        Dim delayed = MakeEvent(True)
        SyncLock OASAlarms.AlarmsToProcessQueue
            OASAlarms.AlarmsToProcessQueue.Enqueue(delayed)
        End SyncLock
        Try
            Assert.True(EngineFixture.WaitFor(Function()
                                                  SyncLock OASAlarms.colAlarms
                                                      Return OASAlarms.colAlarms.ContainsKey(id)
                                                  End SyncLock
                                              End Function, 30))
            Dim alarm As ClassAlarm
            SyncLock OASAlarms.colAlarms
                alarm = CType(OASAlarms.colAlarms(id), ClassAlarm)
            End SyncLock
            Assert.True(alarm.Active)
            Assert.Equal(delayed.GetDateTime.AddHours(2), alarm.AlarmDateTime)
            Assert.Equal(New DateTime, alarm.ClearedDateTime)
        Finally
            SyncLock OASAlarms.AlarmsToProcessQueue
                OASAlarms.AlarmsToProcessQueue.Enqueue(MakeEvent(False))
            End SyncLock
        End Try
    End Sub

    ''' <summary>The message of the engine's active system error of that type, group and category, or "".</summary>
    Private Shared Function SystemError(type As String, group As String, category As String) As String
        SyncLock OASLogs.m_SystemErrors
            Dim groups As Dictionary(Of String, Dictionary(Of String, ClassSystemError)) = Nothing
            Dim categories As Dictionary(Of String, ClassSystemError) = Nothing
            Dim found As ClassSystemError = Nothing
            If OASLogs.m_SystemErrors.TryGetValue(type, groups) AndAlso groups.TryGetValue(group, categories) AndAlso
               categories.TryGetValue(category, found) AndAlso found.IsError Then Return found.Message
        End SyncLock
        Return ""
    End Function

    Private Shared Function Sqlite(file As String, sql As String) As Object
        Using conn As New System.Data.SQLite.SQLiteConnection("Data Source=" & file & ";")
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Runs the action under a new security configuration without an administrator (as
    ''' before set-up), then puts the engine's own back.</summary>
    Private Shared Sub BeforeAnAdministrator(action As Action)
        Dim old = OASSecurity.Securities
        OASSecurity.Securities = New ClassSecurities
        Try
            action()
        Finally
            OASSecurity.Securities = old
        End Try
    End Sub

    Private Shared Function Prop(o As Object, name As String) As Object
        Return o.GetType().GetProperty(name).GetValue(o)
    End Function

    ''' <summary>A private field of the notification group of that name.</summary>
    Private Shared Function Field(group As String, member As String) As Object
        Return GetType(ClassAlarmNotification).GetField(member, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(OASAlarmNotification.AlarmNotifications.colNotifications(group))
    End Function

    ''' <summary>A POP3 mailbox for one session, holding one reply from the sender that says "ACK FROM USER".</summary>
    Private Shared Sub Pop3Session(client As TcpClient, sender As String)
        Dim mail = "From: " & sender & vbCrLf & "To: engine@example.test" & vbCrLf & "Subject: Re: alarm" & vbCrLf & vbCrLf & "ACK FROM USER"
        Using stream = client.GetStream(), reader As New StreamReader(stream, Encoding.ASCII), writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            writer.WriteLine("+OK ready")
            Do
                Dim line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                Select Case line.Split(" "c)(0).ToUpperInvariant()
                    Case "CAPA" : writer.WriteLine("+OK" & vbCrLf & "USER" & vbCrLf & "UIDL" & vbCrLf & ".")
                    Case "STAT" : writer.WriteLine("+OK 1 " & mail.Length)
                    Case "UIDL" : writer.WriteLine("+OK" & vbCrLf & "1 m1" & vbCrLf & ".")
                    Case "RETR" : writer.WriteLine("+OK" & vbCrLf & mail & vbCrLf & ".")
                    Case "QUIT" : writer.WriteLine("+OK") : Exit Do
                    Case Else : writer.WriteLine("+OK")
                End Select
            Loop
        End Using
    End Sub

    ''' <summary>A loopback SMTP server for one session; returns what the client sent.</summary>
    Private Shared Function SmtpSession(server As TcpListener) As String
        Dim log As New StringBuilder()
        Using client = server.AcceptTcpClient(), stream = client.GetStream(),
              reader As New StreamReader(stream, Encoding.ASCII), writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            writer.WriteLine("220 localhost")
            Dim inData = False
            Do
                Dim line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                log.AppendLine(line)
                If inData Then
                    If line = "." Then inData = False : writer.WriteLine("250 queued")
                    Continue Do
                End If
                Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                Select Case verb
                    Case "EHLO", "HELO" : writer.WriteLine("250 localhost")
                    Case "DATA" : inData = True : writer.WriteLine("354 end with .")
                    Case "QUIT" : writer.WriteLine("221 bye") : Exit Do
                    Case Else : writer.WriteLine("250 OK")
                End Select
            Loop
        End Using
        Return log.ToString()
    End Function
End Class
