Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit
Imports ZalreZo

''' <summary>
''' Data, alarms and the rest (jobs 35-40, 42, 43, 45, 46), in process through the engine's own
''' Shared classes. Containers that OASProcess.Init creates are created the same way when no
''' earlier test has done so.
''' </summary>
<Collection("Engine")>
Public Class DataAlarmTests

    Private Shared Function AddNotificationGroup(prefix As String, types As String(), values As Object()) As String
        If OASAlarmNotification.AlarmNotifications Is Nothing Then OASAlarmNotification.AlarmNotifications = New ClassAlarmNotifications
        Dim name = prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Success", OASAlarmNotification.SecureAddAlarmNotification("", "", name, True, True)(0))
        ' The engine's own CSV import sets a group's parameters the same way (CallDirectly, master override).
        Assert.Equal("Success", OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values("", "", types, values, name, 2, True, True)(0))
        Return name
    End Function

    ' Job 43: the webhook test of a notification group posts a sample alarm to each enabled endpoint.
    <Fact>
    Public Sub AlarmNotificationWebhookPostsToEndpoint()
        Dim port = FreePort()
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

    ' Job 35: a data logging group set up for SQLite connects to its database file and checks its
    ' table against the group's field map (the configuration's connection test and table check).
    <Fact>
    Public Sub DataLogGroupChecksSqliteTable()
        If OASDataLog.DBs Is Nothing Then OASDataLog.DBs = New ClassDBs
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

            Using conn As New System.Data.SQLite.SQLiteConnection("Data Source=" & file & ";")
                conn.Open()
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = "CREATE TABLE Readings (Stamp TEXT, ms INTEGER, flow REAL)"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            verify = db.VerifyTable()
            Assert.Equal("ok", CStr(Prop(verify, "status")))
        Finally
            OASDataLog.DBs.RemoveDB(name)
            System.Data.SQLite.SQLiteConnection.ClearAllPools()
            IO.File.Delete(file)
        End Try
    End Sub

    ' Job 37: data route is behind the licence: with a route group configured and no licence, a
    ' routing pass leaves the source values queued instead of routing them.
    <Fact>
    Public Sub DataRouteRefusedWithoutLicence()
        If OASDataRoute.DataRoutes Is Nothing Then OASDataRoute.DataRoutes = New ClassDataRoutes
        Dim name = "DAT_Route_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Success", OASDataRoute.SecureAddDataRoute("", "", name, True, True)(0))
        Dim raw As Object() = {"DAT.Route.Source", 1.5, True, Date.Now, 0}
        FENREVELClientTags.DataRouteRawValuesQueue.Enqueue(raw)
        Try
            OASDataRoute.DataRoutes.ProcessValues(True)
            Assert.Contains(raw, FENREVELClientTags.DataRouteRawValuesQueue)
        Finally
            OASDataRoute.DataRoutes.RemoveDataRoute(name)
            OASDataRoute.DataRoutes.ProcessValues(True)
        End Try
    End Sub

    ' Job 40: a report set to take its output folder from a tag gets the tag's value through the
    ' event-tag update the client tags hand each report.
    <Fact>
    Public Sub ReportTakesOutputPathFromTag()
        If OASReports.Reports Is Nothing Then OASReports.Reports = New ClassReports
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

        Dim refused = JalbeRaVersion.SecureUpdateOASVersion("nobody", "", {1, New Byte() {1}, New Byte() {2}, "oas-linux", "oas-update-linux"})
        Assert.Equal("Error", CStr(refused(0)))
        Assert.StartsWith("Invalid Security Access for updating version", CStr(refused(1)))
        Assert.False(JalbeRaVersion.StartUpdate)
    End Sub

    ' Job 45: without a licence file the licence is not loaded (features stay off), and until an
    ' administrator exists a caller without rights is refused.
    <Fact>
    Public Sub LicenceAndSecurityRefuse()
        Dim demo As Boolean
        Assert.False(OASLicense.LoadLicenseFile(demo))
        Assert.StartsWith("No license file", CStr(OASLicense.LoadErrors(0)))
        Assert.False(OASLicense.DataLog_License OrElse OASLicense.Recipe_License OrElse OASLicense.Report_License)

        Dim answer = OASDataLog.SecureTestDBConnection("nobody", "", "Any")
        Assert.Equal("error", answer(0))
        Assert.StartsWith("Invalid Security Access", answer(1))
    End Sub

    Private Shared Function Prop(o As Object, name As String) As Object
        Return o.GetType().GetProperty(name).GetValue(o)
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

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
