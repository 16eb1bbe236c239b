Imports System.IO
Imports Xunit
Imports ZalreZo

''' <summary>
''' Configurations saved and loaded by the name "ConfigFiles\x", the form the configuration clients
''' send, through the engine's own save and load (EngineFixture): data logging and alarm logging.
''' </summary>
<Collection("Engine")>
Public Class ConfigFileNameTests
    Implements IClassFixture(Of EngineFixture)

    <Fact>
    Public Sub DataLogAndAlarmLogSavedAndLoadedByConfigFilesName()
        Dim name = "ConfigFiles\cfn" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim file = OASSystem.configFilesDir & Path.DirectorySeparatorChar & name.Substring(12) ' where both are kept
        Dim outside = OASSystem.baseDir & name.Substring(12) & ".DataLog"
        Dim dbs = OASDataLog.DBs, alarmDBs = OASAlarmLog.AlarmDBs, securities = OASSecurity.Securities
        Dim lastLog = OASDataLog.m_LastUsedDBConfigurationFilePath, lastAlarm = OASAlarmLog.m_LastUsedAlarmDBConfigurationFilePath
        Try
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("cfnadmin", "Cfn-Admin-1")
            Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("cfnadmin")
            OASDataLog.DBs = New ClassDBs
            Assert.True(OASDataLog.DBs.AddDB(New ClassDB("CfnLog")))
            OASAlarmLog.AlarmDBs = New ClassAlarmDBs
            Assert.Equal({"Success"}, OASDataLog.SecureSaveDBConfiguration("cfnadmin", pw, name & ".DataLog", True))
            Assert.Equal({"Success"}, OASAlarmLog.SecureSaveAlarmDBConfiguration("cfnadmin", pw, name & ".AlarmLog", True))
            OASDataLog.DBs = New ClassDBs
            Dim saved = OASAlarmLog.AlarmDBs
            Assert.Equal({"Success"}, OASDataLog.SecureLoadDBConfiguration("cfnadmin", pw, name & ".DataLog", True, False))
            Assert.Equal({"Success"}, OASAlarmLog.SecureLoadAlarmDBConfiguration("cfnadmin", pw, name & ".AlarmLog", True, False))
            Assert.Equal({"CfnLog"}, OASDataLog.DBs.GetDBNames())
            ' Asked by a user, a load reads a file of ConfigFiles only.
            IO.File.Copy(file & ".DataLog", outside)
            Assert.Equal("Error", OASDataLog.SecureLoadDBConfiguration("cfnadmin", pw, outside, True, False)(0))
            ' No alarm logging group can be made yet: the empty configuration is read back from its file.
            Assert.NotSame(saved, OASAlarmLog.AlarmDBs)
            Assert.Equal(file & ".AlarmLog", OASAlarmLog.m_LastUsedAlarmDBConfigurationFilePath)
        Finally
            OASSecurity.Securities = securities
            OASDataLog.DBs = dbs
            OASAlarmLog.AlarmDBs = alarmDBs
            OASDataLog.m_LastUsedDBConfigurationFilePath = lastLog
            OASAlarmLog.m_LastUsedAlarmDBConfigurationFilePath = lastAlarm
            For Each ext In {".DataLog", ".AlarmLog"}
                IO.File.Delete(file & ext)
            Next
            IO.File.Delete(outside)
        End Try
    End Sub
End Class
