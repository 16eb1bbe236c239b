Imports System.IO
Imports System.Net.Security
Imports System.Runtime.Serialization.Formatters.Binary
Imports OASShared
Imports BrilaRel


Partial Friend Class OASDataRoute

#Region "DataRoute Options"
    'DataRoutes Variable, this will be the DataRoutes Variable that can be used internally to the server and the Client (GUI) to communicate with the server

    Friend Shared Function SecureSaveDataRouteConfiguration(SecUserName As String, SecPasswordEncrypted As String, ConfigurationFilePath As String, CallDirectly As Boolean) As String()

        ' Errors use two elements: the word "Error" and a message.
        Dim RetStr(1) As String
        Try

            If ConfigurationFilePath = "" Then
                RetStr(0) = "Error"
                RetStr(1) = "Cannot Save Data Route Configuration, File Name is Blank"
                Return RetStr
            End If

            If ConfigurationFilePath = "ConfigFiles" Then '<- this would be the case if they were to have gotten (and checked out) a file using the Config Files. we need to account for this
                RetStr(0) = "Error"
                RetStr(1) = "Cannot Save Data Route Configuration, File Name is not specified"
                Return RetStr
            End If


            'Verify the Configuration File Path is in the Proper Config Files Directory
            If (ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/")) Then
                ' "ConfigFiles" and its separator are 12 characters.
                ' "ConfigFiles\Plant.DataRoute" becomes "Plant.DataRoute" and is then appended to
                ' configFilesDir and the system's separator.
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            'Fix the path if it was brought over from other file formats where it may reference the root of the drive
            If ConfigurationFilePath.StartsWith("\") AndAlso ConfigurationFilePath.StartsWith("\\") = False Then
                ' A single leading backslash means the root, so "\Routes\A.DataRoute" becomes
                ' baseDir & "Routes\A.DataRoute". UNC paths starting with "\\" are left as they
                ' are.
                ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If

            ' This keeps the path as given. The check below rejects any path that
            ' SetConfigFilePath would still change, so a save is never redirected to a file name
            ' the caller did not send.
            Dim LocalConfigurationFilePath As String = ConfigurationFilePath
            'Fix the path from the client if needed
            ConfigurationFilePath = OASConvert.SetConfigFilePath(ConfigurationFilePath, ".DataRoute")


            Dim RetVal = ""

            'Make sure the Security Access is Valid
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveDataRouteConfiguration", RetVal, False) = False Then
                RetStr(0) = "Error"
                RetStr(1) = "Invalid Security Access for Saving Data Route Configuration" & vbNewLine & vbNewLine & RetVal
                Return RetStr
            End If


            ' The comparison ignores case. A path passes only if it is already in final form and
            ' also resolves inside the config directory.
            If LocalConfigurationFilePath.ToLower <> ConfigurationFilePath.ToLower OrElse IsInConfigFilesDir(ConfigurationFilePath) = False Then
                RetStr(0) = "Error"
                RetStr(1) = "File must be saved to " & OASSystem.configFilesDir & " directory with file extension .DataRoute"
                Return RetStr
            End If

            Return localSaveDataRouteConfiguration(ConfigurationFilePath, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSaveDataRouteConfiguration: Main Exception: " & ex.Message)
            RetStr(0) = "Error"
            RetStr(1) = "Error Saving Data Route Configuration"
            Return RetStr
        End Try

    End Function

    Private Shared Function localSaveDataRouteConfiguration(ConfigurationFilePath As String, CallDirectly As Boolean) As String()
        Dim RetStr(1) As String
        Try
            ' Save runs directly here without any path checks of its own. Validation happens only
            ' in SecureSaveDataRouteConfiguration.
            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                'The Save should not go through the buffer if CallDirectly is specified or the Runtime is not running. In the case of the runtime not running, it only comes through here when
                'transitioning from configure to the Runtime State and we will not be able to respond because buffers are not being polled.
                Return localSaveDataRouteConfigurationProcess(ConfigurationFilePath)
            End If

            'This request will return a value, so set it up with a notification ID and wait for the value to populate

            Dim NotificationID As String = Guid.NewGuid.ToString

            ' The request is handed to the queue together with its ID. The answer arrives in
            ' m_DataRouteConfigResponses under that same ID.
            SyncLock m_DataRouteConfigQueue
                'Add a save request to the queue
                m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("SaveDataRoute", ConfigurationFilePath, NotificationID))
            End SyncLock

            'Wait for the response
            Do
                ' This blocks the calling thread, polling every 50 ms. The loop ends only when a
                ' response for this ID appears.
                Threading.Thread.Sleep(50)
            Loop While m_DataRouteConfigResponses.ContainsKey(NotificationID) = False

            Dim Responses As ClassNameAndObject = m_DataRouteConfigResponses.Item(NotificationID)
            ' The entry is removed once read, so each response is consumed exactly once and does
            ' not stay in the dictionary.
            m_DataRouteConfigResponses.Remove(NotificationID)

            Return Responses.Value

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSaveDataRouteConfiguration: Main Exception: " & ex.Message)
            Return {"Error", "Error saving data route configuration"}
        End Try
    End Function

    Private Shared Function localSaveDataRouteConfigurationProcess(ConfigurationFilePath As String) As String()
        'This function actually does the work of saving data route configuration
        'It is gatewayed via a buffer so that the main OPC Loop can be interrupted so that the configuration can be changed and then resumes the main loop

        Dim RetStr(1) As String

        Try
            ' FileMode.Create truncates an existing file before the serializer writes to it.
            Using strmSave As New FileStream(ConfigurationFilePath, FileMode.Create)
                Dim bnfSave As New BinaryFormatter

                ' tell the formatter which types may be referenced in this serialization
                bnfSave.Binder = TypeOnlyBinder.Default

                bnfSave.Serialize(strmSave, DataRoutes)
            End Using

            'Save the last used data route configuration
            m_LastUsedDataRouteConfigurationFilePath = ConfigurationFilePath

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("SaveDataRouteConfiguration: Exception")
            RetStr(0) = "Error"
            RetStr(1) = "Error Saving Data Route Configuration"
            Return RetStr
        End Try

        ' Success returns a one-element array and every error returns two elements, so callers
        ' should test element 0 rather than the length.
        ReDim RetStr(0)
        RetStr(0) = "Success"
        Return RetStr

    End Function

    Friend Shared Function SecureLoadDataRouteConfiguration(SecUserName As String, SecPasswordEncrypted As String, ConfigurationFilePath As String, CallDirectly As Boolean, localMasterOverride As Boolean) As String()

        Dim RetStr(1) As String
        Try


            Dim RetVal As String = ""
            'Make sure the Security Access is Valid
            If localMasterOverride = False Then
                ' When localMasterOverride is True, the user check is skipped entirely. The path
                ' rules in localLoadDataRouteConfiguration still apply.
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadDataRouteConfiguration", RetVal, False) = False Then
                    RetStr(0) = "Error"
                    RetStr(1) = "Invalid Security Access for Loading Data Route Configuration" & vbNewLine & vbNewLine & RetVal
                    Return RetStr
                End If
            End If

            ' Unlike save, load validates the path after the rights check, inside the local
            ' function.
            Return localLoadDataRouteConfiguration(ConfigurationFilePath, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureLoadDataRouteConfiguration: Main Exception: " & ex.Message)
            RetStr(0) = "Error"
            RetStr(1) = "Error Loading Data Route Configuration"
            Return RetStr
        End Try

    End Function
    Private Shared Function localLoadDataRouteConfiguration(ConfigurationFilePath As String, CallDirectly As Boolean) As String()
        Dim RetStr(1) As String

        Try

            If ConfigurationFilePath = "" Then
                RetStr(0) = "Error"
                RetStr(1) = "Cannot Load Data Route Configuration, File Name is Blank"
                Return RetStr
            End If

            If ConfigurationFilePath = "ConfigFiles" Then '<- this would be the case if they were to have gotten (and checked out) a file using the Config Files. we need to account for this
                RetStr(0) = "Error"
                RetStr(1) = "Cannot Load Data Route Configuration, File Name is not specified"
                Return RetStr
            End If


            'Verify the Configuration File Path is in the Proper Config Files Directory
            If (ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/")) Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            'Fix the path if it was brought over from other file formats where it may reference the root of the drive
            If ConfigurationFilePath.StartsWith("\") AndAlso ConfigurationFilePath.StartsWith("\\") = False Then
                ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If
            ' A bare name such as "Plant" has no separator, so it is placed under configFilesDir
            ' and then given ".DataRoute".
            If ConfigurationFilePath.LastIndexOf(Path.DirectorySeparatorChar) < 0 Then
                ConfigurationFilePath = OASSystem.configFilesDir & Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            'Verify the Configuration File Extension
            If ConfigurationFilePath.ToLower.EndsWith(".dataroute") = False Then
                ConfigurationFilePath = ConfigurationFilePath & ".DataRoute"
            End If

            'Verify the Configuration File Path is in the Proper Config Files Directory
            If ConfigurationFilePath.ToLower <> OASConvert.SetConfigFilePath(ConfigurationFilePath, ".DataRoute").ToLower OrElse IsInConfigFilesDir(ConfigurationFilePath) = False Then
                RetStr(0) = "Error"
                RetStr(1) = "File must be loaded from " & OASSystem.configFilesDir & " directory with file extension .DataRoute"
                Return RetStr
            End If


            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                'The Load should not go through the buffer if CallDirectly is specified or the Runtime is not running. In the case of the runtime not running, it only comes through here when
                'transitioning from configure to the Runtime State and we will not be able to respond because buffers are not being polled.
                Return localLoadDataRouteConfigurationProcess(ConfigurationFilePath)
            End If

            'This request will return a value, so set it up with a notification ID and wait for the value to populate

            Dim NotificationID As String = Guid.NewGuid.ToString

            SyncLock m_DataRouteConfigQueue
                'Add a load request to the queue
                m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("LoadDataRoute", ConfigurationFilePath, NotificationID))
            End SyncLock

            'Wait for the response
            Do
                Threading.Thread.Sleep(50)
            Loop While m_DataRouteConfigResponses.ContainsKey(NotificationID) = False

            Dim Responses As ClassNameAndObject = m_DataRouteConfigResponses.Item(NotificationID)
            m_DataRouteConfigResponses.Remove(NotificationID)

            Return Responses.Value

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localLoadDataRouteConfiguration: Main Exception: " & ex.Message)
            ReDim RetStr(1)
            RetStr(0) = "Error"
            RetStr(1) = "Error loading data route configuration"
            Return RetStr
        End Try
    End Function

    ''' <summary>
    ''' An empty config directory setting makes every path pass. GetFullPath resolves ".." segments,
    ''' so "ConfigFiles\..\x.DataRoute" is judged by where it really lands, not by its text.
    ''' </summary>
    Private Shared Function IsInConfigFilesDir(FilePath As String) As Boolean
        If String.IsNullOrEmpty(OASSystem.configFilesDir) Then Return True
        Dim BaseFull As String = Path.GetFullPath(OASSystem.configFilesDir)
        ' The trailing separator stops a sibling folder from matching by prefix. With a base of
        ' "D:\Cfg", "D:\CfgOld\a.DataRoute" would otherwise pass; against "D:\Cfg\" it fails.
        If BaseFull.EndsWith(Path.DirectorySeparatorChar) = False Then BaseFull &= Path.DirectorySeparatorChar
        Return Path.GetFullPath(FilePath).StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function localLoadDataRouteConfigurationProcess(ConfigurationFilePath As String) As String()
        'This function actually does the work of loading configurations
        'It is gatewayed via a buffer so that the main OPC Loop can be interrupted so that the configuration can be changed and then resumes the main loop

        Dim RetStr(1) As String

        Dim strmLoad As FileStream = Nothing
        Try
            ' Create a FileStream that will read data from file.
            strmLoad = New FileStream(ConfigurationFilePath, FileMode.Open, FileAccess.Read)
            ' Create a BinaryFormatter object to perform the deserialization
            Dim bnfLoad As New BinaryFormatter
            ' tell the formatter which types may be referenced in this serialization
            bnfLoad.Binder = TypeOnlyBinder.Default
            'load the data route configuration into the main data routes object
            DataRoutes = CType(bnfLoad.Deserialize(strmLoad), ClassDataRoutes)

            ' The flag read from the file is overwritten with the current runtime state.
            DataRoutes.OPCSystemsRuntimeActive = OASRuntime.m_InRuntime

            'Close the file
            strmLoad.Close()

            'Save the last used configuration
            m_LastUsedDataRouteConfigurationFilePath = ConfigurationFilePath

        Catch ex As Exception
            ' The close is wrapped on its own so that a failing close still reaches the error
            ' return below.
            Try
                If strmLoad IsNot Nothing Then strmLoad.Close()
            Catch
            End Try
            If OASLogs.m_LogErrors Then OASLogs.LogError("LoadDatRouteConfiguration: Exception")

            RetStr(0) = "Error"
            RetStr(1) = "Error Loading Data Route Configuration"
            Return RetStr
        End Try

        ReDim RetStr(0)
        RetStr(0) = "Success"
        Return RetStr
    End Function


    Friend Shared Function SecureCSVImportDataRoutesWithFields(SecUserName As String, SecPasswordEncrypted As String, DataRouteValues() As Object, CallDirectly As Boolean, locCSV_DataRoute_With_Fields As CSV_DB_With_Fields, UseProtobuf As Boolean) As String()

        Dim RetStr(1) As String
        Try
            Dim locRetVal As String = ""

            'Make sure the Security Access is Valid
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataRouteGroup", locRetVal, False) = False Then
                RetStr(0) = "Error"
                RetStr(1) = "Invalid Security Access for Adding Data Route Groups" & vbNewLine & vbNewLine & locRetVal
                Return RetStr
            End If
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataRouteParameter", locRetVal, False) = False Then
                RetStr(0) = "Error"
                RetStr(1) = "Invalid Security Access for Setting Data Route Parameters" & vbNewLine & vbNewLine & locRetVal
                Return RetStr
            End If

            Return localCSVImportDataRoutesWithFields(DataRouteValues, CallDirectly, locCSV_DataRoute_With_Fields, UseProtobuf)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureCSVImportDataRoutesWithFields: Main Exception: " & ex.Message)
            RetStr(0) = "Error"
            RetStr(1) = "Error Adding Data Route Groups"
            Return RetStr
        End Try

    End Function
    ''' <summary>
    ''' This function has no Try of its own, so exceptions surface in
    ''' SecureCSVImportDataRoutesWithFields and are reported there.
    ''' </summary>
    Private Shared Function localCSVImportDataRoutesWithFields(Values As Object(), CallDirectly As Boolean, locCSV_DataRoutes_With_Fields As CSV_DB_With_Fields, UseProtobuf As Boolean) As String()
        If CallDirectly = True Or OASRuntime.m_Stopped = True Then
            'The import should not go through the buffer if CallDirectly is specified or the Runtime is not running. In the case of the runtime not running, it only comes through here when
            'transitioning from configure to the Runtime State and we will not be able to respond because buffers are not being polled.
            Return localCSVImportDataRoutesWithFieldsProcess(Values, locCSV_DataRoutes_With_Fields, UseProtobuf)
        End If

        'This request will return a value, so set it up with a notification ID and wait for the value to populate

        Dim NotificationID As String = Guid.NewGuid.ToString

        ' The three arguments travel as one object. Index 0 holds the values, 1 the field layout
        ' and 2 the protobuf flag.
        Dim locData(2) As Object
        locData(0) = Values
        locData(1) = locCSV_DataRoutes_With_Fields
        locData(2) = UseProtobuf

        SyncLock m_DataRouteConfigQueue
            'Add an import request to the queue
            m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localCSVImportDataRoutesWithFields", locData, NotificationID))
        End SyncLock

        'Wait for the response
        Do
            Threading.Thread.Sleep(50)
        Loop While m_DataRouteConfigResponses.ContainsKey(NotificationID) = False

        Dim Responses As ClassNameAndObject = m_DataRouteConfigResponses.Item(NotificationID)
        m_DataRouteConfigResponses.Remove(NotificationID)

        Return Responses.Value
    End Function


#End Region

End Class
