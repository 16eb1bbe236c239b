' Brings the service process up and keeps watch over its worker loops. Init runs once. It settles
' platform and folder paths, restores session and instance identity, creates the shared
' configuration collections, loads options and then each default configuration file, starts the
' OPC UA and MQTT servers, and optionally connects to a license hub. Its last steps start
' ProcessValuesTimer and set m_ProcessValuesMasterShouldBeRunning. CheckToAddItems drains the
' shared queues of driver-interface tags to add or remove, wrapped in a flag-and-event handshake
' with client-host processing. ThreadWatchDog runs every second from a timer created with the
' class: it compares each worker's progress count with the value it last saw, logs stalls and
' recoveries with the worker's last recorded step, and stores retain snapshots aligned to the
' hour.
Imports System.Text
Imports System.IO
Imports System.Security
Imports System.Net
Imports System.Security.Principal
Imports ToolboxVB.ToolBox

Friend Class OASProcess
    ''' <summary>
    ''' Set once in Init from Notification.NotificationSystem.Default. It is handed, together with
    ''' _bridgeSystem, to the ShellConfigurator that Init assigns to OASLicense._shell.
    ''' </summary>
    Private Shared _notificationSystem As Notification.INotificationSystem
    ''' <summary>
    ''' Chosen from the OS string in Init: Bat for "win", Bash for "gnu" and "mac". Any other string
    ''' leaves it Nothing when the ShellConfigurator is built.
    ''' </summary>
    Private Shared _bridgeSystem As Bridge.IBridgeSystem

    ''' <summary>
    ''' Re-entry guard for ThreadWatchDog. A tick that finds it True returns at once, so a slow pass
    ''' is not overlapped by the next one-second tick running the same checks against the same
    ''' shared baselines.
    ''' </summary>
    Shared m_InThreadWatchDog As Boolean = False
    ''' <summary>
    ''' Created when the class is first touched, not by Init. The first callback comes after 1000 ms
    ''' and then every 1000 ms, so the watchdog thresholds below count roughly in seconds. Ticks
    ''' start before Init finishes; checks gated on m_ProcessValuesMasterShouldBeRunning stay idle
    ''' until Init sets it as its last step.
    ''' </summary>
    Shared ThreadWatchDogTimer As New Threading.Timer(AddressOf ThreadWatchDog, Nothing, 1000, 1000)
    ''' <summary>
    ''' Incremented once per watchdog pass and written into the thread-count CSV row, so the log
    ''' shows whether the watchdog itself keeps running.
    ''' </summary>
    Shared ThreadCountThreadWatchDog As Int64 = 0


    ''' <summary>
    ''' When True, each watchdog pass writes one CSV line through OASLogs.LogCustomString with the
    ''' prefix "ThreadCounts_": either the header or a row of the counters below.
    ''' </summary>
    Friend Shared ThreadLogging As Boolean = False
    ''' <summary>
    ''' Starts at -1, which matches no clock hour, so the first logging pass writes the header.
    ''' After that a header is written once per local hour, and that pass writes no counter row.
    ''' </summary>
    Private Shared LastThreadCountHeaderHour As Integer = -1
    ''' <summary>
    ''' The counters from here down are written in this order as the columns of the thread-count
    ''' row. The header string in ThreadWatchDog lists the columns in the same order, with the
    ''' watchdog's own count fourth after ProcessValuesMaster.
    ''' </summary>
    Friend Shared ThreadCountDriverInterfacesAll As Int64 = 0
    Friend Shared ThreadCountProcessAllClientRawValues As Int64 = 0
    Friend Shared ThreadCountProcessClientTagValues As Int64 = 0
    Friend Shared ThreadCountProcessValuesMaster As Int64 = 0
    Friend Shared ThreadCountProcessOPCValues As Int64 = 0
    Friend Shared ThreadCountProcessValuesFromOPCSystemsData As Int64 = 0
    Friend Shared ThreadCountProcessValuesFromOASFramework45 As Int64 = 0
    Friend Shared ThreadCountProcessValuesFromOPCSystemsDatabase As Int64 = 0
    Friend Shared ThreadCountProcessDataSourceFiles As Int64 = 0
    Friend Shared ThreadCountProcessRemoteSCADAHosting As Int64 = 0
    Friend Shared ThreadCountProcessTargetOPCMaster As Int64 = 0
    Friend Shared ThreadCountProcessAlarmsMaster As Int64 = 0
    Friend Shared ThreadCountProcessAlarmAcksToRemoteServices As Int64 = 0
    Friend Shared ThreadCountProcessDataLoggingMaster As Int64 = 0
    Friend Shared ThreadCountProcessDataLoggingConfigs As Int64 = 0
    Friend Shared ThreadCountProcessRecipeMaster As Int64 = 0
    Friend Shared ThreadCountProcessSocketCheck As Int64 = 0
    Friend Shared ThreadCountProcessLogs As Int64 = 0

    ''' <summary>
    ''' Set True as Init's final step, right after ProcessValuesTimer is started. While it is False,
    ''' the watchdog only resyncs its ProcessValuesMaster baseline instead of looking for stalls,
    ''' and it does not reload the OAS.AdminSet file each tick.
    ''' </summary>
    Friend Shared m_ProcessValuesMasterShouldBeRunning As Boolean
    ''' <summary>
    ''' Set True partway through Init, right after the retain file paths are assigned. From then on
    ''' Init returns at once, even if a later step of the first call threw, so a failed start is not
    ''' retried by calling Init again.
    ''' </summary>
    Shared initCompleted As Boolean = False
    ''' <summary>
    ''' Cached result of Platform.OS.GetCurrent, compared against "win", "gnu" and "mac". Empty
    ''' means it has not been looked up yet.
    ''' </summary>
    Private Shared m_OS As String = ""
    ''' <summary>
    ''' Receives a fresh GUID string on every Init, so its value differs between runs. Nothing in
    ''' this class writes it to disk.
    ''' </summary>
    Friend Shared UserNamePasswordKeyBlank As String = ""

    ''' <summary>
    ''' Captured in UTC when the class is first initialized, which can be earlier than the call to
    ''' Init.
    ''' </summary>
    Friend Shared StartTime As DateTime = DateTime.UtcNow
    Friend Shared ProcessValuesMasterStep As Integer = 0

    ''' <summary>
    ''' Runs the one-time start-up sequence. Index is updated before each group of steps so the
    ''' outer catch can report "Service Initialization Error at Step: N"; for example, an exception
    ''' from localLoadOptions is reported as step 50. Optional pieces swallow their own failures so
    ''' start-up continues. Any other exception abandons all later steps: later collections and
    ''' servers are not set up, the process-values timer is not started, and
    ''' m_ProcessValuesMasterShouldBeRunning stays False.
    ''' </summary>
    Friend Shared Sub Init()
        Dim Index As Integer
        Try
            ' Turns on the runtime's serialization-guard switch that allows file writes during
            ' deserialization. It has its own Try so that a runtime rejecting the call does not
            ' stop start-up.
            AppContext.SetSwitch("Switch.System.Runtime.Serialization.SerializationGuard.AllowFileWrites", True)
        Catch ex As Exception

        End Try
        Try
            If initCompleted = True Then
                Exit Sub
            End If

            ' Process-wide setting: from here on, outgoing connections made through the
            ' ServicePointManager stack use TLS 1.2.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            OASSystem.baseDir = AppDomain.CurrentDomain.BaseDirectory
            ' BaseDirectory normally ends with one separator. If it ends with two, every doubled
            ' separator in the path is collapsed: "C:\App\\" becomes "C:\App\". Later code appends
            ' names such as "Log", "session.guid" and "ConfigFiles" directly, which needs exactly
            ' one trailing separator.
            If OASSystem.baseDir.EndsWith(Path.DirectorySeparatorChar & Path.DirectorySeparatorChar) Then
                OASSystem.baseDir = OASSystem.baseDir.Replace(Path.DirectorySeparatorChar & Path.DirectorySeparatorChar, Path.DirectorySeparatorChar)
            End If

            ' OEM settings must be read before the retain file names and the Windows configuration
            ' folder are built, because both use OEM_Short_Product_Name or OEM_ProgramData_Folder.
            OASLists.SetupLists()
            OEMSettings.ReadOEMSettings()
            JalbeRaVersion.ReadUpdateStatus()
            ' Each retain file path begins with a single backslash, then "RetainValues", the
            ' platform separator, the OEM short product name and a fixed extension per kind.
            ' Elsewhere in this method, a leading single backslash marks a path relative to
            ' baseDir.
            OASRetainValues.RetainValuesFilePath = "\RetainValues" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".RealTimeValues"
            OASTimeOnAndCounts.TimeOnAndCountFilePath = "\RetainValues" & IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".TimesAndCounts"
            OASTrends.RetainTrendsFilePath = "\RetainValues" & IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".RealTimeTrends"
            OASAlarms.RetainAlarmsFilePath = "\RetainValues" & IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".RealTimeAlarms"
            initCompleted = True

            Index = 1
            ' With options tracking on, Init queues milestone records: Begin, BeforeLoadOptions,
            ' AfterLoadOptions and, on failure, Error. The queue is shared with other threads, so
            ' every enqueue holds its lock.
            If OASOptions.m_OptionsTracking Then
                SyncLock OASOptions.m_OptionsTrackingQueue
                    OASOptions.m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Init", "Begin", "Init Started", 1, False, False, ""))
                End SyncLock
            End If

            Index = 4
            _notificationSystem = Notification.NotificationSystem.Default
            Index = 5
            ' The OS string is looked up only on the first call; a cached value is reused.
            If m_OS = "" Then
                Index = 6
                m_OS = Platform.OS.GetCurrent()
                Index = 7
            End If
            Index = 8

            ' Sets the OS flags and the shell bridge. "mac" clears WinOS but does not set LinuxOS,
            ' so the Linux-only branch below is not taken there. An unrecognized string sets
            ' neither flag nor a bridge.
            Select Case m_OS
                Case "win"
                    Index = 9
                    _bridgeSystem = Bridge.BridgeSystem.Bat
                    OASSystem.WinOS = True
                Case "gnu"
                    Index = 10
                    OASSystem.LinuxOS = True
                    OASSystem.WinOS = False
                    _bridgeSystem = Bridge.BridgeSystem.Bash
                Case "mac"
                    Index = 11
                    OASSystem.WinOS = False
                    _bridgeSystem = Bridge.BridgeSystem.Bash

            End Select

            ' Determine architecture
            Select Case System.Runtime.InteropServices.RuntimeInformation.ProcessArchitecture
                ' Only Arm, Arm64, X64 and X86 are mapped. Any other architecture leaves
                ' NETCoreProcessType at its previous value.
                Case System.Runtime.InteropServices.Architecture.Arm
                    OASSystem.NETCoreProcessType = "arm"
                Case System.Runtime.InteropServices.Architecture.Arm64
                    OASSystem.NETCoreProcessType = "arm64"
                Case System.Runtime.InteropServices.Architecture.X64
                    OASSystem.NETCoreProcessType = "x64"
                Case System.Runtime.InteropServices.Architecture.X86
                    OASSystem.NETCoreProcessType = "x86"
            End Select
            ' Counter sampling and the certificate-expiry sweep are optional. A failure in either
            ' is swallowed, and start-up goes on without it.
            Try
                ModuleSystemCounters.StartSampling()
            Catch

            End Try

            Try
                ModuleCertExpiry.StartSweep()
            Catch

            End Try
            Index = 12
            ' Must follow the OS switch because it takes the chosen bridge. On an unrecognized OS
            ' it receives Nothing.
            OASLicense._shell = New Bridge.ShellConfigurator(_bridgeSystem, _notificationSystem)
            Index = 13
            ' The administrator check runs only on Windows. A process without admin rights prints
            ' a warning and then blocks on Console.ReadKey until a key is pressed. If the console
            ' cannot be read, the exception is swallowed and start-up continues without admin
            ' rights.
            If OASSystem.WinOS Then
                Try
                    Index = 14
                    Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
                    Index = 15
                    Dim principal As New WindowsPrincipal(identity)
                    Index = 16
                    Dim IsAdmin As Boolean = principal.IsInRole(WindowsBuiltInRole.Administrator)
                    Index = 17
                    If IsAdmin Then
                        Index = 18
                        Console.WriteLine("Running as Admin")
                    Else

                        Index = 19
                        Console.WriteLine("**** Need to run as Adminstrator ****")
                        Console.ReadKey()
                    End If
                Catch ex As Exception

                End Try
            ElseIf OASSystem.LinuxOS Then
                Index = 20
            End If

            ' On Windows, configuration lives under the common application-data folder in the OEM
            ' folder, as <CommonAppData>\<OEM folder>\ConfigFiles. Other systems use baseDir
            ' followed by "ConfigFiles". A failed create is ignored, so later steps may find the
            ' folder missing.
            If OASSystem.WinOS Then
                OASSystem.configFilesDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & OEMSettings.OEM_ProgramData_Folder & Path.DirectorySeparatorChar & "ConfigFiles"
            Else
                OASSystem.configFilesDir = OASSystem.baseDir & "ConfigFiles"
            End If

            If Not Directory.Exists(OASSystem.configFilesDir) Then
                Try
                    Directory.CreateDirectory(OASSystem.configFilesDir)
                Catch
                    'nothing to do here as the configfilesdir may be locked or not support file creation
                End Try

            End If


            ' Two forms of the same folder path. The form without a trailing separator is used for
            ' the existence check and creation. The other ends with a separator, so a file name
            ' can be appended directly.
            OASFileDataSource.FileDataSourcePathWithoutSeparator = OASSystem.configFilesDir & Path.DirectorySeparatorChar & "FileDataSource"
            OASFileDataSource.FileDataSourcePath = OASFileDataSource.FileDataSourcePathWithoutSeparator & Path.DirectorySeparatorChar

            Try
                If Not Directory.Exists(OASFileDataSource.FileDataSourcePathWithoutSeparator) Then
                    Try
                        Directory.CreateDirectory(OASFileDataSource.FileDataSourcePathWithoutSeparator)
                    Catch

                    End Try
                End If
            Catch ex As Exception

            End Try
            ' Make sure the SNMP MIB folder is in place
            SNMPMibImport.EnsureFolder()

            ' Load the SparkplugB sequence counters
            Module_Sparkplug.LoaDSpBSeq()

            Index = 21
            Index = 22
            Try
                Index = 23
                ' The Log folder always sits under baseDir, unlike the configuration folder. Both
                ' failure paths only record a step number and continue.
                If Not Directory.Exists(OASSystem.baseDir & "Log") Then
                    Index = 24
                    Try
                        Directory.CreateDirectory(OASSystem.baseDir & "Log")
                    Catch ex As Exception
                        Index = 25
                    End Try

                End If
            Catch ex As Exception
                Index = 26
            End Try
            Index = 27
            ' CSV parameter lists and MTConnect data types are set up before any configuration is
            ' loaded.
            OASTags.SetupCSVParameterLists()
            OASMTConnect.SetupMTConnectDataTypes()

            Index = 28

            ' The product version is read from the entry assembly's name. A process without an
            ' entry assembly would throw here, and the failure would be reported as step 28.
            ModuleCommon.myProductVersion = Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString()

            Index = 29
            ' Random.Next(10000, 99999) excludes the upper bound, so the code is always five
            ' digits, from 10000 to 99998.
            OASRuntime.m_StartRuntimeConfirmationCode = New Random().Next(10000, 99999)

            Index = 30
            ' Restores the previous session GUID used for license codes. session.guid holds a byte
            ' array serialized with BinaryFormatter, read back with TypeOnlyBinder as the binder.
            ' ClassByteConvert.FromByte turns the array into values: [0] a version integer, [1]
            ' the start time and [2] the session GUID string.
            Dim fs As FileStream = Nothing
            Try
                fs = New FileStream(OASSystem.baseDir & "session.guid", FileMode.Open)
                Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                formatter.Binder = TypeOnlyBinder.Default
                Dim Data() As Byte = DirectCast(formatter.Deserialize(fs), Byte())
                fs.Close()
                Dim Values() As Object = ClassByteConvert.FromByte(Data)
                Dim intVersion As Integer = CInt(Values(0))
                Dim DateTimeStarted As DateTime = CDate(Values(1))
                Dim SessionGUIDForLicenseCodeLoaded As String = CStr(Values(2))
                Dim DateTimeNow As DateTime = DateTime.UtcNow
                Dim tsTime As TimeSpan = DateTimeNow.Subtract(DateTimeStarted)
                ' The saved GUID is adopted only if its start time is within seven days of now in
                ' either direction. Saved 3 days ago gives TotalDays 3, so it is adopted. Saved 10
                ' days ago gives 10, and a stored time 8 days in the future gives -8; in both
                ' cases SessionGUIDForLicenseCode keeps its current value.
                If tsTime.TotalDays > 7 Or tsTime.TotalDays < -7 Then
                    'do not read as to old
                Else
                    ModuleCommon.SessionGUIDForLicenseCode = SessionGUIDForLicenseCodeLoaded
                End If
            Catch
                ' Reached when the file is missing, holds an unexpected type, or yields too few
                ' values. The stream is closed if it was opened, and start-up continues without a
                ' restored session GUID.
                Try
                    If fs Is Nothing = False Then fs.Close()
                Catch

                End Try

            End Try

            'create new GUID variables
            ModuleCommon.NewStartInstanceGUID = Guid.NewGuid.ToString

            ' A new start GUID is generated on every Init and written as UTF-8 text to
            ' instance.guid in baseDir, replacing any earlier copy. Write errors are ignored.
            Try
                'save new guid
                Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(ModuleCommon.NewStartInstanceGUID)
                System.IO.File.WriteAllBytes(OASSystem.baseDir & "instance.guid", bytes)
            Catch
                'nothing to do
            End Try

            UserNamePasswordKeyBlank = Guid.NewGuid.ToString

            Index = 32
            ' If InstanceGUID is still empty after the GUID file is loaded, a new value is
            ' composed and saved, so later starts can reuse it.
            OASGUID.LoadGUIDFile()
            Index = 33
            If ModuleCommon.InstanceGUID = "" Then
                Index = 34
                ' The hardware strings are read outside the inner Try, so an exception from them
                ' stops Init at step 34. The inner Try guards only the concatenation: start GUID,
                ' motherboard serial, processor ID and BIOS UUID joined with no separator. If that
                ' concatenation throws, the bare start GUID is used.
                Dim DefaultInstanceName As String = OASLicense.GetMotherBoardSerialNumber(True, False) & OASLicense.GetProcessorID(True) & OASLicense.GetBiosUUID(True)
                Try
                    ModuleCommon.InstanceGUID = ModuleCommon.NewStartInstanceGUID & DefaultInstanceName   'NewStartInstanceGUID = GUID & Serial Number SubNumber
                Catch
                    ModuleCommon.InstanceGUID = ModuleCommon.NewStartInstanceGUID
                End Try
                Index = 35
                OASGUID.SaveGUIDFile()
            End If

            Index = 36
            ' Client tag plumbing for database data-change, data routes, drivers and recipes is
            ' set up before parameter strings and before the collections below are created.
            OASClientTags.SetupDBDataChangeClient()

            OASClientTags.SetupDataRouteClient()

            OASClientTags.SetupDriverClient()

            Index = 37
            OASClientTags.SetupRecipeClient()

            Index = 38
            ' Every configuration area sets its parameter strings before its collection object is
            ' created and before any configuration file is read.
            OASTags.SetParameterStrings()
            OASDataLog.SetParameterStrings()
            OASAlarmLog.SetParameterStrings()
            OASAlarmNotification.SetParameterStrings()
            OASReports.SetParameterStrings()
            OASRecipes.SetParameterStrings()
            OASDataRoute.SetParameterStrings()
            OASSecurity.SetParameterStrings()
            OASUsers.SetParameterStrings()
            OASAEOPC.SetParameterStrings()

            Index = 39
            ' A new, empty root group and fresh collections replace any previous ones. This
            ' happens before options and configuration files are loaded, which is why these
            ' assignments sit ahead of the load blocks.
            OASTags.BaseGroup = New ClassGroup("Base", Nothing)

            Index = 40
            OASDataLog.DBs = New ClassDBs
            OASDataRoute.DataRoutes = New ClassDataRoutes
            Index = 41
            OASSecurity.Securities = New ClassSecurities
            Index = 42
            OASUDPBroadcast.m_UDPBroadcast = New ClassUDPBroadcast
            Index = 43
            OASUDPBroadcast.m_UDPBroadcastRuntime = New ClassUDPBroadcastRuntime
            Index = 44
            OASUDPReceive.m_UDPReceive = New ClassUDPReceive
            Index = 45
            OASAlarmLog.AlarmDBs = New ClassAlarmDBs
            Index = 46
            OASAlarmNotification.AlarmNotifications = New ClassAlarmNotifications
            Index = 47
            OASReports.Reports = New ClassReports
            Index = 48
            OASRecipes.Recipes = New ClassRecipes

            Index = 49
            If OASOptions.m_OptionsTracking Then
                SyncLock OASOptions.m_OptionsTrackingQueue
                    OASOptions.m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Init", "BeforeLoadOptions", "Before Load Options", 1, False, False, ""))
                End SyncLock
            End If

            Index = 50
            ' Options are loaded, and the secure communication store is loaded or migrated, before
            ' the blocks below read the configuration paths and load-default flags.
            OASOptions.localLoadOptions()
            SecComStore.LoadOrMigrate()

            Index = 51
            If OASOptions.m_OptionsTracking Then
                SyncLock OASOptions.m_OptionsTrackingQueue
                    OASOptions.m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Init", "AfterLoadOptions", "After Load Options", 1, False, False, ""))
                End SyncLock
            End If
            ' Load the audit options
            Try
                ' Audit options and the audit trail are optional. Failures are swallowed, and
                ' start-up continues without them.
                AuditOptions.Load()

            Catch

            End Try
            ' Initialize the audit trail
            Try
                AuditTrail.Initialize()

            Catch

            End Try
            Index = 52
            ' The driver-interface SDK object and custom objects are set up before the
            ' configuration files are loaded.
            OASUDI.m_UDIDriverSDK = New ClassDriverInterfaceSDK

            Index = 53
            OASCustomObjects.localLoadCustomObjects()

            Index = 54
            ' When store-and-forward keeps its data-log buffer on disk, the disk buffer file is
            ' loaded before any configuration.
            If OASStoreAndForward.StoreDataLogBufferToDisk Then
                OASStoreAndForward.DataLogBufferListForDisk.LoadDiskBufferFile()
            End If
            Index = 55
            ' The areas below share one rule: a file is loaded only when its path is set and its
            ' load-default flag is True. A path starting with a single backslash is relative to
            ' baseDir, so "\Config\Plant.tags" becomes baseDir followed by "Config\Plant.tags". A
            ' UNC path starting with "\\", or any other path, is used unchanged. The resolved path
            ' is stored as the last-used path.
            If OASTags.m_TagConfigurationFilePath <> "" And OASTags.m_LoadDefaultTagConfiguration Then
                If OASTags.m_TagConfigurationFilePath.StartsWith("\") AndAlso (Not OASTags.m_TagConfigurationFilePath.StartsWith("\\")) Then
                    OASTags.SecureLoadConfiguration("", "", OASSystem.baseDir & OASTags.m_TagConfigurationFilePath.Remove(0, 1), True, True)
                    OASTags.m_LastUsedTagConfigurationFilePath = OASSystem.baseDir & OASTags.m_TagConfigurationFilePath.Remove(0, 1)
                Else
                    OASTags.SecureLoadConfiguration("", "", OASTags.m_TagConfigurationFilePath, True, True)
                    OASTags.m_LastUsedTagConfigurationFilePath = OASTags.m_TagConfigurationFilePath
                End If
            End If

            Index = 56
            ' Data-logging database configuration, with the same load rule and path resolution as
            ' tags.
            If OASDataLog.m_DBConfigurationFilePath <> "" And OASDataLog.m_LoadDefaultDBConfiguration Then
                If OASDataLog.m_DBConfigurationFilePath.StartsWith("\") AndAlso (Not OASDataLog.m_DBConfigurationFilePath.StartsWith("\\")) Then
                    OASDataLog.SecureLoadDBConfiguration("", "", OASSystem.baseDir & OASDataLog.m_DBConfigurationFilePath.Remove(0, 1), True, True)
                    OASDataLog.m_LastUsedDBConfigurationFilePath = OASSystem.baseDir & OASDataLog.m_DBConfigurationFilePath.Remove(0, 1)
                Else
                    OASDataLog.SecureLoadDBConfiguration("", "", OASDataLog.m_DBConfigurationFilePath, True, True)
                    OASDataLog.m_LastUsedDBConfigurationFilePath = OASDataLog.m_DBConfigurationFilePath
                End If
            End If

            Index = 57
            If OASAlarmLog.m_AlarmDBConfigurationFilePath <> "" And OASAlarmLog.m_LoadDefaultAlarmDBConfiguration Then
                ' While the alarm database file loads, LoadingDefaultsFromBefore22 mirrors
                ' UpgradedFromBefore22. The Finally resets it to False even if the load throws, so
                ' it does not stay set for the loads that follow.
                ProviderNumbersBefore22.LoadingDefaultsFromBefore22 = ProviderNumbersBefore22.UpgradedFromBefore22
                Try
                    If OASAlarmLog.m_AlarmDBConfigurationFilePath.StartsWith("\") AndAlso (Not OASAlarmLog.m_AlarmDBConfigurationFilePath.StartsWith("\\")) Then
                        OASAlarmLog.SecureLoadAlarmDBConfiguration("", "", OASSystem.baseDir & OASAlarmLog.m_AlarmDBConfigurationFilePath.Remove(0, 1), True, True)
                        OASAlarmLog.m_LastUsedAlarmDBConfigurationFilePath = OASSystem.baseDir & OASAlarmLog.m_AlarmDBConfigurationFilePath.Remove(0, 1)
                    Else
                        OASAlarmLog.SecureLoadAlarmDBConfiguration("", "", OASAlarmLog.m_AlarmDBConfigurationFilePath, True, True)
                        OASAlarmLog.m_LastUsedAlarmDBConfigurationFilePath = OASAlarmLog.m_AlarmDBConfigurationFilePath
                    End If
                Finally
                    ProviderNumbersBefore22.LoadingDefaultsFromBefore22 = False
                End Try

            End If

            Index = 58
            ' Alarm notification configuration, with the same load rule and path resolution.
            If OASAlarmNotification.m_AlarmNotificationConfigurationFilePath <> "" And OASAlarmNotification.m_LoadDefaultAlarmNotificationConfiguration Then
                If OASAlarmNotification.m_AlarmNotificationConfigurationFilePath.StartsWith("\") AndAlso (Not OASAlarmNotification.m_AlarmNotificationConfigurationFilePath.StartsWith("\\")) Then
                    OASAlarmNotification.SecureLoadAlarmNotificationConfiguration("", "", OASSystem.baseDir & OASAlarmNotification.m_AlarmNotificationConfigurationFilePath.Remove(0, 1), True, True)
                    OASAlarmNotification.m_LastUsedAlarmNotificationConfigurationFilePath = OASSystem.baseDir & OASAlarmNotification.m_AlarmNotificationConfigurationFilePath.Remove(0, 1)
                Else
                    OASAlarmNotification.SecureLoadAlarmNotificationConfiguration("", "", OASAlarmNotification.m_AlarmNotificationConfigurationFilePath, True, True)
                    OASAlarmNotification.m_LastUsedAlarmNotificationConfigurationFilePath = OASAlarmNotification.m_AlarmNotificationConfigurationFilePath
                End If
            End If

            Index = 59
            ' Report configuration follows the same rule. Its loader takes an empty string as the
            ' last argument where the other loaders take True.
            If OASReports.m_ReportConfigurationFilePath <> "" And OASReports.m_LoadDefaultReportConfiguration Then
                If OASReports.m_ReportConfigurationFilePath.StartsWith("\") AndAlso (Not OASReports.m_ReportConfigurationFilePath.StartsWith("\\")) Then
                    OASReports.SecureLoadReportConfiguration("", "", OASSystem.baseDir & OASReports.m_ReportConfigurationFilePath.Remove(0, 1), True, "")
                    OASReports.m_LastUsedReportConfigurationFilePath = OASSystem.baseDir & OASReports.m_ReportConfigurationFilePath.Remove(0, 1)
                Else
                    OASReports.SecureLoadReportConfiguration("", "", OASReports.m_ReportConfigurationFilePath, True, "")
                    OASReports.m_LastUsedReportConfigurationFilePath = OASReports.m_ReportConfigurationFilePath
                End If
            End If

            Index = 60
            ' Recipe configuration gets the same provider-number flag handling as the alarm
            ' database: set from UpgradedFromBefore22 during the load and reset in Finally.
            If OASRecipes.m_RecipeConfigurationFilePath <> "" And OASRecipes.m_LoadDefaultRecipeConfiguration Then
                ProviderNumbersBefore22.LoadingDefaultsFromBefore22 = ProviderNumbersBefore22.UpgradedFromBefore22
                Try
                    If OASRecipes.m_RecipeConfigurationFilePath.StartsWith("\") AndAlso (Not OASRecipes.m_RecipeConfigurationFilePath.StartsWith("\\")) Then
                        OASRecipes.SecureLoadRecipeConfiguration("", "", OASSystem.baseDir & OASRecipes.m_RecipeConfigurationFilePath.Remove(0, 1), True, True)
                        OASRecipes.m_LastUsedRecipeConfigurationFilePath = OASSystem.baseDir & OASRecipes.m_RecipeConfigurationFilePath.Remove(0, 1)
                    Else
                        OASRecipes.SecureLoadRecipeConfiguration("", "", OASRecipes.m_RecipeConfigurationFilePath, True, True)
                        OASRecipes.m_LastUsedRecipeConfigurationFilePath = OASRecipes.m_RecipeConfigurationFilePath
                    End If
                Finally
                    ProviderNumbersBefore22.LoadingDefaultsFromBefore22 = False
                End Try

            End If

            ' Data route configuration follows the same rule. This block sets no step number of
            ' its own, so a failure here is reported as step 60.
            If OASDataRoute.m_DataRouteConfigurationFilePath <> "" And OASDataRoute.m_LoadDefaultDataRouteConfiguration Then
                If OASDataRoute.m_DataRouteConfigurationFilePath.StartsWith("\") AndAlso (Not OASDataRoute.m_DataRouteConfigurationFilePath.StartsWith("\\")) Then
                    OASDataRoute.SecureLoadDataRouteConfiguration("", "", OASSystem.baseDir & OASDataRoute.m_DataRouteConfigurationFilePath.Remove(0, 1), True, True)
                    OASDataRoute.m_LastUsedDataRouteConfigurationFilePath = OASSystem.baseDir & OASDataRoute.m_DataRouteConfigurationFilePath.Remove(0, 1)
                Else
                    OASDataRoute.SecureLoadDataRouteConfiguration("", "", OASDataRoute.m_DataRouteConfigurationFilePath, True, True)
                    OASDataRoute.m_LastUsedDataRouteConfigurationFilePath = OASDataRoute.m_DataRouteConfigurationFilePath
                End If

            End If
            Index = 61
            ' Security configuration is loaded unconditionally, unlike the areas above. A
            ' configured path follows the same relative-path rule, and an empty one falls back to
            ' OAS.Security in configFilesDir.
            Dim SecurityFilePath As String = ""
            If OASSecurity.m_SecurityConfigurationFilePath <> "" Then
                If OASSecurity.m_SecurityConfigurationFilePath.StartsWith("\") AndAlso (Not OASSecurity.m_SecurityConfigurationFilePath.StartsWith("\\")) Then
                    SecurityFilePath = OASSystem.baseDir & OASSecurity.m_SecurityConfigurationFilePath.Remove(0, 1)
                Else
                    SecurityFilePath = OASSecurity.m_SecurityConfigurationFilePath
                End If
            Else
                SecurityFilePath = OASSystem.configFilesDir & Path.DirectorySeparatorChar & "OAS.Security"
            End If
            OASSecurity.localLoadSecurityConfiguration(SecurityFilePath)
            ' When the security loader reports a legacy file path, security and options are saved
            ' again at once.
            If OASSecurity.HasLegacyFilePath = True Then
                OASSecurity.localSaveSecurityConfiguration()
                OASOptions.localSaveOptions()
            End If

            Index = 62
            ' UDP broadcast, UDP receive, remote SCADA host servers and AE OPC servers use
            ' single-argument loaders. Each keeps the same load rule, path resolution and
            ' last-used bookkeeping.
            If OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath <> "" And OASUDPBroadcast.m_LoadDefaultUDPBroadcastConfiguration Then
                If OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath.StartsWith("\") AndAlso (Not OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath.StartsWith("\\")) Then
                    OASUDPBroadcast.localLoadUDPBroadcastConfiguration(OASSystem.baseDir & OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath.Remove(0, 1))
                    OASUDPBroadcast.m_LastUsedUDPBroadcastConfigurationFilePath = OASSystem.baseDir & OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath.Remove(0, 1)
                Else
                    OASUDPBroadcast.localLoadUDPBroadcastConfiguration(OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath)
                    OASUDPBroadcast.m_LastUsedUDPBroadcastConfigurationFilePath = OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath
                End If

            End If
            Index = 63
            If OASUDPReceive.m_UDPReceiveConfigurationFilePath <> "" And OASUDPReceive.m_LoadDefaultUDPReceiveConfiguration Then
                If OASUDPReceive.m_UDPReceiveConfigurationFilePath.StartsWith("\") AndAlso (Not OASUDPReceive.m_UDPReceiveConfigurationFilePath.StartsWith("\\")) Then
                    OASUDPReceive.localLoadUDPReceiveConfiguration(OASSystem.baseDir & OASUDPReceive.m_UDPReceiveConfigurationFilePath.Remove(0, 1))
                    OASUDPReceive.m_LastUsedUDPReceiveConfigurationFilePath = OASSystem.baseDir & OASUDPReceive.m_UDPReceiveConfigurationFilePath.Remove(0, 1)
                Else
                    OASUDPReceive.localLoadUDPReceiveConfiguration(OASUDPReceive.m_UDPReceiveConfigurationFilePath)
                    OASUDPReceive.m_LastUsedUDPReceiveConfigurationFilePath = OASUDPReceive.m_UDPReceiveConfigurationFilePath
                End If

            End If

            Index = 64
            If OASLDC.m_RemoteSCADAHostServersConfigurationFilePath <> "" And OASLDC.m_LoadDefaultRemoteSCADAHostServersConfiguration Then
                If OASLDC.m_RemoteSCADAHostServersConfigurationFilePath.StartsWith("\") AndAlso (Not OASLDC.m_RemoteSCADAHostServersConfigurationFilePath.StartsWith("\\")) Then
                    OASLDC.localLoadRemoteSCADAHostServersConfiguration(OASSystem.baseDir & OASLDC.m_RemoteSCADAHostServersConfigurationFilePath.Remove(0, 1))
                    OASLDC.m_LastUsedRemoteSCADAHostServersConfigurationFilePath = OASSystem.baseDir & OASLDC.m_RemoteSCADAHostServersConfigurationFilePath.Remove(0, 1)
                Else
                    OASLDC.localLoadRemoteSCADAHostServersConfiguration(OASLDC.m_RemoteSCADAHostServersConfigurationFilePath)
                    OASLDC.m_LastUsedRemoteSCADAHostServersConfigurationFilePath = OASLDC.m_RemoteSCADAHostServersConfigurationFilePath
                End If

            End If

            Index = 65
            If OASAEOPC.m_AEOPCServersConfigurationFilePath <> "" And OASAEOPC.m_LoadDefaultAEOPCServersConfiguration Then
                If OASAEOPC.m_AEOPCServersConfigurationFilePath.StartsWith("\") AndAlso (Not OASAEOPC.m_AEOPCServersConfigurationFilePath.StartsWith("\\")) Then
                    OASAEOPC.localLoadAEOPCServersConfiguration(OASSystem.baseDir & OASAEOPC.m_AEOPCServersConfigurationFilePath.Remove(0, 1))
                    OASAEOPC.m_LastUsedAEOPCServersConfigurationFilePath = OASSystem.baseDir & OASAEOPC.m_AEOPCServersConfigurationFilePath.Remove(0, 1)
                Else
                    OASAEOPC.localLoadAEOPCServersConfiguration(OASAEOPC.m_AEOPCServersConfigurationFilePath)
                    OASAEOPC.m_LastUsedAEOPCServersConfigurationFilePath = OASAEOPC.m_AEOPCServersConfigurationFilePath
                End If

            End If
            Index = 66
            Try
                ' Registers the license file with the OPC UA library, then creates the OPC UA
                ' server only if none exists yet. A failure is logged as requiring a restart, but
                ' start-up continues.
                NormeTra.UaBase.ApplicationLicenseManager.AddProcessLicenses(Reflection.Assembly.GetExecutingAssembly(), "License.lic")

                If ModuleCommon.m_OPCUAServer Is Nothing Then
                    ModuleCommon.m_OPCUAServer = New ClassOPCUAServer
                End If

            Catch ex As Exception
                Console.WriteLine("OASProcess EXCEPTION: " & ex.Message & " | " & ex.GetType().Name)
                OASLogs.LogSystemErrorWithStack(0, True, "System Restart Required", "OPCUA", "License", 1, "NormeTra OPCUA error loading license:  " & ex.Message, False, False, "", New StackFrame(0, True))
            End Try

            ' This call sits outside any inner Try. An exception here abandons the rest of Init
            ' and is reported as step 66.
            OASOPCUA.CreateFENREVEL_OPCUA_Application()

            Index = 67
            Try
                ' The MQTT server is created only once and begins data monitoring right away. A
                ' failure is logged as requiring a restart, and start-up continues.
                If OASMQTT.m_Server Is Nothing Then
                    OASMQTT.m_Server = New ClassMQTTServer
                    OASMQTT.m_Server.BeginStartDataMonitoring()

                End If
            Catch ex As Exception
                Console.WriteLine("OASProcess EXCEPTION: " & ex.Message & " | " & ex.GetType().Name)
                OASLogs.LogSystemErrorWithStack(0, True, "System Restart Required", "MQTT Server", "License", 1, "MQTT Server error: " & ex.Message, False, False, "", New StackFrame(0, True))

            End Try

            Index = 68
            OASRuntime.m_StartRuntimeRoutine = True
            Dim LoadingAdminSetFile As String
            LoadingAdminSetFile = OASSystem.configFilesDir & Path.DirectorySeparatorChar & "OAS.AdminSet"
            ' If the admin-set file exists it is loaded now. The watchdog reloads it on each tick
            ' once Init has finished.
            If IO.File.Exists(LoadingAdminSetFile) Then
                OASSecurity.loadAdminSetFile()
            End If

            ' ─── License Hub detection ──────────────────────────────────
            ' When both configFilesDir\licenseReg and configFilesDir\licenseHub.config exist,
            ' initialize the LicenseHubClient and request the initial license.
            Dim licenseRegPath As String = OASSystem.configFilesDir & Path.DirectorySeparatorChar & "licenseReg"
            Dim licenseHubConfigPath As String = OASSystem.configFilesDir & Path.DirectorySeparatorChar & "licenseHub.config"
            If IO.File.Exists(licenseRegPath) And IO.File.Exists(licenseHubConfigPath) Then
                Try
                    ' The flag is set True before anything is validated. The catch resets it to
                    ' False if the registration text is blank, the JSON fails to parse, the host
                    ' or port is missing, the port is not an integer, or creating the client or
                    ' requesting the initial license throws.
                    OASLicense.RunningUnderLicenseHub = True
                    Dim licenseRegContent As String = IO.File.ReadAllText(licenseRegPath)
                    If String.IsNullOrWhiteSpace(licenseRegContent) Then
                        Throw New Exception("licenseReg file is empty.")
                    End If
                    ' The file is expected to look like {"LicenseHub": {"Host": "...", "Port":
                    ' "..."}}. The null-conditional lookups turn a missing section or key into
                    ' Nothing, which the blank check below rejects.
                    Dim jsonConfig As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(licenseHubConfigPath))
                    If jsonConfig Is Nothing Then
                        Throw New Exception("Failed to parse licenseHub.config file.")
                    End If
                    Dim licenseHubHost As String = jsonConfig("LicenseHub")?("Host")?.ToString()
                    Dim licenseHubPort As String = jsonConfig("LicenseHub")?("Port")?.ToString()
                    If String.IsNullOrWhiteSpace(licenseHubHost) Or String.IsNullOrWhiteSpace(licenseHubPort) Then
                        Throw New Exception("LicenseHub.Host or LicenseHub.Port is missing or empty in licenseHub.config.")
                    End If
                    ' CInt converts the port text, so "5000" becomes 5000. Text such as "abc"
                    ' throws, which ends license-hub mode through the catch.
                    OASLicense.LicenseHubClient = New OASLicenseHub.Client.LicenseHubClient(licenseRegContent, licenseHubHost, CInt(licenseHubPort))
                    OASLicenseHub.Utils.LicenseHubUtils.RequestInitialLicense()
                Catch licEx As Exception
                    OASLicense.RunningUnderLicenseHub = False
                End Try
            End If
            ' ────────────────────────────────────────────────────────────

            ModuleCommon.ProcessValuesTimer.Change(30, 30)
            ' The process-values timer has just been started with a 30 ms first delay and a 30 ms
            ' period. Setting this flag after it lets the watchdog start checking
            ' ProcessValuesMaster for stalls.
            m_ProcessValuesMasterShouldBeRunning = True
        Catch ex As Exception
            ' Every step not guarded locally ends up here. The message goes to the console and to
            ' the system-error log, tagged with the last step number. When error logging is on,
            ' the error logs are flushed through ProcessLogs, and an Error milestone is queued for
            ' options tracking.
            Console.WriteLine("OASProcess EXCEPTION: " & ex.Message & " | " & ex.GetType().Name)
            OASLogs.LogSystemErrorWithStack(0, True, "System Restart Required", "Service", "Init", 1, "Service Initialization Error at Step: " & Index.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ModuleCommon: Init: Main Exception: " & ex.Message)
                OASLogs.ProcessLogs(Nothing)
            End If

            If OASOptions.m_OptionsTracking Then
                SyncLock OASOptions.m_OptionsTrackingQueue
                    OASOptions.m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Init", "Error", "Error  at Step: " & Index.ToString & " Exception: " & ex.Message, 1, False, False, ""))
                End SyncLock
            End If


        End Try
    End Sub

    ''' <summary>
    ''' Progress marker for CheckToAddItems, updated as it passes each stage. The watchdog adds it
    ''' to its stall report when ProcessValuesMaster's last step is 15.
    ''' </summary>
    Friend Shared m_LastIndexInCheckAddItems As Int32
    ''' <summary>
    ''' Applies queued driver-interface changes. It returns at once when the removal, check-to-add,
    ''' add and dynamic-add queues are all empty. Otherwise it may ask client-host processing to
    ''' pause, then drains each queue in turn. Each drain copies the keys and clears the queue under
    ''' that queue's own lock, and the copy is processed outside the lock, so producers are not
    ''' blocked and items queued meanwhile wait for the next call.
    ''' </summary>
    Friend Shared Sub CheckToAddItems()
        Dim Index As Integer
        Dim ItemListRemove As New List(Of Object)
        Dim ItemListAdd As New Dictionary(Of String, Object)
        Dim strTempTag As String
        Dim ReadItem As ClassParameter
        m_LastIndexInCheckAddItems = 1000
        m_LastIndexInCheckAddItems = 1001
        If ItemListRemove.Count > 0 Or ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Count > 0 Or ModuleCommon.ListOfTagsToCheckToAddDriverInterfaceItems.Count > 0 Or ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Count > 0 Or ModuleCommon.ListOfTagsToAddDynamicDriver.Count > 0 Then
            m_LastIndexInCheckAddItems = 1002
            ' Unless one of the OKTo...ForProcessAllClientRawValues flags is already set, it
            ' raises ClientHostProcessRequestFlag and waits on m_Ev_ClntHstSet for at most 10000
            ' ms (10 s). It then resets the event for the next request. After a timeout, the work
            ' goes ahead anyway.
            If Not (OASTags.OKToTagCSVImportForProcessAllClientRawValues Or OASClientTags.OKToSetTagFromSingleForProcessAllClientRawValues Or OASClientTags.OKToTagConfigForProcessAllClientRawValues Or OASClientTags.OKToAddTagWithParametersForProcessAllClientRawValues) Then
                m_LastIndexInCheckAddItems = 1003
                ModuleCommon.ClientHostProcessRequestFlag = True
                ModuleCommon.m_Ev_ClntHstSet.Wait(10000)
                ModuleCommon.m_Ev_ClntHstSet.Reset()
            End If
        Else
            m_LastIndexInCheckAddItems = 1004
            Exit Sub
        End If
        m_LastIndexInCheckAddItems = 1005
        Try
            Dim strKeysOfTagsToRemoveDriverInterfaceItems() As String = {}
            Dim strValuesOfTagsToRemoveDriverInterfaceItems() As String = {}
            Dim strKeysOfTagsToRemoveDriverInterfaceItemsToProcess() As String = {}
            Dim TagRemoveProcessNeeded As Boolean = False
            Dim DriverInterfaceRemoveProcessNeeded As Boolean = False
            m_LastIndexInCheckAddItems = 1006
            ' Snapshot-and-clear of the removal queue; only its keys are used.
            SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Count > 0 Then
                    DriverInterfaceRemoveProcessNeeded = True
                    ReDim strKeysOfTagsToRemoveDriverInterfaceItemsToProcess(ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Count - 1)
                    ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Keys.CopyTo(strKeysOfTagsToRemoveDriverInterfaceItemsToProcess, 0)

                    ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Clear()
                End If

            End SyncLock
            m_LastIndexInCheckAddItems = 1008
            If TagRemoveProcessNeeded Or DriverInterfaceRemoveProcessNeeded Then
                Dim TagListSelected As New Dictionary(Of String, Object)
                Dim DriverInterfaceRemoveList As New Dictionary(Of String, Object)
                Dim ListOfTagsToRemove As New List(Of Object)
                Dim ListOfDriverInterfaceItemsToRemove As New List(Of Object)
                Dim IndexLimit As Integer
                IndexLimit = strKeysOfTagsToRemoveDriverInterfaceItems.GetLength(0) - 1
                For Index = 0 To IndexLimit
                    If TagListSelected.ContainsKey(strKeysOfTagsToRemoveDriverInterfaceItems(Index)) = False Then
                        TagListSelected.Add(strKeysOfTagsToRemoveDriverInterfaceItems(Index), strValuesOfTagsToRemoveDriverInterfaceItems(Index))
                    End If
                Next
                IndexLimit = strKeysOfTagsToRemoveDriverInterfaceItemsToProcess.GetLength(0) - 1
                For Index = 0 To IndexLimit
                    If DriverInterfaceRemoveList.ContainsKey(strKeysOfTagsToRemoveDriverInterfaceItemsToProcess(Index)) = False Then
                        DriverInterfaceRemoveList.Add(strKeysOfTagsToRemoveDriverInterfaceItemsToProcess(Index), strKeysOfTagsToRemoveDriverInterfaceItemsToProcess(Index))
                    End If
                Next

                ' Locks are taken in this order: colClientTagsHostData, colClientTagPoints,
                ' m_TagsThatAreArrays, m_TagsThatAreBits, m_TagsThatAreJSON. Code that takes
                ' several of them should use the same order. For each client host, any queued tag
                ' still found in one of its four collections is dropped from
                ' DriverInterfaceRemoveList. As a result, a driver-interface item is removed only
                ' when no host still refers to it. For example, a tag still listed in one host's
                ' bits collection stays on scan.
                SyncLock OASClientTags.colClientTagsHostData
                    For Each HostData As ClassClientTagsHostData In OASClientTags.colClientTagsHostData.Values

                        ListOfTagsToRemove.Clear()
                        ListOfDriverInterfaceItemsToRemove.Clear()
                        SyncLock HostData.colClientTagPoints
                            SyncLock HostData.m_TagsThatAreArrays
                                SyncLock HostData.m_TagsThatAreBits
                                    SyncLock HostData.m_TagsThatAreJSON
                                        For Each strTempTag In TagListSelected.Keys
                                            If HostData.colClientTagPoints.ContainsKey(strTempTag) Then
                                                ListOfTagsToRemove.Add(strTempTag)
                                            ElseIf HostData.m_TagsThatAreArrays.ContainsKey(strTempTag) Then
                                                ListOfTagsToRemove.Add(strTempTag)
                                            ElseIf HostData.m_TagsThatAreBits.ContainsKey(strTempTag) Then
                                                ListOfTagsToRemove.Add(strTempTag)
                                            ElseIf HostData.m_TagsThatAreJSON.ContainsKey(strTempTag) Then
                                                ListOfTagsToRemove.Add(strTempTag)
                                            End If
                                        Next

                                        For Each strTempTag In DriverInterfaceRemoveList.Keys
                                            If HostData.colClientTagPoints.ContainsKey(strTempTag) Then
                                                ListOfDriverInterfaceItemsToRemove.Add(strTempTag)
                                            ElseIf HostData.m_TagsThatAreArrays.ContainsKey(strTempTag) Then
                                                ListOfDriverInterfaceItemsToRemove.Add(strTempTag)
                                            ElseIf HostData.m_TagsThatAreBits.ContainsKey(strTempTag) Then
                                                ListOfDriverInterfaceItemsToRemove.Add(strTempTag)
                                            ElseIf HostData.m_TagsThatAreJSON.ContainsKey(strTempTag) Then
                                                ListOfDriverInterfaceItemsToRemove.Add(strTempTag)
                                            End If
                                        Next
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End SyncLock

                        If ListOfTagsToRemove.Count > 0 Then
                            For Each strTempTag In ListOfTagsToRemove
                                TagListSelected.Remove(strTempTag)
                            Next
                        End If

                        If ListOfDriverInterfaceItemsToRemove.Count > 0 Then
                            For Each strTempTag In ListOfDriverInterfaceItemsToRemove
                                DriverInterfaceRemoveList.Remove(strTempTag)
                            Next
                        End If
                    Next
                End SyncLock
                m_LastIndexInCheckAddItems = 1009

                m_LastIndexInCheckAddItems = 1010
                ' Items whose parameter has both NeedToKeepOnScanDriverInterface and
                ' EnableDriverInterfaceComm set stay on scan. A lookup that returns Nothing or
                ' throws leaves the item in the list, so it is removed. The keepers are collected
                ' separately first because a Dictionary cannot change while its keys are
                ' enumerated.
                If DriverInterfaceRemoveList.Count > 0 Then
                    Dim DriverInterfaceRemoveTestList As New List(Of Object)

                    For Each strItems As String In DriverInterfaceRemoveList.Keys
                        Try
                            ReadItem = OASTags.GetTag_Parameter_ByFullTagPath(strItems, False, True)
                            If ReadItem Is Nothing = False Then
                                If ReadItem.NeedToKeepOnScanDriverInterface = True And ReadItem.EnableDriverInterfaceComm = True Then
                                    'keep these items on scan
                                    DriverInterfaceRemoveTestList.Add(strItems)
                                End If
                            End If
                        Catch
                        End Try
                    Next

                    If DriverInterfaceRemoveTestList.Count > 0 Then
                        For Each strItems As String In DriverInterfaceRemoveTestList
                            DriverInterfaceRemoveList.Remove(strItems)
                        Next
                    End If
                    If DriverInterfaceRemoveList.Count > 0 Then
                        Dim RemoveList(DriverInterfaceRemoveList.Count - 1) As String
                        DriverInterfaceRemoveList.Keys.CopyTo(RemoveList, 0)
                        ' The survivors go to the driver layer in a single array call.
                        OASDrivers.RemoveDriverInterfaceTags(RemoveList)
                    End If

                End If
            End If
            Dim strKeyOfTagToCheckToAddDriverInterfaceItem As String
            Dim strKeysOfTagToCheckToAddDriverInterfaceItems() As String = {}
            Dim TagDriverInterfaceItemProcessNeeded As Boolean = False
            m_LastIndexInCheckAddItems = 1011
            ' Snapshot-and-clear of the check-to-add queue.
            SyncLock ModuleCommon.ListOfTagsToCheckToAddDriverInterfaceItems
                'only process DriverInterface IO Items that have been flagged by the client host
                If ModuleCommon.ListOfTagsToCheckToAddDriverInterfaceItems.Count > 0 Then
                    TagDriverInterfaceItemProcessNeeded = True
                    ReDim strKeysOfTagToCheckToAddDriverInterfaceItems(ModuleCommon.ListOfTagsToCheckToAddDriverInterfaceItems.Count - 1)
                    ModuleCommon.ListOfTagsToCheckToAddDriverInterfaceItems.Keys.CopyTo(strKeysOfTagToCheckToAddDriverInterfaceItems, 0)
                    ModuleCommon.ListOfTagsToCheckToAddDriverInterfaceItems.Clear()
                End If
            End SyncLock
            If TagDriverInterfaceItemProcessNeeded Then
                'Add all flagged items that exist as client tags into the ListOfTagsToAddDriverInterfaceItems
                SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                    SyncLock OASClientTags.colClientTagsHostData
                        For Each HostData As ClassClientTagsHostData In OASClientTags.colClientTagsHostData.Values
                            SyncLock HostData.colClientTagPoints
                                For Each strKeyOfTagToCheckToAddDriverInterfaceItem In strKeysOfTagToCheckToAddDriverInterfaceItems
                                    If HostData.colClientTagPoints.ContainsKey(strKeyOfTagToCheckToAddDriverInterfaceItem) Then
                                        If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(strKeyOfTagToCheckToAddDriverInterfaceItem) = False Then
                                            ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Add(strKeyOfTagToCheckToAddDriverInterfaceItem, strKeyOfTagToCheckToAddDriverInterfaceItem)
                                        End If
                                    End If
                                Next
                            End SyncLock
                        Next
                    End SyncLock
                End SyncLock
            End If

            m_LastIndexInCheckAddItems = 10
            Dim strKeysOfTagToAddDriverInterfaceItems() As String = {}
            Dim TagOnlyAddProcessNeeded As Boolean = False

            ' Snapshot-and-clear of the add queue. It includes anything promoted above as well as
            ' anything queued directly by other code.
            SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                m_LastIndexInCheckAddItems = 21
                If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Count > 0 Then

                    m_LastIndexInCheckAddItems = 22
                    TagOnlyAddProcessNeeded = True
                    ReDim strKeysOfTagToAddDriverInterfaceItems(ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Count - 1)
                    ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Keys.CopyTo(strKeysOfTagToAddDriverInterfaceItems, 0)
                    ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Clear()
                End If


            End SyncLock
            If TagOnlyAddProcessNeeded Then
                m_LastIndexInCheckAddItems = 23
                ' The three lists run in parallel: position i in each describes the same parameter
                ' (tag name, tag reference path, parameter type). They are passed as arrays in
                ' that order.
                Dim TagNames As New List(Of String)
                Dim GroupNames As New List(Of String)
                Dim ParameterTypes As New List(Of String)

                For Each strKeyOfSelectedTagForDriverInterfaceItem As String In strKeysOfTagToAddDriverInterfaceItems
                    ReadItem = OASTags.GetTag_Parameter_ByFullTagPath(strKeyOfSelectedTagForDriverInterfaceItem, False, True)
                    ' The parameter is accepted when all of these hold. It exists, comes from a
                    ' driver interface, and has EnableDriverInterfaceComm on. It is not marked
                    ' keep-on-scan unless comm or device read is enabled. If device read is
                    ' enabled, its source is ABClassic, ABLogix, ABSmart, Siemens or oBIX.
                    ' Example: a Siemens parameter with device read and comm enabled is added,
                    ' while a driver-interface parameter from another source with device read on
                    ' is skipped.
                    If (ReadItem Is Nothing = False) AndAlso ((ReadItem.DriverInterfaceKeepItemOnScan = False) Or (ReadItem.DriverInterfaceEnableComm = True) Or (ReadItem.DriverInterfaceEnableDeviceRead = True)) AndAlso (ReadItem.ParameterSourceIsDriverInterface = True) AndAlso ((ReadItem.DriverInterfaceEnableDeviceRead = False) Or (ReadItem.ParameterSource = ClassParameter.ParameterSourceType.ABClassic) Or (ReadItem.ParameterSource = ClassParameter.ParameterSourceType.ABLogix) Or (ReadItem.ParameterSource = ClassParameter.ParameterSourceType.ABSmart) Or (ReadItem.ParameterSource = ClassParameter.ParameterSourceType.Siemens) Or (ReadItem.ParameterSource = ClassParameter.ParameterSourceType.oBIX)) AndAlso (ReadItem.EnableDriverInterfaceComm = True) Then
                        TagNames.Add(ReadItem.ParentTag.Name)   'Driver is addressed by Tag Name
                        GroupNames.Add(ReadItem.ParentTag.ReferencePath)
                        ParameterTypes.Add(ReadItem.ParameterType)
                    End If
                Next
                If TagNames.Count > 0 Then
                    m_LastIndexInCheckAddItems = 24
                    If OASLogs.m_LogTransactionsDriverInterface = True Then
                        OASLogs.LogTransaction("ModuleCommon: CheckToAddItems: AddDriverInterfaceTags")
                    End If
                    ' Same call as for the dynamic queue below, except the final argument: False
                    ' here, True there.
                    OASDrivers.AddDriverInterfaceTags(TagNames.ToArray, GroupNames.ToArray, ParameterTypes.ToArray, False, "", False)
                End If
            End If

            ' The dynamic queue is drained the same way with a looser filter. Only a
            ' driver-interface source with EnableDriverInterfaceComm is required; keep-on-scan and
            ' device-read settings are not checked.
            Dim strKeysOfTagToAddDynamicDriver() As String = {}
            Dim TagOnlyDynamicAddProcessNeeded As Boolean = False
            SyncLock ModuleCommon.ListOfTagsToAddDynamicDriver
                If ModuleCommon.ListOfTagsToAddDynamicDriver.Count > 0 Then
                    TagOnlyDynamicAddProcessNeeded = True
                    ReDim strKeysOfTagToAddDynamicDriver(ModuleCommon.ListOfTagsToAddDynamicDriver.Count - 1)
                    ModuleCommon.ListOfTagsToAddDynamicDriver.Keys.CopyTo(strKeysOfTagToAddDynamicDriver, 0)
                    ModuleCommon.ListOfTagsToAddDynamicDriver.Clear()
                End If
            End SyncLock
            If TagOnlyDynamicAddProcessNeeded Then
                Dim TagNames As New List(Of String)
                Dim GroupNames As New List(Of String)
                Dim ParameterTypes As New List(Of String)

                For Each strKeyOfSelectedTagForDriverInterfaceItem As String In strKeysOfTagToAddDynamicDriver
                    ReadItem = OASTags.GetTag_Parameter_ByFullTagPath(strKeyOfSelectedTagForDriverInterfaceItem, False, True)
                    If (ReadItem Is Nothing = False) AndAlso (ReadItem.ParameterSourceIsDriverInterface = True) AndAlso (ReadItem.EnableDriverInterfaceComm = True) Then
                        TagNames.Add(ReadItem.ParentTag.Name)   'Driver is addressed by Tag Name
                        GroupNames.Add(ReadItem.ParentTag.ReferencePath)
                        ParameterTypes.Add(ReadItem.ParameterType)
                    End If
                Next
                If TagNames.Count > 0 Then


                    If OASLogs.m_LogTransactionsDriverInterface = True Then
                        OASLogs.LogTransaction("ModuleCommon: CheckToAddItems: AddDynamicDriverInterfaceTags")
                    End If
                    OASDrivers.AddDriverInterfaceTags(TagNames.ToArray, GroupNames.ToArray, ParameterTypes.ToArray, False, "", True)
                End If
            End If
        Catch ex As Exception
            ' An exception ends the remaining stages of this call. The handshake reset below still
            ' runs afterwards.
            Console.WriteLine("OASProcess EXCEPTION: " & ex.Message & " | " & ex.GetType().Name)
            If OASLogs.m_LogErrors Then 'logging
                OASLogs.LogError("ModuleCommon: CheckToAddItems: Main Exception: " & ex.Message)
            End If
        End Try
        ' Ends the handshake even when no wait took place. Both request flags are cleared and
        ' m_Ev_ClntHstClr is set, releasing anything waiting on that event.
        ModuleCommon.ClientHostProcessRequestFlag = False
        ModuleCommon.OKToProcessClientHostRequestsFlag = False
        ModuleCommon.m_Ev_ClntHstClr.Set()
    End Sub
    ''' <summary>
    ''' Watchdog baselines and stall counters. A stall counter counts consecutive ticks on which a
    ''' worker's progress count has not changed since the last value seen.
    ''' </summary>
    Private Shared m_LastProcessValuesMasterCount As Integer
    Private Shared m_ThreadWatchCountProcessValuesMaster As Integer
    Private Shared m_ThreadWatchAlarms As Integer
    Private Shared m_ThreadWatchDataLogging As Integer
    Private Shared m_ThreadWatchDataLoggingConfigs As Integer
    Private Shared m_ThreadWatchRecipe As Integer

    Private Shared m_LastProcessAllClientRawValuesCount As Integer
    ''' <summary>
    ''' Per-worker "stall reported" flags. Each is set when a stall is logged and cleared, with a
    ''' Running or Stopped message, once the worker's count moves again or it is no longer expected
    ''' to run. Numbering: 1 ProcessValuesMaster, 2 remote SCADA hosting, 4 target OPC, 5 alarms, 6
    ''' data logging, 7 recipes, 8 data logging configs, 10 ProcessAllClientRawValues.
    ''' </summary>
    Private Shared m_SystemErrorServiceThread1 As Boolean
    Private Shared m_SystemErrorServiceThread2 As Boolean
    Private Shared m_SystemErrorServiceThread3 As Boolean
    Private Shared m_SystemErrorServiceThread4 As Boolean
    Private Shared m_SystemErrorServiceThread5 As Boolean
    Private Shared m_SystemErrorServiceThread6 As Boolean
    Private Shared m_SystemErrorServiceThread7 As Boolean
    Private Shared m_SystemErrorServiceThread8 As Boolean
    Private Shared m_SystemErrorServiceThread9 As Boolean
    Private Shared m_SystemErrorServiceThread10 As Boolean

    Private Shared m_ThreadWatchCountProcessAllClientRawValues As Int32
    ''' <summary>
    ''' Runs once per second from ThreadWatchDogTimer and ignores its state argument. For each
    ''' watched worker: if the count differs from the last value seen, the baseline is updated, the
    ''' stall counter is zeroed and a pending stall is closed with a Running message. If the count
    ''' is unchanged, the stall counter grows until a threshold, then the stall is logged with the
    ''' worker's last step markers. If the worker is not expected to run, the baseline is resynced
    ''' so old counts do not look like a stall later.
    ''' </summary>
    Private Shared Sub ThreadWatchDog(state As Object)
        Dim a As System.Text.StringBuilder
        If m_InThreadWatchDog = True Then Exit Sub
        m_InThreadWatchDog = True
        ' After Init has finished, the OAS.AdminSet file is reloaded on every tick for as long as
        ' it exists.
        If m_ProcessValuesMasterShouldBeRunning Then
            If IO.File.Exists(OASSystem.configFilesDir & Path.DirectorySeparatorChar & "OAS.AdminSet") Then
                OASSecurity.loadAdminSetFile()
            End If
        End If
        ThreadCountThreadWatchDog += 1

        ' One CSV line per tick, with fields separated by ModuleCommon.CSVDelimiter. The first
        ' pass in each local hour writes the column names; every other pass writes the counter
        ' values in the same column order.
        If ThreadLogging Then
            a = New System.Text.StringBuilder()

            If LastThreadCountHeaderHour <> DateTime.Now.Hour Then
                LastThreadCountHeaderHour = DateTime.Now.Hour
                a.AppendLine("DriverInterfacesAll" & ModuleCommon.CSVDelimiter &
                             "ProcessAllClientRawValues" & ModuleCommon.CSVDelimiter &
                             "ProcessClientTagValues" & ModuleCommon.CSVDelimiter &
                             "ProcessValuesMaster" & ModuleCommon.CSVDelimiter &
                             "ThreadWatchDog" & ModuleCommon.CSVDelimiter &
                             "ProcessOPCValues" & ModuleCommon.CSVDelimiter &
                             "ProcessValuesFromOPCSystemsData" & ModuleCommon.CSVDelimiter &
                             "ProcessValuesFromOASFramework45" & ModuleCommon.CSVDelimiter &
                             "ProcessValuesFromOPCSystemsDatabase" & ModuleCommon.CSVDelimiter &
                             "ProcessDataSourceFiles" & ModuleCommon.CSVDelimiter &
                             "ProcessRemoteSCADAHosting" & ModuleCommon.CSVDelimiter &
                             "ProcessTargetOPCMaster" & ModuleCommon.CSVDelimiter &
                             "ProcessAlarmsMaster" & ModuleCommon.CSVDelimiter &
                             "ProcessAlarmAcksToRemoveServices" & ModuleCommon.CSVDelimiter &
                             "ProcessDataLoggingMaster" & ModuleCommon.CSVDelimiter &
                             "ProcessDataLoggingConfigs" & ModuleCommon.CSVDelimiter &
                             "ProcessRecipeMaster" & ModuleCommon.CSVDelimiter &
                             "ProcessSocketCheck" & ModuleCommon.CSVDelimiter &
                             "ProcessLogs")
            Else
                a.Append(ThreadCountDriverInterfacesAll.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessAllClientRawValues.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessClientTagValues.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessValuesMaster.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountThreadWatchDog.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessOPCValues.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessValuesFromOPCSystemsData.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessValuesFromOASFramework45.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessValuesFromOPCSystemsDatabase.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessDataSourceFiles.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessRemoteSCADAHosting.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessTargetOPCMaster.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessAlarmsMaster.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessAlarmAcksToRemoteServices.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessDataLoggingMaster.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessDataLoggingConfigs.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessRecipeMaster.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessSocketCheck.ToString)
                a.Append(ModuleCommon.CSVDelimiter)
                a.Append(ThreadCountProcessLogs.ToString)
            End If

            OASLogs.LogCustomString("ThreadCounts_", a.ToString)


        End If


        ' ProcessValuesMaster is checked only after Init has finished and the runtime has started.
        ' In any other state its baseline is resynced in the Else branch.
        If m_ProcessValuesMasterShouldBeRunning And ModuleCommon.RuntimeStarted = True Then

            ' When Data Route was unlicensed before and the license now allows it, the flag is
            ' cleared so this runs only once. A "Data Route Licensed" alarm event is then queued
            ' under the DataRoute_NotLicensed name, stamped in UTC or local time according to
            ' TimeStampIsUTC.
            If ModuleCommon.PreviousRouteNotLicensed = True Then
                If OASLicense.DataRoute_License Then
                    ModuleCommon.PreviousRouteNotLicensed = False
                    Dim EventDateTime As DateTime
                    If ModuleCommon.TimeStampIsUTC = True Then
                        EventDateTime = DateTime.UtcNow
                    Else
                        EventDateTime = DateTime.Now
                    End If
                    Dim TempAlarm As New ClassAlarmToProcess("DataRoute_NotLicensed", "System", "System", 0, "Data Route Licensed", False, 0, EventDateTime, 0, False, False)
                    OASLogs.LogSystemError(0, False, "License", "Data Route", "License", 1, "Data Route is licensed", False, False, "")
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(TempAlarm)
                    End SyncLock
                End If

            End If
            If m_LastProcessValuesMasterCount <> ModuleCommon.m_ProcessValuesMasterCount Then
                m_LastProcessValuesMasterCount = ModuleCommon.m_ProcessValuesMasterCount
                m_ThreadWatchCountProcessValuesMaster = 0

                If m_SystemErrorServiceThread1 Then
                    m_SystemErrorServiceThread1 = False
                    OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread is Running", False, False, "")
                End If
            Else
                ' The stall counter starts at 0 and is tested before it is incremented. The first
                ' report therefore comes on the 12th consecutive tick without progress, about 12
                ' seconds. After that, the report and log flush repeat on every tick until the
                ' count moves, because the counter is no longer incremented.
                If m_ThreadWatchCountProcessValuesMaster > 10 Then
                    ' A last step of 1000 or 39 produces no report, though the stall flag is still
                    ' set and the logs are flushed. For steps 15 to 18, the report adds the marker
                    ' of the routine that step was in: CheckToAddItems for 15, ProcessValues for
                    ' 16, event tags for 17 and chart-point refresh for 18.
                    If ModuleCommon.m_LastIndexInProcessValuesMaster <> 1000 Then
                        If ModuleCommon.m_LastIndexInProcessValuesMaster = 17 Then
                            OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and ProcessEventTag Step : " & OASEventTags.m_LastIndexInProcessEventTags.ToString, False, False, "", New StackFrame(0, True))
                        ElseIf ModuleCommon.m_LastIndexInProcessValuesMaster = 16 Then
                            ' Under ProcessValues, step 29 adds its own sub-marker, plus the
                            ' write-value index when that sub-marker is 11. Steps 23 and 26 add
                            ' their own sub-markers, and any other step adds only the
                            ' ProcessValues step.
                            If ModuleCommon.m_LastIndexInProcessValues = 29 Then
                                If ModuleCommon.m_LastIndexInProcessValuesStep29 = 11 Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and ProcessValues Step : " & ModuleCommon.m_LastIndexInProcessValues.ToString & " and m_LastIndexInProcessValuesStep29 : " & ModuleCommon.m_LastIndexInProcessValuesStep29.ToString & " m_WriteTag_Parameter_Value_Index : " & OASWriteTagValues.m_WriteTag_Parameter_Value_Index.ToString, False, False, "", New StackFrame(0, True))
                                Else
                                    OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and ProcessValues Step : " & ModuleCommon.m_LastIndexInProcessValues.ToString & " and m_LastIndexInProcessValuesStep29 : " & ModuleCommon.m_LastIndexInProcessValuesStep29.ToString, False, False, "", New StackFrame(0, True))
                                End If
                            ElseIf ModuleCommon.m_LastIndexInProcessValues = 23 Then
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and ProcessValues Step : " & ModuleCommon.m_LastIndexInProcessValues.ToString & " and m_LastIndexInProcessValuesStep23 : " & ModuleCommon.m_LastIndexInProcessValuesStep23.ToString, False, False, "", New StackFrame(0, True))
                            ElseIf ModuleCommon.m_LastIndexInProcessValues = 26 Then
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and ProcessValues Step : " & ModuleCommon.m_LastIndexInProcessValues.ToString & " and m_LastIndexInProcessValuesStep26 : " & ModuleCommon.m_LastIndexInProcessValuesStep26.ToString, False, False, "", New StackFrame(0, True))
                            Else
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and ProcessValues Step : " & ModuleCommon.m_LastIndexInProcessValues.ToString, False, False, "", New StackFrame(0, True))
                            End If
                        ElseIf ModuleCommon.m_LastIndexInProcessValuesMaster = 18 Then
                            ' When the chart refresh stopped at step 15 or 100, the trend point
                            ' group name step is added as well.
                            If ModuleCommon.m_LastIndexInCheckChartPointsRefresh = 15 Or ModuleCommon.m_LastIndexInCheckChartPointsRefresh = 100 Then
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and CheckChartPointsRefresh Step : " & ModuleCommon.m_LastIndexInCheckChartPointsRefresh.ToString & " and GetTrendPointGroupNames Step : " & ModuleCommon.m_LastIndexInGetTrendPointGroupNames.ToString, False, False, "", New StackFrame(0, True))
                            Else
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and CheckChartPointsRefresh Step : " & ModuleCommon.m_LastIndexInCheckChartPointsRefresh.ToString, False, False, "", New StackFrame(0, True))
                            End If
                        ElseIf ModuleCommon.m_LastIndexInProcessValuesMaster <> 39 Then
                            If ModuleCommon.m_LastIndexInProcessValuesMaster = 15 Then
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString & " and CheckAddTagsIndex: " & m_LastIndexInCheckAddItems.ToString, False, False, "", New StackFrame(0, True))
                            Else
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread Stopped with Last Step at " & ModuleCommon.m_LastIndexInProcessValuesMaster.ToString, False, False, "", New StackFrame(0, True))
                            End If
                        End If
                    End If
                    ' The flag lets the next change of the count log the Running recovery message.
                    m_SystemErrorServiceThread1 = True
                    OASLogs.ProcessLogs(Nothing)
                Else
                    m_ThreadWatchCountProcessValuesMaster += 1
                End If
            End If
        Else
            ' Resyncing the baseline and zeroing the stall counter means that when monitoring
            ' resumes, the first comparison is against a fresh count. A pending stall is closed
            ' with an "is Stopped" message.
            m_LastProcessValuesMasterCount = ModuleCommon.m_ProcessValuesMasterCount
            m_ThreadWatchCountProcessValuesMaster = 0
            If m_SystemErrorServiceThread1 Then
                m_SystemErrorServiceThread1 = False
                OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessValuesMaster", 1, "ProcessValuesMaster Thread is Stopped", False, False, "")
            End If
        End If

        ' Remote SCADA hosting is checked on every tick with no should-be-running gate. Its
        ' baseline and stall counter live in OASLDC, and it uses the same 12-tick threshold with a
        ' repeated report.
        If OASLDC.m_LastProcessRemoteSCADAHostingCount <> OASLDC.m_ProcessRemoteSCADAHostingCount Then
            OASLDC.m_LastProcessRemoteSCADAHostingCount = OASLDC.m_ProcessRemoteSCADAHostingCount
            OASLDC.m_ThreadWatchProcessRemoteSCADAHosting = 0

            If m_SystemErrorServiceThread2 Then
                m_SystemErrorServiceThread2 = False
                OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessRemoteSCADAHosting", 1, "ProcessRemoteSCADAHosting Thread is Running", False, False, "")
            End If
        Else
            If OASLDC.m_ThreadWatchProcessRemoteSCADAHosting > 10 Then
                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessRemoteSCADAHosting", 1, "ProcessRemoteSCADAHosting Thread Stopped", False, False, "", New StackFrame(0, True))
                m_SystemErrorServiceThread2 = True
                OASLogs.ProcessLogs(Nothing)
            Else
                OASLDC.m_ThreadWatchProcessRemoteSCADAHosting += 1
            End If
        End If

        ' Target OPC follows the same pattern, gated by m_ProcessTargetOPCShouldBeRunning, with
        ' its counters kept in OASTarget.
        If OASTarget.m_ProcessTargetOPCShouldBeRunning Then
            If OASTarget.m_LastProcessTargetOPCCount <> OASTarget.m_ProcessTargetOPCCount Then
                OASTarget.m_LastProcessTargetOPCCount = OASTarget.m_ProcessTargetOPCCount
                OASTarget.m_ThreadWatchProcessTargetOPC = 0
                If m_SystemErrorServiceThread4 Then
                    m_SystemErrorServiceThread4 = False
                    OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessTargetOPC", 1, "ProcessTargetOPC Thread is Running", False, False, "")
                End If
            Else
                If OASTarget.m_ThreadWatchProcessTargetOPC > 10 Then
                    OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessTargetOPC", 1, "ProcessTargetOPC Thread Stopped", False, False, "", New StackFrame(0, True))
                    m_SystemErrorServiceThread4 = True
                    OASLogs.ProcessLogs(Nothing)
                Else
                    OASTarget.m_ThreadWatchProcessTargetOPC += 1
                End If
            End If
        Else
            OASTarget.m_LastProcessTargetOPCCount = OASTarget.m_ProcessTargetOPCCount
            OASTarget.m_ThreadWatchProcessTargetOPC = 0
            If m_SystemErrorServiceThread4 Then
                m_SystemErrorServiceThread4 = False
                OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessTargetOPC", 1, "ProcessTargetOPC Thread is Stopped", False, False, "")
            End If

        End If

        ' Alarms are watched only once the alarm count is above zero. Until then, and whenever
        ' alarms should not be running, the baseline is just resynced.
        If OASAlarms.m_ProcessAlarmsShouldBeRunning And OASAlarms.m_ProcessAlarmsCount > 0 Then
            If OASAlarms.m_LastProcessAlarmsCount <> OASAlarms.m_ProcessAlarmsCount Then
                OASAlarms.m_LastProcessAlarmsCount = OASAlarms.m_ProcessAlarmsCount
                m_ThreadWatchAlarms = 0

                If m_SystemErrorServiceThread5 Then
                    m_SystemErrorServiceThread5 = False
                    OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessAlarms", 1, "ProcessAlarms Thread is Running", False, False, "")
                End If
            Else
                If m_ThreadWatchAlarms > 10 Then
                    ' Extra detail in alarm stall reports: step 7 adds the broadcast step, and
                    ' also the broadcast-data step when that step is 16. Step 131 adds the
                    ' alarm-notification sub-step, and step 1005 adds the alarm-logging sub-step
                    ' kept in OASAlarmLog.
                    If OASAlarms.m_LastProcessAlarmCountStep = 7 Then
                        If OASAlarms.m_LastProcessAlarmBroadcastsStep = 16 Then
                            OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessAlarms", 1, "ProcessAlarms Thread Stopped with Last Step at " & OASAlarms.m_LastProcessAlarmCountStep.ToString & " m_LastProcessAlarmBroadcastsStep: " & OASAlarms.m_LastProcessAlarmBroadcastsStep.ToString & " m_LastBroadcastAlarmDataStep: " & OASAlarms.m_LastBroadcastAlarmDataStep.ToString, False, False, "", New StackFrame(0, True))
                        Else
                            OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessAlarms", 1, "ProcessAlarms Thread Stopped with Last Step at " & OASAlarms.m_LastProcessAlarmCountStep.ToString & " m_LastProcessAlarmBroadcastsStep: " & OASAlarms.m_LastProcessAlarmBroadcastsStep.ToString, False, False, "", New StackFrame(0, True))
                        End If
                    ElseIf OASAlarms.m_LastProcessAlarmCountStep = 131 Then
                        OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessAlarms", 1, "ProcessAlarms Thread Stopped with Last Step at " & OASAlarms.m_LastProcessAlarmCountStep.ToString & " Alarm Notification Process Values Step: " & OASAlarms.m_LastProcessAlarmCountStep131Step.ToString, False, False, "", New StackFrame(0, True))
                    ElseIf OASAlarms.m_LastProcessAlarmCountStep = 1005 Then
                        OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessAlarms", 1, "ProcessAlarms Thread Stopped with Last Step at " & OASAlarms.m_LastProcessAlarmCountStep.ToString & " Alarm Logging Process Values Step: " & OASAlarmLog.m_LastProcessAlarmCountStep1005Step.ToString, False, False, "", New StackFrame(0, True))
                    Else
                        OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessAlarms", 1, "ProcessAlarms Thread Stopped with Last Step at " & OASAlarms.m_LastProcessAlarmCountStep.ToString, False, False, "", New StackFrame(0, True))
                    End If

                    m_SystemErrorServiceThread5 = True
                    OASLogs.ProcessLogs(Nothing)
                Else
                    m_ThreadWatchAlarms += 1
                End If
            End If
        Else
            OASAlarms.m_LastProcessAlarmsCount = OASAlarms.m_ProcessAlarmsCount
            m_ThreadWatchAlarms = 0
            If m_SystemErrorServiceThread5 Then
                m_SystemErrorServiceThread5 = False
                OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessAlarms", 1, "ProcessAlarms Thread is Stopped", False, False, "")
            End If
        End If

        If OASDataLog.m_ProcessDataLoggingShouldBeRunning = True Then
            If OASDataLog.m_LastProcessDataLoggingCount <> OASDataLog.m_ProcessDataLoggingCount Then
                OASDataLog.m_LastProcessDataLoggingCount = OASDataLog.m_ProcessDataLoggingCount
                m_ThreadWatchDataLogging = 0

                If m_SystemErrorServiceThread6 Then
                    m_SystemErrorServiceThread6 = False
                    OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessDataLogging", 1, "ProcessDataLogging Thread is Running", False, False, "")
                End If
            Else
                ' Data logging gets a longer threshold. With more than 50 unchanged ticks
                ' required, the first report comes on the 52nd, about 52 seconds. The
                ' m_SystemErrorServiceThread6 check makes it report only once per stall, and this
                ' path does not flush the logs.
                If m_ThreadWatchDataLogging > 50 Then
                    If m_SystemErrorServiceThread6 = False Then
                        ' For step 250914, the report adds the data-change step and the logging
                        ' group name, and also the send-log step when the data-change step is 28.
                        ' Any other step is reported on its own.
                        If OASDataLog.m_LastProcessDataLoggingStep = 250914 Then
                            If OASDataLog.m_LastProcessDataChangeValuesStep = 28 Then
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessDataLogging", 1, "ProcessDataLogging Thread Stopped at step: " & OASDataLog.m_LastProcessDataLoggingStep.ToString & " Process Data Change Values Step: " & OASDataLog.m_LastProcessDataChangeValuesStep.ToString & " LastSendLogDataStep: " & OASDataLog.m_LastSendLogDataStep.ToString & " Logging Group: " & OASDataLog.m_LastProcessDataChangeValuesName, False, False, "", New StackFrame(0, True))
                            Else
                                OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessDataLogging", 1, "ProcessDataLogging Thread Stopped at step: " & OASDataLog.m_LastProcessDataLoggingStep.ToString & " Process Data Change Values Step: " & OASDataLog.m_LastProcessDataChangeValuesStep.ToString & " Logging Group: " & OASDataLog.m_LastProcessDataChangeValuesName, False, False, "", New StackFrame(0, True))
                            End If
                        Else
                            OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessDataLogging", 1, "ProcessDataLogging Thread Stopped at step: " & OASDataLog.m_LastProcessDataLoggingStep.ToString, False, False, "", New StackFrame(0, True))
                        End If
                        m_SystemErrorServiceThread6 = True
                    End If

                Else
                    m_ThreadWatchDataLogging += 1
                End If
            End If
        Else
            OASDataLog.m_LastProcessDataLoggingCount = OASDataLog.m_ProcessDataLoggingCount
            m_ThreadWatchDataLogging = 0
            If m_SystemErrorServiceThread6 Then
                m_SystemErrorServiceThread6 = False
                OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessDataLogging", 1, "ProcessDataLogging Thread is Stopped", False, False, "")
            End If
        End If
        ' Data logging configs use the same 50-tick threshold as data logging. Like the 10-tick
        ' workers, however, they re-report and flush on every tick while stalled.
        If OASDataLog.m_ProcessDataLoggingConfigsShouldBeRunning = True Then
            If OASDataLog.m_LastProcessDataLoggingConfigsCount <> OASDataLog.m_ProcessDataLoggingConfigsCount Then
                OASDataLog.m_LastProcessDataLoggingConfigsCount = OASDataLog.m_ProcessDataLoggingConfigsCount
                m_ThreadWatchDataLoggingConfigs = 0

                If m_SystemErrorServiceThread8 Then
                    m_SystemErrorServiceThread8 = False
                    OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessDataLoggingConfigs", 1, "ProcessDataLoggingConfigs Thread is Running", False, False, "")
                End If
            Else
                If m_ThreadWatchDataLoggingConfigs > 50 Then
                    OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessDataLoggingConfigs", 1, "ProcessDataLoggingConfigs Thread Stopped at step: " & OASDataLog.m_LastProcessDataLoggingConfigsStep.ToString, False, False, "", New StackFrame(0, True))
                    m_SystemErrorServiceThread8 = True
                    OASLogs.ProcessLogs(Nothing)
                Else
                    m_ThreadWatchDataLoggingConfigs += 1
                End If
            End If
        Else
            OASDataLog.m_LastProcessDataLoggingConfigsCount = OASDataLog.m_ProcessDataLoggingConfigsCount
            m_ThreadWatchDataLoggingConfigs = 0
            If m_SystemErrorServiceThread8 Then
                m_SystemErrorServiceThread8 = False
                OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessDataLoggingConfigs", 1, "ProcessDataLoggingConfigs Thread is Stopped", False, False, "")
            End If
        End If

        ' Recipes follow the 10-tick pattern, gated by m_ProcessRecipeShouldBeRunning.
        If OASRecipes.m_ProcessRecipeShouldBeRunning = True Then
            If OASRecipes.m_LastProcessRecipeCount <> OASRecipes.m_ProcessRecipeCount Then
                OASRecipes.m_LastProcessRecipeCount = OASRecipes.m_ProcessRecipeCount
                m_ThreadWatchRecipe = 0

                If m_SystemErrorServiceThread7 Then
                    m_SystemErrorServiceThread7 = False
                    OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessRecipe", 1, "ProcessRecipe Thread is Running", False, False, "")
                End If
            Else
                If m_ThreadWatchRecipe > 10 Then
                    OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessRecipe", 1, "ProcessRecipe Thread Stopped", False, False, "", New StackFrame(0, True))
                    m_SystemErrorServiceThread7 = True
                    OASLogs.ProcessLogs(Nothing)
                Else
                    m_ThreadWatchRecipe += 1
                End If
            End If
        Else
            OASRecipes.m_LastProcessRecipeCount = OASRecipes.m_ProcessRecipeCount
            m_ThreadWatchRecipe = 0
            If m_SystemErrorServiceThread7 Then
                m_SystemErrorServiceThread7 = False
                OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessRecipe", 1, "ProcessRecipe Thread is Stopped", False, False, "")
            End If
        End If


        ' ProcessAllClientRawValues is checked on every tick with no should-be-running gate. A
        ' changed count resets the stall counter and closes a pending stall, with a transaction
        ' entry when runtime transaction logging is on.
        If m_LastProcessAllClientRawValuesCount <> ModuleCommon.m_ProcessAllClientRawValuesCount Then
            m_LastProcessAllClientRawValuesCount = ModuleCommon.m_ProcessAllClientRawValuesCount
            m_ThreadWatchCountProcessAllClientRawValues = 0

            If m_SystemErrorServiceThread10 Then
                m_SystemErrorServiceThread10 = False
                OASLogs.LogSystemError(0, False, "Service", "Thread", "ProcessAllClientRawValues", 1, "ProcessAllClientRawValues Thread is Running", False, False, "")
                If OASLogs.m_LogTransactionsSystemRuntime = True Then
                    OASLogs.LogTransaction("ProcessAllClientRawValues Thread is Running.")
                End If
            End If
        Else
            ' Here the counter is incremented before the test, so the first report comes on the
            ' 11th unchanged tick. Setting DisableThreadReportingProcessAllClientRawValues freezes
            ' the counter and suppresses reporting.
            If ModuleCommon.DisableThreadReportingProcessAllClientRawValues = False Then
                m_ThreadWatchCountProcessAllClientRawValues += 1
                If m_ThreadWatchCountProcessAllClientRawValues > 10 Then
                    If m_SystemErrorServiceThread10 = False Then
                        ' The step at the moment of the stall is saved, and the stall is reported
                        ' only once. While it lasts, each later change of
                        ' LastProcessAllClientRawValuesStep is logged as a transaction. For
                        ' example, moving from 12 to 13 logs "moved to new step 13".
                        OASClientTags.m_LastProcessAllClientRawValuesStep_WhenThreadStopped = OASClientTags.LastProcessAllClientRawValuesStep

                        OASLogs.LogSystemErrorWithStack(0, True, "Service", "Thread", "ProcessAllClientRawValues", 1, "ProcessAllClientRawValues Thread Stopped at " & OASClientTags.m_LastProcessAllClientRawValuesStep_WhenThreadStopped.ToString, False, False, "", New StackFrame(0, True))
                        m_SystemErrorServiceThread10 = True
                        If OASLogs.m_LogTransactionsSystemRuntime = True Then
                            OASLogs.LogTransaction("*** ProcessAllClientRawValues Thread Stopped at " & OASClientTags.m_LastProcessAllClientRawValuesStep_WhenThreadStopped.ToString)
                        End If
                    Else
                        If OASClientTags.m_LastProcessAllClientRawValuesStep_WhenThreadStopped <> OASClientTags.LastProcessAllClientRawValuesStep Then
                            OASClientTags.m_LastProcessAllClientRawValuesStep_WhenThreadStopped = OASClientTags.LastProcessAllClientRawValuesStep
                            If OASLogs.m_LogTransactionsSystemRuntime = True Then
                                OASLogs.LogTransaction("ProcessAllClientRawValues Thread moved to new step " & OASClientTags.m_LastProcessAllClientRawValuesStep_WhenThreadStopped.ToString)
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Retain snapshots run only when m_EnableAllInProcessValuesMaster is True, and at most
        ' once per UTC hour. m_LastStoreRetainHour records the hour already handled, so only the
        ' first tick of a new hour enters this block. Values, times and counts, totals, trends and
        ' alarms each use the same scheme with their own frequency in hours; a frequency of 0 or
        ' less turns that kind off.
        If ModuleCommon.m_EnableAllInProcessValuesMaster = True Then
            Dim CheckDateTime As DateTime = DateTime.UtcNow
            If CheckDateTime.Hour <> ModuleCommon.m_LastStoreRetainHour Then
                ' Example with frequency 4 and last time 08:00: at 12:00:01, 08:00+5h=13:00 is not
                ' past and 08:00-4h=04:00 is not ahead, so there is no realignment. 08:00+4h=12:00
                ' is past, so values are stored and the last time becomes 12:00. At 13:00:01
                ' nothing happens, because 16:00 is not yet reached. A last time more than one
                ' period plus an hour behind, or more than one period ahead, is first recomputed
                ' from now with GetBaseDate, which takes the period in milliseconds (4 h =
                ' 14,400,000).
                If OASRetainValues.RetainValuesFrequency > 0 Then
                    'we always want to run at the frequency at 0 minutes and 0 seconds of the new hour
                    If OASRetainValues.m_RetainValuesFrequencyLastTime.AddHours(OASRetainValues.RetainValuesFrequency + 1) < CheckDateTime Then  'the adding of 1 hour should only be done in a clock time change ahead
                        OASRetainValues.m_RetainValuesFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASRetainValues.RetainValuesFrequency * 3600 * 1000)
                    ElseIf OASRetainValues.m_RetainValuesFrequencyLastTime.AddHours(-OASRetainValues.RetainValuesFrequency) > CheckDateTime Then 'the subtracting of 1 hour should only be done in a clock time change back
                        OASRetainValues.m_RetainValuesFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASRetainValues.RetainValuesFrequency * 3600 * 1000)
                    End If
                    'when we have reached the next storage time
                    If OASRetainValues.m_RetainValuesFrequencyLastTime.AddHours(OASRetainValues.RetainValuesFrequency) < CheckDateTime Then
                        'store the values
                        OASRetainValues.StoreRealTimeValues()
                        ' Increment the last store time since we have passed the saved time value
                        OASRetainValues.m_RetainValuesFrequencyLastTime = OASRetainValues.m_RetainValuesFrequencyLastTime.AddHours(OASRetainValues.RetainValuesFrequency)
                    End If
                End If

                ' Time-on and count values follow the same realign, compare and advance steps,
                ' with their own frequency and last time.
                If OASTimeOnAndCounts.RetainTimeOnAndCountFrequency > 0 Then
                    'we always want to run at the frequency at 0 minutes and 0 seconds of the new hour
                    If OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime.AddHours(OASTimeOnAndCounts.RetainTimeOnAndCountFrequency + 1) < CheckDateTime Then  'the adding of 1 hour should only be done in a clock time change ahead
                        OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASTimeOnAndCounts.RetainTimeOnAndCountFrequency * 3600 * 1000)
                    ElseIf OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime.AddHours(-OASTimeOnAndCounts.RetainTimeOnAndCountFrequency) > CheckDateTime Then 'the subtracting of 1 hour should only be done in a clock time change back
                        OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASTimeOnAndCounts.RetainTimeOnAndCountFrequency * 3600 * 1000)
                    End If
                    'when we have reached the next storage time
                    If OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime.AddHours(OASTimeOnAndCounts.RetainTimeOnAndCountFrequency) < CheckDateTime Then
                        'store the values
                        OASTimeOnAndCounts.StoreTimeAndCounts()

                        ' Increment the last store time since we have passed the saved time value
                        OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime = OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime.AddHours(OASTimeOnAndCounts.RetainTimeOnAndCountFrequency)
                    End If
                End If

                ' Totals follow the same scheme.
                If OASTotals.RetainTotalsFrequency > 0 Then
                    'we always want to run at the frequency at 0 minutes and 0 seconds of the new hour
                    If OASTotals.m_RetainTotalsFrequencyLastTime.AddHours(OASTotals.RetainTotalsFrequency + 1) < CheckDateTime Then  'the adding of 1 hour should only be done in a clock time change ahead
                        OASTotals.m_RetainTotalsFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASTotals.RetainTotalsFrequency * 3600 * 1000)
                    ElseIf OASTotals.m_RetainTotalsFrequencyLastTime.AddHours(-OASTotals.RetainTotalsFrequency) > CheckDateTime Then 'the subtracting of 1 hour should only be done in a clock time change back
                        OASTotals.m_RetainTotalsFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASTotals.RetainTotalsFrequency * 3600 * 1000)
                    End If
                    'when we have reached the next storage time
                    If OASTotals.m_RetainTotalsFrequencyLastTime.AddHours(OASTotals.RetainTotalsFrequency) < CheckDateTime Then
                        'store the values
                        OASTotals.StoreTotals()

                        ' Increment the last store time since we have passed the saved time value
                        OASTotals.m_RetainTotalsFrequencyLastTime = OASTotals.m_RetainTotalsFrequencyLastTime.AddHours(OASTotals.RetainTotalsFrequency)
                    End If
                End If

                ' Real-time trends follow the same scheme.
                If OASTrends.RetainTrendsFrequency > 0 Then
                    'we always want to run at the frequency at 0 minutes and 0 seconds of the new hour
                    If OASTrends.m_RetainTrendsFrequencyLastTime.AddHours(OASTrends.RetainTrendsFrequency + 1) < CheckDateTime Then  'the adding of 1 hour should only be done in a clock time change ahead
                        OASTrends.m_RetainTrendsFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASTrends.RetainTrendsFrequency * 3600 * 1000)
                    ElseIf OASTrends.m_RetainTrendsFrequencyLastTime.AddHours(-OASTrends.RetainTrendsFrequency) > CheckDateTime Then 'the subtracting of 1 hour should only be done in a clock time change back
                        OASTrends.m_RetainTrendsFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASTrends.RetainTrendsFrequency * 3600 * 1000)
                    End If
                    'when we have reached the next storage time
                    If OASTrends.m_RetainTrendsFrequencyLastTime.AddHours(OASTrends.RetainTrendsFrequency) < CheckDateTime Then
                        'store the values
                        OASTrends.StoreRealTimeTrends()

                        ' Increment the last store time since we have passed the saved time value
                        OASTrends.m_RetainTrendsFrequencyLastTime = OASTrends.m_RetainTrendsFrequencyLastTime.AddHours(OASTrends.RetainTrendsFrequency)
                    End If
                End If


                ' Real-time alarms follow the same scheme.
                If OASAlarms.RetainAlarmsFrequency > 0 Then
                    'we always want to run at the frequency at 0 minutes and 0 seconds of the new hour
                    If OASAlarms.m_RetainAlarmsFrequencyLastTime.AddHours(OASAlarms.RetainAlarmsFrequency + 1) < CheckDateTime Then  'the adding of 1 hour should only be done in a clock time change ahead
                        OASAlarms.m_RetainAlarmsFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASAlarms.RetainAlarmsFrequency * 3600 * 1000)
                    ElseIf OASAlarms.m_RetainAlarmsFrequencyLastTime.AddHours(-OASAlarms.RetainAlarmsFrequency) > CheckDateTime Then 'the subtracting of 1 hour should only be done in a clock time change back
                        OASAlarms.m_RetainAlarmsFrequencyLastTime = ModuleCommon.GetBaseDate(CheckDateTime, OASAlarms.RetainAlarmsFrequency * 3600 * 1000)
                    End If
                    'when we have reached the next storage time
                    If OASAlarms.m_RetainAlarmsFrequencyLastTime.AddHours(OASAlarms.RetainAlarmsFrequency) < CheckDateTime Then
                        'store the values
                        OASAlarms.StoreRealTimeAlarms()

                        ' Increment the last store time since we have passed the saved time value
                        OASAlarms.m_RetainAlarmsFrequencyLastTime = OASAlarms.m_RetainAlarmsFrequencyLastTime.AddHours(OASAlarms.RetainAlarmsFrequency)
                    End If
                End If
                ' Recorded after all five kinds are checked. A kind that is not due at this hour
                ' change waits for the next one, since no other tick within the hour enters the
                ' block.
                ModuleCommon.m_LastStoreRetainHour = CheckDateTime.Hour
            End If
        End If
        ' Clears the re-entry guard so the next tick runs a full pass.
        m_InThreadWatchDog = False
    End Sub

End Class
