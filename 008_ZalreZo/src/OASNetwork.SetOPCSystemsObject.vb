' Applies one named server option, given as a name and a value. The name selects a branch that
' converts the value, checks permission for most options, raises it to a minimum where needed and
' stores it in shared fields of this class or of other modules. Many branches then raise pending
' flags, such as the data-logging or disk-buffering send flags, which this method sets but never
' clears, or queue an alarm type for clearing. Path options add a default file name when given a
' bare directory and then run the matching directory check. An unknown name, a refused permission
' or a thrown exception ends with False, and only a branch that completes returns True.
Imports System.Management
Imports System.Net.Sockets
Imports System.Text.Json
Imports Newtonsoft.Json
Imports BrilaRel

Partial Class OASNetwork

    ''' <summary>
    ''' Returns True when ObjectName matched a settable option and its branch finished. The caller
    ''' gets False for unknown names, for LicenseInfo, when the permission check fails, or when any
    ''' step throws. Value arrives as Object, so each branch does its own conversion.
    ''' </summary>
    Private Shared Function SetOPCSystemsObject(ByVal ObjectName As String, ByVal Value As Object, ByVal UseProtbuf As Boolean, ByVal ValueAsBytes As Byte()) As Boolean

        ' Every branch runs inside this handler. A bad Value, such as the string "abc" for an
        ' Int32 option, makes Convert throw, the error is logged and False is returned. Anything
        ' stored before the throw stays in place, such as a path assigned before its directory
        ' check.
        Try

            ' The option name is matched against the literal Case strings, and any name not listed
            ' falls to Case Else.
            Select Case ObjectName
                Case "LastUsedUDPBroadcastConfigurationFilePath"
                    ' These four file-path fields are assigned Value directly, with no permission
                    ' check and no conversion call in this method.
                    OASUDPBroadcast.m_LastUsedUDPBroadcastConfigurationFilePath = Value
                Case "LastUsedUDPReceiveConfigurationFilePath"
                    OASUDPReceive.m_LastUsedUDPReceiveConfigurationFilePath = Value
                Case "LastUsedRemoteSCADAHostServersConfigurationFilePath"
                    OASLDC.m_LastUsedRemoteSCADAHostServersConfigurationFilePath = Value
                Case "LastUsedAEOPCServersConfigurationFilePath"
                    OASAEOPC.m_LastUsedAEOPCServersConfigurationFilePath = Value
                ' Accepted but ignored: the branch does nothing, so the method still returns True.
                Case "OPCRefreshEnable"
                    'Not used
                Case "MaximumDataLoggingRecords"

                    Dim UserName As String = ""

                    ' The permission check comes before any assignment. A refused user leaves
                    ' MaximumDataLoggingRecords and its send flag untouched, and the caller
                    ' receives False.
                    If Not OASUsers.ValidUserID("", "", "SetOptionsMaximumDataLoggingRecords", UserName, False) Then
                        Return False
                    End If

                    ' Convert.ToInt32 turns Nothing into 0 and rounds fractional numbers, so a
                    ' null Value ends up raised to the 100-record floor below.
                    MaximumDataLoggingRecords = System.Convert.ToInt32(Value)
                    ' Lower bound of 100: a request of 50 is stored as 100, while 5000 stays 5000.
                    If MaximumDataLoggingRecords < 100 Then MaximumDataLoggingRecords = 100
                    ' Raised after the final, floored value is stored; this method never resets
                    ' it.
                    SendMaximumDataLoggingRecords = True

                Case "MaximumAlarmLoggingRecords"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsMaximumAlarmLoggingRecords", UserName, False) Then
                        Return False
                    End If

                    MaximumAlarmLoggingRecords = System.Convert.ToInt32(Value)
                    ' Same floor as data logging: 20 becomes 100, and the alarm send flag is
                    ' raised afterwards.
                    If MaximumAlarmLoggingRecords < 100 Then MaximumAlarmLoggingRecords = 100
                    SendMaximumAlarmLoggingRecords = True

                Case "RetainAllRealtimeAlarms"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsRetainAllRealtimeAlarms", UserName, False) Then
                        Return False
                    End If

                    ' Convert.ToBoolean accepts Boolean values, numbers (zero is False) and the
                    ' strings True and False. Any other string throws and takes the exception
                    ' path.
                    RetainAllRealtimeAlarms = System.Convert.ToBoolean(Value)

                Case "KeepAlarmsWhenDisabled"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsRetainAllRealtimeAlarms", UserName, False) Then
                        Return False
                    End If

                    KeepAlarmsWhenDisabled = System.Convert.ToBoolean(Value)

                Case "RemoveOldAlarmsHours"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsRemoveOldAlarmsHours", UserName, False) Then
                        Return False
                    End If

                    RemoveOldAlarmsHours = System.Convert.ToInt32(Value)
                    ' Negative hours are raised to 0, so -5 is stored as 0. There is no upper
                    ' bound.
                    If RemoveOldAlarmsHours < 0 Then RemoveOldAlarmsHours = 0

                Case "DelayForAlarmLoggingAndNotification"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsDelayForAlarmLoggingAndNotification", UserName, False) Then
                        Return False
                    End If

                    DelayForAlarmLoggingAndNotification = System.Convert.ToInt32(Value)
                    ' Negative delays become 0, and 0 or larger passes through unchanged.
                    If DelayForAlarmLoggingAndNotification < 0 Then DelayForAlarmLoggingAndNotification = 0

                Case "DelayToProcessAlarmsOnStartup"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsDelayForAlarmLoggingAndNotification", UserName, False) Then
                        Return False
                    End If

                    DelayToProcessAlarmsOnStartup = System.Convert.ToInt32(Value)
                    ' Floored the same way: -1 is stored as 0.
                    If DelayToProcessAlarmsOnStartup < 0 Then DelayToProcessAlarmsOnStartup = 0

                Case "LicenseInfo"
                    ' LicenseInfo cannot be set through this method: it always returns False
                    ' before touching any state.
                    Return False

                Case "HistoryChartDataWithCustomFields"
                    ' Value is passed on unchanged. Nothing from this call affects the result
                    ' unless it throws.
                    OASTrends.HistoryChartDataWithCustomFields("", "", Value, False)
                Case "HistoryAlarmDataWithCustomFields"
                    ' The three alarm-history options share one call and differ only in the
                    ' integer argument: 0 here, then 1 and 2 in the next two cases.
                    OASAlarms.HistoryAlarmDataWithCustomFields("", "", Value, 0, False, False, False, False)
                Case "HistoryAlarmDataWithCustomFieldsAndUser"
                    OASAlarms.HistoryAlarmDataWithCustomFields("", "", Value, 1, False, False, False, False)
                Case "HistoryAlarmDataWithCustomFieldsAndUserAndFilter"
                    OASAlarms.HistoryAlarmDataWithCustomFields("", "", Value, 2, False, False, False, False)

                Case "ClearHiAndLoAlarms"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsClearHiAndLoAlarms", UserName, False) Then
                        Return False
                    End If

                    ClearHiAndLoAlarms = System.Convert.ToBoolean(Value)

                Case "WriteWhenBad"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsWriteWhenBad", UserName, False) Then
                        Return False
                    End If
                    WriteWhenBad = System.Convert.ToBoolean(Value)
                Case "IncludeQualityWithWrites"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsWriteWhenBad", UserName, False) Then
                        Return False
                    End If
                    IncludeQualityWithWrites = System.Convert.ToBoolean(Value)
                Case "IgnoreOPCQualityFlags"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsWriteWhenBad", UserName, False) Then
                        Return False
                    End If
                    IgnoreOPCQualityFlags = System.Convert.ToBoolean(Value)
                Case "OEMCode"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsOEMCode", UserName, False) Then
                        Return False
                    End If
                    ' The OEM code is handed to UpdateOEMCode rather than stored here, and it is
                    ' converted to its text form first.
                    UpdateOEMCode(System.Convert.ToString(Value))

                Case "LimitDiskBuffering"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsLimitDiskBuffering", UserName, False) Then
                        Return False
                    End If
                    LimitDiskBuffering = System.Convert.ToBoolean(Value)
                    ' Both the Set marker and the send flag are raised. LimitDiskBufferingTime,
                    ' BufferingDataSourceName, BufferingDatabaseName and DeleteBufferingIndexFiles
                    ' raise the same send flag, so any of them marks the disk-buffering settings
                    ' as pending.
                    LimitDiskBufferingSet = True
                    SendLimitDiskBufferingAndTime = True

                Case "LimitDiskBufferingTime"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsLimitDiskBufferingTime", UserName, False) Then
                        Return False
                    End If
                    LimitDiskBufferingTime = System.Convert.ToDouble(Value)
                    ' Minimum of 1: a Double such as 0.25 is stored as 1, while 2.5 is kept as is.
                    If LimitDiskBufferingTime < 1 Then LimitDiskBufferingTime = 1
                    LimitDiskBufferingTimeSet = True
                    SendLimitDiskBufferingAndTime = True

                Case "LongestAllowedTrendTimeFrame"

                    Dim UserName As String = ""

                    ' The three trend options share this permission name.
                    If Not OASUsers.ValidUserID("", "", "SetAllowedTimeFrameSampleRates", UserName, False) Then
                        Return False
                    End If
                    ' No bound is applied here, so any Double value is stored as given.
                    LongestAllowedTrendTimeFrame = System.Convert.ToDouble(Value)
                Case "TrendStepped"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetAllowedTimeFrameSampleRates", UserName, False) Then
                        Return False
                    End If
                    TrendStepped = System.Convert.ToBoolean(Value)
                Case "TrendNumberOfSteps"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetAllowedTimeFrameSampleRates", UserName, False) Then
                        Return False
                    End If
                    TrendNumberOfSteps = System.Convert.ToInt32(Value)
                    ' At least one step is kept: 0 or -3 become 1, and 10 stays 10.
                    If TrendNumberOfSteps < 1 Then TrendNumberOfSteps = 1

                Case "BufferingDataSourceName"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsLimitDiskBuffering", UserName, False) Then
                        Return False
                    End If
                    BufferingDataSourceName = System.Convert.ToString(Value)
                    ' Changing the buffering data source sets LimitDiskBufferingSet rather than a
                    ' marker of its own, and raises the shared send flag.
                    LimitDiskBufferingSet = True
                    SendLimitDiskBufferingAndTime = True

                Case "BufferingDatabaseName"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsLimitDiskBuffering", UserName, False) Then
                        Return False
                    End If
                    BufferingDatabaseName = System.Convert.ToString(Value)
                    LimitDiskBufferingSet = True
                    SendLimitDiskBufferingAndTime = True
                Case "DeleteBufferingIndexFiles"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsLimitDiskBuffering", UserName, False) Then
                        Return False
                    End If
                    ' Only the Boolean setting is stored here; this method does not touch any
                    ' index files.
                    DeleteBufferingIndexFiles = System.Convert.ToBoolean(Value)
                    LimitDiskBufferingSet = True
                    SendLimitDiskBufferingAndTime = True
                Case "ClientPacketRate"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsClientPacketRate", UserName, False) Then
                        Return False
                    End If
                    ClientPacketRate = System.Convert.ToInt32(Value)
                    ' Packet rate has a floor of 30, so a request of 10 is stored as 30 and 100
                    ' stays 100.
                    If ClientPacketRate < 30 Then ClientPacketRate = 30

                Case "WebsocketUpdateRate"
                    ' This option and the four after it are set without a permission check.
                    ' Negative update rates are raised to 0.
                    WebsocketUpdateRate = System.Convert.ToInt32(Value)
                    If WebsocketUpdateRate < 0 Then WebsocketUpdateRate = 0

                Case "EnableHistoryDateFormat"
                    ' Assigned straight from Value with no conversion call. Any conversion happens
                    ' at assignment, and a failure there is caught by the handler below.
                    EnableHistoryDateFormat = Value
                Case "HistoryDateFormat"
                    HistoryDateFormat = Value
                Case "MaxDBConnections"
                    MaxDBConnections = Value
                Case "OverrideDataLogServerNames"

                    Dim OverrideDataLogServerNamesChanged As Boolean = False

                    ' Old and new values are compared as strings before the assignment, so the
                    ' database-connection flags are raised only on a real change. Sending the same
                    ' names again leaves the flags as they were.
                    If CStr(OverrideDataLogServerNames) <> CStr(Value) Then
                        OverrideDataLogServerNamesChanged = True
                    End If

                    OverrideDataLogServerNames = Value

                    If OverrideDataLogServerNamesChanged Then
                        ' Both connection-parameter flags are raised together, and nothing in this
                        ' method clears them.
                        SendAllDBConnParameters_45 = True
                        SendAllDBConnParameters_Local = True
                    End If
                Case "DataLogServerName"

                    Dim DataLogServerNameChanaged As Boolean = False

                    ' Uses the same change detection as the branch above, here on
                    ' DataLogServerName.
                    If DataLogServerName <> CStr(Value) Then
                        DataLogServerNameChanaged = True
                    End If

                    DataLogServerName = Value

                    If DataLogServerNameChanaged Then
                        SendAllDBConnParameters_45 = True
                        SendAllDBConnParameters_Local = True
                    End If
                Case "IncludeOPCErrorsInAlarms"

                    Value = False

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsIncludeOPCErrorsInAlarms", UserName, False) Then
                        Return False
                    End If

                    Dim ClearAlarms As Boolean = False
                    Dim newIncludeOPCErrorsInAlarms As Boolean = System.Convert.ToBoolean(Value)

                    ' Alarms are queued for clearing only on a change from enabled to disabled.
                    ' Staying disabled or staying enabled queues nothing.
                    If Not newIncludeOPCErrorsInAlarms And IncludeOPCErrorsInAlarms Then
                        ClearAlarms = True
                    End If

                    IncludeOPCErrorsInAlarms = newIncludeOPCErrorsInAlarms

                    If ClearAlarms Then

                        'clear any active OPC alarms
                        SyncLock OASAlarms.m_ClearAlarmsWithSpecificTypeList
                            ' ContainsKey and Add run under the same lock, so two callers cannot
                            ' both pass the check and then collide on Add, which would throw for a
                            ' duplicate key. The key is queued at most once while it is present.
                            If Not OASAlarms.m_ClearAlarmsWithSpecificTypeList.ContainsKey("OPC") Then
                                OASAlarms.m_ClearAlarmsWithSpecificTypeList.Add("OPC", "OPC")
                            End If
                        End SyncLock
                    End If
                Case "ClassicRSLinxFix"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsIncludeOPCErrorsInAlarms", UserName, False) Then
                        Return False
                    End If
                    ClassicRSLinxFix = System.Convert.ToBoolean(Value)

                Case "IncludeOPCErrorsInErrorLog"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsIncludeOPCErrorsInErrorLog", UserName, False) Then
                        Return False
                    End If
                    IncludeOPCErrorsInErrorLog = System.Convert.ToBoolean(Value)
                Case "IncludeTagErrorsInAlarms"

                    Value = False

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsIncludeTagErrorsInAlarms", UserName, False) Then
                        Return False
                    End If

                    Dim ClearAlarms As Boolean = False
                    Dim newIncludeTagErrorsInAlarms As Boolean = System.Convert.ToBoolean(Value)

                    ' Same transition rule as the OPC case, applied to the Tag Client alarm type.
                    If Not newIncludeTagErrorsInAlarms And IncludeTagErrorsInAlarms Then
                        ClearAlarms = True
                    End If

                    IncludeTagErrorsInAlarms = newIncludeTagErrorsInAlarms
                    If ClearAlarms Then

                        'clear any active Tag Client alarms
                        SyncLock OASAlarms.m_ClearAlarmsWithSpecificTypeList
                            ' Same lock-then-check pattern, so repeated disables leave a single
                            ' Tag Client entry.
                            If Not OASAlarms.m_ClearAlarmsWithSpecificTypeList.ContainsKey("Tag Client") Then
                                OASAlarms.m_ClearAlarmsWithSpecificTypeList.Add("Tag Client", "Tag Client")
                            End If
                        End SyncLock
                    End If
                Case "IncludeTagErrorsInErrorLog"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsIncludeTagErrorsInErrorLog", UserName, False) Then
                        Return False
                    End If
                    IncludeTagErrorsInErrorLog = System.Convert.ToBoolean(Value)
                Case "DeleteLogErrors"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsDeleteLogErrors", UserName, False) Then
                        Return False
                    End If
                    ' These log-cleanup settings live on OASLogs. The day counts below are stored
                    ' with no lower bound, so 0 or negative values pass through.
                    OASLogs.DeleteLogErrors = System.Convert.ToBoolean(Value)
                Case "DeleteLogErrorsDays"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsDeleteLogErrorsDays", UserName, False) Then
                        Return False
                    End If
                    OASLogs.DeleteLogErrorsDays = System.Convert.ToInt32(Value)
                Case "DeleteLogOPCErrors"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsDeleteLogErrors", UserName, False) Then
                        Return False
                    End If
                    OASLogs.DeleteLogOPCErrors = System.Convert.ToBoolean(Value)
                Case "DeleteLogOPCErrorsDays"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsDeleteLogErrorsDays", UserName, False) Then
                        Return False
                    End If
                    OASLogs.DeleteLogOPCErrorsDays = System.Convert.ToInt32(Value)
                Case "EnableTimeOnAndCountFile"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsEnableTimeOnAndCountFile", UserName, False) Then
                        Return False
                    End If
                    OASTimeOnAndCounts.EnableTimeOnAndCountFile = System.Convert.ToBoolean(Value)
                    ' The directory check runs only after the new flag is stored, whether the flag
                    ' was turned on or off.
                    OASTimeOnAndCounts.CheckIfRetainTimeOnAndCountDirectoryExists()
                Case "TimeOnAndCountFilePath"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsTimeOnAndCountFilePath", UserName, False) Then
                        Return False
                    End If
                    OASTimeOnAndCounts.TimeOnAndCountFilePath = System.Convert.ToString(Value)
                    ' A path ending in the platform separator is treated as a directory and gets a
                    ' default file name added. On Windows, C:\Data\ becomes C:\Data\ followed by
                    ' the short product name and .TimesAndCounts. A path without the trailing
                    ' separator is kept as the full file name.
                    If OASTimeOnAndCounts.TimeOnAndCountFilePath.EndsWith(IO.Path.DirectorySeparatorChar) Then
                        OASTimeOnAndCounts.TimeOnAndCountFilePath = OASTimeOnAndCounts.TimeOnAndCountFilePath & OEMSettings.OEM_Short_Product_Name & ".TimesAndCounts"
                    End If
                    OASTimeOnAndCounts.CheckIfRetainTimeOnAndCountDirectoryExists()

                Case "EnableRetainTotals"
                    Dim UserName As String = ""

                    ' Both totals options check the general SetOptions permission name.
                    If Not OASUsers.ValidUserID("", "", "SetOptions", UserName, False) Then
                        Return False
                    End If
                    OASTotals.EnableRetainTotals = System.Convert.ToBoolean(Value)
                    OASTotals.CheckIfRetainTotalsDirectoryExists()
                Case "TotalsFilePath"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptions", UserName, False) Then
                        Return False
                    End If
                    OASTotals.TotalsFilePath = System.Convert.ToString(Value)
                    If OASTotals.TotalsFilePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                        ' Same directory rule, with the .Totals extension, applied before the
                        ' directory check.
                        OASTotals.TotalsFilePath = OASTotals.TotalsFilePath & OEMSettings.OEM_Short_Product_Name & ".Totals"
                    End If
                    OASTotals.CheckIfRetainTotalsDirectoryExists()

                Case "EnableRetainTrendsFile"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsEnableRetainTrendsFile", UserName, False) Then
                        Return False
                    End If
                    OASTrends.EnableRetainTrendsFile = System.Convert.ToBoolean(Value)
                    OASTrends.CheckIfRetainTrendsDirectoryExists()
                Case "RetainTrendsFilePath"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsRetainTrendsFilePath", UserName, False) Then
                        Return False
                    End If
                    OASTrends.RetainTrendsFilePath = System.Convert.ToString(Value)
                    If OASTrends.RetainTrendsFilePath.EndsWith(IO.Path.DirectorySeparatorChar) Then
                        ' Same directory rule, with the .RealTimeTrends extension.
                        OASTrends.RetainTrendsFilePath = OASTrends.RetainTrendsFilePath & OEMSettings.OEM_Short_Product_Name & ".RealTimeTrends"
                    End If
                    OASTrends.CheckIfRetainTrendsDirectoryExists()

                Case "EnableRetainAlarmsFile"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsEnableRetainAlarmsFile", UserName, False) Then
                        Return False
                    End If
                    OASAlarms.EnableRetainAlarmsFile = System.Convert.ToBoolean(Value)
                    OASAlarms.CheckIfRetainAlarmsDirectoryExists()
                Case "RetainAlarmsFilePath"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsRetainAlarmsFilePath", UserName, False) Then
                        Return False
                    End If
                    OASAlarms.RetainAlarmsFilePath = System.Convert.ToString(Value)
                    If OASAlarms.RetainAlarmsFilePath.EndsWith(IO.Path.DirectorySeparatorChar) Then
                        ' Same directory rule, with the .RealTimeAlarms extension.
                        OASAlarms.RetainAlarmsFilePath = OASAlarms.RetainAlarmsFilePath & OEMSettings.OEM_Short_Product_Name & ".RealTimeAlarms"
                    End If
                    OASAlarms.CheckIfRetainAlarmsDirectoryExists()

                Case "StoreDataLogBufferToDisk"
                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsStoreDataLogBufferToDisk", UserName, False) Then
                        Return False
                    End If
                    OASStoreAndForward.StoreDataLogBufferToDisk = System.Convert.ToBoolean(Value)
                    StoreDataLogBufferToDiskSet = True
                    ' Raises the Set marker and the send flag shared with the buffer-path option,
                    ' and then checks the buffer directory.
                    SendDataLogBufferToDiskAndPathToDatabaseService = True

                    OASStoreAndForward.CheckIfBufferDirectoryExists()
                Case "StoreDataLogBufferPath"

                    Dim UserName As String = ""

                    If Not OASUsers.ValidUserID("", "", "SetOptionsStoreDataLogBufferPath", UserName, False) Then
                        Return False
                    End If

                    OASStoreAndForward.StoreDataLogBufferPath = System.Convert.ToString(Value)
                    ' A single leading backslash marks a path relative to OASSystem.baseDir. A
                    ' double backslash marks a network share, and a path with any other start is
                    ' used unchanged. For example, \Buffer\Data is resolved under baseDir, while
                    ' \\host\share\Buf is kept as given.
                    If OASStoreAndForward.StoreDataLogBufferPath.StartsWith("\") AndAlso Not OASStoreAndForward.StoreDataLogBufferPath.StartsWith("\\") Then
                        ' The leading backslash is dropped, and then only the separator the host
                        ' does not use is rewritten. On a backslash host, forward slashes become
                        ' backslashes. Elsewhere, backslashes become the host separator, so
                        ' \Buffer\Data turns into baseDir followed by Buffer/Data.
                        If (IO.Path.DirectorySeparatorChar = "\") Then
                            OASStoreAndForward.StoreDataLogBufferPathToUse = OASSystem.baseDir & OASStoreAndForward.StoreDataLogBufferPath.Remove(0, 1).Replace("/", IO.Path.DirectorySeparatorChar)

                        Else
                            OASStoreAndForward.StoreDataLogBufferPathToUse = OASSystem.baseDir & OASStoreAndForward.StoreDataLogBufferPath.Remove(0, 1).Replace("\", IO.Path.DirectorySeparatorChar)
                        End If

                    Else
                        ' Share paths and other paths are copied as entered. The entered
                        ' StoreDataLogBufferPath is kept alongside the resolved
                        ' StoreDataLogBufferPathToUse.
                        OASStoreAndForward.StoreDataLogBufferPathToUse = OASStoreAndForward.StoreDataLogBufferPath
                    End If

                    ' The flags are raised only after the resolved path is set, and the directory
                    ' check follows them.
                    StoreDataLogBufferPathSet = True
                    SendDataLogBufferToDiskAndPathToDatabaseService = True
                    OASStoreAndForward.CheckIfBufferDirectoryExists()

                Case Else
                    ' Unknown option names land here and return False with no state change.
                    Return False
            End Select

        Catch ex As Exception
            ' Logging depends on OASLogs.m_LogErrors. Either way, the caller only sees False.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SetOPCSystemsObject: Main Exception: " & ex.Message)
            Return False
        End Try

        ' Reached by every branch that neither returned False nor threw, including the do-nothing
        ' OPCRefreshEnable case.
        Return True
    End Function

End Class
