' Tests that run on the engine started in this process by EngineFixture and check how written tag
' values reach drivers. A custom driver, simulated inside the test, calls the binary TCP API the
' way a remote driver would, and the test passes the engine's replies on to that driver's own
' AddTags and WriteValues. For the custom driver, each test follows the same order: announce the
' driver type with its default property slots, wait until the engine lists the type, add a driver
' interface, import tags, then exchange calls. Other tests cover a Logix tag write that ends in a
' licence error and a write that carries event data. Each test that adds a driver interface
' removes it in Finally, so the shared engine carries no leftovers into later tests.
Imports System.Collections.Concurrent
Imports Xunit
Imports ZalreZo

''' <summary>
''' Tag values written over the binary TCP API reach the driver of the tag's driver interface: the
''' engine queues the write (ClassParameter.WriteDriverInterfaceValue) in the slots that driver's
''' runtime reads, and the runtime hands it on.
''' </summary>
<Collection("Engine")>
Public Class DriverWriteTests
    Implements IClassFixture(Of EngineFixture)

    Public Sub New()
        ' Each test waits up to 60 seconds for three things: driver interface runtime is on,
        ' runtime is not fully stopped, and the start delay count has passed its target.
        Assert.True(EngineFixture.WaitFor(Function() OASDrivers.m_DriverInterfacesRuntimeAll.Runtime AndAlso Not OASRuntime.m_FullyStopped AndAlso OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60))
    End Sub

    Private Shared Function Tcp(command As String, ParamArray args() As Object) As Object()
        ' The request is serialized as {1, command, args}, with args nested as one element, so
        ' Tcp("X", a, b) sends {1, "X", {a, b}}. The reply bytes are turned back into an Object
        ' array.
        Return ClassByteConvert.FromByte(OASNetwork.SecureDirectWCFOPCSystems("127.0.0.1:" & OASNetwork.TCPPortNumber, "", ClassByteConvert.ToByte(New Object() {1, command, args})))
    End Function

    ''' <summary>An Admin user and the credential the engine stores for it, which a TCP API caller presents.</summary>
    Private Shared Function Credential() As String
        ' Every call sets the same user name and password, so all tests share the account
        ' "drvwrite", which the TCP calls name alongside this credential.
        OASSecurity.Securities.SetAdminUser("drvwrite", "DrvWrite1")
        Return OASSecurity.Securities.GetEncryptedPasswordForUser("drvwrite")
    End Function

    Private Shared Function AddDriver(name As String, names As String(), values As Object()) As String
        ' "Name" and the driver name are put in front of the caller's names and values. For
        ' example, AddDriver("DrvW_Udi", {"Driver"}, {"UDI DrvWUdi"}) sends names {"Name",
        ' "Driver"} and values {"DrvW_Udi", "UDI DrvWUdi"}. The first element of the reply is
        ' returned, and the tests compare it with "Success".
        Return OASDrivers.localSetDriverInterfaceProperties({True, {"Name"}.Concat(names).ToArray(), {CObj(name)}.Concat(values).ToArray()}, 2, name)(0)
    End Function

    ''' <summary>A custom driver on part 005's contract that keeps what its write call gets.</summary>
    Private Class DrvWUdiDriver
        Inherits BrateRa.BaseClass
        ''' <summary>
        ''' Each write is kept as "tagID=value Register=n", the exact text the assertions compare.
        ''' </summary>
        Friend ReadOnly Written As New ConcurrentQueue(Of String)
        ''' <summary>
        ''' Each added tag is kept as "tagName Register=n". The tests check this with Distinct,
        ''' because repeated exchanges can add the same tag again.
        ''' </summary>
        Friend ReadOnly Added As New ConcurrentQueue(Of String)
        Public Overrides Property DriverName As String = "DrvWUdi"
        Public Overrides Property DriverConfig As New List(Of BrateRa.ClassProperty)
        Public Overrides Function GetDefaultDriverConfig() As List(Of BrateRa.ClassProperty)
            Return New List(Of BrateRa.ClassProperty) From {New BrateRa.ClassProperty("Host", "Host", "The device's address", GetType(String), "127.0.0.1", BrateRa.ClassProperty.ePropInputType.Manual)}
        End Function
        Public Overrides Function GetDefaultTagConfig() As List(Of BrateRa.ClassProperty)
            ' No tag sets Register itself, so the default of 7 comes back from the engine, and
            ' every expected string ends in "Register=7".
            Return New List(Of BrateRa.ClassProperty) From {New BrateRa.ClassProperty("Register", "Register", "The register written", GetType(Integer), 7, BrateRa.ClassProperty.ePropInputType.Manual)}
        End Function
        Public Overrides Sub AddTags(Tags() As List(Of BrateRa.ClassProperty))
            For Each t In Tags
                ' GetPropValue finds a row by its PropName. Exchange fills only PropName and
                ' PropValue, which is all this lookup needs.
                Added.Enqueue(CStr(BrateRa.BaseClass.GetPropValue(t, "TagName")) & " Register=" & CStr(BrateRa.BaseClass.GetPropValue(t, "Register")))
            Next
        End Sub
        ''' <summary>
        ''' Removal, connection and reads have no effect here: the tests look only at what AddTags
        ''' and WriteValues receive.
        ''' </summary>
        Public Overrides Sub RemoveTags(Tags() As String)
        End Sub
        Public Overrides Sub Connect()
        End Sub
        Public Overrides Function Disconnect() As Boolean
            Return True
        End Function
        Public Overrides Function SyncRead(Tags() As List(Of BrateRa.ClassProperty)) As BrateRa.ClassTagValue()
            Return {}
        End Function
        Public Overrides Sub WriteValues(TagIDs() As String, Values() As Object, TagProperties() As List(Of BrateRa.ClassProperty))
            For i = 0 To TagIDs.Length - 1
                ' Values and TagProperties are indexed in step with TagIDs, so all three arrays
                ' must have at least as many entries as TagIDs.
                Written.Enqueue(TagIDs(i) & "=" & CStr(Values(i)) & " Register=" & CStr(BrateRa.BaseClass.GetPropValue(TagProperties(i), "Register")))
            Next
        End Sub
    End Class

    ''' <summary>The ten slots a custom driver announces its default properties in (version 2: type names).</summary>
    Private Shared Function Slots(props As List(Of BrateRa.ClassProperty)) As Object()
        ' Returns ten parallel arrays with one entry per property: name, a flag (always False
        ' here), two text fields, default value, type name, units, input type as Integer, binding,
        ' and the default value again. For Register, the type slot holds "System.Int32" and both
        ' value slots hold 7.
        Return {props.Select(Function(p) p.PropName).ToArray(), props.Select(Function(p) False).ToArray(), props.Select(Function(p) p.PropDescription).ToArray(),
                props.Select(Function(p) p.PropHelp).ToArray(), props.Select(Function(p) p.PropValue).ToArray(), props.Select(Function(p) p.PropType.ToString()).ToArray(),
                props.Select(Function(p) p.PropUnits).ToArray(), props.Select(Function(p) CInt(p.PropInputType)).ToArray(), props.Select(Function(p) p.PropBinding).ToArray(),
                props.Select(Function(p) p.PropValue).ToArray()}
    End Function

    ''' <summary>
    ''' One exchange of the custom driver with the engine over the TCP API: it calls in, and hands
    ''' each write the engine answers with to its own WriteValues (tag names, values, property rows)
    ''' and each tag it adds to its own AddTags.
    ''' </summary>
    Private Shared Sub Exchange(drv As DrvWUdiDriver, hello As Object())
        ' The reply is a flat list of keys, each followed by its value. The loop stops one short
        ' of the end so that reply(i + 1) always exists.
        Dim reply = Tcp("ReturnValuesForOASDriver", hello)
        ' Converts each tag, sent as an array of rows, into a property list. Index 0 of a row
        ' gives the property name and index 4 the value, matching the names-first, value-fifth
        ' order that Slots announces.
        Dim Props = Function(tags As Object()) tags.Select(Function(rows) CType(rows, Object()).Select(Function(r) New BrateRa.ClassProperty With {.PropName = CStr(CType(r, Object())(0)), .PropValue = CType(r, Object())(4)}).ToList()).ToArray()
        For i = 0 To reply.Length - 2
            ' An "AddTags" key also reaches the check below; it is not "WriteValues", so the loop
            ' just moves on.
            If Equals(reply(i), "AddTags") Then drv.AddTags(Props(CType(reply(i + 1), Object())))
            If Not Equals(reply(i), "WriteValues") Then Continue For
            ' Each write entry is {tag IDs as String(), values, one row array per tag}.
            For Each w As Object() In CType(reply(i + 1), Object())
                drv.WriteValues(CType(w(0), String()), CType(w(1), Object()), Props(CType(w(2), Object())))
            Next
        Next
    End Sub

    <Fact>
    Public Sub TcpApiWriteReachesACustomDriver()
        Dim drv As New DrvWUdiDriver()
        ' The MachineName "drvw" is also the value given to the driver interface below. The GUID
        ' names this run of the driver.
        Dim hello = New Object() {"Version", 2, "DriverName", drv.DriverName, "MachineName", "drvw", "GUID", "drvw-1", "CommCount", 1L}
        Dim pw = Credential()
        ' The first call also carries both default configs. The engine then lists the type as "UDI
        ' " followed by the driver name, which the next line waits for.
        Tcp("ReturnValuesForOASDriver", hello.Concat({"DriverDefaultConfig", Slots(drv.GetDefaultDriverConfig()), "TagDefaultConfig", Slots(drv.GetDefaultTagConfig())}).ToArray())
        Assert.True(EngineFixture.WaitFor(Function() OASUDI.m_UDIDriverSDK.GetDriverTypes().Contains("UDI DrvWUdi")))
        Try
            Assert.Equal("Success", AddDriver("DrvW_Udi", {"Driver", "MachineName", "Enable"}, {"UDI DrvWUdi", "drvw", True}))
            ' DrvWUdi1 starts with a Value source and no interface; the TCP call below moves it
            ' onto the driver. DrvWUdi2 is imported already bound to DrvW_Udi.
            Assert.Equal("Success", OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Driver Interface", "DrvWUdi1,Value,", "DrvWUdi2,UDI DrvWUdi,DrvW_Udi"}, Nothing, False, False, True, "")(0))
            ' The three arrays run in parallel: one parameter, three of its properties, and a
            ' value for each.
            Assert.Equal("Success", CStr(Tcp("SecureSetTag_Parameter_Values", 1, "drvwrite", pw, New String() {"Value", "Value", "Value"}, New String() {"ParameterSource", "UDIType", "DriverInterface"}, New Object() {"UDI", "UDI DrvWUdi", "DrvW_Udi"}, "DrvWUdi1", "", 1)(0)))
            ' Exchanges begin only once the engine holds a runtime for the new interface.
            Assert.True(EngineFixture.WaitFor(Function() OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime("DrvW_Udi") IsNot Nothing))
            Assert.True(EngineFixture.WaitFor(Function()
                                                  Exchange(drv, hello)
                                                  ' Exchanges repeat until both tags have been handed
                                                  ' to AddTags at least once.
                                                  Return drv.Added.Distinct().Count() = 2
                                              End Function, 20))
            Assert.Equal({"DrvWUdi1.Value Register=7", "DrvWUdi2.Value Register=7"}, drv.Added.Distinct().Order())
            ' The TagValues entry holds the tag path, its value in an array, a timestamp and a
            ' quality of True. It targets DrvWUdi2, the tag the driver feeds.
            Dim sent = hello.Concat({"TagValues", New Object() {New Object() {"DrvWUdi2.Value", New Object() {17.25}, Date.Now, True}}}).ToArray()
            Assert.True(EngineFixture.WaitFor(Function()
                                                  Tcp("ReturnValuesForOASDriver", sent)
                                                  ' The send is repeated inside the wait, so a value
                                                  ' the engine does not take up yet is sent again.
                                                  Return Equals(OASTags.Tags_GetTag("DrvWUdi2").Value.Value, 17.25)
                                              End Function, 20))

            ' The reply must be exactly {"Success"}. The driver only sees the write through a
            ' later exchange.
            Assert.Equal(New Object() {"Success"}, Tcp("SecureWriteTagValues", 1, "drvwrite", pw, New String() {"DrvWUdi1.Value"}, New Object() {42.5}, False))
            Assert.True(EngineFixture.WaitFor(Function()
                                                  Exchange(drv, hello)
                                                  Return Not drv.Written.IsEmpty
                                              End Function, 20))
            ' Single fails if the engine handed the same write on more than once.
            Assert.Equal("DrvWUdi1.Value=42.5 Register=7", drv.Written.Single())
        Finally
            OASDrivers.localRemoveDriverInterface("DrvW_Udi")
        End Try
    End Sub

    ''' <summary>A restarted custom driver gets its full tag list again until it acknowledges the call that carried it.</summary>
    <Fact>
    Public Sub RestartedCustomDriverGetsAllItsTagsUntilItAcknowledges()
        Dim drv As New DrvWUdiDriver()
        ' A new GUID with the same machine name and CommCount stands for the same driver after a
        ' restart.
        Dim hello = Function(guid As String) New Object() {"Version", 2, "DriverName", drv.DriverName, "MachineName", "drvr", "GUID", guid, "CommCount", 1L}
        Tcp("ReturnValuesForOASDriver", hello("drvr-1").Concat({"DriverDefaultConfig", Slots(drv.GetDefaultDriverConfig()), "TagDefaultConfig", Slots(drv.GetDefaultTagConfig())}).ToArray())
        Assert.True(EngineFixture.WaitFor(Function() OASUDI.m_UDIDriverSDK.GetDriverTypes().Contains("UDI DrvWUdi")))
        Try
            Assert.Equal("Success", AddDriver("DrvR_Udi", {"Driver", "MachineName", "Enable"}, {"UDI DrvWUdi", "drvr", True}))
            Assert.Equal("Success", OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Driver Interface", "DrvRUdi1,UDI DrvWUdi,DrvR_Udi"}, Nothing, False, False, True, "")(0))
            ' Waits until the engine's reply to the first run includes an "AddTags" key, so the
            ' tags have been handed out once.
            Assert.True(EngineFixture.WaitFor(Function() Tcp("ReturnValuesForOASDriver", hello("drvr-1")).Contains("AddTags"), 20))
            ' The driver restarts (new GUID); the reply with all its tags is lost, so it calls again with the same count.
            Assert.Contains("AddAllTags", Tcp("ReturnValuesForOASDriver", hello("drvr-2")))
            ' This call is identical to the one before, so it carries no acknowledgement, and the
            ' full list is sent again.
            Assert.Contains("AddAllTags", Tcp("ReturnValuesForOASDriver", hello("drvr-2")))
        Finally
            OASDrivers.localRemoveDriverInterface("DrvR_Udi")
        End Try
    End Sub

    ''' <summary>The ten slots of one driver property: name, choice flag, default and type.</summary>
    Private Shared Function OneSlot(name As String, isEnum As Boolean, value As Object, typeName As String) As Object()
        ' Each of the ten slots holds one entry. The name doubles as the second text field, units
        ' and binding are empty, the input type is 0, the value fills slots 4 and 9, and isEnum
        ' fills the flag slot that Slots always sets to False.
        Return {New String() {name}, New Boolean() {isEnum}, New String() {name}, New String() {""}, New Object() {value}, New String() {typeName},
                New String() {""}, New Integer() {0}, New String() {""}, New Object() {value}}
    End Function

    <Fact>
    Public Sub CustomDriverSettingsKeepTheirKindAfterAnotherCustomDriverLoads()
        ' Two custom driver types call in one after the other: DrvEnA with a choice setting, DrvEnB with a text setting.
        Dim pw = Credential()
        For Each t In {("DrvEnA", OneSlot("Mode", True, New String() {"0", "Fast", "1", "1", "Slow", "0"}, "System.String[]")),
                       ("DrvEnB", OneSlot("Host", False, "127.0.0.1", "System.String"))}
            ' The key and value pairs travel as the ParamArray, in the same shape as the hello of
            ' the first test. Each type gets its own GUID.
            Tcp("ReturnValuesForOASDriver", "Version", 2, "DriverName", t.Item1, "MachineName", "drven", "GUID", "drven-" & t.Item1, "CommCount", 1L,
                "DriverDefaultConfig", t.Item2, "TagDefaultConfig", OneSlot("Address", False, "", "System.String"))
            ' Each type must be listed before the next one calls in, so the two load one after the
            ' other.
            Assert.True(EngineFixture.WaitFor(Function() OASUDI.m_UDIDriverSDK.GetDriverTypes().Contains("UDI " & t.Item1)))
        Next
        Try
            ' Each setting is named "UDI_x_", then the type, "__", then the property. Both
            ' interfaces are saved with Enable False.
            Assert.Equal("Success", AddDriver("DrvEn_A", {"Driver", "MachineName", "UDI_x_DrvEnA__Mode", "Enable"}, {"UDI DrvEnA", "drven", "Slow", False}))
            Assert.Equal("Success", AddDriver("DrvEn_B", {"Driver", "MachineName", "UDI_x_DrvEnB__Host", "Enable"}, {"UDI DrvEnB", "drven", "plc1", False}))
            ' What the driver screens read: the choice comes as its option list with "Slow" marked, the text as it is.
            For Each d In {("DrvEn_A", "UDI_x_DrvEnA__Mode", CObj(New String() {"0", "Fast", "0", "1", "Slow", "1"})), ("DrvEn_B", "UDI_x_DrvEnB__Host", CObj("plc1"))}
                ' reply(0) carries the status and reply(1) the property slots, in the same order
                ' as announced: names in slot 0, values in slot 4.
                Dim reply = OASDrivers.SecureGetDriverInterfaceProperties("drvwrite", pw, d.Item1, 2, False, 1, False, False)
                Assert.Equal("Success", CStr(reply(0)))
                Dim props = CType(reply(1), Object())
                ' The value is looked up at the position of the property's name in the names slot.
                ' For DrvEn_A, the expected array differs from the announced default only in its
                ' third and sixth entries.
                Assert.Equal(Of Object)(d.Item3, CType(props(4), Object())(Array.IndexOf(CType(props(0), String()), d.Item2)))
            Next
        Finally
            OASDrivers.localRemoveDriverInterface("DrvEn_A")
            OASDrivers.localRemoveDriverInterface("DrvEn_B")
        End Try
    End Sub

    <Fact>
    Public Sub TcpApiWriteToALogixTagEndsInTheABSmartLicenceRefusal()
        Dim pw = Credential()
        Try
            ' Adds a ControlLogix processor over Ethernet at the loopback address.
            Assert.Equal("Success", AddDriver("DrvW_ABSmart", {"Driver", "Connection", "IPAddress", "ABLogixProcessorType", "Enable"}, {"ABSmart", "Ethernet", "127.0.0.1", "ControlLogix", True}))
            ' The tag reads address DrvW_Count as a DINT through the new interface.
            Assert.Equal("Success", OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Driver Interface,Value - AB Address,Value - AB Logix Data Type", "DrvWAB1,ABSmart,DrvW_ABSmart,DrvW_Count,DINT"}, Nothing, False, False, True, "")(0))
            Assert.True(EngineFixture.WaitFor(Function() OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime("DrvW_ABSmart") IsNot Nothing))
            ' The check below relies on neither the Logix nor the ABSmart licence being present.
            Assert.False(OASLicense.ABLogix_License Or OASLicense.ABSmart_License)

            ' The TCP write itself still reports {"Success"}; the refusal shows only as an active
            ' system error logged for ABSmart and this interface.
            Assert.Equal(New Object() {"Success"}, Tcp("SecureWriteTagValues", 1, "drvwrite", pw, New String() {"DrvWAB1.Value"}, New Object() {7}, False))
            Assert.True(EngineFixture.WaitFor(Function() OASLogs.HasActiveSystemError("ABSmart", "DrvW_ABSmart"), 20))
        Finally
            OASDrivers.localRemoveDriverInterface("DrvW_ABSmart")
        End Try
    End Sub

    ' A write with event data and its own timestamp gives the tag's value that timestamp.
    <Fact>
    Public Sub EventDataWriteKeepsItsOwnTimestamp()
        Assert.Equal("Success", OASTags.localProcessCSVImport("", "", {"Tag,Value - Source", "DrvWTs,Value"}, Nothing, False, False, True, "")(0))
        ' The arrays run in parallel, one entry per tag. The timestamp assertion below requires
        ' the string's first field to be read as the month.
        FENREVELWriteTagValues.SecureWriteTagValuesWithEventData("drvwrite", Credential(), "op", {"DrvWTs.Value"}, {5}, {True}, {"01/02/2020 03:04:05"}, {True}, {"set"}, {0}, {"Ops"})
        ' Comparing text accepts the value whether it is held as an Integer or a Double, since
        ' CStr gives "5" for both.
        Assert.True(EngineFixture.WaitFor(Function() Equals(CStr(OASTags.Tags_GetTag("DrvWTs").Value.Value), "5"), 20))
        Assert.Equal(New Date(2020, 1, 2, 3, 4, 5), OASTags.Tags_GetTag("DrvWTs").Value.TimeStamp)
    End Sub

End Class
