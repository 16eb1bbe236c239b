' Loads the persisted service options into shared state and returns a status array. The code picks
' one options file: the config files folder first, then the base directory, then, on Windows only,
' a legacy system-profile folder, and finally the base directory's "OPCSystems.options". That file
' holds an Integer version followed by BinaryFormatter values. Each value is read only when the
' version is high enough, and is assigned to fields of this class and of OASLogs, OASSecurity,
' OASUDPReceive and AuditOptions, with clamps and defaults applied as it goes. After reading, the
' code raises pending-update flags and runs directory checks. Progress goes to the tracking queue,
' and the SystemErrorLoadOptions01/02 flags make the recovery notices one-shot.
#Region "Imports"
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports Google.Protobuf.WellKnownTypes

#End Region

Partial Friend Class OASOptions

#Region "Local Options"

#Region "Local Load Options"


    ''' <summary>
    ''' Loads the options from the OPCSystem.options (or OPCSystem64.options file)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function localLoadOptions() As String()
        ' Sized for the error reply {"Error", message}. Only the success path shrinks it to the
        ' single element {"Success"}, so callers can tell the outcomes apart by the first element
        ' or by the length.
        Dim strReply(1) As String

        ' Tracking entries are queued only while m_OptionsTracking is on, and each enqueue takes a
        ' lock on the queue; the same pattern repeats at every step below. This first enqueue sits
        ' before the outer Try, so an exception raised here reaches the caller instead of
        ' producing an "Error" reply.
        If m_OptionsTracking Then
            SyncLock m_OptionsTrackingQueue
                m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Begin", "Load Options Started", 1, False, False, ""))
            End SyncLock
        End If


        ' The outer Try returns {"Error", "Error loading options"} for anything that escapes the
        ' inner handler at the end of the method, including exceptions raised while that handler
        ' is itself logging and building its reply.
        Try
            ' As reference-type locals, fin and NodeFile start as Nothing. The IsNot Nothing
            ' checks before Close depend on this when the open or the node file read never
            ' happened.
            Dim fin As FileStream
            Dim NodeFile As StreamReader

            Try
                ' UpgradeFormat1 can become True only on Windows, because OldSystemDirectory stays
                ' empty on other systems and the legacy check below is never reached there.
                Dim UpgradeFormat1 As Boolean = False
                Dim OldSystemDirectory As String = ""
                If WinOS = True Then
                    If m_OptionsTracking Then
                        SyncLock m_OptionsTrackingQueue
                            m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Windows", "Operating System is Windows", 1, False, False, ""))
                        End SyncLock
                    End If
                    ' With a system directory of "C:\Windows\System32", this builds
                    ' "C:\Windows\System32\config\systemprofile\AppData\Local\" followed by
                    ' OEM_AppData_Folder. This is the folder searched for the legacy
                    ' "OPCSystems.options" file.
                    OldSystemDirectory = Environment.SystemDirectory & Path.DirectorySeparatorChar & "config" & Path.DirectorySeparatorChar & "systemprofile" & Path.DirectorySeparatorChar & "AppData" & Path.DirectorySeparatorChar & "Local" & Path.DirectorySeparatorChar & OEM_AppData_Folder
                Else
                    If m_OptionsTracking Then
                        SyncLock m_OptionsTrackingQueue
                            m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Windows", "*** Operating System is Not Windows ***", 1, False, False, ""))
                        End SyncLock
                    End If
                End If

                ' The two flags and UpgradeFormat1 decide the source file, in this priority:
                ' configFilesDir, then baseDir, then the legacy folder. On non-Windows systems no
                ' existence checks run, and ConfigBaseDirectoryPresent is simply forced True.
                Dim ConfigFilesPresent As Boolean = False
                Dim ConfigBaseDirectoryPresent As Boolean = False
                If WinOS = True Then
                    If m_OptionsTracking Then
                        SyncLock m_OptionsTrackingQueue
                            m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Common App Data Path", "Common App Data Path: " & configFilesDir, 1, False, False, ""))
                        End SyncLock
                    End If
                    ' Both the folder and the file inside it must exist; if either check fails,
                    ' ConfigFilesPresent stays False and the search moves on to baseDir.
                    If Directory.Exists(configFilesDir) = True Then
                        If File.Exists(configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile) = True Then
                            ConfigFilesPresent = True
                        End If
                    End If

                    ' A missing file is logged on every call and sets SystemErrorLoadOptions01. A
                    ' found file is logged only on the first call after a missing one, and then
                    ' the flag is cleared, so a file that comes back gives exactly one notice.
                    If ConfigFilesPresent = False Then
                        LogSystemErrorWithStack(0, True, "Service", "Options", "Load", 1, "The " & OEM_OptionsFile & " file was not found in " & configFilesDir, False, False, "", New StackFrame(0, True))
                        SystemErrorLoadOptions01 = True
                    Else
                        If SystemErrorLoadOptions01 = True Then
                            SystemErrorLoadOptions01 = False
                            LogSystemError(0, False, "Service", "Options", "Load", 1, "The " & OEM_OptionsFile & " file was found in " & configFilesDir, False, False, "")
                        End If
                    End If

                    If ConfigFilesPresent = False Then
                        ' baseDir is joined directly to file names, so it carries a trailing
                        ' separator, and Remove drops that last character for the folder check.
                        ' For example "C:\App\" becomes "C:\App", and the file probed is then
                        ' "C:\App\" & OEM_OptionsFile.
                        If Directory.Exists(baseDir.Remove(baseDir.Length - 1)) = True Then
                            If File.Exists(baseDir & OEM_OptionsFile) = True Then
                                ConfigBaseDirectoryPresent = True
                            End If
                        End If

                        ' The legacy folder is probed only when neither newer location holds the
                        ' options file. It looks for the fixed name "OPCSystems.options" rather
                        ' than OEM_OptionsFile.
                        If ConfigBaseDirectoryPresent = False Then
                            If Directory.Exists(OldSystemDirectory) Then
                                If File.Exists(OldSystemDirectory & Path.DirectorySeparatorChar & "OPCSystems.options") = True Then
                                    UpgradeFormat1 = True
                                End If
                            End If
                        End If

                    End If

                Else
                    ' On non-Windows systems this skips every check. The branch below then opens
                    ' configFilesDir's options file directly, and the FileStream throws if it is
                    ' absent.
                    ConfigBaseDirectoryPresent = True
                End If

                ' This is set later when the file predates version 52, which triggers
                ' localLoadAllowedTimeFrameAndSampleRates after reading. It stays False if reading
                ' fails before that point.
                Dim loadDefaultTagConfig As Boolean = False
                ' This Try covers the open and every read. If a read fails, values read before the
                ' failure keep their new contents, later ones keep their previous values, the
                ' failure is only recorded in the tracking queue, and the post-load steps after
                ' this Try still run and report Success.
                Try
                    ' Exactly one branch opens fin. For example, on Windows with no file in
                    ' configFilesDir but one in baseDir, the second branch opens baseDir &
                    ' OEM_OptionsFile.
                    If ConfigFilesPresent = True Then
                        If m_OptionsTracking Then
                            SyncLock m_OptionsTrackingQueue
                                m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Loading from", "Loading Options from " & configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile, 1, False, False, ""))
                            End SyncLock
                        End If
                        If m_LogTransactionsOptionsConfig = True Then
                            LogTransaction("Loading Options from " & configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile)
                        End If
                        fin = New FileStream(configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile, FileMode.Open)
                    ElseIf ConfigBaseDirectoryPresent = True Then
                        If WinOS = True Then
                            If m_OptionsTracking Then
                                SyncLock m_OptionsTrackingQueue
                                    m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Loading from", "Loading Options from " & baseDir & OEM_OptionsFile, 1, False, False, ""))
                                End SyncLock
                            End If
                            If m_LogTransactionsOptionsConfig = True Then
                                LogTransaction("Loading Options from " & baseDir & OEM_OptionsFile)
                            End If
                            fin = New FileStream(baseDir & OEM_OptionsFile, FileMode.Open)
                        Else
                            If m_OptionsTracking Then
                                SyncLock m_OptionsTrackingQueue
                                    m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Loading from", "Loading Options from " & configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile, 1, False, False, ""))
                                End SyncLock
                            End If
                            If m_LogTransactionsOptionsConfig = True Then
                                LogTransaction("Loading Options from " & configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile)
                            End If
                            fin = New FileStream(configFilesDir & Path.DirectorySeparatorChar & OEM_OptionsFile, FileMode.Open)
                        End If
                    ElseIf UpgradeFormat1 = True Then
                        If m_OptionsTracking Then
                            SyncLock m_OptionsTrackingQueue
                                m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Loading from", "Loading Options from " & OldSystemDirectory & Path.DirectorySeparatorChar & "OPCSystems.Options", 1, False, False, ""))
                            End SyncLock
                        End If
                        If m_LogTransactionsOptionsConfig = True Then
                            LogTransaction("Loading Options from " & OldSystemDirectory & Path.DirectorySeparatorChar & "OPCSystems.Options")
                        End If
                        fin = New FileStream(OldSystemDirectory & Path.DirectorySeparatorChar & "OPCSystems.options", FileMode.Open)
                    Else
                        If m_OptionsTracking Then
                            SyncLock m_OptionsTrackingQueue
                                m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Loading from", "Loading Options from " & baseDir & "OPCSystems.Options", 1, False, False, ""))
                            End SyncLock
                        End If
                        If m_LogTransactionsOptionsConfig = True Then
                            LogTransaction("Loading Options from " & baseDir & "OPCSystems.Options")
                        End If
                        fin = New FileStream(baseDir & "OPCSystems.options", FileMode.Open)
                    End If

                    ' The file is a flat series of serialized objects with no field names. Every
                    ' later Deserialize must therefore match the order the values were written in,
                    ' and one read too many or too few shifts every value after it.
                    Dim b1 As New BinaryFormatter
                    b1.Binder = TypeOnlyBinder.Default
                    ' The first object is the format version. Every block below is gated by it, so
                    ' a file written at version 40 supplies values only for the blocks numbered 40
                    ' and lower.
                    Dim Version As Integer = b1.Deserialize(fin)
                    ' This is True for files at version 129 or lower (for example 128 gives True
                    ' and 145 gives False), whatever version later blocks read.
                    ProviderNumbersBefore22.UpgradedFromBefore22 = Version <= 129

                    If m_OptionsTracking Then
                        SyncLock m_OptionsTrackingQueue
                            m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Version", "Version: " & Version.ToString, 1, False, False, ""))
                        End SyncLock
                    End If

                    ' Each "Version >= N" block reads the values added at format N, and the blocks
                    ' appear in the order the values sit in the stream. Values that are read into
                    ' locals and never used still have to be read to keep later values aligned.
                    If Version >= 1 Then
                        m_LoadDefaultTagConfiguration = b1.Deserialize(fin)
                        m_TagConfigurationFilePath = b1.Deserialize(fin)
                        ' The stored value "ConfigFiles" is turned into an empty path. The same
                        ' mapping is applied again after the version 19 block.
                        If m_TagConfigurationFilePath = "ConfigFiles" Then
                            m_TagConfigurationFilePath = ""
                        End If

                        m_LoadDefaultDBConfiguration = b1.Deserialize(fin)
                        m_DBConfigurationFilePath = b1.Deserialize(fin)
                        m_LoadDefaultAlarmDBConfiguration = b1.Deserialize(fin)
                        m_AlarmDBConfigurationFilePath = b1.Deserialize(fin)

                        m_AutoRuntime = b1.Deserialize(fin)

                        OPCServerWatchDogRate = b1.Deserialize(fin)
                        ' Rates from 1 to 9 are raised to 10, while 0 or negative values pass
                        ' through unchanged. For example 5 becomes 10, 0 stays 0 and 25 stays 25.
                        If (OPCServerWatchDogRate < 10) And (OPCServerWatchDogRate > 0) Then
                            OPCServerWatchDogRate = 10
                        End If
                    End If

                    If Version >= 2 Then
                        TimeStampFromOPC = b1.Deserialize(fin)
                    End If

                    If Version >= 3 Then
                        m_LoadDefaultReportConfiguration = b1.Deserialize(fin)
                        m_ReportConfigurationFilePath = b1.Deserialize(fin)
                    End If

                    If Version >= 4 Then
                        m_StartRuntimeDelay = b1.Deserialize(fin)
                    End If

                    ' The error log path is normalised so that a leading double backslash survives
                    ' while inner doubled separators collapse. For example "\\srv\\logs\" is seen
                    ' as starting with "\\", collapses to "\srv\logs\", and gets one backslash
                    ' back to give "\\srv\logs\".
                    If Version >= 5 Then
                        m_LogErrors = b1.Deserialize(fin)
                        m_LogErrorsPath = b1.Deserialize(fin)
                        If WinOS = True Then
                            m_LogErrorsPath = m_LogErrorsPath.Replace("/", "\")
                        End If
                        Dim PrefixSlashes As Boolean = False
                        If m_LogErrorsPath.StartsWith("\\") Then
                            PrefixSlashes = True
                        End If
                        m_LogErrorsPath = m_LogErrorsPath.Replace("\\", "\")
                        If PrefixSlashes Then
                            m_LogErrorsPath = "\" & m_LogErrorsPath
                        End If
                        m_LogErrorsPath = m_LogErrorsPath.Replace("//", "/")
                        If WinOS = True Then
                            m_LogErrorsPath = m_LogErrorsPath.Replace("/", "\")
                        End If

                        ' Before version 76 one stored flag switched transaction logging for every
                        ' area, so it is copied to every per-area field here. From version 76 on,
                        ' the separate flags read later overwrite these, and this value is not
                        ' applied.
                        Dim LogTransFlag As Boolean = b1.Deserialize(fin)
                        If Version < 76 Then
                            m_LogTransactionsDriverInterface = LogTransFlag
                            m_LogTransactionsOPC = LogTransFlag
                            m_LogTransactionsOPCUA = LogTransFlag
                            m_LogTransactionsOPCUABrowse = LogTransFlag
                            m_LogTransactionsOPCUAE = LogTransFlag
                            m_LogTransactionsABandSiemens = LogTransFlag
                            m_LogTransactionsDatabase = LogTransFlag
                            m_LogTransactionsCANBus = LogTransFlag
                            m_LogTransactionsDataRoute = LogTransFlag
                            m_LogTransactionsAWS = LogTransFlag
                            m_LogTransactionsAzureIoT = LogTransFlag
                            m_LogTransactionsMTConnect = LogTransFlag
                            m_LogTransactionsBACnet = LogTransFlag
                            m_LogTransactionsRESTAPI = LogTransFlag
                            m_LogTransactionsAlarmLog = LogTransFlag
                            m_LogTransactionsReports = LogTransFlag
                            m_LogTransactionsAlarmNotification = LogTransFlag
                            m_LogTransactionsAlarming = LogTransFlag
                            m_LogTransactionsTrending = LogTransFlag
                            m_LogTransactionsTagConfig = LogTransFlag
                            m_LogTransactionsOptionsConfig = LogTransFlag
                            m_LogTransactionsSystemStartup = LogTransFlag
                            m_LogTransactionsSystemRuntime = LogTransFlag
                            m_LogTransactionsUDP = LogTransFlag
                            m_LogTransactionsMQTT = LogTransFlag
                            m_LogTransactionsKafka = LogTransFlag
                            m_LogTransactionsSnowflake = LogTransFlag
                            m_LogTransactionsNorbeTecGateway = LogTransFlag
                            m_LogTransactionsoBIX = LogTransFlag
                            m_LogTransactionsoBIXServer = LogTransFlag
                            m_LogTransactionsConfig = LogTransFlag
                            m_LogTransactionsReadDB = LogTransFlag
                            m_LogTransactionsModbus = LogTransFlag
                        End If

                        ' This gets the same leading-UNC-preserving cleanup as the error log path,
                        ' with slashes turned into backslashes first on Windows.
                        m_LogTransactionsPath = b1.Deserialize(fin)
                        If WinOS = True Then
                            m_LogTransactionsPath = m_LogTransactionsPath.Replace("/", "\")
                        End If
                        Dim PrefixSlashes1 As Boolean = False
                        If m_LogTransactionsPath.StartsWith("\\") Then
                            PrefixSlashes1 = True
                        End If
                        m_LogTransactionsPath = m_LogTransactionsPath.Replace("\\", "\")
                        If PrefixSlashes1 Then
                            m_LogTransactionsPath = "\" & m_LogTransactionsPath
                        End If
                        m_LogTransactionsPath = m_LogTransactionsPath.Replace("//", "/")
                        SendLogTransactionsPath = True

                        SendLogErrorsPath = True
                    End If

                    If Version >= 6 Then
                        m_LoadDefaultRecipeConfiguration = b1.Deserialize(fin)
                        m_RecipeConfigurationFilePath = b1.Deserialize(fin)
                    End If

                    If Version >= 7 Then
                        ' This is read only to advance past the version 7 value.
                        Dim AutoSTA As Boolean = b1.Deserialize(fin)
                    End If

                    If Version >= 8 Then
                        MaximumDataLoggingRecords = b1.Deserialize(fin)
                        ' Both record limits have a floor of 100. A stored 20 loads as 100, and
                        ' 500 stays 500.
                        If MaximumDataLoggingRecords < 100 Then
                            MaximumDataLoggingRecords = 100
                        End If
                        MaximumAlarmLoggingRecords = b1.Deserialize(fin)
                        If MaximumAlarmLoggingRecords < 100 Then
                            MaximumAlarmLoggingRecords = 100
                        End If
                    End If

                    If Version >= 9 Then
                        ClearHiAndLoAlarms = b1.Deserialize(fin)
                    End If

                    If Version >= 10 Then
                        WriteWhenBad = b1.Deserialize(fin)
                        ' For files from version 10 through 126 the stored value is overridden, so
                        ' WriteWhenBad loads as True. Only files at 127 or above keep what was
                        ' saved.
                        If Version < 127 Then
                            WriteWhenBad = True
                        End If
                    End If

                    If Version >= 11 Then
                        m_LoadDefaultAlarmNotificationConfiguration = b1.Deserialize(fin)
                        m_AlarmNotificationConfigurationFilePath = b1.Deserialize(fin)
                    End If

                    If Version >= 12 Then
                        RetainAllRealtimeAlarms = b1.Deserialize(fin)
                        RemoveOldAlarmsHours = b1.Deserialize(fin)
                        DelayForAlarmLoggingAndNotification = b1.Deserialize(fin)
                    End If

                    If Version >= 13 Then
                        UpdateOEMCode(b1.Deserialize(fin))
                    End If

                    If Version >= 14 Then
                        EnableTimeOnAndCountFile = b1.Deserialize(fin)
                        TimeOnAndCountFilePath = b1.Deserialize(fin)
                        ' A path ending in a separator is treated as a folder and gets a default
                        ' file name added. For example "D:\Retain\" becomes "D:\Retain\" &
                        ' OEM_Short_Product_Name & ".TimesAndCounts". The same rule is applied to
                        ' the trends, alarms, values and totals paths below.
                        If TimeOnAndCountFilePath.EndsWith(Path.DirectorySeparatorChar) Then
                            TimeOnAndCountFilePath = TimeOnAndCountFilePath & OEM_Short_Product_Name & ".TimesAndCounts"
                        End If
                    End If

                    If Version >= 15 Then
                        EnableRetainTrendsFile = b1.Deserialize(fin)
                        RetainTrendsFilePath = b1.Deserialize(fin)
                        If RetainTrendsFilePath.EndsWith(Path.DirectorySeparatorChar) Then
                            RetainTrendsFilePath = RetainTrendsFilePath & OEM_Short_Product_Name & ".RealTimeTrends"
                        End If

                        EnableRetainAlarmsFile = b1.Deserialize(fin)
                        RetainAlarmsFilePath = b1.Deserialize(fin)
                        If RetainAlarmsFilePath.EndsWith(Path.DirectorySeparatorChar) Then
                            RetainAlarmsFilePath = RetainAlarmsFilePath & OEM_Short_Product_Name & ".RealTimeAlarms"
                        End If
                    End If

                    If Version >= 16 Then
                        StoreDataLogBufferToDisk = b1.Deserialize(fin)
                        StoreDataLogBufferPath = b1.Deserialize(fin)
                        ' A stored "C:\" is replaced by the relative "\StoreAndForward" plus
                        ' separator, and disk buffering is switched on as well.
                        If StoreDataLogBufferPath = "C:\" Then
                            StoreDataLogBufferPath = "\StoreAndForward" & Path.DirectorySeparatorChar
                            StoreDataLogBufferToDisk = True
                        End If

                        ' A path with a single leading backslash is taken as relative to baseDir.
                        ' For example, with baseDir "C:\App\" the value "\StoreAndForward\"
                        ' resolves to "C:\App\StoreAndForward\". On Linux, "\StoreAndForward/"
                        ' resolves to baseDir & "StoreAndForward/". UNC paths and other paths are
                        ' used as they are.
                        If (StoreDataLogBufferPath.StartsWith("\")) And (Not StoreDataLogBufferPath.StartsWith("\\")) Then
                            If Path.DirectorySeparatorChar = "\" Then
                                StoreDataLogBufferPathToUse = baseDir & StoreDataLogBufferPath.Remove(0, 1).Replace("/", Path.DirectorySeparatorChar)
                            Else
                                StoreDataLogBufferPathToUse = baseDir & StoreDataLogBufferPath.Remove(0, 1).Replace("\", Path.DirectorySeparatorChar)
                            End If
                        Else
                            StoreDataLogBufferPathToUse = StoreDataLogBufferPath
                        End If

                    End If

                    If Version >= 17 Then
                        LimitDiskBuffering = b1.Deserialize(fin)
                        LimitDiskBufferingTime = b1.Deserialize(fin)
                    End If

                    If Version >= 18 Then
                        OASLogs.DeleteLogErrors = b1.Deserialize(fin)
                        OASLogs.DeleteLogErrorsDays = b1.Deserialize(fin)
                    End If

                    If Version >= 19 Then
                        ' The first value is read only to skip it. Files older than version 118
                        ' carry a security configuration path that is handed to OASSecurity and
                        ' marked as legacy; from version 118 on the value is read and dropped.
                        Dim OldPasswordExists As Boolean = b1.Deserialize(fin)
                        If Version < 118 Then
                            OASSecurity.m_SecurityConfigurationFilePath = b1.Deserialize(fin)
                            OASSecurity.HasLegacyFilePath = True
                        Else
                            Dim NewFilePath As String = b1.Deserialize(fin)
                        End If

                        If m_TagConfigurationFilePath = "ConfigFiles" Then
                            m_TagConfigurationFilePath = ""
                        End If

                    End If

                    If Version >= 20 Then
                        ClientPacketRate = b1.Deserialize(fin)
                    End If

                    If Version >= 21 Then
                        IncludeOPCErrorsInAlarms = b1.Deserialize(fin)
                        IncludeOPCErrorsInErrorLog = b1.Deserialize(fin)
                        IncludeTagErrorsInAlarms = b1.Deserialize(fin)
                        IncludeTagErrorsInErrorLog = b1.Deserialize(fin)
                    End If

                    If Version >= 22 Then
                        ServiceUserName = b1.Deserialize(fin)
                        EncryptedServicePassword = b1.Deserialize(fin)
                    End If

                    If Version >= 23 Then
                        TimeStampIsUTC = b1.Deserialize(fin)
                    End If

                    If Version >= 24 Then
                        ReadValuesAfterWrite = b1.Deserialize(fin)
                        ReadValuesAfterWriteTimeDelay = b1.Deserialize(fin)
                        NeedToSendReadValuesAfterWriteTimeDelay = True
                    End If

                    If Version >= 25 Then
                        DeleteLogTransactions = b1.Deserialize(fin)
                        DeleteLogTransactionsDays = b1.Deserialize(fin)

                        m_LogRecipes = b1.Deserialize(fin)
                        ' These three older recipe log values are read only to keep the stream
                        ' aligned. SendLogRecipesPath is then raised for every version, including
                        ' files older than 25.
                        Dim OldLoadRecipesLog1 As String = b1.Deserialize(fin)
                        Dim OldLogRecipeDeleteLogs As Boolean = b1.Deserialize(fin)
                        Dim OldRecipeDeleteLogsDays As Integer = b1.Deserialize(fin)
                    End If
                    SendLogRecipesPath = True

                    If Version >= 26 Then
                        m_LoadDefaultUDPBroadcastConfiguration = b1.Deserialize(fin)
                        m_UDPBroadcastConfigurationFilePath = b1.Deserialize(fin)
                    End If

                    If Version >= 27 Then
                        OASUDPReceive.m_LoadDefaultUDPReceiveConfiguration = b1.Deserialize(fin)
                        OASUDPReceive.m_UDPReceiveConfigurationFilePath = b1.Deserialize(fin)
                    End If

                    If Version >= 28 Then
                        WaitForDeviceReadAndWriteCallbacks = b1.Deserialize(fin)
                    End If

                    If Version >= 29 Then
                        BufferLoggingDataOnRemoteServiceShutdown = b1.Deserialize(fin)
                    End If

                    If Version >= 30 Then
                        EnableRetainValuesFile = b1.Deserialize(fin)
                        RetainValuesFilePath = b1.Deserialize(fin)
                        If RetainValuesFilePath.EndsWith(Path.DirectorySeparatorChar) Then
                            RetainValuesFilePath = RetainValuesFilePath & OEM_Short_Product_Name & ".RealTimeValues"
                        End If
                    End If

                    If Version >= 31 Then
                        Dim RetainValuesFrequencyE As Integer = b1.Deserialize(fin)
                    End If

                    If Version >= 32 Then
                        Dim WebHMIPacketRate As Integer = b1.Deserialize(fin)
                        ClientWatchDogRate = b1.Deserialize(fin)
                        ' The client watchdog rate is clamped to the range 5 to 30. A stored 2
                        ' loads as 5, and a stored 45 loads as 30.
                        If ClientWatchDogRate < 5 Then
                            ClientWatchDogRate = 5
                        End If
                        If ClientWatchDogRate > 30 Then
                            ClientWatchDogRate = 30
                        End If
                    End If

                    If Version >= 33 Then
                        Dim NeedToSendMaximumAlarmLoggingRecords As Boolean = b1.Deserialize(fin)
                    End If

                    If Version >= 34 Then
                        UpdateAlarmStatusWithoutAlarmTimeDelay = b1.Deserialize(fin)
                    End If

                    If Version >= 35 Then
                        BufferingDataSourceName = b1.Deserialize(fin)
                        BufferingDatabaseName = b1.Deserialize(fin)
                        DeleteBufferingIndexFiles = b1.Deserialize(fin)
                    End If

                    If Version >= 36 Then
                        Dim RetainHistoricalData As Boolean = b1.Deserialize(fin)
                    End If
                    If Version >= 37 Then
                        Dim ComPortBaudRate As Integer = b1.Deserialize(fin)
                    End If

                    If Version >= 38 Then
                        Dim LogDiagnostics As Boolean = b1.Deserialize(fin)
                    End If

                    If Version >= 39 Then
                        Dim DisableRequestNetwork As Boolean = b1.Deserialize(fin)
                        Dim BlankFieldOption As Integer = b1.Deserialize(fin)
                    End If

                    If Version >= 40 Then
                        m_LoadDefaultRemoteSCADAHostServersConfiguration = b1.Deserialize(fin)
                        m_RemoteSCADAHostServersConfigurationFilePath = b1.Deserialize(fin)
                    End If

                    If Version >= 41 Then
                        DisableRemoteSCADAHosting = b1.Deserialize(fin)

                        If Version >= 42 Then
                            Dim SCADAHostingAllowAll As Boolean = b1.Deserialize(fin)
                            Dim SCADAHostingTimeDelay As Integer = b1.Deserialize(fin)
                            Dim SCADAHostingAllowLocalHosts As Boolean = b1.Deserialize(fin)
                        End If

                        ' A count comes first, followed by that many names. The collection is
                        ' cleared first, so it ends up holding only the names from the file. A
                        ' count of 0 or less runs no iterations and leaves it empty.
                        Dim AllowedHostNamesCount As Integer = b1.Deserialize(fin)

                        SyncLock AllowedRemoteSCADAHostingNames
                            AllowedRemoteSCADAHostingNames.Clear()
                            For lp6 As Integer = 0 To AllowedHostNamesCount - 1
                                Dim ClientHostName As String = b1.Deserialize(fin)
                                AllowedRemoteSCADAHostingNames.Add(ClientHostName, ClientHostName)
                            Next
                        End SyncLock

                    End If

                    If Version >= 43 Then
                        EnableHistoryDateFormat = b1.Deserialize(fin)
                        HistoryDateFormat = b1.Deserialize(fin)
                    End If

                    If Version >= 44 Then
                        Dim OldFileDataSourcePath As String = b1.Deserialize(fin)
                        ' The stored path is never applied. For files from version 44 through 116,
                        ' a stored value that differs from the current FileDataSourcePath is
                        ' logged and FileDataSourcePathChanged is set; from version 117 on the
                        ' value is only read to skip it.
                        If (Version < 117) Then
                            If (OldFileDataSourcePath <> FileDataSourcePath) Then
                                OASLogs.LogSystemErrorWithStack(0, True, "File Data Source", "Change", "Path", 1, "The File Data Source Path has been fixed to " & FileDataSourcePath & ".", False, False, "", New StackFrame(0, True))
                                FileDataSourcePathChanged = True
                            End If
                        End If
                        ' Version 44 files have two alarm flags at this position instead of a file
                        ' name, so a version 44 file reads those two booleans and a version 45 or
                        ' later file reads and checks the file name. Both then read the alarm
                        ' group and the save flag.
                        If Version >= 45 Then
                            Dim OldFileDataSourceFileName As String = b1.Deserialize(fin)
                            If (Version < 117) Then
                                If (OldFileDataSourceFileName <> FileDataSourceFileName) Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "File Data Source", "Change", "FileName", 1, "The File Data Source File Name has been fixed to " & FileDataSourceFileName & ".", False, False, "", New StackFrame(0, True))
                                    FileDataSourceFileNameChanged = True
                                End If
                            End If
                        Else
                            Dim FileDataSourceAlarmsEnabled As Boolean = b1.Deserialize(fin)
                            Dim FileDataSourceAlarmStatusEnabled As Boolean = b1.Deserialize(fin)
                        End If
                        FileDataSourceAlarmGroup = b1.Deserialize(fin)
                        SaveTagConfigurationOnWriteToValues = b1.Deserialize(fin)
                    End If
                    ' For files older than 45 this forces the flag off, even where a version 43 or
                    ' 44 file has just read it as True.
                    If Version < 45 Then
                        EnableHistoryDateFormat = False
                    End If
                    ' Files older than version 46 get fixed defaults instead: 100 connections, no
                    ' server name override, and an empty server name.
                    If Version >= 46 Then
                        MaxDBConnections = b1.Deserialize(fin)
                        OverrideDataLogServerNames = b1.Deserialize(fin)
                        DataLogServerName = b1.Deserialize(fin)
                    Else
                        MaxDBConnections = 100
                        OverrideDataLogServerNames = False
                        DataLogServerName = ""
                    End If

                    If Version >= 47 Then
                        DelayToProcessAlarmsOnStartup = b1.Deserialize(fin)
                    End If

                    ' From version 48 the OPC error log has its own settings and path, cleaned the
                    ' same way as the general error log path.
                    If Version >= 48 Then
                        OASLogs.m_LogOPCErrors = b1.Deserialize(fin)
                        OASLogs.m_LogOPCErrorsPath = b1.Deserialize(fin)
                        If WinOS = True Then
                            OASLogs.m_LogOPCErrorsPath = OASLogs.m_LogOPCErrorsPath.Replace("/", "\")
                        End If
                        Dim PrefixSlashes As Boolean = False
                        If OASLogs.m_LogOPCErrorsPath.StartsWith("\\") Then
                            PrefixSlashes = True
                        End If
                        OASLogs.m_LogOPCErrorsPath = OASLogs.m_LogOPCErrorsPath.Replace("\\", "\")
                        If PrefixSlashes Then
                            OASLogs.m_LogOPCErrorsPath = "\" & OASLogs.m_LogOPCErrorsPath
                        End If
                        OASLogs.m_LogOPCErrorsPath = OASLogs.m_LogOPCErrorsPath.Replace("//", "/")

                        OASLogs.DeleteLogOPCErrors = b1.Deserialize(fin)
                        OASLogs.DeleteLogOPCErrorsDays = b1.Deserialize(fin)
                    Else
                        ' Older files have no OPC error log settings, so they inherit the general
                        ' error log flag, path and retention values from OASLogs, with the path
                        ' put through the same separator cleanup.
                        OASLogs.m_LogOPCErrors = OASLogs.m_LogErrors
                        OASLogs.m_LogOPCErrorsPath = OASLogs.m_LogErrorsPath
                        Dim PrefixSlashes As Boolean = False
                        If OASLogs.m_LogOPCErrorsPath.StartsWith("\\") Then
                            PrefixSlashes = True
                        End If
                        OASLogs.m_LogOPCErrorsPath = OASLogs.m_LogOPCErrorsPath.Replace("\\", "\")
                        If PrefixSlashes Then
                            OASLogs.m_LogOPCErrorsPath = "\" & OASLogs.m_LogOPCErrorsPath
                        End If
                        OASLogs.m_LogOPCErrorsPath = OASLogs.m_LogOPCErrorsPath.Replace("//", "/")

                        OASLogs.DeleteLogOPCErrors = OASLogs.DeleteLogErrors
                        OASLogs.DeleteLogOPCErrorsDays = OASLogs.DeleteLogErrorsDays
                    End If
                    If Version >= 49 Then
                        KeepAlarmsWhenDisabled = b1.Deserialize(fin)
                    End If
                    If Version >= 50 Then
                        RemoveCRLFFromAlarms = b1.Deserialize(fin)
                    End If
                    If Version >= 51 Then
                        IncludeQualityWithWrites = b1.Deserialize(fin)
                    End If
                    ' A missing trend time frame value marks the file as older than version 52.
                    ' The flag set here makes localLoadAllowedTimeFrameAndSampleRates run after
                    ' loading.
                    If Version >= 52 Then
                        LongestAllowedTrendTimeFrame = b1.Deserialize(fin)
                    Else
                        loadDefaultTagConfig = True
                    End If
                    If Version >= 53 Then
                        m_LoadDefaultAEOPCServersConfiguration = b1.Deserialize(fin)
                        m_AEOPCServersConfigurationFilePath = b1.Deserialize(fin)
                    End If

                    If Version >= 54 Then
                        ClassicRSLinxFix = b1.Deserialize(fin)
                    End If

                    If Version >= 55 Then
                        EnableAllWritesAsOperatorEvents = b1.Deserialize(fin)
                    End If

                    If Version >= 56 Then
                        NetworkNodesToAckRedudantServices = b1.Deserialize(fin)
                    End If

                    If Version >= 57 Then
                        SetProcessAffinity = b1.Deserialize(fin)
                        ProcessAffinityMask = b1.Deserialize(fin)
                        SetProcessAffinityData = b1.Deserialize(fin)
                        ProcessAffinityMaskData = b1.Deserialize(fin)
                        SetProcessAffinityDatabase = b1.Deserialize(fin)
                        ProcessAffinityMaskDatabase = b1.Deserialize(fin)
                    End If

                    If Version >= 58 Then
                        IgnoreOPCQualityFlags = b1.Deserialize(fin)
                    End If

                    If Version >= 60 Then
                        WriteFrequencyWhenBad = b1.Deserialize(fin)
                    End If
                    If Version >= 61 Then
                        RemoveAlarmsWithCommentContaining = b1.Deserialize(fin)
                    End If
                    If Version >= 62 Then
                        WebHMI_WCF_HTTP_MaxRequestSize = b1.Deserialize(fin)
                        ' Sizes below 1024 are replaced by 65535, so a stored 0 loads as 65535
                        ' while 1024 and above are kept.
                        If WebHMI_WCF_HTTP_MaxRequestSize < 1024 Then
                            WebHMI_WCF_HTTP_MaxRequestSize = 65535
                        End If
                    End If
                    If Version >= 63 Then
                        HoldLastGoodValueOnNetworkTags = b1.Deserialize(fin)
                    End If
                    If Version >= 64 Then
                        WebHMISessionTimeout = b1.Deserialize(fin)
                        RESTAPISessionTimeout = b1.Deserialize(fin)
                        ' Only the exact value 1000000 is replaced, so a stored 600 stays 600, and
                        ' files from version 116 on keep 1000000 as well.
                        If Version < 116 Then
                            'Use 30 minutes for high timeouts loaded from pre 116 options file.
                            If WebHMISessionTimeout = 1000000 Then WebHMISessionTimeout = 30
                            If RESTAPISessionTimeout = 1000000 Then RESTAPISessionTimeout = 30
                        End If
                    End If

                    If Version >= 65 Then
                        MaxDriverInterfaceThreads = b1.Deserialize(fin)
                        ' The thread count has a ceiling of 200 but no floor, so 350 loads as 200
                        ' and 0 stays 0.
                        If MaxDriverInterfaceThreads > 200 Then
                            MaxDriverInterfaceThreads = 200
                        End If
                    End If
                    If Version >= 66 Then
                        ' The first rate is read only to skip it. Both update flags are raised
                        ' whenever this block is read, whether or not the rates changed.
                        Dim SystemServiceCommRate As Integer = b1.Deserialize(fin)
                        OASDataServiceCommRate = b1.Deserialize(fin)
                        OASDatabaseServiceCommRate = b1.Deserialize(fin)

                        NeedOASDataServiceCommRateUpdate = True
                        NeedOASDatabaseServiceCommRateUpdate = True
                    End If
                    If Version >= 67 Then
                        UTCDateTimeStringAsISO8601 = b1.Deserialize(fin)
                    End If
                    If Version >= 68 Then
                        SetAlarmDateAndTimeWithTimeDelay = b1.Deserialize(fin)
                    End If
                    If Version >= 69 Then
                        ' Two booleans are read in a row through the same local: the first is the
                        ' channel-error setting and the second the device-error setting. Files
                        ' before version 71 apply neither. Files before 121 force the channel
                        ' setting to True, so a version 100 file holding False, True loads channel
                        ' True and device True.
                        Dim ResetASCOMMOnDevice_or_ChannelError As Boolean = b1.Deserialize(fin)
                        If Version >= 71 Then
                            ResetASCOMMOnChannelError = ResetASCOMMOnDevice_or_ChannelError
                            If Version < 121 Then
                                ResetASCOMMOnChannelError = True
                            End If
                        End If
                        ResetASCOMMOnDevice_or_ChannelError = b1.Deserialize(fin)
                        If Version >= 71 Then
                            ResetASCOMMOnDeviceError = ResetASCOMMOnDevice_or_ChannelError
                        End If
                        RetryASCOMMTime = b1.Deserialize(fin)
                    End If
                    If Version >= 70 Then
                        SiemensOptimizedPolling = b1.Deserialize(fin)
                    End If
                    If Version >= 72 Then
                        Dim DisableKeepAliveLogging As String = b1.Deserialize(fin)
                    End If
                    If Version >= 74 Then
                        TCPPortNumber = b1.Deserialize(fin)
                        ClientTCPPortNumber = b1.Deserialize(fin)
                    End If
                    If Version >= 75 Then
                        m_LogUDITransactions = b1.Deserialize(fin)
                        m_LogUDITransactionsPath = b1.Deserialize(fin)
                        If WinOS = True Then
                            m_LogUDITransactionsPath = m_LogUDITransactionsPath.Replace("/", "\")
                        End If
                        Dim PrefixSlashes1 As Boolean = False
                        If m_LogUDITransactionsPath.StartsWith("\\") Then
                            PrefixSlashes1 = True
                        End If
                        m_LogUDITransactionsPath = m_LogUDITransactionsPath.Replace("\\", "\")
                        If PrefixSlashes1 Then
                            m_LogUDITransactionsPath = "\" & m_LogUDITransactionsPath
                        End If
                        m_LogUDITransactionsPath = m_LogUDITransactionsPath.Replace("//", "/")
                        DeleteLogUDITransactions = b1.Deserialize(fin)
                        DeleteLogUDITransactionsDays = b1.Deserialize(fin)
                    End If
                    ' Per-area transaction flags overwrite what the single pre-76 flag set. Areas
                    ' added later keep their previous value until their own version's block, for
                    ' example the area read at version 77.
                    If Version >= 76 Then
                        m_LogTransactionsDriverInterface = b1.Deserialize(fin)
                        m_LogTransactionsOPC = b1.Deserialize(fin)
                        m_LogTransactionsOPCUA = b1.Deserialize(fin)
                        m_LogTransactionsOPCUAE = b1.Deserialize(fin)
                        m_LogTransactionsABandSiemens = b1.Deserialize(fin)
                        m_LogTransactionsCANBus = b1.Deserialize(fin)
                        m_LogTransactionsDataRoute = b1.Deserialize(fin)
                        m_LogTransactionsAWS = b1.Deserialize(fin)
                        m_LogTransactionsAzureIoT = b1.Deserialize(fin)
                        m_LogTransactionsDataLog = b1.Deserialize(fin)
                        m_LogTransactionsAlarmLog = b1.Deserialize(fin)
                        m_LogTransactionsReports = b1.Deserialize(fin)
                        m_LogTransactionsAlarmNotification = b1.Deserialize(fin)
                        m_LogTransactionsAlarming = b1.Deserialize(fin)
                        m_LogTransactionsTrending = b1.Deserialize(fin)
                        m_LogTransactionsTagConfig = b1.Deserialize(fin)
                        m_LogTransactionsOptionsConfig = b1.Deserialize(fin)
                        m_LogTransactionsSystemStartup = b1.Deserialize(fin)
                        m_LogTransactionsSystemRuntime = b1.Deserialize(fin)
                        m_LogTransactionsNetworking = b1.Deserialize(fin)
                        m_LogTransactionsUDP = b1.Deserialize(fin)


                    End If
                    If Version >= 77 Then
                        m_LogTransactionsMQTT = b1.Deserialize(fin)
                    End If
                    If Version >= 78 Then
                        RESTWebPortNumber = b1.Deserialize(fin)
                        RESTWebUseSSL = b1.Deserialize(fin)
                        RESTWebCertWin = b1.Deserialize(fin)
                        RESTWebCertFile = b1.Deserialize(fin)
                        Dim OldRestWebConfigSecurePort As Integer = b1.Deserialize(fin)
                    End If
                    ' Files older than version 79 copy the OPC timestamp setting read at version 2
                    ' or later, so both sources behave the same.
                    If Version >= 79 Then
                        TimeStampFromABandSiemens = b1.Deserialize(fin)
                    Else
                        TimeStampFromABandSiemens = TimeStampFromOPC
                    End If
                    If Version >= 80 Then
                        MaxWebAlarmRecords = b1.Deserialize(fin)
                    End If
                    If Version >= 81 Then
                        BrowseNetworkNodes = b1.Deserialize(fin)
                    Else
                        ' Files older than version 81 take the browse node list from
                        ' NetworkNodes.txt in baseDir. If that file is missing or cannot be read,
                        ' the exception is swallowed and BrowseNetworkNodes keeps its previous
                        ' value.
                        Dim tmpNodes As New List(Of Object)
                        Dim tmpStr As String = "blank"
                        Try
                            NodeFile = New StreamReader(baseDir & "NetworkNodes.txt")
                            ' tmpStr starts non-Nothing so the loop runs at least once. Blank
                            ' lines are skipped, and reading stops at end of file or at the line
                            ' "If Add IP Addresses". For example the lines "NodeA", "", "NodeB",
                            ' "If Add IP Addresses", "NodeC" give {"NodeA", "NodeB"}.
                            While Not (tmpStr Is Nothing)
                                tmpStr = NodeFile.ReadLine
                                ' VB string comparison treats Nothing as equal to "", so the
                                ' Nothing returned at end of file fails this test and is never
                                ' added.
                                If tmpStr <> "" Then
                                    If tmpStr = "If Add IP Addresses" Then Exit While
                                    tmpNodes.Add(tmpStr)
                                End If
                            End While
                            ' With no nodes this becomes ReDim of bound -1, which gives an empty
                            ' array rather than leaving the old list.
                            ReDim BrowseNetworkNodes(tmpNodes.Count - 1)
                            If tmpNodes.Count > 0 Then
                                tmpNodes.CopyTo(BrowseNetworkNodes, 0)
                            End If
                        Catch
                        End Try
                        ' Closing is done separately so that a reader opened before a failed read
                        ' is still released. NodeFile stays Nothing if the constructor failed.
                        Try
                            If NodeFile IsNot Nothing Then
                                NodeFile.Close()
                            End If
                        Catch

                        End Try
                    End If
                    If Version >= 82 Then
                        m_LogTransactionsMTConnect = b1.Deserialize(fin)
                    End If
                    If Version >= 83 Then
                        m_LogTransactionsRESTAPI = b1.Deserialize(fin)
                    End If
                    If Version >= 84 Then
                        OPCUAServerPortNumber = b1.Deserialize(fin)
                    End If
                    If Version >= 85 Then
                        Dim OldOPCUAServerSecurityEnabled As Boolean = b1.Deserialize(fin)
                    End If
                    If Version >= 86 Then
                        Dim OldOPCUAServerEndPoint As String = b1.Deserialize(fin)
                    End If
                    If Version >= 87 Then
                        ' Only the first character is kept, so ";;" loads as ";". An empty stored
                        ' value leaves the current delimiter unchanged. The array delimiter below
                        ' follows the same rule.
                        Dim tempData As String = b1.Deserialize(fin)
                        If tempData <> "" Then
                            If tempData.Length > 1 Then
                                tempData = tempData.Substring(0, 1)
                            End If
                            CSVDelimiter = tempData
                        End If
                    End If
                    If Version >= 88 Then
                        Dim tempData As String = b1.Deserialize(fin)
                        If tempData <> "" Then
                            If tempData.Length > 1 Then
                                tempData = tempData.Substring(0, 1)
                            End If
                            ArrayDelimiter = tempData
                        End If
                    End If
                    If Version >= 89 Then
                        OASMQTTBrokerPortNumber = b1.Deserialize(fin)
                        OASMQTTBrokerSSLPortNumber = b1.Deserialize(fin)
                    End If
                    If Version >= 90 Then
                        OASMQTTBrokerEnableSSL = b1.Deserialize(fin)
                    End If
                    If Version >= 91 Then
                        Dim MQTTKeyFileName As String = b1.Deserialize(fin)
                        MQTTCertFile = b1.Deserialize(fin)
                    End If
                    If Version >= 92 Then
                        OASMQTTBrokerID = b1.Deserialize(fin)
                        MQTTClientUsername = b1.Deserialize(fin)
                        MQTTClientPassword = b1.Deserialize(fin)
                        MQTTPrivateKeyPassword = b1.Deserialize(fin)
                    End If
                    ' This default applies to every version, so a file older than 92 or one
                    ' holding an empty ID both end with "OASBroker".
                    If OASMQTTBrokerID = "" Then
                        OASMQTTBrokerID = "OASBroker"
                    End If

                    If Version >= 93 Then
                        WebRESTRemoteTagTimeout = b1.Deserialize(fin)
                        ' A stored 0 becomes 300 for files from version 93 through 115. From
                        ' version 116 on, 0 is kept as stored.
                        If (Version < 116) Then
                            If (WebRESTRemoteTagTimeout = 0) Then
                                WebRESTRemoteTagTimeout = 300
                            End If
                        End If
                    End If

                    If Version >= 94 Then
                        ' A count is followed by name and backup pairs. Both strings are read for
                        ' every pair, even duplicates, to keep alignment, and only the first
                        ' backup for each name is kept.
                        Dim OldNumPrimary As Integer = b1.Deserialize(fin)
                        SyncLock OPCServerFailOver
                            OPCServerFailOver.Clear()
                            For lp3 As Integer = 0 To OldNumPrimary - 1
                                Dim OldName As String = b1.Deserialize(fin)
                                Dim OldBackup As String = b1.Deserialize(fin)
                                If OPCServerFailOver.ContainsKey(OldName) = False Then
                                    OPCServerFailOver.Add(OldName, OldBackup)
                                End If
                            Next
                        End SyncLock
                    End If
                    If Version >= 95 Then
                        m_LogTransactionsGPIO = b1.Deserialize(fin)
                    End If
                    If Version >= 96 Then
                        m_LogTransactionsConfig = b1.Deserialize(fin)
                    End If
                    If Version >= 97 Then
                        m_LogTransactionsOPCUABrowse = b1.Deserialize(fin)
                    End If
                    If Version >= 98 Then
                        Dim OldOASSharedMemoryEnabled As Boolean = b1.Deserialize(fin)
                        Dim OldOASSharedMemoryNames As String = b1.Deserialize(fin)
                        Dim OldOASSharedMemoryUpdateRate As String = b1.Deserialize(fin)
                    End If
                    If Version >= 99 Then
                        m_LogTransactionsReadDB = b1.Deserialize(fin)
                    End If
                    If Version >= 100 Then
                        m_LogTransactionsModbus = b1.Deserialize(fin)
                        m_LogTransactionsModbus_DriverInterface = b1.Deserialize(fin)
                    End If
                    If Version >= 101 Then
                        CustomTimestampString = b1.Deserialize(fin)
                        TimestampStringFormat = b1.Deserialize(fin)
                    End If
                    If Version >= 102 Then
                        Dim OldMinPublishingInterval As Double = b1.Deserialize(fin)
                    End If
                    If Version >= 103 Then
                        OPCUABrowseValueOnly = b1.Deserialize(fin)
                    End If
                    ' Files older than version 104 default to classic TCP enabled. The extra
                    ' boolean read right after it in version 104 files is skipped.
                    If Version >= 104 Then
                        EnableClassicTCP = b1.Deserialize(fin)
                    Else
                        EnableClassicTCP = True
                    End If
                    If Version >= 104 Then
                        Dim dummy As Boolean = b1.Deserialize(fin)
                    End If
                    If Version >= 105 Then
                        BackupPortNumber = b1.Deserialize(fin)
                        ClientBackupPortNumber = b1.Deserialize(fin)
                    End If
                    If Version >= 106 Then
                        TrendStepped = b1.Deserialize(fin)
                        TrendNumberOfSteps = b1.Deserialize(fin)
                    End If
                    If Version >= 107 Then
                        m_LogTransactionsKafka = b1.Deserialize(fin)
                    End If
                    If Version >= 108 Then
                        OPCUABrowseVariables = b1.Deserialize(fin)
                    End If
                    If Version >= 109 Then
                        WebsocketUpdateRate = b1.Deserialize(fin)
                    End If
                    If Version >= 110 Then
                        EnableRetainTotals = b1.Deserialize(fin)
                        TotalsFilePath = b1.Deserialize(fin)
                        If TotalsFilePath.EndsWith(Path.DirectorySeparatorChar) Then
                            TotalsFilePath = TotalsFilePath & OEM_Short_Product_Name & ".Totals"
                        End If
                    End If
                    If Version >= 111 Then
                        RetainValuesFrequency = b1.Deserialize(fin)
                        RetainTimeOnAndCountFrequency = b1.Deserialize(fin)
                        RetainTotalsFrequency = b1.Deserialize(fin)
                        RetainTrendsFrequency = b1.Deserialize(fin)
                        RetainAlarmsFrequency = b1.Deserialize(fin)
                        ' Frequencies are in hours and are turned into milliseconds for
                        ' GetBaseDate, so 2 hours becomes 2 * 3600 * 1000 = 7,200,000. Zero or
                        ' negative frequencies leave the matching last-time field as it was.
                        If RetainValuesFrequency > 0 Then
                            m_RetainValuesFrequencyLastTime = GetBaseDate(DateTime.UtcNow, RetainValuesFrequency * 3600 * 1000)
                        End If
                        If RetainTimeOnAndCountFrequency > 0 Then
                            m_RetainTimeOnAndCountFrequencyLastTime = GetBaseDate(DateTime.UtcNow, RetainTimeOnAndCountFrequency * 3600 * 1000)
                        End If
                        If RetainTotalsFrequency > 0 Then
                            m_RetainTotalsFrequencyLastTime = GetBaseDate(DateTime.UtcNow, RetainTotalsFrequency * 3600 * 1000)
                        End If
                        If RetainTrendsFrequency > 0 Then
                            m_RetainTrendsFrequencyLastTime = GetBaseDate(DateTime.UtcNow, RetainTrendsFrequency * 3600 * 1000)
                        End If
                        If RetainAlarmsFrequency > 0 Then
                            m_RetainAlarmsFrequencyLastTime = GetBaseDate(DateTime.UtcNow, RetainAlarmsFrequency * 3600 * 1000)
                        End If

                    End If
                    If Version >= 112 Then
                        m_LoadDefaultDataRouteConfiguration = b1.Deserialize(fin)
                        m_DataRouteConfigurationFilePath = b1.Deserialize(fin)
                    End If
                    If Version >= 113 Then
                        SyncLock MQTTBrokerTopicAliases
                            ' The count is read inside the lock, and the array is sized to it, so
                            ' a count of 0 gives an empty array. The two alias lookups are rebuilt
                            ' from the same pairs.
                            Dim NumTopics As Integer = b1.Deserialize(fin)
                            ReDim MQTTBroker_Topics_And_Tags(NumTopics - 1)
                            Dim tTopic As String
                            Dim tAlias As String
                            MQTTBrokerTopicAliases.Clear()
                            MQTTBrokerTagAliases.Clear()
                            For j As Integer = 0 To NumTopics - 1
                                tTopic = b1.Deserialize(fin)
                                tAlias = b1.Deserialize(fin)
                                MQTTBroker_Topics_And_Tags(j) = New ClassTagNamesWithAlias(tTopic, tAlias)
                                ' Both lookups are cleared before this loop, so they match the
                                ' rebuilt array. Among duplicates in the file, the first alias
                                ' per topic and the first topic per alias win.
                                If MQTTBrokerTopicAliases.ContainsKey(tAlias) = False Then
                                    MQTTBrokerTopicAliases.Add(tAlias, tTopic)
                                End If
                                If MQTTBrokerTagAliases.ContainsKey(tTopic) = False Then
                                    MQTTBrokerTagAliases.Add(tTopic, tAlias)
                                End If
                            Next

                        End SyncLock

                    End If
                    If Version >= 114 Then
                        OPCUAMaxPublishingInterval = b1.Deserialize(fin)
                    End If
                    If Version >= 115 Then
                        m_LogTransactionsCalcs = b1.Deserialize(fin)
                    End If
                    If Version >= 119 Then
                        BufferDriverIoTPublish = b1.Deserialize(fin)
                    End If
                    If Version >= 120 Then
                        m_LogTransactionsDatabase = b1.Deserialize(fin)
                    End If
                    If Version >= 122 Then
                        OASMQTTBrokerEnable = b1.Deserialize(fin)
                        OASMQTTBrokerEnableTags = b1.Deserialize(fin)
                    End If
                    If Version >= 123 Then
                        OASMQTTBrokerRetain = b1.Deserialize(fin)
                    End If
                    If Version >= 124 Then
                        CustomDateTimeString = b1.Deserialize(fin)
                        DateTimeStringFormat = b1.Deserialize(fin)
                    End If
                    If Version >= 125 Then
                        StatisticCalculationsFrequency = b1.Deserialize(fin)
                    End If
                    If Version >= 128 Then
                        m_LogTransactionsDataLog_Group = b1.Deserialize(fin)
                    End If
                    If Version >= 129 Then
                        AuditOptions.Enabled = b1.Deserialize(fin)
                        AuditOptions.TimestampUseUtc = b1.Deserialize(fin)
                        AuditOptions.RetentionDays = b1.Deserialize(fin)
                        AuditOptions.AuditConfigCrud = b1.Deserialize(fin)
                        AuditOptions.AuditSaveLoad = b1.Deserialize(fin)
                        AuditOptions.AuditCsvImport = b1.Deserialize(fin)
                        AuditOptions.AuditCsvExport = b1.Deserialize(fin)
                        AuditOptions.AuditTagValueWrites = b1.Deserialize(fin)
                        AuditOptions.AuditEngineLifecycle = b1.Deserialize(fin)
                    End If

                    If Version >= 130 Then
                        RESTWebConfigSecurePort = b1.Deserialize(fin)
                    End If

                    If Version >= 131 Then
                        SecureBinaryEnabled = b1.Deserialize(fin)
                        SecureTCPPortNumber = b1.Deserialize(fin)
                        SecureBackupPortNumber = b1.Deserialize(fin)
                        SecureBinaryMTLS = b1.Deserialize(fin)
                    End If

                    If Version >= 132 Then
                        RequireSecureBinary = b1.Deserialize(fin)
                    End If

                    If Version >= 133 Then
                        SecureMcpEnabled = b1.Deserialize(fin)
                        SecureMcpPort = b1.Deserialize(fin)
                        RequireSecureMCP = b1.Deserialize(fin)
                    End If
                    If Version >= 134 Then
                        RequireSecureREST = b1.Deserialize(fin)
                    End If
                    If Version >= 135 Then
                        OPCUABrowseDirect = b1.Deserialize(fin)
                    Else
                        OPCUABrowseDirect = True
                    End If
                    ' Although it is gated on version 131, this value sits after the version 135
                    ' value in the stream, and it must keep this position for files of every
                    ' version.
                    If Version >= 131 Then
                        m_LogTransactionsSnowflake = b1.Deserialize(fin)
                    End If
                    If Version >= 136 Then
                        EnableRetainShelvesFile = b1.Deserialize(fin)
                    End If

                    If Version >= 137 Then
                        ' The value is converted with CStr and handed to NorbeTecGatewayOptions as
                        ' one persisted string.
                        NorbeTecGatewayOptions.FromPersistString(CStr(b1.Deserialize(fin)))
                    End If

                    If Version >= 138 Then
                        m_LogTransactionsNorbeTecGateway = b1.Deserialize(fin)
                    End If

                    If Version >= 139 Then
                        OASMQTTBrokerDisableRetain = b1.Deserialize(fin)
                    End If

                    If Version >= 140 Then
                        OASMQTTBrokerMaxPendingMessages = b1.Deserialize(fin)
                    End If

                    If Version >= 141 Then
                        OASMQTTBrokerAutoSizePendingMessages = b1.Deserialize(fin)
                    End If

                    If Version >= 142 Then
                        ' Negative stored limits load as 0, and other values are kept.
                        OASMQTTBrokerGroupMaxTagsPerMessage = Math.Max(0, CInt(b1.Deserialize(fin)))
                    End If

                    If Version >= 143 Then
                        m_LogTransactionsoBIX = b1.Deserialize(fin)
                    Else
                        m_LogTransactionsoBIX = False
                    End If
                    ' Ports outside 0 to 65535 fall back to 58740 for the plain port and 58741 for
                    ' the SSL port. For example a stored 70000 loads as 58740. The local ObixPort
                    ' is reused for the second port read.
                    If Version >= 144 Then
                        oBIXServerEnable = b1.Deserialize(fin)
                        Dim ObixPort As Integer = b1.Deserialize(fin)
                        oBIXServerPortNumber = If(ObixPort >= 0 AndAlso ObixPort <= 65535, ObixPort, 58740)
                        ObixPort = b1.Deserialize(fin)
                        oBIXServerSSLPortNumber = If(ObixPort >= 0 AndAlso ObixPort <= 65535, ObixPort, 58741)
                        oBIXServerCertFile = b1.Deserialize(fin)
                        oBIXServerCertPassword = b1.Deserialize(fin)
                        oBIXServerAllowAnonymous = b1.Deserialize(fin)
                        oBIXServerAllowWrites = b1.Deserialize(fin)
                        oBIXServerRootGroup = b1.Deserialize(fin)
                        oBIXServerExposeAlarms = b1.Deserialize(fin)
                        oBIXServerExposeAlarmLogs = b1.Deserialize(fin)
                        oBIXServerExposeHistories = b1.Deserialize(fin)
                        ' These five limits have a floor of 1, so a stored 0 or a negative value
                        ' loads as 1.
                        oBIXServerMaxWatches = Math.Max(1, CInt(b1.Deserialize(fin)))
                        oBIXServerMaxWatchItems = Math.Max(1, CInt(b1.Deserialize(fin)))
                        oBIXServerMaxLease = Math.Max(1, CInt(b1.Deserialize(fin)))
                        oBIXServerMaxBatchItems = Math.Max(1, CInt(b1.Deserialize(fin)))
                        oBIXServerMaxBufferDelay = Math.Max(1, CInt(b1.Deserialize(fin)))
                        m_LogTransactionsoBIXServer = b1.Deserialize(fin)
                    Else
                        ' Files older than version 144 have no server settings, so they are reset
                        ' to defaults instead.
                        ResetoBIXServerOptions()
                    End If
                    If Version >= 145 Then
                        m_LogTransactionsBACnet = b1.Deserialize(fin)
                    End If


                    If m_OptionsTracking Then
                        SyncLock m_OptionsTrackingQueue
                            m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Success", "Options loaded successfully", 1, False, False, ""))
                        End SyncLock
                    End If
                    ' On success the file is closed here. The Catch below closes it on failure, so
                    ' the file handle is released on both paths.
                    fin.Close()
                Catch ex As Exception
                    ' A failure to open or read is only recorded in the tracking queue, and
                    ' execution continues with the post-load steps.
                    If m_OptionsTracking Then
                        SyncLock m_OptionsTrackingQueue
                            m_OptionsTrackingQueue.Enqueue(New ClassSystemErrorData(0, True, "Options", "Load", "Error", "Error Loading Options", 1, False, False, ""))
                        End SyncLock
                    End If
                    Try
                        If fin IsNot Nothing Then
                            fin.Close()
                        End If
                    Catch
                    End Try
                End Try

                ' Only the main affinity setting and mask are compared with the previous values,
                ' but a change raises the update flag for all three processes.
                If (SetProcessAffinity <> m_PrevSetProcessorAffinity) Or (ProcessAffinityMask <> m_PrevAffinityMask) Then
                    NeedsToUpdateProcessAffinity = True
                    NeedsToUpdateProcessAffinityData = True
                    NeedsToUpdateProcessAffinityDatabase = True
                End If

                ' The delayed alarm check is switched on when alarm status waits for the alarm
                ' time delay. This method never switches it off.
                If UpdateAlarmStatusWithoutAlarmTimeDelay = False Then
                    CheckForAlarmUpdateWithDelay = True
                End If

                ' This runs after every load attempt, including one whose read failed, so it uses
                ' whatever port values are now in memory.
                WriteTCPPortNumberToFile()

                ' These flags are raised on every load, whether or not the values changed, so the
                ' buffering settings and record limits are treated as pending each time.
                StoreDataLogBufferToDiskSet = True
                StoreDataLogBufferPathSet = True
                LimitDiskBufferingSet = True
                LimitDiskBufferingTimeSet = True

                SendDataLogBufferToDiskAndPathToDatabaseService = True
                SendLimitDiskBufferingAndTime = True

                SendMaximumDataLoggingRecords = True
                SendMaximumAlarmLoggingRecords = True

                ' The directory checks run after the paths above are final, including the
                ' baseDir-resolved buffer path.
                CheckIfBufferDirectoryExists()

                CheckIfRetainValuesDirectoryExists()
                CheckIfRetainTimeOnAndCountDirectoryExists()
                CheckIfRetainTrendsDirectoryExists()
                CheckIfRetainAlarmsDirectoryExists()

                ' This runs only for files older than version 52, where no time frame value was
                ' read.
                If loadDefaultTagConfig = True Then
                    localLoadAllowedTimeFrameAndSampleRates()
                End If


                ' This gives a single "loaded successfully" notice after an earlier failed load.
                ' It is logged only when the previous call set SystemErrorLoadOptions02.
                If SystemErrorLoadOptions02 = True Then
                    SystemErrorLoadOptions02 = False
                    LogSystemError(0, False, "Service", "Options", "Load", 2, "Options loaded successfully.", False, False, "")
                End If

            Catch ex As Exception
                ' This catches failures outside the read block, for example in the file checks,
                ' path handling or post-load steps. It marks SystemErrorLoadOptions02 so the next
                ' successful load logs a recovery, and returns {"Error", "LoadOptions: Exception:
                ' " & message}.
                LogSystemErrorWithStack(0, True, "Service", "Options", "Load", 2, "Options not loaded.  Exception", False, False, "", New StackFrame(0, True))
                SystemErrorLoadOptions02 = True
                If OASLogs.m_LogErrors Then Call LogError("LoadOptions: Exception: " & ex.Message)
                strReply(0) = "Error"
                strReply(1) = "LoadOptions: Exception: " & ex.Message
                Return strReply
            End Try

            ' The reply is shrunk to one element, so the success reply is exactly {"Success"}.
            ReDim strReply(0)
            strReply(0) = "Success"
            Return strReply

        Catch ex As Exception
            ' This is the outermost failure: it sets the same recovery flag but returns the fixed
            ' message "Error loading options" without the exception text. It re-sizes strReply to
            ' two elements because the inner handler may already have changed it.
            LogSystemErrorWithStack(0, True, "Service", "Options", "Load", 2, "Options not loaded.  Main Exception", False, False, "", New StackFrame(0, True))
            SystemErrorLoadOptions02 = True
            If OASLogs.m_LogErrors Then Call LogError("ModuleCommon: localLoadOptions: Main Exception")
            ReDim strReply(1)
            strReply(0) = "Error"
            strReply(1) = "Error loading options"
            Return strReply
        End Try
    End Function

#End Region

#End Region


End Class
