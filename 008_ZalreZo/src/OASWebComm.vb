' Keeps web clients' tag data on this engine up to date and answers their tag queries. Pushed
' value batches are cached per user key in UserListForWebClientTagValues, and cached entries for a
' node are dropped when that node's tags must not show stale values. Tag lists with properties
' come either from the local OASTags or from a remote node, through a protobuf packet for nodes at
' version 300 or above or an object-array packet for older ones. Watched tag bases are gathered
' from WebClientTagsHashtable and WSEngineClientTags, and every shared collection is locked on
' itself, except the concurrent WSEngineClientTags.
Option Explicit On
Option Strict On

Imports System.Diagnostics.Metrics
Imports Newtonsoft.Json
Imports BrilaRel
Imports ZalreZo.ClassOPCSystemsWSE
Imports ProtoBuf
Imports System.Threading
Imports MongoDB.Bson.IO

Partial Class OASWebComm


    ''' <summary>
    ''' All five instruments below hang off this one meter, so a listener that subscribes to
    ''' "OAS.WebAlarms" sees them together.
    ''' </summary>
    Private Shared ReadOnly s_WebAlarmMeter As New Metrics.Meter("OAS.WebAlarms")
    ' Time to empty one local alarm client's queue - alarm-focused twin of changeoverlap-ms
    Private Shared ReadOnly s_LocalAlarmDrainMs As Metrics.Histogram(Of Double) =
        s_WebAlarmMeter.CreateHistogram(Of Double)("local-alarm-drain-ms",
                                                   unit:="ms", description:="Time to drain a local alarm client's queue in SyncGetAlarmData")
    ' Time to turn a node's drained packets (one lock hold) into the response rows
    Private Shared ReadOnly s_AlarmRowBuildMs As Metrics.Histogram(Of Double) =
        s_WebAlarmMeter.CreateHistogram(Of Double)("alarm-row-build-ms",
                                                   unit:="ms", description:="Time to turn drained alarm packets into rows for one node")
    ''' <summary>
    ''' Counters carry only a unit and no description, unlike the two histograms above.
    ''' </summary>
    Private Shared ReadOnly s_AlarmPacketsDrained As Metrics.Counter(Of Long) =
        s_WebAlarmMeter.CreateCounter(Of Long)("alarm-packets-drained", unit:="packets")
    Private Shared ReadOnly s_AlarmRowsReturned As Metrics.Counter(Of Long) =
        s_WebAlarmMeter.CreateCounter(Of Long)("alarm-rows-returned", unit:="rows")
    ' Superseded rows skipped because a later packet in the same poll had the same alarm
    Private Shared ReadOnly s_AlarmRowsMerged As Metrics.Counter(Of Long) =
        s_WebAlarmMeter.CreateCounter(Of Long)("alarm-rows-merged",
                                               unit:="rows", description:="Superseded rows skipped because a later packet in the same poll had the same alarm")

    ''' <summary>
    ''' Being a ConcurrentDictionary, its Values can be enumerated without a SyncLock, which is how
    ''' IsTagWatchedByWebClient and GetWebWatchedTags read it.
    ''' </summary>
    Friend Shared ReadOnly WSEngineClientTags As New Concurrent.ConcurrentDictionary(Of String, ClassClientTags) ' WSE - holds a client's tags on this local Engine for servicing past data - separate from WebClientTagsHashtable because it has different cleanup processes

    Private Shared m_LastHistoryMatchingIndexForWebTrend As Integer = 0
    Private Shared m_LastHistoryMatchingIndexForWebAlarm As Integer = 0

    ''' <summary>
    ''' Keyed by "&lt;node&gt;_RemoteSCADAHost_&lt;host&gt;"; GetWebTagsAndProperties fills it
    ''' lazily with ClassNetworkNodeStatus objects and only touches it under SyncLock on the
    ''' dictionary itself.
    ''' </summary>
    Private Shared m_NetworkNodesForWebTrend As New Dictionary(Of String, Object) ' Objects
    Private Shared m_NetworkNodesForComm As New Dictionary(Of String, Object) ' Objects

    ''' <summary>
    ''' Takes a flat array holding five slots per tag (name, value, bad-quality flag, timestamp,
    ''' data type as Short) and stores each as a ClassClientTagData under the user's key.
    ''' </summary>
    Private Shared Sub WebClientTags_ValuesChanged(ByVal values() As Object, ByVal UserNamePasswordKey As String)

        Try
            ' Outside runtime nothing is cached and the batch is ignored.
            If m_InRuntime = False Then Exit Sub

            ' CInt rounds the quotient: 10 elements give 2 tags, while 0 to 2 elements round to 0
            ' and the call returns.
            Dim NumberOfTags As Integer = CInt(values.GetLength(0) / 5)
            If NumberOfTags <= 0 Then Exit Sub

            SyncLock UserListForWebClientTagValues

                ' A key with no entry is not created here, so values for an unregistered user are
                ' dropped.
                If UserListForWebClientTagValues.ContainsKey(UserNamePasswordKey) = False Then Exit Sub

                Dim Entries As Dictionary(Of String, Object) = CType(UserListForWebClientTagValues.Item(UserNamePasswordKey), Dictionary(Of String, Object))

                For y = 0 To NumberOfTags - 1

                    Dim TagName As String = CStr(values(y * 5))
                    Dim Val As Object = values(y * 5 + 1)
                    Dim BadQuality As Boolean = CBool(values(y * 5 + 2))
                    Dim TS As Date = CDate(values(y * 5 + 3))
                    Dim Dt As Short = CShort(values(y * 5 + 4))
                    Dim NewTagData As New ClassClientTagData(TagName, Val, BadQuality, TS, Dt)

                    ' The whole record is replaced, so the last batch for a tag wins.
                    If Entries.ContainsKey(TagName) Then
                        Entries(TagName) = NewTagData
                    Else
                        Entries.Add(TagName, NewTagData)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            ' A slot that fails to convert ends the loop here; tags already written in this batch
            ' keep their new values.
            If m_LogErrors Then LogError("ModuleOPCSystems: WebClientTags_ValuesChanged: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Despite the name, this removes the user's cached entries for one node instead of flagging
    ''' them; it does nothing when HoldLastGoodValueOnNetworkTags is set.
    ''' </summary>
    Private Shared Sub WebClientTags_SetAsBadQuality(ByVal UserNamePasswordKey As String, ByVal NetworkNode As String, ByVal RemoteSCADAHostingNode As String)


        If HoldLastGoodValueOnNetworkTags = True Then Exit Sub

        Dim Prefix As String
        Dim PrefixLocalHost As String
        Dim IsLocalHost As Boolean = False
        ' Examples: node "plc1" with no host gives "\\plc1"; "localhost" and host "H" gives
        ' "RemoteSCADAHosting.H" plus "\\localhost.RemoteSCADAHosting.H"; node "n2" and host "H"
        ' gives "\\n2\RemoteSCADAHosting.H".
        If RemoteSCADAHostingNode = "" Then
            Prefix = "\\" & NetworkNode
        ElseIf NetworkNode = "localhost" Or NetworkNode = "" Then
            Prefix = "RemoteSCADAHosting." & RemoteSCADAHostingNode
            PrefixLocalHost = "\\" & NetworkNode & ".RemoteSCADAHosting." & RemoteSCADAHostingNode
            IsLocalHost = True
        Else
            Prefix = "\\" & NetworkNode & "\RemoteSCADAHosting." & RemoteSCADAHostingNode
        End If

        SyncLock UserListForWebClientTagValues
            If UserListForWebClientTagValues.ContainsKey(UserNamePasswordKey) = False Then Exit Sub
            Dim Entries As Dictionary(Of String, Object) = CType(UserListForWebClientTagValues.Item(UserNamePasswordKey), Dictionary(Of String, Object))
            Dim TagName As String
            ' Names are collected first because removing from a Dictionary while enumerating its
            ' Keys throws.
            Dim TagGroupToRemove As New List(Of Object)
            For Each TagName In Entries.Keys
                If TagName.StartsWith(Prefix) Then
                    TagGroupToRemove.Add(TagName)
                ElseIf IsLocalHost Then
                    If TagName.StartsWith(PrefixLocalHost) Then
                        TagGroupToRemove.Add(TagName)
                    End If
                End If
            Next
            If TagGroupToRemove.Count > 0 Then
                For Each TagName In TagGroupToRemove
                    If Entries.ContainsKey(TagName) Then
                        Entries.Remove(TagName)
                    End If
                Next
            End If
        End SyncLock

    End Sub


    ''' <summary>
    ''' Returns Object in one of three shapes: a Tags_And_Properties message when UseProtobuf is set
    ''' on the protobuf path, a flat array with 11 slots per tag, or a two-slot {"Error", message}
    ''' array. The legacy remote path returns whatever array the remote sent back.
    ''' </summary>
    Friend Shared Function GetWebTagsAndProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal NetworkNodeName As String, ByVal RemoteSCADAHostingName As String, ByVal ReferenceGroup As String, ByVal localGetAllTagNames As Boolean, ByVal Version As Integer, ByVal UseProtobuf As Boolean, ByVal InitCall As Boolean) As Object

        Dim result1() As Object = Nothing

        ' Both "" and "localhost" with no host therefore take the local branch.
        If NetworkNodeName = "" Then NetworkNodeName = "localhost"
        ' Two slots are preallocated for the {"Error", message} pair used by several failure
        ' paths.
        ReDim result1(1)

        Try
            If NetworkNodeName = "localhost" And RemoteSCADAHostingName = "" Then
                'THIS CALL GETS ALL TAG NAMES
                Dim ArgonValue As String = SecPasswordEncrypted
                ' Only the initial call hashes user and password with ComputeABAsString; later
                ' calls pass SecPasswordEncrypted through unchanged.
                If InitCall = True Then
                    ArgonValue = ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                End If
                Dim SendToCall = OASTags.SecureGetTagsAndProperties(SecUserName, ArgonValue, ReferenceGroup, localGetAllTagNames, Version, False, False, UseProtobuf, False)
                Return SendToCall

            Else

                ' For example, "plc1" with no host gives "plc1_RemoteSCADAHost_", so each
                ' node/host pair gets its own status object.
                Dim NodeHandle As String = NetworkNodeName & "_RemoteSCADAHost_" & RemoteSCADAHostingName
                Dim OppositeNodeStatus As ClassNetworkNodeStatus
                ' The lock guards only the dictionary; the status object is used after the lock is
                ' released.
                SyncLock m_NetworkNodesForWebTrend
                    If m_NetworkNodesForWebTrend.ContainsKey(NodeHandle) Then
                        OppositeNodeStatus = CType(m_NetworkNodesForWebTrend.Item(NodeHandle), ClassNetworkNodeStatus)
                    Else
                        OppositeNodeStatus = New ClassNetworkNodeStatus(NodeHandle, NetworkNodeName, RemoteSCADAHostingName)
                        m_NetworkNodesForWebTrend.Add(NodeHandle, OppositeNodeStatus)
                    End If
                End SyncLock

                ' The status object's VersionNumber picks the protocol: 300 and above takes this
                ' protobuf path, 1 to 299 the object-array path below, and 0 is treated as
                ' offline.
                If OppositeNodeStatus.VersionNumber >= 300 Then

                    Dim serializeStream As New IO.MemoryStream

                    Dim GetWebTPD As New BrilaRel.Get_Web_Tags_And_Properties
                    GetWebTPD.Version = 1

                    ' Below 311 the plain user name and encrypted password go in the request. At
                    ' 311 and above with a host, the user name is blanked and only the
                    ' ComputeABAsString hash is sent. At 311 and above with no host, neither field
                    ' is set, and credentials travel only as SecureBrilaRel arguments.
                    If OppositeNodeStatus.VersionNumber < 311 Then 'Version 3.1.1 - LDC Tunneling
                        GetWebTPD.UserName = SecUserName
                        GetWebTPD.EncryptedPassword = SecPasswordEncrypted
                    Else ' PULLING FROM REMOTE
                        If RemoteSCADAHostingName <> "" Then 'Remote locations use Argon 2's ComputeABAsString
                            GetWebTPD.UserName = "" 'This is no longer used. We wrap the user name and password in an Argon function and only it was what is needed to validate the password.
                            GetWebTPD.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                        End If
                    End If

                    GetWebTPD.ReferenceGroup = ReferenceGroup
                    GetWebTPD.GetAllTagNames = localGetAllTagNames
                    GetWebTPD.VersionForCall = Version
                    ProtoBuf.Serializer.Serialize(Of Get_Web_Tags_And_Properties)(serializeStream, GetWebTPD)

                    Dim packetbytes() As Byte = serializeStream.ToArray

                    Dim sendstream2 As New IO.MemoryStream

                    ' With a host, the outer packet is Version 2 and carries LDCMode 1 and the
                    ' host name; without one it is Version 1.
                    Dim StatPacket = New BrilaRel.OASPacket()
                    If RemoteSCADAHostingName <> "" Then
                        StatPacket.Version = 2
                        StatPacket.LDCMode = 1
                        StatPacket.LDCHost = RemoteSCADAHostingName
                    Else
                        StatPacket.Version = 1
                    End If
                    StatPacket.CommandNumber = 33
                    StatPacket.DataAsBytes = packetbytes

                    ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(sendstream2, StatPacket)

                    Dim bytes_2() As Byte = sendstream2.ToArray

                    Dim result() As Byte
                    ' Holding the node's LockList means concurrent callers to the same node send
                    ' their requests one at a time.
                    SyncLock OppositeNodeStatus.LockList
                        result = OppositeNodeStatus.OPCWCF.SecureBrilaRel(bytes_2, SecUserName, SecPasswordEncrypted, (RemoteSCADAHostingName <> ""))
                    End SyncLock

                    Dim returnbytes As New IO.MemoryStream(result)
                    Dim StatusItem As BrilaRel.Tags_And_Properties = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Tags_And_Properties)(returnbytes)

                    ' Protobuf callers get the decoded reply as is, including its Result and
                    ' ErrorString on failure.
                    If UseProtobuf = True Then Return StatusItem

                    If StatusItem.Result = "Success" Then
                        ' With 3 tags, allbound is 32, giving 33 slots, and tag 2 occupies slots
                        ' 22 to 32; with 0 tags, allbound is -1 and the array is empty.
                        Dim allbound = (StatusItem.TagsAndProps.Count * 11) - 1

                        ReDim result1(allbound)
                        Dim upperbound = StatusItem.TagsAndProps.Count - 1
                        For y = 0 To upperbound
                            result1(y * 11) = StatusItem.TagsAndProps(y).TagName
                            result1(y * 11 + 1) = StatusItem.TagsAndProps(y).DataType
                            result1(y * 11 + 2) = StatusItem.TagsAndProps(y).IsTrendPoint
                            result1(y * 11 + 3) = StatusItem.TagsAndProps(y).IsHighHighAlarmLimit
                            result1(y * 11 + 4) = StatusItem.TagsAndProps(y).IsHighAlarmLimit
                            result1(y * 11 + 5) = StatusItem.TagsAndProps(y).IsLowAlarmLimit
                            result1(y * 11 + 6) = StatusItem.TagsAndProps(y).IsLowLowAlarmLimit
                            result1(y * 11 + 7) = StatusItem.TagsAndProps(y).IsDigitalAlarmLimit
                            result1(y * 11 + 8) = StatusItem.TagsAndProps(y).IsROCAlarmLimit
                            result1(y * 11 + 9) = StatusItem.TagsAndProps(y).HighRange
                            result1(y * 11 + 10) = StatusItem.TagsAndProps(y).LowRange
                        Next
                        Return result1
                    Else
                        ' Only Result "Success" is treated as success; any other value becomes the
                        ' two-slot error pair.
                        result1(0) = "Error"
                        result1(1) = StatusItem.ErrorString
                        Return result1
                    End If

                End If

                ' From here on, nodes below version 300 are handled with an object-array call;
                ' SendToCall holds the six call arguments.
                Dim Packet As Object()
                Dim SendToCall As Object()
                ReDim SendToCall(5)

                SendToCall(0) = 1
                SendToCall(1) = SecUserName
                SendToCall(2) = SecPasswordEncrypted
                SendToCall(3) = ReferenceGroup
                SendToCall(4) = localGetAllTagNames
                SendToCall(5) = Version

                ' The envelope has 6 slots {2, 1, host, "", method name, args} when a host is
                ' given, and 3 slots {1, method name, args} otherwise.
                Dim PacketFirewall() As Object
                ReDim PacketFirewall(2)

                If RemoteSCADAHostingName <> "" Then

                    ReDim PacketFirewall(5)
                    PacketFirewall(0) = 2
                    PacketFirewall(1) = 1
                    PacketFirewall(2) = RemoteSCADAHostingName
                    PacketFirewall(3) = ""
                    PacketFirewall(4) = "GetWebTagsAndProperties"
                    PacketFirewall(5) = SendToCall

                Else
                    PacketFirewall(0) = 1
                    PacketFirewall(1) = "GetWebTagsAndProperties"
                    PacketFirewall(2) = SendToCall
                End If

                If OppositeNodeStatus.VersionNumber > 0 Then
                    Try
                        ' "localhost" reaches this point only with a host set, and it is served
                        ' in-process through OASNetwork without taking the node lock.
                        If NetworkNodeName = "localhost" Then
                            Packet = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(PacketFirewall), False, False, False, "", "", ""))
                        Else
                            SyncLock OppositeNodeStatus.LockList
                                Packet = ClassByteConvert.FromByte(OppositeNodeStatus.OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(PacketFirewall)))
                            End SyncLock
                        End If
                    Catch
                        ' Any exception from the call is discarded, so the caller sees only the
                        ' generic failure message.
                        Packet = Nothing
                    End Try
                Else
                    If UseProtobuf = True Then
                        Dim ErrorItem As New Tags_And_Properties
                        ErrorItem.Result = "Error"
                        ErrorItem.ErrorString = "Network Error, remote " & OEMSettings.OEM_Engine_Service & " is offline"
                        Return ErrorItem
                    End If
                    ' Offline nodes give non-protobuf callers the same generic failure pair as a
                    ' failed call.
                    Packet = Nothing
                End If

                If Packet Is Nothing Then
                    result1(0) = "Error"
                    result1(1) = "GetWebTagsAndProperties failed"
                    Return result1
                End If

                ' The legacy reply is returned as decoded, in the shape the remote produced,
                ' whatever the value of UseProtobuf.
                Return Packet
            End If
        Catch ex As Exception
            ' The shape of the exception reply follows UseProtobuf, matching what the caller
            ' expects to parse.
            If UseProtobuf = True Then
                Dim ErrorItem As New Tags_And_Properties
                ErrorItem.Result = "Error"
                ErrorItem.ErrorString = "Exception: " & ex.Message
                Return ErrorItem
            End If

            Return New Object() {"Error", "Exception: " & ex.Message}
        End Try

    End Function


    ''' <summary>
    ''' Returns True when any web client or any WSE client on this engine watches tagBase. The name
    ''' must be in the same global form, with network and host prefix, that the clients stored.
    ''' </summary>
    Friend Shared Function IsTagWatchedByWebClient(ByVal tagBase As String) As Boolean
        'This will only work if the tag name on this engine includes the Network name & Remote Host name etc. since it's the global list
        If String.IsNullOrEmpty(tagBase) = True Then Return False

        Try
            ' Clients are copied out under the lock so that ContainsTag runs without holding
            ' WebClientTagsHashtable.
            Dim listOfClientTags As List(Of ClassClientTags) = New List(Of ClassClientTags)

            'should we lock the list here or in the class
            SyncLock WebClientTagsHashtable
                For Each tagsByClient As KeyValuePair(Of String, Object) In WebClientTagsHashtable
                    Dim clientObject As ClassClientTags = TryCast(tagsByClient.Value, ClassClientTags)
                    If clientObject IsNot Nothing Then listOfClientTags.Add(clientObject)
                Next
            End SyncLock

            For Each clientTags As ClassClientTags In listOfClientTags
                If clientTags.ContainsTag(tagBase) = True Then Return True
            Next


            ' Entries in the concurrent dictionary are read without a lock; null values are
            ' skipped.
            For Each clientTags As ClassClientTags In WSEngineClientTags.Values
                If clientTags IsNot Nothing Then
                    'Even though the class is for a client, if the data is from a remote RSH then it needs to be secured
                    If clientTags.ContainsTag(tagBase) = True Then Return True
                End If
            Next

        Catch ex As Exception
            'handle race condition where a comm tread removes a client object from the WebClientTagsHashtable while looping through it
        End Try

        ' Reached for an unwatched tag and also when an exception was swallowed above, so an error
        ' reads as not watched.
        Return False
    End Function

    ''' <summary>
    ''' Builds the union of watched tag bases from both client collections, with the same
    ''' snapshot-then-scan pattern as IsTagWatchedByWebClient.
    ''' </summary>
    Friend Shared Function GetWebWatchedTags() As List(Of String)
        ' The ordinal comparer is case-sensitive, so "Tag1" and "tag1" are both kept.
        Dim result As New HashSet(Of String)(StringComparer.Ordinal) 'Not sure whether we wat to be Ordinal or OrdinalIgnoreCase

        Try
            Dim listOfClientTags As List(Of ClassClientTags) = New List(Of ClassClientTags)

            'should we lock the list here or in the class
            SyncLock WebClientTagsHashtable
                For Each tagsByClient As KeyValuePair(Of String, Object) In WebClientTagsHashtable
                    Dim clientObject As ClassClientTags = TryCast(tagsByClient.Value, ClassClientTags)
                    If clientObject IsNot Nothing Then listOfClientTags.Add(clientObject)
                Next
            End SyncLock

            For Each clientTags As ClassClientTags In listOfClientTags
                For Each tag In clientTags.GetWatchedTagBases()
                    result.Add(tag)
                Next
            Next

            For Each clientTags As ClassClientTags In WSEngineClientTags.Values
                If clientTags IsNot Nothing Then
                    For Each tag In clientTags.GetWatchedTagBases()
                        result.Add(tag)
                    Next
                End If
            Next

        Catch
            'handle race condition where a comm tread removes a client object from the WebClientTagsHashtable while looping through it
        End Try

        ' Order is whatever the HashSet yields; if an exception cut the scan short, the bases
        ' gathered so far are still returned.
        Return New List(Of String)(result) 'We don't need the more complex functionality of HashSet, so convert back
    End Function

    ''' <summary>
    ''' The key is user &amp; "_" &amp; password, so "bob" and "xyz" give "bob_xyz"; when both are
    ''' empty, UserNamePasswordKeyBlank is used. Tags are dropped from both the client's
    ''' ClassClientTags and the per-user value cache.
    ''' </summary>
    Friend Shared Sub RemoveWebClientTags(ByVal localUserName As String, ByVal localEncrPassword As String, ByVal TagsToRemove() As String)

        Dim LocalExternal As String = UserNamePasswordKeyBlank
        If localUserName <> "" Or localEncrPassword <> "" Then LocalExternal = localUserName & "_" & localEncrPassword


        If TagsToRemove Is Nothing Then Exit Sub
        Dim NumberOfTags As Integer = TagsToRemove.GetLength(0)

        Dim CurrentTime As Date = Date.UtcNow

        Try
            ' The two locks are taken one after the other and never nested, so this method imposes
            ' no lock order between them.
            SyncLock WebClientTagsHashtable
                If WebClientTagsHashtable.ContainsKey(LocalExternal) Then
                    Dim MyClassTags As ClassClientTags = CType(WebClientTagsHashtable.Item(LocalExternal), ClassClientTags)
                    MyClassTags.RemoveClientTagData(TagsToRemove)
                End If
            End SyncLock

            ' Also remove the tags from the ModuleCommon lookup
            SyncLock UserListForWebClientTagValues
                If UserListForWebClientTagValues.ContainsKey(LocalExternal) Then
                    Dim Entries As Dictionary(Of String, Object) = CType(UserListForWebClientTagValues.Item(LocalExternal), Dictionary(Of String, Object))
                    For tt = 0 To NumberOfTags - 1
                        ' Empty names and names not in the cache are skipped.
                        If TagsToRemove(tt) <> "" Then
                            If Entries.ContainsKey(TagsToRemove(tt)) Then
                                Entries.Remove(TagsToRemove(tt))
                            End If
                        End If
                    Next
                End If
            End SyncLock


        Catch ex As Exception
            ' An exception in the first block skips the second, leaving the value cache for those
            ' tags in place.
            If m_LogErrors Then LogError("RemoveWebClientTags: Exception: " & ex.Message)
        End Try


    End Sub


End Class
