' Builds the engine's diagnostic status report and provides a few text helpers. GetSystemStatus
' reads shared settings, license error lists, thread-pool figures, collection counts and execution
' counters. It writes each line into one master list and usually also into one category list.
' SecureGetSystemStatus checks the user before delegating to it. Version 2 or higher returns a
' two-element Object array whose second item is the named categories converted by
' ClassOASProperties; lower versions return the flat array of lines. localGetAllDataSources lists
' data-source names, and the two FullConvertForExcel functions prepare single values for CSV
' cells.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports BrateRa

Module ModuleCommon_Status

    ''' <summary>
    ''' Returns the data-source names to offer: the fixed built-in names first, in the order added
    ''' here, then every driver type reported by the driver SDK, sorted among themselves.
    ''' IsValueParameter only switches four extra built-in names on or off, so the fixed part has 28
    ''' entries when it is True and 24 when it is False.
    ''' </summary>
    Friend Function localGetAllDataSources(IsValueParameter As Boolean) As String()


        ' The fixed names are added in this exact order and are not re-sorted afterwards, so the
        ' position of each entry in the returned array follows this sequence rather than
        ' alphabetical order.
        Dim localAllNames As New List(Of String)
        localAllNames.Add("Value")
        localAllNames.Add("AB Classic")
        localAllNames.Add("AB Logix")
        localAllNames.Add("AB Smart")
        localAllNames.Add("AWS IoT Gateway")
        localAllNames.Add("Azure IoT")
        localAllNames.Add("Calculation")
        localAllNames.Add("CANBus")
        localAllNames.Add("Database")
        localAllNames.Add("File")
        localAllNames.Add("GPIO")
        ' JSON is offered only when the caller asks for the value-parameter variant of the list;
        ' with False it is left out and Kafka directly follows GPIO.
        If IsValueParameter Then localAllNames.Add("JSON")
        localAllNames.Add("Kafka")
        localAllNames.Add("Modbus")
        localAllNames.Add("MQTT")
        ' MTConnect and oBIX are added together under the same condition as JSON, between MQTT and
        ' OPC.
        If IsValueParameter Then
            localAllNames.Add("MTConnect")
            localAllNames.Add("oBIX")
        End If
        ' BACnet is added after oBIX rather than in alphabetical position, so with
        ' IsValueParameter True the sequence runs MQTT, MTConnect, oBIX, BACnet, OPC.
        If IsValueParameter Then localAllNames.Add("BACnet")
        localAllNames.Add("OPC")
        localAllNames.Add("OPC UA")
        localAllNames.Add("Siemens")
        localAllNames.Add("Simulation")
        localAllNames.Add("SNMP")
        localAllNames.Add("Sparkplug B")
        localAllNames.Add("System")
        localAllNames.Add("Tag")
        localAllNames.Add("Time")
        localAllNames.Add("UDP Client Tag")
        ' Asks the driver SDK object for the names of the driver interface types it knows about;
        ' these follow all the fixed names in the result.
        Dim driverInterfaceTypeNames() As String = OASUDI.m_UDIDriverSDK.GetDriverTypes()
        ' The driver type names are copied into a List(Of Object) so they can be sorted without
        ' changing the array returned by the SDK.
        Dim akp As New List(Of Object)
        Dim interfaceType As String
        For Each interfaceType In driverInterfaceTypeNames
            akp.Add(interfaceType)
        Next
        ' Nothing is appended when the SDK reports no driver types, and the sort is skipped for a
        ' single entry because one item is already in order.
        If akp.Count > 0 Then
            ' The list holds only strings, so the default comparer sorts them by string
            ' comparison; for example, driver types "Zeta" and "Alpha" are appended as "Alpha",
            ' "Zeta".
            If akp.Count > 1 Then akp.Sort()
            ' Each sorted driver type is cast back to String and appended after the fixed names;
            ' no duplicate check is made, so a driver type whose name matches a built-in name
            ' appears twice.
            For Each objDriverInterfaceType As Object In akp
                interfaceType = CType(objDriverInterfaceType, String)
                localAllNames.Add(interfaceType)
            Next
        End If
        ' The caller receives a new array, so changes to it do not affect any shared list.
        Return localAllNames.ToArray

    End Function

    ''' <summary>
    ''' Makes a value safe for a single CSV cell by removing every kind of line break and then
    ''' always wrapping it in double quotes, doubling any quotes inside. Unlike FullConvertForExcel,
    ''' it quotes even when the text holds no delimiter or quote.
    ''' </summary>
    Private Function FullConvertForExcelForceString(StringToConvert As String) As String

        Try

            ' A Nothing input is passed straight back as Nothing rather than being turned into an
            ' empty quoted cell.
            If StringToConvert Is Nothing Then Return StringToConvert

            ' U+2028 (line separator) and U+2029 (paragraph separator) are Unicode line breaks, so
            ' they are removed along with CR and LF to keep the value on one CSV row.
            Dim LS As String = ChrW(&H2028).ToString
            Dim PS As String = ChrW(&H2029).ToString

            ' The Contains checks only decide whether any Replace calls run; text without breaks
            ' skips the five Replace passes and keeps the same result.
            If StringToConvert.Contains(vbCrLf) OrElse StringToConvert.Contains(vbCr) OrElse StringToConvert.Contains(vbLf) OrElse StringToConvert.Contains(LS) OrElse StringToConvert.Contains(PS) Then
                ' Line breaks are deleted, not replaced by spaces, so the words around them are
                ' joined directly; for example "ab" CR LF "cd" becomes "abcd".
                StringToConvert = StringToConvert.Replace(vbCrLf, "")
                StringToConvert = StringToConvert.Replace(vbCr, "")
                StringToConvert = StringToConvert.Replace(vbLf, "")
                StringToConvert = StringToConvert.Replace(LS, "")
                StringToConvert = StringToConvert.Replace(PS, "")
            End If

            ' Embedded quotes are doubled and the whole value is wrapped in quotes, as CSV readers
            ' expect; for example the text ab"c becomes "ab""c", and an empty string becomes two
            ' quote characters.
            Return Chr(34) & StringToConvert.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)

        Catch ex As Exception
            ' On any exception the error is logged when error logging is on, and an empty string
            ' is returned so the caller still gets a cell value.
            If m_LogErrors Then LogError("ModuleCommon: FullConvertForExcelForceString: Main Exception: " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Prepares a value for a CSV cell. It removes line breaks the same way as the force-quote
    ''' variant, but adds quotes only when the text holds the configured CSVDelimiter or a double
    ''' quote, and otherwise returns the text unchanged.
    ''' </summary>
    Friend Function FullConvertForExcel(StringToConvert As String) As String

        Try

            ' Nothing comes back as Nothing, so callers that concatenate the result get the same
            ' outcome as with an empty string.
            If StringToConvert Is Nothing Then Return StringToConvert

            ' The same two Unicode separators as in the force-quote variant are removed, so no
            ' break of any kind can split a row.
            Dim LS As String = ChrW(&H2028).ToString
            Dim PS As String = ChrW(&H2029).ToString

            ' The breaks are removed before the quoting test, so a value whose only special
            ' characters were line breaks ends up unquoted; for example "a" LF "b" becomes ab.
            If StringToConvert.Contains(vbCrLf) OrElse StringToConvert.Contains(vbCr) OrElse StringToConvert.Contains(vbLf) OrElse StringToConvert.Contains(LS) OrElse StringToConvert.Contains(PS) Then
                StringToConvert = StringToConvert.Replace(vbCrLf, "")
                StringToConvert = StringToConvert.Replace(vbCr, "")
                StringToConvert = StringToConvert.Replace(vbLf, "")
                StringToConvert = StringToConvert.Replace(LS, "")
                StringToConvert = StringToConvert.Replace(PS, "")
            End If
            ' Quoting depends on the shared CSVDelimiter, so changing the export delimiter changes
            ' which values get quoted; with delimiter "," the text a,b needs quotes but a;b does
            ' not.
            If StringToConvert.Contains(CSVDelimiter) Or StringToConvert.Contains(Chr(34)) Then

                ' Inner quotes are doubled before wrapping, so a value such as 5"x becomes "5""x",
                ' which a CSV reader turns back into 5"x.
                Return Chr(34) & StringToConvert.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)

            Else
                ' Text with neither delimiter nor quote is returned exactly as cleaned, with no
                ' added quotes.
                Return StringToConvert
            End If

        Catch ex As Exception
            ' Failures are logged when enabled and turned into an empty string, so one bad value
            ' does not stop a whole export.
            If m_LogErrors Then LogError("ModuleCommon: FullConvertForExcel: Main Exception: " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Entry point that checks the caller's user name and encrypted password for the
    ''' GetSystemStatus operation before building the report. UseProtobuf is always False on this
    ''' path.
    ''' </summary>
    Friend Function SecureGetSystemStatus(UserName As String, EncrypPassword As String, Version As Integer, ConvertPropertiesVersion As Integer) As Object

        Dim msg As String = ""

        ' When the check fails, the caller gets a one-element array holding a fixed message, two
        ' line breaks and whatever text ValidUserID put into msg. This comes back instead of the
        ' "Success"/"Error" pair used for Version 2 and higher.
        If Not ValidUserID(UserName, EncrypPassword, "GetSystemStatus", msg, False) Then Return {"Invalid Security Access to Obtain System Status" & vbCrLf & vbCrLf & msg}

        ' After a successful check the two version numbers are passed through unchanged, so the
        ' output format depends only on the caller's Version.
        Return GetSystemStatus(Version, ConvertPropertiesVersion, False)

    End Function

    ''' <summary>
    ''' Builds the status report. Each fact is formatted once as a line and added to alStatus, the
    ''' full report, and usually to one category list. Version 2 and higher returns {"Success",
    ''' converted properties}, where each of 20 named properties holds the joined lines of one list.
    ''' A lower Version returns alStatus as a plain string array. On an exception, Version 2 and
    ''' higher returns {"Error", message}; lower versions return the lines gathered so far, with a
    ''' runtime-state line added if it is not yet there.
    ''' </summary>
    Friend Function GetSystemStatus(Version As Integer, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object


        ' alStatus is declared outside the Try so the Catch block can still return whatever lines
        ' were gathered before the failure.
        Dim alStatus As New List(Of String)

        Try

            ' Each of these lists collects the lines for one named property of the Version 2
            ' output; their order of declaration does not matter, only the order of the property
            ' blocks near the end.
            Dim alTotals As New List(Of Object)
            Dim alDefaults As New List(Of Object)
            Dim alStatusForProp As New List(Of Object)
            Dim alLicense As New List(Of Object)
            Dim alUpdateVersion As New List(Of Object)
            Dim alLogging As New List(Of Object)
            Dim alTime As New List(Of Object)
            Dim alOPC As New List(Of Object)
            Dim alNetwork As New List(Of Object)
            Dim alModbus As New List(Of Object)
            Dim alDataRoute As New List(Of Object)
            Dim alAlarms As New List(Of Object)
            Dim alData_AlarmLogging As New List(Of Object)
            Dim alClients As New List(Of Object)
            Dim alCommon As New List(Of Object)
            Dim alStatisticFunctions As New List(Of Object)
            Dim alRetainValues As New List(Of Object)
            Dim alExecutions As New List(Of Object)
            Dim alTimeOn As New List(Of Object)

            ' Used only to count the trend chart clients, by copying their keys while the chart
            ' collection is locked.
            Dim dicTrendClients As New Dictionary(Of String, Object)

            ' The first line names the operating system the engine runs on; it goes to both the
            ' full report and the Status property.
            If LinuxOS Then
                alStatus.Add("Linux " & OEM_Short_Product_Name & " Engine")
                alStatusForProp.Add("Linux " & OEM_Short_Product_Name & " Engine")
            ElseIf WinOS Then
                alStatus.Add("Win-Core " & OEM_Short_Product_Name & " Engine")
                alStatusForProp.Add("Win-Core " & OEM_Short_Product_Name & " Engine")
            Else
                alStatus.Add("Unknown OS " & OEM_Short_Product_Name & " Engine")
                alStatusForProp.Add("Unknown OS " & OEM_Short_Product_Name & " Engine")
            End If
            ' These version and processor lines go into both the full report and the Status
            ' property, so any new general fact meant for the Status view must be added to both
            ' lists.
            alStatus.Add("Processor Type: " & NETCoreProcessType)
            alStatusForProp.Add("Processor Type: " & NETCoreProcessType)
            alStatus.Add("Service Version: " & System.Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString)
            alStatusForProp.Add("Service Version: " & System.Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString)
            alStatus.Add("Service Interface Version: " & VersionNumber.ToString)
            alStatusForProp.Add("Service Interface Version: " & VersionNumber.ToString)
            ' Any exception from GetLicenseString is swallowed so that a license lookup problem
            ' does not stop the rest of the report. If the first call succeeds and the second
            ' throws, the line appears in the full report but not in the Status property.
            Try
                alStatus.Add("License Summary: " & OASLicense.GetLicenseString)
                alStatusForProp.Add("License Summary: " & OASLicense.GetLicenseString)
            Catch
            End Try


            ' The raw license code and the full license text go to the License property. A blank
            ' line follows each so that the sections stay visually separated when the lines are
            ' joined.
            Dim strLicenseCode As String = OASLicense.RawLicenseCode

            alStatus.Add("License Code: " & strLicenseCode)
            alLicense.Add("License Code: " & strLicenseCode)
            alStatus.Add("")
            alLicense.Add("")

            ' LicenseString is the full license text; this is separate from the summary added
            ' earlier through GetLicenseString.
            alStatus.Add(OASLicense.LicenseString)
            alLicense.Add(OASLicense.LicenseString)
            alStatus.Add("")
            alLicense.Add("")

            ' Each license error collection produces a section only when it holds entries: a
            ' heading starting with three asterisks, one line per error indented by a single
            ' space, then a blank line. The same pattern repeats below for each collection.
            If OASLicense.SetErrors.Count > 0 Then
                alStatus.Add("*** License Set Errors:")
                alLicense.Add("*** License Set Errors:")
                For Each strError As String In OASLicense.SetErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            If OASLicense.LicenseCodeErrors.Count > 0 Then
                alStatus.Add("*** License Code Errors:")
                alLicense.Add("*** License Code Errors:")
                For Each strError As String In OASLicense.LicenseCodeErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            ' Errors from reading hardware identifiers follow the same heading, indent and
            ' blank-line pattern, one section per identifier source.
            If OASLicense.GetMotherBoardSerialNumberErrors.Count > 0 Then
                alStatus.Add("*** License Motherboard Errors:")
                alLicense.Add("*** License Motherboard Errors:")
                For Each strError As String In OASLicense.GetMotherBoardSerialNumberErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            If OASLicense.GetBiosUUIDErrors.Count > 0 Then
                alStatus.Add("*** License Bios UUID Errors:")
                alLicense.Add("*** License Bios UUID Errors:")
                For Each strError As String In OASLicense.GetBiosUUIDErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            If OASLicense.GetProcessorIDErrors.Count > 0 Then
                alStatus.Add("*** License Processor ID Errors:")
                alLicense.Add("*** License Processor ID Errors:")
                For Each strError As String In OASLicense.GetProcessorIDErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            If OASLicense.GetDiskDriveIDErrors.Count > 0 Then
                alStatus.Add("*** License Disk Drive ID Errors:")
                alLicense.Add("*** License Disk Drive ID Errors:")
                For Each strError As String In OASLicense.GetDiskDriveIDErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            If OASLicense.GetDriveSerialNumberErrors.Count > 0 Then
                alStatus.Add("*** License Drive Serial Number Errors:")
                alLicense.Add("*** License Drive Serial Number Errors:")
                For Each strError As String In OASLicense.GetDriveSerialNumberErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            ' Serial-number verification, save and load errors are reported in the same way, last
            ' in the license block.
            If OASLicense.VerifySerialNumberErrors.Count > 0 Then
                alStatus.Add("*** License Verify Serial Number Errors:")
                alLicense.Add("*** License Verify Serial Number Errors:")
                For Each strError As String In OASLicense.VerifySerialNumberErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            If OASLicense.SaveErrors.Count > 0 Then
                alStatus.Add("*** License Save Errors:")
                alLicense.Add("*** License Save Errors:")
                For Each strError As String In OASLicense.SaveErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If
            If OASLicense.LoadErrors.Count > 0 Then
                alStatus.Add("*** License Load Errors:")
                alLicense.Add("*** License Load Errors:")
                For Each strError As String In OASLicense.LoadErrors
                    alStatus.Add(" " & strError)
                    alLicense.Add(" " & strError)
                Next
                alStatus.Add("")
                alLicense.Add("")
            End If

            ' Success is checked first, so if both flags were set only the success line would
            ' appear; if neither is set, no outcome line is written at all.
            If JalbeRaVersion.VersionUpdateSuccess Then
                alStatus.Add("Update Version Successful")
                alUpdateVersion.Add("Update Version Successful")
            ElseIf JalbeRaVersion.VersionUpdateFailure Then
                alStatus.Add("Update Version Failed")
                alUpdateVersion.Add("Update Version Failed")
            End If
            ' Each entry of the version update list is written indented by one space under a
            ' heading; when the list is empty, only the Update Version property gets the "not
            ' available" line and the full report gets nothing.
            If JalbeRaVersion.VersionUpdateList.Count > 0 Then
                alStatus.Add("Update Version Status:")
                alUpdateVersion.Add("Update Version Status:")
                For Each strString As String In JalbeRaVersion.VersionUpdateList
                    alStatus.Add(" " & strString)
                    alUpdateVersion.Add(" " & strString)
                Next
                ' The blank separator goes only into the full report, so the Update Version
                ' property ends directly after its last entry.
                alStatus.Add("")
            Else
                alUpdateVersion.Add("Update Version status not available")
            End If

            ' This runtime-state line is the one the Catch block looks for by the text "Runtime
            ' Mode" or "Is Stopped", so changing its wording would make the error path add a
            ' second state line.
            If m_InRuntime Then
                alStatus.Add("Service In Runtime Mode")
                alStatusForProp.Add("Service In Runtime Mode")
            Else
                alStatus.Add("Service Is Stopped")
                alStatusForProp.Add("Service Is Stopped")
            End If
            Dim intMaxWorkerThreads As Integer
            Dim intMaxPortThreads As Integer

            ' GetMaxThreads fills the two ByRef variables with the thread pool's upper limits for
            ' worker threads and I/O completion threads.
            System.Threading.ThreadPool.GetMaxThreads(intMaxWorkerThreads, intMaxPortThreads)
            alStatus.Add("Max Worker Threads: " & intMaxWorkerThreads.ToString)
            alStatusForProp.Add("Max Worker Threads: " & intMaxWorkerThreads.ToString)
            alStatus.Add("Max Port Threads: " & intMaxPortThreads.ToString)
            alStatusForProp.Add("Max Port Threads: " & intMaxPortThreads.ToString)

            ' The same two variables are reused for GetAvailableThreads, so after this call they
            ' hold how many more threads the pool can start, not the maximums.
            System.Threading.ThreadPool.GetAvailableThreads(intMaxWorkerThreads, intMaxPortThreads)
            alStatus.Add("Available Worker Threads: " & intMaxWorkerThreads.ToString)
            alStatusForProp.Add("Available Worker Threads: " & intMaxWorkerThreads.ToString)
            alStatus.Add("Available Port Threads: " & intMaxPortThreads.ToString)
            alStatusForProp.Add("Available Port Threads: " & intMaxPortThreads.ToString)


            ' Counts the operating-system threads of the whole process, which includes threads
            ' outside the thread pool, so it can exceed the pool figures above.
            alStatus.Add("Running Threads: " & System.Diagnostics.Process.GetCurrentProcess.Threads.Count.ToString)
            alStatusForProp.Add("Running Threads: " & System.Diagnostics.Process.GetCurrentProcess.Threads.Count.ToString)
            ' The comm-rate lines label each rate with the configured product service names.
            alStatus.Add("Maximum Number of Driver Interface Threads: " & MaxDriverInterfaceThreads.ToString)
            alStatusForProp.Add("Maximum Number of Driver Interface Threads: " & MaxDriverInterfaceThreads.ToString)
            alStatus.Add(OEM_Classic_OPC_Service & " Comm Rate: " & OASDataServiceCommRate.ToString)
            alStatusForProp.Add(OEM_Classic_OPC_Service & " Comm Rate: " & OASDataServiceCommRate.ToString)
            alStatus.Add(OEM_Reports_Service & " Comm Rate: " & OASDatabaseServiceCommRate.ToString)
            alStatusForProp.Add(OEM_Reports_Service & " Comm Rate: " & OASDatabaseServiceCommRate.ToString)

            ' Section headings and underlines are added only to the full report; the category
            ' lists carry no headings of their own unless written into them explicitly.
            alStatus.Add("")
            alStatus.Add("Defaults")
            alStatus.Add("--------")
            ' For each configuration type, the line names the file path when that type is set to
            ' load automatically, and otherwise states that no file is specified. Each line also
            ' goes to the DefaultFiles property.
            If m_LoadDefaultTagConfiguration Then
                alStatus.Add("Default Tag Configuration File is " & m_TagConfigurationFilePath)
                alDefaults.Add("Default Tag Configuration File is " & m_TagConfigurationFilePath)
            Else
                alStatus.Add("Tag Configuration File is not specified to load automatically")
                alDefaults.Add("Tag Configuration File is not specified to load automatically")
            End If
            If m_LoadDefaultDBConfiguration Then
                alStatus.Add("Default Data Logging Configuration File is " & m_DBConfigurationFilePath)
                alDefaults.Add("Default Data Logging Configuration File is " & m_DBConfigurationFilePath)
            Else
                alStatus.Add("Data Logging Configuration File is not specified to load automatically")
                alDefaults.Add("Data Logging Configuration File is not specified to load automatically")
            End If
            If m_LoadDefaultAlarmDBConfiguration Then
                alStatus.Add("Default Alarm Logging Configuration File is " & m_AlarmDBConfigurationFilePath)
                alDefaults.Add("Default Alarm Logging Configuration File is " & m_AlarmDBConfigurationFilePath)
            Else
                alStatus.Add("Alarm Logging Configuration File is not specified to load automatically")
                alDefaults.Add("Alarm Logging Configuration File is not specified to load automatically")
            End If
            If m_LoadDefaultReportConfiguration Then
                alStatus.Add("Default Report Configuration File is " & m_ReportConfigurationFilePath)
                alDefaults.Add("Default Report Configuration File is " & m_ReportConfigurationFilePath)
            Else
                alStatus.Add("Report Configuration File is not specified to load automatically")
                alDefaults.Add("Report Configuration File is not specified to load automatically")
            End If
            If m_LoadDefaultRecipeConfiguration Then
                alStatus.Add("Default Recipe Configuration File is " & m_RecipeConfigurationFilePath)
                alDefaults.Add("Default Recipe Configuration File is " & m_RecipeConfigurationFilePath)
            Else
                alStatus.Add("Recipe Configuration File is not specified to load automatically")
                alDefaults.Add("Recipe Configuration File is not specified to load automatically")
            End If
            If m_LoadDefaultDataRouteConfiguration Then
                alStatus.Add("Default Data Route Configuration File is " & m_DataRouteConfigurationFilePath)
                alDefaults.Add("Default Data Route Configuration File is " & m_DataRouteConfigurationFilePath)
            Else
                alStatus.Add("Data Route Configuration File is not specified to load automatically")
                alDefaults.Add("Data Route Configuration File is not specified to load automatically")
            End If
            If m_LoadDefaultAlarmNotificationConfiguration Then
                alStatus.Add("Default Alarm Notification Configuration File is " & m_AlarmNotificationConfigurationFilePath)
                alDefaults.Add("Default Alarm Notification Configuration File is " & m_AlarmNotificationConfigurationFilePath)
            Else
                alStatus.Add("Alarm Notification Configuration File is not specified to load automatically")
                alDefaults.Add("Alarm Notification Configuration File is not specified to load automatically")
            End If
            ' The UDP, Live Data Cloud and AE OPC server file lines use the shorter "is not
            ' specified" wording but follow the same flag-then-path pattern.
            If m_LoadDefaultUDPBroadcastConfiguration Then
                alStatus.Add("Default UDP Broadcast File is " & m_UDPBroadcastConfigurationFilePath)
                alDefaults.Add("Default UDP Broadcast File is " & m_UDPBroadcastConfigurationFilePath)
            Else
                alStatus.Add("Default UDP Broadcast File is not specified")
                alDefaults.Add("Default UDP Broadcast File is not specified")
            End If
            If m_LoadDefaultUDPReceiveConfiguration Then
                alStatus.Add("Default UDP Receive File is " & m_UDPReceiveConfigurationFilePath)
                alDefaults.Add("Default UDP Receive File is " & m_UDPReceiveConfigurationFilePath)
            Else
                alStatus.Add("Default UDP Receive File is not specified")
                alDefaults.Add("Default UDP Receive File is not specified")
            End If
            If m_LoadDefaultRemoteSCADAHostServersConfiguration Then
                alStatus.Add("Default Live Data Cloud File is " & m_RemoteSCADAHostServersConfigurationFilePath)
                alDefaults.Add("Default Live Data Cloud File is " & m_RemoteSCADAHostServersConfigurationFilePath)
            Else
                alStatus.Add("Default Live Data Cloud File is not specified")
                alDefaults.Add("Default Live Data Cloud File is not specified")
            End If
            If m_LoadDefaultAEOPCServersConfiguration Then
                alStatus.Add("Default AE OPC Servers File is " & m_AEOPCServersConfigurationFilePath)
                alDefaults.Add("Default AE OPC Servers File is " & m_AEOPCServersConfigurationFilePath)
            Else
                alStatus.Add("Default AE OPC Servers File is not specified")
                alDefaults.Add("Default AE OPC Servers File is not specified")
            End If

            ' Error logging shows its path only when enabled, and the retention line appears only
            ' when automatic deletion is also enabled, with the day count after "deleted after".
            If OASLogs.m_LogErrors Then
                alStatus.Add("Error Logging Is Enabled to " & OASLogs.m_LogErrorsPath)
                alLogging.Add("Error Logging Is Enabled to " & OASLogs.m_LogErrorsPath)
                If OASLogs.DeleteLogErrors Then
                    alStatus.Add("Error Logs are automatically deleted after " & OASLogs.DeleteLogErrorsDays.ToString & " days")
                    alLogging.Add("Error Logs are automatically deleted after " & OASLogs.DeleteLogErrorsDays.ToString & " days")
                End If
            Else
                alStatus.Add("Error Logging Is Disabled")
                alLogging.Add("Error Logging Is Disabled")
            End If

            ' Communication error logging uses its own enable flag, path and retention setting,
            ' reported in the same way as general error logging.
            If OASLogs.m_LogOPCErrors Then
                alStatus.Add("Communication Error Logging Is Enabled to " & OASLogs.m_LogOPCErrorsPath)
                alLogging.Add("Communication Error Logging Is Enabled to " & OASLogs.m_LogOPCErrorsPath)
                If OASLogs.DeleteLogOPCErrors Then
                    alStatus.Add("Communication Error Logs are automatically deleted after " & OASLogs.DeleteLogOPCErrorsDays.ToString & " days")
                    alLogging.Add("Communication Error Logs are automatically deleted after " & OASLogs.DeleteLogOPCErrorsDays.ToString & " days")
                End If
            Else
                alStatus.Add("Communication Error Logging Is Disabled")
                alLogging.Add("Communication Error Logging Is Disabled")
            End If


            ' Transaction logging is reported as enabled when OneOrMoreTransactionLogsEnabled
            ' returns True, rather than from a single flag, and then shows the shared transaction
            ' log path and retention.
            If OneOrMoreTransactionLogsEnabled() Then
                alStatus.Add("Transaction Logging Is Enabled to " & m_LogTransactionsPath)
                alLogging.Add("Transaction Logging Is Enabled to " & m_LogTransactionsPath)
                If DeleteLogTransactions Then
                    alStatus.Add("Transaction Logs are automatically deleted after " & DeleteLogTransactionsDays.ToString & " days")
                    alLogging.Add("Transaction Logs are automatically deleted after " & DeleteLogTransactionsDays.ToString & " days")
                End If
            Else
                alStatus.Add("Transaction Logging Is Disabled")
                alLogging.Add("Transaction Logging Is Disabled")
            End If
            ' UDI transaction logging has its own flag, path and retention setting, independent of
            ' the transaction logging line above.
            If m_LogUDITransactions Then
                alStatus.Add("UDI Transaction Logging Is Enabled to " & m_LogUDITransactionsPath)
                alLogging.Add("UDI Transaction Logging Is Enabled to " & m_LogUDITransactionsPath)
                If DeleteLogUDITransactions Then
                    alStatus.Add("UDI Transaction Logs are automatically deleted after " & DeleteLogUDITransactionsDays.ToString & " days")
                    alLogging.Add("UDI Transaction Logs are automatically deleted after " & DeleteLogUDITransactionsDays.ToString & " days")
                End If
            Else
                alStatus.Add("UDI Transaction Logging Is Disabled")
                alLogging.Add("UDI Transaction Logging Is Disabled")
            End If

            ' These four flags decide whether communication and tag errors are fed into alarms and
            ' into the error log. Each gets an enabled or disabled line under System Logging.
            If IncludeOPCErrorsInAlarms Then
                alStatus.Add("Communication Errors are included in alarms")
                alLogging.Add("Communication Errors are included in alarms")
            Else
                alStatus.Add("Communication Errors are not included in alarms")
                alLogging.Add("Communication Errors are not included in alarms")
            End If
            If IncludeOPCErrorsInErrorLog Then
                alStatus.Add("Communication Errors are included in error log")
                alLogging.Add("Communication Errors are included in error log")
            Else
                alStatus.Add("Communication Errors are not included in error log")
                alLogging.Add("Communication Errors are not included in error log")
            End If
            If IncludeTagErrorsInAlarms Then
                alStatus.Add("Tag Communication Errors are included in alarms")
                alLogging.Add("Tag Communication Errors are included in alarms")
            Else
                alStatus.Add("Tag Communication Errors are not included in alarms")
                alLogging.Add("Tag Communication Errors are not included in alarms")
            End If
            If IncludeTagErrorsInErrorLog Then
                alStatus.Add("Tag Communication Errors are included in error log")
                alLogging.Add("Tag Communication Errors are included in error log")
            Else
                alStatus.Add("Tag Communication Errors are not included in error log")
                alLogging.Add("Tag Communication Errors are not included in error log")
            End If

            ' Each setting goes to the category that matches its subject, so Classic TCP is under
            ' Network while the RSLinx browsing fix is under OPC.
            If EnableClassicTCP Then
                alStatus.Add("Classic TCP is enabled.")
                alNetwork.Add("Classic TCP is enabled.")
            Else
                alStatus.Add("Classic TCP is disabled.")
                alNetwork.Add("Classic TCP is disabled.")
            End If

            If ClassicRSLinxFix Then
                alStatus.Add("Classic RSLinx Browsing Fix is enabled.")
                alOPC.Add("Classic RSLinx Browsing Fix is enabled.")
            Else
                alStatus.Add("Classic RSLinx Browsing Fix is disabled.")
                alOPC.Add("Classic RSLinx Browsing Fix is disabled.")
            End If

            ' Auto runtime and the startup delay go to the Status property, next to the
            ' runtime-state line.
            If m_AutoRuntime Then
                alStatus.Add("Auto Runtime Is Set")
                alStatusForProp.Add("Auto Runtime Is Set")
            Else
                alStatus.Add("Auto Runtime Is Disabled")
                alStatusForProp.Add("Auto Runtime Is Disabled")
            End If
            ' Only the unit word changes: a delay of 1 reads "1 second", 0 reads "0 second", and 5
            ' reads "5 seconds".
            If m_StartRuntimeDelay < 2 Then
                alStatus.Add("Runtime Startup Delay is " & m_StartRuntimeDelay.ToString & " second")
                alStatusForProp.Add("Runtime Startup Delay is " & m_StartRuntimeDelay.ToString & " second")
            Else
                alStatus.Add("Runtime Startup Delay is " & m_StartRuntimeDelay.ToString & " seconds")
                alStatusForProp.Add("Runtime Startup Delay is " & m_StartRuntimeDelay.ToString & " seconds")
            End If
            ' Describes whether device reads and writes wait for pending callbacks; it is listed
            ' under the OPC property.
            If WaitForDeviceReadAndWriteCallbacks Then
                alStatus.Add("Waiting for Device Read and Write callback before Reading or Writing and again.")
                alOPC.Add("Waiting for Device Read and Write callback before Reading or Writing and again.")
            Else
                alStatus.Add("Device Read and Writes are immediate and do not wait for pending callbacks.")
                alOPC.Add("Device Read and Writes are immediate and do not wait for pending callbacks.")
            End If
            ' The two buffering flags describe what happens to logging data when a remote service
            ' stops or loses communication. Both go to the DataAndAlarmLogging property.
            If BufferLoggingDataOnRemoteServiceShutdown Then
                alStatus.Add("Data is always buffered for remote logging services even when remote data logging or driver interface service stops runtime.")
                alData_AlarmLogging.Add("Data is always buffered for remote logging services even when remote data logging or driver interface service stops runtime.")
            Else
                alStatus.Add("Data is not buffered for remote data logging or driver interface services if they inform this service that they are stopping.")
                alData_AlarmLogging.Add("Data is not buffered for remote data logging or driver interface  services if they inform this service that they are stopping.")
            End If

            If BufferDriverIoTPublish Then
                alStatus.Add("Data is buffered when a remote engine loses communications for driver interface IoT Publish.")
                alData_AlarmLogging.Add("Data is buffered when a remote engine loses communications for driver interface IoT Publish.")
            Else
                alStatus.Add("Data is not buffered when a remote engine loses communications for driver interface IoT Publish.")
                alData_AlarmLogging.Add("Data is not buffered when a remote engine loses communications for driver interface IoT Publish.")
            End If

            ' The OPC server watchdog rate is always printed and labelled in seconds, whatever its
            ' value.
            alStatus.Add("OPC Server Watchdog Rate is " & OPCServerWatchDogRate.ToString & " seconds")
            alOPC.Add("OPC Server Watchdog Rate is " & OPCServerWatchDogRate.ToString & " seconds")
            ' The time stamp source, UTC or local time, and the string formats each produce one
            ' line under the Time property; the custom format text is printed only when the
            ' matching custom flag is set.
            If TimeStampFromOPC Then
                alStatus.Add("Time Stamp is from OPC Server")
                alTime.Add("Time Stamp is from OPC Server")
            Else
                alStatus.Add("Time Stamp is from CPU Clock")
                alTime.Add("Time Stamp is from CPU Clock")
            End If
            If TimeStampFromABandSiemens Then
                alStatus.Add("AB and Siemens Time Stamp is from Controller")
                alTime.Add("AB and Siemens Time Stamp is from Controller")
            Else
                alStatus.Add("AB and Siemens Time Stamp is from CPU Clock")
                alTime.Add("AB and Siemens Time Stamp is from CPU Clock")
            End If
            If TimeStampIsUTC Then
                alStatus.Add("Time Stamps are in UTC")
                alTime.Add("Time Stamps are in UTC")
            Else
                alStatus.Add("Time Stamps are in local time")
                alTime.Add("Time Stamps are in local time")
            End If
            If UTCDateTimeStringAsISO8601 Then
                alStatus.Add("UTC Date Time String format is ISO 8601")
                alTime.Add("UTC Date Time String format is ISO 8601")
            Else
                alStatus.Add("UTC Date Time String format is from regional settings")
                alTime.Add("UTC Date Time String format is from regional settings")
            End If
            If CustomTimestampString Then
                alStatus.Add("Tag TimestampString format is custom format " & TimestampStringFormat)
                alTime.Add("Tag TimestampString format is custom format " & TimestampStringFormat)
            Else
                alStatus.Add("Tag TimestampString format is from regional settings")
                alTime.Add("Tag TimestampString format is from regional settings")
            End If
            If CustomDateTimeString Then
                alStatus.Add("Date Time String format is custom format " & DateTimeStringFormat)
                alTime.Add("Date Time String format is custom format " & DateTimeStringFormat)
            Else
                alStatus.Add("Date Time String format is from Short Date setting in regional settings")
                alTime.Add("Date Time String format is from Short Date setting in regional settings")
            End If


            ' Client packet and websocket update rates are printed in milliseconds, while the
            ' session timeouts below are in minutes and the remote tag timeout in seconds.
            alStatus.Add("Default Client Packet Rate is " & ClientPacketRate.ToString & " ms")
            alNetwork.Add("Default Client Packet Rate is " & ClientPacketRate.ToString & " ms")
            alStatus.Add("Websocket Update Rate is " & WebsocketUpdateRate.ToString & " ms")
            alNetwork.Add("Websocket Update Rate is " & WebsocketUpdateRate.ToString & " ms")
            If HoldLastGoodValueOnNetworkTags Then
                alStatus.Add("Hold Last Good Value On Network Tags is Enabled")
                alNetwork.Add("Hold Last Good Value On Network Tags is Enabled")
            Else
                alStatus.Add("Hold Last Good Value On Network Tags is Disabled")
                alNetwork.Add("Hold Last Good Value On Network Tags is Disabled")
            End If
            alStatus.Add("Client Watchdog Rate = " & ClientWatchDogRate.ToString)
            alNetwork.Add("Client Watchdog Rate = " & ClientWatchDogRate.ToString)

            alStatus.Add("Web HMI WCF HTTP Max Request Size is " & WebHMI_WCF_HTTP_MaxRequestSize.ToString)
            alNetwork.Add("Web HMI WCF HTTP Max Request Size is " & WebHMI_WCF_HTTP_MaxRequestSize.ToString)

            alStatus.Add("Web HMI Session Timeout: " & WebHMISessionTimeout.ToString & " Minutes")
            alNetwork.Add("Web HMI Session Timeout: " & WebHMISessionTimeout.ToString & " Minutes")

            alStatus.Add("REST API Session Timeout : " & RESTAPISessionTimeout.ToString & " Minutes")
            alNetwork.Add("REST API Session Timeout : " & RESTAPISessionTimeout.ToString & " Minutes")

            alStatus.Add("Web REST Remote Tag Timeout: " & WebRESTRemoteTagTimeout.ToString & " Seconds")
            alNetwork.Add("Web REST Remote Tag Timeout: " & WebRESTRemoteTagTimeout.ToString & " Seconds")

            ' When hosting is disabled, the names that are still allowed are listed below the
            ' heading, each indented by one space. When hosting is enabled, no names are listed
            ' here.
            If OASLDC.DisableRemoteSCADAHosting Then
                alStatus.Add("Live Data Cloud Hosting is Disabled except for the following.")
                alNetwork.Add("Live Data Cloud Hosting is Disabled except for the following.")
                ' The allowed-names collection is locked during the loop so that code locking the
                ' same object cannot change it while its keys are copied into the report.
                SyncLock OASLDC.AllowedRemoteSCADAHostingNames
                    For Each kvp As KeyValuePair(Of String, Object) In OASLDC.AllowedRemoteSCADAHostingNames
                        alStatus.Add(" " & kvp.Key)
                        alNetwork.Add(" " & kvp.Key)
                    Next
                End SyncLock
            Else
                alStatus.Add("Live Data Cloud Hosting is Enabled")
                alNetwork.Add("Live Data Cloud Hosting is Enabled")
            End If

            ' The heading for connected servers is always written, even when no server is
            ' connected and the list below it stays empty.
            alStatus.Add("Live Data Cloud Server that are Connected to Service:")
            alNetwork.Add("Live Data Cloud Server that are Connected to Service:")

            ' The connected-nodes collection is locked for the same reason as the allowed-names
            ' list; each connected key becomes one indented line.
            SyncLock OASLDC.RemoteSCADAHostingNodesConnected
                For Each kvp As KeyValuePair(Of String, Object) In OASLDC.RemoteSCADAHostingNodesConnected
                    alStatus.Add(" " & kvp.Key)
                    alNetwork.Add(" " & kvp.Key)
                Next
            End SyncLock

            ' CSVDelimiter is the same value FullConvertForExcel uses to decide when to quote, so
            ' this line shows which character triggers quoting in exports.
            alStatus.Add("CSV Export Delimiter: " & CSVDelimiter)
            alCommon.Add("CSV Export Delimiter: " & CSVDelimiter)
            alStatus.Add("Array Delimiter: " & ArrayDelimiter)
            alCommon.Add("Array Delimiter: " & ArrayDelimiter)

            ' The alarm timing flags, the comment filter text and the later alarm retention
            ' settings all go to the Alarms property.
            If UpdateAlarmStatusWithoutAlarmTimeDelay Then
                alStatus.Add("Update Alarm Status Without Alarm Time Delay")
                alAlarms.Add("Update Alarm Status Without Alarm Time Delay")
            Else
                alStatus.Add("Update Alarm Status With Alarm Time Delay")
                alAlarms.Add("Update Alarm Status With Alarm Time Delay")
            End If
            If SetAlarmDateAndTimeWithTimeDelay Then
                alStatus.Add("Alarm Date and Time is set with Time Delay")
                alAlarms.Add("Alarm Date and Time is set with Time Delay")
            Else
                alStatus.Add("Alarm Date and Time is set without Time Delay")
                alAlarms.Add("Alarm Date and Time is set without Time Delay")
            End If
            alStatus.Add("Remove Alarms With Comment Containing: " & RemoveAlarmsWithCommentContaining)
            alAlarms.Add("Remove Alarms With Comment Containing: " & RemoveAlarmsWithCommentContaining)

            ' Data route write behaviour and the write frequency for bad quality go to the
            ' DataRoute property; the OPC quality flag line that follows goes to OPC instead.
            If WriteWhenBad Then
                alStatus.Add("Data Route enabled to write when Target is bad quality")
                alDataRoute.Add("Data Route enabled to write when Target is bad quality")
            Else
                alStatus.Add("Data Route enabled to write only when Target is good quality")
                alDataRoute.Add("Data Route enabled to write only when Target is good quality")
            End If
            If IncludeQualityWithWrites Then
                alStatus.Add("Data Route writes include quality")
                alDataRoute.Add("Data Route writes include quality")
            Else
                alStatus.Add("Data Route writes do not include quality")
                alDataRoute.Add("Data Route writes do not include quality")
            End If

            alStatus.Add("Data Route Write Frequency When Bad Quality: " & WriteFrequencyWhenBad.ToString)
            alDataRoute.Add("Data Route Write Frequency When Bad Quality: " & WriteFrequencyWhenBad.ToString)
            If IgnoreOPCQualityFlags Then
                alStatus.Add("Ignore OPC Quality Flags is enabled")
                alOPC.Add("Ignore OPC Quality Flags is enabled")
            Else
                alStatus.Add("Ignore OPC Quality Flags is disabled")
                alOPC.Add("Ignore OPC Quality Flags is disabled")
            End If

            ' The buffer path is shown only when disk buffering is on, and the hour limit appears
            ' only when disk buffering is also limited.
            If OASStoreAndForward.StoreDataLogBufferToDisk Then
                alStatus.Add("Data Logging is Buffered to Disk at " & OASStoreAndForward.StoreDataLogBufferPath)
                alData_AlarmLogging.Add("Data Logging is Buffered to Disk at " & OASStoreAndForward.StoreDataLogBufferPath)
                If LimitDiskBuffering Then
                    alStatus.Add("Disk buffering is limited to " & LimitDiskBufferingTime.ToString & " hours")
                    alData_AlarmLogging.Add("Disk buffering is limited to " & LimitDiskBufferingTime.ToString & " hours")
                End If
            Else
                alStatus.Add("Data Logging is not Buffered to Disk")
                alData_AlarmLogging.Add("Data Logging is not Buffered to Disk")
            End If

            ' The index-file lines and the maximum record counts describe store-and-forward
            ' buffering and all go to DataAndAlarmLogging.
            If DeleteBufferingIndexFiles Then
                alStatus.Add("Data Logging is Buffer Index Files will automatically be removed when all buffer files are processed.")
                alData_AlarmLogging.Add("Data Logging is Buffer Index Files will automatically be removed when all buffer files are processed.")
            Else
                alStatus.Add("Data Logging is Buffer Index Files will remain when all buffer files are processed.")
                alData_AlarmLogging.Add("Data Logging is Buffer Index Files will remain when all buffer files are processed.")
            End If
            alStatus.Add("Data Logging Buffer Data Source Index File Name: " & BufferingDataSourceName)
            alData_AlarmLogging.Add("Data Logging Buffer Data Source Index File Name: " & BufferingDataSourceName)
            alStatus.Add("Data Logging Buffer Database Index File Name: " & BufferingDatabaseName)
            alData_AlarmLogging.Add("Data Logging Buffer Database Index File Name: " & BufferingDatabaseName)

            alStatus.Add("Maximum Data Logging Records To Buffer " & MaximumDataLoggingRecords.ToString)
            alData_AlarmLogging.Add("Maximum Data Logging Records To Buffer " & MaximumDataLoggingRecords.ToString)
            alStatus.Add("Maximum Alarm Logging Records To Buffer " & MaximumAlarmLoggingRecords.ToString)
            alData_AlarmLogging.Add("Maximum Alarm Logging Records To Buffer " & MaximumAlarmLoggingRecords.ToString)
            ' Shows whether High and Low alarms are cleared automatically when High High or Low
            ' Low is reached.
            If ClearHiAndLoAlarms Then
                alStatus.Add("High and Low Alarms are automatically cleared on High High and Low Low")
                alAlarms.Add("High and Low Alarms are automatically cleared on High High and Low Low")
            Else
                alStatus.Add("High and Low Alarms are normally processed")
                alAlarms.Add("High and Low Alarms are normally processed")
            End If
            ' The retention line prints RemoveOldAlarmsHours as a bare number with no unit
            ' appended.
            If RetainAllRealtimeAlarms Then
                alStatus.Add("Real-Time Alarms are retained for " & RemoveOldAlarmsHours.ToString)
                alAlarms.Add("Real-Time Alarms are retained for " & RemoveOldAlarmsHours.ToString)
            Else
                alStatus.Add("Real-Time Alarms are processed and cleared normally")
                alAlarms.Add("Real-Time Alarms are processed and cleared normally")
            End If
            If KeepAlarmsWhenDisabled Then
                alStatus.Add("Keep Alarms When Disabled and Return to Noramal")
                alAlarms.Add("Keep Alarms When Disabled and Return to Noramal")
            Else
                alStatus.Add("Remove Alarms When Disabled")
                alAlarms.Add("Remove Alarms When Disabled")
            End If
            alStatus.Add("Time Delay to Process Alarm Logging and Alarm Notification: " & DelayForAlarmLoggingAndNotification.ToString)
            alAlarms.Add("Time Delay to Process Alarm Logging and Alarm Notification: " & DelayForAlarmLoggingAndNotification.ToString)
            alStatus.Add("Time Delay to Process Alarms on Startup: " & DelayToProcessAlarmsOnStartup.ToString)
            alAlarms.Add("Time Delay to Process Alarms on Startup: " & DelayToProcessAlarmsOnStartup.ToString)
            ' The OEM code and instance GUID go into the Status property as well as the full
            ' report.
            alStatus.Add("OEM Code: " & OEMCode)
            alStatusForProp.Add("OEM Code: " & OEMCode)
            alStatus.Add("Instance GUID: " & InstanceGUID)
            alStatusForProp.Add("Instance GUID: " & InstanceGUID)

            ' Each retained store (values, time-on and counts, totals, trends, alarms) shows its
            ' file path and its save frequency in hours when enabled, or a single "not Stored"
            ' line. All of these go to RetainValues.
            If OASRetainValues.EnableRetainValuesFile Then
                alStatus.Add("Real-Time Values data is Stored to : " & RetainValuesFilePath)
                alRetainValues.Add("Real-Time Values data is Stored to : " & RetainValuesFilePath)
                alStatus.Add("Real-Time Values save frequency : " & OASRetainValues.RetainValuesFrequency.ToString & " hours")
                alRetainValues.Add("Real-Time Values save frequency : " & OASRetainValues.RetainValuesFrequency.ToString & " hours")
            Else
                alStatus.Add("Real-Time Values data is not Stored")
                alRetainValues.Add("Real-Time Values data is not Stored")
            End If
            If OASTimeOnAndCounts.EnableTimeOnAndCountFile Then
                alStatus.Add("Time On And Counts Stored to : " & OASTimeOnAndCounts.TimeOnAndCountFilePath)
                alRetainValues.Add("Time On And Counts Stored to : " & OASTimeOnAndCounts.TimeOnAndCountFilePath)
                alStatus.Add("Time On and Counts save frequency : " & OASTimeOnAndCounts.RetainTimeOnAndCountFrequency.ToString & " hours")
                alRetainValues.Add("Time On and Counts save frequency : " & OASTimeOnAndCounts.RetainTimeOnAndCountFrequency.ToString & " hours")
            Else
                alStatus.Add("Time On And Counts are not Stored")
                alRetainValues.Add("Time On And Counts are not Stored")
            End If
            If OASTotals.EnableRetainTotals Then
                alStatus.Add("Totals Stored to : " & OASTotals.TotalsFilePath)
                alRetainValues.Add("Totals Stored to : " & OASTotals.TotalsFilePath)
                alStatus.Add("Totals save frequency : " & OASTotals.RetainTotalsFrequency.ToString & " hours")
                alRetainValues.Add("Totals save frequency : " & OASTotals.RetainTotalsFrequency.ToString & " hours")
            Else
                alStatus.Add("Totals are not Stored")
                alRetainValues.Add("Totals are not Stored")
            End If

            If OASTrends.EnableRetainTrendsFile Then
                alStatus.Add("Real-Time Trend data is Stored to : " & RetainTrendsFilePath)
                alRetainValues.Add("Real-Time Trend data is Stored to : " & RetainTrendsFilePath)
                alStatus.Add("Real-Time Trend data save frequency : " & RetainTrendsFrequency.ToString & " hours")
                alRetainValues.Add("Real-Time Trend data save frequency : " & RetainTrendsFrequency.ToString & " hours")
            Else
                alStatus.Add("Real-Time Trend data is not Stored")
                alRetainValues.Add("Real-Time Trend data is not Stored")
            End If

            If OASAlarms.EnableRetainAlarmsFile Then
                alStatus.Add("Real-Time Alarm data is Stored to : " & RetainAlarmsFilePath)
                alRetainValues.Add("Real-Time Alarm data is Stored to : " & RetainAlarmsFilePath)
                alStatus.Add("Real-Time Alarm data save frequency : " & RetainAlarmsFrequency.ToString & " hours")
                alRetainValues.Add("Real-Time Alarm data save frequency : " & RetainAlarmsFrequency.ToString & " hours")
            Else
                alStatus.Add("Real-Time Alarm data is not Stored")
                alRetainValues.Add("Real-Time Alarm data is not Stored")
            End If

            ' The history date format text is printed whether or not the custom format is enabled,
            ' so the second line may show a format that is not in use.
            If EnableHistoryDateFormat Then
                alStatus.Add("Custom History Date Format is enabled")
                alData_AlarmLogging.Add("Custom History Date Format is enabled")
            Else
                alStatus.Add("Custom History Date Format is disabled")
                alData_AlarmLogging.Add("Custom History Date Format is disabled")
            End If
            alStatus.Add("Custom History Date Format: " & HistoryDateFormat)
            alData_AlarmLogging.Add("Custom History Date Format: " & HistoryDateFormat)
            alStatus.Add("Maximum Database Connections: " & MaxDBConnections.ToString)
            alData_AlarmLogging.Add("Maximum Database Connections: " & MaxDBConnections.ToString)
            ' The override line appears only when the data logging server names are overridden;
            ' otherwise this setting adds nothing to the report.
            If OverrideDataLogServerNames Then
                alStatus.Add("Overriding Data Logging Server Names to " & DataLogServerName)
                alData_AlarmLogging.Add("Overriding Data Logging Server Names to " & DataLogServerName)
            End If


            ' The path and file name are concatenated exactly as stored, so any separator between
            ' them must already end the path value.
            alStatus.Add("File Data Source Path: " & FileDataSourcePath & FileDataSourceFileName)
            alRetainValues.Add("File Data Source Path: " & FileDataSourcePath & FileDataSourceFileName)
            alStatus.Add("File Data Source Alarm Group: " & FileDataSourceAlarmGroup)
            alRetainValues.Add("File Data Source Alarm Group: " & FileDataSourceAlarmGroup)
            If SaveTagConfigurationOnWriteToValues Then
                alStatus.Add("Save Tag Configuration on write to Tag with Value or File Data Source")
                alRetainValues.Add("Save Tag Configuration on write to Tag with Value or File Data Source")
            Else
                alStatus.Add("Tag Configuration is not automatically saved on a write to a value")
                alRetainValues.Add("Tag Configuration is not automatically saved on a write to a value")
            End If

            ' The Totals heading goes only to the full report, but the Configurations and Data
            ' Totals headings below go to the Totals property as well.
            alStatus.Add("")
            alStatus.Add("Totals")
            alStatus.Add("-------")

            ' A restricted count of 0 means no limit and is shown as Unlimited; any other value,
            ' for example 500, is printed as the number of tags available.
            If OASLicense.RestrictedNumberOfTags = 0 Then
                alStatus.Add("Number of Tags Available: Unlimited")
                alTotals.Add("Number of Tags Available: Unlimited")
            Else
                alStatus.Add("Number of Tags Available: " & OASLicense.RestrictedNumberOfTags.ToString)
                alTotals.Add("Number of Tags Available: " & OASLicense.RestrictedNumberOfTags.ToString)
            End If
            ' Two separate tag counts are reported, one from GetTagCount and one from
            ' Tags_GetCount, framed by separator lines of equals signs.
            alStatus.Add("Number of Tags Used: " & OASTags.GetTagCount.ToString)
            alTotals.Add("Number of Tags Used: " & OASTags.GetTagCount.ToString)
            alStatus.Add("================================")
            alTotals.Add("================================")
            alStatus.Add("Number of Tags: " & OASTags.Tags_GetCount.ToString)
            alTotals.Add("Number of Tags: " & OASTags.Tags_GetCount.ToString)
            ' Reports how many entries ListOfArrayItemsInUse currently holds.
            alStatus.Add("Number of Array Items In Use: " & ModuleCommon.ListOfArrayItemsInUse.Count.ToString)
            alTotals.Add("Number of Array Items In Use: " & ModuleCommon.ListOfArrayItemsInUse.Count.ToString)
            alStatus.Add("================================")
            alTotals.Add("================================")

            alStatus.Add("")
            alTotals.Add("")
            alStatus.Add("Configurations")
            alTotals.Add("Configurations")

            alStatus.Add("--------------")
            alTotals.Add("--------------")
            ' The configuration counts are read from each subsystem's own collection object at the
            ' moment of the call.
            alStatus.Add("Number of Data Logging Groups: " & OASDataLog.DBs.NumberOfDataLoggingGroups.ToString)
            alTotals.Add("Number of Data Logging Groups: " & OASDataLog.DBs.NumberOfDataLoggingGroups.ToString)
            alStatus.Add("Number of Security Groups: " & OASSecurity.Securities.NumberOfSecurityGroups.ToString)
            alTotals.Add("Number of Security Groups: " & OASSecurity.Securities.NumberOfSecurityGroups.ToString)
            alStatus.Add("Number of Alarm Logging Groups: " & OASAlarmLog.AlarmDBs.NumberOfAlarmLoggingGroups.ToString)
            alTotals.Add("Number of Alarm Logging Groups: " & OASAlarmLog.AlarmDBs.NumberOfAlarmLoggingGroups.ToString)
            alStatus.Add("Number of Alarm Notifications: " & OASAlarmNotification.AlarmNotifications.NumberOfAlarmNotifications.ToString)
            alTotals.Add("Number of Alarm Notifications: " & OASAlarmNotification.AlarmNotifications.NumberOfAlarmNotifications.ToString)
            alStatus.Add("Number of Reports: " & OASReports.Reports.NumberOfReports.ToString)
            alTotals.Add("Number of Reports: " & OASReports.Reports.NumberOfReports.ToString)

            alStatus.Add("Number of Recipes: " & OASRecipes.Recipes.NumberOfRecipes.ToString)
            alTotals.Add("Number of Recipes: " & OASRecipes.Recipes.NumberOfRecipes.ToString)
            alStatus.Add("Number of Data Route Groups: " & OASDataRoute.DataRoutes.NumberOfDataRouteGroups.ToString)
            alTotals.Add("Number of Data Route Groups: " & OASDataRoute.DataRoutes.NumberOfDataRouteGroups.ToString)

            alStatus.Add("")
            alTotals.Add("")
            alStatus.Add("Data Totals")
            alTotals.Add("Data Totals")
            alStatus.Add("--------------")
            alTotals.Add("--------------")
            ' These are current sizes of the live OPC, tag and UDP client value collections; the
            ' "at Start Runtime" counts below were recorded when runtime started.
            alStatus.Add("Number of OPC Items: " & OASOPCDA.colOPCClientValues.Count.ToString)
            alTotals.Add("Number of OPC Items: " & OASOPCDA.colOPCClientValues.Count.ToString)
            alStatus.Add("Number of Tag Client Values: " & colTagClientValues.Count.ToString)
            alTotals.Add("Number of Tag Client Values: " & colTagClientValues.Count.ToString)
            alStatus.Add("Number of UDP Client Values: " & OASUDPReceive.colUDPClientValues.Count.ToString)
            alTotals.Add("Number of UDP Client Values: " & OASUDPReceive.colUDPClientValues.Count.ToString)
            alStatus.Add("Number of OPC Item Values Received: " & OASOPCDA.CountOfTotalNumberOfOPCItemValues.ToString)
            alTotals.Add("Number of OPC Item Values Received: " & OASOPCDA.CountOfTotalNumberOfOPCItemValues.ToString)
            alStatus.Add("Number of Tags with Source Driver Interface at Start Runtime: " & OASRuntime.CountOfNumberOfDriverInterfaceItemsAtStartRuntime.ToString)
            alTotals.Add("Number of Tags with Source Driver Interface at Start Runtime: " & OASRuntime.CountOfNumberOfDriverInterfaceItemsAtStartRuntime.ToString)
            alStatus.Add("Number of Tags with Source OPC Item at Start Runtime: " & OASRuntime.CountOfNumberOfOPCItemsAtStartRuntime.ToString)
            alTotals.Add("Number of Tags with Source OPC Item at Start Runtime: " & OASRuntime.CountOfNumberOfOPCItemsAtStartRuntime.ToString)
            alStatus.Add("Number of Tags with Target OPC Item at Start Runtime: " & OASRuntime.CountOfNumberOfTargetOPCItemsAtStartRuntime.ToString)
            alTotals.Add("Number of Tags with Target OPC Item at Start Runtime: " & OASRuntime.CountOfNumberOfTargetOPCItemsAtStartRuntime.ToString)

            alStatus.Add("Number of Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfClientTagsAtStartRuntime.ToString)
            alTotals.Add("Number of Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfClientTagsAtStartRuntime.ToString)

            alStatus.Add("Number of Calculation Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfCalcClientTagsAtStartRuntime.ToString)
            alTotals.Add("Number of Calculation Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfCalcClientTagsAtStartRuntime.ToString)
            alStatus.Add("Number of Alarm Text Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfAlarmTextClientTagsAtStartRuntime.ToString)
            alTotals.Add("Number of Alarm Text Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfAlarmTextClientTagsAtStartRuntime.ToString)

            alStatus.Add("Number of Reset Time On And Counts Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfResetTimeOnAndCountClientTags.ToString)
            alTotals.Add("Number of Reset Time On And Counts Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfResetTimeOnAndCountClientTags.ToString)

            alStatus.Add("Number of Source Tags For Bad Quality at Start Runtime: " & OASRuntime.CountOfNumberOfSourceTagValueForBadQuality.ToString)
            alTotals.Add("Number of Source Tags For Bad Quality at Start Runtime: " & OASRuntime.CountOfNumberOfSourceTagValueForBadQuality.ToString)

            alStatus.Add("Number of OPC Enable Comm Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfOPCEnableCommClientTags.ToString)
            alTotals.Add("Number of OPC Enable Comm Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfOPCEnableCommClientTags.ToString)
            alStatus.Add("Number of Driver Interface Enable Comm Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfDriverInterfaceEnableCommClientTags.ToString)
            alTotals.Add("Number of Driver Interface Enable Comm Client Tags at Start Runtime: " & OASRuntime.CountOfNumberOfDriverInterfaceEnableCommClientTags.ToString)

            ' Trend points monitored and the current alarm count close the Data Totals part of the
            ' Totals property.
            alStatus.Add("Number of Trend Points Monitored: " & OASTrends.CountOfTrendPointsMonitored.ToString)
            alTotals.Add("Number of Trend Points Monitored: " & OASTrends.CountOfTrendPointsMonitored.ToString)
            alStatus.Add("Number of Alarms: " & OASAlarms.colAlarms.Count.ToString)
            alTotals.Add("Number of Alarms: " & OASAlarms.colAlarms.Count.ToString)

            ' The Modbus section is the only content of the property named Drivers in the Version
            ' 2 output.
            alStatus.Add("")
            alStatus.Add("Modbus Communications")
            alModbus.Add("Modbus Communications")
            alStatus.Add("--------------")
            alModbus.Add("--------------")

            ' GetModbusStats returns one string that may span several lines, and it is added as a
            ' single entry to both lists.
            Dim strModbusStat As String = m_DriverInterfacesRuntimeAll.GetModbusStats
            alStatus.Add(strModbusStat)
            alModbus.Add(strModbusStat)

            ' Queue counts are shown only when at least one data logging group is configured; each
            ' string from GetQueueCountStrings becomes one line.
            If OASDataLog.DBs.NumberOfDataLoggingGroups > 0 Then
                alStatus.Add("")
                alData_AlarmLogging.Add("")
                alStatus.Add("Number of Pending Data Log Data Change Queues: " & OASClientTags.DataChangeRawValuesQueue.Count.ToString)
                alData_AlarmLogging.Add("Number of Pending Data Log Data Change Queues: " & OASClientTags.DataChangeRawValuesQueue.Count.ToString)
                For Each strQueueCount As String In OASDataLog.DBs.GetQueueCountStrings
                    alStatus.Add(strQueueCount)
                    alData_AlarmLogging.Add(strQueueCount)
                Next
            End If
            ' When data buffering is active, the buffer start and last times come from the
            ' DB-service fields if DataBufferingIsActive_FromDBService is set, and otherwise from
            ' the 45-service fields.
            If MainDataBufferingIsActive Then
                alStatus.Add("Data Buffering is currenlty active")
                alData_AlarmLogging.Add("Data Buffering is currenlty active")
                If DataBufferingIsActive_FromDBService Then
                    ' Times are written as the short date followed by a 24-hour clock, so a buffer
                    ' that began at 2:05:09 PM shows as the short date and then 14:05:09.
                    alStatus.Add("InitialBufferTime: " & InitialBufferTime_FromDBService.ToShortDateString & " " & InitialBufferTime_FromDBService.ToString("HH:mm:ss"))
                    alData_AlarmLogging.Add("InitialBufferTime: " & InitialBufferTime_FromDBService.ToShortDateString & " " & InitialBufferTime_FromDBService.ToString("HH:mm:ss"))
                    alStatus.Add("LastBufferTime: " & LastBufferTime_FromDBService.ToShortDateString & " " & LastBufferTime_FromDBService.ToString("HH:mm:ss"))
                    alData_AlarmLogging.Add("LastBufferTime: " & LastBufferTime_FromDBService.ToShortDateString & " " & LastBufferTime_FromDBService.ToString("HH:mm:ss"))
                Else
                    alStatus.Add("InitialBufferTime: " & InitialBufferTime_From45Service.ToShortDateString & " " & InitialBufferTime_From45Service.ToString("HH:mm:ss"))
                    alData_AlarmLogging.Add("InitialBufferTime: " & InitialBufferTime_From45Service.ToShortDateString & " " & InitialBufferTime_From45Service.ToString("HH:mm:ss"))
                    alStatus.Add("LastBufferTime: " & LastBufferTime_From45Service.ToShortDateString & " " & LastBufferTime_From45Service.ToString("HH:mm:ss"))
                    alData_AlarmLogging.Add("LastBufferTime: " & LastBufferTime_From45Service.ToShortDateString & " " & LastBufferTime_From45Service.ToString("HH:mm:ss"))
                End If
            Else
                alStatus.Add("Data Buffering is not currenlty active")
                alData_AlarmLogging.Add("Data Buffering is not currenlty active")
            End If

            ' Alarm buffering uses the same pattern as data buffering, with its own active flags
            ' and time fields.
            If MainAlarmBufferingIsActive Then
                alStatus.Add("Alarm Buffering is currenlty active")
                alData_AlarmLogging.Add("Alarm Buffering is currenlty active")

                If AlarmBufferingIsActive_FromDBService Then
                    alStatus.Add("InitialAlarmBufferTime: " & InitialAlarmBufferTime_FromDBService.ToShortDateString & " " & InitialAlarmBufferTime_FromDBService.ToString("HH:mm:ss"))
                    alData_AlarmLogging.Add("InitialAlarmBufferTime: " & InitialAlarmBufferTime_FromDBService.ToShortDateString & " " & InitialAlarmBufferTime_FromDBService.ToString("HH:mm:ss"))
                    alStatus.Add("LastAlarmBufferTime: " & LastAlarmBufferTime_FromDBService.ToShortDateString & " " & LastAlarmBufferTime_FromDBService.ToString("HH:mm:ss"))
                    alData_AlarmLogging.Add("LastAlarmBufferTime: " & LastAlarmBufferTime_FromDBService.ToShortDateString & " " & LastAlarmBufferTime_FromDBService.ToString("HH:mm:ss"))
                Else
                    alStatus.Add("InitialAlarmBufferTime: " & InitialAlarmBufferTime_From45Service.ToShortDateString & " " & InitialAlarmBufferTime_From45Service.ToString("HH:mm:ss"))
                    alData_AlarmLogging.Add("InitialAlarmBufferTime: " & InitialAlarmBufferTime_From45Service.ToShortDateString & " " & InitialAlarmBufferTime_From45Service.ToString("HH:mm:ss"))
                    alStatus.Add("LastAlarmBufferTime: " & LastAlarmBufferTime_From45Service.ToShortDateString & " " & LastAlarmBufferTime_From45Service.ToString("HH:mm:ss"))
                    alData_AlarmLogging.Add("LastAlarmBufferTime: " & LastAlarmBufferTime_From45Service.ToShortDateString & " " & LastAlarmBufferTime_From45Service.ToString("HH:mm:ss"))
                End If
            Else
                alStatus.Add("Alarm Buffering is not currenlty active")
                alData_AlarmLogging.Add("Alarm Buffering is not currenlty active")
            End If


            alStatus.Add("")
            alStatus.Add("Clients")
            alStatus.Add("-------")

            ' The four counters start at zero and are filled by classifying each key of
            ' colClientTagsHostData by its text.
            Dim intDataClientsCount As Integer
            Dim intRecipeClientsCount As Integer
            Dim intDataLogClientsCount As Integer
            Dim intDriversClientsCount As Integer
            intDataClientsCount = 0
            intRecipeClientsCount = 0
            intDataLogClientsCount = 0
            intDriversClientsCount = 0

            ' The client collection is locked while its keys are enumerated, so code that locks
            ' the same object cannot change it during the count.
            SyncLock colClientTagsHostData
                For Each strKey As String In colClientTagsHostData.Keys
                    ' The tests run in order and the first match wins. A key that contains
                    ' "DBDataChange_Service" counts as a data log client even if it also contains
                    ' "Recipe_Service", and "Driver_Service" must be at the start of the key.
                    If strKey.Contains("DBDataChange_Service") Then
                        intDataLogClientsCount += 1
                    ElseIf strKey.Contains("Recipe_Service") Then
                        intRecipeClientsCount += 1
                    ElseIf strKey.StartsWith("Driver_Service") Then
                        intDriversClientsCount += 1
                    ElseIf strKey.EndsWith("AllClientTags") Then
                        'NOP, skip this key
                    Else
                        ' Any key not matched above counts as a data client. For example, keys
                        ' X_DBDataChange_Service, Driver_Service1, Y_AllClientTags and Client7
                        ' give one data log, one driver and one data client, and one key skipped.
                        intDataClientsCount += 1
                    End If
                Next
            End SyncLock

            ' Counts of clients removed come from running counters that other code keeps, not from
            ' the loop above.
            alStatus.Add("Number of Data Clients: " & intDataClientsCount.ToString)
            alClients.Add("Number of Data Clients: " & intDataClientsCount.ToString)
            alStatus.Add("Number of Recipe Data Clients: " & intRecipeClientsCount.ToString)
            alClients.Add("Number of Recipe Data Clients: " & intRecipeClientsCount.ToString)
            alStatus.Add("Number of Driver Data Clients: " & intDriversClientsCount.ToString)
            alClients.Add("Number of Driver Data Clients: " & intDriversClientsCount.ToString)
            alStatus.Add("Number of Data Log Data Clients: " & intDataLogClientsCount.ToString)
            alClients.Add("Number of Data Log Data Clients: " & intDataLogClientsCount.ToString)
            alStatus.Add("Number of Data Clients Removed: " & CountOfRemoveClientTagBroadcasts.ToString)
            alClients.Add("Number of Data Clients Removed: " & CountOfRemoveClientTagBroadcasts.ToString)
            ' Alarm and alarm history client counts are the current sizes of the instance GUID
            ' collections.
            alStatus.Add("Number of Alarm Clients: " & m_colAlarmThreadInstanceGUIDs.Count.ToString)
            alClients.Add("Number of Alarm Clients: " & m_colAlarmThreadInstanceGUIDs.Count.ToString)
            alStatus.Add("Number of Alarm Clients Removed: " & OASAlarms.CountOfRemoveAlarmBroadcasts.ToString)
            alClients.Add("Number of Alarm Clients Removed: " & OASAlarms.CountOfRemoveAlarmBroadcasts.ToString)
            alStatus.Add("Number of Alarm History Clients: " & m_colHistoryAlarmInstanceGUIDs.Count.ToString)
            alClients.Add("Number of Alarm History Clients: " & m_colHistoryAlarmInstanceGUIDs.Count.ToString)

            ' Clearing the freshly created dictionary has no effect on the result; the count comes
            ' only from the keys copied under the lock below.
            dicTrendClients.Clear()
            ' The chart instance collection is locked while its keys are copied, and only the copy
            ' is counted afterwards, so the lock is held only for the copy.
            SyncLock OASTrends.TrendDataForCharts.m_colChartInstanceGUIDs
                For Each strKey As String In OASTrends.TrendDataForCharts.m_colChartInstanceGUIDs.Keys
                    dicTrendClients.Add(strKey, Nothing)
                Next
            End SyncLock

            ' The trend time frame and stepping settings are listed under Clients, next to the
            ' trend client counts.
            alStatus.Add("Longest Allowed Trend Time Frame: " & LongestAllowedTrendTimeFrame.ToString)
            alClients.Add("Longest Allowed Trend Time Frame: " & LongestAllowedTrendTimeFrame.ToString)
            alStatus.Add("Longest Actual Trend Time Frame in use: " & LongestActualTrendTimeFrame.ToString)
            alClients.Add("Longest Actual Trend Time Frame in use: " & LongestActualTrendTimeFrame.ToString)
            alStatus.Add("Enable Stepped Trend: " & TrendStepped.ToString)
            alClients.Add("Enable Stepped Trend: " & TrendStepped.ToString)
            alStatus.Add("Number of Trend Steps: " & TrendNumberOfSteps.ToString)
            alClients.Add("Number of Trend Steps: " & TrendNumberOfSteps.ToString)
            ' The trend client count is the number of keys copied from the chart instance
            ' collection.
            alStatus.Add("Number of Trend Clients: " & dicTrendClients.Count.ToString)
            alClients.Add("Number of Trend Clients: " & dicTrendClients.Count.ToString)
            alStatus.Add("Number of Trend Clients Removed: " & OASTrends.CountOfRemoveTrendBroadcasts.ToString)
            alClients.Add("Number of Trend Clients Removed: " & OASTrends.CountOfRemoveTrendBroadcasts.ToString)

            ' History clients, logging clients and removal counters are read directly from each
            ' subsystem's collections and counters, without taking a lock here.
            alStatus.Add("Number of Trend History Clients: " & OASTrends.m_colHistoryChartInstanceGUIDs.Count.ToString)
            alClients.Add("Number of Trend History Clients: " & OASTrends.m_colHistoryChartInstanceGUIDs.Count.ToString)
            alStatus.Add("Number of Data Logging Clients: " & OASDataLog.m_colDataLogThreadInstanceGUIDs.Count.ToString)
            alClients.Add("Number of Data Logging Clients: " & OASDataLog.m_colDataLogThreadInstanceGUIDs.Count.ToString)
            alStatus.Add("Number of Data Logging Clients Removed: " & OASDataLog.CountOfRemoveLogBroadcasts.ToString)
            alClients.Add("Number of Data Logging Clients Removed: " & OASDataLog.CountOfRemoveLogBroadcasts.ToString)
            alStatus.Add("Number of Alarm Logging Clients: " & OASAlarmLog.m_colAlarmLogThreadInstanceGUIDs.Count.ToString)
            alClients.Add("Number of Alarm Logging Clients: " & OASAlarmLog.m_colAlarmLogThreadInstanceGUIDs.Count.ToString)
            alStatus.Add("Number of Alarm Logging Clients Removed: " & OASAlarmLog.CountOfRemoveAlarmLogBroadcasts.ToString)
            alClients.Add("Number of Alarm Logging Clients Removed: " & OASAlarmLog.CountOfRemoveAlarmLogBroadcasts.ToString)

            ' Pending history request counts for trends and alarms complete the Clients property.
            alStatus.Add("Number of Trend History Pending: " & OASDataLog.DBs.NumberOfDataHistoryPending.ToString)
            alClients.Add("Number of Trend History Pending: " & OASDataLog.DBs.NumberOfDataHistoryPending.ToString)
            alStatus.Add("Number of Alarm History Pending: " & OASAlarmLog.AlarmDBs.NumberOfAlarmHistoryPending.ToString)
            alClients.Add("Number of Alarm History Pending: " & OASAlarmLog.AlarmDBs.NumberOfAlarmHistoryPending.ToString)


            ' The Executions section reports step numbers and last-reached indexes of the
            ' processing loops, showing where each loop was at the moment of the call.
            alStatus.Add("")
            alStatus.Add("Executions")
            alStatus.Add("----------")
            alStatus.Add("ProcessValuesMaster Step: " & OASProcess.ProcessValuesMasterStep.ToString)
            alExecutions.Add("ProcessValuesMaster Step: " & OASProcess.ProcessValuesMasterStep.ToString)
            alStatus.Add("OASClientTags.LastProcessAllClientRawValuesStep: " & OASClientTags.LastProcessAllClientRawValuesStep.ToString)
            alExecutions.Add("OASClientTags.LastProcessAllClientRawValuesStep: " & OASClientTags.LastProcessAllClientRawValuesStep.ToString)
            alStatus.Add("LastIndexInProcessValuesMaster: " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString)
            alExecutions.Add("LastIndexInProcessValuesMaster: " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString)
            alStatus.Add("LastIndexInProcessValues: " & ModuleCommon.m_LastIndexInProcessValues.ToString)
            alExecutions.Add("LastIndexInProcessValues: " & ModuleCommon.m_LastIndexInProcessValues.ToString)
            alStatus.Add("LastIndexInCheckChartPointsRefresh: " & ModuleCommon.m_LastIndexInCheckChartPointsRefresh.ToString)
            alExecutions.Add("LastIndexInCheckChartPointsRefresh: " & ModuleCommon.m_LastIndexInCheckChartPointsRefresh.ToString)
            alStatus.Add("LastIndexInGetTrendPointGroupNames: " & ModuleCommon.m_LastIndexInGetTrendPointGroupNames.ToString)
            alExecutions.Add("LastIndexInGetTrendPointGroupNames: " & ModuleCommon.m_LastIndexInGetTrendPointGroupNames.ToString)
            alStatus.Add("LastIndexInProcessValuesStep29: " & ModuleCommon.m_LastIndexInProcessValuesStep29.ToString)
            alExecutions.Add("LastIndexInProcessValuesStep29: " & ModuleCommon.m_LastIndexInProcessValuesStep29.ToString)
            alStatus.Add("LastIndexInProcessValuesStep23: " & ModuleCommon.m_LastIndexInProcessValuesStep23.ToString)
            alExecutions.Add("LastIndexInProcessValuesStep23: " & ModuleCommon.m_LastIndexInProcessValuesStep23.ToString)
            alStatus.Add("LastIndexInProcessValuesStep26: " & ModuleCommon.m_LastIndexInProcessValuesStep26.ToString)
            alExecutions.Add("LastIndexInProcessValuesStep26: " & ModuleCommon.m_LastIndexInProcessValuesStep26.ToString)
            alStatus.Add("LastIndexInProcessValuesMasterStep39: " & ModuleCommon.m_LastIndexInProcessValuesMasterStep39.ToString)
            alExecutions.Add("LastIndexInProcessValuesMasterStep39: " & ModuleCommon.m_LastIndexInProcessValuesMasterStep39.ToString)

            ' Each SafeInvoke counter counts how many times that event dispatch has run; these
            ' also go to Executions.
            alStatus.Add("Number of SafeInvokeClientTagsDataEvent Executions: " & OASClientTags.CountOfSafeInvokeClientTagsDataEvent.ToString)
            alExecutions.Add("Number of SafeInvokeClientTagsDataEvent Executions: " & OASClientTags.CountOfSafeInvokeClientTagsDataEvent.ToString)

            alStatus.Add("Number of SafeInvokeTrendDataEvent Executions: " & OASTrends.CountOfSafeInvokeTrendDataEvent.ToString)
            alExecutions.Add("Number of SafeInvokeTrendDataEvent Executions: " & OASTrends.CountOfSafeInvokeTrendDataEvent.ToString)

            alStatus.Add("Number of SafeInvokeAlarmDataEvent Executions: " & OASAlarms.CountOfSafeInvokeAlarmDataEvent.ToString)
            alExecutions.Add("Number of SafeInvokeAlarmDataEvent Executions: " & OASAlarms.CountOfSafeInvokeAlarmDataEvent.ToString)

            alStatus.Add("Number of SafeInvokeLogDataEvent Executions: " & OASDataLog.CountOfSafeInvokeLogDataEvent.ToString)
            alExecutions.Add("Number of SafeInvokeLogDataEvent Executions: " & OASDataLog.CountOfSafeInvokeLogDataEvent.ToString)

            alStatus.Add("Number of SafeInvokeAlarmLogDataEvent Executions: " & OASAlarmLog.CountOfSafeInvokeAlarmLogDataEvent.ToString)
            alExecutions.Add("Number of SafeInvokeAlarmLogDataEvent Executions: " & OASAlarmLog.CountOfSafeInvokeAlarmLogDataEvent.ToString)


            alStatus.Add("")
            alStatus.Add("Watchdog Events")
            alStatus.Add("---------------")
            ' The watchdog event count goes to the OPC property, and the blank line after it ends
            ' the OPC section.
            alStatus.Add("Number of OPC Server Watchdog Events: " & CountOfNumberOfOPCServerWatchdogEvents.ToString)
            alOPC.Add("Number of OPC Server Watchdog Events: " & CountOfNumberOfOPCServerWatchdogEvents.ToString)

            alStatus.Add("")
            alOPC.Add("")

            ' The statistics frequency is printed in seconds, followed by the multi-line sample
            ' report from CountsOnAllStatisticFunctions.
            alStatus.Add("Statistic Calculations Frequency: " & OASOptions.StatisticCalculationsFrequency.ToString & " Seconds")
            alStatisticFunctions.Add("Statistic Calculations Frequency: " & OASOptions.StatisticCalculationsFrequency.ToString & " Seconds")

            ' The whole multi-line report is added as one list entry, so in the flat output it is
            ' a single array element that contains line breaks.
            Dim strCountsOnStatisticFunctions As String = CountsOnAllStatisticFunctions()
            alStatus.Add(strCountsOnStatisticFunctions)
            alStatisticFunctions.Add(strCountsOnStatisticFunctions)

            ' The time-on and count summary is also one multi-line string, and it is the only
            ' content of the TimeOnAndCounts property.
            Dim strCountsOnAllTimeOnStatistics As String = OASTimeOnAndCounts.CountsOnAllTimesOn()
            alStatus.Add(strCountsOnAllTimeOnStatistics)
            alTimeOn.Add(strCountsOnAllTimeOnStatistics)

            'Return Everything in StringArray
            If Version >= 2 Then
                ' One StringBuilder is reused for every property. It is cleared after each section
                ' so that text does not carry over into the next property.
                Dim objSB As New StringBuilder
                Dim alPropertyNames As New List(Of Object)
                Dim alPropertyValues As New List(Of Object)
                ' Names and values are added in pairs at matching positions. The loop below pairs
                ' them by index, so a name added without its value would shift every later
                ' property.
                alPropertyNames.Add("All")
                ' AppendLine puts the platform newline after every line, so each property value,
                ' including "All", ends with a newline.
                For Each strStatus As String In alStatus
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                ' Totals holds the tag, configuration and data total lines, including the
                ' Configurations and Data Totals headings that were added to it.
                alPropertyNames.Add("Totals")
                For Each strStatus As String In alTotals
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                ' Status is built from alStatusForProp, which contains the general lines about OS,
                ' versions, threads, runtime state, OEM code and instance GUID.
                alPropertyNames.Add("Status")
                For Each strStatus As String In alStatusForProp
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("License")
                For Each strStatus As String In alLicense
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("UpdateVersion")
                For Each strStatus As String In alUpdateVersion
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("DefaultFiles")
                For Each strStatus As String In alDefaults
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("SystemLogging")
                For Each strStatus As String In alLogging
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("Time")
                For Each strStatus As String In alTime
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("OPC")
                For Each strStatus As String In alOPC
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                ' The Drivers property is filled from the Modbus list, so any other driver
                ' statistics added later would need to go into alModbus to appear here.
                alPropertyNames.Add("Drivers")
                For Each strStatus As String In alModbus
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("DataRoute")
                For Each strStatus As String In alDataRoute
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("Alarms")
                For Each strStatus As String In alAlarms
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("DataAndAlarmLogging")
                For Each strStatus As String In alData_AlarmLogging
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("Network")
                For Each strStatus As String In alNetwork
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("Clients")
                For Each strStatus As String In alClients
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("Common")
                For Each strStatus As String In alCommon
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("RetainValues")
                For Each strStatus As String In alRetainValues
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("Executions")
                For Each strStatus As String In alExecutions
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                ' StatisticsFunctions and TimeOnAndCounts are the last two properties, making 20
                ' in total, starting with All.
                alPropertyNames.Add("StatisticsFunctions")
                For Each strStatus As String In alStatisticFunctions
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                alPropertyNames.Add("TimeOnAndCounts")
                For Each strStatus As String In alTimeOn
                    objSB.AppendLine(strStatus)
                Next
                alPropertyValues.Add(objSB.ToString)
                objSB.Clear()

                ' The properties object is used only to convert the list into the form chosen by
                ' ConvertPropertiesVersion and UseProtobuf.
                Dim objClassOASProperties As New ClassOASProperties
                Dim alProperties As New List(Of ClassProperty)

                ' Each ClassProperty takes its name and value from the same index of the two
                ' parallel lists.
                For i As Integer = 0 To alPropertyNames.Count - 1
                    Dim objProperty As New ClassProperty
                    objProperty.PropName = CType(alPropertyNames(i), String)
                    objProperty.PropValue = alPropertyValues(i)
                    alProperties.Add(objProperty)
                Next

                ' Version 2 and higher always returns a two-element array; the first element,
                ' "Success" here or "Error" in the Catch block, tells the caller how to read the
                ' second.
                Return New Object() {"Success", objClassOASProperties.ConvertPropertiesToArray(alProperties, ConvertPropertiesVersion, UseProtobuf)}

            Else
                ' Below Version 2, the caller gets every line of the full report as one string
                ' array and no category split.
                Return alStatus.ToArray
            End If

        Catch ex As Exception
            ' The exception is logged only when error logging is on; the caller still receives a
            ' result either way.
            If m_LogErrors Then LogError("ModuleCommon: GetSystemStatus: Main Exception: " & ex.Message)
            ' Newer callers get the exception message paired with "Error" instead of a partial
            ' report.
            If Version >= 2 Then
                Return New Object() {"Error", ex.Message}
            End If

            ' Older callers get the partial report. First it checks whether the runtime-state line
            ' was already added before the failure.
            Dim flagStatusAlreadyInReturnArray As Boolean = False
            For Each strStatusItem As String In alStatus
                ' These two substrings match the lines written from m_InRuntime earlier, so the
                ' state line is added at most once.
                If strStatusItem.Contains("Runtime Mode") OrElse strStatusItem.Contains("Is Stopped") Then
                    flagStatusAlreadyInReturnArray = True
                    Exit For
                End If
            Next

            'Add Status into Status Array
            If Not flagStatusAlreadyInReturnArray Then
                ' The state is read again from m_InRuntime, so even a report that failed early
                ' still tells the caller whether the service is running.
                If m_InRuntime Then
                    alStatus.Add("Service In Runtime Mode")
                Else
                    alStatus.Add("Service Is Stopped")
                End If
            End If

            ' The partial list is returned as the same plain string array shape as a successful
            ' older-version call.
            Return alStatus.ToArray

        End Try

    End Function

    ''' <summary>
    ''' Builds a multi-line summary of statistic sample counts: one line per tag that has samples, a
    ''' total, and the tag with the most samples. On failure it logs the error and returns an empty
    ''' string instead of partial text.
    ''' </summary>
    Private Function CountsOnAllStatisticFunctions() As String

        ' The builder is created outside the Try, but only the Try path returns its text; the
        ' Catch path falls through to return an empty string.
        Dim objSB As New StringBuilder

        Try
            Dim intCount As Integer
            Dim intTotalCount As Integer
            Dim intHighestCount As Integer
            Dim strHighestTag As String

            ' The header line is always written, so a run with no samples still returns the header
            ' and a total of 0.
            objSB.AppendLine("Statistic function samples:")

            intHighestCount = 0
            strHighestTag = ""

            ' m_Tags is locked for the whole pass so that code locking the same object cannot
            ' change it during the loop.
            SyncLock m_Tags
                For Each objTag As ClassTag In m_Tags.Values
                    intCount = objTag.Value.NumberOfStatisticSamples
                    ' Tags with no statistic samples are skipped entirely; they get no line and do
                    ' not affect the total or the highest count.
                    If intCount = 0 Then Continue For
                    intTotalCount += intCount

                    ' The strict less-than keeps the first tag found at a tie. For tags A with 5,
                    ' B with 8 and C with 8, in that order, the total is 21 and the highest tag is
                    ' B with 8.
                    If intHighestCount < intCount Then
                        intHighestCount = intCount
                        strHighestTag = objTag.Name
                    End If

                    ' Each tag line is indented by one space and gives the tag name followed by
                    ' its sample count.
                    objSB.AppendLine(" " & objTag.Name & " " & intCount.ToString)
                Next
            End SyncLock

            ' The total is always written, even when it is zero.
            objSB.AppendLine(" Total: " & intTotalCount.ToString)

            ' The highest-count lines appear only when at least one tag had samples, so an empty
            ' run does not report a blank tag name.
            If intTotalCount > 0 Then
                objSB.AppendLine("  Highest Tag Count: " & intHighestCount.ToString)
                objSB.AppendLine("  Highest Tag: " & strHighestTag)
            End If

            ' On success the text ends with a newline, because every part was added with
            ' AppendLine.
            Return objSB.ToString

        Catch ex As Exception
            ' Any exception, including one raised while reading a tag's value, discards the
            ' partial text; the error is logged when logging is on.
            If m_LogErrors Then LogError("ModuleCommon: CountsOnAllStatisticFunctions: Main Exception: " & ex.Message)
        End Try

        ' Reached only after an exception, so callers get an empty string rather than a partial
        ' list of tags.
        Return ""

    End Function

End Module
