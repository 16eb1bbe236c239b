' Keeps, for one connected client, the set of tags it watches and a queue of incoming tag values.
' It turns that queue into outgoing packets that carry only values that changed since the last
' send. The tag-list methods (the constructor, AddClientTags, AddClientTagsWithAllTags and
' RefreshClientTags) fill colClientTagPoints and register driver-interface names in the shared
' ModuleCommon lists, using CheckForArrayItem to map array elements and bits to their base tag.
' Producers push batches of ClassClientTagDataSource through UpdateValues or SetTagsAsBad;
' localGetDataToSend drains the queue, compares each value with colValuesReceived and builds
' either an object-array packet or a ProtoBuf Client_Tag_Data message. For client version 2,
' ProcessDataToByteQueue prebuilds byte packets on a thread and SendData joins them; the nested
' SyncLock blocks in the tag-list methods and in localGetDataToSend all begin with m_TagIndexList.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text
Imports System.IO

''' <summary>
''' Serializable together with ISerializable means the formatter calls GetObjectData to write and
''' the protected New(SerializationInfo, StreamingContext) to read. Both match fields by name
''' through reflection, so renaming a field changes what an existing stream restores into it.
''' </summary>
<Serializable>
Public Class ClassClientTagsHostData
    Implements ISerializable
    ''' <summary>
    ''' Set when the not-licensed system error is logged in localGetDataToSend, so the matching
    ''' licensed entry is logged only once after the DataLog license comes back.
    ''' </summary>
    Private m_SystemErrorLicense2 As Boolean = False
    ''' <summary>
    ''' Set of tag names this client watches; key and value are the same string. Membership decides
    ''' which queued values are sent. Every access locks the dictionary itself, and the tag-list
    ''' methods take this lock after m_TagIndexList and both ModuleCommon driver-interface lists.
    ''' </summary>
    Friend colClientTagPoints As New System.Collections.Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Parameter paths marked bad by SetTagsAsBad. While a path is listed, good-quality values for
    ''' it are held back, and bad-quality values for it are still sent even when the path is not in
    ''' colClientTagPoints. Requesting the tag again through any add or refresh call takes it off
    ''' this list.
    ''' </summary>
    Private colTagsToDisable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Last value sent for each path, stored as a ClassClientTagDataSource. localGetDataToSend
    ''' compares each new value against it (quality, then timestamp, then string form) to decide
    ''' whether to send; removing an entry makes the next value for that tag count as changed.
    ''' </summary>
    Private colValuesReceived As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Slot count of the object-array header: version, license number, the constant 1, numeric
    ''' client id or instance GUID, and the number of values that follow.
    ''' </summary>
    Private m_NumberOfHeaderRows As Integer = 5
    ''' <summary>
    ''' Each item is a whole ClassClientTagDataSource() batch from UpdateValues or SetTagsAsBad, not
    ''' a single value. localGetDataToSend empties it by swapping in a new queue, and a full refresh
    ''' in the add methods discards it the same way.
    ''' </summary>
    Private m_DataQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' m_NumberOfValuesQueued, m_NumberOfBadValuesQueued and m_NumberOfValuesInDataQueue count
    ''' single values rather than batches, and are only increased while networking transaction
    ''' logging is on; LogInfo reports them.
    ''' </summary>
    Private m_NumberOfValuesQueued As Long
    Private m_NumberOfBadValuesQueued As Long
    Private m_NumberOfValuesInDataQueue As Long
    ''' <summary>
    ''' Used only when m_ClientVersion is 2: ready byte packets built by ProcessDataToByteQueueWork
    ''' wait here until SendData joins them into one buffer and empties the queue.
    ''' </summary>
    Private m_DataByteArrayQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Client identifier. Substrings in it set the service flags in the constructor, and it fills
    ''' header slot 3 whenever no positive numeric client id is passed.
    ''' </summary>
    Private m_OPCSystemsInstanceGUID As String
    ''' <summary>
    ''' Sum of license bit values computed by the constructor and RefreshClientTags; it goes into
    ''' header slot 1 of every packet except the not-licensed replies, which send 0.
    ''' </summary>
    Private m_LastLicenseNumber As Integer
    Friend SyncConnection As Boolean = False
    ''' <summary>
    ''' Set to the current UTC time by most packet-building paths in localGetDataToSend.
    ''' </summary>
    Friend LastSendTime As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Throttles the ServiceTimeUpdate value: ProtoBuf heartbeat packets and DB data-change packets
    ''' add it only when more than one second has passed since this time.
    ''' </summary>
    Friend LastTimeServiceTimeUpdateAdded As DateTime = DateTime.UtcNow
    Friend LastWatchDogDateTime As DateTime = DateTime.UtcNow
    Friend WatchdogRate As Integer = 5
    ''' <summary>
    ''' Reentry guard for localGetDataToSend. While it is True, another call returns Nothing for
    ''' client version 2 or a header-only packet otherwise; the builder sets it back to False before
    ''' each return that follows setting it.
    ''' </summary>
    Private m_InSendData As Boolean = False
    ''' <summary>
    ''' Set when the GUID contains DBDataChange_. It turns on the DataLog license check and the
    ''' appended ServiceTimeUpdate value in localGetDataToSend; IsDriverInterfaceTags and
    ''' m_IsUDPValues_Service are set from the GUID too but are only written to the log in this
    ''' class.
    ''' </summary>
    Friend IsDBDataChangeTags As Boolean = False
    Friend IsDriverInterfaceTags As Boolean = False
    Private m_IsUDPValues_Service As Boolean = False
    ''' <summary>
    ''' Tags waiting for removal. AddClientTagsWithAllTags adds tags the client no longer lists,
    ''' every add or refresh call takes a re-requested tag back out, and AllTagsToBeRemoved returns
    ''' the list.
    ''' </summary>
    Friend m_TagsToRemove As New Dictionary(Of String, Object)
    'Version 2 Values
    Private m_PacketVersion As Integer = 1
    ''' <summary>
    ''' Base tag path to a Dictionary(Of String, Object) whose keys are element numbers as text and
    ''' whose values are the requested element names, filled by CheckForArrayItem; for example
    ''' Pump.Value maps to {"3" → "Pump.Value[3]"}. m_TagsThatAreBits has the same shape keyed by
    ''' bit number; m_TagsThatAreJSON is keyed by the JSON part of the name.
    ''' </summary>
    Friend m_TagsThatAreArrays As New Dictionary(Of String, Object)
    Friend m_TagsThatAreBits As New Dictionary(Of String, Object)
    Friend m_TagsThatAreJSON As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Set when the GUID contains LOCALHOST in any letter case; in this class it is only written to
    ''' the log.
    ''' </summary>
    Private m_IsLocalService As Boolean = False
    ''' <summary>
    ''' Snapshot of the drained m_DataQueue, one ClassClientTagDataSource() batch per slot, replaced
    ''' on every data build.
    ''' </summary>
    Private arrOfClassClientTagDataSources() As Object = {}
    ''' <summary>
    ''' Both are reset to 0 at the start of every data build; the outer loop of that build starts
    ''' from m_LastIndexForClientTagDataSources.
    ''' </summary>
    Private m_LastSendDataTagDataSourceIndex As Integer
    Private m_LastIndexForClientTagDataSources As Integer
    ''' <summary>
    ''' Client tag name to the integer index the client supplied; above packet version 2 that index
    ''' is sent instead of the name. Its lock is the first one taken by every tag-list method and by
    ''' localGetDataToSend.
    ''' </summary>
    Private m_TagIndexList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' True once the DataLog not-licensed alarm has been queued. It stops duplicate alarms and, for
    ''' DB data-change clients with an empty queue, makes localGetDataToSend send a not-licensed
    ''' header instead of a ServiceTimeUpdate value.
    ''' </summary>
    Private m_PrevNotLicensedAlarm As Boolean = False
    ''' <summary>
    ''' Set by StoreDataQueueToDisk when it starts, whether or not the file write then succeeds.
    ''' </summary>
    Friend LastDataBufferWriteTime As DateTime = DateTime.UtcNow
    Friend UserLoggedIn As String
    ''' <summary>
    ''' The value 2 routes SendData through the prebuilt byte packets in m_DataByteArrayQueue and
    ''' lets ProcessDataToByteQueue start its worker; any other value builds packets on demand.
    ''' </summary>
    Private m_ClientVersion As Integer = 0
    ''' <summary>
    ''' Lets ProcessDataToByteQueue start only one worker thread at a time; the worker clears it
    ''' when it finishes.
    ''' </summary>
    Private m_ProcessDataToByteQueueWorkPending As Boolean = False
    ''' <summary>
    ''' ProtoBuf choice given at construction, used by StoreDataQueueToDisk; SendData callers pass
    ''' their own flag.
    ''' </summary>
    Private m_UsingProtobuf As Boolean = False
    ''' <summary>
    ''' Set when the GUID contains DataRoute. A value whose quality matches the last one sent is
    ''' then compared by string form only, so a new timestamp alone does not resend it.
    ''' </summary>
    Private m_doNotCheckTimestamp As Boolean = False
    ''' <summary>
    ''' Set when the GUID contains UIEngine; the tag-list methods then clear colClientTagPoints
    ''' first, so each call replaces the watched set instead of adding to it.
    ''' </summary>
    Private m_IsUIEngine As Boolean = False

    'providing high level access to internals for simple concurrency
    Friend Function ContainsTag(tagBase As String) As Boolean
        ' Matches either the exact key or the key plus .Value, so Pump finds a watched entry
        ' Pump.Value. Null or empty input and any exception give False.
        If String.IsNullOrEmpty(tagBase) Then Return False
        Try
            SyncLock colClientTagPoints
                Return colClientTagPoints.ContainsKey(tagBase) OrElse
                 colClientTagPoints.ContainsKey(tagBase & ".Value")
            End SyncLock
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the watched names under the lock and strips a trailing .Value in any letter case, so
    ''' Pump.Value and Pump.VALUE both give Pump. The length test keeps a key that is exactly .Value
    ''' whole. Both Pump and Pump.Value being watched yields Pump twice. An exception returns
    ''' whatever was collected before it.
    ''' </summary>
    Friend Function GetWatchedTagBases() As System.Collections.Generic.List(Of String)
        Dim bases As New System.Collections.Generic.List(Of String)
        Try
            SyncLock colClientTagPoints
                For Each key As String In colClientTagPoints.Keys
                    If Not String.IsNullOrEmpty(key) Then
                        Dim tagBase As String = key
                        If tagBase.Length > 6 AndAlso tagBase.EndsWith(".Value", StringComparison.OrdinalIgnoreCase) Then
                            tagBase = tagBase.Substring(0, tagBase.Length - 6)
                        End If
                        bases.Add(tagBase)
                    End If
                Next
            End SyncLock
        Catch
        End Try
        Return bases
    End Function
    Friend Sub LogInfo()
        ' Writes one multi-line snapshot of flags and collection sizes to the Network_TagsHostData
        ' log, only while networking transaction logging is on; the sizes are read without taking
        ' the collections' locks, and any failure is swallowed.
        If OASLogs.m_LogTransactionsNetworking = True Then
            Try
                Dim TempStringBuild As New System.Text.StringBuilder
                TempStringBuild.AppendLine("Instance: " & m_OPCSystemsInstanceGUID)
                TempStringBuild.AppendLine(" IsLocalService: " & m_IsLocalService.ToString)
                TempStringBuild.AppendLine(" IsDBDataChangeTags: " & IsDBDataChangeTags.ToString)
                TempStringBuild.AppendLine(" IsDriverInterfaceTags: " & IsDriverInterfaceTags.ToString)
                TempStringBuild.AppendLine(" IsUDPValues_Service: " & m_IsUDPValues_Service.ToString)
                TempStringBuild.AppendLine(" Number of colClientTagPoints: " & colClientTagPoints.Count.ToString)
                TempStringBuild.AppendLine(" Number of colValuesReceived: " & colValuesReceived.Count.ToString)
                TempStringBuild.AppendLine(" Number of colTagsToDisable: " & colTagsToDisable.Count.ToString)
                TempStringBuild.AppendLine(" Number of m_TagsToRemove: " & m_TagsToRemove.Count.ToString)
                TempStringBuild.AppendLine(" Number of m_DataQueue: " & m_DataQueue.Count.ToString)
                TempStringBuild.AppendLine(" Number of Values in Data Queue " & m_NumberOfValuesInDataQueue.ToString)
                TempStringBuild.AppendLine(" Total number of values queued: " & m_NumberOfValuesQueued.ToString)
                TempStringBuild.AppendLine(" Total number of bad values queued: " & m_NumberOfBadValuesQueued.ToString)
                OASLogs.LogCustomString("Network_TagsHostData", TempStringBuild.ToString)
            Catch ex As Exception

            End Try
        End If
    End Sub
    Public Sub New(OPCSystemsInstanceGUID As String, Tags() As String,
                   TagIndexes() As Integer, RequestedPacketVersion As Integer,
                   PostOnlyLatestValue As Boolean, UserName As String, NewClientVersion As Integer, UseProtobuf As Boolean)
        ' Sets the client options, derives service flags from substrings of
        ' OPCSystemsInstanceGUID, registers the requested tags and their driver-interface names,
        ' and computes m_LastLicenseNumber. Any exception, such as a null GUID or a TagIndexes
        ' array shorter than the non-empty tags, is logged and swallowed, and the steps after it
        ' do not run.
        Try
            m_UsingProtobuf = UseProtobuf
            m_ClientVersion = NewClientVersion
            UserLoggedIn = UserName
            m_PacketVersion = RequestedPacketVersion
            LastSendTime = DateTime.UtcNow
            LastTimeServiceTimeUpdateAdded = DateTime.UtcNow
            ' ToUpper makes this one test case-insensitive; the Contains tests below are
            ' case-sensitive, so uiengine in lower case does not set m_IsUIEngine.
            If OPCSystemsInstanceGUID.ToUpper.Contains("LOCALHOST") Then
                m_IsLocalService = True
            Else
                m_IsLocalService = False
            End If
            If OPCSystemsInstanceGUID.Contains("UIEngine") = True Then
                m_IsUIEngine = True
            End If
            If OPCSystemsInstanceGUID.Contains("DataRoute") = True Then
                m_doNotCheckTimestamp = True
            End If
            If OPCSystemsInstanceGUID.Contains("DBDataChange_") Then
                IsDBDataChangeTags = True
            Else
                IsDBDataChangeTags = False
            End If
            If OPCSystemsInstanceGUID.Contains("Driver_Service") Then
                IsDriverInterfaceTags = True
            Else
                IsDriverInterfaceTags = False
            End If
            If OPCSystemsInstanceGUID.Contains("LocalValuesForUDPBroadcast") Then
                m_IsUDPValues_Service = True
            End If
            Dim l_TagName As String
            Dim BitPosition As Integer = 0
            Dim l_ArrayDriverInterfaceName As String

            'Create list of the tags requested
            SyncLock m_TagIndexList
                ' Lock order here, m_TagIndexList, then the add list, the remove list and
                ' colClientTagPoints, is the same prefix the other tag-list methods use; keep it
                ' when adding locks so two calls cannot wait on each other.
                SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                    SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                        SyncLock colClientTagPoints
                            ' TagIndexes is read with a counter that only advances for non-empty
                            ' names when the packet version is above 2, so it needs one index per
                            ' non-empty tag, in order. Example: Tags {A, "", B} with TagIndexes
                            ' {10, 11} maps A to 10 and B to 11. A name already indexed keeps its
                            ' first index here.
                            For Each l_TagName In Tags
                                If l_TagName = "" Then Continue For
                                If m_PacketVersion > 2 Then
                                    If m_TagIndexList.ContainsKey(l_TagName) = False Then m_TagIndexList.Add(l_TagName, TagIndexes(BitPosition))
                                    BitPosition += 1
                                End If
                                If colClientTagPoints.ContainsKey(l_TagName) = False Then colClientTagPoints.Add(l_TagName, l_TagName)

                                'Check if a member of an array, Convert to driver interface name
                                l_ArrayDriverInterfaceName = CheckForArrayItem(l_TagName)
                                ' A re-requested name is taken off the pending-removal list and
                                ' put on the pending-add list, so the driver side keeps serving
                                ' it; array elements and bits are registered under the base name
                                ' that CheckForArrayItem returns.
                                If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(l_ArrayDriverInterfaceName) Then ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Remove(l_ArrayDriverInterfaceName)
                                If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(l_ArrayDriverInterfaceName) = False Then ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Add(l_ArrayDriverInterfaceName, l_ArrayDriverInterfaceName)
                            Next
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            m_OPCSystemsInstanceGUID = OPCSystemsInstanceGUID
            If OASLogs.m_LogTransactionsNetworking = True Then
                Dim TempStringBuild As New System.Text.StringBuilder
                TempStringBuild.AppendLine("Instance: " & m_OPCSystemsInstanceGUID)
                TempStringBuild.AppendLine(" Constructor")
                OASLogs.LogCustomString("Network_TagsHostData", TempStringBuild.ToString)
            End If
            ' Sum of license feature bits. When fully licensed, each feature test adds its own
            ' power of two from 32 up to 32768, and some flags count in more than one test:
            ' WinFormHMI_License alone gives 32 + 512 = 544. Partial licensing with any client
            ' feature gives 2, with none gives 0, and an unscanned license gives 16.
            ' RefreshClientTags repeats this calculation; change both together.
            Dim l_ClientLicenseLevel As Integer
            If OASLicense.LicenseScanned = True Then
                If OASLicense.FullyLicensed = True Then
                    l_ClientLicenseLevel = 0
                    If OASLicense.WinFormHMI_License Or OASLicense.NETDataConnector_License = True Then
                        l_ClientLicenseLevel += 32
                    End If
                    If OASLicense.WebHMI_License Or OASLicense.REST_License = True Or OASLicense.UIEngine_License Then
                        l_ClientLicenseLevel += 64
                    End If
                    If OASLicense.OPCClient_License = True Then
                        l_ClientLicenseLevel += 256
                    End If
                    If OASLicense.WPFHMI_License Or OASLicense.WinFormHMI_License Or OASLicense.NETDataConnector_License Or OASLicense.OPCGauge_License Or OASLicense.PCL_License = True Then
                        l_ClientLicenseLevel += 512
                    End If
                    If OASLicense.WPFHMI_License Or OASLicense.NETDataConnector_License Or OASLicense.PCL_License = True Then
                        l_ClientLicenseLevel += 1024
                    End If
                    If OASLicense.Excel_License = True Then
                        l_ClientLicenseLevel += 2048
                    End If
                    If OASLicense.Azure_License = True Then
                        l_ClientLicenseLevel += 4096
                    End If
                    If OASLicense.AWSIoTGateway_License = True Then
                        l_ClientLicenseLevel += 8192
                    End If
                    If OASLicense.Kafka_License = True Then
                        l_ClientLicenseLevel += 16384
                    End If
                    If OASLicense.MQTT_License = True Then
                        l_ClientLicenseLevel += 32768
                    End If
                Else
                    If OASLicense.WinFormHMI_License Or OASLicense.WebHMI_License Or OASLicense.UIEngine_License Or OASLicense.REST_License Or
                    OASLicense.OPCClient_License Or OASLicense.OPCGauge_License Or OASLicense.WPFHMI_License Or OASLicense.Excel_License Or
                    OASLicense.NETDataConnector_License Or OASLicense.PCL_License = True Then
                        l_ClientLicenseLevel = 2
                    Else
                        l_ClientLicenseLevel = 0
                    End If
                End If
            Else
                l_ClientLicenseLevel = 16
            End If
            ' Stored for the header; RefreshClientTags recomputes it, so a license change reaches
            ' packets after the next refresh.
            m_LastLicenseNumber = l_ClientLicenseLevel

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: New: Main Exception: " & ex.Message)
        End Try
    End Sub
    Public ReadOnly Property NumberOfClientTagPoints() As Integer
        Get
            Return colClientTagPoints.Count()
        End Get
    End Property
    ''' <summary>
    ''' Counts queued batches, not single values.
    ''' </summary>
    Public ReadOnly Property NumberInDataQueue() As Integer
        Get
            Return m_DataQueue.Count
        End Get
    End Property
    Public ReadOnly Property InstanceGUID() As String
        Get
            Return m_OPCSystemsInstanceGUID
        End Get
    End Property
    Friend Sub UpdateValues(ClientTagDataSources() As ClassClientTagDataSource)
        If OASLogs.m_LogTransactionsNetworking = True Then
            ' Counters move only while networking logging is on, so they read zero when it is off.
            m_NumberOfValuesQueued += ClientTagDataSources.Length
            m_NumberOfValuesInDataQueue += ClientTagDataSources.Length
        End If
        ' The whole batch becomes one queue item; its values are examined only when
        ' localGetDataToSend drains the queue.
        SyncLock m_DataQueue
            m_DataQueue.Enqueue(ClientTagDataSources)
        End SyncLock
    End Sub
    Friend Sub SetTagsAsBad(ClientTagDataSources() As ClassClientTagDataSource)
        ' Queues the batch like UpdateValues, then lists each ParameterPath in colTagsToDisable.
        ' From then on localGetDataToSend sends values for those paths only while their quality is
        ' bad, including paths the client does not watch, until an add or refresh call takes them
        ' off the list.
        Try
            If OASLogs.m_LogTransactionsNetworking = True Then
                m_NumberOfBadValuesQueued += ClientTagDataSources.Length
                m_NumberOfValuesInDataQueue += ClientTagDataSources.Length
            End If
            SyncLock m_DataQueue
                m_DataQueue.Enqueue(ClientTagDataSources)
            End SyncLock
            If OASLogs.m_LogTransactionsNetworking = True Then
                Dim TempStringBuild As New StringBuilder
                TempStringBuild.AppendLine("Instance: " & m_OPCSystemsInstanceGUID)
                TempStringBuild.AppendLine(" SetTagsAsBad")
                OASLogs.LogCustomString("Network_TagsHostData", TempStringBuild.ToString)
            End If
            ' Duplicate paths in the batch are added to colTagsToDisable once; the lock is taken
            ' per item, not for the whole loop.
            For Each l_ClientTagDataSource As ClassClientTagDataSource In ClientTagDataSources
                SyncLock colTagsToDisable
                    If colTagsToDisable.ContainsKey(l_ClientTagDataSource.ParameterPath) = False Then
                        colTagsToDisable.Add(l_ClientTagDataSource.ParameterPath, l_ClientTagDataSource.ParameterPath)
                    End If
                End SyncLock
            Next
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: SetTagsAsBad: Main Exception: " & ex.Message)
        End Try
    End Sub
    Friend Sub StoreDataQueueToDisk()
        ' Builds a packet with SendData (client id 0, so the GUID goes in the header, returned as
        ' bytes) and writes it to the store-and-forward folder. Building the packet drains the
        ' pending data, so those values then exist only in the file. A failure is logged with the
        ' file name and leaves AClientBufferFileHasBeenWritten unchanged.
        LastDataBufferWriteTime = DateTime.UtcNow
        ' Name pattern: DataSrc_ then the GUID, _DataSrc, the UTC time as yyyyMMddHHmmss, and
        ' .dlb.
        Dim l_StoreAndForwardFileName As String = "DataSrc_" & InstanceGUID & "_DataSrc" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".dlb"
        Try
            ' The folder path and file name are joined by plain concatenation, so
            ' StoreDataLogBufferPathToUse must end with a directory separator. An empty queue
            ' still produces a header-only file.
            System.IO.File.WriteAllBytes(OASStoreAndForward.StoreDataLogBufferPathToUse & l_StoreAndForwardFileName, DirectCast(SendData(0, m_UsingProtobuf, True), Byte()))
            ModuleCommon.AClientBufferFileHasBeenWritten = True
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: StoreDataQueueToDisk for filename: " & l_StoreAndForwardFileName & " Exception")
        End Try
    End Sub
    Friend Sub RefreshClientTags(Tags() As String)
        ' Recomputes m_LastLicenseNumber and re-registers each tag: it drops the tag from
        ' m_TagsToRemove, colValuesReceived and colTagsToDisable, so its next value is sent as
        ' new, and adds it to the watched set and the driver-interface lists. Unlike AddClientTags
        ' it leaves m_TagIndexList, both queues and the array and bit maps as they are.
        Try
            Dim l_ClientLicenseLevel As Integer
            If OASLogs.m_LogTransactionsNetworking = True Then
                Dim TempStringBuild As New StringBuilder
                TempStringBuild.AppendLine("Instance: " & m_OPCSystemsInstanceGUID)
                TempStringBuild.AppendLine(" RefreshClientTags:")
                TempStringBuild.AppendLine(" Number of Tags: " & Tags.Length.ToString)
                OASLogs.LogCustomString("Network_TagsHostData", TempStringBuild.ToString)
            End If
            ' Same license bit sum as in the constructor; keep the two in step.
            If OASLicense.LicenseScanned = True Then
                If OASLicense.FullyLicensed = True Then
                    l_ClientLicenseLevel = 0
                    If OASLicense.WinFormHMI_License Or OASLicense.NETDataConnector_License = True Then
                        l_ClientLicenseLevel += 32
                    End If
                    If OASLicense.WebHMI_License Or OASLicense.REST_License = True Or OASLicense.UIEngine_License Then
                        l_ClientLicenseLevel += 64
                    End If
                    If OASLicense.OPCClient_License = True Then
                        l_ClientLicenseLevel += 256
                    End If
                    If OASLicense.WPFHMI_License Or OASLicense.WinFormHMI_License Or OASLicense.OPCGauge_License Or OASLicense.NETDataConnector_License Or OASLicense.PCL_License = True Then
                        l_ClientLicenseLevel += 512
                    End If
                    If OASLicense.WPFHMI_License Or OASLicense.NETDataConnector_License Or OASLicense.PCL_License = True Then
                        l_ClientLicenseLevel += 1024
                    End If
                    If OASLicense.Excel_License = True Then
                        l_ClientLicenseLevel += 2048
                    End If
                    If OASLicense.Azure_License = True Then
                        l_ClientLicenseLevel += 4096
                    End If
                    If OASLicense.AWSIoTGateway_License = True Then
                        l_ClientLicenseLevel += 8192
                    End If
                    If OASLicense.Kafka_License = True Then
                        l_ClientLicenseLevel += 16384
                    End If
                    If OASLicense.MQTT_License = True Then
                        l_ClientLicenseLevel += 32768
                    End If
                Else
                    If OASLicense.WinFormHMI_License Or OASLicense.WebHMI_License Or OASLicense.UIEngine_License Or OASLicense.REST_License Or
                    OASLicense.OPCClient_License Or OASLicense.OPCGauge_License Or OASLicense.WPFHMI_License Or OASLicense.Excel_License Or
                    OASLicense.NETDataConnector_License Or OASLicense.PCL_License = True Then
                        l_ClientLicenseLevel = 2
                    Else
                        l_ClientLicenseLevel = 0
                    End If
                End If
            Else
                l_ClientLicenseLevel = 16
            End If
            m_LastLicenseNumber = l_ClientLicenseLevel

            Dim TagName As String
            Dim l_ArrayDriverInterfaceName As String
            ' Locks follow the shared order, extended inward with colValuesReceived,
            ' colTagsToDisable and m_TagsToRemove.
            SyncLock m_TagIndexList
            SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                    SyncLock colClientTagPoints
                        ' For a UI engine client the list replaces the watched set instead of
                        ' extending it.
                        If m_IsUIEngine = True Then
                            colClientTagPoints.Clear()
                        End If
                        SyncLock colValuesReceived
                            SyncLock colTagsToDisable
                                SyncLock m_TagsToRemove
                                    For Each TagName In Tags
                                        If TagName = "" Then Continue For
                                        ' Taking the tag off m_TagsToRemove keeps
                                        ' AllTagsToBeRemoved from reporting a tag the client has
                                        ' asked for again.
                                        If m_TagsToRemove.ContainsKey(TagName) Then m_TagsToRemove.Remove(TagName)
                                        If colClientTagPoints.ContainsKey(TagName) = False Then
                                            colClientTagPoints.Add(TagName, TagName)
                                        End If
                                        ' Forgetting the last sent value makes the next queued
                                        ' value for this tag count as changed, so the client gets
                                        ' a fresh copy even if nothing moved.
                                        If colValuesReceived.ContainsKey(TagName) = True Then colValuesReceived.Remove(TagName)
                                        If colTagsToDisable.ContainsKey(TagName) Then colTagsToDisable.Remove(TagName)
                                        l_ArrayDriverInterfaceName = CheckForArrayItem(TagName)
                                        If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(l_ArrayDriverInterfaceName) Then ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Remove(l_ArrayDriverInterfaceName)
                                        If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(l_ArrayDriverInterfaceName) = False Then ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Add(l_ArrayDriverInterfaceName, l_ArrayDriverInterfaceName)
                                    Next
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: RefreshClientTags: Main Exception: " & ex.Message)
        End Try
    End Sub
    Friend Sub AddClientTags(Tags() As String, TagIndexes() As Integer, RefreshingAllTags As Boolean)
        ' Adds tags to the watched set. With RefreshingAllTags True it first discards the watched
        ' set, the last sent values, both queues and the array, bit and JSON maps, so the new list
        ' starts clean. Indexes for known tags are overwritten here, unlike in the constructor,
        ' which keeps the first.
        Dim TagName As String
        Dim l_ArrayDriverInterfaceName As String
        If OASLogs.m_LogTransactionsNetworking = True Then
            Dim TempStringBuild As New StringBuilder
            TempStringBuild.AppendLine("Instance: " & m_OPCSystemsInstanceGUID)
            TempStringBuild.AppendLine(" AddClientTags")
            TempStringBuild.AppendLine(" RefreshingAllTags: " & RefreshingAllTags.ToString)
            TempStringBuild.AppendLine(" Number of Tags: " & Tags.Length.ToString)
            OASLogs.LogCustomString("Network_TagsHostData", TempStringBuild.ToString)
        End If
        Try
            SyncLock m_TagIndexList
                SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                    SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                        SyncLock colClientTagPoints
                            ' Runs before the refresh test, so for a UI engine client the watched
                            ' set is cleared even when RefreshingAllTags is False.
                            If m_IsUIEngine = True Then
                                colClientTagPoints.Clear()
                            End If
                            SyncLock colValuesReceived
                                SyncLock colTagsToDisable
                                    ' A full refresh throws pending values away: queued batches
                                    ' and prebuilt byte packets are replaced, not sent.
                                    If RefreshingAllTags = True Then
                                        colClientTagPoints.Clear()
                                        colValuesReceived.Clear()
                                        SyncLock m_DataQueue
                                            ' The counter is reset with the queue so LogInfo does
                                            ' not report values that can no longer be sent.
                                            m_NumberOfValuesInDataQueue = 0
                                            m_DataQueue = New ConcurrentQueue(Of Object)
                                        End SyncLock
                                        SyncLock m_DataByteArrayQueue
                                            m_DataByteArrayQueue = New ConcurrentQueue(Of Object)
                                        End SyncLock
                                        SyncLock m_TagsThatAreArrays
                                            m_TagsThatAreArrays.Clear()
                                        End SyncLock
                                        SyncLock m_TagsThatAreBits
                                            m_TagsThatAreBits.Clear()
                                        End SyncLock
                                        SyncLock m_TagsThatAreJSON
                                            m_TagsThatAreJSON.Clear()
                                        End SyncLock
                                    End If
                                    ' TagIndexLoop advances only for non-empty names when the
                                    ' packet version is above 2, so TagIndexes lines up with the
                                    ' non-empty entries of Tags.
                                    Dim TagIndexLoop As Integer = 0
                                    SyncLock m_TagsToRemove
                                        For Each TagName In Tags
                                            If TagName = "" Then Continue For
                                            If m_PacketVersion > 2 Then
                                                If m_TagIndexList.ContainsKey(TagName) = False Then
                                                    m_TagIndexList.Add(TagName, TagIndexes(TagIndexLoop))
                                                Else
                                                    m_TagIndexList(TagName) = TagIndexes(TagIndexLoop)
                                                End If
                                                TagIndexLoop += 1
                                            End If
                                            If m_TagsToRemove.ContainsKey(TagName) Then m_TagsToRemove.Remove(TagName)
                                            If colClientTagPoints.ContainsKey(TagName) = False Then
                                                colClientTagPoints.Add(TagName, TagName)
                                            End If
                                            ' Runs after a refresh has cleared m_TagsThatAreArrays
                                            ' and m_TagsThatAreBits, so those maps are rebuilt
                                            ' only from the tags in this call.
                                            l_ArrayDriverInterfaceName = CheckForArrayItem(TagName)
                                            If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(l_ArrayDriverInterfaceName) Then ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Remove(l_ArrayDriverInterfaceName)
                                            If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(l_ArrayDriverInterfaceName) = False Then ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Add(l_ArrayDriverInterfaceName, l_ArrayDriverInterfaceName)
                                            ' Dropping the last sent value and the disabled mark
                                            ' makes the next value for a re-added tag go out,
                                            ' whatever its quality.
                                            If colValuesReceived.ContainsKey(TagName) = True Then colValuesReceived.Remove(TagName)
                                            If colTagsToDisable.ContainsKey(TagName) Then colTagsToDisable.Remove(TagName)
                                        Next
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: AddClientTags: Exception: " & ex.Message)
        End Try
    End Sub
    Friend Sub AddClientTagsWithAllTags(Tags() As String, TagIndexes() As Integer, AllTags() As String, RefreshingAllTags As Boolean, RequestedPacketVersion As Integer, PostOnlyLatestValue As Boolean)
        ' Adds Tags like AddClientTags and, when AllTags is given, treats it as the full list the
        ' client still wants: any watched tag not in AllTags leaves the watched set and goes into
        ' m_TagsToRemove. Example: watched {A, B, C}, Tags {D}, AllTags {A, D} and no refresh ends
        ' with watched {A, D} and B and C added to m_TagsToRemove. l_LocationOfErrorIndex and
        ' MainErrorIndex record the last step reached, for the error log.
        If OASLogs.m_LogTransactionsNetworking = True Then
            ' Only the logged count differs: AllTags length when it is given, Tags length
            ' otherwise.
            If AllTags Is Nothing Then
                Dim TempStringBuild As New StringBuilder
                TempStringBuild.AppendLine("Instance: " & m_OPCSystemsInstanceGUID)
                TempStringBuild.AppendLine(" AddClientTagsWithAllTags")
                TempStringBuild.AppendLine(" RefreshingAllTags: " & RefreshingAllTags.ToString)
                TempStringBuild.AppendLine(" Without All Tags")
                TempStringBuild.AppendLine(" Number of Tags: " & Tags.Length.ToString)
                OASLogs.LogCustomString("Network_TagsHostData", TempStringBuild.ToString)
            Else
                Dim TempStringBuild As New StringBuilder
                TempStringBuild.AppendLine("Instance: " & m_OPCSystemsInstanceGUID)
                TempStringBuild.AppendLine(" AddClientTagsWithAllTags")
                TempStringBuild.AppendLine(" RefreshingAllTags: " & RefreshingAllTags.ToString)
                TempStringBuild.AppendLine(" With All Tags")
                TempStringBuild.AppendLine(" Number of Tags: " & AllTags.Length.ToString)
                OASLogs.LogCustomString("Network_TagsHostData", TempStringBuild.ToString)
            End If
        End If
        Dim MainErrorIndex As Integer = 0
        Try
            Dim l_LocationOfErrorIndex As Integer = 0
            l_LocationOfErrorIndex = 1
            ' The requested packet version applies from here on to every later packet for this
            ' client, including values already queued.
            m_PacketVersion = RequestedPacketVersion '***Permanent Change here June 2022, was previously only for a refresh All
            ' Despite its name, AddedTags collects tags to be removed and feeds m_TagsToRemove at
            ' the end. TagsRemoved holds keys to delete from colClientTagPoints after enumeration,
            ' since a Dictionary cannot change inside its own For Each.
            Dim AddedTags As New Dictionary(Of String, Object)
            Dim TagsRemoved As New List(Of Object)
            Dim l_AllTagsAdded As New Dictionary(Of String, Object)
            Dim l_AllTagsSpecified As Boolean = False
            l_LocationOfErrorIndex = 2
            SyncLock m_TagsToRemove
                l_LocationOfErrorIndex = 3
                ' Any tag the client lists again, in Tags or in AllTags, is taken off the
                ' pending-removal list before the watched set is touched.
                If AllTags Is Nothing Then
                    'Not all tags sent, remove tags that are no longer active
                    l_LocationOfErrorIndex = 4
                    If m_TagsToRemove.Count > 0 Then
                        l_LocationOfErrorIndex = 5
                        For Each TagName As String In Tags
                            l_LocationOfErrorIndex = 6
                            If m_TagsToRemove.ContainsKey(TagName) = True Then
                                m_TagsToRemove.Remove(TagName)
                            End If
                        Next
                    End If
                Else
                    l_LocationOfErrorIndex = 7
                    l_AllTagsSpecified = True
                    ' l_AllTagsAdded is a de-duplicated lookup of AllTags for the membership tests
                    ' below; an AllTags list with repeats is accepted.
                    For Each TagName As String In AllTags
                        l_LocationOfErrorIndex = 8
                        If l_AllTagsAdded.ContainsKey(TagName) = False Then
                            l_LocationOfErrorIndex = 9
                            l_AllTagsAdded.Add(TagName, TagName)
                        End If
                        l_LocationOfErrorIndex = 10
                        If m_TagsToRemove.Count > 0 Then
                            l_LocationOfErrorIndex = 11
                            If m_TagsToRemove.ContainsKey(TagName) = True Then
                                l_LocationOfErrorIndex = 12
                                m_TagsToRemove.Remove(TagName)
                            End If
                        End If
                    Next
                End If
            End SyncLock
            Dim ArrayDynamicValue As Integer = 0
            Try
                Dim TagName As String
                l_LocationOfErrorIndex = 13
                SyncLock m_TagIndexList
                    l_LocationOfErrorIndex = 14
                    l_LocationOfErrorIndex = 16
                    SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                        SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                            SyncLock colClientTagPoints
                                ' For a UI engine client this clears the watched set before the
                                ' stale-tag scan below, so that scan finds nothing to note.
                                If m_IsUIEngine = True Then
                                    colClientTagPoints.Clear()
                                End If
                                l_LocationOfErrorIndex = 17
                                SyncLock colValuesReceived
                                    l_LocationOfErrorIndex = 18
                                    SyncLock colTagsToDisable
                                        l_LocationOfErrorIndex = 19
                                        If RefreshingAllTags = True Then
                                            l_LocationOfErrorIndex = 20
                                            ' Before the refresh clears the watched set, watched
                                            ' tags missing from AllTags are noted for removal; the
                                            ' clear would otherwise drop them without ever
                                            ' reaching m_TagsToRemove.
                                            If l_AllTagsSpecified = True Then
                                                l_LocationOfErrorIndex = 21
                                                For Each TagName In colClientTagPoints.Keys
                                                    l_LocationOfErrorIndex = 22
                                                    If l_AllTagsAdded.ContainsKey(TagName) = False Then
                                                        l_LocationOfErrorIndex = 23
                                                        AddedTags.Add(TagName, TagName)
                                                    End If
                                                Next
                                            End If
                                            l_LocationOfErrorIndex = 24
                                            ' Same full reset as in AddClientTags: watched set,
                                            ' last sent values, both queues and the three maps.
                                            colClientTagPoints.Clear()
                                            l_LocationOfErrorIndex = 25
                                            colValuesReceived.Clear()
                                            l_LocationOfErrorIndex = 26
                                            SyncLock m_DataQueue
                                                m_NumberOfValuesInDataQueue = 0
                                                m_DataQueue = New ConcurrentQueue(Of Object)
                                            End SyncLock
                                            SyncLock m_DataByteArrayQueue
                                                m_DataByteArrayQueue = New ConcurrentQueue(Of Object)
                                            End SyncLock
                                            l_LocationOfErrorIndex = 27
                                            SyncLock m_TagsThatAreArrays
                                                m_TagsThatAreArrays.Clear()
                                            End SyncLock
                                            l_LocationOfErrorIndex = 28
                                            SyncLock m_TagsThatAreBits
                                                m_TagsThatAreBits.Clear()
                                            End SyncLock
                                            SyncLock m_TagsThatAreJSON
                                                m_TagsThatAreJSON.Clear()
                                            End SyncLock
                                        End If
                                        l_LocationOfErrorIndex = 29
                                        ' ArrayDynamicValue advances only for non-empty names when
                                        ' the packet version is above 2, so TagIndexes needs one
                                        ' entry per non-empty tag.
                                        For Each TagName In Tags
                                            If TagName = "" Then Continue For
                                            l_LocationOfErrorIndex = 30
                                            If m_PacketVersion > 2 Then
                                                l_LocationOfErrorIndex = 31
                                                If m_TagIndexList.ContainsKey(TagName) = False Then
                                                    l_LocationOfErrorIndex = 32
                                                    m_TagIndexList.Add(TagName, TagIndexes(ArrayDynamicValue))
                                                Else
                                                    l_LocationOfErrorIndex = 33
                                                    m_TagIndexList(TagName) = TagIndexes(ArrayDynamicValue)
                                                End If
                                                ArrayDynamicValue += 1
                                            End If
                                            l_LocationOfErrorIndex = 34
                                            If colClientTagPoints.ContainsKey(TagName) = False Then
                                                l_LocationOfErrorIndex = 35
                                                colClientTagPoints.Add(TagName, TagName)
                                            End If
                                            l_LocationOfErrorIndex = 36
                                            If colValuesReceived.ContainsKey(TagName) = True Then
                                                l_LocationOfErrorIndex = 37
                                                colValuesReceived.Remove(TagName)
                                            End If
                                            l_LocationOfErrorIndex = 38
                                            If colTagsToDisable.ContainsKey(TagName) Then
                                                l_LocationOfErrorIndex = 39
                                                colTagsToDisable.Remove(TagName)
                                            End If
                                            l_LocationOfErrorIndex = 40
                                            ' Resolves array elements, bits and JSON names to the
                                            ' base name the driver interface serves, recording
                                            ' elements and bits in their maps on the way.
                                            Dim l_ArrayDriverInterfaceName As String = CheckForArrayItem(TagName)
                                            l_LocationOfErrorIndex = 41
                                            If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(l_ArrayDriverInterfaceName) Then
                                                l_LocationOfErrorIndex = 42
                                                ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Remove(l_ArrayDriverInterfaceName)
                                            End If
                                            l_LocationOfErrorIndex = 43
                                            If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(l_ArrayDriverInterfaceName) = False Then
                                                l_LocationOfErrorIndex = 44
                                                ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Add(l_ArrayDriverInterfaceName, l_ArrayDriverInterfaceName)
                                            End If
                                        Next
                                        l_LocationOfErrorIndex = 45
                                        ' After adding, any watched tag still missing from AllTags
                                        ' is dropped along with its last value and disabled mark.
                                        ' Example: if Tags holds E but AllTags does not, E is
                                        ' added above, then removed here and queued for removal.
                                        If l_AllTagsSpecified = True Then
                                            l_LocationOfErrorIndex = 46
                                            For Each TagName In colClientTagPoints.Keys
                                                l_LocationOfErrorIndex = 47
                                                If l_AllTagsAdded.ContainsKey(TagName) = False Then
                                                    l_LocationOfErrorIndex = 48
                                                    ' A tag already noted by the pre-refresh scan is not
                                                    ' added twice, though it can still be listed in
                                                    ' TagsRemoved.
                                                    If AddedTags.ContainsKey(TagName) = False Then
                                                        l_LocationOfErrorIndex = 49
                                                        AddedTags.Add(TagName, TagName)
                                                    End If
                                                    l_LocationOfErrorIndex = 50
                                                    TagsRemoved.Add(TagName)
                                                    l_LocationOfErrorIndex = 51
                                                    If colValuesReceived.ContainsKey(TagName) = True Then
                                                        l_LocationOfErrorIndex = 52
                                                        colValuesReceived.Remove(TagName)
                                                    End If
                                                    l_LocationOfErrorIndex = 53
                                                    If colTagsToDisable.ContainsKey(TagName) Then
                                                        l_LocationOfErrorIndex = 54
                                                        colTagsToDisable.Remove(TagName)
                                                    End If
                                                End If
                                            Next
                                        End If
                                        l_LocationOfErrorIndex = 55
                                        ' Removal waits until the enumeration above has finished,
                                        ' because changing colClientTagPoints inside its own For
                                        ' Each would throw.
                                        For Each TagName In TagsRemoved
                                            l_LocationOfErrorIndex = 56
                                            colClientTagPoints.Remove(TagName)
                                        Next
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
                l_LocationOfErrorIndex = 57

            Catch ex As Exception
                ' An error in the locked block is logged with the step number and does not stop
                ' the collected tags from reaching m_TagsToRemove below.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: AddClientTagsWithAllTags: ErrorIndex: : " & l_LocationOfErrorIndex.ToString & " Exception: " & ex.Message)
            End Try
            ' These tags stay in m_TagsToRemove until AllTagsToBeRemoved returns them or a later
            ' add or refresh call takes them back out.
            If AddedTags.Count > 0 Then
                MainErrorIndex = 1
                SyncLock m_TagsToRemove
                    MainErrorIndex = 2
                    For Each TagName As String In AddedTags.Keys
                        MainErrorIndex = 3
                        If m_TagsToRemove.ContainsKey(TagName) = False Then
                            MainErrorIndex = 4
                            m_TagsToRemove.Add(TagName, TagName)

                        End If
                    Next
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: AddClientTagsWithAllTags: Main Exception: MainErrorIndex: " & MainErrorIndex.ToString & " Exception: " & ex.Message)
        End Try
    End Sub
    Friend Sub ProcessDataToByteQueue()
        ' For client version 2 only, starts one background thread that turns queued values into a
        ' byte packet; the pending flag makes the call do nothing while a worker is still running.
        ' Other client versions do nothing here and build packets in SendData.
        If m_ProcessDataToByteQueueWorkPending = False Then
            If m_ClientVersion = 2 Then
                m_ProcessDataToByteQueueWorkPending = True
                Dim Thread1 As New System.Threading.Thread(AddressOf ProcessDataToByteQueueWork) With {
                    .Priority = ThreadPriority.Normal
                    }
                Thread1.Start()
            End If
        End If
    End Sub
    Friend Sub ProcessDataToByteQueueWork()
        ' An empty queue only resets the value counter and clears the pending flag, so the next
        ' ProcessDataToByteQueue call can start a worker.
        If m_DataQueue.Count < 1 Then
            m_NumberOfValuesInDataQueue = 0
            m_ProcessDataToByteQueueWorkPending = False
            Exit Sub
        End If
        ' Arguments: client id 0 puts the GUID in the header, ForcePacketVersion2 True keys values
        ' by name with the header version capped at 2, the license check stays on, and the object
        ' array is returned as bytes through ClassByteConvert.ToByte.
        Dim bytesToSend As Byte() = DirectCast(localGetDataToSend(0, True, True, False, False, True), Byte())
        ' Nothing comes back while another build is running or after an error, and then no packet
        ' is queued.
        If bytesToSend IsNot Nothing Then
            SyncLock m_DataByteArrayQueue
                m_DataByteArrayQueue.Enqueue(bytesToSend)
            End SyncLock
        End If
        m_ProcessDataToByteQueueWorkPending = False
    End Sub
    Friend Function SendData(ClientIDAsNumber As Integer, UseProtobuf As Boolean, ReturnAsBytes As Boolean) As Object
        ' Entry point for sending. Client version 2 collects all prebuilt byte packets, or a
        ' single header-only packet when none are waiting, and joins them into one buffer; other
        ' versions build one packet now through localGetDataToSend. A ClientIDAsNumber above 0
        ' goes into the header instead of the instance GUID.
        If m_ClientVersion = 2 Then
            ' Starts with one slot so the header-only packet fits when the byte queue is empty.
            Dim arrOfClientTagBytes(0) As Object
            SyncLock m_DataByteArrayQueue
                If m_DataByteArrayQueue.Count > 0 Then
                    ReDim arrOfClientTagBytes(m_DataByteArrayQueue.Count - 1)
                    ' Copy, then replace: packets added after this point go into the new queue and
                    ' are sent by the next call.
                    m_DataByteArrayQueue.CopyTo(arrOfClientTagBytes, 0)
                    m_DataByteArrayQueue = New ConcurrentQueue(Of Object)
                Else
                    ' Header-only packet for version 2: version 2, current license number, 1,
                    ' client id or GUID, and a value count of 0.
                    Dim arrHeader(4) As Object
                    arrHeader(0) = 2
                    arrHeader(1) = m_LastLicenseNumber
                    arrHeader(2) = 1
                    If ClientIDAsNumber > 0 Then
                        arrHeader(3) = ClientIDAsNumber
                    Else
                        arrHeader(3) = m_OPCSystemsInstanceGUID
                    End If
                    arrHeader(4) = 0
                    arrOfClientTagBytes(0) = ClassByteConvert.ToByte(arrHeader)
                End If
            End SyncLock

            ' The joined buffer holds the packet count at offset 0, then for packet i its start
            ' position at i*108+54 and its length at i*108+108, then the packets themselves from
            ' offset ArrayCount*108+54. Example: two packets of 100 and 40 bytes give a 270-byte
            ' table, start positions 270 and 370 written at offsets 54 and 162, lengths at 108 and
            ' 216, and a 410-byte result.
            Dim ArrayCount As Integer = arrOfClientTagBytes.GetLength(0)
            Dim PreviousSize As Integer = ArrayCount * 2 * 54 + 54
            Dim arrLoc As New List(Of Object)
            Dim TempPosition As Integer = PreviousSize
            Dim FullDataArray(PreviousSize - 1) As Byte
            Dim convertedbytes() As Byte = ClassByteConvert.IntToByte(ArrayCount)
            convertedbytes.CopyTo(FullDataArray, 0)
            ' arrLoc keeps each packet's start position so the second loop can copy it into place
            ' once the final size is known.
            For i As Integer = 0 To ArrayCount - 1 Step 1
                arrLoc.Add(TempPosition)
                convertedbytes = ClassByteConvert.IntToByte(TempPosition)
                convertedbytes.CopyTo(FullDataArray, i * 2 * 54 + 54)
                convertedbytes = DirectCast(arrOfClientTagBytes(i), Byte())
                TempPosition += convertedbytes.GetLength(0)
                convertedbytes = ClassByteConvert.IntToByte(convertedbytes.GetLength(0))
                convertedbytes.CopyTo(FullDataArray, i * 2 * 54 + 54 + 54)
            Next
            ' TempPosition ends at the table size plus all packet lengths, so ReturnArray fits the
            ' table and every packet exactly.
            Dim ReturnArray(TempPosition - 1) As Byte
            FullDataArray.CopyTo(ReturnArray, 0)
            ' Each packet is copied to the start position recorded for it in the table.
            For i As Integer = 0 To ArrayCount - 1 Step 1
                Dim indx As Integer = CInt(arrLoc(i))
                convertedbytes = DirectCast(arrOfClientTagBytes(i), Byte())
                convertedbytes.CopyTo(ReturnArray, indx)
            Next
            Return ClassByteConvert.FromByte(ReturnArray)
        Else
            ' UseProtobuf and ReturnAsBytes pass through; ForcePacketVersion2 False keeps index
            ' keys above packet version 2, and SkipLicenseCheck False keeps the DataLog check for
            ' DB data-change clients.
            Return localGetDataToSend(ClientIDAsNumber, False, False, False, UseProtobuf, ReturnAsBytes)
        End If
    End Function
    Friend Function localGetDataToSend(ClientIDAsNumber As Integer, ForceAsLocalService As Boolean, ForcePacketVersion2 As Boolean, SkipLicenseCheck As Boolean, UseProtobuf As Boolean, ReturnAsBytes As Boolean) As Object
        ' Drains m_DataQueue and builds one packet of changed values, as a serialized ProtoBuf
        ' Client_Tag_Data, an object array, or that array as bytes. Before the main build it
        ' handles reentry, an empty queue and the DataLog license check for DB data-change
        ' clients. Object-array form: five header slots, slot 4 holding the value count, then per
        ' value a key, value, quality, timestamp and, above packet version 1, OPCQuality; example
        ' at version 2 with one change: {2, license, 1, GUID, 1, "Pump.Value", 42, True,
        ' timestamp, OPCQuality}.
        Try
            ' Taken once, so the one-second ServiceTimeUpdate throttle and the UTC service time
            ' below use the same instant.
            Dim l_StartTime As DateTime = DateTime.UtcNow
            ' A call that arrives while another build is running leaves the queue alone: client
            ' version 2 gets Nothing, so its worker queues no packet, and other clients get a
            ' header-only packet with a count of 0.
            If m_InSendData = True Then
                If m_ClientVersion = 2 Then
                    Return Nothing
                Else
                    If UseProtobuf = True Then
                        ' ProtoBuf header-only reply: version 2, current license number, packet
                        ' type 1, and either the numeric id or the GUID, with no values.
                        Dim TempClientTagData As New BrilaRel.Client_Tag_Data
                        TempClientTagData.Version = 2
                        TempClientTagData.LicenseNumber = m_LastLicenseNumber
                        TempClientTagData.PacketType = 1
                        If ClientIDAsNumber > 0 Then
                            TempClientTagData.ClientIDAsNumber = ClientIDAsNumber
                        Else
                            TempClientTagData.InstanceGUID = m_OPCSystemsInstanceGUID
                        End If
                        Dim Client_Tag_DataStream = New System.IO.MemoryStream()
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Client_Tag_Data)(Client_Tag_DataStream, TempClientTagData)
                        Return Client_Tag_DataStream.ToArray
                    Else
                        ' Same header-only reply as five object slots, returned as an array or
                        ' converted to bytes.
                        Dim arrDataHeader(m_NumberOfHeaderRows - 1) As Object
                        arrDataHeader(0) = 2
                        arrDataHeader(1) = m_LastLicenseNumber
                        arrDataHeader(2) = 1
                        If ClientIDAsNumber > 0 Then
                            arrDataHeader(3) = ClientIDAsNumber
                        Else
                            arrDataHeader(3) = m_OPCSystemsInstanceGUID
                        End If
                        arrDataHeader(4) = 0
                        If ReturnAsBytes = True Then
                            Return ClassByteConvert.ToByte(arrDataHeader)
                        Else
                            Return arrDataHeader
                        End If
                    End If
                End If
            End If
            m_InSendData = True
            ' Empty queue: non-DB clients get a header-only packet, DB data-change clients get
            ' either a not-licensed header or a ServiceTimeUpdate value, and no values are read.
            If m_DataQueue.Count < 1 Then
                If IsDBDataChangeTags = False Then
                    'Add dummy service time tag to let client that checks "ServiceTimeUpdate" know we are active
                    If UseProtobuf = True Then
                        Dim TempClientTagData As New BrilaRel.Client_Tag_Data
                        TempClientTagData.Version = 2
                        TempClientTagData.LicenseNumber = m_LastLicenseNumber
                        TempClientTagData.PacketType = 1
                        If ClientIDAsNumber > 0 Then
                            TempClientTagData.ClientIDAsNumber = ClientIDAsNumber
                        Else
                            TempClientTagData.InstanceGUID = m_OPCSystemsInstanceGUID
                        End If
                        Dim Client_Tag_DataStream = New System.IO.MemoryStream()
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Client_Tag_Data)(Client_Tag_DataStream, TempClientTagData)
                        m_InSendData = False
                        LastSendTime = DateTime.UtcNow
                        Return Client_Tag_DataStream.ToArray
                    Else
                        ' The object-array form of the header-only reply also records LastSendTime
                        ' before returning.
                        Dim arrDataHeader(m_NumberOfHeaderRows - 1) As Object
                        arrDataHeader(0) = 2
                        arrDataHeader(1) = m_LastLicenseNumber
                        arrDataHeader(2) = 1
                        If ClientIDAsNumber > 0 Then
                            arrDataHeader(3) = ClientIDAsNumber
                        Else
                            arrDataHeader(3) = m_OPCSystemsInstanceGUID
                        End If
                        arrDataHeader(4) = 0
                        m_InSendData = False
                        LastSendTime = DateTime.UtcNow
                        If ReturnAsBytes = True Then
                            Return ClassByteConvert.ToByte(arrDataHeader)
                        Else
                            Return arrDataHeader
                        End If

                    End If
                Else
                    ' Once the not-licensed alarm is active, an empty queue returns a version 1
                    ' header with license number 0, the same shape as the main not-licensed reply
                    ' below.
                    If m_PrevNotLicensedAlarm = True Then
                        If UseProtobuf = True Then
                            Dim TempClientTagData As New BrilaRel.Client_Tag_Data
                            TempClientTagData.Version = 1
                            TempClientTagData.LicenseNumber = 0
                            TempClientTagData.PacketType = 1
                            If ClientIDAsNumber > 0 Then
                                TempClientTagData.ClientIDAsNumber = ClientIDAsNumber
                            Else
                                TempClientTagData.InstanceGUID = m_OPCSystemsInstanceGUID
                            End If
                            Dim Client_Tag_DataStream = New System.IO.MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of BrilaRel.Client_Tag_Data)(Client_Tag_DataStream, TempClientTagData)
                            m_InSendData = False
                            Return Client_Tag_DataStream.ToArray
                        Else
                            Dim l_ClientTagDataArray(m_NumberOfHeaderRows - 1) As Object
                            l_ClientTagDataArray(0) = 1
                            l_ClientTagDataArray(1) = 0
                            l_ClientTagDataArray(2) = 1
                            If ClientIDAsNumber > 0 Then
                                l_ClientTagDataArray(3) = ClientIDAsNumber
                            Else
                                l_ClientTagDataArray(3) = m_OPCSystemsInstanceGUID
                            End If
                            l_ClientTagDataArray(4) = 0
                            m_InSendData = False
                            If ReturnAsBytes = True Then
                                Return ClassByteConvert.ToByte(l_ClientTagDataArray)
                            Else
                                Return l_ClientTagDataArray
                            End If
                        End If
                    Else
                        'Add Current Service Time To List
                        Dim ServiceTime As DateTime
                        ' TimeStampIsUTC picks UTC or local time for the ServiceTimeUpdate value
                        ' and its timestamp.
                        If TimeStampIsUTC = True Then
                            ServiceTime = DateTime.UtcNow
                        Else
                            ServiceTime = DateTime.Now
                        End If
                        If UseProtobuf = True Then
                            Dim TempClientTagData As New BrilaRel.Client_Tag_Data
                            TempClientTagData.Version = 2
                            TempClientTagData.LicenseNumber = m_LastLicenseNumber
                            TempClientTagData.PacketType = 1
                            If ClientIDAsNumber > 0 Then
                                TempClientTagData.ClientIDAsNumber = ClientIDAsNumber
                            Else
                                TempClientTagData.InstanceGUID = m_OPCSystemsInstanceGUID
                            End If
                            Dim l_OASTagValues() As BrilaRel.OAS_Tag_Value = {}
                            ' The ProtoBuf form adds ServiceTimeUpdate only if more than one
                            ' second has passed since the last one; otherwise it sends an empty
                            ' value list. The object-array form below always adds it.
                            If LastTimeServiceTimeUpdateAdded.AddSeconds(1) < l_StartTime Then
                                LastTimeServiceTimeUpdateAdded = DateTime.UtcNow
                                ReDim l_OASTagValues(0)
                                Dim NewOASTagValue As New BrilaRel.OAS_Tag_Value
                                NewOASTagValue.TagName = "ServiceTimeUpdate"
                                NewOASTagValue.OASValue = New BrilaRel.OAS_Value(ServiceTime)
                                NewOASTagValue.Quality = True
                                NewOASTagValue.Timestamp = ServiceTime
                                NewOASTagValue.OPCQuality = 0
                                l_OASTagValues(0) = NewOASTagValue
                            End If
                            TempClientTagData.OASTagValues = l_OASTagValues
                            Dim Client_Tag_DataStream = New System.IO.MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of BrilaRel.Client_Tag_Data)(Client_Tag_DataStream, TempClientTagData)
                            m_InSendData = False
                            Return Client_Tag_DataStream.ToArray
                        Else
                            ' Array length is the five header slots plus four value slots, or five
                            ' when OPCQuality is sent: 9 slots at packet version 1, 10 above it.
                            ' The key here is always the text name, whatever the packet version.
                            Dim LocalVerison As Integer = 4
                            If m_PacketVersion > 1 Then
                                LocalVerison = 5
                            End If
                            Dim l_ClientTagDataArray(m_NumberOfHeaderRows - 1 + LocalVerison) As Object
                            l_ClientTagDataArray(0) = 2
                            l_ClientTagDataArray(1) = m_LastLicenseNumber
                            l_ClientTagDataArray(2) = 1
                            If ClientIDAsNumber > 0 Then
                                l_ClientTagDataArray(3) = ClientIDAsNumber
                            Else
                                l_ClientTagDataArray(3) = m_OPCSystemsInstanceGUID
                            End If
                            LastTimeServiceTimeUpdateAdded = DateTime.UtcNow
                            ' Count of 1 for the single ServiceTimeUpdate value that follows in
                            ' slots 5 to 8.
                            l_ClientTagDataArray(4) = 1
                            l_ClientTagDataArray(5) = "ServiceTimeUpdate"
                            l_ClientTagDataArray(6) = ServiceTime
                            l_ClientTagDataArray(7) = True
                            l_ClientTagDataArray(8) = ServiceTime
                            If m_PacketVersion > 1 Then
                                l_ClientTagDataArray(9) = 0
                            End If
                            m_InSendData = False
                            LastSendTime = DateTime.UtcNow
                            If ReturnAsBytes = True Then
                                Return ClassByteConvert.ToByte(l_ClientTagDataArray)
                            Else
                                Return l_ClientTagDataArray
                            End If
                        End If
                    End If
                End If
            End If

            ' DB data-change clients need the DataLog license, and an unscanned license is let
            ' through; callers passing SkipLicenseCheck True bypass the check.
            If IsDBDataChangeTags = True And SkipLicenseCheck = False Then
                If OASLicense.DataLog_License = True Or OASLicense.LicenseScanned = False Then
                    ' Coming back from the not-licensed state queues the same alarm name with the
                    ' Licensed text and False where the not-licensed alarm passes True.
                    If m_PrevNotLicensedAlarm = True Then
                        'Reset alarm condition to allow messages again
                        Dim l_AlarmToProcessAdded As ClassAlarmToProcess
                        If TimeStampIsUTC = True Then
                            l_AlarmToProcessAdded = New ClassAlarmToProcess("RemoteComm_DataLogDB_NotLicensed", "System", "DataLog", 0, "RemoteComm " & OEMSettings.OEM_Short_Product_Name & " Data Logging Licensed", False, 0, DateTime.UtcNow,
            0, False, False)
                        Else
                            l_AlarmToProcessAdded = New ClassAlarmToProcess("RemoteComm_DataLogDB_NotLicensed", "System", "DataLog", 0, "RemoteComm " & OEMSettings.OEM_Short_Product_Name & " Data Logging Licensed", False, 0, DateTime.Now,
            0, False, False)
                        End If
                        SyncLock OASAlarms.AlarmsToProcessQueue
                            OASAlarms.AlarmsToProcessQueue.Enqueue(l_AlarmToProcessAdded)
                        End SyncLock
                        m_PrevNotLicensedAlarm = False
                    End If
                    ' Logs the licensed system error entry once per recovery, paired with the
                    ' not-licensed entry below.
                    If m_SystemErrorLicense2 = True Then
                        m_SystemErrorLicense2 = False
                        OASLogs.LogSystemError(0, False, "DataLog", "RemoteComm", "License - 002", 2, "SendData: Licensed", False, False, "")
                    End If
                Else
                    'Not licensed, discard the queued values
                    SyncLock m_DataQueue
                        ' Unlicensed values are dropped rather than kept for later: the queue is
                        ' replaced and the counter reset.
                        m_NumberOfValuesInDataQueue = 0
                        m_DataQueue = New System.Collections.Concurrent.ConcurrentQueue(Of Object)
                    End SyncLock
                    ' The not-licensed system error is logged on every send while unlicensed; only
                    ' the alarm below is limited to once.
                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", "RemoteComm", "License - 002", 2, "SendData: Not Licensed", False, False, "", New System.Diagnostics.StackFrame(0, True))
                    m_SystemErrorLicense2 = True
                    If m_PrevNotLicensedAlarm = False Then
                        'Add not licensed alarm
                        m_PrevNotLicensedAlarm = True
                        Dim l_AlarmToProcessAdded As ClassAlarmToProcess
                        If TimeStampIsUTC = True Then
                            l_AlarmToProcessAdded = New ClassAlarmToProcess("RemoteComm_DataLogDB_NotLicensed", "System", "DataLog", 0, "RemoteComm " & OEMSettings.OEM_Short_Product_Name & " Data Logging Not Licensed", True, 0, DateTime.UtcNow,
            0, False, False)
                        Else
                            l_AlarmToProcessAdded = New ClassAlarmToProcess("RemoteComm_DataLogDB_NotLicensed", "System", "DataLog", 0, "RemoteComm " & OEMSettings.OEM_Short_Product_Name & " Data Logging Not Licensed", True, 0, DateTime.Now,
            0, False, False)
                        End If
                        SyncLock OASAlarms.AlarmsToProcessQueue
                            OASAlarms.AlarmsToProcessQueue.Enqueue(l_AlarmToProcessAdded)
                        End SyncLock
                    End If
                    ' Not-licensed reply: header only, version 1, license number 0, no values.
                    If UseProtobuf = True Then
                        Dim TempClientTagData As New BrilaRel.Client_Tag_Data
                        TempClientTagData.Version = 1
                        TempClientTagData.LicenseNumber = 0
                        TempClientTagData.PacketType = 1
                        If ClientIDAsNumber > 0 Then
                            TempClientTagData.ClientIDAsNumber = ClientIDAsNumber
                        Else
                            TempClientTagData.InstanceGUID = m_OPCSystemsInstanceGUID
                        End If
                        Dim Client_Tag_DataStream = New System.IO.MemoryStream()
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Client_Tag_Data)(Client_Tag_DataStream, TempClientTagData)
                        m_InSendData = False
                        Return Client_Tag_DataStream.ToArray
                    Else
                        Dim l_ClientTagDataArray(m_NumberOfHeaderRows - 1) As Object
                        l_ClientTagDataArray(0) = 1
                        l_ClientTagDataArray(1) = 0
                        l_ClientTagDataArray(2) = 1
                        If ClientIDAsNumber > 0 Then
                            l_ClientTagDataArray(3) = ClientIDAsNumber
                        Else
                            l_ClientTagDataArray(3) = m_OPCSystemsInstanceGUID
                        End If
                        l_ClientTagDataArray(4) = 0
                        m_InSendData = False
                        If ReturnAsBytes = True Then
                            Return ClassByteConvert.ToByte(l_ClientTagDataArray)
                        Else
                            Return l_ClientTagDataArray
                        End If
                    End If
                End If
            End If
            Dim TempString As String = " Routine: ClassClientTgsHostData: SendData: Time: " & DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss.fff")
            Dim l_NumberOfValuesInDataQueue As Integer = m_DataQueue.Count
            ' Capacity guess of five slots per queued batch plus the header; the list grows as
            ' needed.
            Dim arrData As New List(Of Object)(5 + (5 * l_NumberOfValuesInDataQueue))
            Dim l_CountOfUnquieTagParameterPaths As Integer = 0
            Dim l_CountOfTotalClientTagDataSources As Integer = 0
            Dim l_IncludeBecauseValuesChanged As Boolean = False

            Dim l_TempClientTagData As New BrilaRel.Client_Tag_Data
            Dim OASTagValues As New List(Of BrilaRel.OAS_Tag_Value)
            If UseProtobuf = True Then
                ' The ProtoBuf data header uses Version 1 and carries both the GUID and
                ' ClientIDAsNumber, unlike the heartbeat replies, which set only one of them.
                l_TempClientTagData.Version = 1
                l_TempClientTagData.LicenseNumber = m_LastLicenseNumber
                l_TempClientTagData.PacketType = 1
                l_TempClientTagData.InstanceGUID = m_OPCSystemsInstanceGUID
                l_TempClientTagData.ClientIDAsNumber = ClientIDAsNumber
            Else
                ' The header version drops to 2 when ForcePacketVersion2 is set and the client
                ' asked for more, matching the name keys used below in that case; OPCQuality is
                ' still added because the test for it uses m_PacketVersion.
                If ForcePacketVersion2 = True And m_PacketVersion > 2 Then
                    arrData.Add(2)
                Else
                    arrData.Add(m_PacketVersion)
                End If
                arrData.Add(m_LastLicenseNumber)
                arrData.Add(1)
                If ClientIDAsNumber > 0 Then
                    arrData.Add(ClientIDAsNumber)
                Else
                    arrData.Add(m_OPCSystemsInstanceGUID)
                End If
                ' Placeholder for the value count; slot 4 is overwritten after the loop.
                arrData.Add(l_CountOfUnquieTagParameterPaths)
            End If
            Dim ClientTagDataDataLength As Integer
            ' Snapshot and replace under the lock, so batches queued from here on wait for the
            ' next send.
            SyncLock m_DataQueue
                ClientTagDataDataLength = m_DataQueue.Count
                ' If the queue was emptied between the earlier count check and this lock, the
                ' length is 0, ReDim gives an empty array, and the loop adds nothing.
                ReDim arrOfClassClientTagDataSources(ClientTagDataDataLength - 1)
                m_DataQueue.CopyTo(arrOfClassClientTagDataSources, 0)
                m_DataQueue = New ConcurrentQueue(Of Object)
                m_NumberOfValuesInDataQueue = 0
            End SyncLock
            m_LastSendDataTagDataSourceIndex = 0
            m_LastIndexForClientTagDataSources = 0
            Dim ArrayLength As Integer = arrOfClassClientTagDataSources.GetLength(0)
            Dim TimeStampYielded As Boolean = False
            Dim LoopStart As Integer = 0
            ' Lock order for the build: m_TagIndexList first, as in the tag-list methods, which
            ' keeps this loop and those methods from running at the same time. The inner order
            ' differs from theirs, since CheckForArrayItem takes m_TagsThatAreArrays inside
            ' colClientTagPoints, so keep m_TagIndexList outermost in both.
            SyncLock m_TagIndexList
                SyncLock m_TagsThatAreArrays
                    SyncLock m_TagsThatAreBits
                        SyncLock colClientTagPoints
                            SyncLock colValuesReceived
                                SyncLock colTagsToDisable
                                    ' One pass per queued batch and an inner pass per value; each
                                    ' value goes through up to three checks in turn: array
                                    ' elements, bits, then the value's own path.
                                    For l As Integer = m_LastIndexForClientTagDataSources To ArrayLength - 1

                                        Dim arrOfClientTagDataSources() As ClassClientTagDataSource = DirectCast(arrOfClassClientTagDataSources(l), ClassClientTagDataSource())
                                        If arrOfClientTagDataSources IsNot Nothing Then
                                            Dim l_UbuundLength As Integer = arrOfClientTagDataSources.GetLength(0)
                                            If l_UbuundLength > 0 Then
                                                For i As Integer = LoopStart To l_UbuundLength - 1
                                                    ' An exception for one value, such as a missing
                                                    ' m_TagIndexList entry above packet version 2, skips
                                                    ' the rest of that value and continues with the
                                                    ' next.
                                                    Try
                                                        Dim l_ClientTagDataSource As ClassClientTagDataSource = arrOfClientTagDataSources(i)
                                                        If l_ClientTagDataSource IsNot Nothing Then
                                                            ' The value belongs to an array base that has
                                                            ' requested elements; each element is read by
                                                            ' position and handled as its own tag. Example: base
                                                            ' Pump.Value with map {"3" → "Pump.Value[3]"} and
                                                            ' value {5, 6, 7, 8} sends 8 under the name
                                                            ' Pump.Value[3].
                                                            If m_TagsThatAreArrays.ContainsKey(l_ClientTagDataSource.ParameterPath) = True Then
                                                                Dim ArrayObject As Array
                                                                Dim btmpGood As Boolean = False
                                                                Try
                                                                    ' A value that is not an array, or a null Value
                                                                    ' (which throws here), leaves btmpGood False, and
                                                                    ' each requested element is then sent with quality
                                                                    ' False and no value.
                                                                    btmpGood = l_ClientTagDataSource.Value.GetType.IsArray
                                                                    If btmpGood Then
                                                                        ArrayObject = DirectCast(l_ClientTagDataSource.Value, Array)
                                                                    End If
                                                                Catch ex As Exception
                                                                    btmpGood = False
                                                                End Try
                                                                Dim dct As Dictionary(Of String, Object) = DirectCast(m_TagsThatAreArrays(l_ClientTagDataSource.ParameterPath), Dictionary(Of String, Object))
                                                                For Each ArrayItem As KeyValuePair(Of String, Object) In dct
                                                                    Dim ArrayInstance As Integer = CInt(ArrayItem.Key)
                                                                    Dim ArrayValue As String = CStr(ArrayItem.Value)
                                                                    Dim ArrayValueObject As Object
                                                                    Dim ArrayValueGood As Boolean = False
                                                                    If btmpGood Then
                                                                        Try
                                                                            ' An index outside the array makes GetValue throw,
                                                                            ' so only that element is marked not good.
                                                                            ArrayValueObject = ArrayObject.GetValue(ArrayInstance)
                                                                            ArrayValueGood = True
                                                                        Catch
                                                                            ArrayValueObject = Nothing
                                                                            ArrayValueGood = False
                                                                        End Try
                                                                    Else
                                                                        ArrayValueObject = Nothing
                                                                    End If
                                                                    ' Change test for a watched element: first send, a
                                                                    ' quality change while the element is readable, a
                                                                    ' timestamp change unless m_doNotCheckTimestamp is
                                                                    ' set, or a different string form. An unreadable
                                                                    ' element always counts as changed.
                                                                    If colClientTagPoints.ContainsKey(ArrayValue) Then
                                                                        If colValuesReceived.ContainsKey(ArrayValue) Then
                                                                            l_IncludeBecauseValuesChanged = False
                                                                            Dim ValueReceived As ClassClientTagDataSource = DirectCast(colValuesReceived(ArrayValue), ClassClientTagDataSource)
                                                                            If ValueReceived.Quality <> l_ClientTagDataSource.Quality And ArrayValueGood = True Then
                                                                                l_IncludeBecauseValuesChanged = True
                                                                                ' A new ClassClientTagDataSource is stored per
                                                                                ' element, so later comparisons use the element
                                                                                ' value rather than the whole array.
                                                                                colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And ArrayValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                            Else
                                                                                If ValueReceived.TimeStamp <> l_ClientTagDataSource.TimeStamp And m_doNotCheckTimestamp = False Then
                                                                                    l_IncludeBecauseValuesChanged = True
                                                                                    colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And ArrayValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                                Else
                                                                                    If ArrayValueGood = True Then
                                                                                        Try
                                                                                            ' Comparison by CStr, so values of different types
                                                                                            ' with the same text, such as 1 and 1.0, count as
                                                                                            ' unchanged; a value CStr cannot convert throws and
                                                                                            ' counts as changed.
                                                                                            If CStr(ValueReceived.Value) <> CStr(ArrayValueObject) Then
                                                                                                l_IncludeBecauseValuesChanged = True
                                                                                                colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And ArrayValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                                            End If
                                                                                        Catch ex As Exception
                                                                                            l_IncludeBecauseValuesChanged = True
                                                                                            colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And ArrayValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                                        End Try
                                                                                    Else
                                                                                        l_IncludeBecauseValuesChanged = True
                                                                                        colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And ArrayValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        Else
                                                                            ' First value seen for this element is always sent
                                                                            ' and becomes the baseline for later comparisons.
                                                                            colValuesReceived.Add(ArrayValue, New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And ArrayValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality))
                                                                            l_IncludeBecauseValuesChanged = True
                                                                        End If
                                                                        ' A disabled element is held back once it reads good
                                                                        ' again, while colValuesReceived already holds the
                                                                        ' new value; it is still sent while bad.
                                                                        If colTagsToDisable.ContainsKey(ArrayValue) Then
                                                                            If l_ClientTagDataSource.Quality And ArrayValueGood Then
                                                                                l_IncludeBecauseValuesChanged = False
                                                                            End If
                                                                        End If
                                                                        If l_IncludeBecauseValuesChanged = True Then
                                                                            Dim OASTagValue As New BrilaRel.OAS_Tag_Value
                                                                            If UseProtobuf = True Then
                                                                                OASTagValue.TagName = ArrayValue
                                                                            End If
                                                                            'If Version is higher than 2 and Client is Local then Send as version 2 to avoid instance GUID
                                                                            If m_PacketVersion > 2 And ForcePacketVersion2 = False Then
                                                                                If UseProtobuf = False Then
                                                                                    ' Above packet version 2 the element name itself
                                                                                    ' must be in m_TagIndexList, or this lookup throws
                                                                                    ' and the element is skipped.
                                                                                    arrData.Add(m_TagIndexList(ArrayValue))
                                                                                End If
                                                                            Else
                                                                                If UseProtobuf = False Then
                                                                                    arrData.Add(ArrayValue)
                                                                                End If
                                                                            End If
                                                                            ' When the source is an array the element value and
                                                                            ' combined quality are sent; otherwise the slot
                                                                            ' carries Nothing and False.
                                                                            If btmpGood = True Then
                                                                                Try
                                                                                    If UseProtobuf = True Then
                                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value(ArrayValueObject)
                                                                                        OASTagValue.Quality = l_ClientTagDataSource.Quality And ArrayValueGood
                                                                                    Else
                                                                                        arrData.Add(ArrayValueObject)
                                                                                        arrData.Add(l_ClientTagDataSource.Quality And ArrayValueGood)
                                                                                    End If
                                                                                Catch ex As Exception
                                                                                    If UseProtobuf = True Then
                                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value()
                                                                                        OASTagValue.Quality = False
                                                                                    Else
                                                                                        arrData.Add(Nothing)
                                                                                        arrData.Add(False)
                                                                                    End If
                                                                                End Try
                                                                            Else
                                                                                If UseProtobuf = True Then
                                                                                    OASTagValue.OASValue = New BrilaRel.OAS_Value()
                                                                                    OASTagValue.Quality = False
                                                                                Else
                                                                                    arrData.Add(Nothing)
                                                                                    arrData.Add(False)
                                                                                End If
                                                                            End If
                                                                            If UseProtobuf = True Then
                                                                                OASTagValue.Timestamp = l_ClientTagDataSource.TimeStamp
                                                                                OASTagValue.OPCQuality = l_ClientTagDataSource.OPCQuality
                                                                                OASTagValues.Add(OASTagValue)
                                                                            Else
                                                                                ' Timestamp and OPCQuality come from the whole
                                                                                ' array's source value, shared by all its elements.
                                                                                arrData.Add(l_ClientTagDataSource.TimeStamp)
                                                                                If m_PacketVersion > 1 Then
                                                                                    arrData.Add(l_ClientTagDataSource.OPCQuality)
                                                                                End If
                                                                            End If
                                                                            ' Despite its name, l_CountOfUnquieTagParameterPaths
                                                                            ' counts values written: a path that changes in two
                                                                            ' batches is counted twice. It must match the number
                                                                            ' of value groups in arrData, since it becomes the
                                                                            ' header count.
                                                                            l_CountOfUnquieTagParameterPaths += 1
                                                                            l_CountOfTotalClientTagDataSources += 1
                                                                        End If
                                                                    Else
                                                                        ' An element that is no longer watched by name is
                                                                        ' sent only when the source quality is bad or the
                                                                        ' value is not an array, and without updating
                                                                        ' colValuesReceived, so it goes out again with every
                                                                        ' such batch.
                                                                        If l_ClientTagDataSource.Quality = False Or btmpGood = False Then
                                                                            'We do want to send Null values if false.When we start the HMI with a real time driver we may want to display that.
                                                                            Dim OASTagValue As New BrilaRel.OAS_Tag_Value
                                                                            If UseProtobuf = True Then
                                                                                OASTagValue.TagName = ArrayValue
                                                                            End If
                                                                            'If Version is higher than 2 and Client is Local then Send as version 2 to avoid instance GUID
                                                                            If m_PacketVersion > 2 And ForcePacketVersion2 = False Then
                                                                                If UseProtobuf = False Then
                                                                                    arrData.Add(m_TagIndexList(ArrayValue))
                                                                                End If
                                                                            Else
                                                                                If UseProtobuf = False Then
                                                                                    arrData.Add(ArrayValue)
                                                                                End If
                                                                            End If
                                                                            If btmpGood = True Then
                                                                                Try
                                                                                    If UseProtobuf = True Then
                                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value(ArrayValueObject)
                                                                                        OASTagValue.Quality = l_ClientTagDataSource.Quality And ArrayValueGood
                                                                                    Else
                                                                                        arrData.Add(ArrayValueObject)
                                                                                        arrData.Add(l_ClientTagDataSource.Quality And ArrayValueGood)
                                                                                    End If
                                                                                Catch ex As Exception
                                                                                    If UseProtobuf = True Then
                                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value()
                                                                                        OASTagValue.Quality = False
                                                                                    Else
                                                                                        arrData.Add(Nothing)
                                                                                        arrData.Add(False)
                                                                                    End If
                                                                                End Try
                                                                            Else
                                                                                If UseProtobuf = True Then
                                                                                    OASTagValue.OASValue = New BrilaRel.OAS_Value()
                                                                                    OASTagValue.Quality = False
                                                                                Else
                                                                                    arrData.Add(Nothing)
                                                                                    arrData.Add(False)
                                                                                End If
                                                                            End If
                                                                            If UseProtobuf = True Then
                                                                                OASTagValue.Timestamp = l_ClientTagDataSource.TimeStamp
                                                                                OASTagValue.OPCQuality = l_ClientTagDataSource.OPCQuality
                                                                                OASTagValues.Add(OASTagValue)
                                                                            Else
                                                                                arrData.Add(l_ClientTagDataSource.TimeStamp)
                                                                                If m_PacketVersion > 1 Then
                                                                                    arrData.Add(l_ClientTagDataSource.OPCQuality)
                                                                                End If
                                                                            End If
                                                                            l_CountOfUnquieTagParameterPaths += 1
                                                                            l_CountOfTotalClientTagDataSources += 1
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                            ' Bit tags: the base value is converted to UInt64
                                                            ' and each requested bit is sent as a Boolean.
                                                            ' Example: value 5 with bits 0, 1 and 2 requested
                                                            ' gives True, False and True, since 5 And 1 = 1, 5
                                                            ' And 2 = 0 and 5 And 4 = 4.
                                                            If m_TagsThatAreBits.ContainsKey(l_ClientTagDataSource.ParameterPath) = True Then
                                                                Dim IValue As ULong
                                                                Dim BaseValueCalculated As Boolean = False
                                                                Try
                                                                    ' A negative or non-numeric value makes
                                                                    ' Convert.ToUInt64 throw; BaseValueCalculated then
                                                                    ' stays False and every bit is sent with quality
                                                                    ' False and no value.
                                                                    IValue = Convert.ToUInt64(l_ClientTagDataSource.Value)
                                                                    BaseValueCalculated = True
                                                                Catch
                                                                End Try
                                                                Dim mydict As Dictionary(Of String, Object) = DirectCast(m_TagsThatAreBits(l_ClientTagDataSource.ParameterPath), Dictionary(Of String, Object))
                                                                For Each BitItem As KeyValuePair(Of String, Object) In mydict
                                                                    Dim ArrayInstance As Integer = CInt(BitItem.Key)
                                                                    Dim ArrayValue As String = CStr(BitItem.Value)
                                                                    Dim ArrayValueObject As Object
                                                                    Dim BitValueGood As Boolean = False
                                                                    If BaseValueCalculated = True Then
                                                                        Try
                                                                            ' Bit numbers come from CheckForBitItem, which only
                                                                            ' accepts 0 to 63, so the shift stays within the 64
                                                                            ' bits of the value.
                                                                            If (IValue And (1UL << ArrayInstance)) > 0 Then
                                                                                ArrayValueObject = True
                                                                            Else
                                                                                ArrayValueObject = False
                                                                            End If
                                                                            BitValueGood = True
                                                                        Catch
                                                                            ArrayValueObject = Nothing
                                                                            BitValueGood = False
                                                                        End Try
                                                                    Else
                                                                        ArrayValueObject = Nothing
                                                                    End If
                                                                    ' Same change test and disabled-tag rule as for
                                                                    ' array elements, applied to each bit's own last
                                                                    ' sent value.
                                                                    If colClientTagPoints.ContainsKey(ArrayValue) Then
                                                                        If colValuesReceived.ContainsKey(ArrayValue) Then
                                                                            l_IncludeBecauseValuesChanged = False
                                                                            Dim ValueReceived As ClassClientTagDataSource = DirectCast(colValuesReceived(ArrayValue), ClassClientTagDataSource)
                                                                            If ValueReceived.Quality <> l_ClientTagDataSource.Quality And BitValueGood = True Then
                                                                                l_IncludeBecauseValuesChanged = True
                                                                                colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And BitValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                            Else
                                                                                If ValueReceived.TimeStamp <> l_ClientTagDataSource.TimeStamp And m_doNotCheckTimestamp = False Then
                                                                                    l_IncludeBecauseValuesChanged = True
                                                                                    colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And BitValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                                Else
                                                                                    If BitValueGood = True Then
                                                                                        Try
                                                                                            If CStr(ValueReceived.Value) <> CStr(ArrayValueObject) Then
                                                                                                l_IncludeBecauseValuesChanged = True
                                                                                                colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And BitValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                                            End If
                                                                                        Catch ex As Exception
                                                                                            l_IncludeBecauseValuesChanged = True
                                                                                            colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And BitValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                                        End Try
                                                                                    Else
                                                                                        l_IncludeBecauseValuesChanged = True
                                                                                        colValuesReceived(ArrayValue) = New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And BitValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality)
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        Else
                                                                            colValuesReceived.Add(ArrayValue, New ClassClientTagDataSource(ArrayValue, ArrayValueObject, l_ClientTagDataSource.Quality And BitValueGood, l_ClientTagDataSource.TimeStamp, l_ClientTagDataSource.OPCQuality))
                                                                            l_IncludeBecauseValuesChanged = True
                                                                        End If
                                                                        If colTagsToDisable.ContainsKey(ArrayValue) Then
                                                                            If l_ClientTagDataSource.Quality And BitValueGood Then
                                                                                l_IncludeBecauseValuesChanged = False
                                                                            End If
                                                                        End If
                                                                        If l_IncludeBecauseValuesChanged = True Then
                                                                            Dim OASTagValue As New BrilaRel.OAS_Tag_Value
                                                                            If UseProtobuf = True Then
                                                                                OASTagValue.TagName = ArrayValue
                                                                            End If
                                                                            'If Version is higher than 2 and Client is Local then Send as version 2 to avoid instance GUID
                                                                            If m_PacketVersion > 2 And ForcePacketVersion2 = False Then
                                                                                If UseProtobuf = False Then
                                                                                    arrData.Add(m_TagIndexList(ArrayValue))
                                                                                End If
                                                                            Else
                                                                                If UseProtobuf = False Then
                                                                                    arrData.Add(ArrayValue)
                                                                                End If
                                                                            End If
                                                                            ' The send test uses BaseValueCalculated, so a bit
                                                                            ' is sent with its value whenever the base
                                                                            ' converted.
                                                                            If BaseValueCalculated = True Then
                                                                                Try
                                                                                    If UseProtobuf = True Then
                                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value(ArrayValueObject)
                                                                                        OASTagValue.Quality = l_ClientTagDataSource.Quality And BitValueGood
                                                                                    Else
                                                                                        arrData.Add(ArrayValueObject)
                                                                                        arrData.Add(l_ClientTagDataSource.Quality And BitValueGood)
                                                                                    End If
                                                                                Catch ex As Exception
                                                                                    If UseProtobuf = True Then
                                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value()
                                                                                        OASTagValue.Quality = False
                                                                                    Else
                                                                                        arrData.Add(Nothing)
                                                                                        arrData.Add(False)
                                                                                    End If
                                                                                End Try
                                                                            Else
                                                                                If UseProtobuf = True Then
                                                                                    OASTagValue.OASValue = New BrilaRel.OAS_Value()
                                                                                    OASTagValue.Quality = False
                                                                                Else
                                                                                    arrData.Add(Nothing)
                                                                                    arrData.Add(False)
                                                                                End If
                                                                            End If
                                                                            If UseProtobuf = True Then
                                                                                OASTagValue.Timestamp = l_ClientTagDataSource.TimeStamp
                                                                                OASTagValue.OPCQuality = l_ClientTagDataSource.OPCQuality
                                                                                OASTagValues.Add(OASTagValue)
                                                                            Else
                                                                                arrData.Add(l_ClientTagDataSource.TimeStamp)
                                                                                If m_PacketVersion > 1 Then
                                                                                    arrData.Add(l_ClientTagDataSource.OPCQuality)
                                                                                End If
                                                                            End If
                                                                            l_CountOfUnquieTagParameterPaths += 1
                                                                            l_CountOfTotalClientTagDataSources += 1
                                                                        End If
                                                                    Else
                                                                        ' Like array elements, an unwatched bit is sent only
                                                                        ' for bad quality or an unconvertible base value and
                                                                        ' is not recorded in colValuesReceived.
                                                                        If l_ClientTagDataSource.Quality = False Or BaseValueCalculated = False Then
                                                                            'We do want to send a Null value if Quality is false.When we start the HMI with a real time driver we may want to display that.
                                                                            Dim OASTagValue As New BrilaRel.OAS_Tag_Value
                                                                            If UseProtobuf = True Then
                                                                                OASTagValue.TagName = ArrayValue
                                                                            End If
                                                                            'If Version is higher than 2 and Client is Local then Send as version 2 to avoid instance GUID
                                                                            If m_PacketVersion > 2 And ForcePacketVersion2 = False Then
                                                                                If UseProtobuf = False Then
                                                                                    arrData.Add(m_TagIndexList(ArrayValue))
                                                                                End If
                                                                            Else
                                                                                If UseProtobuf = False Then
                                                                                    arrData.Add(ArrayValue)
                                                                                End If
                                                                            End If
                                                                            If BaseValueCalculated = True Then
                                                                                Try
                                                                                    If UseProtobuf = True Then
                                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value(ArrayValueObject)
                                                                                        OASTagValue.Quality = l_ClientTagDataSource.Quality And BitValueGood
                                                                                    Else
                                                                                        arrData.Add(ArrayValueObject)
                                                                                        arrData.Add(l_ClientTagDataSource.Quality And BitValueGood)
                                                                                    End If
                                                                                Catch ex As Exception
                                                                                    If UseProtobuf = True Then
                                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value()
                                                                                        OASTagValue.Quality = False
                                                                                    Else
                                                                                        arrData.Add(Nothing)
                                                                                        arrData.Add(False)
                                                                                    End If
                                                                                End Try
                                                                            Else
                                                                                If UseProtobuf = True Then
                                                                                    OASTagValue.OASValue = New BrilaRel.OAS_Value()
                                                                                    OASTagValue.Quality = False
                                                                                Else
                                                                                    arrData.Add(Nothing)
                                                                                    arrData.Add(False)
                                                                                End If
                                                                            End If
                                                                            If UseProtobuf = True Then
                                                                                OASTagValue.Timestamp = l_ClientTagDataSource.TimeStamp
                                                                                OASTagValue.OPCQuality = l_ClientTagDataSource.OPCQuality
                                                                                OASTagValues.Add(OASTagValue)
                                                                            Else
                                                                                arrData.Add(l_ClientTagDataSource.TimeStamp)
                                                                                If m_PacketVersion > 1 Then
                                                                                    arrData.Add(l_ClientTagDataSource.OPCQuality)
                                                                                End If
                                                                            End If
                                                                            l_CountOfUnquieTagParameterPaths += 1
                                                                            l_CountOfTotalClientTagDataSources += 1
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                            'Need a little fix to work with the OED data source points on the web page
                                                            'The page expects an actual data source point with details, not just the value, but we are still going to send this way anyway.
                                                            If colClientTagPoints.ContainsKey(l_ClientTagDataSource.ParameterPath) Or l_ClientTagDataSource.ParameterPath = "ServiceTimeUpdate" Then
                                                                If l_ClientTagDataSource.ParameterPath = "ServiceTimeUpdate" Then
                                                                    l_IncludeBecauseValuesChanged = True
                                                                Else
                                                                    If colValuesReceived.ContainsKey(l_ClientTagDataSource.ParameterPath) Then
                                                                        l_IncludeBecauseValuesChanged = False
                                                                        Dim ValueReceived As ClassClientTagDataSource = DirectCast(colValuesReceived(l_ClientTagDataSource.ParameterPath), ClassClientTagDataSource)
                                                                        ' Quality change first, then timestamp, then string
                                                                        ' form; the first that differs makes the value count
                                                                        ' as changed and replaces the stored value.
                                                                        If ValueReceived.Quality <> l_ClientTagDataSource.Quality Then
                                                                            l_IncludeBecauseValuesChanged = True
                                                                            ' The incoming object itself is stored, so the next
                                                                            ' comparison is against exactly what was last sent.
                                                                            colValuesReceived(l_ClientTagDataSource.ParameterPath) = l_ClientTagDataSource
                                                                        Else
                                                                            If ValueReceived.TimeStamp <> l_ClientTagDataSource.TimeStamp And m_doNotCheckTimestamp = False Then
                                                                                l_IncludeBecauseValuesChanged = True
                                                                                colValuesReceived(l_ClientTagDataSource.ParameterPath) = l_ClientTagDataSource
                                                                            Else
                                                                                Try
                                                                                    ' A value CStr cannot convert, such as an array,
                                                                                    ' throws here and is treated as changed, so such
                                                                                    ' values go out with every batch.
                                                                                    If CStr(ValueReceived.Value) <> CStr(l_ClientTagDataSource.Value) Then
                                                                                        l_IncludeBecauseValuesChanged = True
                                                                                        colValuesReceived(l_ClientTagDataSource.ParameterPath) = l_ClientTagDataSource
                                                                                    End If
                                                                                Catch ex As Exception
                                                                                    l_IncludeBecauseValuesChanged = True
                                                                                    colValuesReceived(l_ClientTagDataSource.ParameterPath) = l_ClientTagDataSource
                                                                                End Try
                                                                            End If
                                                                        End If
                                                                    Else
                                                                        colValuesReceived.Add(l_ClientTagDataSource.ParameterPath, l_ClientTagDataSource)
                                                                        l_IncludeBecauseValuesChanged = True
                                                                    End If
                                                                    ' A disabled path with good quality is held back,
                                                                    ' but colValuesReceived already has the new value,
                                                                    ' so it will not count as changed later unless it
                                                                    ' changes again.
                                                                    If colTagsToDisable.ContainsKey(l_ClientTagDataSource.ParameterPath) Then
                                                                        If l_ClientTagDataSource.Quality = True Then
                                                                            l_IncludeBecauseValuesChanged = False
                                                                        End If
                                                                    End If
                                                                End If
                                                                If l_IncludeBecauseValuesChanged = True Then
                                                                    Dim OASTagValue As New BrilaRel.OAS_Tag_Value
                                                                    If UseProtobuf = True Then
                                                                        OASTagValue.TagName = l_ClientTagDataSource.ParameterPath
                                                                    End If
                                                                    'If Version is higher than 2 and Client is Local then Send as version 2 to avoid instance GUID
                                                                    If m_PacketVersion > 2 And ForcePacketVersion2 = False Then
                                                                        If UseProtobuf = False Then
                                                                            ' ServiceTimeUpdate has no client index and is sent
                                                                            ' with key -1.
                                                                            If l_ClientTagDataSource.ParameterPath = "ServiceTimeUpdate" Then arrData.Add(-1) Else arrData.Add(m_TagIndexList(l_ClientTagDataSource.ParameterPath))
                                                                        End If
                                                                    Else
                                                                        If UseProtobuf = False Then
                                                                            arrData.Add(l_ClientTagDataSource.ParameterPath)
                                                                        End If
                                                                    End If
                                                                    If UseProtobuf = True Then
                                                                        OASTagValue.OASValue = New BrilaRel.OAS_Value(l_ClientTagDataSource.Value)
                                                                        OASTagValue.Quality = l_ClientTagDataSource.Quality
                                                                        OASTagValue.Timestamp = l_ClientTagDataSource.TimeStamp
                                                                        OASTagValue.OPCQuality = l_ClientTagDataSource.OPCQuality
                                                                        OASTagValues.Add(OASTagValue)
                                                                    Else
                                                                        arrData.Add(l_ClientTagDataSource.Value)
                                                                        arrData.Add(l_ClientTagDataSource.Quality)
                                                                        arrData.Add(l_ClientTagDataSource.TimeStamp)
                                                                        If m_PacketVersion > 1 Then
                                                                            arrData.Add(l_ClientTagDataSource.OPCQuality)
                                                                        End If
                                                                    End If
                                                                    l_CountOfUnquieTagParameterPaths += 1
                                                                    l_CountOfTotalClientTagDataSources += 1
                                                                End If
                                                            Else
                                                                ' Unwatched path marked by SetTagsAsBad: a
                                                                ' bad-quality value is sent every time, keyed by
                                                                ' index above packet version 2, which m_TagIndexList
                                                                ' must then hold.
                                                                If colTagsToDisable.ContainsKey(l_ClientTagDataSource.ParameterPath) Then
                                                                    If l_ClientTagDataSource.Quality = False Then
                                                                        Dim OASTagValue As New BrilaRel.OAS_Tag_Value
                                                                        If UseProtobuf = True Then
                                                                            OASTagValue.TagName = l_ClientTagDataSource.ParameterPath
                                                                        End If
                                                                        'If Version is higher than 2 and Client is Local then Send as version 2 to avoid instance GUID
                                                                        If m_PacketVersion > 2 And ForcePacketVersion2 = False Then
                                                                            If UseProtobuf = False Then
                                                                                arrData.Add(m_TagIndexList(l_ClientTagDataSource.ParameterPath))
                                                                            End If
                                                                        Else
                                                                            If UseProtobuf = False Then
                                                                                arrData.Add(l_ClientTagDataSource.ParameterPath)
                                                                            End If
                                                                        End If
                                                                        If UseProtobuf = True Then
                                                                            OASTagValue.OASValue = New BrilaRel.OAS_Value(l_ClientTagDataSource.Value)
                                                                            OASTagValue.Quality = l_ClientTagDataSource.Quality
                                                                            OASTagValue.Timestamp = l_ClientTagDataSource.TimeStamp
                                                                            OASTagValue.OPCQuality = l_ClientTagDataSource.OPCQuality
                                                                            OASTagValues.Add(OASTagValue)
                                                                        Else
                                                                            arrData.Add(l_ClientTagDataSource.Value)
                                                                            arrData.Add(l_ClientTagDataSource.Quality)
                                                                            arrData.Add(l_ClientTagDataSource.TimeStamp)
                                                                            If m_PacketVersion > 1 Then
                                                                                arrData.Add(l_ClientTagDataSource.OPCQuality)
                                                                            End If
                                                                        End If
                                                                        l_CountOfUnquieTagParameterPaths += 1
                                                                        l_CountOfTotalClientTagDataSources += 1

                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception

                                                    End Try
                                                Next
                                            End If
                                        End If
                                        If TimeStampYielded = True Then Exit For
                                        LoopStart = 0
                                    Next
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            Dim ServiceTime1 As DateTime
            ' Unlike the heartbeat path, UTC service time reuses l_StartTime instead of reading
            ' the clock again.
            If TimeStampIsUTC = True Then
                ServiceTime1 = l_StartTime
            Else
                ServiceTime1 = DateTime.Now
            End If
            ' Only DB data-change clients get a ServiceTimeUpdate appended to data packets, at
            ' most once per second; its key is -1 above packet version 2 unless versions are
            ' forced down.
            If IsDBDataChangeTags = True Then
                'Add Current Service Time To List
                If LastTimeServiceTimeUpdateAdded.AddSeconds(1) < l_StartTime Then
                    LastTimeServiceTimeUpdateAdded = l_StartTime
                    Dim NewOASTagValue As New BrilaRel.OAS_Tag_Value
                    If UseProtobuf = True Then
                        NewOASTagValue.TagName = "ServiceTimeUpdate"
                        NewOASTagValue.OASValue = New BrilaRel.OAS_Value(ServiceTime1)
                        NewOASTagValue.Quality = True
                        NewOASTagValue.Timestamp = ServiceTime1
                        NewOASTagValue.OPCQuality = 0
                        OASTagValues.Add(NewOASTagValue)
                    Else
                        If m_PacketVersion > 2 And ForcePacketVersion2 = False Then
                            arrData.Add(-1)
                        Else
                            arrData.Add("ServiceTimeUpdate")
                        End If
                        arrData.Add(ServiceTime1)
                        arrData.Add(True)
                        arrData.Add(ServiceTime1)
                        If m_PacketVersion > 1 Then
                            arrData.Add(0)
                        End If
                    End If
                    l_CountOfUnquieTagParameterPaths += 1
                    l_CountOfTotalClientTagDataSources += 1
                End If
            End If
            If UseProtobuf = False Then
                ' Writes the final count into the header slot reserved earlier; for ProtoBuf the
                ' count is the length of the value array.
                arrData(4) = l_CountOfUnquieTagParameterPaths
            End If
            ' Cleared before serializing, so a failure below cannot leave later calls stuck on the
            ' reentry guard.
            m_InSendData = False
            Try
                LastSendTime = DateTime.UtcNow
                If UseProtobuf = True Then
                    l_TempClientTagData.OASTagValues = OASTagValues.ToArray
                    Dim Client_Tag_DataStream = New System.IO.MemoryStream()
                    ProtoBuf.Serializer.Serialize(Of BrilaRel.Client_Tag_Data)(Client_Tag_DataStream, l_TempClientTagData)
                    Return Client_Tag_DataStream.ToArray
                Else
                    If ReturnAsBytes = True Then
                        Return ClassByteConvert.ToByte(arrData.ToArray)
                    Else
                        Return arrData.ToArray
                    End If
                End If
            Catch ex As Exception
                ' If conversion or serialization fails, the client still gets a version 1
                ' header-only reply with the current license number, and the drained values are
                ' gone.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: SendData: ToArray Exception: " & ex.Message)
                If UseProtobuf = True Then
                    Dim TempClientTagData As New BrilaRel.Client_Tag_Data
                    TempClientTagData.Version = 1
                    TempClientTagData.LicenseNumber = m_LastLicenseNumber
                    TempClientTagData.PacketType = 1
                    If ClientIDAsNumber > 0 Then
                        TempClientTagData.ClientIDAsNumber = ClientIDAsNumber
                    Else
                        TempClientTagData.InstanceGUID = m_OPCSystemsInstanceGUID
                    End If
                    Dim Client_Tag_DataStream = New System.IO.MemoryStream()
                    ProtoBuf.Serializer.Serialize(Of BrilaRel.Client_Tag_Data)(Client_Tag_DataStream, TempClientTagData)
                    Return Client_Tag_DataStream.ToArray
                Else
                    Dim arrNothing(m_NumberOfHeaderRows - 1) As Object
                    arrNothing(0) = 1
                    arrNothing(1) = m_LastLicenseNumber
                    arrNothing(2) = 1
                    If ClientIDAsNumber > 0 Then
                        arrNothing(3) = ClientIDAsNumber
                    Else
                        arrNothing(3) = m_OPCSystemsInstanceGUID
                    End If
                    arrNothing(4) = 0
                    m_InSendData = False
                    If ReturnAsBytes = True Then
                        Return ClassByteConvert.ToByte(arrNothing)
                    Else
                        Return arrNothing
                    End If

                End If
            End Try
        Catch ex As Exception
            ' Any other failure returns Nothing; SendData passes that on, and
            ' ProcessDataToByteQueueWork then queues no packet.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: SendData: Main Exception: " & ex.Message)
            m_InSendData = False
            Return Nothing
        End Try
    End Function
    Friend Function AllTagsToBeRemoved() As String()
        ' Returns the names to remove. With removals pending, it adds every watched tag to
        ' m_TagsToRemove and returns that whole list; otherwise it returns the watched tags.
        ' Either way every watched tag is included, and m_TagsToRemove keeps the merged entries.
        ' Nothing watched and nothing pending gives an empty array; an exception gives Nothing.
        Try
            ' Lock order colClientTagPoints then m_TagsToRemove matches the tag-list methods,
            ' which also take m_TagsToRemove inside colClientTagPoints.
            SyncLock colClientTagPoints
                SyncLock m_TagsToRemove
                    If m_TagsToRemove.Count > 0 Then
                        For Each TagName As String In colClientTagPoints.Keys
                            If m_TagsToRemove.ContainsKey(TagName) = False Then
                                m_TagsToRemove.Add(TagName, TagName)
                            End If
                        Next
                        Dim arrOfTagsToRemove(m_TagsToRemove.Count - 1) As String
                        m_TagsToRemove.Keys.CopyTo(arrOfTagsToRemove, 0)
                        Return arrOfTagsToRemove
                    Else
                        ' An upper bound of Count - 1 gives an empty array when Count is 0.
                        Dim arrOfTagsToRemove(colClientTagPoints.Count - 1) As String
                        colClientTagPoints.Keys.CopyTo(arrOfTagsToRemove, 0)
                        Return arrOfTagsToRemove
                    End If
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: AllTagsToBeRemoved: Main Exception: " & ex.Message)
        End Try
        Return Nothing
    End Function
    Friend Function HasItemsToRemove() As Boolean
        SyncLock m_TagsToRemove
            Return m_TagsToRemove.Count > 0
        End SyncLock
    End Function
    Private Function CheckForArrayItem(TagName As String) As String
        ' Maps a requested name to the name the driver interface should serve and records array
        ' elements in m_TagsThatAreArrays. Order: names with .JSON- map to their parent plus
        ' .Value, DirectOPC: names pass unchanged, bit names map to their base through
        ' CheckForBitItem, and a trailing [n] with n ≥ 0 maps to the text before the last [.
        ' Example: Pump.Value[3] returns Pump.Value and records "3" → Pump.Value[3]. Any exception
        ' returns an empty string.
        Try
            ' The last .JSON- is the split point: Pump.JSON-Speed gives Pump.Value. No entry is
            ' made in m_TagsThatAreJSON on this path.
            If TagName.Contains(".JSON-") Then
                Dim locationofjsonindex As Integer = TagName.LastIndexOf(".JSON-")
                Dim parentparamterpath As String = TagName.Remove(locationofjsonindex)
                Return parentparamterpath & ".Value"
            End If

            If TagName.StartsWith("DirectOPC:") Then Return TagName

            ' Bit conversion comes first, so Pump.Bit05 becomes Pump.Value, which has no closing ]
            ' and is returned on the next line.
            TagName = CheckForBitItem(TagName)
            If TagName.EndsWith("]") = False Then Return TagName

            Dim WordVersion As String = ""
            Dim HasArray As Boolean = False
            Dim PhysicalArrayNumber As Integer
            Dim VirtualArrayNumber As Integer
            'Possible match
            PhysicalArrayNumber = TagName.LastIndexOf("[")
            ' The characters between the last [ and the final ] are collected; for Pump.Value[12]
            ' that is 12, which must pass CheckIfLong and convert to a non-negative Int32.
            If PhysicalArrayNumber > -1 AndAlso PhysicalArrayNumber <= TagName.Length - 2 Then
                For i As Integer = PhysicalArrayNumber + 1 To TagName.Length - 2
                    WordVersion &= TagName.Substring(i, 1)
                Next
                If CheckIfLong(WordVersion) = True Then
                    Try
                        ' A number too large for Int32 throws here and the name is returned
                        ' unchanged as a plain tag.
                        VirtualArrayNumber = Convert.ToInt32(WordVersion)
                        If VirtualArrayNumber >= 0 Then
                            HasArray = True
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            If HasArray = True Then
                Dim BaseTagName As String
                Dim WasLimitReached As Boolean = False
                BaseTagName = TagName.Substring(0, PhysicalArrayNumber)
                'Confirmed Match
                SyncLock ModuleCommon.ListOfArrayItemsInUse
                    If ModuleCommon.ListOfArrayItemsInUse.ContainsKey(TagName) = False Then
                        If OASLicense.RestrictedNumberOfTags > 0 And OASRuntime.m_InRuntime = True Then
                            If OASLicense.RunningUnderLicenseHub = False AndAlso OASTags.GetTagCount() >= OASLicense.RestrictedNumberOfTags Then
                                BaseTagName = TagName
                                WasLimitReached = True
                                If OASLicense.RestrictedNumberOfTagsExceeded = False Then
                                    OASLicense.RestrictedNumberOfTagsExceeded = True
                                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("Restricted Number of Tags Exceeded when checking Array Item. Allowed Tags: " & OASLicense.RestrictedNumberOfTags.ToString & " Actual Tags: " & OASTags.Tags_GetCount().ToString & " Array Elements in use: " & ModuleCommon.ListOfArrayItemsInUse.Count.ToString)
                                End If
                            Else
                                ModuleCommon.ListOfArrayItemsInUse.Add(TagName, TagName)
                            End If
                        Else
                            ModuleCommon.ListOfArrayItemsInUse.Add(TagName, TagName)
                        End If
                    End If
                End SyncLock
                ' Adding the same element again leaves the map unchanged; a new base gets its own
                ' dictionary.
                If WasLimitReached = False Then
                    SyncLock m_TagsThatAreArrays
                        If m_TagsThatAreArrays.ContainsKey(BaseTagName) = True Then
                            Dim dct As Dictionary(Of String, Object) = DirectCast(m_TagsThatAreArrays(BaseTagName), Dictionary(Of String, Object))
                            If dct.ContainsKey(CStr(VirtualArrayNumber)) = False Then
                                dct.Add(CStr(VirtualArrayNumber), TagName)
                            End If
                        Else
                            Dim dct As New Dictionary(Of String, Object)
                            dct.Add(CStr(VirtualArrayNumber), TagName)
                            m_TagsThatAreArrays.Add(BaseTagName, dct)
                        End If
                    End SyncLock
                End If
                Return BaseTagName
            Else
                Return TagName
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: CheckForArrayItem: Main Exception: " & ex.Message)
            Return ""
        End Try
    End Function
    Private Function CheckForBitItem(TagName As String) As String
        ' Recognises names ending in .Bit plus exactly two digits, 00 to 63, and maps them to the
        ' base name plus .Value, recording the bit in m_TagsThatAreBits. Example: Pump.Bit05
        ' returns Pump.Value with "5" → Pump.Bit05, while Pump.Bit5 and Pump.Bit64 come back
        ' unchanged. An exception returns an empty string.
        Try
            ' Names shorter than seven characters cannot hold a base name plus .Bit and two
            ' digits.
            If TagName.Length < 7 Then Return TagName
            ' Characters six to three from the end must read .Bit, leaving exactly the last two as
            ' the bit number.
            If TagName.Substring(TagName.Length - 6, 4) <> ".Bit" Then
                Return TagName
            End If
            Dim PotentialBitNumber As String = TagName.Substring(TagName.Length - 2, 2)
            Dim IsABit As Boolean = False
            'Possible match
            Dim BitNumber As Integer
            If CheckIfLong(PotentialBitNumber) = True Then
                Try
                    BitNumber = Convert.ToInt32(PotentialBitNumber)
                    ' The bit number is kept as an Integer, so 05 and 5 share the key "5" in the
                    ' bit map.
                    If BitNumber >= 0 And BitNumber < 64 Then
                        IsABit = True
                    End If
                Catch ex As Exception
                End Try
            End If
            If IsABit = True Then
                'Confirmed Match
                Dim BaseTagName As String = TagName.Substring(0, TagName.Length - 6) & ".Value"
                SyncLock m_TagsThatAreBits
                    If m_TagsThatAreBits.ContainsKey(BaseTagName) = True Then
                        Dim dct As Dictionary(Of String, Object) = DirectCast(m_TagsThatAreBits(BaseTagName), Dictionary(Of String, Object))
                        If dct.ContainsKey(CStr(BitNumber)) = False Then
                            dct.Add(CStr(BitNumber), TagName)
                        End If
                    Else
                        Dim dct As New Dictionary(Of String, Object)
                        dct.Add(CStr(BitNumber), TagName)
                        m_TagsThatAreBits.Add(BaseTagName, dct)
                    End If
                End SyncLock
                Return BaseTagName
            Else
                Return TagName
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: CheckForBitItem: Main Exception: " & ex.Message)
            Return ""
        End Try
    End Function
    Private Function CheckForJSON(TagName As String) As String
        ' Maps Parent.JSON-Field to Parent.Value and records the JSON part, with its JSON- prefix,
        ' under that base in m_TagsThatAreJSON. Example: Pump.JSON-Speed returns Pump.Value with
        ' key JSON-Speed. Names without .JSON- come back unchanged; an exception returns an empty
        ' string.
        Try
            If TagName.Contains(".JSON-") = False Then Return TagName
            Dim locationofjsonindex As Integer = TagName.LastIndexOf(".JSON-")
            Dim parentparamterpath As String = TagName.Remove(locationofjsonindex)
            ' Removing everything up to and including the dot before JSON- leaves JSON-Speed as
            ' the key for Pump.JSON-Speed.
            Dim jsontagname As String = TagName.Remove(0, locationofjsonindex + 1)

            'Confirmed Match
            Dim BaseTagName As String = parentparamterpath & ".Value"
            SyncLock m_TagsThatAreJSON
                If m_TagsThatAreJSON.ContainsKey(BaseTagName) = True Then
                    Dim dct As Dictionary(Of String, Object) = DirectCast(m_TagsThatAreJSON(BaseTagName), Dictionary(Of String, Object))
                    If dct.ContainsKey(jsontagname) = False Then
                        dct.Add(jsontagname, TagName)
                    End If
                Else
                    Dim dct As New Dictionary(Of String, Object)
                    dct.Add(jsontagname, TagName)
                    m_TagsThatAreJSON.Add(BaseTagName, dct)
                End If
            End SyncLock
            Return BaseTagName
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassClientTagsHostData: CheckForJSON: Main Exception: " & ex.Message)
            Return ""
        End Try
    End Function
    'Restores the fields on deserialization.
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Walks every stored entry and sets the instance field of the same name, public or not.
        ' ArrayList and Hashtable values become List(Of Object) and Dictionary(Of String, Object),
        ' with keys converted by ToString; other values are set as they are. Entries with no
        ' matching field, or with a value that does not fit, are skipped silently, and fields with
        ' no entry keep their declared initial values.
        Dim enumerator As SerializationInfoEnumerator = info.GetEnumerator()
        Dim myType As Type = [GetType]()

        While enumerator.MoveNext()
            Try
                Dim field As FieldInfo = myType.GetField(enumerator.Name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

                If field IsNot Nothing Then
                    Dim obj As Object = enumerator.Value
                    Dim fieldType As Type = field.FieldType

                    ' A List(Of Object) or Dictionary(Of String, Object) field whose stored value
                    ' has any other type is left as initialized.
                    If fieldType Is GetType(List(Of Object)) Then
                        If TypeOf obj Is ArrayList Then
                            Dim arrList As ArrayList = CType(obj, ArrayList)
                            Dim newList As New List(Of Object)(arrList.Count)

                            For Each item As Object In arrList
                                newList.Add(item) ' Copy items to List(Of Object) safely
                            Next

                            field.SetValue(Me, newList)
                        ElseIf TypeOf obj Is List(Of Object) Then
                            field.SetValue(Me, obj)
                        End If

                    ElseIf fieldType Is GetType(Dictionary(Of String, Object)) Then
                        If TypeOf obj Is Hashtable Then
                            Dim hashTable As Hashtable = CType(obj, Hashtable)
                            Dim newDictionary As New Dictionary(Of String, Object)(hashTable.Count)

                            For Each key As Object In hashTable.Keys
                                ' Keys are turned to text, so two Hashtable keys with the same
                                ' ToString collapse into one entry, the later one winning.
                                newDictionary(key.ToString()) = hashTable(key)
                            Next

                            field.SetValue(Me, newDictionary)
                        ElseIf TypeOf obj Is Dictionary(Of String, Object) Then
                            field.SetValue(Me, obj)
                        End If

                    Else
                        Try
                            ' Any other field type is set directly; a value that cannot be
                            ' assigned leaves the field at its initial value.
                            field.SetValue(Me, obj)
                        Catch
                            ' Ignore exceptions silently
                        End Try
                    End If
                End If

            Catch
                ' Handle any other unexpected exceptions
            End Try
        End While
    End Sub

    'Implement this method to serialize data. The method is called on serialization.
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) _
            Implements ISerializable.GetObjectData
        'Use the AddValue method to specify serialized values.
        For Each field As Reflection.FieldInfo In [GetType]().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            ' Each field is written under its own name so the deserializing constructor can match
            ' it back; a field whose value cannot be added is left out and keeps its initial value
            ' on restore. Values go in as they are, so collections and queues carry their current
            ' contents.
            Try
                info.AddValue(field.Name, field.GetValue(Me))
            Catch
            End Try
        Next
    End Sub

End Class
