' Saves the shared DBs configuration to a file with BinaryFormatter and loads a file back into
' DBs, either on the calling thread or through a request queue. When CallDirectly is set or the
' runtime is stopped, save and load call their Process functions at once. Otherwise they enqueue a
' "SaveDB" or "LoadDB" request under a new GUID and poll m_DBConfigResponses every 50 ms for the
' reply with that GUID. A load passes the rights check and path resolution before either route is
' taken. Only a successful save or load updates m_LastUsedDBConfigurationFilePath, and
' ProcessDataLoggingConfigs runs ProcessDBConfigs and then DBs.ProcessConfigs, skipping any call
' that arrives while a pass is still running.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Collections.Concurrent

Partial Friend Class OASDataLog

#Region "DBConfig"

    ''' <summary>
    ''' The result has the same shapes as the direct save: {"Success"} or {"Error", message}. On the
    ''' queued path it is whatever was stored as Value in the reply.
    ''' </summary>
    Private Shared Function localSaveDBConfiguration(ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean) As String()

        Dim Responses(1) As String

        Try

            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                Return localSaveDBConfigurationProcess(ConfigurationFilePath)
            End If

            Dim uniqueID As String = Guid.NewGuid.ToString

            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("SaveDB", ConfigurationFilePath, uniqueID))
            End SyncLock

            Do

                ' The sleep comes before the first check, so even a reply stored at once costs at
                ' least 50 ms. The loop ends only when the reply arrives or an exception is
                ' thrown.
                Threading.Thread.Sleep(50)

            Loop Until m_DBConfigResponses.ContainsKey(uniqueID)

            Dim TempObj As ClassNameAndObject = m_DBConfigResponses.Item(uniqueID)
            m_DBConfigResponses.Remove(uniqueID)
            Return TempObj.Value

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSaveDBConfiguration: Main Exception") 'Skip logging
            Return New String() {"Error", "Error saving data logging configuration"}
        End Try

    End Function

    Private Shared Function localSaveDBConfigurationProcess(ByVal ConfigurationFilePath As String) As String()

        Dim Responses(1) As String

        Try

            Using DBConfigurationFile As New IO.FileStream(ConfigurationFilePath, IO.FileMode.Create)
                Dim DataFormatter As New BinaryFormatter
                ' Save and load set the same binder, so the type resolution used when writing is
                ' the same one used when the file is read back.
                DataFormatter.Binder = TypeOnlyBinder.Default
                DataFormatter.Serialize(DBConfigurationFile, DBs)
            End Using

            ' This runs only after the Using block completes, so a save that throws leaves the
            ' last used path at its previous value.
            m_LastUsedDBConfigurationFilePath = ConfigurationFilePath

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("SaveDBConfiguration: Exception: " & ex.Message) 'Skip logging
            Responses(0) = "Error"
            Responses(1) = "Error Saving Data Logging Configuration"
            Return Responses
        End Try

        ' ReDim without Preserve shrinks the array to one slot. Success is therefore the
        ' one-element {"Success"} and failures have two elements, so callers can decide from index
        ' 0 alone.
        ReDim Responses(0)
        Responses(0) = "Success"
        Return Responses

    End Function

    Friend Shared Function SecureLoadDBConfiguration(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()

        Dim Responses(1) As String

        Try

            Dim SecurityMessage As String = ""
            ' AndAlso skips ValidUserID entirely when localMasterOverride is True. The override is
            ' also passed on below, so the ConfigFiles directory rule is skipped as well.
            If localMasterOverride = False AndAlso Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadDataLoggingConfiguration", SecurityMessage, False) Then
                Responses(0) = "Error"
                Responses(1) = "Invalid Security Access for Loading Data Logging Configuration" & vbCrLf & vbCrLf & SecurityMessage
                Return Responses
            End If

            Return localLoadDBConfiguration(ConfigurationFilePath, CallDirectly, localMasterOverride)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureLoadDBConfiguration: Main Exception: " & ex.Message) 'Skip logging
            Responses(0) = "Error"
            Responses(1) = "Error Loading Data Logging Configuration"
            Return Responses
        End Try

    End Function

    Private Shared Function localLoadDBConfiguration(ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()

        Try

            ' In VB a Nothing string compares equal to "", so a Nothing path also stops here.
            If ConfigurationFilePath = "" Then
                Dim Responses(1) As String
                Responses(0) = "Error"
                Responses(1) = "Cannot Load Data Logging Configuration, File Name is Blank"
                Return Responses
            End If

            If ConfigurationFilePath = "ConfigFiles" Then
                Dim Responses(1) As String
                Responses(0) = "Error"
                Responses(1) = "Cannot Load Data Logging Configuration, File Name is not specified"
                Return Responses
            End If

            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ' "ConfigFiles\" and "ConfigFiles/" are both 12 characters. Example:
                ' "ConfigFiles\Plant" becomes configFilesDir, the separator and "Plant", and
                ' ".DataLog" is appended further down.
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            If ConfigurationFilePath.StartsWith("\") AndAlso Not ConfigurationFilePath.StartsWith("\\") Then
                ' A single leading backslash makes the path relative to baseDir: "\Data\Plant"
                ' becomes baseDir followed by "Data\Plant". A "\\" prefix is left as it is.
                ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If

            If ConfigurationFilePath.LastIndexOf(System.IO.Path.DirectorySeparatorChar) < 0 Then
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            ' The test ignores case. "Plant.datalog" keeps its own extension, "Plant" becomes
            ' "Plant.DataLog", and "Plant.xml" becomes "Plant.xml.DataLog".
            If Not ConfigurationFilePath.ToLower.EndsWith(".datalog") Then ConfigurationFilePath &= ".DataLog"

            ' As a save, a load asked by a user reads only a file of the ConfigFiles directory.
            If Not localMasterOverride AndAlso ConfigurationFilePath.ToLower <> OASConvert.SetConfigFilePath(ConfigurationFilePath, ".DataLog").ToLower Then
                Dim Responses(1) As String
                Responses(0) = "Error"
                Responses(1) = "File must be loaded from " & OASSystem.configFilesDir & " directory with file extension .DataLog"
                Return Responses
            End If

            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                Return localLoadDBConfigurationProcess(ConfigurationFilePath)
            End If

            Dim uniqueID As String = Guid.NewGuid.ToString

            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("LoadDB", ConfigurationFilePath, uniqueID))
            End SyncLock

            Do

                Threading.Thread.Sleep(50)

            Loop Until m_DBConfigResponses.ContainsKey(uniqueID)

            Dim TempObj As ClassNameAndObject = m_DBConfigResponses.Item(uniqueID)
            m_DBConfigResponses.Remove(uniqueID)
            Return TempObj.Value

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localLoadDBConfiguration: Main Exception: " & ex.Message) 'Skip logging
            Dim Responses(1) As String
            Responses(0) = "Error"
            Responses(1) = "Error loading data logging configuration"
            Return Responses
        End Try


    End Function

    Private Shared Function localLoadDBConfigurationProcess(ByVal ConfigurationFilePath As String) As String()

        Dim Responses(1) As String

        Dim DBConfigurationFile As IO.FileStream = Nothing

        Try

            DBConfigurationFile = New IO.FileStream(ConfigurationFilePath, IO.FileMode.Open, IO.FileAccess.Read)
            Dim DataFormatter As New BinaryFormatter
            DataFormatter.Binder = TypeOnlyBinder.Default
            ' DBs is replaced only after Deserialize returns, so a file that fails to read leaves
            ' the previously loaded configuration in place.
            DBs = DataFormatter.Deserialize(DBConfigurationFile)
            DBs.OPCSystemsRuntimeActive = OASRuntime.m_InRuntime
            DBConfigurationFile.Close()

            m_LastUsedDBConfigurationFilePath = ConfigurationFilePath

        Catch ex As Exception

            Try
                If DBConfigurationFile IsNot Nothing Then DBConfigurationFile.Close()
            Catch exCLoose As Exception
            End Try

            If OASLogs.m_LogErrors Then OASLogs.LogError("LoadDBConfiguration: Exception: " & ex.Message) 'Skip logging
            Responses(0) = "Error"
            Responses(1) = "Error Loading Data Logging Configuration"
            Return Responses
        End Try

        ReDim Responses(0)
        Responses(0) = "Success"
        Return Responses

    End Function

#End Region

    Private Shared Sub ProcessDataLoggingConfigs(ByVal state As Object)

        If OASProcess.m_ProcessValuesMasterShouldBeRunning = False OrElse m_InProcessDataLoggingConfigs = True Then Exit Sub

        m_InProcessDataLoggingConfigs = True

        OASProcess.ThreadCountProcessDataLoggingConfigs += 1
        ' The step values show how far the latest pass got: 1 before ProcessDBConfigs, 2 after it,
        ' and 3 after DBs.ProcessConfigs.
        m_LastProcessDataLoggingConfigsStep = 1
        ' The counter runs from 1 to 1001. A call that finds 1000 raises it to 1001, and the call
        ' after that resets it to 1.
        If m_ProcessDataLoggingConfigsCount > 1000 Then
            m_ProcessDataLoggingConfigsCount = 1
        Else
            m_ProcessDataLoggingConfigsCount += 1
        End If

        ProcessDBConfigs()
        m_LastProcessDataLoggingConfigsStep = 2

        DBs.ProcessConfigs()
        m_LastProcessDataLoggingConfigsStep = 3

        m_InProcessDataLoggingConfigs = False

    End Sub

End Class
