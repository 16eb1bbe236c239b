' Manages the shared table of driver interfaces keyed by name. It removes entries, creates or
' updates them from parallel property name and value arrays, reads their properties back, and
' probes a schema registry. Each public entry point posts a ClassNameAndObject request with a
' fresh GUID onto m_DriverInterfaceConfigQueue, then blocks on
' WaitForDriverInterfaceConfigResponse for the reply with that GUID; a Nothing reply becomes a
' timeout error. The private Process functions hold the matching logic and touch
' DriverInterfaceManager.Instance.m_DriverInterfaces only inside SyncLock on that table. Replies
' put "Success" or "Error" in element 0, with the message in element 1 on error, and the secure
' wrappers check user permissions before any request is posted.
Imports System.Text.Json
Imports System.Collections.Concurrent
Imports UAHelper
Imports BrateRa
Imports Newtonsoft.Json.Linq
Imports Google.Protobuf.Compiler
Imports MongoDB.Driver.Core.Connections

Partial Friend Class OASDrivers

    ''' <summary>
    ''' Set True when an entry is removed or moved to a new key by a rename; nothing in this file
    ''' clears it, and plain property updates and new additions do not set it.
    ''' </summary>
    Friend Shared ADriverPropertyChanged As Boolean

#Region "Local Functions and Subroutines"

    'The local functions will run code within the main thread, even if the call came from another thread.  Won't help from calling from a driver?

#Region "Remove"
    ''' <summary>
    ''' Posts a remove request tagged with a new GUID and waits up to
    ''' DriverInterfaceConfigResponseTimeoutMs for the matching reply, returning that reply's string
    ''' array unchanged; a missing reply becomes an error pair with timeout text and any exception
    ''' an error pair with generic text.
    ''' </summary>
    Friend Shared Function localRemoveDriverInterface(DriverInterfaceName As String) As String()
        Dim ReturnValues(1) As String

        Try

            Dim correlationId = Guid.NewGuid().ToString()

            DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject("localRemoveDriverInterface", DriverInterfaceName, correlationId))

            Dim result = WaitForDriverInterfaceConfigResponse(correlationId, DriverInterfaceConfigResponseTimeoutMs)
            If result Is Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Timeout waiting for engine response to RemoveDriverInterface"
                Return ReturnValues
            End If
            Return result.Value

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localRemoveDriverInterface: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error removing driver interface"
        End Try
        Return ReturnValues
    End Function

    ''' <summary>
    ''' Removes the entry under its exact key while holding the table lock; an absent key gives a
    ''' two-element error and leaves the change flag untouched.
    ''' </summary>
    Private Shared Function localRemoveDriverInterfaceProcess(DriverInterfaceName As String) As String()
        Dim ReturnValues(1) As String

        Try
            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(DriverInterfaceName) Then
                    DriverInterfaceManager.Instance.m_DriverInterfaces.Remove(DriverInterfaceName)
                    ADriverPropertyChanged = True
                Else
                    ReturnValues(0) = "Error"
                    ReturnValues(1) = "Driver Interface " & DriverInterfaceName & " does not exist"
                    Return ReturnValues
                End If
            End SyncLock

            ' Success replies carry a single element while every error reply carries two; the
            ' ReDim here and the one in the catch keep that shape.
            ReDim ReturnValues(0)
            ReturnValues(0) = "Success"
            Return ReturnValues

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localRemoveDriverInterfaceProcess: Main Exception: " & ex.Message)
            ReDim ReturnValues(1)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error remvoing Driver Interface"
        End Try

        Return ReturnValues
    End Function
#End Region

#Region "Set Driver Interface Properties"

#Region "Security"

    ''' <summary>
    ''' Checks three permissions in order and stops at the first failure: AddDriver only when Adding
    ''' is True, SetDriverParameter always, then the per-driver update check. Only when all pass
    ''' does it forward {Adding, PropertyNames, Values} as Version 2 and, on a "Success" reply,
    ''' record the action for the user.
    ''' </summary>
    Friend Shared Function OrganizeSetDriverInterfaceProperties(SecUserName As String, SecPasswordEncrypted As String, PropertyNames As String(), Values() As Object, DriverInterfaceName As String, Adding As Boolean) As String()
        Dim ErrorMsg As String = ""

        ' Only validate AddDriver permission when actually adding a new driver
        If Adding AndAlso Not ValidateUserWithMessage(SecUserName, SecPasswordEncrypted, "AddDriver", ErrorMsg) Then
            Return {"Error", "Invalid Security Adding Driver Interface" & vbCrLf & vbCrLf & ErrorMsg}
        End If

        ' Validate SetDriverParameter permission for updating driver properties
        If Not ValidateUserWithMessage(SecUserName, SecPasswordEncrypted, "SetDriverParameter", ErrorMsg) Then
            Return {"Error", "Invalid Security Access for Setting Driver Parameters" & vbCrLf & vbCrLf & ErrorMsg}
        End If

        ' Check if driver is enterprise controlled (engine-side enforcement)
        If Not OASSecurity.Securities.CheckIfDriverOKToUpdate(SecUserName, SecPasswordEncrypted, DriverInterfaceName, ErrorMsg) Then
            ' Unlike the two checks above, this reply does not append ErrorMsg.
            Return {"Error", "Invalid Security Access for Updating Driver"}
        End If

        Dim ReturnValues() As String = localSetDriverInterfaceProperties({Adding, PropertyNames, Values}, 2, DriverInterfaceName)

        If ReturnValues IsNot Nothing AndAlso ReturnValues(0) = "Success" Then
            LogDriverAction(DriverInterfaceName, SecUserName, Adding)
        End If

        Return ReturnValues

    End Function

#End Region

    'Values and PropertyNames map to each other, Values(0) is the value for PropertyNames(0), etc.
    Friend Shared Function localSetDriverInterfaceProperties(ArrayOfArrays() As Object, Version As Integer, Name As String) As String()
        ' Posts the property request to the queue and returns the engine's reply as is, with the
        ' same timeout and exception replies as the remove request.
        Dim ReturnValues(1) As String
        ' VB array bounds are upper indexes, so a three-element input gives a four-element copy
        ' (indexes 0 to 3); CopyTo fills 0 to 2 and the trailing slot stays Nothing.
        Dim ArrayOfArrays2(ArrayOfArrays.GetLength(0) + 0) As Object
        ArrayOfArrays.CopyTo(ArrayOfArrays2, 0)

        Try
            Dim correlationId = Guid.NewGuid().ToString()
            ' The copy travels with Version and Name as a three-item payload in that order.
            Dim args() As Object = {ArrayOfArrays2, Version, Name}
            DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject("localSetDriverInterfaceProperties", args, correlationId))

            Dim result = WaitForDriverInterfaceConfigResponse(correlationId, DriverInterfaceConfigResponseTimeoutMs)
            If result Is Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Timeout waiting for engine response to SetDriverInterfaceProperties"
                Return ReturnValues
            End If
            Return result.Value

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localSetDriverInterfaceProperties: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error setting driver interface"
        End Try
        Return ReturnValues
    End Function


    ''' <summary>
    ''' Applies one create or update: parses the request, checks name and existence rules under the
    ''' table lock, then under a second lock checks Modbus serial port clashes and writes the entry.
    ''' ArrayOfArrays holds at 0 the adding flag, 1 property names, 2 values aligned with the names
    ''' by index, 3 the sent version, and optionally 4 an import flag.
    ''' </summary>
    Private Shared Function localSetDriverInterfacePropertiesProcess(ArrayOfArrays() As Object, Version As Integer, Name As String) As String()
        Dim ReturnValues(1) As String
        Dim PropertyNames() As String
        Dim PropertyValues() As Object
        Dim ConnectionType As ConnectionTypes
        Dim SerialPortNumber As Integer
        Dim adding As Boolean

        Try
            ' These assignments rely on implicit conversion from Object; a Nothing at index 3
            ' converts to 0, which keeps the import flag False.
            adding = ArrayOfArrays(0)
            PropertyNames = ArrayOfArrays(1)
            PropertyValues = ArrayOfArrays(2)
            Dim Versionsent As Integer = ArrayOfArrays(3)
            Dim bIsImportConfig As Boolean = False
            ' The import flag is read only when the sent version is 3 or higher and a fifth
            ' element exists, so shorter arrays are never indexed past their end.
            If Versionsent >= 3 Then
                If ArrayOfArrays.GetLength(0) > 4 Then bIsImportConfig = ArrayOfArrays(4)
            End If
            Dim ProposedDriverInterfaceName As String = ""
            Dim ProposedDriverInterfaceDisplayName As String = ""
            Dim SerialPortName As String = ""

            Dim serialcheck As Boolean = False
            Dim SerialPortProvided As Boolean = False
            ' From Version 2 the Name argument is the key of the entry to change and starts out as
            ' the display name too.
            If Version >= 2 Then
                ProposedDriverInterfaceName = Name
                ProposedDriverInterfaceDisplayName = Name
            End If
            Dim DriverType As String = ""

            For i = 0 To PropertyNames.GetLength(0) - 1
                Select Case PropertyNames(i)
                    Case "Driver"
                        DriverType = PropertyValues(i)
                    Case "Name"
                        ProposedDriverInterfaceDisplayName = PropertyValues(i)
                        ' From Version 2 a "Name" property changes only the display name, so key
                        ' "A" with Name "B" means rename A to B; below Version 2 it sets both, so
                        ' no rename can arise.
                        If Version >= 2 Then Continue For
                        ProposedDriverInterfaceName = PropertyValues(i)
                    Case "Connection"
                        ' serialcheck records that a Connection property was present; the port
                        ' clash test below needs both it and a port property.
                        serialcheck = True
                        ' From sent version 2, or whenever it is not text, the connection
                        ' arrives as the enum. Text is matched regardless of case. An
                        ' unmatched value leaves ConnectionType at its default.
                        If Versionsent >= 2 OrElse Not TypeOf PropertyValues(i) Is String Then
                            Select Case CType(PropertyValues(i), ClassOASProperties.ConnectionTypes)
                                Case ClassOASProperties.ConnectionTypes.Ethernet
                                    ConnectionType = ConnectionTypes.Ethernet
                                Case ClassOASProperties.ConnectionTypes.Serial
                                    ConnectionType = ConnectionTypes.Serial
                                Case ClassOASProperties.ConnectionTypes.Simulation
                                    ConnectionType = ConnectionTypes.Simulation
                            End Select
                        Else
                            Select Case CType(PropertyValues(i), String).ToUpper
                                Case "ETHERNET"
                                    ConnectionType = ConnectionTypes.Ethernet
                                Case "SERIAL"
                                    ConnectionType = ConnectionTypes.Serial
                                Case "SIMULATION"
                                    ConnectionType = ConnectionTypes.Simulation
                            End Select
                        End If
                    Case "SerialPortNumber"
                        SerialPortProvided = True
                        ' SerialPortNumber is compared on Windows and SerialPortName elsewhere in
                        ' the clash test below; either one marks a port as provided.
                        SerialPortNumber = PropertyValues(i)
                    Case "SerialPortName"
                        SerialPortProvided = True
                        SerialPortName = PropertyValues(i)

                End Select

            Next


            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces

                'Check to see if name is not useable.

                Dim ExistingDriverinterface As IDriverInterface = Nothing
                ' TryGetValue leaves ExistingDriverinterface Nothing when the key is missing, and
                ' TryCast also yields Nothing when the entry is not a ClassDriverInterface.
                DriverInterfaceManager.Instance.m_DriverInterfaces.TryGetValue(ProposedDriverInterfaceName, ExistingDriverinterface)
                ' The name check gets the display name, or the key when the display name is blank,
                ' together with the full request; any non-Nothing message rejects the request
                ' before the table changes.
                Dim errmsg As String = ClassDriverInterface.oBIXNameRefusal(If(ProposedDriverInterfaceDisplayName = "", ProposedDriverInterfaceName, ProposedDriverInterfaceDisplayName), PropertyNames, PropertyValues, TryCast(ExistingDriverinterface, ClassDriverInterface))
                If errmsg IsNot Nothing Then
                    If m_LogErrors Then LogError("Error setting Driver Interface Properties.  " & errmsg)
                    ReturnValues(0) = "Error"
                    ReturnValues(1) = errmsg
                    Return ReturnValues
                End If


                ' In an import the table decides: an existing key means update and a missing one
                ' means add, whatever the caller's flag said. Otherwise the flag must match the
                ' table, so adding an existing key or updating a missing one is an error.
                If bIsImportConfig Then
                    If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(ProposedDriverInterfaceName) Then
                        adding = False
                    Else
                        adding = True
                    End If
                Else
                    If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(ProposedDriverInterfaceName) Then
                        If adding Then
                            ReturnValues(0) = "Error"
                            ReturnValues(1) = "Driver Interface already exists"
                            Return ReturnValues
                        End If
                    Else
                        If adding = False Then
                            ReturnValues(0) = "Error"
                            ReturnValues(1) = ProposedDriverInterfaceName & " does not exist"
                            Return ReturnValues
                        End If
                    End If
                End If

                'Check for name change 
                If adding = False Then
                    ' A rename moves the old entry from its key to the display name, so the
                    ' write below updates it with the supplied properties and keeps the rest.
                    If ProposedDriverInterfaceDisplayName <> "" AndAlso ProposedDriverInterfaceDisplayName <> ProposedDriverInterfaceName Then
                        If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(ProposedDriverInterfaceName) Then
                            ' Add comes before Remove, so the same object is already reachable
                            ' under the new key when the old key is dropped.
                            DriverInterfaceManager.Instance.m_DriverInterfaces.Add(ProposedDriverInterfaceDisplayName, DriverInterfaceManager.Instance.m_DriverInterfaces(ProposedDriverInterfaceName))
                            DriverInterfaceManager.Instance.m_DriverInterfaces.Remove(ProposedDriverInterfaceName)
                            ADriverPropertyChanged = True
                        End If

                    End If
                End If

            End SyncLock

            ' The lock is taken again for the serial port test and the write, so both see the same
            ' table contents.
            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces

                ' The test runs only when a Connection property and a port property were both sent
                ' and the connection resolves to Serial; a request that changes only the port
                ' skips it.
                If serialcheck = True And SerialPortProvided Then
                    If ConnectionType = ConnectionTypes.Serial Then
                        For Each KVP In DriverInterfaceManager.Instance.m_DriverInterfaces
                            ' Each value is read as ClassDriverInterface, so an entry of another
                            ' type would fail the conversion and land in the catch.
                            Dim DeviceInterface As ClassDriverInterface = KVP.Value
                            'Check all existing anyway and see if any serial ports are in use.

                            'Should really assign a property on others to show it is in use and what device is doing it, but this is most likely a poorly designed network... many DeviceInterfaces on the same serial port.
                            If DeviceInterface.Connection = ConnectionTypes.Serial And
                         DriverType = "Modbus" Then ' Only check modbus devices to see if the Serial Port is already in use.
                                '  Modbus RTU shares lines and multiple drops with different unit ID. 
                                'Currently we are only supporting 1:1 serial ports
                                '  Then limit The number of unit IDs by port on the serial driver scanning the ModbusPortCheck06032024

                                'Return error if serial port is already used in windows or name is used in Linux/Raspberry Pi.

                                If OASSystem.WinOS Then 'Serial Port Number
                                    ' The Modbus condition looks at the incoming Driver property,
                                    ' not at the existing entry's type. On Windows ports clash by
                                    ' number: a Modbus request on port 3 meets an existing Serial
                                    ' entry "PLC1" on port 3 and gets an error naming PLC1, unless
                                    ' PLC1 is the request's own key.
                                    If DeviceInterface.SerialPortNumber = SerialPortNumber Then
                                        ' Skipping the request's own key lets an entry keep the
                                        ' port it already has; after a rename that key is the new
                                        ' display name.
                                        If KVP.Key = ProposedDriverInterfaceDisplayName Then Continue For
                                        If m_LogErrors Then LogError("Error setting Driver Interface Properties.  Serial Port Number Is already defined In another driver Interface.")
                                        ReturnValues(0) = "Error"
                                        ReturnValues(1) = "Serial Port Is already In use In Device Interface " & KVP.Key
                                        Return ReturnValues
                                    End If
                                Else 'Serial Port Name.
                                    ' Off Windows ports clash by SerialPortName, with the same
                                    ' own-key exception.
                                    If DeviceInterface.SerialPortName = SerialPortName Then
                                        If KVP.Key = ProposedDriverInterfaceDisplayName Then Continue For
                                        If m_LogErrors Then LogError("Error setting Driver Interface Properties.  Serial Port Name Is already defined In another driver Interface.")
                                        ReturnValues(0) = "Error"
                                        ReturnValues(1) = "Serial Port Is already In use In Device Interface " & KVP.Key
                                        Return ReturnValues
                                    End If
                                End If

                            End If
                        Next
                    End If
                End If


                Dim ClassDriverInterface As ClassDriverInterface
                ' The write is keyed by the display name: an existing entry is updated in place
                ' with SetProperties, passing Version through, and otherwise a new
                ' ClassDriverInterface is built from the arrays and added.
                If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(ProposedDriverInterfaceDisplayName) Then
                    ClassDriverInterface = DriverInterfaceManager.Instance.m_DriverInterfaces.Item(ProposedDriverInterfaceDisplayName)
                    ClassDriverInterface.SetProperties(PropertyNames, PropertyValues, Version)
                Else 'Driver interface does not exist.

                    ClassDriverInterface = New ClassDriverInterface(PropertyNames, PropertyValues)
                    DriverInterfaceManager.Instance.m_DriverInterfaces.Add(ProposedDriverInterfaceDisplayName, ClassDriverInterface)

                    'Update license utilization (if running under license hub)
                    If OASLicense.RunningUnderLicenseHub AndAlso Not OASLicense.LicenseHubResponse.AllocatedDrivers.Contains(ClassDriverInterface.DriverTypeAsString) Then
                        OASLicenseHub.Utils.LicenseHubUtils.UpdateLicense()
                    End If

                End If
                ReDim ReturnValues(0)
                ReturnValues(0) = "Success"
                Return ReturnValues

            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localSetDriverInterfacePropertiesProcess: Main Exception: " & ex.Message)
            ' ReDim restores the two-element error shape whatever size the array had when the
            ' exception occurred.
            ReDim ReturnValues(1)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error setting Driver Interface Properties"

        End Try
        Return ReturnValues
    End Function


#End Region

#Region "Get Driver Interface Properties"
#Region "Get Driver Interface Security"
    ''' <summary>
    ''' Checks the GetDriverParameter permission and, if granted, forwards the name, versions and
    ''' flags unchanged; a denied user gets an error pair before anything is queued.
    ''' </summary>
    Friend Shared Function SecureGetDriverInterfaceProperties(SecUserName As String, SecPasswordEncrypted As String, DriverInterfaceName As String, Version As Integer, CallDirectly As Boolean, ConvertPropertiesVersion As Integer, ReturnAllDrivers As Boolean, UseProtobuf As Boolean) As Object()
        Dim ReturnValues(1) As Object

        Try
            If ValidateUser(SecUserName, SecPasswordEncrypted, "GetDriverParameter") = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Getting Driver Parameters"
                Return ReturnValues
            End If
            Return localGetDriverInterfaceProperties(DriverInterfaceName, Version, ConvertPropertiesVersion, ReturnAllDrivers, UseProtobuf)
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: SecureGetDriverInterfaceProperties: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error obtaining Driver Interfaces"
        End Try
        Return ReturnValues
    End Function
#End Region

    ''' <summary>
    ''' Fetches the driver interface property list for internal validation flows.
    ''' Returns raw property names/values and should not be sent directly to user clients.
    ''' </summary>
    ''' <returns>Core enumeration response payload from localGetDriverInterfaceProperties.</returns>
    Friend Shared Function GetAllDriverInterfacePropertiesInternal() As Object()
        Try
            ' Requests every driver at Version 1 and conversion version 1 without protobuf; the
            ' name is left blank because all drivers are asked for, and any exception becomes a
            ' fixed error pair.
            Return localGetDriverInterfaceProperties("", 1, 1, True, False)
        Catch ex As Exception
            Return {"Error", "Internal driver enumeration failed"}
        End Try
    End Function

    ''' <summary>
    ''' Packs the five arguments into an array in fixed order (name, Version, conversion version,
    ''' all-drivers flag, protobuf flag) and posts it with a fresh GUID, returning the reply or a
    ''' timeout or exception error.
    ''' </summary>
    Private Shared Function localGetDriverInterfaceProperties(DriverInterfaceName As String, Version As Integer, ConvertPropertiesVersion As Integer, ReturnAllDrivers As Boolean, UseProtobuf As Boolean) As Object
        Dim ReturnValues(1) As Object

        Try

            Dim correlationId = Guid.NewGuid().ToString()

            ' Create an array to hold the parameters
            Dim parameters(4) As Object
            parameters(0) = DriverInterfaceName
            parameters(1) = Version
            parameters(2) = ConvertPropertiesVersion
            parameters(3) = ReturnAllDrivers
            parameters(4) = UseProtobuf

            DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject("localGetDriverInterfaceProperties", parameters, correlationId))

            Dim result = WaitForDriverInterfaceConfigResponse(correlationId, DriverInterfaceConfigResponseTimeoutMs)
            If result Is Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Timeout waiting for engine response to GetDriverInterfaceProperties"
                Return ReturnValues
            End If
            Return result.Value

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localGetDriverInterfaceProperties: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error obtaining driver interface names"
        End Try
        Return ReturnValues
    End Function

    ''' <summary>
    ''' Builds the reply for a property read: the defaults sentinel, a sorted dump of every entry,
    ''' or one entry's properties in a shape that depends on Version.
    ''' </summary>
    Private Shared Function localGetDriverInterfacePropertiesProcess(DriverInterfaceName As String, Version As Integer, ConvertPropertiesVersion As Integer, ReturnAllDrivers As Boolean, UseProtobuf As Boolean) As Object
        Dim ReturnValues(1) As Object

        Try

            ' The name "return_defaults" bypasses the table and its lock, returning the default
            ' driver configuration for Version converted with the requested conversion version and
            ' encoding.
            If DriverInterfaceName = "return_defaults" Then
                Dim Prop As New ClassOASProperties()
                Dim defaultDrivers = Prop.GetDefaultDriversConfig(Version)
                Dim convertedData = Prop.ConvertPropertiesToArray(defaultDrivers, ConvertPropertiesVersion, UseProtobuf)
                ReturnValues = {"Success", convertedData}
                Return ReturnValues
            End If
            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                ' The all-drivers reply has three elements: "Success", the parameter type strings,
                ' and one property array per entry, ordered by sorted key so the output does not
                ' depend on table order.
                If ReturnAllDrivers Then

                    'Put all names into an array then sort the array.
                    Dim ResultsWithKeys As New List(Of Object)
                    For Each Key In DriverInterfaceManager.Instance.m_DriverInterfaces.Keys
                        ResultsWithKeys.Add(Key)
                    Next
                    If ResultsWithKeys.Count > 1 Then
                        ResultsWithKeys.Sort()
                    End If
                    ' With an empty table the upper bound is -1, which in VB gives a zero-length
                    ' array, so the reply still succeeds with no entries.
                    Dim ResultsOnlyValues(ResultsWithKeys.Count - 1) As Object
                    Dim ClassDriverInterface As ClassDriverInterface
                    For i = 0 To ResultsWithKeys.Count - 1
                        Dim Key = ResultsWithKeys(i)
                        ClassDriverInterface = DriverInterfaceManager.Instance.m_DriverInterfaces.Item(Key)
                        ResultsOnlyValues(i) = ClassDriverInterface.GetProperties(False) 'Getting the values takes longer for Unified than all other code.
                    Next


                    ReDim ReturnValues(2)
                    ReturnValues(0) = "Success"
                    ReturnValues(1) = GetDriverInterface_ParameterType_Strings()
                    ReturnValues(2) = ResultsOnlyValues


                Else 'Returns a single driver.

                    Dim ClassDriverInterface As ClassDriverInterface
                    If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(DriverInterfaceName) Then
                        ClassDriverInterface = DriverInterfaceManager.Instance.m_DriverInterfaces.Item(DriverInterfaceName)

                        ' Version 2 and up returns two elements, a combined names-and-values
                        ' payload built with the conversion version and protobuf flag; below
                        ' Version 2 three elements come back: names, then values from
                        ' GetProperties(False).
                        If Version >= 2 Then
                            ReturnValues(0) = "Success"
                            ReturnValues(1) = ClassDriverInterface.GetPropertyNamesAndValues(Version, ConvertPropertiesVersion, UseProtobuf)
                        Else
                            ReDim ReturnValues(2)
                            ReturnValues(0) = "Success"
                            ReturnValues(1) = ClassDriverInterface.GetPropertyNames()
                            Dim DriverData() As Object = ClassDriverInterface.GetProperties(False)
                            ' For an OPCUA entry, index 48 of DriverData is replaced with
                            ' "PrevBrowse_" plus the requested name, so "UA1" gives
                            ' "PrevBrowse_UA1".
                            If CStr(DriverData(1)) = "OPCUA" Then
                                DriverData(48) = "PrevBrowse_" & DriverInterfaceName
                            End If
                            ReturnValues(2) = DriverData
                        End If
                    Else
                        ReturnValues(0) = "Error"
                        ReturnValues(1) = "Driver Interface Does Not Exist"
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localGetDriverInterfaceProperties: Main Exception: " & ex.Message)
            ReDim ReturnValues(1)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error obtaining Driver Interface Properties"
        End Try
        Return ReturnValues
    End Function
#End Region

#Region "Driver Interface Control"

    ''' <summary>
    ''' Probes a schema registry after checking the GetDriverInterfaceProperties user right and that
    ''' a non-blank URL was given; replies here use lowercase "ok" or "error", unlike the rest of
    ''' this file.
    ''' </summary>
    Friend Shared Function TestSchemaRegistryConnection(SecUserName As String, SecPasswordEncrypted As String, url As String, username As String, apiKey As String) As String()
        Dim ReturnValues(1) As String

        Try
            Dim ErrMsg As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDriverInterfaceProperties", ErrMsg, False) Then
                ReturnValues(0) = "error"
                ReturnValues(1) = "Invalid Security Access for Testing the Schema Registry Connection" & vbCrLf & vbCrLf & ErrMsg
                Return ReturnValues
            End If

            If String.IsNullOrWhiteSpace(url) Then
                ReturnValues(0) = "error"
                ReturnValues(1) = "Schema Registry URL is required"
                Return ReturnValues
            End If

            Return TestSchemaRegistryConnectionDirect(url, username, apiKey)

        Catch ex As Exception
            ReturnValues(0) = "error"
            ReturnValues(1) = "Error testing the schema registry connection: " & ex.Message
        End Try

        Return ReturnValues
    End Function

    ''' <summary>
    ''' Sends one GET to the registry's subjects list with a fresh HttpClient limited to 10 seconds;
    ''' any success status code counts as connected, and any other code is reported with its status
    ''' and reason phrase.
    ''' </summary>
    Private Shared Function TestSchemaRegistryConnectionDirect(url As String, username As String, apiKey As String) As String()
        Dim ReturnValues(1) As String
        Try

            Using httpClient As New System.Net.Http.HttpClient()
            httpClient.Timeout = TimeSpan.FromSeconds(10)

            ' Add authentication header if credentials are provided
            If Not String.IsNullOrWhiteSpace(username) AndAlso Not String.IsNullOrWhiteSpace(apiKey) Then
                Dim credentials As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes($"{username}:{apiKey}"))
                httpClient.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Basic", credentials)
            End If

            ' Test connection by getting subjects list (simple, lightweight endpoint)
            Dim baseUrl As String = url.TrimEnd("/"c)
            ' TrimEnd removes every trailing slash first, so a URL ending in "/" or "//" still
            ' yields a single slash before "subjects".
            Dim testUrl As String = $"{baseUrl}/subjects"

            ' Reading Result blocks until the request completes, and a failure arrives wrapped in
            ' an AggregateException, which is why the catches below test InnerException.
            Dim task As System.Threading.Tasks.Task(Of System.Net.Http.HttpResponseMessage) = httpClient.GetAsync(testUrl)
            Using response As System.Net.Http.HttpResponseMessage = task.Result

            If response.IsSuccessStatusCode Then
                ReturnValues(0) = "ok"
                ReturnValues(1) = $"Successfully connected to Schema Registry at {url}"
                Return ReturnValues
            Else
                ReturnValues(0) = "error"
                ReturnValues(1) = $"Failed to connect to Schema Registry. Status: {response.StatusCode}, Reason: {response.ReasonPhrase}"
                Return ReturnValues
            End If
            End Using
            End Using

        Catch ex As System.AggregateException When TypeOf ex.InnerException Is System.Net.Http.HttpRequestException
            ' A network-level failure such as an unreachable host reports the inner
            ' HttpRequestException message.
            ReturnValues(0) = "error"
            ReturnValues(1) = $"Network error connecting to Schema Registry: {ex.InnerException.Message}"
        Catch ex As System.AggregateException When TypeOf ex.InnerException Is System.Threading.Tasks.TaskCanceledException
            ' HttpClient signals its Timeout by cancelling the task, so TaskCanceledException maps
            ' to the 10-second message that matches the Timeout set above.
            ReturnValues(0) = "error"
            ReturnValues(1) = "Schema Registry connection timed out after 10 seconds"
        Catch ex As Exception
            ' Anything else, including an AggregateException with another inner type or a
            ' malformed URL, falls through to this general reply.
            ReturnValues(0) = "error"
            ReturnValues(1) = $"Error testing Schema Registry connection: {ex.Message}"
        End Try

        Return ReturnValues
    End Function

#End Region

#End Region


End Class
