' Saves, loads and CSV-imports the alarm notification configuration, and records which file was
' last saved or loaded. Each Secure function checks the user's permission and then hands off to a
' local function. The local function either runs the work on the calling thread (when CallDirectly
' is set or the runtime is stopped) or queues a keyed request on
' FENREVELAlarmLog.m_AlarmDBConfigQueue and polls m_AlarmDBConfigResponses until the reply with
' that key appears. Results are string arrays: {"Success"} on success, or {"Error", message} on
' failure.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Partial Friend Class OASAlarmNotification

    ''' <summary>
    ''' Path of the last file saved or loaded successfully. It is set only after the file stream has
    ''' closed without an exception, so a failed save or load leaves the previous value in place.
    ''' </summary>
    Friend Shared m_LastUsedAlarmNotificationConfigurationFilePath As String

    ''' <summary>
    ''' Normalizes the path, checks the "SaveAlarmNotificationConfiguration" permission, and then
    ''' requires FENREVELConvert.SetConfigFilePath to return the normalized path unchanged, ignoring
    ''' case. The caller must therefore already give the path in exactly the form that function
    ''' produces; anything it would alter is refused rather than silently corrected.
    ''' </summary>
    Friend Shared Function SecureSaveAlarmNotificationConfiguration(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            Dim OriginalFilePath As String
            ' In VB, Nothing compares equal to "", so a null path also returns here, before
            ' StartsWith is called on it.
            If ConfigurationFilePath = "" Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Save Alarm Notification Configuration, File Name is Blank"
                Return ReturnStrings
            End If
            ' Rejects the bare folder name, which names a directory and no file.
            If ConfigurationFilePath = "ConfigFiles" Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Save Alarm Notification Configuration, File Name is not specified"
                Return ReturnStrings
            End If
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ' "ConfigFiles" and its separator are 12 characters. For example,
                ' "ConfigFiles\Plant.AlarmNotification" becomes configFilesDir followed by
                ' the system's separator and "Plant.AlarmNotification".
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            ' A single leading backslash means a path under baseDir: "\Plant.AlarmNotification"
            ' becomes baseDir followed by "Plant.AlarmNotification". A "\\" prefix (a UNC path) is
            ' left as it is.
            If ConfigurationFilePath.StartsWith("\") Then
                If Not ConfigurationFilePath.StartsWith("\\") Then
                    ConfigurationFilePath = FENREVELSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If
            ' Keeps the path as it was before SetConfigFilePath, for the comparison below.
            OriginalFilePath = ConfigurationFilePath
            ConfigurationFilePath = FENREVELConvert.SetConfigFilePath(ConfigurationFilePath, ".AlarmNotification")
            Dim ErrorString As String = ""
            ' The permission check comes before the path comparison, so an unauthorized user gets
            ' the security error even for a path that would also be rejected.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveAlarmNotificationConfiguration", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Saving Alarm Notification Configuration" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If
            If OriginalFilePath.ToLower <> ConfigurationFilePath.ToLower Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "File must be saved to " & FENREVELSystem.configFilesDir & " directory with file extension .AlarmNotification"
                Return ReturnStrings
            End If
            Return localSaveAlarmNotificationConfiguration(ConfigurationFilePath, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureSaveAlarmNotificationConfiguration: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Saving Alarm Notification Configuration"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' Chooses how the save runs. It runs inline when asked, or when the runtime is stopped and
    ''' nothing may be servicing the queue. Otherwise the request goes to the shared queue and this
    ''' thread waits for the reply.
    ''' </summary>
    Private Shared Function localSaveAlarmNotificationConfiguration(ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localSaveAlarmNotificationConfigurationProcess(ConfigurationFilePath)
            End If

            ' A fresh GUID key per request lets concurrent callers each pick out their own reply
            ' from the shared responses dictionary.
            Dim ConfigKey As String = Guid.NewGuid.ToString
            ' Locks the queue object, so this enqueue is serialized with any other code that locks
            ' the same object.
            SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSaveAlarmNotificationConfiguration", ConfigurationFilePath, ConfigKey))
            End SyncLock

            ' The loop polls every 50 ms and has no timeout, so the caller blocks until a response
            ' under this key is posted.
            Do
                Threading.Thread.Sleep(50)
            Loop Until FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(ConfigKey)

            Dim CNO As ClassNameAndObject
            CNO = CType(FENREVELAlarmLog.m_AlarmDBConfigResponses(ConfigKey), ClassNameAndObject)
            ' Removes the reply once it is read, so the responses dictionary does not keep one
            ' entry per completed request.
            FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(ConfigKey)

            Return CType(CNO.Value, String())
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localSaveAlarmNotificationConfiguration: Main Exception: " & ex.Message)
            ReturnStrings = {"Error", "Error saving alarm notification configuration"}
            Return ReturnStrings
        End Try
    End Function
    ''' <summary>
    ''' Creates or truncates the file and writes the whole AlarmNotifications collection with a
    ''' BinaryFormatter bound through TypeOnlyBinder.Default. The inner catch returns the exception
    ''' text to the caller. The outer catch covers anything else with a generic message.
    ''' </summary>
    Friend Shared Function localSaveAlarmNotificationConfigurationProcess(ByVal ConfigurationFilePath As String) As String()
        Dim ReturnStrings(1) As String
        Try
            Try
                Using ANDBStream As New FileStream(ConfigurationFilePath, FileMode.Create)
                Dim binaryFormatter As New BinaryFormatter
                binaryFormatter.Binder = TypeOnlyBinder.Default
                binaryFormatter.Serialize(ANDBStream, FENREVELAlarmNotification.AlarmNotifications)
                End Using
                m_LastUsedAlarmNotificationConfigurationFilePath = ConfigurationFilePath
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("SaveAlarmNotificationConfiguration: Exception: " & ex.Message)
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Error Saving Alarm Notification Configuration: " & ex.Message
                Return ReturnStrings
            End Try
            ' ReDim without Preserve makes a new one-element array, so success is reported as
            ' {"Success"} alone.
            ReDim ReturnStrings(0)
            ReturnStrings(0) = "Success"
            Return ReturnStrings
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localSaveAlarmNotificationConfiguration: Main Exception")
            ReDim ReturnStrings(1)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error saving alarm notification configuration"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' When localMasterOverride is True, the permission check is skipped entirely. Unlike save,
    ''' path validation happens in localLoadAlarmNotificationConfiguration, after this check.
    ''' </summary>
    Friend Shared Function SecureLoadAlarmNotificationConfiguration(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            Dim ErrorString As String = ""
            If Not localMasterOverride Then
                If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadAlarmNotificationConfiguration", ErrorString, False) Then
                    ReturnStrings(0) = "Error"
                    ReturnStrings(1) = "Invalid Security Access for Loading Alarm Notification Configuration" & vbCrLf & vbCrLf & ErrorString
                    Return ReturnStrings
                End If
            End If

            Return localLoadAlarmNotificationConfiguration(ConfigurationFilePath, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureLoadAlarmNotificationConfiguration: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Loading Alarm Notification Configuration"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' Path handling here is more lenient than in save. A bare name is placed in configFilesDir and
    ''' the extension is added if missing, so "Plant" becomes configFilesDir, the separator and
    ''' "Plant.AlarmNotification". Validation finishes before dispatch, so a queued request carries
    ''' the full normalized path.
    ''' </summary>
    Private Shared Function localLoadAlarmNotificationConfiguration(ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            If ConfigurationFilePath = "" Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Load Alarm Notification Configuration, File Name is Blank"
                Return ReturnStrings
            End If
            If ConfigurationFilePath = "ConfigFiles" Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Load Alarm Notification Configuration, File Name is not specified"
                Return ReturnStrings
            End If
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ' Same "ConfigFiles" prefix rewrite as in the save path.
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            If ConfigurationFilePath.StartsWith("\") Then
                If Not ConfigurationFilePath.StartsWith("\\") Then
                    ConfigurationFilePath = FENREVELSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If
            ' Only the platform separator is searched for. On Windows, a path that uses only
            ' forward slashes also gets the configFilesDir prefix.
            If ConfigurationFilePath.LastIndexOf(Path.DirectorySeparatorChar) < 0 Then
                ConfigurationFilePath = FENREVELSystem.configFilesDir & Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            ' The extension test ignores case, so ".alarmnotification" in any case is kept and not
            ' doubled.
            If ConfigurationFilePath.ToLower.EndsWith(".alarmnotification") = False Then
                ConfigurationFilePath = ConfigurationFilePath & ".AlarmNotification"
            End If
            ' This is the final check. Whatever the rewrites above produced must resolve to a
            ' location inside configFilesDir.
            If Not IsInConfigFilesDir(ConfigurationFilePath) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "File must be loaded from " & FENREVELSystem.configFilesDir & " directory with file extension .AlarmNotification"
                Return ReturnStrings
            End If

            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localLoadAlarmNotificationConfigurationProcess(ConfigurationFilePath)
            End If

            Dim ConfigKey As String = Guid.NewGuid.ToString
            SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localLoadAlarmNotificationConfiguration", ConfigurationFilePath, ConfigKey))
            End SyncLock

            Do
                Threading.Thread.Sleep(50)
            Loop Until FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(ConfigKey)

            Dim CNO As ClassNameAndObject
            CNO = CType(FENREVELAlarmLog.m_AlarmDBConfigResponses(ConfigKey), ClassNameAndObject)
            FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(ConfigKey)

            Return CType(CNO.Value, String())
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localLoadAlarmNotificationConfiguration: Main Exception: " & ex.Message)
            ReDim ReturnStrings(1)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error loading alarm notification configuration"
            Return ReturnStrings
        End Try
    End Function
    ''' <summary>
    ''' Resolves both paths with Path.GetFullPath, so ".." segments are collapsed before the prefix
    ''' test. An empty configFilesDir means the current directory. A trailing separator is added to
    ''' the base so that a sibling folder such as "ConfigFilesOld" does not match the prefix
    ''' "ConfigFiles". For example, configFilesDir\..\x.AlarmNotification resolves to the parent
    ''' folder and fails.
    ''' </summary>
    Private Shared Function IsInConfigFilesDir(ByVal FilePath As String) As Boolean
        Dim BaseFolder As String = FENREVELSystem.configFilesDir
        If String.IsNullOrEmpty(BaseFolder) Then BaseFolder = "."
        Dim FullBase As String = Path.GetFullPath(BaseFolder)
        If Not FullBase.EndsWith(Path.DirectorySeparatorChar) Then FullBase &= Path.DirectorySeparatorChar
        Dim FullPath As String = Path.GetFullPath(FilePath)
        Return FullPath.StartsWith(FullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Opens the file read-only and replaces the shared AlarmNotifications collection with the
    ''' deserialized one. If Deserialize or the cast throws, no assignment happens and the current
    ''' collection stays as it was. After loading, the runtime-active flag is taken from the current
    ''' runtime state rather than from the file.
    ''' </summary>
    Friend Shared Function localLoadAlarmNotificationConfigurationProcess(ByVal ConfigurationFilePath As String) As String()
        Dim ReturnStrings(1) As String
        Try
            Try
                Using ANDBStream As New FileStream(ConfigurationFilePath, FileMode.Open, FileAccess.Read)
                Dim binaryFormatter As New BinaryFormatter
                binaryFormatter.Binder = TypeOnlyBinder.Default
                AlarmNotifications = CType(binaryFormatter.Deserialize(ANDBStream), ClassAlarmNotifications)
                AlarmNotifications.OPCSystemsRuntimeActive = FENREVELRuntime.m_InRuntime
                End Using
                m_LastUsedAlarmNotificationConfigurationFilePath = ConfigurationFilePath
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("LoadAlarmNotificationConfiguration: Exception: " & ex.Message)
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Error Loading Alarm Notification Configuration: " & ex.Message
                Return ReturnStrings
            End Try
            ' As in save, success shrinks the result to the single element "Success".
            ReDim ReturnStrings(0)
            ReturnStrings(0) = "Success"
            Return ReturnStrings
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localLoadAlarmNotificationConfiguration: Main Exception")
            ReDim ReturnStrings(1)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error loading alarm notification configuration"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' Import needs two permissions, adding groups and setting parameters, and both checks must
    ''' pass. The single ErrorString is reused, so the message carries the detail from whichever
    ''' check failed.
    ''' </summary>
    Friend Shared Function SecureCSVImportAlarmNotifications(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal NotificationStrings() As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            Dim ErrorString As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAlarmNotificationParameter", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Setting Alarm Notification Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If

            Return localCSVImportAlarmNotifications(NotificationStrings, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureCSVImportAlarmNotifications: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Adding Alarm Notification Group"
            Return ReturnStrings
        End Try
    End Function
    ''' <summary>
    ''' Uses the same inline-or-queued dispatch as save and load, with the whole NotificationStrings
    ''' array as the queued value and the parsing done by localCSVImportAlarmNotificationsProcess.
    ''' </summary>
    Private Shared Function localCSVImportAlarmNotifications(ByVal NotificationStrings() As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localCSVImportAlarmNotificationsProcess(NotificationStrings)
            End If

            Dim ConfigKey As String = Guid.NewGuid.ToString
            SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localCSVImportAlarmNotifications", NotificationStrings, ConfigKey))
            End SyncLock

            Do
                Threading.Thread.Sleep(50)
            Loop Until FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(ConfigKey)

            Dim CNO As ClassNameAndObject
            CNO = CType(FENREVELAlarmLog.m_AlarmDBConfigResponses(ConfigKey), ClassNameAndObject)
            FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(ConfigKey)

            Return CType(CNO.Value, String())
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localCSVImportAlarmNotifications: Main Exception: " & ex.Message)
        End Try
        ' Reached only after an exception has been logged. Callers get Nothing here rather than an
        ' {"Error", message} array, so they must handle a null result as well.
        Return Nothing
    End Function

End Class
