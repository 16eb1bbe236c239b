Imports System.IO
Imports Xunit
Imports ZalreZo

''' <summary>
''' The engine's configuration jobs in-process: options, tag configuration and its CSV form, the data
''' logging configuration, each saved and loaded by the engine's own code in a temporary folder.
''' </summary>
<Collection("Engine")>
Public Class ConfigTests

    ' The shared lists and containers that OASProcess.Init makes before it loads any configuration.
    Private Shared Sub EngineState()
        If OASTags.BaseGroup Is Nothing Then
            OASSystem.WinOS = OperatingSystem.IsWindows()
            OASSystem.LinuxOS = OperatingSystem.IsLinux()
            OASLists.SetupLists()
            OASTags.SetParameterStrings()
            OASTags.BaseGroup = New ClassGroup("Base", Nothing)
        End If
        If OASUDI.m_UDIDriverSDK Is Nothing Then OASUDI.m_UDIDriverSDK = New ClassDriverInterfaceSDK
        If OASDataLog.DBs Is Nothing Then OASDataLog.DBs = New ClassDBs
    End Sub

    ' Runs the action with baseDir and configFilesDir in a new temporary folder, as Init lays them out.
    Private Shared Sub InTempDirs(action As Action(Of String))
        EngineState()
        Dim oldBase = OASSystem.baseDir, oldConfig = OASSystem.configFilesDir
        Dim dir = Path.Combine(Path.GetTempPath(), "cfg008-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        OASSystem.baseDir = dir
        OASSystem.configFilesDir = dir & "ConfigFiles"
        Directory.CreateDirectory(OASSystem.configFilesDir)
        Try
            action(dir)
        Finally
            OASSystem.baseDir = oldBase
            OASSystem.configFilesDir = oldConfig
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' Runs the action under a security configuration with an admin and the Default group's EnableAll
    ' (blank = no admin yet), then puts the process's own back.
    Private Shared Sub WithSecurity(admin As Boolean, action As Action)
        Dim oldSecurities = OASSecurity.Securities, oldEnableAll = ModuleCommon.SecurityEnableAll
        OASSecurity.Securities = New ClassSecurities
        Try
            If admin Then
                OASSecurity.Securities.SetAdminUser("cfgadmin", "Cfg-Admin-1")
                OASSecurity.Securities.GetSecurity("Default").EnableAll = True
            End If
            action()
        Finally
            OASSecurity.Securities = oldSecurities
            ModuleCommon.SecurityEnableAll = oldEnableAll
        End Try
    End Sub

    Private Shared Function NewTag(prefix As String) As String
        Dim name = prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim result = OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Value", name & ",Value,42"}, Nothing, False, False, True, "")
        Assert.Equal("Success", result(0))
        Return name
    End Function

    Private Shared Function TagValue(name As String) As Object
        Dim tag As ClassTag = Nothing
        SyncLock OASTags.m_Tags
            If OASTags.m_Tags.ContainsKey(name) Then tag = OASTags.m_Tags(name)
        End SyncLock
        Return If(tag Is Nothing, Nothing, tag.Value.Value)
    End Function

    <Fact>
    Public Sub OptionsSaveAndLoadKeepAChangedOption()
        InTempDirs(Sub(dir)
                       Dim before = OASRuntime.m_StartRuntimeDelay
                       Dim file = Path.Combine(OASSystem.configFilesDir, OEMSettings.OEM_OptionsFile)
                       Try
                           OASRuntime.m_StartRuntimeDelay = before + 7
                           OASOptions.localSaveOptions()
                           Dim saved = IO.File.ReadAllBytes(file)
                           OASRuntime.m_StartRuntimeDelay = before
                           Assert.Equal("Success", OASOptions.localLoadOptions()(0))
                           Assert.Equal(before + 7, OASRuntime.m_StartRuntimeDelay)
                           ' Saved again, the file is the same: every option was read back into its own place.
                           OASOptions.localSaveOptions()
                           Assert.Equal(saved, IO.File.ReadAllBytes(file))
                       Finally
                           OASRuntime.m_StartRuntimeDelay = before
                       End Try
                   End Sub)
    End Sub

    <Fact>
    Public Sub TagConfigurationSaveAndLoadBringBackARemovedTag()
        InTempDirs(Sub(dir)
                       Dim name = NewTag("CfgSave")
                       Assert.Equal("Success", OASTags.localSaveConfiguration("cfgsave", False, False, True)(0))
                       Assert.Equal("Success", OASTags.SecureRemoveTag("", "", name, "", True, True)(0))
                       Assert.Null(TagValue(name))
                       Assert.Equal("Success", OASTags.SecureLoadConfiguration("", "", "cfgsave", True, True)(0))
                       Assert.Equal(42.0, CDbl(TagValue(name)))
                   End Sub)
    End Sub

    <Fact>
    Public Sub TagsExportedAsCsvImportBack()
        InTempDirs(Sub(dir)
                       Dim name = NewTag("CfgCsv")
                       WithSecurity(True, Sub()
                                              Dim rows = OASTags.SecureGetCSVTagStrings("cfgadmin", "", Nothing, True)
                                              Assert.Equal("Success", rows(0))
                                              ' The CSV file as the REST export writes it: the header, then the rows.
                                              Dim lines = rows.Skip(1).Prepend(CStr(OASTags.CSVHeaderString()(0))).ToArray()
                                              Assert.Equal("Success", OASTags.SecureRemoveTag("", "", name, "", True, True)(0))
                                              ' The import adds the tag back; it reports three exported columns it can't read back
                                              ' (System Counter, Siemens Data Type, OPCUA IdType: ClassParameter's text for them).
                                              Assert.Contains("1 Tags Added", OASTags.localProcessCSVImport("", "", lines, Nothing, False, False, True, "")(1))
                                          End Sub)
                       Assert.Equal(42.0, CDbl(TagValue(name)))
                   End Sub)
    End Sub

    <Fact>
    Public Sub DataLoggingConfigurationSaveAndLoad()
        InTempDirs(Sub(dir)
                       Dim before = OASDataLog.DBs
                       Try
                           OASDataLog.DBs = New ClassDBs
                           Assert.True(OASDataLog.DBs.AddDB(New ClassDB("CfgLog")))
                           WithSecurity(True, Sub()
                                                  Dim file = OASSystem.configFilesDir & Path.DirectorySeparatorChar & "cfglog.DataLog"
                                                  Assert.Equal("Success", OASDataLog.SecureSaveDBConfiguration("cfgadmin", "", file, True)(0))
                                                  OASDataLog.DBs = New ClassDBs
                                                  Assert.Equal("Success", OASDataLog.SecureLoadDBConfiguration("cfgadmin", "", "cfglog", True, False)(0))
                                              End Sub)
                           Assert.Equal({"CfgLog"}, OASDataLog.DBs.GetDBNames())
                       Finally
                           OASDataLog.DBs = before
                       End Try
                   End Sub)
    End Sub

    ' The file name forms a tag configuration load takes: "\name" under baseDir, "ConfigFiles\name"
    ' and a plain name under configFilesDir; a blank name or the bare folder name is refused.
    <Fact>
    Public Sub TagConfigurationFileNameForms()
        InTempDirs(Sub(dir)
                       NewTag("CfgPath")
                       Assert.Equal("Success", OASTags.localSaveConfiguration("cfgpath", False, False, True)(0))
                       File.Copy(OASSystem.configFilesDir & Path.DirectorySeparatorChar & "cfgpath.Tags", dir & "cfgbase.Tags")
                       For Each form In {"cfgpath", "ConfigFiles\cfgpath", "ConfigFiles/cfgpath.Tags", "\cfgbase"}
                           Assert.Equal(form & ": Success", form & ": " & String.Join("|", OASTags.SecureLoadConfiguration("", "", form, True, True)))
                       Next
                       ' The shipped default file, by the path the engine loads at start.
                       Directory.CreateDirectory(dir & "DemoFiles")
                       File.Copy(Path.Combine(AppContext.BaseDirectory, "DemoFiles", "DemoTags.Tags"), Path.Combine(dir, "DemoFiles", "DemoTags.Tags"))
                       Assert.Equal("Success", OASTags.SecureLoadConfiguration("", "", OASTags.m_TagConfigurationFilePath, True, True)(0))
                       Assert.Equal(42.0, CDbl(TagValue("Static")))
                       Assert.Equal(ClassParameter.ParameterSourceType.Simulation, CType(OASTags.m_Tags("Ramp"), ClassTag).Value.ParameterSource)
                       Assert.Equal("Cannot Load Tag Configuration, File Name is Blank", OASTags.SecureLoadConfiguration("", "", "", True, True)(1))
                       Assert.Equal("Cannot Save Tag Configuration, File Name is not specified", OASTags.SecureSaveConfiguration("", "", "ConfigFiles", False, True)(1))
                       WithSecurity(True, Sub() Assert.Equal("Success", OASTags.SecureSaveConfiguration("cfgadmin", "", "ConfigFiles\cfgsaved.Tags", False, True)(0)))
                   End Sub)
    End Sub

    ' Until an admin exists, saving the tag configuration and the CSV export are refused.
    <Fact>
    Public Sub WithoutSecurityAccessSaveAndExportAreRefused()
        InTempDirs(Sub(dir)
                       WithSecurity(False, Sub()
                                               Assert.StartsWith("Invalid Security Access", OASTags.SecureSaveConfiguration("", "", OASSystem.configFilesDir & Path.DirectorySeparatorChar & "cfgno.Tags", False, True)(1))
                                               Assert.StartsWith("Invalid Security Access", OASTags.SecureGetCSVTagStrings("", "", Nothing, True)(1))
                                           End Sub)
                       Assert.False(File.Exists(OASSystem.configFilesDir & Path.DirectorySeparatorChar & "cfgno.Tags"))
                   End Sub)
    End Sub
End Class
