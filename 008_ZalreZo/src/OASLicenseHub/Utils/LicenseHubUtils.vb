Imports System.Collections.Generic
Imports System.Linq
Imports AutomatedSolutions.Licensing.OAS_License_Lib
Imports ZalreZo.OASLicenseHub.Client

Namespace OASLicenseHub.Utils
Friend Class LicenseHubUtils

    Friend Shared Sub ReleaseLicense()

        If OASLicense.RunningUnderLicenseHub Then
            Try
                OASLicense.StopLicenseHubHeatbeat()
                OASLicense.LicenseHubClient.ReleaseAll(NewStartInstanceGUID)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Scans all loaded driver interfaces and returns distinct display names
    ''' (e.g., "ABLogix", "SNMP", "Modbus") matching the license audit trail.
    ''' </summary>
    Friend Shared Function GetDriversInUse() As String()
        Dim drivers As New List(Of String)
        Try
            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                For Each driverInterface In DriverInterfaceManager.Instance.m_DriverInterfaces.Values
                    Select Case DirectCast(driverInterface, ClassDriverInterface).DriverTypeAsString
                        Case "ABLogix" : drivers.Add("ABLogix")
                        Case "ABClassic" : drivers.Add("ABClassic")
                        Case "ABSmart" : drivers.Add("ABSmart")
                        Case "Siemens" : drivers.Add("Siemens")
                        Case "MTConnect" : drivers.Add("MTConnect")
                        Case "SNMP" : drivers.Add("SNMP")
                        Case "BACnet" : drivers.Add("BACnet")
                        Case "Modbus" : drivers.Add("Modbus")
                    End Select
                Next
            End SyncLock
        Catch ex As Exception
        End Try
        Return drivers.Distinct(StringComparer.OrdinalIgnoreCase).ToArray
    End Function

    Private Shared Function HandleResponse(resp As LicenseResponse) As LicenseResponse
        OASLicense.LicenseHubResponse = resp

        ' CRITICAL: Clear DeveloperLicense flag when LicenseHub controls licensing
        ' DeveloperLicense should only be true for non-LicenseHub "natural" licenses
        OASLicense.DeveloperLicense = False

        ' Extract expiration from AllocationExpiry
        If resp.AllocationExpiry.HasValue Then
            OASLicense.ExpirationMonth = resp.AllocationExpiry.Value.Month
            OASLicense.ExpirationYear = resp.AllocationExpiry.Value.Year
            OASLicense.ExpirationDay = resp.AllocationExpiry.Value.Day
        Else
            OASLicense.ExpirationMonth = 1
            OASLicense.ExpirationYear = 1970
            OASLicense.ExpirationDay = 1
        End If

        ' Not licensed and demo until the server confirms the allocation
        Dim isFullyLicensed As Boolean = False
        Dim isDemo As Boolean = True

        Select Case resp.Code
            Case "Success"
                OASLicense.LicenseDemoMode = False
                isFullyLicensed = True
                isDemo = False
                ' Set RestrictedNumberOfTags to the current tag count
                OASLicense.RestrictedNumberOfTags = OASTags.GetTagCount()

                ' Start heartbeat if interval is specified
                If OASLicense.LicenseHubHeartbeatInterval < 0 AndAlso resp.HeartbeatIntervalSeconds > 0 Then
                    OASLicense.LicenseHubHeartbeatInterval = resp.HeartbeatIntervalSeconds
                    OASLicense.StartLicenseHubHeartbeat()
                End If

            Case "ZeroTagsNotAllowed"
            Case "LicenseExpired"
            Case "NodeAlreadyRegistered"
            Case "ServerLimitReached"
            Case "OutOfTags"
                ' Server has no tags available - allow unlimited tags
                OASLicense.RestrictedNumberOfTags = -1
            Case "DriverNotAvailable"
            Case Else
        End Select

        OASLicense.FullyLicensed = isFullyLicensed
        If Not isDemo Then
            OASLicense.AlarmNET_License = resp.EnabledFeatures.Contains("Alarm .NET")
            OASLicense.TrendNET_License = resp.EnabledFeatures.Contains("Trend .NET")
            OASLicense.DataLog_License = resp.EnabledFeatures.Contains("Data Logging")
            OASLicense.Report_License = resp.EnabledFeatures.Contains("Report")
            OASLicense.WinFormHMI_License = resp.EnabledFeatures.Contains("WinForm HMI")
            OASLicense.WebHMI_License = resp.EnabledFeatures.Contains("Web HMI")
            OASLicense.UIEngine_License = resp.EnabledFeatures.Contains("UI Engine")
            OASLicense.DataRoute_License = resp.EnabledFeatures.Contains("Data Route")
            OASLicense.Recipe_License = resp.EnabledFeatures.Contains("Recipe")
            OASLicense.WebAlarm_License = resp.EnabledFeatures.Contains("Web Alarm")
            OASLicense.WebTrend_License = resp.EnabledFeatures.Contains("Web Trend")
            OASLicense.OPCClient_License = resp.EnabledFeatures.Contains("OPC Client")
            OASLicense.OPCGauge_License = resp.EnabledFeatures.Contains("OPC Gauge")
            OASLicense.NETDataConnector_License = resp.EnabledFeatures.Contains(".NET Connector")
            OASLicense.WPFHMI_License = resp.EnabledFeatures.Contains("WPF HMI")

            ' Export/IoT Connectors
            OASLicense.Excel_License = resp.EnabledFeatures.Contains("Excel")
            OASLicense.MQTT_License = resp.EnabledFeatures.Contains("MQTT")
            OASLicense.Kafka_License = resp.EnabledFeatures.Contains("Kafka")
            OASLicense.AWSIoTGateway_License = resp.EnabledFeatures.Contains("AWS IoT")
            OASLicense.Azure_License = resp.EnabledFeatures.Contains("Azure IoT")
            OASLicense.MCP_License = resp.EnabledFeatures.Contains("MCP Service")
            OASLicense.Snowflake_License = resp.EnabledFeatures.Contains("Snowflake")
            OASLicense.m_oBIX_License = resp.EnabledFeatures.Contains("oBIX")
            OASLicense.REST_License = resp.EnabledFeatures.Contains("REST API")

            ' Drivers
            OASLicense.Modbus_License = resp.AllocatedDrivers.Contains("Modbus")
            OASLicense.ABLogix_License = resp.AllocatedDrivers.Contains("ABLogix")
            OASLicense.ABClassic_License = resp.AllocatedDrivers.Contains("ABClassic")
            OASLicense.ABSmart_License = resp.AllocatedDrivers.Contains("ABSmart")
            OASLicense.Siemens_License = resp.AllocatedDrivers.Contains("Siemens")
            OASLicense.MTConnect_License = resp.AllocatedDrivers.Contains("MTConnect")
            OASLicense.SNMP_License = resp.AllocatedDrivers.Contains("SNMP")
            OASLicense.BACnet_License = resp.AllocatedDrivers.Contains("BACnet")
        End If

        ' Update summary and options string
        OASLicense.SummarizeLicense()
        OASLicense.GenOptionsString()

        Return resp
    End Function

    ''' <summary>
    ''' Requests an initial license from the LicenseHub
    ''' </summary>
    Public Shared Function RequestInitialLicense() As LicenseResponse
        Dim resp = OASLicense.LicenseHubClient.RequestLicense(
            NewStartInstanceGUID,
            OASTags.GetTagCount(),
            GetDriversInUse()
        )
        Return HandleResponse(resp)
    End Function

    ''' <summary>
    ''' Attempts to update the Licenses with the current tag and driver usage.
    ''' </summary>
    Public Shared Function UpdateLicense() As LicenseResponse
        ' Get current tag and driver usage
        Dim tagUsage = OASTags.GetTagCount()
        Dim driverUsage = GetDriversInUse()

        ' Make single Licenses update request
        Dim resp As LicenseResponse = OASLicense.LicenseHubClient.UpdateLicense(NewStartInstanceGUID, OASTags.GetTagCount(), driverUsage)
        ' Handle response
        HandleResponse(resp)

        Return resp

    End Function

    ''' <summary>
    ''' Processes the heartbeat response and logs errors to console
    ''' </summary>
    Friend Shared Function HandleHeartbeatResponse(hbResp As HeartbeatResponse) As HeartbeatResponse
        ' Handle Licenses heartbeat failure - log detailed error for debugging
        If Not hbResp.Success Then
            Console.WriteLine("License Hub Heartbeat Failed: " & hbResp.Message)
            Select Case hbResp.Code
                Case "NODE_NOT_REGISTERED"
                    ' This is normal when License Hub starts and nodes reconnect
                    ' Request a new Licenses instead
                    RequestInitialLicense()
                Case "LICENSE_EXPIRED", "INTERNAL_ERROR", "OUT_OF_TAGS", "DRIVER_NOT_AVAILABLE", "INVALID_REQUEST"
                Case Else
                    ' disable license and stop heartbeat, something has changed upstream.
                    OASLicense.DisableLicense()
            End Select
        Else
            Console.WriteLine("License Hub Heartbeat Success: " & hbResp.Message)
        End If
        Return hbResp
    End Function

End Class
End Namespace
