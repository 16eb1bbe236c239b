' Saves and loads the tag configuration file, and exports tag data as CSV strings, after checking
' the caller's permissions. The Secure methods check the user and rewrite the path into the
' ConfigFiles directory with a .Tags extension. They then call the local methods, which either run
' the work on the calling thread or enqueue a request on m_TagConfigQueue under a new GUID and
' poll m_TagConfigResponses until a reply with that GUID appears. The Process methods do the file
' work. The current format flattens tags, the base group, driver interfaces and UDI driver configs
' into one object list headed by a version number. The older format serializes BaseGroup with
' BinaryFormatter and is read only when the list format fails to parse. Save and load report their
' outcome as a string array whose first element is "Success", "Warning" or "Error", with a message
' in the second element for the latter two.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports System.Threading
Imports BrateRa
Imports Avro

Partial Friend Class OASTags



    '************************************************************************************
    '*   Dictionary containing all tags known to the system.
    '*   It is used as a quick way to access a tag via its name.
    '************************************************************************************


    '************************************************************************************
    '*   Save and Load Tag Configurations
    '************************************************************************************
    '
    '*  SecureGetCSVTagStrings returns an array of strings consisting of:
    '***   A dynamic array of strings in the order of: Columns of Names
    '***       NumDesiredColumns
    '***       Array of Column Names desired
    '***       Array of Column Names not available
    '***       NumberOfTags
    '***  returned data will repeat if more than 1 tag so that values are for current tag will be placed in the sequence NumDesiredColumns + NumUnAvailableColumns
    '*   For compatibility with old driver, If DesiredColumns is Nothing or Empty then it will return pertinent tag information, 
    '*  If UseID is true then IDOrNames arg is interpreted as a comma separated list of tag IDs to retieve, 
    '*  otherwise it will be interpered as a suffix filer
    '*  If GetByIDs is true then will loop thru the ids and get the info and return it, NOTE that not found names or ids will not be reurned at all instead of filling in arrays with "No tag Found"
    '*  This data is organized such that the calling system knows what to expect in the data retunred, 
    '*  and makes the calling system indepenent of any new data elements that will be acessable from the IOSConfigWeb
    '******************************************************************************************
    Friend Shared Function SecureGetCSVTagStrings(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DesiredColumns() As String, ByVal CallDirectly As Boolean, Optional ByVal IncludeGroupColumns As Boolean = False) As String()
        ' Two slots, filled only by the error replies; a successful export returns whatever
        ' localReturnCSVTagStrings produced instead.
        Dim returnData(1) As String

        Try
            Dim UserMessage As String = ""

            ' Three separate permissions are checked, one per operation name, and the first that
            ' fails decides which message the caller sees; all three must pass before any tag data
            ' is read.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", UserMessage, False) Then
                returnData(0) = "Error"
                returnData(1) = "Invalid Security Access for Obtaining Tag Group Names" & vbCrLf & vbCrLf & UserMessage
                If m_LogTransactionsConfig Then LogTransaction("*** Tag CSV Export: Invalid Security Access for Obtaining Tag Group Names.")
                Return returnData
            End If

            UserMessage = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", UserMessage, False) Then
                returnData(0) = "Error"
                returnData(1) = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & UserMessage
                If m_LogTransactionsConfig Then LogTransaction("*** Tag CSV Export: Invalid Security Access for Obtaining Tag Names.")
                Return returnData
            End If


            UserMessage = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", UserMessage, False) Then
                returnData(0) = "Error"
                returnData(1) = "Invalid Security Access for Obtaining Tag Parameters" & vbCrLf & vbCrLf & UserMessage
                If m_LogTransactionsConfig Then LogTransaction("*** Tag CSV Export: Invalid Security Access for Obtaining Tag Parameters.")
                Return returnData
            End If

            ' The work is delegated to localReturnCSVTagStrings, whose result is typed loosely, so
            ' it is normalized below to a String array before returning.
            Dim PossibleReturn = localReturnCSVTagStrings(SecUserName, SecPasswordEncrypted, Nothing, DesiredColumns, Nothing, False, 1, CallDirectly, False, IncludeGroupColumns)
            If TypeOf (PossibleReturn) Is String() Then
                Return PossibleReturn
            ElseIf TypeOf (PossibleReturn) Is Object() Then
                Dim local1Array() As Object = PossibleReturn
                Dim returnedData(local1Array.Length - 1) As String
                For localIndex = 0 To local1Array.Length - 1
                    If local1Array(localIndex) Is Nothing Then
                        returnedData(localIndex) = ""
                    Else
                        returnedData(localIndex) = local1Array(localIndex).ToString()
                    End If
                Next
                Return returnedData
            Else
                ' Any other result goes back unchanged; a Nothing result fails both TypeOf tests
                ' and so comes back as Nothing.
                Return PossibleReturn
            End If
        Catch ex As Exception
            ' Any exception collapses into the same generic two-element error; the exception text
            ' goes only to the error log and only when m_LogErrors is set.
            If m_LogErrors Then LogError("Tags: SecureGetCSVTagStrings: Main Exception: " & ex.Message)
            returnData(0) = "Error"
            returnData(1) = "Error Obtaining Tag Group Names"
            Return returnData
        End Try

    End Function

    ''' <summary>
    ''' Normalizes the path and checks permission, then accepts the save only if SetConfigFilePath
    ''' leaves the normalized path unchanged apart from letter case.
    ''' </summary>
    Friend Shared Function SecureSaveConfiguration(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String, ByVal OldVersion As Boolean, ByVal CallDirectly As Boolean) As String()
        Dim returnData(1) As String

        Try

            ' Both an empty path and the bare directory name "ConfigFiles" are refused, because
            ' neither names a file.
            If ConfigurationFilePath = "" Then
                returnData(0) = "Error"
                returnData(1) = "Cannot Save Tag Configuration, File Name is Blank"
                Return returnData
            End If

            If ConfigurationFilePath = "ConfigFiles" Then
                returnData(0) = "Error"
                returnData(1) = "Cannot Save Tag Configuration, File Name is not specified"
                Return returnData
            End If

            ' The 12-character prefix "ConfigFiles\" or "ConfigFiles/" is swapped for
            ' configFilesDir and the platform separator, so "ConfigFiles\Plant.Tags" becomes
            ' configFilesDir & separator & "Plant.Tags".
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            ' A path with one leading backslash is taken as relative to baseDir and the backslash
            ' is dropped; a path starting with "\\" is left as it is.
            If ConfigurationFilePath.StartsWith("\") Then
                If Not ConfigurationFilePath.StartsWith("\\") Then
                    ConfigurationFilePath = baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If

            ' The path as the caller resolved it is kept so it can be compared with the version
            ' SetConfigFilePath produces.
            Dim SaveFilePath As String
            SaveFilePath = ConfigurationFilePath
            ConfigurationFilePath = OASConvert.SetConfigFilePath(ConfigurationFilePath, ".Tags")

            Dim UserMessage As String = ""
            ' The permission check runs after the path checks, so a blank or directory-only name
            ' is reported before any access error.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveTagConfiguration", UserMessage, False) Then
                returnData(0) = "Error"
                returnData(1) = "Invalid Security Access for Saving Tag Configuration" & vbCrLf & vbCrLf & UserMessage
                Return returnData
            End If

            ' The comparison ignores case; any other change SetConfigFilePath makes to the path
            ' counts as a mismatch and refuses the save.
            If SaveFilePath.ToLower <> ConfigurationFilePath.ToLower Then
                returnData(0) = "Error"
                returnData(1) = "File must be saved to " & configFilesDir & " directory with file extension .Tags"
                Return returnData
            End If

            Return localSaveConfiguration(ConfigurationFilePath, OldVersion, True, CallDirectly)
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureSaveConfiguration: Main Exception: " & ex.Message)
            returnData(0) = "Error"
            returnData(1) = "Error Saving Tag Configuration"
            Return returnData
        End Try

    End Function


    ''' <summary>
    ''' Runs the save either inline or through the configuration queue and returns the string array
    ''' that the save produced.
    ''' </summary>
    Friend Shared Function localSaveConfiguration(ByVal ConfigurationFilePath As String, ByVal OldVersion As Boolean, ByVal SaveRetainFiles As Boolean, CallDirectly As Boolean) As String()

        Dim returnData(1) As String

        Try

            ' When the caller asks for direct execution or m_Stopped is set, the save runs on this
            ' thread and the queue is not used.
            If CallDirectly Or m_Stopped Then
                Return localSaveConfigurationProcess(ConfigurationFilePath, OldVersion)
            End If

            ' The payload order is fixed: element 0 is the path and element 1 the OldVersion flag,
            ' and whatever processes the "localSaveConfiguration" request reads them in that
            ' order.
            Dim RequestData(1) As Object
            RequestData(0) = ConfigurationFilePath
            RequestData(1) = OldVersion
            ' A fresh GUID pairs this request with its reply, so concurrent callers each pick up
            ' only their own response.
            Dim keyGuid = Guid.NewGuid.ToString
            ' Enqueueing is done under a lock on the queue object, so producers calling from
            ' several threads are serialized.
            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localSaveConfiguration", RequestData, keyGuid))
            End SyncLock

            ' Blocks the calling thread, checking every 50 ms, until a response keyed by this GUID
            ' has been posted.
            Do
                Thread.Sleep(50)
            Loop Until m_TagConfigResponses.ContainsKey(keyGuid)
            Dim responseData = CType(m_TagConfigResponses.Item(keyGuid), ClassNameAndObject)
            ' The reply is removed once read, so each GUID entry is consumed exactly once and does
            ' not stay in the dictionary.
            m_TagConfigResponses.Remove(keyGuid)
            ' Value carries the String array built by the processing side, normally the result of
            ' localSaveConfigurationProcess.
            Return responseData.Value
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localSaveConfiguration: Main Exception: " & ex.Message)
            returnData(0) = "Error"
            returnData(1) = "Error saving tag configuration"
            Return returnData
        End Try

    End Function

    ''' <summary>
    ''' Writes the file in the older BinaryFormatter format or the current list format, keeps a
    ''' "_Backup" copy, and returns a one-element "Success" or a two-element "Error".
    ''' </summary>
    Private Shared Function localSaveConfigurationProcess(ByVal ConfigurationFilePath As String, ByVal OldVersion As Boolean) As String()
        Dim returnData(1) As String

        Try

            ' EndsWith is case-sensitive here, so only an exact ".tags" is rewritten: "Plant.tags"
            ' loses its last five characters and becomes "Plant.Tags".
            If ConfigurationFilePath.EndsWith(".tags") Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(ConfigurationFilePath.Length - 5) & ".Tags" 'file extension changed to Tags for V8
            End If
            ConfigurationFilePath = OASConvert.SetConfigFilePath(ConfigurationFilePath, ".Tags")

            ' In the older format the whole BaseGroup object graph is serialized into the file.
            If OldVersion Then
                Try
                    ' FileMode.Create replaces any existing file of that name.
                    Using fstream As New FileStream(ConfigurationFilePath, FileMode.Create)
                    ' Construct a BinaryFormatter and use it to serialize the data
                    With New BinaryFormatter
                        .Binder = TypeOnlyBinder.Default
                        .Serialize(fstream, OASTags.BaseGroup)
                    End With
                    End Using
                    ' The path is recorded as last used only after the write succeeds; the copy
                    ' then overwrites any earlier "_Backup" file.
                    m_LastUsedTagConfigurationFilePath = ConfigurationFilePath
                    File.Copy(ConfigurationFilePath, ConfigurationFilePath & "_Backup", True)
                Catch ex As Exception
                    ' Failures inside either format branch return at once, so GC.Collect and the
                    ' "Success" reply are skipped.
                    If m_LogErrors Then LogError("SaveConfiguration: Exception")
                    returnData(0) = "Error"
                    returnData(1) = "Error Saving Tag Configuration" & vbCrLf & "Exception"
                    Return returnData
                End Try
            Else
                Dim localTagWriteValueObject As ClassTag
                Try
                    'open file and store this way rather than binary formatter
                    Dim localListToStore = New List(Of Object)
                    ' The leading 6 is the file version. The loader uses it to decide which
                    ' sections to read: tags at version 3 and up, driver interfaces at 2 and up,
                    ' UDI configs at 6 and up. The sections below must stay in that order.
                    localListToStore.Add(6)
                    ' Tag section: a count, then each key followed by that tag's own stored
                    ' fields. m_Tags is locked so the count matches the entries that follow.
                    SyncLock m_Tags
                        localListToStore.Add(m_Tags.Count)
                        For Each element As KeyValuePair(Of String, Object) In m_Tags
                            localListToStore.Add(element.Key)
                            ' The dictionary value is converted to ClassTag; a value of another
                            ' type would throw and end in the error reply below.
                            localTagWriteValueObject = element.Value
                            localListToStore.AddRange(localTagWriteValueObject.GetDataToStore)
                        Next
                    End SyncLock
                    ' The base group's data follows the tags directly, with no count or key in
                    ' front.
                    localListToStore.AddRange(BaseGroup.GetDataToStore)
                    ' Driver interface section: a count, then each key followed by that
                    ' interface's stored data, written under the dictionary's lock.
                    SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                        localListToStore.Add(DriverInterfaceManager.Instance.m_DriverInterfaces.Count)
                        For Each element As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                            localListToStore.Add(element.Key)
                            Dim localDriverInterfaceObject As ClassDriverInterface = element.Value
                            localListToStore.AddRange(localDriverInterfaceObject.GetDataToStore)
                        Next
                    End SyncLock
                    ' UDI section: a count, then each config's data with no dictionary key; on
                    ' load each config is registered again under its own DriverName.
                    SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                        localListToStore.Add(OASUDI.m_UDIDriverSDK.m_AllDriversConfig.Count)
                        For Each element As KeyValuePair(Of String, Object) In OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                            Dim localConfigObject As ClassUDIConfigValues = element.Value
                            localListToStore.AddRange(localConfigObject.GetDataToStore)
                        Next
                    End SyncLock
                    ' The whole list is converted to bytes in one call and written in one step,
                    ' replacing the file.
                    File.WriteAllBytes(ConfigurationFilePath, ClassByteConvertOldVersion.ToByte(localListToStore.ToArray))
                    m_LastUsedTagConfigurationFilePath = ConfigurationFilePath
                    File.Copy(ConfigurationFilePath, ConfigurationFilePath & "_Backup", True)
                    ' Once a file is saved in the current format, the flag that makes a load
                    ' report "Warning" is cleared.
                    OldTagFileLoaded = False
                Catch ex As Exception
                    If m_LogErrors Then LogError("SaveConfiguration: Exception: " & ex.Message)
                    returnData(0) = "Error"
                    returnData(1) = "Error Saving Tag Configuration"
                    Return returnData
                End Try
            End If

            GC.Collect() 'to improve memory utilization
            ' ReDim shrinks the reply to a single element, so a success reply is exactly
            ' {"Success"}.
            ReDim returnData(0)
            returnData(0) = "Success"
        Catch ex As Exception
            ' An exception outside the format branches gives the two-element error reply.
            If m_LogErrors Then LogError("Tags: localSaveConfiguration: Main Exception")
            ReDim returnData(1)
            returnData(0) = "Error"
            returnData(1) = "Error saving tag configuration"
        End Try


        Return returnData

    End Function

    ''' <summary>
    ''' Checks the load permission unless localMasterOverride is set, delegates the load, and logs
    ''' the load only when it succeeded.
    ''' </summary>
    Friend Shared Function SecureLoadConfiguration(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String, CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()
        Dim returnData(1) As String

        Try

            Dim UserMessage As String = ""
            If Not localMasterOverride Then ' if it is master override then do not check for valid user ID, because it was already checked before the restart to initiate this version of runtime
                If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadTagConfiguration", UserMessage, False) Then
                    returnData(0) = "Error"
                    returnData(1) = "Invalid Security Access for Loading Tag Configuration" & vbCrLf & vbCrLf & UserMessage
                    Return returnData
                End If
            End If

            Dim ReturnValue() As String
            ' All path checks happen in localLoadConfiguration, so they also apply under master
            ' override, except the directory containment check.
            ReturnValue = localLoadConfiguration(ConfigurationFilePath, CallDirectly, localMasterOverride)
            ' The transaction is logged only when the reply is "Success"; a "Warning" load of an
            ' older-format file is not logged here.
            If m_LogTransactionsConfig Then
                If ReturnValue IsNot Nothing Then
                    If ReturnValue(0) = "Success" Then
                        LogTransaction("Tag configuration file: " & ConfigurationFilePath & " loaded by User: " & SecUserName)
                    End If
                End If
            End If
            ' The same "Success"-only rule applies to the OPCUATracking entry.
            If OPCUATracking Then
                If ReturnValue IsNot Nothing Then
                    If ReturnValue(0) = "Success" Then
                        LogCustomString("OPCUATracking", "Tag configuration file: " & ConfigurationFilePath & " loaded by User: " & SecUserName)
                    End If
                End If
            End If
            Return ReturnValue
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureLoadConfiguration: Main Exception: " & ex.Message)
            returnData(0) = "Error"
            returnData(1) = "Error Loading Tag Configuration"
            Return returnData
        End Try

    End Function

    ''' <summary>
    ''' Resolves the file name to a full .Tags path, then runs the load inline or through the
    ''' configuration queue in the same way a save does.
    ''' </summary>
    Private Shared Function localLoadConfiguration(ByVal ConfigurationFilePath As String, CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()

        Dim returnData(1) As String

        Try
            ' Empty paths and the bare name "ConfigFiles" are refused before any path rewriting.
            If ConfigurationFilePath = "" Then
                returnData(0) = "Error"
                returnData(1) = "Cannot Load Tag Configuration, File Name is Blank"
                Return returnData
            End If

            If ConfigurationFilePath = "ConfigFiles" Then
                returnData(0) = "Error"
                returnData(1) = "Cannot Load Tag Configuration, File Name is not specified"
                Return returnData
            End If

            ' The "ConfigFiles\" or "ConfigFiles/" prefix, 12 characters, is replaced by
            ' configFilesDir and the platform separator.
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            ' A name with no separator that does not start with "\" is placed in configFilesDir,
            ' so "Plant" becomes configFilesDir & separator & "Plant".
            If ConfigurationFilePath.LastIndexOf(System.IO.Path.DirectorySeparatorChar) < 0 AndAlso Not ConfigurationFilePath.StartsWith("\") Then
                ConfigurationFilePath = configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            ' The test ignores case, so "Plant.TAGS" is kept as it is while "Plant" becomes
            ' "Plant.Tags".
            If Not ConfigurationFilePath.ToLower.EndsWith(".tags") Then
                ConfigurationFilePath &= ".Tags"
            End If

            ' As a save, a load asked by a user reads only a file of the ConfigFiles directory.
            If Not localMasterOverride AndAlso ConfigurationFilePath.ToLower <> OASConvert.SetConfigFilePath(ConfigurationFilePath, ".Tags").ToLower Then
                ' Only when localMasterOverride is set can a path outside that directory get past
                ' this point.
                returnData(0) = "Error"
                returnData(1) = "File must be loaded from " & configFilesDir & " directory with file extension .Tags"
                Return returnData
            End If

            ' Direct calls, or any call while m_Stopped is set, load on this thread; queued
            ' requests carry only the path string, not an array as saves do.
            If CallDirectly Or m_Stopped Then
                Return localLoadConfigurationProcess(ConfigurationFilePath)
            End If

            ' A new GUID pairs this request with its reply in m_TagConfigResponses.
            Dim keyGuid = Guid.NewGuid.ToString
            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localLoadConfiguration", ConfigurationFilePath, keyGuid))
            End SyncLock

            ' Blocks, checking every 50 ms, until the reply keyed by this GUID appears, then
            ' removes it and returns its Value.
            Do
                Thread.Sleep(50)
            Loop Until m_TagConfigResponses.ContainsKey(keyGuid)
            Dim responseData = CType(m_TagConfigResponses.Item(keyGuid), ClassNameAndObject)
            m_TagConfigResponses.Remove(keyGuid)
            Return responseData.Value

        Catch ex As Exception
            ' Any exception here gives the generic two-element load error.
            If m_LogErrors Then LogError("Tags: localLoadConfiguration: Main Exception: " & ex.Message)
            ReDim returnData(1)
            returnData(0) = "Error"
            returnData(1) = "Error loading Tag configuration"
            Return returnData
        End Try

    End Function

    ''' <summary>
    ''' Replaces the tag, group, driver interface and UDI configuration with the file's contents. It
    ''' tries the list format first and falls back to BinaryFormatter.
    ''' </summary>
    Private Shared Function localLoadConfigurationProcess(ByVal ConfigurationFilePath As String) As String()
        Dim returnData(1) As String
        Dim BegDate As DateTime
        ' BegDate is taken once and passed to every ClassTag and the ClassGroup built from the
        ' file, in UTC or local time according to TimeStampIsUTC.
        If TimeStampIsUTC Then
            BegDate = DateTime.UtcNow
        Else
            BegDate = DateTime.Now
        End If

        Try
            ' Loading is refused while m_InRuntime is set, before any existing configuration is
            ' touched.
            If m_InRuntime Then
                returnData(0) = "Error"
                returnData(1) = "Cannot Load Tag Configuration while in Runtime Mode"
                Return returnData
            End If

            ' As in a save, one leading backslash makes the path relative to baseDir, while "\\"
            ' paths are left as they are.
            If ConfigurationFilePath.StartsWith("\") Then
                If Not ConfigurationFilePath.StartsWith("\\") Then
                    ConfigurationFilePath = baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If

            ' The stream is declared outside the inner Try so the catch below can close it if
            ' deserialization throws.
            Dim fstream As FileStream = Nothing
            Dim useOldLoad As Boolean = False

            Try
                ' Alarm groups are reset to the fixed built-in set, each added with the same
                ' string as key and value, before anything is read from the file.
                SyncLock colAlarmGroups
                    colAlarmGroups.Clear()
                    colAlarmGroups.Add("System", "System")
                    colAlarmGroups.Add("DataLog", "DataLog")
                    colAlarmGroups.Add("OPC", "OPC")
                    colAlarmGroups.Add("Tag Client", "Tag Client")
                    colAlarmGroups.Add("Operator Events", "Operator Events")
                    colAlarmGroups.Add("OPC Alarm And Event", "OPC Alarm And Event")
                    colAlarmGroups.Add("Communications", "Communications")
                    colAlarmGroups.Add(OASFileDataSource.FileDataSourceAlarmGroup, OASFileDataSource.FileDataSourceAlarmGroup)
                End SyncLock

                ' Existing tags are removed and the license's exceeded-tag flag is reset before
                ' the file is read.
                localDeleteAllTags(True)
                OASLicense.RestrictedNumberOfTagsExceeded = False
                useOldLoad = False
                Dim i As Integer
                Try
                    ' The whole file is read and converted to an object list. Any exception from
                    ' here to the end of this Try, such as a bad cast at any index, switches to
                    ' the older-format load.
                    Dim listOfObjects() As Object = ClassByteConvertOldVersion.FromByte(File.ReadAllBytes(ConfigurationFilePath))
                    Dim tagFileVersion As Integer
                    Dim localIndex As Integer = 0
                    ' localIndex is a cursor into the list. The code after each constructor call
                    ' relies on it having moved past the fields that object consumed, so every
                    ' read must match the save order exactly.
                    tagFileVersion = CType(listOfObjects(localIndex), Integer)
                    localIndex += 1
                    ' Both tag dictionaries are cleared under the m_Tags lock before the tag
                    ' section is read.
                    SyncLock m_Tags
                        m_Tags.Clear()
                        m_TagIDs.Clear()
                        ' Files below version 3 have no tag section, so the cursor goes straight
                        ' to the base group marker.
                        If tagFileVersion >= 3 Then
                            Dim numTagsStored As Integer = CType(listOfObjects(localIndex), Integer)
                            localIndex += 1
                            Dim countTagsStored As Integer = numTagsStored
                            Dim key As String
                            For i = 1 To countTagsStored
                                key = CType(listOfObjects(localIndex), String)
                                ' With this fix a version-3 key "Base.Pump1.Speed" becomes
                                ' "Pump1.Speed" before it is used.
                                If tagFileVersion = 3 Then 'fix for issue in V9.1.X file format where Base was incorrectly left on the front of name in V9 dev versions such as 9.0.4
                                    If key.StartsWith("Base.") Then
                                        key = key.Remove(0, 5)
                                    End If
                                End If
                                localIndex = localIndex + 1
                                ' Each entry is a key and a Boolean marker; the tag's fields
                                ' follow only when the marker is True, and a False marker is
                                ' skipped with nothing added.
                                If CType(listOfObjects(localIndex), Boolean) = True Then
                                    localIndex = localIndex + 1 'Done for tagfile backwards compatibility, this tells it this is a ClassTag
                                    Dim localObject As ClassTag = New ClassTag(listOfObjects, localIndex, BegDate, True)
                                    ' For versions 3 and 4 a tag is kept only if its key equals
                                    ' Name, or equals ReferencePath & "." & Name when
                                    ' ReferencePath is set. ReferencePath "Pump1" with Name
                                    ' "Speed" is kept only under key "Pump1.Speed", and mismatches
                                    ' are dropped.
                                    If tagFileVersion < 5 Then
                                        Dim addToDict As Boolean = False
                                        If localObject.ReferencePath = "" Then
                                            If localObject.Name = key Then
                                                addToDict = True
                                            End If
                                        Else
                                            Dim refKey = localObject.ReferencePath & "." & localObject.Name
                                            If refKey = key Then
                                                addToDict = True
                                            End If
                                        End If
                                        If addToDict Then
                                            m_Tags.Add(key, localObject)
                                        End If
                                    Else
                                        m_Tags.Add(key, localObject)
                                    End If
                                Else
                                    localIndex = localIndex + 1
                                End If
                            Next
                        End If
                        ' TagSetChanged is called while the m_Tags lock is still held, after the
                        ' whole tag section has been read.
                        TagSetChanged()
                    End SyncLock
                    ' The base group follows the tags, behind a Boolean marker: True means group
                    ' data follows, False means only the marker is skipped.
                    If CType(listOfObjects(localIndex), Boolean) = True Then
                        localIndex = localIndex + 1 'Done for tagfile backwards compatibility, this tells it this is a ClassGroup
                        BaseGroup = New ClassGroup(listOfObjects, localIndex, BegDate, Nothing)
                    Else
                        localIndex = localIndex + 1
                    End If
                    ' From version 2 on, the driver interface section follows: a count, then a
                    ' key, a marker and data per interface. The dictionary is cleared first.
                    If tagFileVersion >= 2 Then
                        Dim numDriverInterfacesStored As Integer = CType(listOfObjects(localIndex), Integer)
                        localIndex = localIndex + 1
                        Dim countInterfacesStored As Integer = numDriverInterfacesStored
                        Dim key As String
                        SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                            DriverInterfaceManager.Instance.m_DriverInterfaces.Clear()
                            For i = 0 To countInterfacesStored - 1
                                key = CType(listOfObjects(localIndex), String)
                                localIndex = localIndex + 1
                                If CType(listOfObjects(localIndex), Boolean) = True Then
                                    localIndex = localIndex + 1 'Done for tagfile backwards compatibility, this tells it this is a ClassDriverInterface
                                    Dim localObject As ClassDriverInterface = New ClassDriverInterface(listOfObjects, localIndex)
                                    DriverInterfaceManager.Instance.m_DriverInterfaces.Add(key, localObject)
                                    ' Under the license hub, each loaded interface whose driver
                                    ' type is not in the allocated list triggers a license update.
                                    If RunningUnderLicenseHub Then
                                        If Not LicenseHubResponse.AllocatedDrivers.Contains(localObject.DriverTypeAsString) Then
                                            OASLicenseHub.Utils.LicenseHubUtils.UpdateLicense()
                                        End If
                                    End If
                                Else
                                    localIndex = localIndex + 1
                                End If
                            Next
                        End SyncLock
                        ' The driver-change flag is set whenever a driver section was read, even
                        ' when it held no interfaces.
                        ADriverPropertyChanged = True
                    End If
                    ' From version 6 on, the UDI configs follow: a count, then a marker and data
                    ' per config, with no keys. Each config is registered under its own
                    ' DriverName.
                    If tagFileVersion >= 6 Then
                        Dim needToCheckforNewDefaults As Boolean = False
                        Dim numUDIConfigsStored As Integer = CType(listOfObjects(localIndex), Integer)
                        localIndex = localIndex + 1
                        If numUDIConfigsStored > 0 Then
                            For i = 0 To numUDIConfigsStored - 1
                                If CType(listOfObjects(localIndex), Boolean) = True Then
                                    localIndex = localIndex + 1 'Done for tagfile backwards compatibility, this tells it this is a ClassUDIConfigValues
                                    Dim localConfigClass As New ClassUDIConfigValues(listOfObjects, localIndex)
                                    OASUDI.m_UDIDriverSDK.AddDefaults(localConfigClass.DriverName, localConfigClass)
                                    needToCheckforNewDefaults = True
                                Else
                                    localIndex = localIndex + 1
                                End If
                            Next
                        End If

                        ' CheckForNewDefaults runs once, and only when at least one config was
                        ' loaded.
                        If needToCheckforNewDefaults Then
                            OASUDI.m_UDIDriverSDK.CheckForNewDefaults()
                        End If
                    End If
                Catch ex As Exception
                    ' The exception is not logged; it only marks the file for the older-format
                    ' load below, and state already changed above stays as it is.
                    useOldLoad = True
                End Try

                ' The older format deserializes the whole BaseGroup from the file. The flag set
                ' afterwards turns the reply into "Warning".
                If useOldLoad Then
                    fstream = New FileStream(ConfigurationFilePath, FileMode.Open, FileAccess.Read)
                    ' Construct a BinaryFormatter and use it to deserialize the data back to our list
                    With New BinaryFormatter
                        .Binder = TypeOnlyBinder.Default
                        BaseGroup = .Deserialize(fstream)
                    End With
                    BaseGroup.CheckForOldSerialization()
                    fstream.Close()
                    OldTagFileLoaded = True
                End If


                ' The group tree is rebuilt from dotted tag keys: every segment except the last is
                ' a group, created if missing, walking down from BaseGroup. "Area1.Pump1.Speed"
                ' ensures Area1 and Area1.Pump1 exist; keys without a dot need no group.
                Dim localGroup As ClassGroup
                Dim localGroupString As String
                SyncLock m_Tags
                    For Each localString As String In m_Tags.Keys
                        If localString.Contains(".") Then
                            localGroup = BaseGroup
                            Dim localGroupParts() As String = localString.Split(".")
                            For i = 0 To localGroupParts.GetLength(0) - 2
                                localGroupString = localGroupParts(i)
                                If Not localGroup.CheckIfGroupExists(localGroupString) Then
                                    localGroup.AddGroup(localGroupString)
                                End If
                                localGroup = localGroup.GetGroup(localGroupString)
                            Next
                        End If
                    Next
                End SyncLock

                ' The path is recorded and NeedSaveTagFile cleared only after the whole load has
                ' succeeded.
                m_LastUsedTagConfigurationFilePath = ConfigurationFilePath

                NeedSaveTagFile = False
                GC.Collect() 'to improve memory utilization
            Catch ex As Exception
                ' If the older-format stream was opened, it is closed here, and errors while
                ' closing it are ignored.
                If m_LogErrors Then LogError("LoadConfiguration: Error Loading Tag Configuration")
                If useOldLoad Then
                    Try
                        If fstream IsNot Nothing Then
                            fstream.Close()
                        End If
                    Catch exInner As Exception
                    End Try
                End If
                returnData(0) = "Error"
                returnData(1) = "Error Loading Tag Configuration"
                Return returnData
            End Try

            ' A "Warning" reply has two elements with an explanatory message; otherwise the reply
            ' is the single element {"Success"}.
            If OldTagFileLoaded Then
                ReDim returnData(1)
                returnData(0) = "Warning"
                returnData(1) = "The Tag Configuration file that is loaded is from an older version of OPC Systems.NET." & vbCrLf & "If you save over this configuration file it will not be compatible with older OPC Systems.NET versions." & vbCrLf & "You can always perform a CSV Export and Import to update older systems from this newer version if needed."
            Else
                ReDim returnData(0)
                returnData(0) = "Success"
            End If

        Catch ex As Exception
            ' Exceptions outside the load block give the generic two-element load error.
            If m_LogErrors Then LogError("Tags: localLoadConfiguration: Main Exception")
            ReDim returnData(1)
            returnData(0) = "Error"
            returnData(1) = "Error loading Tag configuration"
        End Try

        Return returnData

    End Function

End Class
