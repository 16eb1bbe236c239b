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

    ' Two alarm logging groups, one logging to SQLite, are made and set up, read back and saved with
    ' the engine's alarm logging configuration save, which loads back.
    <Fact>
    Public Sub TwoAlarmLoggingGroupsAreMadeReadBackAndSaved()
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim names = {"ALG_Sql_" & id, "ALG_Csv_" & id}
        Dim db = Path.Combine(Path.GetTempPath(), names(0) & ".db")
        Dim file = Path.Combine(OASSystem.configFilesDir, "alg" & id & ".AlarmLog")
        ' An administrator of a security configuration of its own signs the calls, as a REST session does.
        Dim oldSecurities = OASSecurity.Securities
        OASSecurity.Securities = New ClassSecurities
        OASSecurity.Securities.SetAdminUser("algadmin", "Alg-Admin-1")
        Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("algadmin")
        Try
            For Each name In names
                Assert.Equal("Success", OASAlarmLog.SecureAddAlarmDB("algadmin", pw, name, False, False)(0))
            Next
            Assert.Equal("Success", OASAlarmLog.SecureSetAlarmDB_Parameter_Values("algadmin", pw, {"LogToDB", "DBProvider", "DatabaseName", "TableName", "LoggingActive"},
                                                                                 {True, "SQLite", db, "Alarms", True}, names(0), 2, False, False)(0))
            Assert.Equal("Success", OASAlarmLog.SecureSetAlarmDB_Parameter_Values("algadmin", pw, {"LogToCSV", "AlarmGroups", "LoggingActive"},
                                                                                 {True, New Object() {"Plant"}, True}, names(1), 2, False, False)(0))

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

            Assert.Equal("Success", OASAlarmLog.SecureSaveAlarmDBConfiguration("algadmin", pw, file, False)(0))
            OASAlarmLog.AlarmDBs.RemoveDBs(names)
            Assert.Equal("Success", OASAlarmLog.SecureLoadAlarmDBConfiguration("algadmin", pw, file, False, False)(0))
            Assert.Equal(db, readBack())
        Finally
            OASSecurity.Securities = oldSecurities
            OASAlarmLog.AlarmDBs.RemoveDBs(names)
            IO.File.Delete(file)
        End Try
    End Sub
End Class
