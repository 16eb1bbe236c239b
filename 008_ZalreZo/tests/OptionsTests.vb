' Exercises the engine's options through its REST interface and through direct engine calls. A
' signed-in admin's PUT must change runtime options in memory and in the options file, which a
' reload reads back. A GET of the options must leave out the oBIX certificate password. GetOptions
' must carry a certificate list, and a CSV import must set the retain frequency. Each test copies
' the shared static values and the options file it touches and puts them back in Finally, because
' every test class in the collection shares one engine.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports ZalreZo

''' <summary>
''' Options set through the REST API by a signed-in admin, on the engine started in this process
''' (EngineFixture): applied, saved to the engine's options file and loaded back as at its start.
''' </summary>
<Collection("Engine")>
Public Class OptionsTests
    Implements IClassFixture(Of EngineFixture)

    ''' <summary>
    ''' Built from the engine's REST port, so each request goes to the engine running in this test
    ''' process.
    ''' </summary>
    Private Shared ReadOnly Property Rest As String
        Get
            Return "http://127.0.0.1:" & ModuleCommon.RESTWebPortNumber & "/ZALTAREN/v2/"
        End Get
    End Property

    ''' <summary>
    ''' Parses the reply body whatever the HTTP status, so callers assert on its status and messages
    ''' fields rather than on the status code.
    ''' </summary>
    Private Shared Async Function Put(http As HttpClient, json As String) As Task(Of JObject)
        Dim answer = Await http.PutAsync(Rest & "options", New StringContent(json, Encoding.UTF8, "application/json"))
        Return JObject.Parse(Await answer.Content.ReadAsStringAsync())
    End Function

    <Fact>
    Public Async Function OptionsSetOverRestAreAppliedAndSaved() As Task
        ' REST calls fail until the engine has opened its port, so this waits up to 90 s for it.
        Assert.True(EngineFixture.WaitFor(Function() EngineFixture.PortOpen(ModuleCommon.RESTWebPortNumber), 90))
        ' The original values are needed in Finally and to build values that are sure to differ
        ' from them.
        Dim auto = OASRuntime.m_AutoRuntime, delay = OASRuntime.m_StartRuntimeDelay
        Dim file = Path.Combine(OASSystem.configFilesDir, OEMSettings.OEM_OptionsFile)
        ' Nothing marks a file that did not exist, so Finally deletes it rather than writing back
        ' empty content.
        Dim kept = If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
        OASSecurity.Securities.SetAdminUser("optadmin", "OptAdmin1")
        Try
            Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
                Dim a = Await http.PostAsync(Rest & "authenticate", New StringContent("{""username"":""optadmin"",""password"":""OptAdmin1""}", Encoding.UTF8, "application/json"))
                Dim j = JObject.Parse(Await a.Content.ReadAsStringAsync())
                ' The clientid and token from the authenticate reply go into the default headers,
                ' so every later request on this client is signed in.
                http.DefaultRequestHeaders.Add("clientid", CStr(j("data")("clientid")))
                http.DefaultRequestHeaders.Add("token", CStr(j("data")("token")))

                ' Inverting the flag and adding 7 to the delay guarantees both values change. For
                ' example, auto False and delay 5 send true and 12. The boolean is lowercased
                ' because JSON accepts only true and false.
                Dim r = Await Put(http, "{""Auto_Runtime"":" & (Not auto).ToString().ToLower() & ",""Start_Runtime_Delay_Seconds"":" & (delay + 7) & "}")
                Assert.Equal("OK", CStr(r("status")))
                Assert.Equal(Not auto, OASRuntime.m_AutoRuntime)
                Assert.Equal(delay + 7, OASRuntime.m_StartRuntimeDelay)

                ' The engine's start loads the options file that the update saved.
                OASRuntime.m_AutoRuntime = auto
                ' Putting the in-memory values back first means the assertions below can only pass
                ' if the load reads them from the saved file.
                OASRuntime.m_StartRuntimeDelay = delay
                Assert.Equal("Success", OASOptions.localLoadOptions()(0))
                Assert.Equal(Not auto, OASRuntime.m_AutoRuntime)
                Assert.Equal(delay + 7, OASRuntime.m_StartRuntimeDelay)

                ' An option of the message that no setter of the engine knows is answered with its name.
                r = Await Put(http, "{""Statistic_Calculations_Frequency"":2}")
                Assert.Equal("ERROR", CStr(r("status")))
                ' The reported name has no underscores, unlike the JSON key that was sent.
                Assert.Contains("StatisticCalculationsFrequency", CStr(r("messages")(0)))
            End Using
        Finally
            OASRuntime.m_AutoRuntime = auto
            OASRuntime.m_StartRuntimeDelay = delay
            ' Restores the options file exactly as it was, or deletes it if it was absent.
            If kept Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllBytes(file, kept)
        End Try
    End Function

    <Fact>
    Public Async Function OptionsReadOverRestWithholdTheObixCertificatePassword() As Task
        Assert.True(EngineFixture.WaitFor(Function() EngineFixture.PortOpen(ModuleCommon.RESTWebPortNumber), 90))
        Dim kept = ModuleCommon.oBIXServerCertPassword
        OASSecurity.Securities.SetAdminUser("optadmin", "OptAdmin1")
        Try
            ' A known password is set so that its absence from the reply body can be checked.
            ModuleCommon.oBIXServerCertPassword = "ObixCertPw9"
            Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
                Dim a = Await http.PostAsync(Rest & "authenticate", New StringContent("{""username"":""optadmin"",""password"":""OptAdmin1""}", Encoding.UTF8, "application/json"))
                Dim j = JObject.Parse(Await a.Content.ReadAsStringAsync())
                http.DefaultRequestHeaders.Add("clientid", CStr(j("data")("clientid")))
                http.DefaultRequestHeaders.Add("token", CStr(j("data")("token")))
                Dim body = Await http.GetStringAsync(Rest & "options")
                ' The port option's presence shows that the body is the options list rather than
                ' an error reply.
                Assert.Contains("oBIX_Server_Port_Number", body)
                Assert.DoesNotContain("ObixCertPw9", body)
            End Using
        Finally
            ModuleCommon.oBIXServerCertPassword = kept
        End Try
    End Function

    ' GetOptions answers, also on Linux, with the certificate list a client picks RESTWebCertWin from.
    <Fact>
    Public Sub GetOptionsCarriesTheCertificateList()
        ' Index 1 holds the option names and index 2 the values, as parallel arrays, so a name's
        ' position also finds its value.
        Dim result = OASOptions.GetOptions(New Object() {1})
        Assert.NotNull(result)
        Dim names = CType(result(1), String()), values = CType(result(2), Object())
        Assert.IsType(Of String())(values(Array.IndexOf(names, "RESTWebCertWinList")))
    End Sub

    ' An options CSV that sets a retain frequency gives the option that number of hours.
    <Fact>
    Public Sub OptionsCsvImportSetsARetainFrequencyToItsNumber()
        Dim kept = OASRetainValues.RetainValuesFrequency
        Dim file = Path.Combine(OASSystem.configFilesDir, OEMSettings.OEM_OptionsFile)
        Dim keptFile = If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
        OASSecurity.Securities.SetAdminUser("optadmin", "OptAdmin1")
        Try
            ' The credential passed is the encrypted password the engine stores for the admin, not
            ' the plain password.
            Dim r = OASOptions.SecureCSVImportOptions("optadmin", OASSecurity.Securities.GetEncryptedPasswordForUser("optadmin"), {"Retain Values Frequency", "60"})
            Assert.Equal("Success", r(0))
            Assert.Equal(60, OASRetainValues.RetainValuesFrequency)
        Finally
            OASRetainValues.RetainValuesFrequency = kept
            ' Restores the options file in the same way as the first test.
            If keptFile Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllBytes(file, keptFile)
        End Try
    End Sub
End Class
