' Answers a request for a named server object by returning one setting, path, license detail or
' status value, chosen by the name given. Names that start with the client-tag prefix are handed
' on with the prefix cut off. The KillLicense and GetSystemStatus cases first run a user check,
' and KillLicense also changes license state. Results have no common type: a Boolean, number,
' String, Object array or Nothing. Unknown names, the empty LicenseKey case and exceptions that
' escape a case all end as Nothing, so a caller cannot tell a missing name from a failure.
Partial Friend Class OASNetwork

    ''' <summary>
    ''' ConvertPropertiesVersion is read only by the GetSystemStatus case, and every other case
    ''' ignores it.
    ''' </summary>
    Private Shared Function GetOPCSystemsObject(ByVal ObjectName As String, ByVal ConvertPropertiesVersion As Integer) As Object

        Try

            ' A Nothing ObjectName throws here, and the outer Catch turns that into Nothing. The
            ' prefix test runs before the Select, so a name that begins with
            ' "SyncGetClientTagData" never reaches the named cases.
            If ObjectName.StartsWith("SyncGetClientTagData") Then

                ' Remove(0, 20) cuts exactly the 20-character prefix "SyncGetClientTagData". For
                ' example, "SyncGetClientTagDataXYZ" passes "XYZ", and the bare prefix passes "".
                Return FENREVELClientTags.localSyncGetClientTagDataBinary(ObjectName.Remove(0, 20), False)

            End If

            ' Only the first Case whose string equals ObjectName runs, and each returns at once.
            Select Case ObjectName

                Case "CSVDriverInterfaceHeaderString"

                    ' Most cases below return a shared setting's value as it stands at the moment
                    ' of the call, boxed as Object.
                    Return OASDrivers.CSVDriverInterfaceHeaderString

                Case "LastUsedUDPBroadcastConfigurationFilePath"

                    Return OASUDPBroadcast.m_LastUsedUDPBroadcastConfigurationFilePath

                Case "LastUsedUDPReceiveConfigurationFilePath"

                    Return OASUDPReceive.m_LastUsedUDPReceiveConfigurationFilePath

                Case "LastUsedRemoteSCADAHostServersConfigurationFilePath"

                    Return OASLDC.m_LastUsedRemoteSCADAHostServersConfigurationFilePath

                Case "LastUsedAEOPCServersConfigurationFilePath"

                    Return OASAEOPC.m_LastUsedAEOPCServersConfigurationFilePath

                Case "OPCRefreshEnable"

                    Return FENREVEL_CommonModule.ModuleCommon.OPCRefreshEnable

                Case "GetDriverInterface_ParameterType_Strings"

                    Return OASDrivers.GetDriverInterface_ParameterType_Strings

                Case "MaximumDataLoggingRecords"

                    Return FENREVEL_CommonModule.ModuleCommon.MaximumDataLoggingRecords

                Case "MaximumAlarmLoggingRecords"

                    Return FENREVEL_CommonModule.ModuleCommon.MaximumAlarmLoggingRecords

                Case "RetainAllRealtimeAlarms"

                    Return FENREVEL_CommonModule.ModuleCommon.RetainAllRealtimeAlarms

                Case "KeepAlarmsWhenDisabled"

                    Return FENREVEL_CommonModule.ModuleCommon.KeepAlarmsWhenDisabled

                Case "RemoveOldAlarmsHours"

                    Return FENREVEL_CommonModule.ModuleCommon.RemoveOldAlarmsHours

                Case "DelayForAlarmLoggingAndNotification"

                    Return FENREVEL_CommonModule.ModuleCommon.DelayForAlarmLoggingAndNotification

                Case "DelayToProcessAlarmsOnStartup"

                    Return FENREVEL_CommonModule.ModuleCommon.DelayToProcessAlarmsOnStartup

                ' No serial number is read, and this fixed text is returned instead.
                Case "HDSerialNumber"

                    Return "Cannot Access Serial Number"

                Case "LicenseCode"

                    Return FENREVEL_CommonModule.OASLicense.RawLicenseCode

                ' This Case has no body, so execution leaves the Select and reaches the final
                ' Return Nothing.
                Case "LicenseKey" ' To prevent it from returning a string including the license key.

                Case "LicenseInfo"

                    ' i tracks the element being filled, so the Catch below can report where
                    ' building stopped.
                    Dim i As Integer = 0

                    Try

                        ' An upper bound of 54 makes a 55-element array. Elements 0 to 33 are
                        ' filled in sequence through i, and 34 to 54 are filled by fixed index.
                        Dim LicenseInfoValues(54) As Object

                        LicenseInfoValues(i) = 13 : i += 1
                        ' An element's position is its meaning in the returned array, so a new
                        ' value goes at the end, not between existing ones.
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.LicenseString : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.LicenseDemoMode : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.FullyLicensed : i += 1

                        Dim daysLeft As Integer = 0
                        Try
                            ' The demo date is compared with UTC time. A date already past gives 0
                            ' days, and any exception while reading it also gives 0.
                            If FENREVEL_CommonModule.OASLicense.LicenseDemoDate < DateTime.UtcNow() Then
                                daysLeft = 0
                            Else
                                Dim t As TimeSpan = FENREVEL_CommonModule.OASLicense.LicenseDemoDate - DateTime.UtcNow()
                                ' TimeSpan.Days keeps whole days only, so 36 hours left reports 1
                                ' and 23 hours left reports 0.
                                daysLeft = t.Days
                            End If
                        Catch

                            daysLeft = 0

                        End Try

                        LicenseInfoValues(i) = daysLeft : i += 1 '4
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.AlarmNET_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.TrendNET_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.DataLog_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.Report_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.WinFormHMI_License : i += 1 '9
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.DataRoute_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.WebHMI_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.Recipe_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.NETDataConnector_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.WebAlarm_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.WebTrend_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.OPCClient_License : i += 1 '16
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.OPCGauge_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.WPFHMI_License : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.RestrictedNumberOfTags : i += 1 '19
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.RestrictedNumberOfClients : i += 1 '20
                        '21 - 27 are legacy license elements that are retained to prevent conversion errors
                        LicenseInfoValues(i) = 0 : i += 1
                        LicenseInfoValues(i) = 0 : i += 1
                        LicenseInfoValues(i) = 0 : i += 1
                        LicenseInfoValues(i) = 0 : i += 1
                        LicenseInfoValues(i) = 0 : i += 1
                        LicenseInfoValues(i) = 0 : i += 1
                        LicenseInfoValues(i) = 0 : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.ExpirationMonth : i += 1
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.ExpirationDay : i += 1 '29
                        LicenseInfoValues(i) = FENREVEL_CommonModule.OASLicense.ExpirationYear : i += 1 '30
                        ' New Date throws ArgumentOutOfRangeException when the stored year, month
                        ' and day do not form a real date, such as month 0, and the Catch then
                        ' reports element 31. The comparison uses local time through Now().
                        ' Because the built date is that day's midnight, it already counts as past
                        ' from the start of the expiration day.
                        LicenseInfoValues(i) = New Date(FENREVEL_CommonModule.OASLicense.ExpirationYear, FENREVEL_CommonModule.OASLicense.ExpirationMonth, FENREVEL_CommonModule.OASLicense.ExpirationDay) < Now()
                        i += 1 '31
                        LicenseInfoValues(i) = FENREVEL_CommonModule.ModuleCommon.LicenseSerialNumber : i += 1 '32
                        ' Element 33 is written as an empty string, and i ends at 34.
                        LicenseInfoValues(i) = "" : i += 1 '33

                        'New numbering (2.8.0.0 +)
                        LicenseInfoValues(34) = FENREVEL_CommonModule.OASLicense.Excel_License
                        ' From element 34 on, i no longer advances, so a failure anywhere from 34
                        ' to 54 is reported as element 34.
                        LicenseInfoValues(35) = FENREVEL_CommonModule.OASLicense.DeveloperLicense
                        LicenseInfoValues(36) = FENREVEL_CommonModule.OASLicense.DeveloperLicenseLimit
                        LicenseInfoValues(37) = FENREVEL_CommonModule.OASLicense.Modbus_License
                        LicenseInfoValues(38) = FENREVEL_CommonModule.OASLicense.ABLogix_License
                        LicenseInfoValues(39) = FENREVEL_CommonModule.OASLicense.ABClassic_License
                        LicenseInfoValues(40) = FENREVEL_CommonModule.OASLicense.Siemens_License
                        LicenseInfoValues(41) = FENREVEL_CommonModule.OASLicense.MQTT_License
                        LicenseInfoValues(42) = FENREVEL_CommonModule.OASLicense.AWSIoTGateway_License
                        LicenseInfoValues(43) = FENREVEL_CommonModule.OASLicense.REST_License
                        LicenseInfoValues(44) = FENREVEL_CommonModule.OASLicense.PCL_License
                        LicenseInfoValues(45) = FENREVEL_CommonModule.OASLicense.Azure_License
                        LicenseInfoValues(46) = FENREVEL_CommonModule.OASLicense.MTConnect_License
                        LicenseInfoValues(47) = FENREVEL_CommonModule.OASLicense.UIEngine_License
                        LicenseInfoValues(48) = FENREVEL_CommonModule.OASLicense.Kafka_License
                        LicenseInfoValues(49) = FENREVEL_CommonModule.OASLicense.ABSmart_License
                        LicenseInfoValues(50) = FENREVEL_CommonModule.OASLicense.MCP_License
                        LicenseInfoValues(51) = FENREVEL_CommonModule.OASLicense.Snowflake_License
                        LicenseInfoValues(52) = FENREVEL_CommonModule.OASLicense.SNMP_License
                        LicenseInfoValues(53) = FENREVEL_CommonModule.OASLicense.oBIX_License
                        ' Index 54 is the array's last slot. Another element needs a larger bound
                        ' in the declaration above, or its assignment throws and the Catch returns
                        ' the error pair.
                        LicenseInfoValues(54) = FENREVEL_CommonModule.OASLicense.BACnet_License

                        Return LicenseInfoValues

                    Catch ex As Exception

                        ' On failure the result is a String array whose element 0 is "Error". On
                        ' success, element 0 is the number 13 in an Object array.
                        Return {"Error", "Error in obtaining License Information in element " & i.ToString & " " & ex.Message}

                    End Try

                Case "ClearHiAndLoAlarms"

                    Return FENREVEL_CommonModule.ModuleCommon.ClearHiAndLoAlarms

                Case "WriteWhenBad"

                    Return FENREVEL_CommonModule.ModuleCommon.WriteWhenBad

                Case "IncludeQualityWithWrites"

                    Return FENREVEL_CommonModule.ModuleCommon.IncludeQualityWithWrites

                Case "IgnoreOPCQualityFlags"

                    Return FENREVEL_CommonModule.ModuleCommon.IgnoreOPCQualityFlags

                Case "OEMCode"

                    Return FENREVEL_CommonModule.ModuleCommon.OEMCode

                Case "LimitDiskBuffering"

                    Return FENREVEL_CommonModule.ModuleCommon.LimitDiskBuffering

                Case "LimitDiskBufferingTime"

                    Return FENREVEL_CommonModule.ModuleCommon.LimitDiskBufferingTime

                Case "LongestAllowedTrendTimeFrame"

                    Return FENREVEL_CommonModule.ModuleCommon.LongestAllowedTrendTimeFrame

                Case "TrendStepped"

                    Return FENREVEL_CommonModule.ModuleCommon.TrendStepped

                Case "TrendNumberOfSteps"

                    Return FENREVEL_CommonModule.ModuleCommon.TrendNumberOfSteps

                Case "BufferingDataSourceName"

                    Return FENREVEL_CommonModule.ModuleCommon.BufferingDataSourceName

                Case "BufferingDatabaseName"

                    Return FENREVEL_CommonModule.ModuleCommon.BufferingDatabaseName

                Case "DeleteBufferingIndexFiles"

                    Return FENREVEL_CommonModule.ModuleCommon.DeleteBufferingIndexFiles

                Case "ClientPacketRate"

                    Return FENREVEL_CommonModule.ModuleCommon.ClientPacketRate

                Case "WebsocketUpdateRate"

                    Return FENREVEL_CommonModule.ModuleCommon.WebsocketUpdateRate

                Case "EnableHistoryDateFormat"

                    Return FENREVEL_CommonModule.ModuleCommon.EnableHistoryDateFormat

                Case "HistoryDateFormat"

                    Return FENREVEL_CommonModule.ModuleCommon.HistoryDateFormat

                Case "MaxDBConnections"

                    Return FENREVEL_CommonModule.ModuleCommon.MaxDBConnections

                Case "OverrideDataLogServerNames"

                    Return FENREVEL_CommonModule.ModuleCommon.OverrideDataLogServerNames

                Case "DataLogServerName"

                    Return FENREVEL_CommonModule.ModuleCommon.DataLogServerName

                ' Returns the same value as the "ClientPacketRate" case above.
                Case "cg3Htn2h53Ns84ClientPacketRate"

                    Return FENREVEL_CommonModule.ModuleCommon.ClientPacketRate

                Case "IncludeOPCErrorsInAlarms"

                    Return FENREVEL_CommonModule.ModuleCommon.IncludeOPCErrorsInAlarms

                Case "ClassicRSLinxFix"

                    Return FENREVEL_CommonModule.ModuleCommon.ClassicRSLinxFix

                Case "IncludeOPCErrorsInErrorLog"

                    Return FENREVEL_CommonModule.ModuleCommon.IncludeOPCErrorsInErrorLog

                Case "IncludeTagErrorsInAlarms"

                    Return FENREVEL_CommonModule.ModuleCommon.IncludeTagErrorsInAlarms

                Case "IncludeTagErrorsInErrorLog"

                    Return FENREVEL_CommonModule.ModuleCommon.IncludeTagErrorsInErrorLog

                Case "DeleteLogErrors"

                    Return FENREVEL_CommonModule.OASLogs.DeleteLogErrors

                Case "DeleteLogErrorsDays"

                    Return FENREVEL_CommonModule.OASLogs.DeleteLogErrorsDays

                Case "DeleteLogOPCErrors"

                    Return FENREVEL_CommonModule.OASLogs.DeleteLogOPCErrors

                Case "DeleteLogOPCErrorsDays"

                    Return FENREVEL_CommonModule.OASLogs.DeleteLogOPCErrorsDays

                Case "EnableTimeOnAndCountFile"

                    Return FENREVEL_CommonModule.OASTimeOnAndCounts.EnableTimeOnAndCountFile

                Case "TimeOnAndCountFilePath"

                    Return FENREVEL_CommonModule.OASTimeOnAndCounts.TimeOnAndCountFilePath

                Case "EnableRetainTotals"

                    Return FENREVEL_CommonModule.OASTotals.EnableRetainTotals

                Case "TotalsFilePath"

                    Return FENREVEL_CommonModule.OASTotals.TotalsFilePath

                Case "EnableRetainTrendsFile"

                    Return FENREVEL_CommonModule.OASTrends.EnableRetainTrendsFile

                Case "RetainTrendsFilePath"

                    Return FENREVEL_CommonModule.OASTrends.RetainTrendsFilePath

                Case "EnableRetainAlarmsFile"

                    Return FENREVEL_CommonModule.OASAlarms.EnableRetainAlarmsFile

                Case "RetainAlarmsFilePath"

                    Return FENREVEL_CommonModule.OASAlarms.RetainAlarmsFilePath

                Case "StoreDataLogBufferToDisk"

                    Return FENREVEL_CommonModule.FENREVELStoreAndForward.StoreDataLogBufferToDisk

                Case "StoreDataLogBufferPath"

                    Return FENREVEL_CommonModule.FENREVELStoreAndForward.StoreDataLogBufferPath

                Case "KillLicense"

                    Dim foundMatch As String = ""
                    ' The check runs with an empty user name and password. On refusal, the text
                    ' left in foundMatch is appended after a blank line.
                    If Not FENREVEL_CommonModule.OASUsers.ValidUserID("", "", "KillLicense", foundMatch, True) Then
                        Return ("Invalid Security Access to Kill License" & vbCrLf & vbCrLf & foundMatch)
                    End If

                    ' Access is checked before license state, so a permitted caller on an
                    ' unlicensed system gets "Not Licensed", and nothing is changed or logged.
                    If Not FENREVEL_CommonModule.OASLicense.FullyLicensed Then
                        Return ("Not Licensed")
                    End If

                    ' Record event
                    If FENREVEL_CommonModule.OASLogs.m_LogErrors Then FENREVEL_CommonModule.OASLogs.LogError("License Tracking: Killing License")

                    ' Get Existing Code
                    Dim killCode As String = FENREVEL_CommonModule.OASLicense.RawLicenseCode

                    'Scramble with date
                    killCode = killCode.Remove(0, 0)
                    ' Eight digits of the local date are put in front of the existing code: four
                    ' for the year, then two each for month and day with leading zeros.
                    killCode = Date.Now.Year.ToString("0000") & Date.Now.Month.ToString("00") & Date.Now.Day.ToString("00") & killCode
                    ' The scrambled text is the kill code that is logged and returned. It is built
                    ' from the code read before DisableLicense runs.
                    killCode = ModuleCommon_Utils.ScrambleCode(killCode)

                    ' Kill License
                    FENREVEL_CommonModule.OASLicense.DisableLicense()

                    ' The demo date is moved 1000 years back, so afterwards the LicenseInfo
                    ' days-left value comes out as 0, because that date is earlier than the
                    ' current UTC time.
                    FENREVEL_CommonModule.OASLicense.LicenseKey = ""
                    FENREVEL_CommonModule.OASLicense.LicenseDemoDate = DateTime.UtcNow().AddYears(-1000)
                    ' Saving follows both field changes, and the kill code is logged only after
                    ' the save returns without throwing.
                    FENREVEL_CommonModule.OASLicense.SaveLicenseFile(False, True)

                    ' Record event
                    If FENREVEL_CommonModule.OASLogs.m_LogErrors Then FENREVEL_CommonModule.OASLogs.LogError("License Tracking: Kill Code: " & killCode)

                    ' The kill code, the refusal text and "Not Licensed" are all plain Strings, so
                    ' a caller must read the text to tell success from refusal.
                    Return killCode


                Case "GetSystemStatus"

                    Dim foundMatch As String = ""
                    ' This is the same check as for KillLicense, but with False as the last
                    ' argument. A refusal returns a String message instead of the status object.
                    If Not FENREVEL_CommonModule.OASUsers.ValidUserID("", "", "GetSystemStatus", foundMatch, False) Then
                        Return ("Invalid Security Access to Obtain System Status" & vbCrLf & vbCrLf & foundMatch)
                    End If

                    ' The status is built with the fixed first argument 1 and the caller's
                    ' ConvertPropertiesVersion.
                    Return ModuleCommon_Status.GetSystemStatus(1, ConvertPropertiesVersion, False)


                Case Else

                    ' A name matching no Case returns Nothing without being logged.
                    Return Nothing

            End Select

        Catch ex As Exception

            ' Only the message is logged, and only when m_LogErrors is set. Execution then falls
            ' through to the final Return Nothing.
            If FENREVEL_CommonModule.OASLogs.m_LogErrors Then FENREVEL_CommonModule.OASLogs.LogError("ModuleCommon: GetOPCSystemsObject: Main Exception: " & ex.Message)

        End Try

        ' This line is reached after the Catch runs and after the empty LicenseKey case.
        Return Nothing

    End Function

End Class
