' Saves and loads the shared Recipes object as a BinaryFormatter stream, and imports recipes from
' CSV strings, with each Secure entry checking user rights before handing off to its local worker.
' Loads and CSV imports run on the caller's thread when CallDirectly is set or the runtime is
' stopped; otherwise they are queued on m_RecipeConfigQueue under a fresh GUID and the caller
' blocks in TakeRecipeConfigResponse until the matching reply arrives. A successful load replaces
' Recipes wholesale, and both a load and a save record the path in
' m_LastUsedRecipeConfigurationFilePath. Every result is a string array: {"Success"} with one
' element, or {"Error", message} with two.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization

Partial Class OASRecipes

    '-----------------------------------------------------------------------------------------------
    ' Save Recipe Configuration Process
    '-----------------------------------------------------------------------------------------------
    Private Shared Function localSaveRecipeConfigurationProcess(ConfigurationFilePath As String) As String()
        ' Starts in the two-element error shape; the success path reallocates to one element, so
        ' callers must test element 0 before reading element 1.
        Dim RetStr() As String = New String(1) {}

        Try

            Try

                ' FileMode.Create overwrites any existing file at this path, and the Using block
                ' closes the stream even when Serialize throws.
                Using fsSave As New System.IO.FileStream(ConfigurationFilePath, IO.FileMode.Create)
                    Dim bfSave As New BinaryFormatter()
                    bfSave.Binder = TypeOnlyBinder.Default
                    ' Serializes the whole shared Recipes object graph in one call, so every
                    ' recipe goes into the file together.
                    bfSave.Serialize(fsSave, Recipes)
                End Using

                ' Set only after the write completes, so a failed save leaves the previously
                ' remembered path unchanged.
                m_LastUsedRecipeConfigurationFilePath = ConfigurationFilePath

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("SaveRecipeConfiguration: Exception")
                RetStr(0) = "Error"
                RetStr(1) = "Error Saving Recipe Configuration"
                Return RetStr

            End Try

            ' Reached only when the inner Try did not return, meaning the file was written.
            RetStr = New String(0) {}
            RetStr(0) = "Success"
            Return RetStr

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSaveRecipeConfiguration: Main Exception")
            RetStr = New String(1) {}
            RetStr(0) = "Error"
            RetStr(1) = "Error saving recipe configuration"
            Return RetStr
        End Try

    End Function
    '-----------------------------------------------------------------------------------------------
    ' Load Recipe Configuration Configuration
    '-----------------------------------------------------------------------------------------------
    Friend Shared Function SecureLoadRecipeConfiguration(SecUserName As String, SecPasswordEncrypted As String, ConfigurationFilePath As String, CallDirectly As Boolean, localMasterOverride As Boolean) As String()
        Dim RetStr() As String = New String(1) {}

        Try
            Dim RetMsg As String = ""

            ' AndAlso short-circuits, so with localMasterOverride set ValidUserID is never called
            ' and no rights are needed.
            If localMasterOverride = False AndAlso OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadRecipeConfiguration", RetMsg, False) = False Then
                RetStr(0) = "Error"
                RetStr(1) = "Invalid Security Access for Loading Recipe Configuration" & vbCrLf & vbCrLf & RetMsg
                Return RetStr
            End If

            ' The override flag is passed on and also lifts the directory check in
            ' localLoadRecipeConfiguration.
            Return localLoadRecipeConfiguration(ConfigurationFilePath, CallDirectly, localMasterOverride)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureLoadRecipeConfiguration: Main Exception: " & ex.Message)
            RetStr(0) = "Error"
            RetStr(1) = "Error Loading Recipe Configuration"
            Return RetStr
        End Try

    End Function
    Private Shared Function localLoadRecipeConfiguration(ConfigurationFilePath As String, CallDirectly As Boolean, localMasterOverride As Boolean) As String()
        Dim RetStr() As String = New String(1) {}

        Try

            ' The path is normalized in a fixed order. For example, "ConfigFiles\Batch" loses its
            ' prefix, becomes configFilesDir plus separator plus "Batch", passes the separator
            ' test unchanged, then gains ".Recipes".
            If ConfigurationFilePath = "" Then
                RetStr(0) = "Error"
                RetStr(1) = "Cannot Load Recipe Configuration, File Name is Blank"
                Return RetStr
            End If

            ' The bare directory name is rejected here, before the prefix strip below could leave
            ' an empty file name.
            If ConfigurationFilePath = "ConfigFiles" Then
                RetStr(0) = "Error"
                RetStr(1) = "Cannot Load Recipe Configuration, File Name is not specified"
                Return RetStr
            End If

            'Remove the file path string if it is in the file path name
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ' 12 is the length of "ConfigFiles\" or "ConfigFiles/", so exactly the prefix and
                ' its separator are dropped.
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            'Add the base directory of OAS if it starts with a "\"
            If ConfigurationFilePath.StartsWith("\") AndAlso Not ConfigurationFilePath.StartsWith("\\") Then
                ' A single leading backslash is taken as relative to baseDir: "\Data\A" becomes
                ' baseDir followed by "Data\A". UNC paths starting with "\\" are left alone.
                ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If

            'Add the OAS Config Files directory if just a file name is specified
            If (ConfigurationFilePath.LastIndexOf(IO.Path.DirectorySeparatorChar) < 0) Then
                ' With no separator anywhere the value is a bare file name, for example "Batch"
                ' becomes configFilesDir, separator, "Batch".
                ConfigurationFilePath = OASSystem.configFilesDir & IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            'Add the file extension if it isn't specified
            If Not ConfigurationFilePath.ToLower.EndsWith(".recipes") Then
                ' The test ignores case, so "Mix.RECIPES" is kept as is, while "Mix.xml" becomes
                ' "Mix.xml.Recipes".
                ConfigurationFilePath = ConfigurationFilePath & ".Recipes"
            End If

            ' As a save, a load asked by a user reads only a file of the ConfigFiles directory.
            If Not localMasterOverride AndAlso ConfigurationFilePath.ToLower <> FENREVELConvert.SetConfigFilePath(ConfigurationFilePath, ".Recipes").ToLower Then
                RetStr(0) = "Error"
                RetStr(1) = "File must be loaded from " & OASSystem.configFilesDir & " directory with file extension .Recipes"
                Return RetStr
            End If

            ' The same dispatch rule as the other recipe calls: inline when asked, or when the
            ' runtime is stopped and no worker drains the queue.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localLoadRecipeConfigurationProcess(ConfigurationFilePath)
            End If

            'Create a unique identifier for this instance
            Dim UniqueID As String = System.Guid.NewGuid.ToString

            'Add a request to the queue
            SyncLock m_RecipeConfigQueue
                ' The worker receives the already resolved full path, so it does not repeat the
                ' normalization or the directory check.
                m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localLoadRecipeConfiguration", ConfigurationFilePath, UniqueID))
            End SyncLock

            'Wait for the response and remove it from the response queue
            Dim CNao As ClassNameAndObject = TakeRecipeConfigResponse(UniqueID)

            'Return the result provided
            Return CType(CNao.Value, String())

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localLoadRecipeConfiguration: Main Exception: " & ex.Message)
            ' Reallocated so the error result always has two elements, whatever shape RetStr had
            ' before.
            RetStr = New String(1) {}
            RetStr(0) = "Error"
            RetStr(1) = "Error loading recipe configuration"
            Return RetStr
        End Try

    End Function
    ''' <summary>
    ''' Performs the actual read. It is called either inline by localLoadRecipeConfiguration or by
    ''' the queue worker with the resolved path.
    ''' </summary>
    Private Shared Function localLoadRecipeConfigurationProcess(ConfigurationFilePath As String) As String()
        Dim RetStr() As String = New String(1) {}

        Try

            ' Declared outside the inner Try so the Catch can still close a stream that opened
            ' before Deserialize failed.
            Dim fsLoad As IO.FileStream = Nothing

            Try

                'Load the recipes
                fsLoad = New IO.FileStream(ConfigurationFilePath, IO.FileMode.Open, IO.FileAccess.Read)
                Dim bfLoad As New BinaryFormatter()
                bfLoad.Binder = TypeOnlyBinder.Default
                ' The cast happens before the assignment, so if the file holds another type the
                ' cast throws and Recipes keeps its previous contents.
                Recipes = DirectCast(bfLoad.Deserialize(fsLoad), ClassRecipes)
                ' The runtime flag is not taken from the file; it is set from the current runtime
                ' state after every load.
                Recipes.OPCSystemsRuntimeActive = OASRuntime.m_InRuntime
                ' Closed before the possible re-save below, which reopens the same path with
                ' FileMode.Create.
                fsLoad.Close()

                'Remember the loaded configuration
                m_LastUsedRecipeConfigurationFilePath = ConfigurationFilePath

                'If the Provider numbers are automatic for providers created before 22.4, 
                'then save the configuration so they are not automatic next time
                If ProviderNumbersBefore22.LoadingDefaultsFromBefore22 AndAlso Recipes.LoadedWithProviderNumbersBefore22 Then
                    ' Writes the just-loaded configuration back to the same file. Its returned
                    ' status is not checked, so the load still reports Success either way.
                    localSaveRecipeConfigurationProcess(ConfigurationFilePath)
                End If

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("LoadRecipeConfiguration: Exception")
                Try
                    ' The nested Try keeps a failing Close from replacing the load error returned
                    ' below.
                    If fsLoad IsNot Nothing Then fsLoad.Close()
                Catch ex2 As Exception
                    'Just catch and return original error
                End Try
                RetStr(0) = "Error"
                RetStr(1) = "Error Loading Recipe Configuration"
                Return RetStr
            End Try

            'Return Success Status
            RetStr = New String(0) {}
            RetStr(0) = "Success"
            Return RetStr

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localLoadRecipeConfiguration: Main Exception")
            RetStr = New String(1) {}
            RetStr(0) = "Error"
            RetStr(1) = "Error loading recipe configuration"
            Return RetStr
        End Try

    End Function


    '-----------------------------------------------------------------------------------------------
    ' Recipe CSV Import Implementation
    '-----------------------------------------------------------------------------------------------
    Friend Shared Function SecureCSVImportRecipes(SecUserName As String, SecPasswordEncrypted As String, RecipeStrings() As String, CallDirectly As Boolean) As String()
        ' Both AddRecipe and SetRecipeParameter rights are required; the first missing right
        ' returns at once and the second check is skipped.
        Dim RetStr() As String = New String(1) {}

        Try
            Dim RetMsg As String = ""

            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddRecipe", RetMsg, False) = False Then
                RetStr(0) = "Error"
                RetStr(1) = "Invalid Security Access for Adding Recipe" & vbCrLf & vbCrLf & RetMsg
                Return RetStr
            End If

            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRecipeParameter", RetMsg, False) = False Then
                RetStr(0) = "Error"
                RetStr(1) = "Invalid Security Access for Setting Recipe Parameters" & vbCrLf & vbCrLf & RetMsg
                Return RetStr
            End If

            Return localCSVImportRecipes(RecipeStrings, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureCSVImportRecipes: Main Exception: " & ex.Message)
            RetStr(0) = "Error"
            RetStr(1) = "Error performing CSV Import for Recipes"
            Return RetStr
        End Try

    End Function
    Private Shared Function localCSVImportRecipes(RecipeStrings() As String, CallDirectly As Boolean) As String()
        Dim RetStr() As String = New String(1) {}

        Try

            ' Runs inline when asked to, or when the runtime is stopped; otherwise it follows the
            ' same queue-and-wait route as a load.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localCSVImportRecipesProcess(RecipeStrings)
            End If

            'Create a unique identifier for this instance
            Dim UniqueID As String = System.Guid.NewGuid.ToString

            'Add a request to the queue
            SyncLock m_RecipeConfigQueue
                ' The request carries the caller's array of CSV lines as its payload, under this
                ' call's own GUID.
                m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localCSVImportRecipes", RecipeStrings, UniqueID))
            End SyncLock

            'Wait for the response and remove it from the response queue
            Dim CNao As ClassNameAndObject = TakeRecipeConfigResponse(UniqueID)

            'Return the result provided
            Return CType(CNao.Value, String())

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localCSVImportRecipes: Main Exception: " & ex.Message)
            RetStr(0) = "Error"
            ' Unlike the other error paths in this file, the message returned here includes the
            ' exception text.
            RetStr(1) = "Main Exception Error: " & ex.Message
            Return RetStr
        End Try

    End Function


End Class
