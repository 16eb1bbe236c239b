Imports System.IO
Imports Xunit
Imports ZalreZo

''' <summary>
''' The engine's configuration jobs on the engine started in this process (EngineFixture): options, tag
''' configuration and its CSV form, the data logging configuration, each saved and loaded by the
''' engine's own code in its own ConfigFiles folder under names of their own, deleted after each test.
''' A tag configuration is loaded as an operator does: runtime stopped through its request, then
''' started again; the configuration saved first is loaded last, so the engine keeps its tags.
''' </summary>
<Collection("Engine")>
Public Class ConfigTests
    Implements IClassFixture(Of EngineFixture), IDisposable

    Private ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Written As New List(Of String)

    ' A file in the engine's ConfigFiles folder, named for this test and deleted after it, with its backup.
    Private Function ConfigFile(name As String) As String
        Written.Add(OASSystem.configFilesDir & Path.DirectorySeparatorChar & name)
        Return Written.Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Written
            File.Delete(f)
            File.Delete(f & "_Backup") ' the copy a tag configuration save keeps
        Next
    End Sub

    ' Stops runtime through its request, runs the action once it is fully stopped, then starts
    ' runtime again and waits until it runs.
    Private Shared Sub WhileStopped(action As Action)
        Assert.True(Running())
        Assert.Equal({"Success"}, OASRuntime.localStopRuntime())
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_FullyStopped))
        Try
            action()
        Finally
            OASRuntime.localStartRuntime()
            Assert.True(Running())
        End Try
    End Sub

    Private Shared Function Running() As Boolean
        Return EngineFixture.WaitFor(Function() OASRuntime.m_InRuntime AndAlso Not OASRuntime.m_FullyStopped AndAlso OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60)
    End Function

    ' The credential a caller presents for the admin "cfgadmin" of WithSecurity.
    Private Shared AdminPassword As String

    ' Runs the action under a security configuration of its own, with the admin "cfgadmin" or (blank)
    ' no admin yet, then puts the engine's own back.
    Private Shared Sub WithSecurity(admin As Boolean, action As Action)
        Dim oldSecurities = OASSecurity.Securities
        OASSecurity.Securities = New ClassSecurities
        Try
            If admin Then
                OASSecurity.Securities.SetAdminUser("cfgadmin", "Cfg-Admin-1")
                AdminPassword = OASSecurity.Securities.GetEncryptedPasswordForUser("cfgadmin")
            End If
            action()
        Finally
            OASSecurity.Securities = oldSecurities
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
        Dim before = OASRuntime.m_StartRuntimeDelay
        Dim file = Path.Combine(OASSystem.configFilesDir, OEMSettings.OEM_OptionsFile)
        Dim kept = If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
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
            If kept Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllBytes(file, kept)
        End Try
    End Sub

    ' The saved configuration holds every tag of the engine, so loading it back brings back the removed
    ' tag and leaves the others as they were. While runtime runs the load is refused.
    <Fact>
    Public Sub TagConfigurationSaveAndLoadBringBackARemovedTag()
        Dim name = NewTag("CfgSave")
        ConfigFile("cfgsave" & Id & ".Tags")
        Assert.Equal("Success", OASTags.localSaveConfiguration("cfgsave" & Id, False, False, False)(0))
        Assert.Equal("Success", OASTags.SecureRemoveTag("", "", name, "", True, True)(0))
        Assert.Null(TagValue(name))
        Assert.True(Running())
        Assert.Equal("Cannot Load Tag Configuration while in Runtime Mode", OASTags.SecureLoadConfiguration("", "", "cfgsave" & Id, True, True)(1))
        WhileStopped(Sub()
                         Assert.Equal("Success", OASTags.SecureLoadConfiguration("", "", "cfgsave" & Id, False, True)(0))
                         Assert.Equal(42.0, CDbl(TagValue(name)))
                     End Sub)
    End Sub

    <Fact>
    Public Sub TagsExportedAsCsvImportBack()
        Dim name = NewTag("CfgCsv")
        WithSecurity(True, Sub()
                               Dim rows = OASTags.SecureGetCSVTagStrings("cfgadmin", AdminPassword, Nothing, True)
                               Assert.Equal("Success", rows(0))
                               ' The CSV file as the REST export writes it: the header, then the tag's row.
                               Dim lines = {CStr(OASTags.CSVHeaderString()(0)), rows.Single(Function(r) r.StartsWith(name & ","))}
                               Assert.Equal("Success", OASTags.SecureRemoveTag("", "", name, "", True, True)(0))
                               ' The import adds the tag back.
                               Assert.Contains("1 Tags Added", OASTags.localProcessCSVImport("", "", lines, Nothing, False, False, True, "")(1))
                           End Sub)
        Assert.Equal(42.0, CDbl(TagValue(name)))
    End Sub

    <Fact>
    Public Sub DataLoggingConfigurationSaveAndLoad()
        Dim before = OASDataLog.DBs, lastUsed = OASDataLog.m_LastUsedDBConfigurationFilePath
        Try
            OASDataLog.DBs = New ClassDBs
            Assert.True(OASDataLog.DBs.AddDB(New ClassDB("CfgLog") With {.DBPassword = "cfg pw"}))
            WithSecurity(True, Sub()
                                   Assert.Equal("Success", OASDataLog.SecureSaveDBConfiguration("cfgadmin", AdminPassword, ConfigFile("cfglog" & Id & ".DataLog"), True)(0))
                                   OASDataLog.DBs = New ClassDBs
                                   Assert.Equal("Success", OASDataLog.SecureLoadDBConfiguration("cfgadmin", AdminPassword, "cfglog" & Id, True, False)(0))
                               End Sub)
            Assert.Equal({"CfgLog"}, OASDataLog.DBs.GetDBNames())
            Assert.Equal("cfg pw", OASDataLog.DBs.GetDB("CfgLog").DBPassword)
        Finally
            OASDataLog.DBs = before
            OASDataLog.m_LastUsedDBConfigurationFilePath = lastUsed
        End Try
    End Sub

    ' An alarm log's tag options are listed as the data flow reads them: {"in", kind, tag}.
    <Fact>
    Public Sub AlarmLogConfigTagReferencesNameDirectionKindAndTag()
        Dim log As New ClassAlarmDB("CfgAlarmLog") With {.UseTagValueToActivateLogging = True, .TagForActivateLogging = "CfgOn.Value"}
        Assert.Equal({"in", "activate", "CfgOn.Value"}, log.GetConfigTagReferences().Single())
    End Sub

    ' The TagID setting is shown for a tag whose data source is Value: one alternative of its
    ' visibility rule holds.
    <Fact>
    Public Sub TagIdSettingIsShownForAValueTag()
        Dim rule = New ClassOASProperties().GetDefaultTagConfig(OASVersion.VersionNumber).First(Function(p) p.PropName = "Value_TagID").PropBinding
        Assert.Contains(rule.Substring(8).Split("|"c), Function(alt) alt.Split("&"c).All(Function(t) t.Trim() = "Value_ParameterSource.Value"))
    End Sub

    ' The file name forms a tag configuration load takes: "\name" under baseDir, "ConfigFiles\name"
    ' and a plain name under configFilesDir; a blank name or the bare folder name is refused.
    <Fact>
    Public Sub TagConfigurationFileNameForms()
        NewTag("CfgPath")
        Dim cfg = "cfgpath" & Id, inBase = OASSystem.baseDir & "cfgbase" & Id & ".Tags"
        Assert.Equal("Success", OASTags.localSaveConfiguration(cfg, False, False, False)(0))
        File.Copy(ConfigFile(cfg & ".Tags"), inBase)
        Written.Add(inBase)
        ConfigFile("cfgsaved" & Id & ".Tags")
        WhileStopped(Sub()
                         For Each form In {cfg, "ConfigFiles\" & cfg, "ConfigFiles/" & cfg & ".Tags", "\cfgbase" & Id}
                             Assert.Equal(form & ": Success", form & ": " & String.Join("|", OASTags.SecureLoadConfiguration("", "", form, True, True)))
                         Next
                         ' The shipped default file, by the path the engine loads at start.
                         Assert.Equal("Success", OASTags.SecureLoadConfiguration("", "", OASTags.m_TagConfigurationFilePath, True, True)(0))
                         Assert.Equal(42.0, CDbl(TagValue("Static")))
                         Assert.Equal(ClassParameter.ParameterSourceType.Simulation, CType(OASTags.m_Tags("Ramp"), ClassTag).Value.ParameterSource)
                         Assert.Equal("Cannot Load Tag Configuration, File Name is Blank", OASTags.SecureLoadConfiguration("", "", "", True, True)(1))
                         Assert.Equal("Cannot Save Tag Configuration, File Name is not specified", OASTags.SecureSaveConfiguration("", "", "ConfigFiles", False, True)(1))
                         WithSecurity(True, Sub()
                                                Assert.Equal("Success", OASTags.SecureSaveConfiguration("cfgadmin", AdminPassword, "ConfigFiles\cfgsaved" & Id & ".Tags", False, True)(0))
                                                ' Asked by a user (as REST names it), a load reads a file of ConfigFiles only.
                                                Assert.Equal("Success", OASTags.SecureLoadConfiguration("cfgadmin", AdminPassword, Path.Combine(OASSystem.configFilesDir, cfg & ".Tags"), True, False)(0))
                                                Assert.Equal("Error", OASTags.SecureLoadConfiguration("cfgadmin", AdminPassword, inBase, True, False)(0))
                                            End Sub)
                         ' The engine's own tags back.
                         Assert.Equal("Success", OASTags.SecureLoadConfiguration("", "", cfg, True, True)(0))
                     End Sub)
    End Sub

    ' Until an admin exists, saving the tag configuration and the CSV export are refused.
    <Fact>
    Public Sub WithoutSecurityAccessSaveAndExportAreRefused()
        Dim file = ConfigFile("cfgno" & Id & ".Tags")
        WithSecurity(False, Sub()
                                Assert.StartsWith("Invalid Security Access", OASTags.SecureSaveConfiguration("", "", file, False, True)(1))
                                Assert.StartsWith("Invalid Security Access", OASTags.SecureGetCSVTagStrings("", "", Nothing, True)(1))
                            End Sub)
        Assert.False(IO.File.Exists(file))
    End Sub

    ' A recipe's database field list ending in a blank line, as a CSV file often does, is imported
    ' with its rows; the blank line is passed over.
    <Fact>
    Public Sub RecipeFieldListWithATrailingBlankLineIsImported()
        Dim name = "CfgRcp" & Id
        Assert.Equal("Success", OASRecipes.SecureAddRecipe("", "", name, True, True)(0))
        WithSecurity(True, Sub()
                               Try
                                   Dim export = CType(OASRecipes.SecureGetCSVRecipeStringsWithFields("cfgadmin", AdminPassword, True, False), Object())
                                   Assert.Equal("Success", CStr(export(0)))
                                   Dim fields As String() = {"Tag,Field Name,Data Type,Text Length", "Ramp.Value,RampField,Double,100", ""}
                                   Dim rows = CType(export(1), String()).Skip(1).ToArray() ' the export's rows follow its "Success"
                                   Assert.Equal("Success", OASRecipes.SecureCSVImportRecipesWithFields("cfgadmin", AdminPassword, New Object() {rows, name, fields}, True, Nothing, False)(0))
                                   Dim recipe = OASRecipes.Recipes.GetRecipe(name)
                                   Assert.Single(recipe.DBFields)
                                   Assert.Equal({"Ramp.Value"}, recipe.DBFields(0).Tags)
                               Finally
                                   OASRecipes.SecureRemoveRecipe("cfgadmin", AdminPassword, name, True)
                               End Try
                           End Sub)
    End Sub

    ' A totals file keeps a tag removed since; its values are passed over and the next tag gets its own.
    <Fact>
    Public Sub TotalsLoadPassesOverARemovedTag()
        Dim name = NewTag("Totals"), keptPath = OASTotals.TotalsFilePath
        Dim gone As New ClassParameterTotal(False, True, False, "", 1, 1, False, "", 0, False, False, 0, 0, False, "") With {.Total = 3}
        Dim kept As New ClassParameterTotal(False, True, False, "", 1, 1, False, "", 0, False, False, 0, 0, False, "") With {.Total = 5}
        Dim items As New List(Of Object) From {2, "TotalsGone" & Id}
        items.AddRange(gone.GetTotalValues())
        items.Add(name)
        items.AddRange(kept.GetTotalValues())
        OASTotals.TotalsFilePath = ConfigFile("totals" & Id)
        Try
            File.WriteAllBytes(OASTotals.TotalsFilePath, ClassByteConvertOldVersion.ToByte(items.ToArray()))
            OASTotals.LoadTotals()
            Dim tag = CType(OASTags.m_Tags(name), ClassTag).Value
            Assert.True(tag.HasTotal())
            Assert.Equal(5.0, CDbl(tag.GetTotalValues()(3)))
        Finally
            OASTotals.TotalsFilePath = keptPath
        End Try
    End Sub
End Class
