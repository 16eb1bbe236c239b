' Reports and changes the licensing state kept in shared fields of OASLicense: status text,
' maintenance expiry, product and driver flags, and a hardware-bound license code. RawLicenseCode
' calls GetMotherBoardSerialNumber and GetBiosUUID, scrambles their output, and joins it with the
' serial number, drive identifiers, a per-process session GUID and a timestamp. That code is
' returned to clients by SecureGetLicenseValues and becomes the kill code in localKillLicense.
' DisableLicense clears every product flag. Both localKillLicense and localMaintenanceUpdate call
' it after a user check against the "KillLicense" right, then persist the result with
' SaveLicenseFile.
Imports BrateRa
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports Newtonsoft.Json
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports ToolboxVB
Imports AutomatedSolutions
Imports System.Management

Partial Friend Class OASLicense

    ''' <summary>
    ''' Builds the one-line status for display. The tag summary goes first, unless the tag limit is
    ''' exceeded or LicenseString begins with one of the known failure prefixes; in those cases the
    ''' tag summary is dropped or replaced.
    ''' </summary>
    Friend Shared Function GetLicenseString() As String

        Dim myReturn As String

        ' With 10 tags and no array elements in use, nTags becomes "10", and later "10 / Unlimited
        ' Tags - " plus the product version.
        Dim nTags As String = FENREVELTags.Tags_GetCount().ToString

        ' Array elements are reported only when some are in use. For example, 10 tags and 3
        ' elements give "10 Tags + 3 Array Elements = " followed by the total that GetTagCount
        ' reports.
        If ModuleCommon.ListOfArrayItemsInUse.Count > 0 Then
            nTags += " Tags + " + ModuleCommon.ListOfArrayItemsInUse.Count.ToString + " Array Elements"
            nTags += " = " + FENREVELTags.GetTagCount().ToString
        End If

        ' A RestrictedNumberOfTags of zero means no limit, so the zero left behind by
        ' DisableLicense also shows as "Unlimited Tags".
        If RestrictedNumberOfTags = 0 Then
            nTags += " / Unlimited Tags"
        Else
            nTags += " / " + RestrictedNumberOfTags.ToString + " Tags"
        End If

        nTags += " - " + ModuleCommon.myProductVersion

        ' The tag-limit message is checked first, so it wins over any failure text held in
        ' LicenseString.
        If RestrictedNumberOfTagsExceeded Then
            myReturn = "Number of Tags Exceeded License Limit: " + nTags + " Email License Code to " + OEMSettings.OEM_Support_Email
        ElseIf LicenseString.StartsWith("Demo License Time Exceeded") Then
            myReturn = LicenseString + " Visit https://licensing.example/manual-license-key-generator/"
        ElseIf LicenseString.StartsWith("The CPU clock was changed") Then
            myReturn = LicenseString + " Visit https://licensing.example/manual-license-key-generator/"
        ElseIf LicenseString.StartsWith("Developer License Time Exceeded") Then
            myReturn = LicenseString + " Visit https://licensing.example/manual-license-key-generator/"
        ElseIf LicenseString.StartsWith("Software Maintenance for Serial Number") Then
            myReturn = LicenseString + " Visit https://licensing.example/manual-license-key-generator/"
        ElseIf LicenseString.StartsWith("License Disabled") Then
            myReturn = LicenseString + " Visit https://licensing.example/manual-license-key-generator/"
        ElseIf LicenseString.StartsWith("Time Restricted License") Then
            myReturn = LicenseString + " Visit https://licensing.example/manual-license-key-generator/"
        ElseIf LicenseString.StartsWith("Invalid License") Then
            myReturn = LicenseString + " Visit https://licensing.example/manual-license-key-generator/"
        Else
            ' When no failure prefix matches, the tag summary is put in front of the license text.
            myReturn = nTags + " - " + LicenseString
        End If

        Return myReturn

    End Function

    ''' <summary>
    ''' Gives a maintenance warning at most once per day. It compares only the day of the month, so
    ''' any later call with the same day number returns an empty string.
    ''' </summary>
    Friend Shared Function GetMaintenanceExpirationString() As String

        'Returns empty string if maintenance is fine

        If m_LastMaintenanceCheckedDay = DateTime.Now.Day Then
            Return ""
        Else
            ' Demo mode never reports maintenance and does not update the last-checked day, so the
            ' check runs again as soon as demo mode ends.
            If LicenseDemoMode Then
                Return ""
            Else
                m_LastMaintenanceCheckedDay = DateTime.Now.Day
                ' An expiration year of 2007 or earlier skips the date test, and the function
                ' falls through to return Nothing rather than an empty string.
                If ExpirationYear > 2007 Then

                    Dim MaintenanceExpirationDate As New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)

                    If DateTime.Compare(DateTime.Now, MaintenanceExpirationDate) > 0 Then
                        Return "Maintenance expired on " + MaintenanceExpirationDate.ToLongDateString
                    ElseIf DateTime.Compare(DateTime.Now.AddDays(90), MaintenanceExpirationDate) > 0 Then
                        Return "Maintenance will expire on " + MaintenanceExpirationDate.ToLongDateString
                    Else
                        Return ""
                    End If

                End If

            End If
        End If

        Return Nothing

    End Function

    Friend Shared Function GetFullyLicensed() As Boolean

        Return FullyLicensed

    End Function

    ''' <summary>
    ''' Returns a two-element array. It is either {"Error", message} or {"Success", the properties
    ''' converted by ConvertPropertiesToArray in the requested version and format}.
    ''' </summary>
    Friend Shared Function SecureGetLicenseValues(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object

        Dim nErrorString As String = ""

        ' The caller must hold the "KillLicense" right even to read license values. Any failure
        ' text from ValidUserID is added under the fixed message.
        If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense", nErrorString, True) = False Then
            Return {"Error", "Invalid Security Access for Getting License Information" + ControlChars.CrLf + ControlChars.CrLf + nErrorString}
        End If

        ' These are parallel lists, so every Add to nPropertyList must be matched by an Add to
        ' nValueList at the same position. The loop at the end pairs them by index.
        Dim nPropertyList As New List(Of Object)
        Dim nValueList As New List(Of Object)

        nPropertyList.Add("EnableDemoMode")
        ' Demo mode is reported as the opposite of FullyLicensed, not from LicenseDemoMode.
        nValueList.Add(Not FullyLicensed)

        nPropertyList.Add("RunningUnderLicenseHost")
        nValueList.Add(RunningUnderLicenseHost)

        nPropertyList.Add("RunningUnderLicenseHub")
        nValueList.Add(RunningUnderLicenseHub)

        nPropertyList.Add("MaintenanceExpired")
        ' Maintenance counts as expired once its date is earlier than the current local time. The
        ' same date is formatted again below for the text block.
        Dim MaintenanceExpired As Boolean = DateTime.Compare(New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay), DateTime.Now) < 0
        nValueList.Add(MaintenanceExpired)

        nPropertyList.Add("LicenseCode")
        ' This calls RawLicenseCode, which can also create and save the session GUID on its first
        ' call.
        nValueList.Add(RawLicenseCode())

        nPropertyList.Add("LicenseKey")
        nValueList.Add(LicenseKey)


        Dim nLine2 As New StringBuilder
        If MaintenanceExpired Then
            nLine2.AppendLine("*** Maintenance Has Expired ***")
        End If
        nLine2.Append("Maintenance Expiration: ")
        Dim ExpirationDate As New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)
        nLine2.AppendLine(ExpirationDate.ToLongDateString)

        ' Only one license type line is written, checked in this order: developer, demo,
        ' production, and otherwise invalid.
        If DeveloperLicense Then
            nLine2.AppendLine("Developer License - Limited to " + DeveloperLicenseLimit.ToString + " hours runtime")
        ElseIf LicenseDemoMode Then
            Dim DaysLeft As Integer
            Try
                ' A demo date more than a day in the past gives 0 days. Otherwise the whole days
                ' are truncated: a date 2.5 days ahead gives 2, and one half a day past gives 0.
                If DateTime.Compare(LicenseDemoDate, DateTime.UtcNow.AddDays(-1)) < 0 Then
                    DaysLeft = 0
                Else
                    DaysLeft = LicenseDemoDate.Subtract(DateTime.UtcNow).Days
                End If

            Catch ex As Exception
                DaysLeft = 0
            End Try

            nLine2.AppendLine("Demo License with " + DaysLeft.ToString + " days remaining")
        ElseIf FullyLicensed Then
            nLine2.AppendLine("Production License")
        Else
            nLine2.AppendLine("*** Invalid License ***")
        End If

        If RestrictedNumberOfTags = 0 Then
            nLine2.AppendLine("Unlimited Tags")
        Else
            nLine2.AppendLine(RestrictedNumberOfTags.ToString("N0") + " Tags")
        End If

        ' Networking is reported as disabled only when the client limit is exactly 1. The 0 set by
        ' DisableLicense reads as enabled.
        If RestrictedNumberOfClients = 1 Then
            nLine2.AppendLine("Networking is Disabled")
        Else
            nLine2.AppendLine("Networking is Enabled")
        End If

        ' Under a license hub the local serial number is not shown.
        If Not RunningUnderLicenseHub Then
            nLine2.AppendLine("Serial Number: " + ModuleCommon.LicenseSerialNumber)
        End If

        nPropertyList.Add("LicenseInfo")
        nValueList.Add(nLine2.ToString)

        '*** Product List

        Dim nReturnString As New StringBuilder
        Dim nReturnStringDisabled As New StringBuilder
        nReturnString.AppendLine("Enabled Products")
        nReturnString.AppendLine("========")
        nReturnStringDisabled.AppendLine("Disabled Products")
        nReturnStringDisabled.AppendLine("========")

        If UIEngine_License Then
            nReturnString.AppendLine("UI Engine")
        Else
            nReturnStringDisabled.AppendLine("UI Engine")
        End If
        If NETDataConnector_License Then
            nReturnString.AppendLine(".NET Data Connector")
        Else
            nReturnStringDisabled.AppendLine(".NET Data Connector")
        End If
        If WPFHMI_License Then
            nReturnString.AppendLine("WPF HMI .NET")
        Else
            nReturnStringDisabled.AppendLine("WPF HMI .NET")
        End If
        If WinFormHMI_License Then
            nReturnString.AppendLine("WinForm HMI .NET")
        Else
            nReturnStringDisabled.AppendLine("WinForm HMI .NET")
        End If
        If AlarmNET_License Then
            nReturnString.AppendLine("Alarm .NET")
        Else
            nReturnStringDisabled.AppendLine("Alarm .NET")
        End If
        If TrendNET_License Then
            nReturnString.AppendLine("Trend .NET")
        Else
            nReturnStringDisabled.AppendLine("Trend .NET")
        End If
        If REST_License Then
            nReturnString.AppendLine("REST API")
        Else
            nReturnStringDisabled.AppendLine("REST API")
        End If
        If WebHMI_License Then
            nReturnString.AppendLine("Web HMI")
        Else
            nReturnStringDisabled.AppendLine("Web HMI")
        End If
        If WebAlarm_License Then
            nReturnString.AppendLine("Web Alarm")
        Else
            nReturnStringDisabled.AppendLine("Web Alarm")
        End If
        If WebTrend_License Then
            nReturnString.AppendLine("Web Trend")
        Else
            nReturnStringDisabled.AppendLine("Web Trend")
        End If
        If DataLog_License Then
            nReturnString.AppendLine("Data Historian")
        Else
            nReturnStringDisabled.AppendLine("Data Historian")
        End If
        ' Automated Reports also needs a Windows OS, so a set flag on another OS still lists it as
        ' disabled.
        If Report_License And FENREVELSystem.WinOS Then
            nReturnString.AppendLine("Automated Reports")
        Else
            nReturnStringDisabled.AppendLine("Automated Reports")
        End If
        If Recipe_License Then
            nReturnString.AppendLine("Recipe - Database Connector")
        Else
            nReturnStringDisabled.AppendLine("Recipe - Database Connector")
        End If
        If Excel_License Then
            nReturnString.AppendLine("Excel")
        Else
            nReturnStringDisabled.AppendLine("Excel")
        End If
        If OPCClient_License Then
            nReturnString.AppendLine("OPC Client")
        Else
            nReturnStringDisabled.AppendLine("OPC Client")
        End If
        If DataRoute_License Then
            nReturnString.AppendLine("Data Route")
        Else
            nReturnStringDisabled.AppendLine("Data Route")
        End If
        If MQTT_License Then
            nReturnString.AppendLine("MQTT")
        Else
            nReturnStringDisabled.AppendLine("MQTT")
        End If
        If AWSIoTGateway_License Then
            nReturnString.AppendLine("AWS IoT")
        Else
            nReturnStringDisabled.AppendLine("AWS IoT")
        End If
        If Azure_License Then
            nReturnString.AppendLine("Azure IoT")
        Else
            nReturnStringDisabled.AppendLine("Azure IoT")
        End If
        If Kafka_License Then
            nReturnString.AppendLine("Kafka")
        Else
            nReturnStringDisabled.AppendLine("Kafka")
        End If
        If MCP_License Then
            nReturnString.AppendLine("MCP Service")
        Else
            nReturnStringDisabled.AppendLine("MCP Service")
        End If
        If m_oBIX_License Then
            nReturnString.AppendLine("oBIX")
        Else
            nReturnStringDisabled.AppendLine("oBIX")
        End If
        If Snowflake_License Then
            nReturnString.AppendLine("Snowflake")
        Else
            nReturnStringDisabled.AppendLine("Snowflake")
        End If

        nReturnString.AppendLine("")
        nReturnString.AppendLine("Enabled Drivers")
        nReturnString.AppendLine("========")

        nReturnStringDisabled.AppendLine("")
        nReturnStringDisabled.AppendLine("Disabled Drivers")
        nReturnStringDisabled.AppendLine("========")

        If Modbus_License Then
            nReturnString.AppendLine("Modbus")
        Else
            nReturnStringDisabled.AppendLine("Modbus")
        End If
        If ABLogix_License Then
            nReturnString.AppendLine("ABLogix")
        Else
            nReturnStringDisabled.AppendLine("ABLogix")
        End If
        If ABClassic_License Then
            nReturnString.AppendLine("ABClassic")
        Else
            nReturnStringDisabled.AppendLine("ABClassic")
        End If
        If ABSmart_License Then
            nReturnString.AppendLine("ABSmart")
        Else
            nReturnStringDisabled.AppendLine("ABSmart")
        End If
        If Siemens_License Then
            nReturnString.AppendLine("Siemens")
        Else
            nReturnStringDisabled.AppendLine("Siemens")
        End If
        If MTConnect_License Then
            nReturnString.AppendLine("MTConnect")
        Else
            nReturnStringDisabled.AppendLine("MTConnect")
        End If
        If SNMP_License Then
            nReturnString.AppendLine("SNMP")
        Else
            nReturnStringDisabled.AppendLine("SNMP")
        End If
        If BACnet_License Then
            nReturnString.AppendLine("BACnet")
        Else
            nReturnStringDisabled.AppendLine("BACnet")
        End If
        ' The OPC Classic drivers are listed only on Windows. They and the five drivers below have
        ' no license flag, so they are always listed as enabled and never as disabled.
        If FENREVELSystem.WinOS Then
            nReturnString.AppendLine("OPC Classic DA")
            nReturnString.AppendLine("OPC Classic A&E")
        End If
        nReturnString.AppendLine("OPC UA DA")
        nReturnString.AppendLine("OPC UA A&E")
        nReturnString.AppendLine("CANBus")
        nReturnString.AppendLine("GPIO")
        nReturnString.AppendLine("UDI")

        nPropertyList.Add("EnabledProducts")
        nValueList.Add(nReturnString.ToString)

        nPropertyList.Add("DisabledProducts")
        nValueList.Add(nReturnStringDisabled.ToString)

        Dim nReturn As New ClassFENREVELProperties

        Dim nPropertyValues As New List(Of ClassProperty)
        ' The property names and values are joined into ClassProperty objects by index.
        For Index = 0 To nPropertyList.Count - 1
            Dim nClass As New ClassProperty
            nClass.PropName = CStr(nPropertyList(Index))
            nClass.PropValue = nValueList(Index)
            nPropertyValues.Add(nClass)
        Next

        Return {"Success", nReturn.ConvertPropertiesToArray(nPropertyValues, ConvertPropertiesVersion, UseProtobuf)}

    End Function

    ''' <summary>
    ''' Sets new maintenance expiration month, day and year from a client array. It then saves,
    ''' reloads and checks the serial number again. If the serial number is no longer valid, the
    ''' license is disabled.
    ''' </summary>
    Friend Shared Function localMaintenanceUpdate(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Value As Object) As String()

        Dim nReturn(1) As String

        ' Once m_NumberOfInvalidCPUCodes goes above 5, every update is refused before the user
        ' check runs.
        If m_NumberOfInvalidCPUCodes > 5 Then
            nReturn(0) = "Error"
            nReturn(1) = "Number of tries execeeded with Invalid License Key"
            Return nReturn
        End If

        Dim nErrorString As String = ""

        If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense", nErrorString, True) = False Then
            nReturn(0) = "Error"
            nReturn(1) = "Invalid Security Access for Killing License" + ControlChars.CrLf + ControlChars.CrLf + nErrorString
            Return nReturn
        End If

        If Value Is Nothing Then
            nReturn(0) = "Error"
            nReturn(1) = "Error Saving License, License Information was Blank"
            Return nReturn
        End If

        ' The value must be an Object array. Element 0 is a number, element 1 is the expected
        ' marker string, and elements 2, 3 and 4 are the month, day and year as text.
        Dim nArray As Object() = CType(Value, Object())

        If nArray.GetLength(0) < 3 Then
            nReturn(0) = "Error"
            nReturn(1) = "Error Saving License, License Information was Blank"
            Return nReturn
        End If

        ' A wrong marker gets the same "Blank" message as a missing value, so the caller cannot
        ' tell the two cases apart.
        If CStr(nArray(1)) <> "<MAINTENANCE_UPDATE_TOKEN>" Then
            nReturn(0) = "Error"
            nReturn(1) = "Error Saving License, License Information was Blank"
            Return nReturn
        End If

        ' A leading number below 1.0 returns Nothing instead of a two-element array, so callers
        ' must handle a null result.
        If Not (CDbl(nArray(0)) >= 1.0) Then
            Return Nothing
        End If

        Dim nMonth As String = CStr(nArray(2))
        Dim nDay As String = CStr(nArray(3))
        Dim nYear As String = CStr(nArray(4))

        ' The new expiration fields are set before SaveLicenseFile so that the saved file carries
        ' them. Reloading afterwards brings the shared state back in line with what was saved.
        ExpirationMonth = Convert.ToInt32(nMonth)
        ExpirationDay = Convert.ToInt32(nDay)
        ExpirationYear = Convert.ToInt32(nYear)

        SaveLicenseFile(True, LicenseDemoMode)

        Dim nLoadResult As Boolean = False
        LoadLicenseFile(nLoadResult)

        ' VerifyValidSerialNumber runs on the reloaded state. A failure turns all products off and
        ' returns a renewal message that names the serial number.
        Dim SerialNumberIsValid As Boolean = VerifyValidSerialNumber()

        If SerialNumberIsValid = False Then
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("License Tracking: Error Saving License, Error 056")
            DisableLicense()

            nReturn(0) = "Error"
            nReturn(1) = "Error saving license, Software Maintenance for Serial Number " + ModuleCommon.LicenseSerialNumber + " has expired.  " + OEMSettings.OEM_Contact_Company_for_Maintenance_Renewal
            Return nReturn
        End If

        ' Success returns a one-element array, unlike the two-element error arrays.
        Return {"Success"}

    End Function

    ''' <summary>
    ''' Turns the current license off on this machine and returns a kill code made from the date and
    ''' the hardware-bound license code. A license that is not fully licensed cannot be killed.
    ''' </summary>
    Friend Shared Function localKillLicense(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As String()

        Dim nReturn(1) As String
        Dim nErrorString As String = ""

        If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense", nErrorString, True) = False Then
            nReturn(0) = "Error"
            nReturn(1) = "Invalid Security Access Killing License" + ControlChars.CrLf + ControlChars.CrLf + nErrorString
            Return nReturn
        End If

        If FullyLicensed = False Then
            nReturn(0) = "Error"
            nReturn(1) = "Not Licensed"
            Return nReturn
        End If

        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("License Tracking: Killing License")

        Dim TheKillCode As String = RawLicenseCode()
        ' The first character is dropped. For a normal code this is the leading "A" that
        ' RawLicenseCode adds.
        TheKillCode = TheKillCode.Remove(0, 1)

        ' A four-digit year is put in front, then the month and day padded to two digits each, so
        ' month 3 and day 7 become "03" and "07".
        TheKillCode = Date.Now.Year.ToString("0000") + Date.Now.Month.ToString("00") + Date.Now.Day.ToString("00") + TheKillCode

        TheKillCode = ModuleCommon_Utils.ScrambleCode(TheKillCode)

        ' DisableLicense must run before the file is saved so that the saved state has no
        ' products.
        DisableLicense()

        LicenseKey = ""
        ' The demo date is moved a thousand years into the past and the key is cleared. The saved
        ' file therefore carries an empty key and a demo period that has already ended.
        LicenseDemoDate = DateTime.UtcNow.AddYears(-1000)
        SaveLicenseFile(False, True)

        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("License Tracking: Kill Code: " + TheKillCode)

        ' This overwrites the message that DisableLicense just set, so it must stay after that
        ' call.
        LicenseString = "License was Killed"


        nReturn(0) = "Success"
        nReturn(1) = TheKillCode
        Return nReturn

    End Function

    ''' <summary>
    ''' Turns off every product and driver flag, including OPCGauge and PCL, which the value report
    ''' does not list. It also clears demo mode, the developer flags and the client and tag limits.
    ''' </summary>
    Friend Shared Sub DisableLicense()

        AlarmNET_License = False
        TrendNET_License = False
        DataLog_License = False
        Report_License = False
        WinFormHMI_License = False
        DataRoute_License = False
        WebHMI_License = False
        UIEngine_License = False
        Recipe_License = False
        WebAlarm_License = False
        WebTrend_License = False
        OPCClient_License = False
        OPCGauge_License = False
        NETDataConnector_License = False
        WPFHMI_License = False
        Excel_License = False
        Modbus_License = False
        ABLogix_License = False
        ABClassic_License = False
        ABSmart_License = False
        Siemens_License = False
        MQTT_License = False
        Kafka_License = False
        AWSIoTGateway_License = False
        REST_License = False
        PCL_License = False
        Azure_License = False
        MCP_License = False
        Snowflake_License = False
        MTConnect_License = False
        SNMP_License = False
        m_oBIX_License = False
        BACnet_License = False

        AtLeastOneProductLicensed = False
        LicenseDemoMode = False

        ' The message names the reason for host and hub setups. Otherwise it points the user to
        ' enabling demo mode.
        If RunningUnderLicenseHost Then
            LicenseString = "License Disabled.  Number of Containers in License Host Exceeded."
        ElseIf RunningUnderLicenseHub Then
            LicenseString = "License Disabled.  Number of Servers in License Hub Exceeded."
        Else
            LicenseString = "License Disabled.  Select Configure-License to Enable Demo Mode."
        End If

        FullyLicensed = False
        RestrictedNumberOfClients = 0
        ' Zero is read as "no limit" by the tag and networking text elsewhere in this class.
        RestrictedNumberOfTags = 0

        DeveloperLicense = False
        Demo2Hour = False

    End Sub

    ''' <summary>
    ''' Builds the license code as "A", the version padded to four digits, "1", and then the
    ''' scrambled record. For version 12 the start is "A00121". Each field in the record has a
    ''' length prefix, so the fields can be split apart again. Any failure returns an error sentence
    ''' instead of a code, and LicenseCodeErrors records it.
    ''' </summary>
    Friend Shared Function RawLicenseCode() As String
        Try

            ' The error list is cleared on every call, so it holds only the errors from this
            ' attempt.
            LicenseCodeErrors.Clear()

            Dim RawMBSerial As String = ""

            ' Each hardware value is read and then scrambled on its own. The first step that fails
            ' returns its message, and the rest are skipped.
            Try
                RawMBSerial = GetMotherBoardSerialNumber(True, False)
            Catch ex As Exception
                LicenseCodeErrors.Add("Error obtaining Hardware Check 2.")
                Return "Error obtaining Hardware Check 2."
            End Try

            Dim mbSerial As String = ""
            Try
                mbSerial = ModuleCommon_Utils.ScrambleCode(RawMBSerial)
            Catch ex As Exception
                LicenseCodeErrors.Add("Error processing CPU ID 1.  " + ex.Message)
                Return "Error processing CPU ID 1.  " + ex.Message
            End Try


            Dim RawBiosUUID As String = ""

            Try
                RawBiosUUID = GetBiosUUID(True)
            Catch ex As Exception
                LicenseCodeErrors.Add("Error obtaining Hardware Check 4.")
                Return "Error obtaining Hardware Check 4."
            End Try


            Dim biosUUID As String = ""

            Try
                biosUUID = ModuleCommon_Utils.ScrambleCode(RawBiosUUID)
            Catch ex As Exception
                LicenseCodeErrors.Add("Error processing CPU ID 2.  " + ex.Message)
                Return "Error processing CPU ID 2.  " + ex.Message
            End Try

            Dim RawProcessorID As String = ""

            Try
                RawProcessorID = GetProcessorID(True)
            Catch ex As Exception
                LicenseCodeErrors.Add("Error obtaining Hardware Check 5.")
                Return "Error obtaining Hardware Check 5."
            End Try

            Dim ProcessorID As String = ""

            Try
                ProcessorID = ModuleCommon_Utils.ScrambleCode(RawProcessorID)
            Catch ex As Exception
                LicenseCodeErrors.Add("Error processing CPU ID 3.  " + ex.Message)
                Return "Error processing CPU ID 3.  " + ex.Message
            End Try

            ' Drive identifiers are read only on Windows. Elsewhere the count is 0 and no drive
            ' entries follow.
            Dim DriveID As UInt32() = {}
            If FENREVELSystem.WinOS Then
                DriveID = identifierForDrives()
            End If

            Dim DriveIDCount As Integer = DriveID.GetLength(0)

            Dim KillKey As String = "A"
            KillKey += FENREVELVersion.VersionNumber.ToString("0000")
            KillKey += "1"

            Dim LicenseCode As String = ""

            ' Each field is written as a length, converted with ConvertInt32ToHex2, followed by
            ' the text, in this order: serial number, board serial, BIOS UUID, processor ID.
            LicenseCode += ModuleCommon_Utils.ConvertInt32ToHex2(ModuleCommon.LicenseSerialNumber.Length)
            LicenseCode += ModuleCommon.LicenseSerialNumber

            LicenseCode += ModuleCommon_Utils.ConvertInt32ToHex2(mbSerial.Length)
            LicenseCode += mbSerial

            LicenseCode += ModuleCommon_Utils.ConvertInt32ToHex2(biosUUID.Length)
            LicenseCode += biosUUID

            LicenseCode += ModuleCommon_Utils.ConvertInt32ToHex2(ProcessorID.Length)
            LicenseCode += ProcessorID

            LicenseCode += ModuleCommon_Utils.ConvertInt32ToHex2(DriveIDCount)

            ' Each drive entry uses the shorter ConvertInt32ToHex1 length prefix in front of its
            ' hex text.
            For I = 0 To DriveIDCount - 1
                Dim s As String = ModuleCommon_Utils.ConvertUInt32ToHex(DriveID(I))

                LicenseCode += ModuleCommon_Utils.ConvertInt32ToHex1(s.Length)
                LicenseCode += s
            Next

            ' The session GUID is created only when it is empty. It keeps just its letters and
            ' digits, in upper case, so every later call in the process reuses the same value.
            If ModuleCommon.SessionGUIDForLicenseCode = "" Then

                ModuleCommon.SessionGUIDForLicenseCode = ModuleCommon_Utils.ExtractCharsAndDigits(System.Guid.NewGuid().ToString).ToUpper
                Dim StartTime As DateTime = DateTime.UtcNow

                ' The record saved to session.guid holds a format number of 1, the creation time
                ' and the GUID.
                Dim nArrayOut As Byte() = ClassByteConvert.ToByte(New Object() {1, StartTime, ModuleCommon.SessionGUIDForLicenseCode})
                ' Failures writing session.guid are ignored. The code still uses the GUID held in
                ' memory.
                Try
                    Dim myFileStream As New FileStream(FENREVELSystem.baseDir + "session.guid", FileMode.Create)
                    Dim b As New BinaryFormatter
                    b.Binder = TypeOnlyBinder.Default
                    b.Serialize(myFileStream, nArrayOut)
                    myFileStream.Close()

                Catch ex As Exception

                End Try
            End If

            LicenseCode += ModuleCommon_Utils.ConvertInt32ToHex2(ModuleCommon.SessionGUIDForLicenseCode.Length)
            LicenseCode += ModuleCommon.SessionGUIDForLicenseCode

            ' The current UTC ticks are added on each call, so two calls never give the same code
            ' unless the clock has not moved between them.
            Dim StartTimeForKillCode As DateTime = DateTime.UtcNow

            Dim StartTimeText As String = ModuleCommon_Utils.ConvertInt64ToHex(StartTimeForKillCode.Ticks)

            LicenseCode += ModuleCommon_Utils.ConvertInt32ToHex2(StartTimeText.Length)
            LicenseCode += StartTimeText

            ' A single "0" closes the record before the whole thing is scrambled.
            LicenseCode += "0"

            KillKey += ModuleCommon_Utils.ScrambleCode(LicenseCode)

            Return KillKey

        Catch ex As Exception
            LicenseCodeErrors.Add("Error obtaining License Code.  Exception: " + ex.Message)
            Return "Error obtaining License Code.  Exception: " + ex.Message
        End Try

    End Function



    ''' <summary>
    ''' Reads a board or disk identifier. On Windows it is the Win32_BaseBoard serial number. On
    ''' Linux it is the hex digits of the names under /dev/disk/by-uuid, and optionally the first
    ''' lshw serial. No source is read on other systems, so the value stays empty. The result is
    ''' either the letters and digits of the raw value, or a digit form in which letters are
    ''' replaced by their character codes.
    ''' </summary>
    Friend Shared Function GetMotherBoardSerialNumber(ByVal GetFullSerialNumberAsHex As Boolean, ByVal IncludeSerialCheck As Boolean) As String

        Try

            GetMotherBoardSerialNumberErrors.Clear()

            Dim nMotherBoardSerial As String = ""
            If FENREVELSystem.WinOS Then
                nMotherBoardSerial = identifier("Win32_BaseBoard", "SerialNumber")
            ElseIf FENREVELSystem.LinuxOS Then

                Dim _err1 As Boolean = False

                Try
                    nMotherBoardSerial = ModuleCommon_Utils.ExtractHexDigits(_shell.Term("ls /dev/disk/by-uuid", ToolBox.Bridge.Output.Hidden, "").stdout)
                Catch ex As Exception
                    GetMotherBoardSerialNumberErrors.Add("Linux /dev access Exception: " + ex.Message)
                    ' This sets the shared Linux error flag that checkLicenseErrors reads. The
                    ' message is kept for display.
                    m_SystemErrorLicenseError01 = True
                    m_SystemErrorLicenseError01_msg = "Linux /dev access Exception: " + ex.Message
                    _err1 = True
                End Try

                If IncludeSerialCheck Then
                    Try
                        ' The lshw output is appended to the disk text, its "serial:" label is
                        ' removed, and only the hex digits of the whole joined string are kept.
                        nMotherBoardSerial += _shell.Term("lshw |grep -m1 'serial:'", ToolBox.Bridge.Output.Hidden, "").stdout
                        If nMotherBoardSerial.Contains("serial:") Then
                            nMotherBoardSerial = nMotherBoardSerial.Replace("serial:", "")
                        End If
                        nMotherBoardSerial = ModuleCommon_Utils.ExtractHexDigits(nMotherBoardSerial)
                    Catch ex As Exception
                        ' Only the first Linux failure is recorded, so the message from /dev
                        ' access is not overwritten.
                        If _err1 = False Then
                            GetMotherBoardSerialNumberErrors.Add("Linux lshw grep access Exception: " + ex.Message)
                            m_SystemErrorLicenseError01 = True
                            m_SystemErrorLicenseError01_msg = "Linux lshw grep access Exception: " + ex.Message
                            _err1 = True
                        End If
                    End Try
                End If

                ' The shared error flag is cleared only when every Linux step in this call
                ' succeeded.
                If _err1 = False Then
                    If m_SystemErrorLicenseError01 Then
                        m_SystemErrorLicenseError01 = False
                    End If
                End If

            End If

            If GetFullSerialNumberAsHex Then
                Dim fullHex As String = ModuleCommon_Utils.ExtractCharsAndDigits(nMotherBoardSerial)

                ' The full form is cut to at most 255 characters.
                If fullHex.Length > 255 Then
                    fullHex = fullHex.Substring(0, 255)
                End If

                checkLicenseErrors()
                Return fullHex
            End If

            Dim nMotherBoardSerialHex As String = ""

            If nMotherBoardSerial <> "" Then

                Dim number_string As String
                ' Characters that CheckIfLong accepts are kept as they are. Any other character
                ' with a code from 65 to 122 becomes its decimal code, so "A" becomes "65" and "z"
                ' becomes "122". Everything else is dropped.
                For Each c As Char In nMotherBoardSerial.ToCharArray
                    number_string = c
                    Try
                        If ModuleCommon_Utils.CheckIfLong(number_string) Then
                            nMotherBoardSerialHex += c.ToString
                        Else
                            If number_string = "" Then
                            Else
                                Dim nReplaceSpace As Integer = Convert.ToInt32(c)
                                If nReplaceSpace >= 65 And nReplaceSpace <= 122 Then
                                    nMotherBoardSerialHex += nReplaceSpace.ToString
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

            checkLicenseErrors()

            Return nMotherBoardSerialHex

        Catch ex As Exception
            ' Any unexpected failure is recorded and logged, and the function returns an empty
            ' string rather than throwing.
            GetMotherBoardSerialNumberErrors.Add("Main Exception: " + ex.Message)
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleOPCSystems: GetLicense01: Main Exception: " + ex.Message)
            checkLicenseErrors()
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads the UUID of every Win32_ComputerSystemProduct instance on the local machine through
    ''' WMI and joins them into one string. It then returns that string in the full form or the
    ''' digit form used by GetMotherBoardSerialNumber. On any other OS it returns an empty string.
    ''' </summary>
    Friend Shared Function GetBiosUUID(ByVal GetFullSerialNumberAsHex As Boolean) As String

        GetBiosUUIDErrors.Clear()

        If FENREVELSystem.WinOS Then

            Try

                Dim processorID As String = ""
                Dim model As String = ""
                Dim address As String = "127.0.0.1"

                ' The scope is connected to the local address before the searcher runs the query
                ' on it.
                Dim scope As New ManagementScope(String.Format("\\{0}\root\CIMV2", address), Nothing)
                scope.Connect()

                Dim query As New ObjectQuery("SELECT UUID FROM Win32_ComputerSystemProduct")
                Dim searcher As New ManagementObjectSearcher(scope, query)
                Dim processor As ManagementObject
                ' The UUIDs of all returned instances are appended, so a machine with several
                ' instances gives one long string.
                For Each processor In searcher.Get()
                    model += CStr(processor("UUID"))
                Next

                If GetFullSerialNumberAsHex Then

                    ' The full form keeps only letters and digits, cut to 255 characters.
                    Dim fullHex As String = ModuleCommon_Utils.ExtractCharsAndDigits(model)

                    If fullHex.Length > 255 Then
                        fullHex = fullHex.Substring(0, 255)
                    End If

                    Return fullHex
                End If

                Dim number_string2 As String
                ' The digit form follows the same rule as GetMotherBoardSerialNumber: characters
                ' CheckIfLong accepts are kept, codes 65 to 122 become decimal text, and
                ' everything else is dropped.
                For Each c As Char In model.ToCharArray
                    number_string2 = c
                    Try
                        If ModuleCommon_Utils.CheckIfLong(number_string2) Then
                            processorID += c.ToString
                        Else
                            If number_string2 = "" Then
                            Else
                                Dim nReplaceSpace As Integer = Convert.ToInt32(c)
                                If nReplaceSpace >= 65 And nReplaceSpace <= 122 Then
                                    processorID += nReplaceSpace.ToString
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
                Return processorID
            Catch ex As Exception
                GetBiosUUIDErrors.Add("Main Exception: " + ex.Message)
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleOPCSystems: GetLicense02: Main Exception: " + ex.Message)
                Return ""
            End Try
        Else
            Return ""
        End If

    End Function

End Class
