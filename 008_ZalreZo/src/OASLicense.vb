' Holds the program's shared licence state and fills it from data handed over by a container
' licence host. localSetLicense checks a positional object array, writes the limits, expiry date
' and one Boolean flag per licensed option into the Shared fields, and reports "Success" or an
' error pair. Any rejection calls DisableLicense, and the reason code lands in SetErrors.
' Separately, a timer-driven heartbeat reports instance, tag count and drivers to a licence hub,
' and turns the licence off after repeated send failures. All state is Shared, so every caller
' sees the last values written.
Option Strict Off
Option Explicit On

Imports ZalreZo.OASLicenseHub.Client
Imports ZalreZo.OASLicenseHub.Utils
Imports ToolboxVB.ToolBox.Bridge

Partial Friend Class OASLicense

    Dim Shared m_SystemErrorLicense01 As Boolean = False
    Dim Shared m_SystemErrorLicense02 As Boolean = False
    Dim Shared m_SystemErrorLicense03 As Boolean = False
    Dim Shared m_SystemErrorLicense04 As Boolean = False
    Dim Shared m_SystemErrorLicense05 As Boolean = False
    Dim Shared m_SystemErrorLicense06 As Boolean = False
    Dim Shared m_SystemErrorLicense07 As Boolean = False
    Dim Shared m_SystemErrorLicense08 As Boolean = False
    Dim Shared m_SystemErrorLicense09 As Boolean = False
    Dim Shared m_SystemErrorLicense10 As Boolean = False
    Dim Shared m_SystemErrorLicense11 As Boolean = False
    Dim Shared m_SystemErrorLicense12 As Boolean = False
    Dim Shared m_SystemErrorLicense13 As Boolean = False
    Dim Shared m_SystemErrorLicense14 As Boolean = False
    Dim Shared m_SystemErrorLicense15 As Boolean = False
    Dim Shared m_SystemErrorLicense16 As Boolean = False
    Dim Shared m_SystemErrorLicense17 As Boolean = False
    Dim Shared m_SystemErrorLicense18 As Boolean = False
    Dim Shared m_SystemErrorLicense19 As Boolean = False
    Dim Shared m_SystemErrorLicense20 As Boolean = False
    Dim Shared m_SystemErrorLicense21 As Boolean = False
    Dim Shared m_SystemErrorLicense22 As Boolean = False
    Dim Shared m_SystemErrorLicense23 As Boolean = False
    Dim Shared m_SystemErrorLicense24 As Boolean = False
    Dim Shared m_SystemErrorLicense25 As Boolean = False
    Dim Shared m_SystemErrorLicense26 As Boolean = False
    Dim Shared m_SystemErrorLicense27 As Boolean = False
    Dim Shared m_SystemErrorLicense28 As Boolean = False
    Dim Shared m_SystemErrorLicense29 As Boolean = False
    Dim Shared m_SystemErrorLicense30 As Boolean = False
    Dim Shared m_SystemErrorLicense31 As Boolean = False
    Dim Shared m_SystemErrorLicense32 As Boolean = False
    Dim Shared m_SystemErrorLicense33 As Boolean = False
    Dim Shared m_SystemErrorLicense34 As Boolean = False
    Dim Shared m_SystemErrorLicense35 As Boolean = False
    Dim Shared m_SystemErrorLicense36 As Boolean = False
    Dim Shared m_SystemErrorLicense37 As Boolean = False
    Dim Shared m_SystemErrorLicense38 As Boolean = False
    Dim Shared m_SystemErrorLicense39 As Boolean = False
    Dim Shared m_SystemErrorLicense40 As Boolean = False
    Dim Shared m_SystemErrorLicenseError01 As Boolean
    Dim Shared m_SystemErrorLicenseError01_msg As String
    Dim Shared m_SystemErrorLicenseError02 As Boolean
    Dim Shared m_SystemErrorLicenseError02_msg As String
    Dim Shared m_SystemErrorLicenseMaster As Boolean

    ''' <summary>
    ''' One-shot markers: when localSetLicense finds 01 or 02 set, it clears the flag before
    ''' logging, so each raised flag gives one system-error entry.
    ''' </summary>
    Dim Shared m_SystemErrorLoadLicense01 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense02 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense03 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense04 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense05 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense06 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense08 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense09 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense10 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense11 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense12 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense13 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense14 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense15 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense16 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense17 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense18 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense19 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense20 As Boolean = False
    Dim Shared m_SystemErrorLoadLicense21 As Boolean = False


    ''' <summary>
    ''' Expiry date parts, filled from Items 32 to 34 by localSetLicense; for a limited demo they
    ''' are combined into LicenseDemoDate.
    ''' </summary>
    Friend Shared ExpirationMonth As Integer = 1
    Friend Shared ExpirationDay As Integer = 1
    Friend Shared ExpirationYear As Integer = 2000
    Friend Shared SerialNumberExpired As Boolean = False

    ''' <summary>
    ''' Written from Items 30 and 31 on every accepted call that gets past the enable check, and
    ''' before the demo checks, so they keep the new values even if a later check rejects the key.
    ''' </summary>
    Friend Shared RestrictedNumberOfTags As Integer = 0
    Friend Shared RestrictedNumberOfClients As Integer = 0

    ''' <summary>
    ''' localSetLicense clears this when the new tag limit is 0 or the current tag count is below
    ''' the limit; otherwise it stays as it was.
    ''' </summary>
    Friend Shared RestrictedNumberOfTagsExceeded As Boolean = False

    Friend Shared m_StoppedOnTagLimit As Boolean = False

    Friend Shared m_LicenseScanned As Boolean = False

    Private Shared m_NumberOfInvalidCPUCodes As Integer = 0

    Private Shared m_LastMaintenanceCheckedDay As Integer = 0
    Private Shared MaintenanceCheckMonth As Integer = 9
    Private Shared MaintenanceCheckDay As Integer = 1
    Private Shared MaintenanceCheckYear As Integer = 2026

    ''' <summary>
    ''' Set True at the start of every localSetLicense call, including calls that are later
    ''' rejected.
    ''' </summary>
    Shared RunningUnderLicenseHost As Boolean = False

    'Internally Used License Flags to keep code from doing anything internally that would depend on an option that is not licensed

    Friend Shared AlarmNET_License As Boolean = False
    Friend Shared TrendNET_License As Boolean = False
    Friend Shared DataLog_License As Boolean = False
    Friend Shared Report_License As Boolean = False
    Friend Shared WinFormHMI_License As Boolean = False
    Friend Shared WebHMI_License As Boolean = False
    Friend Shared UIEngine_License As Boolean = False
    Friend Shared DataRoute_License As Boolean = False
    Friend Shared Recipe_License As Boolean = False
    Friend Shared WebAlarm_License As Boolean = False
    Friend Shared WebTrend_License As Boolean = False
    Friend Shared OPCClient_License As Boolean = False
    Friend Shared OPCGauge_License As Boolean = False
    Friend Shared NETDataConnector_License As Boolean = False
    Friend Shared WPFHMI_License As Boolean = False
    Friend Shared Excel_License As Boolean = False
    Friend Shared Modbus_License As Boolean = False
    Friend Shared ABLogix_License As Boolean = False
    Friend Shared ABClassic_License As Boolean = False
    Friend Shared ABSmart_License As Boolean = False
    Friend Shared Siemens_License As Boolean = False
    Friend Shared MQTT_License As Boolean = False
    Friend Shared Kafka_License As Boolean = False
    Friend Shared AWSIoTGateway_License As Boolean = False
    Friend Shared MTConnect_License As Boolean = False
    Friend Shared BACnet_License As Boolean = False
    Friend Shared REST_License As Boolean = False
    Friend Shared PCL_License As Boolean = False
    Friend Shared Azure_License As Boolean = False
    Friend Shared MCP_License As Boolean = False
    Friend Shared Snowflake_License As Boolean = False
    Friend Shared SNMP_License As Boolean = False
    ''' <summary>
    ''' Written only by localSetLicense, from Items 42 when the array has at least 43 elements;
    ''' outside code reads it through the read-only property below.
    ''' </summary>
    Friend Shared m_oBIX_License As Boolean = False

    Friend Shared ReadOnly Property oBIX_License As Boolean
        Get
            Return m_oBIX_License
        End Get
    End Property


    ''' <summary>
    ''' Set True only on the non-demo path of localSetLicense.
    ''' </summary>
    Friend Shared FullyLicensed As Boolean = False

    Friend Shared LicenseKey As String = ""

    ''' <summary>
    ''' Starts True and is set False once localSetLicense has passed its demo-date checks.
    ''' </summary>
    Friend Shared DeveloperLicense As Boolean = True
    Friend Shared Demo2Hour As Boolean = False
    Friend Shared DeveloperLicenseLimit As Integer = 4
    Friend Shared LicenseDemoMode As Boolean = False
    Friend Shared LicenseDemoDate As DateTime
    Friend Shared AtLeastOneProductLicensed As Boolean = False
    Friend Shared LicenseScanned As Boolean = False

    Friend Shared LicenseString As String = "Service Not Licensed"

    ''' <summary>
    ''' Cleared at the start of each localSetLicense call, then collects one "Container Set NN" code
    ''' for each rejection or caught exception, so it describes only the latest call.
    ''' </summary>
    Friend Shared SetErrors As New List(Of Object)
    Friend Shared LicenseCodeErrors As New List(Of Object)
    Friend Shared GetMotherBoardSerialNumberErrors As New List(Of Object)
    Friend Shared GetBiosUUIDErrors As New List(Of Object)
    Friend Shared GetProcessorIDErrors As New List(Of Object)
    Friend Shared GetDiskDriveIDErrors As New List(Of Object)
    Friend Shared GetDriveSerialNumberErrors As New List(Of Object)

    Friend Shared VerifySerialNumberErrors As New List(Of Object)

    Friend Shared SaveErrors As New List(Of Object)
    Friend Shared LoadErrors As New List(Of Object)

    Friend Shared RunningUnderLicenseHub As Boolean = False

    ''' <summary>
    ''' Starts or restarts the periodic hub heartbeat; it resets the retry count even when it then
    ''' exits early.
    ''' </summary>
    Shared Sub StartLicenseHubHeartbeat()
        LicenseHubHeartbeatRetries = 0
        If Not RunningUnderLicenseHub Then Exit Sub
        ' The interval defaults to -1, so the heartbeat stays off until a non-negative interval in
        ' seconds has been set.
        If LicenseHubHeartbeatInterval < 0 Then Exit Sub

        ' If LicenseHubResponse is Nothing, the null-conditional gives Nothing, which VB treats as
        ' False, so no timer is started.
        If LicenseHubResponse?.Success Then
            If LicenseHubHeartbeatTimer Is Nothing Then
                ' The timer is created parked (both times Infinite) and is reused on later starts,
                ' so at most one timer object exists.
                LicenseHubHeartbeatTimer = New System.Threading.Timer(
                    AddressOf LicenseHubHeartbeat, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            End If

            ' Fires at once, then every interval: for example, an interval of 30 gives a period of
            ' 30000 ms. An interval of 0 gives a period of 0, so the callback runs once only.
            LicenseHubHeartbeatTimer.Change(0, LicenseHubHeartbeatInterval * 1000)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Parks the timer instead of disposing it, so StartLicenseHubHeartbeat can reuse the same
    ''' object; it also clears the failure count.
    ''' </summary>
    Shared Sub StopLicenseHubHeatbeat()
        If Not RunningUnderLicenseHub Then Exit Sub
        If LicenseHubHeartbeatTimer Is Nothing Then Exit Sub
        LicenseHubHeartbeatTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        LicenseHubHeartbeatRetries = 0
        Exit Sub
    End Sub

    ''' <summary>
    ''' Heartbeat period in seconds; -1 keeps the heartbeat off.
    ''' </summary>
    Friend Shared LicenseHubHeartbeatInterval As Integer = -1
    Friend Shared LicenseHubHeartbeatRetries As Integer = 0
    Friend Shared LicenseHubHeartbeatMaxRetries As Integer = 5
    Friend Shared LicenseHubClient As LicenseHubClient

    Friend Shared LicenseHubResponse As LicenseResponse
    Friend Shared LicenseHubHeartbeatTimer As System.Threading.Timer
    ''' <summary>
    ''' Timer callback on a thread-pool thread. It sends one heartbeat and keeps a count of
    ''' consecutive failures in the shared retry counter.
    ''' </summary>
    Private Shared Sub LicenseHubHeartbeat(state As Object)
        Try
            If Not RunningUnderLicenseHub Then Exit Sub
            ' Sends this instance's start GUID, the current tag count and the drivers in use; an
            ' exception here or in HandleHeartbeatResponse counts as a failed beat.
            Dim results As HeartbeatResponse =
                LicenseHubClient.SendHeartbeat(ModuleCommon.NewStartInstanceGUID, OASTags.GetTagCount(),
                                               LicenseHubUtils.GetDriversInUse())
            LicenseHubUtils.HandleHeartbeatResponse(results)
            ' Any successful beat resets the count, so only consecutive failures lead to shutdown.
            LicenseHubHeartbeatRetries = 0
        Catch ex As Exception
            LicenseHubHeartbeatRetries += 1
            ' With the maximum at 5, the sixth failure in a row (count 6) parks the timer and
            ' disables the licence; failures one to five only increment the count.
            If LicenseHubHeartbeatRetries > LicenseHubHeartbeatMaxRetries Then
                StopLicenseHubHeatbeat()
                DisableLicense()
            End If
        End Try
    End Sub

    Friend Shared _shell As ShellConfigurator

  Friend Shared m_SystemErrorMaintenanceExpired As Boolean

  ''' <summary>
  ''' Applies a licence pushed by a container host. On success it returns a one-element array
  ''' {"Success"}; on a checked rejection it returns {"Error", message}. If an exception reaches the
  ''' outer Catch, the function ends without a Return and so gives Nothing.
  ''' </summary>
  Friend Shared Function localSetLicense(Value As Object) As String()
        Try
            SetErrors.Clear()

            ' rvalue carries the error pair; mvalue is the success result that several paths
            ' return.
            Dim rvalue(1) As String
            Dim mvalue(0) As String
            mvalue(0) = "Success"

            If m_SystemErrorLoadLicense01 Then
                m_SystemErrorLoadLicense01 = False
                OASLogs.LogSystemError(0, False, "License", "Loading", "Error 01", 1,
                                       "License running under Container Host", False, False, "")
            End If

            If m_SystemErrorLoadLicense02 Then
                m_SystemErrorLoadLicense02 = False
                OASLogs.LogSystemError(0, False, "License", "Loading", "Error 02", 1,
                                       "License running under Container Host", False, False, "")
            End If

            RunningUnderLicenseHost = True

            ' A Nothing value is rejected with code 01 before any licence flag is touched.
            If Value Is Nothing Then
                SetErrors.Add("Container Set 01")
                rvalue(0) = "Error"
                rvalue(1) = "Error Saving License, License Information was Blank"
                Return rvalue
            End If

            ' With Option Strict Off this converts at run time; a value that is not an object
            ' array throws InvalidCastException, which the outer Catch records as code 11.
            Dim Items() As Object = Value

            ' At least the version, token and enable flag (indices 0 to 2) must be present. Index
            ' 3 onward is read without a length check, so an array of 3 to 34 elements passes this
            ' test but throws later, unless index 2 is False.
            If Items.GetLength(0) < 3 Then
                SetErrors.Add("Container Set 02")
                rvalue(0) = "Error"
                rvalue(1) = "Error Saving License, License Information was Blank"
                Return rvalue
            End If

            ' Index 1 must be exactly the string "LICENSE_HOST_TOKEN"; any other value is rejected
            ' with code 03.
            If Not CStr(Items(1)) = "LICENSE_HOST_TOKEN" Then
                SetErrors.Add("Container Set 03")
                rvalue(0) = "Error"
                rvalue(1) = "Error Saving License, License Information was Blank"
                Return rvalue
            End If

            Dim LicenseCodeVersion As Integer

            ' CInt on a non-numeric value throws, ending in the outer Catch.
            LicenseCodeVersion = CInt(Items(0))

            ' Versions below 2 are rejected: a version of 1 gives code 04 and the invalid-version
            ' message. Every version that passes therefore enters the next block.
            If LicenseCodeVersion < 2 Then
                SetErrors.Add("Container Set 04")
                rvalue(0) = "Error"
                rvalue(1) = "Error Saving License, License Key version is invalid."
                Return rvalue
            End If

            If LicenseCodeVersion >= 1 Then
                ' A False enable flag disables the licence and still returns "Success", without
                ' reading any further elements.
                If CBool(Items(2)) = False Then
                    SetErrors.Add("Container Set 05")
                    DisableLicense()
                    Return mvalue
                End If
                ' Fixed layout: indices 3 to 27 are option flags, 28 is the limited-demo flag, 29
                ' the serial number, 30 and 31 the tag and client limits, and 32 to 34 the month,
                ' day and year.
                Dim cAlarmNET_License As Boolean = CBool(Items(3))
                Dim cTrendNET_License As Boolean = CBool(Items(4))
                Dim cDataLog_License As Boolean = CBool(Items(5))
                Dim cReport_License As Boolean = CBool(Items(6))

                Dim cWinFormHMI_License As Boolean = CBool(Items(7))
                Dim cDataRoute_License As Boolean = CBool(Items(8))
                Dim cWebHMI_License As Boolean = CBool(Items(9))
                Dim cRecipe_License As Boolean = CBool(Items(10))

                Dim cWebAlarm_License As Boolean = CBool(Items(11))
                Dim cWebTrend_License As Boolean = CBool(Items(12))

                Dim cOPCClient_License As Boolean = CBool(Items(13))
                Dim cOPCGauge_License As Boolean = CBool(Items(14))


                Dim cNETDataConnector_License As Boolean = CBool(Items(15))
                Dim cWPFHMI_License As Boolean = CBool(Items(16))

                Dim cExcel_License As Boolean = CBool(Items(17))

                Dim cModbus_License As Boolean = CBool(Items(18))
                Dim cABLogix_License As Boolean = CBool(Items(19))
                Dim cABClassic_License As Boolean = CBool(Items(20))
                Dim cSiemens_License As Boolean = CBool(Items(21))
                Dim cMQTT_License As Boolean = CBool(Items(22))
                Dim cAWSIoT_License As Boolean = CBool(Items(23))

                Dim cREST_License As Boolean = CBool(Items(24))
                Dim cPCL_License As Boolean = CBool(Items(25))

                Dim cAzure_License As Boolean = CBool(Items(26))
                Dim cMTConnect_License As Boolean = CBool(Items(27))

                Dim cLimitedDemo As Boolean = CBool(Items(28))

                Dim strSerialNumber As String = CStr(Items(29))

                RestrictedNumberOfTags = CInt(Items(30))
                RestrictedNumberOfClients = CInt(Items(31))

                OASLicense.ExpirationMonth = CInt(Items(32))
                OASLicense.ExpirationDay = CInt(Items(33))
                OASLicense.ExpirationYear = CInt(Items(34))

                ' Later options are optional trailing elements and default to False when absent.
                ' For example, a 40-element array reads indices 35 to 39, while the flags at 40
                ' and 41 stay False.
                Dim cUIE_License As Boolean = False
                Dim cKafka_License As Boolean = False
                If Items.Length >= 37 Then
                    cUIE_License = CBool(Items(35))
                    cKafka_License = CBool(Items(36))
                End If
                Dim cABSmart_Lic As Boolean = False
                If Items.Length >= 38 Then
                    cABSmart_Lic = CBool(Items(37))
                End If

                Dim cMCP_License As Boolean = False
                If Items.Length >= 39 Then
                    cMCP_License = CBool(Items(38))
                End If

                Dim cSnowflake_License As Boolean = False
                Dim cSNMP_License As Boolean = False
                Dim cBACnet_License As Boolean = False
                If Items.Length >= 40 Then
                    cSnowflake_License = CBool(Items(39))
                End If
                If Items.Length >= 41 Then
                    cSNMP_License = CBool(Items(40))
                End If
                If Items.Length >= 42 Then
                    cBACnet_License = CBool(Items(41))
                End If

                Dim cOBIX_License As Boolean = False
                If Items.Length >= 43 Then
                    cOBIX_License = CBool(Items(42))
                End If

                ' For a limited demo the expiry date must lie strictly in the future and at most
                ' 733 days ahead; a full licence skips the date checks.
                If cLimitedDemo Then
                    Try
                        LicenseDemoDate = New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)
                        ' An expiry already past disables the licence and returns code 06.
                        If LicenseDemoDate < DateTime.UtcNow Then
                            SetErrors.Add("Container Set 06")
                            DisableLicense()
                            If OASLogs.m_LogErrors Then
                                OASLogs.LogError("License Tracking: Error Saving License, Error 153")
                            End If
                            rvalue(0) = "Error"
                            rvalue(1) = "Error Saving License, License Key was Invalid"
                            Return rvalue
                        End If

                        If LicenseDemoDate > DateTime.UtcNow Then
                            ' A date 800 days ahead is rejected with code 07; a date 30 days ahead
                            ' turns on demo mode.
                            If LicenseDemoDate.Subtract(DateTime.UtcNow).TotalDays > 733 Then
                                SetErrors.Add("Container Set 07")
                                DisableLicense()
                                If OASLogs.m_LogErrors Then
                                    OASLogs.LogError("License Tracking: Error Saving License, Error 153")
                                End If
                                rvalue(0) = "Error"
                                rvalue(1) = "Error Saving License, License Key was Invalid"
                                Return rvalue
                            Else
                                LicenseDemoMode = True
                                ' Each accepted demo gets a new session code: a fresh GUID passed
                                ' through ExtractCharsAndDigits and upper-cased.
                                SessionGUIDForLicenseCode =
                                    ModuleCommon_Utils.ExtractCharsAndDigits(Guid.NewGuid.ToString).ToUpper
                            End If
                        Else
                            ' Reached only when the demo date equals the current UTC time exactly,
                            ' since earlier dates were already rejected above.
                            SetErrors.Add("Container Set 08")
                            If OASLogs.m_LogErrors Then
                                OASLogs.LogError("License Tracking: Error Saving License, Error 053")
                            End If
                            DisableLicense()
                            rvalue(0) = "Error"
                            rvalue(1) = "Error Saving License, License Key was Invalid"
                            Return rvalue
                        End If
                    Catch ex As Exception
                        ' Invalid date parts, such as month 13 or 31 February, make the DateTime
                        ' constructor throw. This path moves LicenseDemoDate 1000 years into the
                        ' past and returns an error without calling DisableLicense.
                        SetErrors.Add("Container Set 09 Exception: " & ex.Message)
                        If OASLogs.m_LogErrors Then
                            OASLogs.LogError("License Tracking: Error Saving License, Error 054 " & ex.Message)
                        End If
                        LicenseDemoDate = DateTime.UtcNow.AddYears(-1000)
                        rvalue(0) = "Error"
                        rvalue(1) = "Error Saving License, License Key was Invalid"
                        Return rvalue
                    End Try
                Else
                    ' A non-demo key clears both demo modes and marks the product fully licensed.
                    LicenseDemoMode = False
                    FullyLicensed = True
                    Demo2Hour = False
                End If

                AlarmNET_License = cAlarmNET_License
                TrendNET_License = cTrendNET_License
                DataLog_License = cDataLog_License
                Report_License = cReport_License
                WinFormHMI_License = cWinFormHMI_License
                DataRoute_License = cDataRoute_License
                WebHMI_License = cWebHMI_License
                Recipe_License = cRecipe_License
                WebAlarm_License = cWebAlarm_License
                WebTrend_License = cWebTrend_License
                OPCClient_License = cOPCClient_License
                OPCGauge_License = cOPCGauge_License
                NETDataConnector_License = cNETDataConnector_License
                WPFHMI_License = cWPFHMI_License
                Excel_License = cExcel_License

                ' From here the option flags are copied into the shared fields, which happens only
                ' after the demo checks have passed.
                DeveloperLicense = False
                Modbus_License = cModbus_License
                ABLogix_License = cABLogix_License
                ' A Logix licence also grants the ABSmart option, whatever its own flag says.
                ABSmart_License = cABSmart_Lic Or cABLogix_License
                ABClassic_License = cABClassic_License
                Siemens_License = cSiemens_License
                MQTT_License = cMQTT_License
                AWSIoTGateway_License = cAWSIoT_License
                REST_License = cREST_License
                PCL_License = cPCL_License
                Azure_License = cAzure_License
                MTConnect_License = cMTConnect_License
                BACnet_License = cBACnet_License
                UIEngine_License = cUIE_License
                Kafka_License = cKafka_License
                MCP_License = cMCP_License
                Snowflake_License = cSnowflake_License
                SNMP_License = cSNMP_License
                m_oBIX_License = cOBIX_License

                ' Only the flags listed here count; a key that grants only, for example, Modbus,
                ' Siemens or ABLogix leaves AtLeastOneProductLicensed False.
                If AlarmNET_License OrElse TrendNET_License OrElse DataLog_License OrElse Report_License OrElse _
                  WinFormHMI_License OrElse DataRoute_License OrElse WebHMI_License OrElse Recipe_License OrElse _
                  WebAlarm_License OrElse WebTrend_License OrElse OPCClient_License OrElse OPCGauge_License OrElse _
                  NETDataConnector_License OrElse WPFHMI_License OrElse Excel_License OrElse MQTT_License OrElse _
                  AWSIoTGateway_License OrElse REST_License OrElse PCL_License OrElse Azure_License Then
                    AtLeastOneProductLicensed = True
                Else
                    AtLeastOneProductLicensed = False
                End If

                ' Must be set before VerifyValidSerialNumber runs and before the error message
                ' below uses it.
                LicenseSerialNumber = strSerialNumber

                ' Example: with a new limit of 500 and 480 tags the flag is cleared; with 500 tags
                ' it stays set. A limit of 0 always clears it.
                If RestrictedNumberOfTagsExceeded = True Then
                    If RestrictedNumberOfTags = 0 Then
                        RestrictedNumberOfTagsExceeded = False
                    Else
                        If OASTags.GetTagCount() < RestrictedNumberOfTags Then
                            RestrictedNumberOfTagsExceeded = False
                        End If
                    End If
                End If

                ' The option flags are already applied at this point; a failed serial check then
                ' calls DisableLicense and returns the maintenance-expired message, which includes
                ' the serial number and the OEM renewal text.
                If Not VerifyValidSerialNumber() Then
                    SetErrors.Add("Container Set 10")
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("License Tracking: Error Saving License, Error 056")
                    End If
                    DisableLicense()
                    rvalue(0) = "Error"
                    rvalue(1) = "Error saving license, Software Maintenance for Serial Number " & LicenseSerialNumber &
                                " has expired.  " & OEMSettings.OEM_Contact_Company_for_Maintenance_Renewal
                    Return rvalue
                Else
                    ' GenOptionsString is called only after the serial number has passed its
                    ' check.
                    GenOptionsString()
                End If

                Return mvalue
            End If


        Catch ex As Exception
            ' Converting the array's elements, or indexing past its end, lands here. The error
            ' code is recorded, but the function then returns Nothing rather than an error pair.
            SetErrors.Add("Container Set 11 Exception: " & ex.Message)
        End Try

    End Function

End Class
