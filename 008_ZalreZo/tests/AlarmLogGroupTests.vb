Imports System.IO
Imports Xunit
Imports ZalreZo

''' <summary>
''' Alarm logging groups on the engine started in this process (EngineFixture), made, read back and
''' saved through the engine's own calls that the REST routes use.
''' </summary>
<Collection("Engine")>
Public Class AlarmLogGroupTests
    Implements IClassFixture(Of EngineFixture)

    ' Two alarm logging groups, one logging to SQLite, are made and set up; an alarm reaches the SQLite
    ' group and is refused by the licence; both are read back and saved with the engine's alarm logging
    ' configuration save, which loads back.
    <Fact>
    Public Sub TwoAlarmLoggingGroupsAreMadeReadBackAndSaved()
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim names = {"ALG_Sql_" & id, "ALG_Csv_" & id}
        Dim db = Path.Combine(Path.GetTempPath(), names(0) & ".db")
        Dim file = Path.Combine(OASSystem.configFilesDir, "alg" & id & ".AlarmLog")
        Dim oldSecurities = OASSecurity.Securities
        Try
            ' Made and set up as the engine's own CSV import does (master override).
            For Each name In names
                Assert.Equal("Success", OASAlarmLog.SecureAddAlarmDB("", "", name, False, True)(0))
            Next
            Assert.Equal("Success", OASAlarmLog.SecureSetAlarmDB_Parameter_Values("", "", {"LogToDB", "DBProvider", "DatabaseName", "TableName", "LoggingActive", "IncludeSystemAlarm", "IncludeActiveAlarm", "MaxPriority"},
                                                                                 {True, "SQLite", db, "Alarms", True, True, True, 1000}, names(0), 2, False, True)(0))
            Assert.Equal("Success", OASAlarmLog.SecureSetAlarmDB_Parameter_Values("", "", {"LogToCSV", "AlarmGroups", "LoggingActive"},
                                                                                 {True, New Object() {"Plant"}, True}, names(1), 2, False, True)(0))

            ' Once runtime has started, an alarm reaches the SQLite group, which the licence refuses (no
            ' alarm logging licence).
            Assert.True(EngineFixture.WaitFor(Function() OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60))
            OASAlarms.PostAlarm("ALG_Alarm_" & id, "System", "System", 1, "alarm to log", True, 0)
            Assert.True(EngineFixture.WaitFor(Function()
                                                  SyncLock OASAlarms.colAlarms
                                                      Return OASAlarms.colAlarms.ContainsKey(names(0) & "_AlarmLogDB_NotLicensed")
                                                  End SyncLock
                                              End Function, 60))

            ' An administrator of a security configuration of its own reads and saves, as a REST session does.
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("algadmin", "Alg-Admin-1")
            Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("algadmin")
            ' Read back as the REST read does, the SQLite group's database file.
            Dim readBack = Function()
                               Dim read = OASAlarmLog.SecureGetAlarmLogProperties("algadmin", pw, "", 1, False, 1, True)
                               Assert.Equal("Success", CStr(read(0)))
                               Dim props = CType(read(1), String())
                               Dim groups = CType(read(2), Object()).Select(Function(g) CType(CType(g, Object())(1), Object())).ToList()
                               Assert.Contains(groups, Function(g) CStr(g(Array.IndexOf(props, "Name"))) = names(1))
                               Return CStr(groups.Single(Function(g) CStr(g(Array.IndexOf(props, "Name"))) = names(0))(Array.IndexOf(props, "DatabaseName")))
                           End Function
            Assert.Equal(db, readBack())

            OASAlarmLog.AlarmDBs.GetDB(names(0)).DBPassword = "alg pw"
            Assert.Equal("Success", OASAlarmLog.SecureSaveAlarmDBConfiguration("algadmin", pw, file, False)(0))
            OASAlarmLog.AlarmDBs.RemoveDBs(names)
            Assert.Equal("Success", OASAlarmLog.SecureLoadAlarmDBConfiguration("algadmin", pw, file, False, False)(0))
            Assert.Equal(db, readBack())
            Assert.Equal("alg pw", OASAlarmLog.AlarmDBs.GetDB(names(0)).DBPassword)
        Finally
            OASSecurity.Securities = oldSecurities
            OASAlarms.PostAlarm("ALG_Alarm_" & id, "System", "System", 1, "alarm to log", False, 0)
            OASAlarmLog.AlarmDBs.RemoveDBs(names)
            IO.File.Delete(file)
        End Try
    End Sub

    ' Renaming a group to the name of another group is refused; the renamed group stays under its own name.
    <Fact>
    Public Sub RenamingAGroupToAnExistingNameKeepsIt()
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim names = {"ALG_A_" & id, "ALG_B_" & id}
        Try
            For Each name In names
                Assert.Equal("Success", OASAlarmLog.SecureAddAlarmDB("", "", name, False, True)(0))
            Next
            OASAlarmLog.SecureSetAlarmDB_Parameter_Values("", "", {"Name"}, {names(1)}, names(0), 2, False, True)
            Assert.Equal(names(0), OASAlarmLog.AlarmDBs.GetDB(names(0)).Name)
            Assert.Equal(names(1), OASAlarmLog.AlarmDBs.GetDB(names(1)).Name)
        Finally
            OASAlarmLog.AlarmDBs.RemoveDBs(names)
        End Try
    End Sub

    ' The CSV import, as the REST import calls it, reads two quoted cells in a row, each holding the
    ' separator, and a blank last cell.
    <Fact>
    Public Sub CsvImportReadsQuotedCellsAndBlankLastCell()
        Dim name = "ALG_Imp_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim oldSecurities = OASSecurity.Securities
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("algadmin", "Alg-Admin-1")
            Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("algadmin")
            Dim lines = {"Logging Group Name,DB Server Name,Database Name,Table Name", name & ",""srv,1"",""db,2"","}
            Assert.Equal("Success", OASAlarmLog.SecureCSVImportAlarmDBs("algadmin", pw, lines, True)(0))
            Dim db = OASAlarmLog.AlarmDBs.GetDB(name)
            Assert.Equal("srv,1", db.DBServerName)
            Assert.Equal("db,2", db.DatabaseName)
        Finally
            OASSecurity.Securities = oldSecurities
            OASAlarmLog.AlarmDBs.RemoveDBs({name})
        End Try
    End Sub
End Class
