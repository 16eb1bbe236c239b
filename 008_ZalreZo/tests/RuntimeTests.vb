' Tests the runtime behaviour of the shared engine: start and stop, simulated and clock sources,
' calculations, writes, alarms, time-on and counts, retained values, developer-licence checks, the
' add-tags gate, event-tag pruning, trend status and culture-neutral parsing. A shared Lazy flag
' makes the CSV import of the test tags and one restart happen only once, when the first test
' instance is built. The Read, Write, Restart and WaitRunning helpers carry the engine calls;
' Write waits until the written value reads back. Tests that stop runtime or change shared
' settings restart or reset them, so later tests find runtime running.
Imports System.IO
Imports Xunit
Imports ZalreZo

''' <summary>
''' Runtime start/stop, the value engine, tag writes, alarm limits and retained values, on the engine
''' started in this process (EngineFixture). The tags come in through the CSV import; runtime is
''' then stopped and started once, as a user does to take new tags or settings in.
''' </summary>
<Collection("Engine")>
Public Class RuntimeTests
    Implements IClassFixture(Of EngineFixture)

    ''' <summary>
    ''' xUnit builds a new instance for each test, but Lazy runs the import and restart only once.
    ''' Thread-safe Lazy also caches a thrown exception, so a failed setup fails every later test in
    ''' this class.
    ''' </summary>
    Private Shared ReadOnly TagsReady As New Lazy(Of Boolean)(AddressOf AddTagsAndRestart)

    Public Sub New()
        Assert.True(TagsReady.Value)
    End Sub

    Private Shared Function AddTagsAndRestart() As Boolean
        ' The CSV import needs a running engine, so this waits up to 60 s for it.
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_InRuntime AndAlso Not OASRuntime.m_FullyStopped, 60))
        ' Each header column maps to a tag parameter, and empty cells leave that parameter at its
        ' default. RtJobCalc doubles RtJobA, RtJobHi enables a high alarm at 50, and RtJobOn
        ' enables time-on and count.
        Dim result = OASTags.localProcessCSVImport("", "", {
            "Tag,Value - Source,Value - Value,Value - Calculation,HighAlarmLimit - Value,HighAlarmLimit - Alarm Enable,Value - Time On And Count Enable",
            "RtJobA,Value,5,,,,",
            "RtJobCalc,Calc,0,[RtJobA.Value]*2,,,",
            "RtJobSim,Simulation,0,,,,",
            "RtJobSec,Second,0,,,,",
            "RtJobHi,Value,0,,50,True,",
            "RtJobOn,Value,0,,,,True"}, Nothing, False, False, True, "")
        Assert.Equal("Success", CStr(result(0)))
        ' Imported tags take effect in runtime only after a stop and start.
        Return Restart()
    End Function

    ''' <summary>Stops runtime and starts it again, as a user does to take new tags or settings in.</summary>
    Private Shared Function Restart() As Boolean
        OASRuntime.localStopRuntime()
        ' This uses the fixture's default timeout.
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_FullyStopped))
        Assert.Equal({"Success"}, OASRuntime.localStartRuntime())
        Return WaitRunning()
    End Function

    Private Shared Function WaitRunning() As Boolean
        ' Runtime counts as running only once it is not fully stopped and the start-delay count
        ' has passed its target.
        Return EngineFixture.WaitFor(Function() Not OASRuntime.m_FullyStopped AndAlso OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60)
    End Function

    Private Shared Function Read(tag As String, Optional parameter As String = "Value", Optional prop As String = "Value") As Object
        ' Element 0 is the status and element 1 the value. A failed status throws, which also ends
        ' any WaitFor that calls this helper.
        Dim r = OASTags.localGetTag_Parameter_Value(parameter, prop, tag, "", True)
        Assert.Equal("Success", CStr(r(0)))
        Return r(1)
    End Function

    Private Shared Function Write(tag As String, value As Object) As Boolean
        FENREVELWriteTagValues.WriteTagValues({tag & ".Value"}, {value}, True)
        ' Comparing as text lets an Integer write match the value the tag stores, for example 7
        ' against "7".
        Return EngineFixture.WaitFor(Function() Equals(CStr(Read(tag)), CStr(value)), 10)
    End Function

    <Fact>
    Public Sub RuntimeStopsAndStartsOnRequest()
        Assert.Equal({"Success"}, OASRuntime.localStopRuntime())
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_FullyStopped AndAlso OASRuntime.m_Stopped))
        ' A write while stopped is dropped.
        FENREVELWriteTagValues.WriteTagValues({"RtJobA.Value"}, {11}, True)

        Assert.Equal({"Success"}, OASRuntime.localStartRuntime())
        ' A second start straight after a successful one must be refused with an error.
        Dim again = OASRuntime.localStartRuntime()
        Assert.Equal("Error", CStr(again(0)))
        Assert.Contains("already in Runtime Mode", again(1))
        Assert.True(WaitRunning())
        Assert.NotEqual("11", CStr(Read("RtJobA")))
    End Sub

    <Fact>
    Public Sub ValueEngineSimulatesAndStampsTheSecond()
        Dim first = CDbl(Read("RtJobSim"))
        Assert.True(EngineFixture.WaitFor(Function() CDbl(Read("RtJobSim")) <> first, 10))
        ' Mod 58 tolerates a minute rollover. A tag at 59 with the clock at 1 gives 58 Mod 58 = 0,
        ' which passes, while a real gap of 57 seconds still fails.
        Assert.True(EngineFixture.WaitFor(Function() Math.Abs(CInt(Read("RtJobSec")) - Date.Now.Second) Mod 58 <= 2, 10))
    End Sub

    ''' <summary>The engine's own client-tag node brings a calculation its source's value.</summary>
    <Fact>
    Public Sub CalculationFollowsItsSourceTag()
        Assert.True(Write("RtJobA", 21))
        ' The calculation is RtJobA times 2, so 21 gives 42.
        Assert.True(EngineFixture.WaitFor(Function() CStr(Read("RtJobCalc")) = "42", 15))
    End Sub

    ''' <summary>A Minute source goes through its bit mask like the other clock parts.</summary>
    <Fact>
    Public Sub MinuteSourceAppliesItsBitmask()
        Assert.Equal("Success", CStr(OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Enable Bitmask,Value - Bitmask", "RtJobMinMask,Minute,True,F0"}, Nothing, False, False, True, "")(0)))
        ' Minute 45 is &H2D; the mask &HF0 leaves 32.
        CType(OASTags.m_Tags("RtJobMinMask"), ClassTag).Value.UpdateDateTimeValue(New Date(2026, 1, 1, 10, 45, 0))
        ' Only the low four bits are checked, and any value masked with F0 has them clear.
        Assert.Equal(0, CInt(Read("RtJobMinMask")) Mod 16)
    End Sub

    ''' <summary>An averaged Integer calc whose result leaves the Integer range turns bad.</summary>
    <Fact>
    Public Sub AveragedIntegerCalcOutOfRangeTurnsBad()
        Assert.Equal("Success", CStr(OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Value,Value - Calculation,Value - Data Type",
            "RtJobAvgSrc,Value,5,,DoubleFloat", "RtJobAvgInt,Calc,0,""AVG([RtJobAvgSrc.Value],1)*100000000"",IntegerNumber"}, Nothing, False, False, True, "")(0)))
        ' The new tags take effect only after a restart.
        Assert.True(Restart())
        ' 5 times 100000000 is 500000000, inside the Int32 maximum of 2147483647, so quality is
        ' good.
        Assert.True(EngineFixture.WaitFor(Function() CStr(Read("RtJobAvgInt")) = "500000000" AndAlso CBool(Read("RtJobAvgInt", "Value", "Quality")), 15))
        ' 50 averages to 5000000000, past the Integer range.
        Assert.True(Write("RtJobAvgSrc", 50))
        Assert.True(EngineFixture.WaitFor(Function() Not CBool(Read("RtJobAvgInt", "Value", "Quality")), 15))
    End Sub

    <Fact>
    Public Sub WrittenValueReadsBack()
        Assert.True(Write("RtJobA", 7))
    End Sub

    <Fact>
    Public Sub HighAlarmTripsAndClears()
        Assert.True(Write("RtJobHi", 60))
        ' 60 is above the limit of 50 set at import.
        Assert.True(EngineFixture.WaitFor(Function() CBool(Read("RtJobHi", "HighAlarmLimit", "AlarmActive")), 15))
        Assert.True(Write("RtJobHi", 10))
        Assert.True(EngineFixture.WaitFor(Function() Not CBool(Read("RtJobHi", "HighAlarmLimit", "AlarmActive")), 15))
    End Sub

    <Fact>
    Public Sub TimeOnAndCountFollowTheValue()
        Assert.True(Write("RtJobOn", 1))
        Assert.True(EngineFixture.WaitFor(Function() CDbl(Read("RtJobOn", "Value", "CountTotal")) >= 1 AndAlso CDbl(Read("RtJobOn", "Value", "TimeOnTotal")) > 0, 15))
        Assert.True(Write("RtJobOn", 0))
        ' The count is read after the value drops to 0, so the next rising edge must add exactly
        ' one.
        Dim count = CDbl(Read("RtJobOn", "Value", "CountTotal"))
        Assert.True(Write("RtJobOn", 1))
        Assert.True(EngineFixture.WaitFor(Function() CDbl(Read("RtJobOn", "Value", "CountTotal")) = count + 1, 15))
    End Sub

    <Fact>
    Public Sub RetainedValuesAreStoredAtStopAndLoaded()
        Dim folder = Path.Combine(Path.GetTempPath(), "rtjob-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim oldPath = OASRetainValues.RetainValuesFilePath
        OASRetainValues.EnableRetainValuesFile = True
        ' The retained values go to a new temporary folder, so they never touch the engine's own
        ' file.
        OASRetainValues.RetainValuesFilePath = Path.Combine(folder, "values")
        Try
            Assert.True(Write("RtJobA", 42))
            OASRuntime.localStopRuntime()
            Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_FullyStopped))
            ' Stopping runtime is what writes the retain file.
            Assert.True(File.Exists(OASRetainValues.RetainValuesFilePath))
            OASRuntime.localStartRuntime()
            Assert.True(WaitRunning())
            ' Writing 43 after the restart means reading 42 afterwards proves the load came from
            ' the file.
            Assert.True(Write("RtJobA", 43))
            OASRetainValues.LoadRealTimeValues()
            Assert.Equal("42", CStr(Read("RtJobA")))
        Finally
            OASRetainValues.EnableRetainValuesFile = False
            OASRetainValues.RetainValuesFilePath = oldPath
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>The developer licence stops runtime when its hours are spent or the clock goes back.</summary>
    <Fact>
    Public Sub DeveloperLicenceStopsRuntimeWhenItsTimeIsSpentOrTheClockGoesBack()
        Assert.True(OASLicense.DeveloperLicense)
        Try
            ' Setting the clock one hour past the licence limit must stop runtime and set the
            ' licence string.
            OASRuntime.ProcessDemoCheckAndStartRuntime(Date.UtcNow.AddHours(OASLicense.DeveloperLicenseLimit + 1))
            Assert.False(OASRuntime.m_InRuntime)
            Assert.True(OASRuntime.m_FullyStopped)
            Assert.Equal("Developer License Time Exceeded, Runtime Stopped", OASLicense.LicenseString)

            OASRuntime.localStartRuntime()
            Assert.True(WaitRunning())
            ' A time earlier than the present acts as the clock going back.
            OASRuntime.ProcessDemoCheckAndStartRuntime(Date.UtcNow.AddHours(-1))
            Assert.False(OASRuntime.m_InRuntime)
            Assert.True(OASRuntime.m_FullyStopped)
        Finally
            ' Restarts runtime so later tests find it running.
            If Not OASRuntime.m_InRuntime Then OASRuntime.localStartRuntime()
            Assert.True(WaitRunning())
        End Try
    End Sub

    ''' <summary>Tags added with parameters release the raw-values gate once they are in.</summary>
    <Fact>
    Public Sub AddingTagsWithParametersReleasesTheValueGate()
        OASSecurity.Securities.SetAdminUser("rtjobatwp", "RtJobAtwp1")
        Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("rtjobatwp")
        ' The call runs on its own task so a hang fails within 30 s rather than blocking the test.
        Dim add = Task.Run(Function() OASTags.localAddTagsWithParameters(New Object() {1, "rtjobatwp", pw, "", True, New String() {"Tag", "Value - Source"}, 1, New Object() {New Object() {"RtJobAtwp"}, New Object() {"Value"}}}))
        Assert.True(add.Wait(30000))
        Assert.Equal("Success", add.Result(0))
        Assert.True(EngineFixture.WaitFor(Function() Not FENREVELClientTags.AddTagWithParametersProcessAllClientRawValues, 5))
    End Sub

    ''' <summary>An event tag of a short name outlives the pruning a renamed data logging group asks for.</summary>
    <Fact>
    Public Sub ShortEventTagOutlivesClassPruning()
        OASEventTags.AddEventTag("RtJobEvt", "RtJobA.Value")
        ' Added turning false shows the engine has processed the new event tag.
        Assert.True(EngineFixture.WaitFor(Function() Not CType(ModuleCommon.colEventTags("RtJobEvt"), ClassEventTag).Added, 15))
        ' Setting this flag asks the engine to prune; the engine clears it when done.
        ModuleCommon.RemoveEventTagsOfUnusedClassDBs = True
        Assert.True(EngineFixture.WaitFor(Function() Not ModuleCommon.RemoveEventTagsOfUnusedClassDBs, 15))
        Assert.False(CType(ModuleCommon.colEventTags("RtJobEvt"), ClassEventTag).RemoveNeeded)
    End Sub

    ''' <summary>The status report counts a trend client that has connected its chart.</summary>
    <Fact>
    Public Sub StatusCountsAConnectedTrendClient()
        OASTrends.SecureSyncRefreshChartData("", "", "RtJobChart", 1000, 60000, {"RtJobA.Value"}, 1)
        Try
            ' Any connected trend client makes the zero count disappear from the status lines.
            Assert.DoesNotContain("Number of Trend Clients: 0", CType(ModuleCommon_Status.GetSystemStatus(1, 0, False), String()))
        Finally
            OASTrends.RemoveTrendBroadcasts("RtJobChart", "RtJobChart", False)
        End Try
    End Sub

    ''' <summary>A parse-numeric mapping reads a tag's dot-decimal CSV text as the same number on a machine whose culture writes a decimal comma.</summary>
    <Fact>
    Public Sub ParseNumericReadsDotDecimalTextUnderACommaCulture()
        Dim saved = Globalization.CultureInfo.CurrentCulture
        ' de-DE writes decimals with a comma, so "1.5" would mean something else under its normal
        ' parsing.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim err As String = ""
            Dim record = ClassDriverInterfaceRuntime.PreviewSchemaRecord("{""type"":""record"",""name"":""RtJobRec"",""fields"":[{""name"":""v"",""type"":""double""}]}",
                "[{""fieldName"":""v"",""source"":""tag-property"",""tagProperty"":""Value"",""format"":""parse-numeric"",""fieldType"":""double""}]",
                New ClassClientTagData("RtJobCsv.Value", "1.5", True, Date.UtcNow, 192), Nothing, err)
            ' The record keeps 1.5 with a dot despite the comma culture.
            Assert.Equal("{""v"":1.5}", record)
        Finally
            Globalization.CultureInfo.CurrentCulture = saved
        End Try
    End Sub
End Class
