' Answers one named read request from a remote client and always returns a two-element result
' whose first element is the status string "Success" or "Error" and whose second element carries
' the payload or an error message. A few request names carry an argument after a fixed prefix;
' these are matched with StartsWith before the exact-name Select Case runs, so prefixes are tested
' first. Most exact names first check the caller's credentials against a named right through
' OASUsers.ValidUserID, then copy one shared setting from this class or a sibling module into the
' result. A few build sorted lists or flat arrays from snapshots taken under locks, and any
' exception in the body becomes a generic error result.
#Region "Imports"
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.IO
Imports System.Net.Security
Imports System.Timers
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection
Imports System.Collections.Concurrent
#End Region


Partial Class OASNetwork

#Region "Get Value"

    ''' <summary>
    ''' SecUserName and SecPasswordEncrypted are passed unchanged to every ValidUserID call and to
    ''' every delegate that takes credentials. ConvertPropertiesVersion is used only by the two
    ''' properties requests and GetSystemStatus. ObjectName must not be Nothing: the first
    ''' StartsWith call would throw, and the outer Catch would return "Error obtaining value"
    ''' instead of the blank-name message in Case Else.
    ''' </summary>
    Friend Shared Function SecureGetOPCSystemsObject(SecUserName As String, SecPasswordEncrypted As String, ByVal ObjectName As String, ByVal ConvertPropertiesVersion As Integer) As Object()

        ' ReturnValue(1) declares indexes 0 and 1. Branches that delegate return the callee's own
        ' array instead, so for those the two-slot shape holds only as far as the callee keeps it.
        ' The success results of ClearSystemErrors and ResetModbusStats set only index 0 and leave
        ' index 1 as Nothing.
        Dim ReturnValue(1) As Object

        ' Every exception raised in the body ends up in the Catch at the end. This includes
        ' exceptions from callees, from a Nothing ObjectName and from shared objects that are
        ' Nothing. That Catch returns fixed text instead of the exception message, so callers
        ' cannot tell one failure from another.
        Try

            ' Prefix requests carry their argument after the fixed text, so they cannot be Select
            ' Case labels. StartsWith is case-sensitive, so a name such as
            ' "gettagvaluesbygroupPumps" is not matched here and ends in Case Else as an invalid
            ' parameter name.
            If ObjectName.StartsWith("GetTagValuesByGroup") = True Then
                ' One ErrorString serves all three checks. Each failing check returns at once, so
                ' the text appended to the message is whatever ErrorString holds right after the
                ' failing call.
                Dim ErrorString = ""
                ' Reading a group's values needs three separate rights, checked in this order: tag
                ' group names, tag names, tag parameters. The first denied right decides which
                ' message the caller sees, so reordering the checks changes the error reported to
                ' a user who lacks several rights. Only when all three pass does the request reach
                ' OASTags.
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", ErrorString, False) = False Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Invalid Security Access for Obtaining Tag Group Names" & vbNewLine & vbNewLine & ErrorString
                    Return ReturnValue
                End If
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", ErrorString, False) = False Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Invalid Security Access for Obtaining Tag Names" & vbNewLine & vbNewLine & ErrorString
                    Return ReturnValue
                End If
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) = False Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Invalid Security Access for Getting Tag Parameters" & vbNewLine & vbNewLine & ErrorString
                    Return ReturnValue
                End If
                ' 19 is the length of "GetTagValuesByGroup", so the rest of the name is the group.
                ' "GetTagValuesByGroupPumps" gives "Pumps". The bare prefix gives an empty group
                ' name, which is still passed on, and the callee decides what an empty group
                ' means.
                Dim GroupName As String = ObjectName.Substring(19)
                ' The callee's array replaces ReturnValue entirely, so its status and payload
                ' shape decide the result of this request. The credentials are passed again in
                ' case the callee applies its own checks.
                Return OASTags.localGetTagValuesByGroup(SecUserName, SecPasswordEncrypted, GroupName)
            End If

            ' This branch makes no ValidUserID call and never reads the credentials. Only the name
            ' after the prefix decides the result: success with the stored object, or an error
            ' naming the missing key.
            If ObjectName.StartsWith("CustomObjectGetValue") = True Then
                ' 20 is the length of "CustomObjectGetValue", so "CustomObjectGetValueMotorSpeed"
                ' looks up the key "MotorSpeed". The key is used exactly as sent, so whether case
                ' matters depends on the comparer the dictionary was created with.
                Dim CustomObjectName As String = ObjectName.Substring(20)
                ' The collection's own monitor is held across ContainsKey and the indexer. Code
                ' that locks the same object therefore cannot remove the key between the check and
                ' the read, which would otherwise make the indexer throw KeyNotFoundException.
                SyncLock OASCustomObjects.m_colCustomObjects
                    If OASCustomObjects.m_colCustomObjects.ContainsKey(CustomObjectName) Then
                        ReturnValue(0) = "Success"
                        ' The stored object is put into the result as held in the dictionary. No
                        ' copy is made here before the lock is released.
                        ReturnValue(1) = OASCustomObjects.m_colCustomObjects(CustomObjectName)
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Error"
                        ' A missing key is reported as an error with the requested name in the
                        ' message. An empty name after the prefix gives a message that starts with
                        ' " does not exist".
                        ReturnValue(1) = CustomObjectName & " does not exist in Custom Objects"
                        Return ReturnValue
                    End If
                End SyncLock
            End If

            ' Classic OPC item reads are refused unconditionally before any permission check. Any
            ' text after the prefix is ignored, and the message embeds
            ' OEMSettings.OEM_Short_Product_Name.
            If ObjectName.StartsWith("ReadOPCItems") = True Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"
                Return ReturnValue
            End If

            ' Item writes get the same fixed refusal as reads, again with no credential check, so
            ' both requests always return status "Error".
            If ObjectName.StartsWith("WriteOPCItems") = True Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"
                Return ReturnValue
            End If

            ' The prefix is tested before the exact-name cases. "GetRemoteSCADAHostServerNames"
            ' does not start with this longer prefix, so it still reaches its own Select Case
            ' label below.
            If ObjectName.StartsWith("GetRemoteSCADAHostServerProperties") = True Then
                ' Remove(0, 34) drops the 34-character prefix, the same as Substring(34):
                ' "GetRemoteSCADAHostServerPropertiesNodeA" yields "NodeA". This function makes no
                ' permission check for this request. The callee receives the credentials, the
                ' literal 1, ConvertPropertiesVersion and False, and its array is returned
                ' unchanged.
                Dim ServerName As String = ObjectName.Remove(0, 34)
                Return OASLDC.SecureGetRemoteSCADAHostingProperties(SecUserName, SecPasswordEncrypted, ServerName, 1, ConvertPropertiesVersion, False)
            End If

            If ObjectName.StartsWith("GetAEOPCServerProperties") = True Then
                ' 24 is the length of "GetAEOPCServerProperties", so "GetAEOPCServerPropertiesAE1"
                ' passes "AE1". As with the hosting properties, any permission handling is left to
                ' the callee, which gets the same literal 1 and False trailing arguments.
                Dim ServerName As String = ObjectName.Remove(0, 24)
                Return OASAEOPC.SecureGetAEOPCServerProperties(SecUserName, SecPasswordEncrypted, ServerName, 1, ConvertPropertiesVersion, False)
            End If

            ' Exact-name requests. Each case either fails a ValidUserID check and returns an
            ' error, or fills index 1 and returns at once, so nothing after the Select runs. A
            ' name matching no label falls to Case Else.
            Select Case ObjectName
                ' Lists data sources with no permission check. Status is set before the call, but
                ' if GetAvailableDataSources throws, the outer Catch replaces the whole result
                ' with its generic error.
                Case "GetAvailableDataSources"
                    ReturnValue(0) = "Success"
                    Dim AvailableDataSources() As String = OASDrivers.GetAvailableDataSources()
                    ReturnValue(1) = AvailableDataSources
                    Return ReturnValue
                ' Returns the keys of the connected-nodes dictionary as a sorted String array. An
                ' empty dictionary yields a zero-length array rather than Nothing, so callers can
                ' always read Length.
                Case "RemoteSCADAHostingNodesConnected"
                    ReturnValue(0) = "Success"
                    ' An upper bound of -1 declares a zero-element array. This is the value
                    ' returned when the dictionary is empty, because the ReDim below then never
                    ' runs.
                    Dim SortedNodes(-1) As String
                    ' Count and Keys.CopyTo run under the same lock, so the array is sized for
                    ' exactly the keys being copied. If a key were added between sizing and
                    ' copying, CopyTo would throw ArgumentException because the array would be too
                    ' short.
                    SyncLock OASLDC.RemoteSCADAHostingNodesConnected
                        If OASLDC.RemoteSCADAHostingNodesConnected.Count > 0 Then
                            ReDim SortedNodes(OASLDC.RemoteSCADAHostingNodesConnected.Count - 1)
                            OASLDC.RemoteSCADAHostingNodesConnected.Keys.CopyTo(SortedNodes, 0)
                        End If
                    End SyncLock
                    ' Sorting happens after the lock is released, on a private copy, so the shared
                    ' dictionary is held only for the copy. Example: keys copied as "NodeC",
                    ' "NodeA", "NodeB" sort to "NodeA", "NodeB", "NodeC" and are written back over
                    ' the same array.
                    If SortedNodes.GetLength(0) > 0 Then
                        Dim tempSortedNodes As New List(Of String)
                        For Each TimeValue As String In SortedNodes
                            tempSortedNodes.Add(TimeValue)
                        Next 'temp order by
                        ' List.Sort without a comparer uses the default String comparison, which
                        ' is culture-sensitive. Node order therefore follows the current culture's
                        ' rules, not ordinal character codes.
                        tempSortedNodes.Sort()
                        Dim SortedNodesCount As Integer = 0
                        ' The sorted names overwrite SortedNodes in place. The list holds exactly
                        ' the copied names, so the counter ends at the array length and every slot
                        ' is filled.
                        For Each TimeValue As String In tempSortedNodes
                            SortedNodes(SortedNodesCount) = TimeValue
                            SortedNodesCount = SortedNodesCount + 1
                        Next
                    End If
                    ReturnValue(1) = SortedNodes
                    Return ReturnValue
                ' Same snapshot-then-sort steps as the connected-nodes case, applied to the
                ' dictionary of nodes still trying to connect. The two blocks are duplicated code,
                ' so a change to one should be mirrored in the other to keep both results in the
                ' same form.
                Case "RemoteSCADAHostingNodesThatAreTrying"
                    ReturnValue(0) = "Success"
                    Dim SortedNodes(-1) As String
                    ' Sizing and copying share this lock for the same reason as in the
                    ' connected-nodes case: the array must match the key count at the moment of
                    ' copying.
                    SyncLock OASLDC.RemoteSCADAHostingNodesThatAreTrying
                        If OASLDC.RemoteSCADAHostingNodesThatAreTrying.Count > 0 Then
                            ReDim SortedNodes(OASLDC.RemoteSCADAHostingNodesThatAreTrying.Count - 1)
                            OASLDC.RemoteSCADAHostingNodesThatAreTrying.Keys.CopyTo(SortedNodes, 0)
                        End If
                    End SyncLock
                    If SortedNodes.GetLength(0) > 0 Then
                        Dim tempSortedNodes As New List(Of String)
                        For Each TimeValue As String In SortedNodes
                            tempSortedNodes.Add(TimeValue)
                        Next 'temp order by
                        ' Culture-sensitive default sort, as for the connected nodes. An empty
                        ' dictionary skips this whole block and returns the zero-length array.
                        tempSortedNodes.Sort()
                        Dim SortedNodesCount As Integer = 0
                        For Each TimeValue As String In tempSortedNodes
                            SortedNodes(SortedNodesCount) = TimeValue
                            SortedNodesCount = SortedNodesCount + 1
                        Next
                    End If
                    ReturnValue(1) = SortedNodes
                    Return ReturnValue
                ' Issues a new confirmation code on each call, but only when the developer license
                ' or the two-hour demo flag is set. Random.Next excludes its upper bound, so codes
                ' range from 10000 to 99998 and always have five digits.
                Case "StartRuntimeConfirmationCode"
                    ReturnValue(0) = "Success"
                    If OASLicense.DeveloperLicense = True Or OASLicense.Demo2Hour = True Then
                        ' The code is stored in the shared OASRuntime field before it is returned,
                        ' so each call replaces the previous code. A code handed out earlier no
                        ' longer matches the stored field.
                        OASRuntime.m_StartRuntimeConfirmationCode = New Random().Next(10000, 99999)
                        ReturnValue(1) = OASRuntime.m_StartRuntimeConfirmationCode
                    Else
                        ' Without either license flag, a fixed negative number is returned, still
                        ' with status "Success". It lies outside the 10000–99998 range, so a
                        ' caller can tell it apart from an issued code by value alone.
                        ReturnValue(1) = -353276
                    End If
                    Return ReturnValue
                ' Environment.MachineName throws InvalidOperationException when the name cannot be
                ' read. The inner Catch turns that into an empty string, so this request always
                ' reports "Success" and may carry "".
                Case "MachineName"
                    ReturnValue(0) = "Success"
                    Dim CompName As String = ""
                    Try
                        CompName = System.Environment.MachineName
                    Catch ex As Exception
                        CompName = ""
                    End Try
                    ReturnValue(1) = CompName
                    Return ReturnValue
                ' Driver names and driver types are gated by different rights, GetDriverNames and
                ' GetDriverParameter. On success the delegate's array is returned directly rather
                ' than wrapped in ReturnValue, so its shape comes from OASDrivers.
                Case "GetDriverInterfaceNames"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDriverNames", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting Driver Names" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        Return OASDrivers.localGetDriverInterfaceNames()
                    End If
                Case "GetDriverInterfaceTypes"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDriverParameter", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting Driver Parameters" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        Return OASDrivers.localGetDriverInterfaceTypes()
                    End If
                ' Returns a fixed success message without checking anything. Reaching this code is
                ' the only condition for the reply.
                Case "CheckDatabaseSevice"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = "Database Service is Running"
                    Return ReturnValue
                ' Returns OASTags.AllPossibleParametersForLiveData with no permission check.
                Case "AllPossibleParametersForLiveData"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASTags.AllPossibleParametersForLiveData
                    Return ReturnValue
                ' Recomputes the shared MainDataBufferingIsActive flag as the Or of the
                ' _FromDBService, _From45Service and _FromLocalService flags, so it is True when
                ' any one of them is True. The recomputed value is written back before it is
                ' returned. DataBufferingSeconds reads the shared flag as it stands rather than
                ' recomputing it.
                Case "DataBufferingIsActive"
                    ReturnValue(0) = "Success"
                    MainDataBufferingIsActive = DataBufferingIsActive_FromDBService Or DataBufferingIsActive_From45Service Or DataBufferingIsActive_FromLocalService
                    ReturnValue(1) = MainDataBufferingIsActive
                    Return ReturnValue
                ' Reports the later of the two initial buffer times. "a > b = True" parses as "(a
                ' > b) = True", a plain comparison. On a tie the _From45Service value is returned.
                ' Example: 10:00:05 from the DB service and 10:00:02 from the other gives
                ' 10:00:05.
                Case "InitialBufferTime"
                    ReturnValue(0) = "Success"
                    If InitialBufferTime_FromDBService > InitialBufferTime_From45Service = True Then
                        ReturnValue(1) = InitialBufferTime_FromDBService
                    Else
                        ReturnValue(1) = InitialBufferTime_From45Service
                    End If
                    Return ReturnValue
                ' Same later-of-two rule for the last buffer time. There is no local-service time
                ' pair, so when only the local flag is set, the reported times still come from the
                ' DB and _From45Service values.
                Case "LastBufferTime"
                    ReturnValue(0) = "Success"
                    If LastBufferTime_FromDBService > LastBufferTime_From45Service = True Then
                        ReturnValue(1) = LastBufferTime_FromDBService
                    Else
                        ReturnValue(1) = LastBufferTime_From45Service
                    End If
                    Return ReturnValue
                ' Unlike DataBufferingIsActive, the alarm flag is returned as stored and is not
                ' recomputed from the per-source flags here.
                Case "AlarmBufferingIsActive"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = MainAlarmBufferingIsActive
                    Return ReturnValue
                ' Later-of-two selection as for data buffering, applied to the alarm start times.
                ' Ties again favour the _From45Service value.
                Case "InitialAlarmBufferTime"
                    ReturnValue(0) = "Success"
                    If InitialAlarmBufferTime_FromDBService > InitialAlarmBufferTime_From45Service = True Then
                        ReturnValue(1) = InitialAlarmBufferTime_FromDBService
                    Else
                        ReturnValue(1) = InitialAlarmBufferTime_From45Service
                    End If
                    Return ReturnValue
                ' Later of the two last alarm buffer times, with ties resolved to the
                ' _From45Service value.
                Case "LastAlarmBufferTime"
                    ReturnValue(0) = "Success"
                    If LastAlarmBufferTime_FromDBService > LastAlarmBufferTime_From45Service = True Then
                        ReturnValue(1) = LastAlarmBufferTime_FromDBService
                    Else
                        ReturnValue(1) = LastAlarmBufferTime_From45Service
                    End If
                    Return ReturnValue
                ' Buffered span in seconds, or 0 when MainDataBufferingIsActive is False. The DB
                ' service pair is used whenever its own flag is set; otherwise the _From45Service
                ' pair is used, even if only the local flag made the main flag True.
                Case "DataBufferingSeconds"
                    ReturnValue(0) = "Success"
                    If MainDataBufferingIsActive = True Then
                        Dim BufferTime As System.TimeSpan
                        If DataBufferingIsActive_FromDBService = True Then
                            BufferTime = LastBufferTime_FromDBService.Subtract(InitialBufferTime_FromDBService)
                        Else
                            BufferTime = LastBufferTime_From45Service.Subtract(InitialBufferTime_From45Service)
                        End If
                        ' Any span under one second is reported as 1, including a negative span
                        ' where the initial time is later than the last. An active buffer
                        ' therefore never reads 0, and 0 stays reserved for inactive. Example: 0.4
                        ' s reports 1, while 90.5 s reports 90.5. The payload is an Integer in the
                        ' first case and a Double from TotalSeconds in the second.
                        If BufferTime.TotalSeconds < 1 Then
                            ReturnValue(1) = 1
                        Else
                            ReturnValue(1) = BufferTime.TotalSeconds
                        End If
                    Else
                        ReturnValue(1) = 0
                    End If
                    Return ReturnValue
                ' Alarm counterpart of DataBufferingSeconds with the same rules. It returns
                ' Integer 0 when inactive, prefers the DB service pair when its alarm flag is set,
                ' reports 1 under a second and fractional Double seconds above that.
                Case "AlarmBufferingSeconds"
                    ReturnValue(0) = "Success"
                    If MainAlarmBufferingIsActive = True Then
                        Dim BufferTime As System.TimeSpan
                        If AlarmBufferingIsActive_FromDBService = True Then
                            BufferTime = LastAlarmBufferTime_FromDBService.Subtract(InitialAlarmBufferTime_FromDBService)
                        Else
                            BufferTime = LastAlarmBufferTime_From45Service.Subtract(InitialAlarmBufferTime_From45Service)
                        End If
                        If BufferTime.TotalSeconds < 1 Then
                            ReturnValue(1) = 1
                        Else
                            ReturnValue(1) = BufferTime.TotalSeconds
                        End If
                    Else
                        ReturnValue(1) = 0
                    End If
                    Return ReturnValue

                ' The UDP receive and broadcast CSV header strings are returned without a
                ' permission check. The matching CSV exports require the
                ' GetUDPBroadcastIPAddresses right.
                Case "UDPReceiveCSVHeaderString"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASUDPReceive.localUDPReceiveCSVHeaderString()
                    Return ReturnValue
                ' The receive port export uses GetUDPBroadcastIPAddresses, the same right that
                ' guards the broadcast address lists, so one right covers address data for both
                ' directions.
                Case "UDPReceiveCSVExport"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastIPAddresses", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Receive Port Numbers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ' Reads the shared m_UDPReceive instance. If it is Nothing, the member
                        ' access throws and the outer Catch reports a generic error.
                        ReturnValue(1) = OASUDPReceive.m_UDPReceive.CSVExportPortNumbers()
                        Return ReturnValue
                    End If
                ' EnableUDPReceive and UDPReceiveWatchdogRate share the GetUDPBroadcastParameters
                ' right. Both read live properties of m_UDPReceive rather than a separate stored
                ' option.
                Case "EnableUDPReceive"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastParameters", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Receive Parameters" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASUDPReceive.m_UDPReceive.EnableReceive
                    Return ReturnValue

                Case "UDPReceiveWatchdogRate"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastParameters", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Broadcast Parameters" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASUDPReceive.m_UDPReceive.WatchdogRate
                    Return ReturnValue

                ' Port names come from m_UDPReceive.GetPortNames, under the same right as the
                ' receive CSV export.
                Case "GetReceiveIPAddressesAndPortNames"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastIPAddresses", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Receive Port Numbers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPReceive.m_UDPReceive.GetPortNames()
                        Return ReturnValue
                    End If

                ' The broadcast side mirrors the receive side: the header has no check, while the
                ' export, enable flag and rate need the same rights used for receive.
                Case "UDPBroadcastCSVHeaderString"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASUDPBroadcast.localUDPBroadcastCSVHeaderString()
                    Return ReturnValue
                Case "UDPBroadcastCSVExport"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastIPAddresses", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Broadcast IP Addresses and Port Numbers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPBroadcast.m_UDPBroadcast.CSVExportIPAddresses()
                        Return ReturnValue
                    End If
                Case "EnableUDPBroadcast"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastParameters", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Broadcast Parameters" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPBroadcast.m_UDPBroadcast.EnableBroadcast
                        Return ReturnValue
                    End If
                Case "UDPBroadcastRate"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastParameters", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Broadcast Parameters" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPBroadcast.m_UDPBroadcast.BroadcastRate
                        Return ReturnValue
                    End If
                ' The remoting port is the constant 50000, not a stored setting. The permission
                ' check still runs first, so a caller without the right gets an error instead of
                ' the constant.
                Case "UDPServerRemotingPort"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastParameters", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Broadcast Parameters" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = 50000
                        Return ReturnValue
                    End If
                ' The broadcast address and port list comes from m_UDPBroadcast, gated by the same
                ' right as the broadcast CSV export.
                Case "GetIPAddressesAndPortNames"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastIPAddresses", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting UDP Broadcast IP Addresses and Port Numbers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPBroadcast.m_UDPBroadcast.GetIPAddressesAndPortNames()
                        Return ReturnValue
                    End If

                ' Server names are the dictionary keys, copied under the collection's lock and
                ' sorted afterwards. Sorting is skipped for zero or one entries, since there is
                ' nothing to order. ToArray returns a new String array, which is empty when no
                ' servers exist.
                Case "GetRemoteSCADAHostServerNames"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting Remote SCADA Host Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If
                    ReturnValue(0) = "Success"
                    Dim tempList As New List(Of String)
                    SyncLock OASLDC.RemoteSCADAHostServers
                        For Each ServerName In OASLDC.RemoteSCADAHostServers.Keys
                            tempList.Add(ServerName)
                        Next
                    End SyncLock
                    If tempList.Count > 1 Then
                        tempList.Sort()
                    End If
                    ReturnValue(1) = tempList.ToArray
                    Return ReturnValue

                ' The AE server list takes each name from the server object's ServerName property,
                ' not from the dictionary key. The reported names are therefore those property
                ' values, sorted.
                Case "GetOPCAEServerNames"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Browsing OPC Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If

                    ReturnValue(0) = "Success"
                    Dim tempList As New List(Of String)
                    ' This empty array is replaced by the ReDim below. With zero servers, ReDim to
                    ' upper bound -1 again gives a zero-length array, so the payload is always an
                    ' array.
                    Dim ServerVariables As String() = System.Array.Empty(Of String)()
                    SyncLock AEOPCServers
                        ' The For Each casts each dictionary value to ClassAEOPCServer. A value of
                        ' another type would throw InvalidCastException, which the outer Catch
                        ' reports as a generic error.
                        For Each rs As ClassAEOPCServer In AEOPCServers.Values
                            tempList.Add(rs.ServerName)
                        Next
                    End SyncLock
                    If tempList.Count > 1 Then
                        tempList.Sort()
                    End If
                    ReDim ServerVariables(tempList.Count - 1)
                    Dim ServerCount As Integer = 0
                    ' Copies the sorted names into the array in order, so the counter ends equal
                    ' to tempList.Count. Example: names "B" and "A" sort to "A", "B" and fill
                    ' indexes 0 and 1.
                    For Each ServerName In tempList
                        ServerVariables(ServerCount) = ServerName
                        ServerCount = ServerCount + 1
                    Next
                    ReturnValue(1) = ServerVariables

                    Return ReturnValue

                ' CSV header strings for hosting servers and AE servers come from their modules
                ' with no permission check.
                Case "RemoteSCADAHostServersCSVHeaderString"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASLDC.localRemoteSCADAHostServersCSVHeaderString()
                    Return ReturnValue

                Case "AEOPCServersCSVHeaderString"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASAEOPC.localAEOPCServerCSVHeaderString()
                    Return ReturnValue

                ' The hosting server CSV export requires GetRemoteSCADAHostServers. The AE export
                ' below instead uses BrowseOPCServers.
                Case "RemoteSCADAHostServersCSVExport"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting Remote SCADA Host Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASLDC.localGetCSVRemoteSCADAHostServers()
                    Return ReturnValue

                Case "AEOPCServersCSVExport"
                    Dim ErrorString = ""

                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting AE OPC Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASAEOPC.localGetCSVAEOPCServers()
                    Return ReturnValue

                ' Returns a flat Object array that describes each hosting server in three
                ' consecutive slots. Index 0 holds 1 and index 1 the server count. For server k,
                ' slots 2+3k, 3+3k and 4+3k hold EnableHosting, ServerNodeName and
                ' RemoteSCADAHostingName. Example: two servers give eight elements: 1, 2, E0, N0,
                ' H0, E1, N1, H1.
                Case "RemoteSCADAHostServers"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting List of Remote SCADA Host Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If
                    SyncLock OASLDC.RemoteSCADAHostServers
                        ' An upper bound of Count*3+1 gives Count*3+2 elements: two header slots
                        ' plus three per server. With no servers the array is just {1, 0}. Sizing
                        ' happens inside the lock, so the loop never meets more entries than the
                        ' array has room for.
                        Dim TotalVariables(OASLDC.RemoteSCADAHostServers.Count * 3 + 1) As Object
                        TotalVariables(0) = 1
                        TotalVariables(1) = OASLDC.RemoteSCADAHostServers.Count
                        Dim TotalCount As Integer = 0
                        ' Entries appear in the dictionary's enumeration order, not sorted, unlike
                        ' GetRemoteSCADAHostServerNames. Positions in the two results cannot be
                        ' assumed to match.
                        For Each ROPCServerPair In OASLDC.RemoteSCADAHostServers
                            ' CType converts each stored value to ClassRemoteSCADAHostServer. A
                            ' value of another type throws InvalidCastException, and the outer
                            ' Catch reports it as a generic error.
                            Dim rs As ClassRemoteSCADAHostServer = CType(ROPCServerPair.Value, ClassRemoteSCADAHostServer)
                            TotalVariables(2 + (TotalCount * 3)) = rs.EnableHosting
                            TotalVariables(2 + (TotalCount * 3) + 1) = rs.ServerNodeName
                            TotalVariables(2 + (TotalCount * 3) + 2) = rs.RemoteSCADAHostingName
                            TotalCount = TotalCount + 1
                        Next
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = TotalVariables
                        ' Returning from inside SyncLock is allowed. The lock is released as
                        ' control leaves the block, so the shared dictionary is not left locked.
                        Return ReturnValue
                    End SyncLock

                ' Always an error, with no permission check. The reply is the fixed message only.
                Case "TrendAllowedTimeFrameAndSampleRates"
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Use Longest Allowed Trend Time Frame under Configure-Options-Trending"
                    Return ReturnValue

                ' Status is always "Success" here. Whether the credentials are valid is carried in
                ' index 1 as the result of OASSecurity.Securities.CheckIfValidUser, so callers
                ' must read the payload, not the status. No ValidUserID right is required for this
                ' request.
                Case "ceKngw3H85At4"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASSecurity.Securities.CheckIfValidUser(SecUserName, SecPasswordEncrypted)
                    Return ReturnValue

                ' From here most cases read one stored option after a right check. The right named
                ' in each ValidUserID call governs access, and several options share a right, so
                ' granting one right exposes every option that uses it.
                Case "MaximumDataLoggingRecords"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsMaximumDataLoggingRecords", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Maximum Data Logging Records" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = MaximumDataLoggingRecords
                        Return ReturnValue
                    End If

                ' Uses its own right, separate from the data logging record limit, although both
                ' read a single shared field.
                Case "MaximumAlarmLoggingRecords"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsMaximumAlarmLoggingRecords", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Maximum Alarm Logging Records" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = MaximumAlarmLoggingRecords
                        Return ReturnValue
                    End If

                ' Stopped and Started read two independent fields, OASRuntime.m_FullyStopped and
                ' RuntimeStarted. Neither is derived from the other here, so a caller should not
                ' infer one answer from the other.
                Case "Stopped"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OASRuntime.m_FullyStopped
                    Return ReturnValue

                Case "Started"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = RuntimeStarted
                    Return ReturnValue

                ' Clears the three system error collections in one step under the DeleteAlarms
                ' right. The locks are taken in a fixed order: errors, then counts, then group
                ' counts. Any other code that holds more than one of these locks must take them in
                ' the same order, or two threads could deadlock. On success index 1 stays Nothing.
                Case "ClearSystemErrors"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access to Delete Alarms" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        SyncLock OASLogs.m_SystemErrors
                            SyncLock OASLogs.m_SystemErrorCounts
                                SyncLock OASLogs.m_SystemGroupErrorCounts
                                    ' All three clears run while all three locks are held, so code
                                    ' that locks any one of these objects never sees one
                                    ' collection emptied while the others still hold entries.
                                    OASLogs.m_SystemErrors.Clear()
                                    OASLogs.m_SystemErrorCounts.Clear()
                                    OASLogs.m_SystemGroupErrorCounts.Clear()
                                End SyncLock
                            End SyncLock
                        End SyncLock
                        ReturnValue(0) = "Success"
                        Return ReturnValue
                    End If

                ' Resets driver Modbus statistics under the same DeleteAlarms right as
                ' ClearSystemErrors. As there, a successful reply carries only the status, with
                ' index 1 left Nothing.
                Case "ResetModbusStats"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access to Delete Alarms" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ' If m_DriverInterfacesRuntimeAll is Nothing or its reset throws, the
                        ' outer Catch returns the generic error.
                        OASDrivers.m_DriverInterfacesRuntimeAll.ResetModbusStats()
                        ReturnValue(0) = "Success"
                        Return ReturnValue
                    End If

                ' RetainAllRealtimeAlarms, KeepAlarmsWhenDisabled and
                ' UpdateAlarmStatusWithoutAlarmTimeDelay are all gated by
                ' GetOptionsRetainAllRealtimeAlarms, so one right grants all three.
                Case "RetainAllRealtimeAlarms"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsRetainAllRealtimeAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Retain Real-Time Alarms" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = RetainAllRealtimeAlarms
                        Return ReturnValue
                    End If
                Case "KeepAlarmsWhenDisabled"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsRetainAllRealtimeAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Keep Alarms When Disabled" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = KeepAlarmsWhenDisabled
                        Return ReturnValue
                    End If
                ' The stored hours value is returned as is. No range or unit conversion is applied
                ' here.
                Case "RemoveOldAlarmsHours"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsRemoveOldAlarmsHours", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Remove Old Alarms" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = RemoveOldAlarmsHours
                        Return ReturnValue
                    End If
                ' ReadValuesAfterWrite and ReadValuesAfterWriteTimeDelay are read under the OPC
                ' server watchdog right. That same right also guards OPCServerWatchDogRate and
                ' WaitForDeviceReadAndWriteCallbacks.
                Case "ReadValuesAfterWrite"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionOPCServerWatchDogRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining OPC Server Watchdog Rate" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = ReadValuesAfterWrite
                        Return ReturnValue
                    End If
                Case "ReadValuesAfterWriteTimeDelay"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionOPCServerWatchDogRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining OPC Server Watchdog Rate" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = ReadValuesAfterWriteTimeDelay
                        Return ReturnValue
                    End If
                ' Both startup delay options share the
                ' GetOptionsDelayForAlarmLoggingAndNotification right but read different fields.
                Case "DelayForAlarmLoggingAndNotification"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsDelayForAlarmLoggingAndNotification", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Delay Time for Alarm Logging and Notification on Startup" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = DelayForAlarmLoggingAndNotification
                        Return ReturnValue
                    End If
                Case "DelayToProcessAlarmsOnStartup"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsDelayForAlarmLoggingAndNotification", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Delay To Process Alarms on Startup" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = DelayToProcessAlarmsOnStartup
                        Return ReturnValue
                    End If
                ' Has its own right and returns the stored field directly.
                Case "ClearHiAndLoAlarms"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsClearHiAndLoAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Clear Hi and Lo Alarms" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = ClearHiAndLoAlarms
                        Return ReturnValue
                    End If

                ' WriteWhenBad, IncludeQualityWithWrites and IgnoreOPCQualityFlags share the
                ' GetOptionsWriteWhenBad right and the same denial text. A denial for any of them
                ' reads the same to the caller.
                Case "WriteWhenBad"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsWriteWhenBad", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Write When Bad" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = WriteWhenBad
                        Return ReturnValue
                    End If

                Case "IncludeQualityWithWrites"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsWriteWhenBad", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Write When Bad" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = IncludeQualityWithWrites
                        Return ReturnValue
                    End If

                Case "IgnoreOPCQualityFlags"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsWriteWhenBad", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Write When Bad" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = IgnoreOPCQualityFlags
                        Return ReturnValue
                    End If

                ' Requires its own right and returns the stored OEMCode field.
                Case "OEMCode"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsOEMCode", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining OEM Code" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OEMCode
                        Return ReturnValue
                    End If
                ' LimitDiskBuffering, DeleteBufferingIndexFiles, BufferingDataSourceName and
                ' BufferingDatabaseName share the GetOptionsLimitDiskBuffering right.
                ' LimitDiskBufferingTime has a right of its own.
                Case "LimitDiskBuffering"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsLimitDiskBuffering", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Limit Disk Buffering" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = LimitDiskBuffering
                        Return ReturnValue
                    End If
                Case "DeleteBufferingIndexFiles"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsLimitDiskBuffering", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Limit Disk Buffering" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = DeleteBufferingIndexFiles
                        Return ReturnValue
                    End If

                ' All communication options below are gated by GetOptionAutoRuntime. Only
                ' EnableClassicTCP reads a stored field; the WCF and remoting cases return
                ' constants.
                Case "EnableClassicTCP"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAutoRuntime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Enable Classic TCP" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = EnableClassicTCP
                        Return ReturnValue
                    End If
                ' The payload is a fixed False. No stored field is read, so changing configuration
                ' elsewhere does not change this answer.
                Case "EnableWCF"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAutoRuntime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Enable Classic WCF" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = False
                        Return ReturnValue
                    End If
                ' Fixed False, the same as the client-side remoting request further down.
                Case "EnableRemoting"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAutoRuntime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Enable Remoting" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = False
                        Return ReturnValue
                    End If
                ' Both the server and the client WCF port requests return the constant 58724. Keep
                ' the two in step if either changes.
                Case "WCFPortNumber"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAutoRuntime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining WCF Port Number" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = 58724
                        Return ReturnValue
                    End If
                ' Fixed True, returned after the same right check as the other communication
                ' constants.
                Case "WCFFast"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAutoRuntime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining WCF Fast Communications" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = True
                        Return ReturnValue
                    End If
                Case "ClientEnableRemoting"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAutoRuntime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Enable Remoting" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = False
                        Return ReturnValue
                    End If
                ' Client port constant, identical to WCFPortNumber above.
                Case "ClientWCFPortNumber"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAutoRuntime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining WCF Port Number" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = 58724
                        Return ReturnValue
                    End If
                ' Shares the disk-buffering right with the other buffering options and returns the
                ' stored name as is.
                Case "BufferingDataSourceName"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsLimitDiskBuffering", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Limit Disk Buffering" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = BufferingDataSourceName
                        Return ReturnValue
                    End If
                Case "BufferingDatabaseName"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsLimitDiskBuffering", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Limit Disk Buffering" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = BufferingDatabaseName
                        Return ReturnValue
                    End If
                ' The service user name and the encrypted service password each have a dedicated
                ' right. The password is returned in the form held in EncryptedServicePassword;
                ' this code does not decrypt or re-encode it.
                Case "ServiceUserName"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsServiceUserName", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Service User Name" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = ServiceUserName
                        Return ReturnValue
                    End If
                Case "EncryptedServicePassword"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsEncryptedServicePassword", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Service Password" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = EncryptedServicePassword
                        Return ReturnValue
                    End If
                ' Has its own right, separate from the flag guarded by
                ' GetOptionsLimitDiskBuffering.
                Case "LimitDiskBufferingTime"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsLimitDiskBufferingTime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Limit Disk Buffering Time" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = LimitDiskBufferingTime
                        Return ReturnValue
                    End If
                ' The three trend options share the GetAllowedTimeFrameSampleRates right. The
                ' combined request TrendAllowedTimeFrameAndSampleRates above always returns an
                ' error instead.
                Case "LongestAllowedTrendTimeFrame"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAllowedTimeFrameSampleRates", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting Allowed Trend Time Frames and Sample Rates" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = LongestAllowedTrendTimeFrame
                        Return ReturnValue
                    End If
                Case "TrendStepped"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAllowedTimeFrameSampleRates", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Enable Stepped Trend" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = TrendStepped
                        Return ReturnValue
                    End If
                Case "TrendNumberOfSteps"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAllowedTimeFrameSampleRates", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Number of Trend Steps" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = TrendNumberOfSteps
                        Return ReturnValue
                    End If
                ' ClientPacketRate, ClientMaximumValuesPerPacket, ClientMaximumTagsPerRequest,
                ' ClientWatchDogRate and ClientPostOnlyLatestValue share
                ' GetOptionsClientPacketRate. Only the packet rate and the watchdog rate read
                ' stored fields.
                Case "ClientPacketRate"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsClientPacketRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Client Packet Rate" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = ClientPacketRate
                        Return ReturnValue
                    End If
                ' These six display and logging options are returned without any permission check,
                ' unlike most options in this function.
                Case "WebsocketUpdateRate"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = WebsocketUpdateRate
                    Return ReturnValue
                Case "EnableHistoryDateFormat"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = EnableHistoryDateFormat
                    Return ReturnValue
                Case "HistoryDateFormat"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = HistoryDateFormat
                    Return ReturnValue
                Case "MaxDBConnections"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = MaxDBConnections
                    Return ReturnValue
                Case "OverrideDataLogServerNames"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = OverrideDataLogServerNames
                    Return ReturnValue
                Case "DataLogServerName"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = DataLogServerName
                    Return ReturnValue
                ' Fixed 0, whatever the configuration holds.
                Case "ClientMaximumValuesPerPacket"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsClientPacketRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Maximum Values Per Client Packet" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = 0
                        Return ReturnValue
                    End If
                ' DisableRemoteSCADAHosting, AllowedRemoteSCADAHostingNames, RemoteServicesToAck
                ' and BrowseNetworkNodes share GetRemoteSCADAHostServers.
                Case "DisableRemoteSCADAHosting"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Remote SCADA Host Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLDC.DisableRemoteSCADAHosting
                        Return ReturnValue
                    End If
                ' The allowed hosting names are the keys of a dictionary. They are copied under
                ' its lock, then sorted and returned as a String array.
                Case "AllowedRemoteSCADAHostingNames"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Remote SCADA Host Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If

                    ReturnValue(0) = "Success"
                    ' The list is typed Object, so Sort uses the default Object comparer. Every
                    ' element is a String key, so that comparer falls back to String's
                    ' culture-sensitive comparison.
                    Dim tempList As New List(Of Object)
                    SyncLock OASLDC.AllowedRemoteSCADAHostingNames
                        For Each Host As KeyValuePair(Of String, Object) In OASLDC.AllowedRemoteSCADAHostingNames
                            tempList.Add(Host.Key)
                        Next
                    End SyncLock

                    ' tempList.Count - 1 is -1 for an empty list, which gives a zero-length array.
                    ' The sort and copy are skipped in that case and the empty array is returned.
                    Dim tempListArray(tempList.Count - 1) As String
                    If tempList.Count > 0 Then
                        tempList.Sort()
                        ' The Object list is copied into a String array through array covariance.
                        ' This works because each element is a String; any other element type
                        ' would throw ArrayTypeMismatchException.
                        tempList.CopyTo(tempListArray, 0)
                    End If

                    ReturnValue(1) = tempListArray
                    Return ReturnValue
                ' RemoteServicesToAck and BrowseNetworkNodes read their source collections
                ' directly, without a SyncLock. For Each As String converts each element as it
                ' goes.
                Case "RemoteServicesToAck"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Remote SCADA Host Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If

                    ReturnValue(0) = "Success"
                    Dim tempList As New List(Of Object)
                    For Each Host As String In NetworkNodesToAckRedudantServices
                        tempList.Add(Host)
                    Next

                    ' Same empty-array and sort-then-copy rules as AllowedRemoteSCADAHostingNames,
                    ' giving a sorted String array or a zero-length one.
                    Dim tempListArray(tempList.Count - 1) As String
                    If tempList.Count > 0 Then
                        tempList.Sort()
                        tempList.CopyTo(tempListArray, 0)
                    End If

                    ReturnValue(1) = tempListArray
                    Return ReturnValue
                Case "BrowseNetworkNodes"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Remote SCADA Host Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    End If

                    ReturnValue(0) = "Success"
                    Dim tempList As New List(Of Object)
                    For Each Host As String In BrowseNetworkNodes
                        tempList.Add(Host)
                    Next

                    ' Same conversion and sort steps as RemoteServicesToAck, applied to
                    ' BrowseNetworkNodes.
                    Dim tempListArray(tempList.Count - 1) As String
                    If tempList.Count > 0 Then
                        tempList.Sort()
                        tempList.CopyTo(tempListArray, 0)
                    End If

                    ReturnValue(1) = tempListArray
                    Return ReturnValue
                ' Fixed 0, like ClientMaximumValuesPerPacket.
                Case "ClientMaximumTagsPerRequest"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsClientPacketRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Maximum Tags Per Client Request" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = 0
                        Return ReturnValue
                    End If

                Case "ClientWatchDogRate"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsClientPacketRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Client Watchdog Rate" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = ClientWatchDogRate
                        Return ReturnValue
                    End If

                ' Fixed False, returned after the shared client packet rate check.
                Case "ClientPostOnlyLatestValue"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsClientPacketRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Client Post Only Latest Value" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = False
                        Return ReturnValue
                    End If

                Case "UpdateAlarmStatusWithoutAlarmTimeDelay"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsRetainAllRealtimeAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Update Alarm Status Without Alarm Time Delay" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = UpdateAlarmStatusWithoutAlarmTimeDelay
                        Return ReturnValue
                    End If

                ' IncludeOPCErrorsInAlarms and ClassicRSLinxFix share
                ' GetOptionsIncludeOPCErrorsInAlarms. The two tag-error options below each have a
                ' right of their own.
                Case "IncludeOPCErrorsInAlarms"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsIncludeOPCErrorsInAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Include OPC Errors In Alarms" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = IncludeOPCErrorsInAlarms
                        Return ReturnValue
                    End If

                Case "ClassicRSLinxFix"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsIncludeOPCErrorsInAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Classic RSLinx Fix" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = ClassicRSLinxFix
                        Return ReturnValue
                    End If

                Case "IncludeOPCErrorsInErrorLog"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsIncludeOPCErrorsInErrorLog", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Include OPC Errors In Error Log" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = IncludeOPCErrorsInErrorLog
                        Return ReturnValue
                    End If

                Case "IncludeTagErrorsInAlarms"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsIncludeTagErrorsInAlarms", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Include Tag Errors In Alarms" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = IncludeTagErrorsInAlarms
                        Return ReturnValue
                    End If

                Case "IncludeTagErrorsInErrorLog"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsIncludeTagErrorsInErrorLog", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Include Tag Errors In Error Log" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = IncludeTagErrorsInErrorLog
                        Return ReturnValue
                    End If

                ' The log deletion options come from OASLogs. DeleteLogErrors and
                ' DeleteLogOPCErrors share one right, and their Days values share another.
                Case "DeleteLogErrors"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsDeleteLogErrors", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Delete Log Errors" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLogs.DeleteLogErrors
                        Return ReturnValue
                    End If

                Case "DeleteLogErrorsDays"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsDeleteLogErrorsDays", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Delete Log Errors Days" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLogs.DeleteLogErrorsDays
                        Return ReturnValue
                    End If
                Case "DeleteLogOPCErrors"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsDeleteLogErrors", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Delete Log Errors" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLogs.DeleteLogOPCErrors
                        Return ReturnValue
                    End If

                Case "DeleteLogOPCErrorsDays"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsDeleteLogErrorsDays", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Delete Log Errors Days" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLogs.DeleteLogOPCErrorsDays
                        Return ReturnValue
                    End If
                ' EnableRetainValuesFile and EnableRetainShelvesFile use
                ' GetOptionsEnableRetainAlarmsFile, the same right as EnableRetainAlarmsFile
                ' below. RetainValuesFilePath likewise shares GetOptionsRetainAlarmsFilePath with
                ' RetainAlarmsFilePath.
                Case "EnableRetainValuesFile"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsEnableRetainAlarmsFile", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Enable Real-Time Values File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASRetainValues.EnableRetainValuesFile
                        Return ReturnValue
                    End If
                Case "EnableRetainShelvesFile"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsEnableRetainAlarmsFile", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Retain Shelved Alarms" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASRetainShelves.EnableRetainShelvesFile
                        Return ReturnValue
                    End If
                Case "RetainValuesFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsRetainAlarmsFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Real-Time Values File Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASRetainValues.RetainValuesFilePath
                        Return ReturnValue
                    End If
                ' The retain frequencies and the totals options require only the general
                ' GetOptions right, not a dedicated one.
                Case "RetainValuesFrequency"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASRetainValues.RetainValuesFrequency
                        Return ReturnValue
                    End If

                ' The time-on-and-count flag and file path each have their own right. Its
                ' frequency uses GetOptions.
                Case "EnableTimeOnAndCountFile"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsEnableTimeOnAndCountFile", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Enable Time On And Counts File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTimeOnAndCounts.EnableTimeOnAndCountFile
                        Return ReturnValue
                    End If
                Case "TimeOnAndCountFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsTimeOnAndCountFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Time On And Counts File Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTimeOnAndCounts.TimeOnAndCountFilePath
                        Return ReturnValue
                    End If
                Case "RetainTimeOnAndCountFrequency"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTimeOnAndCounts.RetainTimeOnAndCountFrequency
                        Return ReturnValue
                    End If
                ' The three totals options from OASTotals all use the general GetOptions right.
                Case "EnableRetainTotals"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTotals.EnableRetainTotals
                        Return ReturnValue
                    End If
                Case "TotalsFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTotals.TotalsFilePath
                        Return ReturnValue
                    End If

                Case "RetainTotalsFrequency"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTotals.RetainTotalsFrequency
                        Return ReturnValue
                    End If

                ' The trend file flag and path have dedicated rights, while the trend retain
                ' frequency uses GetOptions.
                Case "EnableRetainTrendsFile"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsEnableRetainTrendsFile", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Enable Real-Time Trend File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTrends.EnableRetainTrendsFile
                        Return ReturnValue
                    End If
                Case "RetainTrendsFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsRetainTrendsFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Real-Time Trend File Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTrends.RetainTrendsFilePath
                        Return ReturnValue
                    End If
                Case "RetainTrendsFrequency"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTrends.RetainTrendsFrequency
                        Return ReturnValue
                    End If

                ' The alarm file flag and path have dedicated rights that are shared with the
                ' values and shelves options above. The alarm frequency uses GetOptions.
                Case "EnableRetainAlarmsFile"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsEnableRetainAlarmsFile", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Enable Real-Time Alarms File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAlarms.EnableRetainAlarmsFile
                        Return ReturnValue
                    End If
                Case "RetainAlarmsFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsRetainAlarmsFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Real-Time Alarms File Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAlarms.RetainAlarmsFilePath
                        Return ReturnValue
                    End If
                Case "RetainAlarmsFrequency"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAlarms.RetainAlarmsFrequency
                        Return ReturnValue
                    End If

                ' The store-and-forward flag and path each have their own right and read
                ' OASStoreAndForward fields.
                Case "StoreDataLogBufferToDisk"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsStoreDataLogBufferToDisk", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Store Data Log Buffer To Disk" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASStoreAndForward.StoreDataLogBufferToDisk
                        Return ReturnValue
                    End If
                Case "StoreDataLogBufferPath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionsStoreDataLogBufferPath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Store Data Log Buffer Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASStoreAndForward.StoreDataLogBufferPath
                        Return ReturnValue
                    End If
                ' Delegated entirely, credentials included. No ValidUserID call is made here, so
                ' any permission rule lives in localKillLicense, whose array is returned
                ' unchanged.
                Case "KillLicense"
                    Return OASLicense.localKillLicense(SecUserName, SecPasswordEncrypted)
                ' The payload is the status object from GetSystemStatus, called with the literal
                ' 1, ConvertPropertiesVersion and False. These are the same trailing arguments as
                ' the properties requests at the top.
                Case "GetSystemStatus"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Getting Status" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = GetSystemStatus(1, ConvertPropertiesVersion, False)
                        Return ReturnValue
                    End If
                ' Reports the version of the assembly that contains this code, formatted by
                ' Version.ToString as dot-separated numbers. Its own Catch returns the exception
                ' message with status "Error", unlike the outer Catch's fixed text.
                Case "GetAssemblyVersion"
                    ReturnValue(0) = "Success"
                    Try
                        Dim myAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                        Dim version As String = myAssembly.GetName.Version.ToString()
                        ReturnValue(1) = version
                    Catch e As Exception
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = e.Message
                    End Try
                    Return ReturnValue
                ' A RestrictedNumberOfTags of 0 is replaced by 1000000 before returning. Any other
                ' value, such as 500, passes through unchanged, negatives included. No permission
                ' check is made.
                Case "GetNumberOfTagsAllowed"
                    ReturnValue(0) = "Success"
                    Try
                        Dim numTagsAllowed As Integer = OASLicense.RestrictedNumberOfTags
                        If numTagsAllowed = 0 Then
                            numTagsAllowed = 1000000
                        End If
                        ReturnValue(1) = numTagsAllowed

                    Catch e As Exception
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = e.Message
                    End Try
                    Return ReturnValue
                ' Returns the current tag count from OASTags with no right check. A failure
                ' returns the exception message with status "Error".
                Case "GetNumberOfTagsUsed"
                    ReturnValue(0) = "Success"
                    Try
                        ReturnValue(1) = OASTags.GetTagCount()
                    Catch e As Exception
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = e.Message
                    End Try
                    Return ReturnValue
                ' Each configuration area below has a pair of requests, a load-default flag and a
                ' file path, and most pairs have a right for each half.
                Case "LoadDefaultTagConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultTagConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default Tag Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTags.m_LoadDefaultTagConfiguration
                        Return ReturnValue
                    End If
                Case "TagConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionTagConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Tag Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASTags.m_TagConfigurationFilePath
                        Return ReturnValue
                    End If
                ' Builds a path only from the platform separator, not from a stored setting:
                ' "\Universal Drivers\" on Windows and "/Universal Drivers/" on Unix-like systems.
                ' The result names no drive or base directory of its own.
                Case "UDIFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionTagConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining UDI File Directory" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = Path.DirectorySeparatorChar & "Universal Drivers" & Path.DirectorySeparatorChar
                        Return ReturnValue
                    End If
                Case "LoadDefaultDBConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultDBConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default Data Logging Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASDataLog.m_LoadDefaultDBConfiguration
                        Return ReturnValue
                    End If
                Case "DBConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionDBConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Data Logging Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASDataLog.m_DBConfigurationFilePath
                        Return ReturnValue
                    End If
                Case "LoadDefaultAlarmDBConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultAlarmDBConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default Alarm Logging Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAlarmLog.m_LoadDefaultAlarmDBConfiguration
                        Return ReturnValue
                    End If
                Case "AlarmDBConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAlarmDBConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Alarm Logging Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAlarmLog.m_AlarmDBConfigurationFilePath
                        Return ReturnValue
                    End If
                Case "LoadDefaultAlarmNotificationConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultAlarmNotificationConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default Alarm Notification Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAlarmNotification.m_LoadDefaultAlarmNotificationConfiguration
                        Return ReturnValue
                    End If
                Case "AlarmNotificationConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAlarmNotificationConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Alarm Notification Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAlarmNotification.m_AlarmNotificationConfigurationFilePath
                        Return ReturnValue
                    End If
                Case "LoadDefaultReportConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultReportConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default Report Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASReports.m_LoadDefaultReportConfiguration
                        Return ReturnValue
                    End If
                Case "ReportConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionReportConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Report Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASReports.m_ReportConfigurationFilePath
                        Return ReturnValue
                    End If
                Case "LoadDefaultRecipeConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultRecipeConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default Recipe Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASRecipes.m_LoadDefaultRecipeConfiguration
                        Return ReturnValue
                    End If
                Case "RecipeConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionRecipeConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Recipe Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASRecipes.m_RecipeConfigurationFilePath
                        Return ReturnValue
                    End If
                ' The data route flag and file path use only the general GetOptions right.
                Case "LoadDefaultDataRouteConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASDataRoute.m_LoadDefaultDataRouteConfiguration
                        Return ReturnValue
                    End If
                Case "DataRouteConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Data Route Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASDataRoute.m_DataRouteConfigurationFilePath
                        Return ReturnValue
                    End If
                ' Both legacy security configuration requests always fail with the same message,
                ' and neither checks credentials.
                Case "LoadDefaultSecurityConfiguration"
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Legacy call is no longer supported."
                    Return ReturnValue
                Case "SecurityConfigurationFilePath"
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Legacy call is no longer supported."
                    Return ReturnValue
                Case "LoadDefaultUDPBroadcastConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultUDPBroadcastConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default UDP Broadcast Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPBroadcast.m_LoadDefaultUDPBroadcastConfiguration
                        Return ReturnValue
                    End If
                Case "UDPBroadcastConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionUDPBroadcastConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default UDP Broadcast Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath
                        Return ReturnValue
                    End If
                ' The UDP receive configuration pair reuses the UDP broadcast rights, so one grant
                ' covers both directions.
                Case "LoadDefaultUDPReceiveConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultUDPBroadcastConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default UDP Receive Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPReceive.m_LoadDefaultUDPReceiveConfiguration
                        Return ReturnValue
                    End If
                Case "UDPReceiveConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionUDPBroadcastConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default UDP Receive Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASUDPReceive.m_UDPReceiveConfigurationFilePath
                        Return ReturnValue
                    End If
                ' Returns the hosting servers' load-default flag from OASLDC under its own right.
                Case "LoadDefaultRemoteSCADAServersConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultRemoteSCADAHostServersConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default Remote SCADA Host Servers Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLDC.m_LoadDefaultRemoteSCADAHostServersConfiguration
                        Return ReturnValue
                    End If

                ' The AE OPC configuration pair is gated by BrowseOPCServers, the same right that
                ' lists AE servers and exports them.
                Case "LoadDefaultAEOPCServersConfiguration"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Load Default AE OPC Servers Configuration" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAEOPC.m_LoadDefaultAEOPCServersConfiguration
                        Return ReturnValue
                    End If

                Case "RemoteSCADAHostServersConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionRemoteSCADAHostServersConfigurationFilePath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Remote SCADA Hosting Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLDC.m_RemoteSCADAHostServersConfigurationFilePath
                        Return ReturnValue
                    End If

                Case "AEOPCServersConfigurationFilePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default AE OPC Server Configuration File" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASAEOPC.m_AEOPCServersConfigurationFilePath
                        Return ReturnValue
                    End If

                ' AutoRuntime and StartRuntimeDelay read shared OASRuntime fields, each under its
                ' own right.
                Case "AutoRuntime"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionAutoRuntime", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Auto Runtime" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASRuntime.m_AutoRuntime
                        Return ReturnValue
                    End If
                Case "StartRuntimeDelay"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionStartRuntimeDelay", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Start Runtime Delay" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASRuntime.m_StartRuntimeDelay
                        Return ReturnValue
                    End If
                Case "OPCServerWatchDogRate"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionOPCServerWatchDogRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining OPC Server Watchdog Rate" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OPCServerWatchDogRate
                        Return ReturnValue
                    End If
                ' TimeStampFromOPC and TimeStampIsUTC share GetOptionTimeStampFromOPC.
                Case "TimeStampFromOPC"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionTimeStampFromOPC", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Time Stamp from OPC Servers" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = TimeStampFromOPC
                        Return ReturnValue
                    End If
                Case "TimeStampIsUTC"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionTimeStampFromOPC", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining TimeStamps as UTC" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = TimeStampIsUTC
                        Return ReturnValue
                    End If

                ' Error logging options come from OASLogs. The OPC error flag and path below reuse
                ' the same two rights as the general error flag and path.
                Case "LogErrors"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogErrors", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Errors" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLogs.m_LogErrors
                        Return ReturnValue
                    End If

                Case "LogErrorsPath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogErrorsPath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Errors Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLogs.m_LogErrorsPath
                        Return ReturnValue
                    End If

                Case "LogOPCErrors"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogErrors", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Errors" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLogs.m_LogOPCErrors
                        Return ReturnValue
                    End If

                Case "LogOPCErrorsPath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogErrorsPath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Errors Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASLogs.m_LogOPCErrorsPath
                        Return ReturnValue
                    End If

                ' The payload is computed by OneOrMoreTransactionLogsEnabled on each call rather
                ' than read from a single stored field.
                Case "LogTransactions"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogTransactions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Transactions" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OneOrMoreTransactionLogsEnabled()
                        Return ReturnValue
                    End If

                Case "LogTransactionsPath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogTransactionsPath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Transactions Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = m_LogTransactionsPath
                        Return ReturnValue
                    End If
                ' The recipe requests reuse the transaction-log rights. LogRecipes reads
                ' m_LogRecipes, but LogRecipesPath, DeleteLogRecipes and DeleteLogRecipesDays
                ' return the same fields as their transaction counterparts. Recipe and transaction
                ' logging therefore report one shared path and one pair of deletion options.
                Case "LogRecipes"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogTransactions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Transactions" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = m_LogRecipes
                        Return ReturnValue
                    End If

                Case "LogRecipesPath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogTransactionsPath", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Transactions Path" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = m_LogTransactionsPath
                        Return ReturnValue
                    End If

                Case "DeleteLogTransactions"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogTransactions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Transactions" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = DeleteLogTransactions
                        Return ReturnValue
                    End If

                Case "DeleteLogTransactionsDays"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogTransactions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Transactions" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = DeleteLogTransactionsDays
                        Return ReturnValue
                    End If
                Case "DeleteLogRecipes"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogTransactions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Transactions" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = DeleteLogTransactions
                        Return ReturnValue
                    End If

                Case "DeleteLogRecipesDays"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLogTransactions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Log Transactions" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = DeleteLogTransactionsDays
                        Return ReturnValue
                    End If

                ' Read under the OPC server watchdog right, like ReadValuesAfterWrite.
                Case "WaitForDeviceReadAndWriteCallbacks"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionOPCServerWatchDogRate", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining OPC Server Watchdog Rate" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = WaitForDeviceReadAndWriteCallbacks
                        Return ReturnValue
                    End If

                ' Gated by the data logging load-default right, although it returns a separate
                ' field.
                Case "BufferLoggingDataOnRemoteServiceShutdown"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultDBConfiguration", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Default Data Logging Configuration for BufferLoggingDataOnRemoteServiceShutdown" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = BufferLoggingDataOnRemoteServiceShutdown
                        Return ReturnValue
                    End If

                ' The file data source path, file name and alarm group need the LoadOptions right.
                Case "FileDataSourcePath"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options - Load Options disabled for user" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASFileDataSource.FileDataSourcePath
                        Return ReturnValue
                    End If
                Case "FileDataSourceFileName"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options - Load Options disabled for user" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASFileDataSource.FileDataSourceFileName
                        Return ReturnValue
                    End If
                ' Both file data source flags are constant True and are returned without a
                ' permission check.
                Case "FileDataSourceAlwaysGoodQuality"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = True
                    Return ReturnValue

                Case "FileDataSourceCreateFileIfDoesNotExist"
                    ReturnValue(0) = "Success"
                    ReturnValue(1) = True
                    Return ReturnValue

                Case "FileDataSourceAlarmGroup"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options - Load Options disabled for user" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = OASFileDataSource.FileDataSourceAlarmGroup
                        Return ReturnValue
                    End If
                ' The remaining options use the LoadOptions right and return one stored field
                ' each.
                Case "SaveTagConfigurationOnWriteToValues"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options - Load Options disabled for user" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = SaveTagConfigurationOnWriteToValues
                        Return ReturnValue
                    End If
                Case "RemoveCRLFFromAlarms"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options - Load Options disabled for user" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = RemoveCRLFFromAlarms
                        Return ReturnValue
                    End If
                Case "EnableAllWritesAsOperatorEvents"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options - Load Options disabled for user" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = EnableAllWritesAsOperatorEvents
                        Return ReturnValue
                    End If
                ' Returns a seven-element Object array. Index 0 holds 1, followed by three
                ' flag-and-mask pairs: SetProcessAffinity and ProcessAffinityMask at 1–2, the Data
                ' pair at 3–4 and the Database pair at 5–6.
                Case "ProcessAffinity"
                    Dim ErrorString = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadOptions", ErrorString, False) = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Invalid Security Access for Obtaining Options - Load Options disabled for user" & vbNewLine & vbNewLine & ErrorString
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        Dim ProcessAffinity(6) As Object
                        ProcessAffinity(0) = 1
                        ProcessAffinity(1) = SetProcessAffinity
                        ProcessAffinity(2) = ProcessAffinityMask
                        ProcessAffinity(3) = SetProcessAffinityData
                        ProcessAffinity(4) = ProcessAffinityMaskData
                        ProcessAffinity(5) = SetProcessAffinityDatabase
                        ProcessAffinity(6) = ProcessAffinityMaskDatabase
                        ReturnValue(1) = ProcessAffinity
                        Return ReturnValue
                    End If

                ' Unknown names end here. VB string equality treats Nothing as equal to "", but a
                ' Nothing name never gets this far, because the StartsWith calls at the top throw
                ' first.
                Case Else
                    ReturnValue(0) = "Error"
                    If ObjectName = "" Then
                        ReturnValue(1) = "Parameter Name was blank for Get OPC Systems Object"
                    Else
                        ' The rejected name is echoed back in the message, so the caller can see
                        ' exactly what was sent.
                        ReturnValue(1) = "Invalid Parameter Name " & ObjectName & " for Get OPC Systems Object"
                    End If
                    Return ReturnValue
            End Select

        Catch e As Exception
            ' The exception text is logged only when error logging is enabled. The caller receives
            ' only the fixed message below.
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureGetOPCSystemsObject: Main Exception: " & e.Message)
            ReturnValue(0) = "Error"
            ' Any value already written, such as a "Success" set before a call that threw, is
            ' overwritten here, so a caller never receives a half-filled success result.
            ReturnValue(1) = "Error obtaining value"
            Return ReturnValue
        End Try

    End Function

#End Region

End Class
