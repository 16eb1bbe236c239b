' Serves the web trend screen. It splits the requested tags into groups by the key the tag parser
' returns, then handles each group on its own. The plain local group runs in-process through
' OASTrends. Every other group goes through a ClassNetworkNodeStatus entry: a protobuf OASPacket
' for node versions from 300 up, or a legacy object-array message below that. RefreshAllData and
' HistoryRequest only start work and report the last error any group set. NewData and HistoryData
' read chart rows back, parse them by data format into per-tag value and time lists, pad every
' list to one length, and order the pens as the caller's tags were ordered. The node status table,
' WebTrendLastValues and the history matching counter are read and written here only inside
' SyncLock blocks.
Imports System.IO
Imports System.Text
Imports BrateRa
Imports BrilaRel

Partial Friend Class OASWebComm

    ''' <summary>
    ''' SyncLock needs a reference-type object, so this dedicated Object guards the Integer counter
    ''' m_LastHistoryMatchingIndexForWebTrend. The increment, the wrap check and the read of that
    ''' counter must happen as one step. Because the lock is Shared, it serialises HistoryRequest
    ''' calls for every chart instance, not only calls for one chart.
    ''' </summary>
    Private Shared ReadOnly m_HistoryMatchingIndexLock As New Object

    ''' <summary>
    ''' Builds chart data for the web trend screen. RefreshAllData and HistoryRequest only start
    ''' work on the local and remote nodes. NewData and HistoryData read back values and times,
    ''' grouped by network node and remote SCADA host. With UseProtobuf a
    ''' Get_Web_Trend_Data_Result is returned, otherwise the 7-slot array ret. NewData and
    ''' HistoryData return ret on every path except "History data not yet available", regardless
    ''' of UseProtobuf.
    ''' </summary>
    Friend Shared Function GetWebTrendData(localUserName As String, localEncrPassword As String, RequestType As String,
                                       localChartInstanceGUID As String, localSampleRate As Double,
                                       localTimeFrame As Double, localTagNames() As String,
                                       localHistoryTags() As String, HistoryStartDate As DateTime, HistoryEndDate As DateTime,
                                       ReturnAllDataWithTimes As Boolean, HistoryStatProcessingStrings() As String,
                                       UseProtobuf As Boolean, InitCall As Boolean, FromNetworkCall As Boolean) As Object

        ' When WEBTrendHistoryReturnAllValues is set, every request returns data with times,
        ' whatever the caller asked for.
        If WEBTrendHistoryReturnAllValues Then
            ' Parameters without ByRef are ByVal, so this changes only the local copy. The forced
            ' value still reaches the HistoryRequest log, the version 4 messages sent to other
            ' nodes, the local RequestHistoryWithJustTagNames call, and the timed-sample layout
            ' chosen when HistoryData rows are parsed.
            ReturnAllDataWithTimes = True
        End If

        ' ret slots: 0 is the value count, 1 and 2 are the first and last date as milliseconds
        ' since OASTime.dt1970, and 3 is the number of time intervals. Slot 4 holds the
        ' per-pen value lists, 5 the status text ("Success" or an error), and 6 the per-pen
        ' time lists.
        Dim ret(6) As Object
        ' Declared once for the whole method. It is reassigned inside the table lock for every
        ' non-local group before any of its fields is read, so a group never uses the status
        ' object left over from the previous group.
        Dim nodestatus As ClassNetworkNodeStatus

        ' sbNetworkCalls exists only when transaction logging for trending is on. Every append
        ' has to test WriteToNetworkCallsTag first or it would hit Nothing.
        Dim WriteToNetworkCallsTag As Boolean = False
        Dim sbNetworkCalls As StringBuilder
        ' The logging decision is made once at entry. Every later append, in any branch, depends
        ' on the value read here and not on the flag's current value.
        If OASLogs.m_LogTransactionsTrending Then
            WriteToNetworkCallsTag = True
            sbNetworkCalls = New StringBuilder
        End If

        Select Case RequestType
            Case "RefreshAllData"

                ' Only Nothing is rejected. An empty array forms no groups and returns
                ' success.
                If localTagNames Is Nothing Then

                    ' The protobuf error result is returned with only ErrorString filled. The
                    ' other validation failures and the Invalid Request Type branch return the
                    ' same shape.
                    If UseProtobuf Then
                        Dim ror As New BrilaRel.Get_Web_Trend_Data_Result
                        ror.ErrorString = "No tags specified to trend."
                        GetWebTrendData = ror
                        Return GetWebTrendData
                    Else
                        ret(5) = "No tags specified to trend."
                        GetWebTrendData = ret
                        Return GetWebTrendData
                    End If

                End If

                ' localTagNames is known to be non-Nothing here, so GetLength is only reached
                ' with a real array.
                Dim numtags As Integer = localTagNames.GetLength(0)
                Dim numtagcount As Integer
                Dim networknodeandremotescadahosttag As String
                Dim localnetworknode As String
                Dim localremotescadhost As String
                Dim locallisttag As String
                ' Keyed by the string the tag parser returns, with ClassNetworkNodeWithTags values
                ' stored as Object, so every read needs a DirectCast. The key only decides
                ' grouping. The node and host stored in a group come from the first tag that
                ' produced that key.
                Dim listnetworknodesandremotescadahosts_Tags As New Dictionary(Of String, Object)
                Dim currentnetworknodeandremotescadahostandtag As ClassNetworkNodeWithTags
                ' Empty means no group has reported a failure so far. Any failing group overwrites
                ' it. At the end any non-empty text turns the whole request into a failure, even
                ' if other groups succeeded.
                Dim returnstring As String = ""
                ' Tags whose parsed key is empty are dropped. Tags sharing a key go into one
                ' group in input order, and duplicates are kept.
                For numtagcount = 0 To numtags - 1
                    ' The parser returns the grouping key and fills the node, remote host and tag
                    ' part through the three trailing arguments, which are overwritten for each
                    ' tag. Only the tag part is stored in the group's list and later sent to the
                    ' node. The node and host go into the group itself.
                    networknodeandremotescadahosttag = ModuleCommon_Utils.GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(localTagNames(numtagcount),
                        localnetworknode, localremotescadhost, locallisttag)
                    If networknodeandremotescadahosttag <> "" Then
                        ' Example: if tags one and three parse to the same key and tag two to
                        ' another, two groups form. The first holds tags one and three in that
                        ' order, and the second holds only tag two.
                        If listnetworknodesandremotescadahosts_Tags.ContainsKey(networknodeandremotescadahosttag) Then
                            currentnetworknodeandremotescadahostandtag = DirectCast(listnetworknodesandremotescadahosts_Tags(networknodeandremotescadahosttag), ClassNetworkNodeWithTags)
                        Else
                            currentnetworknodeandremotescadahostandtag = New ClassNetworkNodeWithTags(localnetworknode, localremotescadhost)
                            listnetworknodesandremotescadahosts_Tags.Add(networknodeandremotescadahosttag, currentnetworknodeandremotescadahostandtag)
                        End If
                        currentnetworknodeandremotescadahostandtag.ListOfTags.Add(locallisttag)
                    End If
                Next

                ' Each group is handled on its own. A failure reported by one group only sets
                ' returnstring, and the loop moves on to the next group, so one unreachable node
                ' does not stop the refresh on the others.
                For Each kv As KeyValuePair(Of String, Object) In listnetworknodesandremotescadahosts_Tags

                    currentnetworknodeandremotescadahostandtag = DirectCast(kv.Value, ClassNetworkNodeWithTags)

                    ' Only a group whose node is exactly "localhost" with an empty remote host is
                    ' served in-process. A "localhost" group that names a remote host goes through
                    ' the node status path below, like any other node.
                    If currentnetworknodeandremotescadahostandtag.NetworkNode = "localhost" And currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName = "" Then
                        ' The usage record is made before the licence is tested, so it happens for
                        ' every plain local group whether or not the licence is in service.
                        UsageLedger.RecordFirstSeen("WebTrend", "license-check-OASWebComm-chartdata")
                        ' Without the licence the local group is not refreshed and nothing is
                        ' thrown. Only the message is recorded, and the remaining groups are still
                        ' processed.
                        If OASLicense.WebTrend_License Then
                            Dim ppw As String
                            ' On InitCall the password is first passed through
                            ' ComputeABAsString. Otherwise localEncrPassword is forwarded
                            ' unchanged.
                            ppw = localEncrPassword
                            If InitCall Then
                                ppw = BrilaRel.ABFunctions.ComputeABAsString(localUserName, ppw)
                            End If
                            ' Sample rate and time frame are multiplied by 1000 only for this
                            ' local call. Example: 0.5 and 60 become 500 and 60000. Remote
                            ' messages and SyncGetChartData get the unscaled values.
                            OASTrends.SecureSyncRefreshChartData(localUserName, ppw,
                                                       localChartInstanceGUID, localSampleRate * 1000, localTimeFrame * 1000,
                                                       currentnetworknodeandremotescadahostandtag.ListOfTags.ToArray, eVer.ver2)
                        Else
                            ' Each failing group overwrites returnstring, so only the last
                            ' error is returned, and a later successful group does not clear
                            ' it.
                            returnstring = "Web Trend License is not in service."
                        End If
                    Else

                        ' The status key is node & "_RemoteSCADAHost_" & host. The
                        ' HistoryRequest and NewData paths build the same key for
                        ' m_NetworkNodesForWebTrend, so all three must keep this format to
                        ' share one ClassNetworkNodeStatus per node.
                        networknodeandremotescadahosttag = currentnetworknodeandremotescadahostandtag.NetworkNode & "_RemoteSCADAHost_" & currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName

                        ' Lookup and insert happen under one lock, so two concurrent requests
                        ' for a new node cannot both Add the same key. Dictionary.Add throws
                        ' on a duplicate key.
                        SyncLock m_NetworkNodesForWebTrend
                            ' Every group except the plain local one reaches this table, including
                            ' "localhost" with a remote host. Such a group therefore also has its
                            ' own status entry, lock object and VersionNumber check.
                            If m_NetworkNodesForWebTrend.ContainsKey(networknodeandremotescadahosttag) Then
                                nodestatus = DirectCast(m_NetworkNodesForWebTrend(networknodeandremotescadahosttag), ClassNetworkNodeStatus)
                            Else
                                ' A new entry is built from the key plus the node and host it came
                                ' from. It is stored before the lock is released, so the
                                ' HistoryRequest and read paths find this same object under the
                                ' same key afterwards.
                                nodestatus = New ClassNetworkNodeStatus(networknodeandremotescadahosttag, currentnetworknodeandremotescadahostandtag.NetworkNode,
                                currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName)
                                m_NetworkNodesForWebTrend.Add(networknodeandremotescadahosttag, nodestatus)
                            End If
                        End SyncLock
                        ' VersionNumber picks the protocol: 300 and above use protobuf
                        ' packets, and lower positive values use the legacy object-array
                        ' message.
                        If nodestatus.VersionNumber > 0 Then

                            If nodestatus.VersionNumber >= 300 Then
                                Try
                                    ' The request is encoded in two layers. Get_Web_Trend_Data is
                                    ' serialized first, and its bytes become the payload of an
                                    ' OASPacket that is serialized again. The reply comes back as
                                    ' a single serialized Get_Web_Trend_Data_Result with no packet
                                    ' around it.
                                    Dim ms = New MemoryStream
                                    Dim x = New Get_Web_Trend_Data
                                    ' Version 1 marks a message whose history fields are not
                                    ' filled. The HistoryRequest branch sends version 4 of the
                                    ' same type with HistoryTagNames, ReturnAllDataWithTimes and
                                    ' HistoryStatProcessing set.
                                    x.Version = 1
                                    ' Nodes below 311 get the user name and encrypted password
                                    ' inside the message. From 311 on, the message carries
                                    ' them only when a remote SCADA host is set, with an empty
                                    ' user name and the ComputeABAsString result as the
                                    ' password. The credentials still go as arguments to
                                    ' SecureBrilaRel.
                                    If nodestatus.VersionNumber < 311 Then
                                        x.UserName = localUserName
                                        x.EncryptedPassword = localEncrPassword
                                    Else
                                        If currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName <> "" Then
                                            x.UserName = ""
                                            x.EncryptedPassword = ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                                        End If
                                    End If
                                    ' RequestType is forwarded as the caller gave it, which is
                                    ' always RefreshAllData in this branch. The same message type
                                    ' and command number carry HistoryRequest from the branch
                                    ' below.
                                    x.RequestType = RequestType
                                    ' The per-node chart instance GUID is the caller's GUID &
                                    ' "_" & node & "_" & host. Example: "abc" on node "plc2"
                                    ' without a host gives "abc_plc2_". The Get_Chart_Data and
                                    ' SyncGetChartData reads build the same string, so the
                                    ' instance created here is the one read later. Keep all
                                    ' these builds identical.
                                    x.ChartInstanceGUID = localChartInstanceGUID & "_" & currentnetworknodeandremotescadahostandtag.NetworkNode &
                                        "_" & currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName
                                    x.SampleRate = localSampleRate
                                    x.TimeFrame = localTimeFrame
                                    ' Only this group's tags go into TagNames. A request naming
                                    ' tags on three different keys becomes three separate
                                    ' messages, each with its own subset in the caller's order.
                                    x.TagNames = currentnetworknodeandremotescadahostandtag.ListOfTags.ToArray
                                    ' The history dates are filled for a refresh too, so this
                                    ' message has the same fields set as the history form, apart
                                    ' from the version and the three history-only fields.
                                    x.HistoryStartDate = HistoryStartDate
                                    x.HistoryEndDate = HistoryEndDate
                                    ProtoBuf.Serializer.Serialize(Of Get_Web_Trend_Data)(ms, x)
                                    Dim workbytes() As Byte = ms.ToArray

                                    Dim msp = New MemoryStream
                                    Dim p = New OASPacket
                                    ' A remote SCADA host switches the packet to version 2
                                    ' with LDCMode 1 and LDCHost set. Otherwise it is version
                                    ' 1 with no host.
                                    If currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName <> "" Then
                                        ' LDCMode and LDCHost are assigned only in the version 2
                                        ' form. A version 1 packet for a direct node leaves them
                                        ' unassigned.
                                        p.Version = 2
                                        p.LDCMode = 1
                                        p.LDCHost = currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName
                                    Else
                                        p.Version = 1
                                    End If
                                    ' RefreshAllData and HistoryRequest use this same command
                                    ' number. The RequestType inside the message tells them
                                    ' apart.
                                    p.CommandNumber = 31
                                    p.DataAsBytes = workbytes
                                    ProtoBuf.Serializer.Serialize(Of OASPacket)(msp, p)
                                    Dim workBytes2() As Byte = msp.ToArray

                                    Dim result() As Byte
                                    ' A group reaching here with node "localhost" always has a
                                    ' remote SCADA host, because the pure local group was
                                    ' handled above. It goes through SecureWCFOPCSystems in
                                    ' this process rather than a node client.
                                    If currentnetworknodeandremotescadahostandtag.NetworkNode = "localhost" Then
                                        ' The in-process handler receives the caller's user name
                                        ' and encrypted password as separate arguments alongside
                                        ' the packet bytes, whatever the message body itself
                                        ' carries for the node's version.
                                        result = OASNetwork.SecureWCFOPCSystems(workBytes2, True, False, True, localUserName, localEncrPassword, "")
                                    Else
                                        ' LockList keeps calls on one node's OPCWCF client one
                                        ' at a time across concurrent requests.
                                        SyncLock nodestatus.LockList
                                            ' The last argument is True exactly when the group has
                                            ' a remote SCADA host, the same condition that chose
                                            ' packet version 2 above. The per-node lock is held
                                            ' for the whole round trip, so a slow node delays
                                            ' other requests to that node but not requests to
                                            ' other nodes.
                                            result = nodestatus.OPCWCF.SecureBrilaRel(workBytes2, localUserName, localEncrPassword, currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName <> "")
                                        End SyncLock
                                    End If

                                    ' A Nothing or unreadable reply throws here and ends in
                                    ' the Catch with the generic failure text.
                                    Dim msr = New MemoryStream(result)
                                    ' The reply is decoded into the result type whether the node
                                    ' succeeded or not. Success then decides between recording the
                                    ' error and resetting the node's refresh state.
                                    Dim rhr = ProtoBuf.Serializer.Deserialize(Of Get_Web_Trend_Data_Result)(msr)

                                    If rhr.Success = False Then
                                        ' The node's own error text is stored as it arrived,
                                        ' without the node and host prefix that the legacy and
                                        ' exception paths add. The form of the caller's message
                                        ' therefore depends on the node's protocol version.
                                        returnstring = rhr.ErrorString
                                    Else
                                        ' A refresh started here resets the wait count to 0,
                                        ' so the next NewData reads the node at once. The
                                        ' NewData path sets it to 20 instead.
                                        nodestatus.NeedsWebTrendRefresh = False
                                        nodestatus.WaitGetWebTrendDataCount = 0
                                    End If

                                Catch ex As Exception
                                    ' The exception's own message is discarded. Only the node, the
                                    ' host and a fixed failure text reach the caller, and a later
                                    ' failing group replaces even that.
                                    returnstring = "Network Node: " & currentnetworknodeandremotescadahostandtag.NetworkNode & " RemoteSCADAHostingNode: " &
                                        currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName & " RefreshAllData failed"
                                End Try
                            Else

                                ' Legacy message for nodes below version 300. The direct node
                                ' form has 3 slots with the parameters in slot 2. The
                                ' remote-host form has 6 slots (destination, 1, host, "",
                                ' method, parameters) with the parameters in slot 5.
                                Dim workmessage(2) As Object
                                If currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName = "" Then
                                    workmessage(0) = NetworkDestination.Networknode
                                    workmessage(1) = "GetWebTrendData"

                                    ' The 10 parameters are positional and versioned by
                                    ' element 0. The receiving node reads them in exactly this
                                    ' order.
                                    Dim messageparameters(9) As Object
                                    ' Element 0 is the message version, 1 here as in the protobuf
                                    ' refresh message. The HistoryRequest legacy form sends 4 and
                                    ' appends three more elements after the history dates.
                                    messageparameters(0) = 1
                                    messageparameters(1) = localUserName
                                    messageparameters(2) = localEncrPassword
                                    messageparameters(3) = RequestType
                                    messageparameters(4) = localChartInstanceGUID & "_" & currentnetworknodeandremotescadahostandtag.NetworkNode &
                                        "_" & currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName
                                    messageparameters(5) = localSampleRate
                                    messageparameters(6) = localTimeFrame
                                    ' Element 7 is a String array made from this group's list at
                                    ' send time, so only this group's tags travel to the node.
                                    messageparameters(7) = currentnetworknodeandremotescadahostandtag.ListOfTags.ToArray
                                    messageparameters(8) = HistoryStartDate
                                    messageparameters(9) = HistoryEndDate

                                    workmessage(2) = messageparameters

                                Else
                                    ' ReDim without Preserve discards the 3-slot array built for
                                    ' the direct form and creates 6 empty slots. All six are
                                    ' filled on the following lines.
                                    ReDim workmessage(5)
                                    workmessage(0) = NetworkDestination.RemoteSCADAHost
                                    workmessage(1) = 1
                                    workmessage(2) = currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName
                                    workmessage(3) = ""
                                    workmessage(4) = "GetWebTrendData"

                                    Dim messageparameters(9) As Object
                                    messageparameters(0) = 1
                                    messageparameters(1) = localUserName
                                    messageparameters(2) = localEncrPassword
                                    messageparameters(3) = RequestType
                                    messageparameters(4) = localChartInstanceGUID & "_" & currentnetworknodeandremotescadahostandtag.NetworkNode &
                                        "_" & currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName
                                    messageparameters(5) = localSampleRate
                                    messageparameters(6) = localTimeFrame
                                    messageparameters(7) = currentnetworknodeandremotescadahostandtag.ListOfTags.ToArray
                                    messageparameters(8) = HistoryStartDate
                                    messageparameters(9) = HistoryEndDate

                                    workmessage(5) = messageparameters

                                End If
                                Dim rhd() As Object

                                Try
                                    ' A "localhost" group reaching the legacy path always has a
                                    ' remote host, because the plain local group was handled
                                    ' first. It is routed in-process through SecureWCFOPCSystems
                                    ' with empty credential arguments. The credentials travel
                                    ' inside the message parameters instead.
                                    If currentnetworknodeandremotescadahostandtag.NetworkNode = "localhost" Then
                                        ' Transport exceptions are turned into Nothing so they
                                        ' report like an empty reply.
                                        rhd = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(workmessage), False, False, False, "", "", ""))
                                    Else
                                        SyncLock nodestatus.LockList
                                            ' Legacy nodes are called through SecureOPCSystems
                                            ' with the byte-converted object array and no separate
                                            ' credential arguments, under the same per-node lock
                                            ' the protobuf calls use.
                                            rhd = ClassByteConvert.FromByte(nodestatus.OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(workmessage)))
                                        End SyncLock
                                    End If

                                Catch
                                    rhd = Nothing
                                End Try

                                If rhd Is Nothing Then
                                    returnstring = "Network Node: " & currentnetworknodeandremotescadahostandtag.NetworkNode & " RemoteSCADAHostingNode: " &
                                        currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName & " RefreshAllData failed"
                                Else
                                    ' A legacy reply carries its status text at index 5, and
                                    ' only the exact text "Success" counts as success.
                                    If CStr(rhd(5)) <> "Success" Then
                                        ' Here the node's status text follows the node and host
                                        ' prefix. The protobuf path instead stores the node's
                                        ' error text on its own.
                                        returnstring = "Network Node: " & currentnetworknodeandremotescadahostandtag.NetworkNode & " RemoteSCADAHostingNode: " &
                                            currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName & " " & CStr(rhd(5))
                                    Else
                                        nodestatus.NeedsWebTrendRefresh = False
                                        nodestatus.WaitGetWebTrendDataCount = 0
                                    End If
                                End If

                            End If
                        Else
                            ' A node whose VersionNumber is not above 0 is not contacted, and
                            ' its group fails with the generic message.
                            returnstring = "Network Node: " & currentnetworknodeandremotescadahostandtag.NetworkNode & " RemoteSCADAHostingNode: " &
                                currentnetworknodeandremotescadahostandtag.RemoteSCADAHostName & " RefreshAllData failed"
                        End If
                    End If
                Next

                ' The protobuf result is built from returnstring alone. Empty gives Success True
                ' with no error text. Otherwise the last group's error becomes ErrorString, and
                ' Success is not set here.
                If UseProtobuf Then
                    Dim wd2 As New BrilaRel.Get_Web_Trend_Data_Result
                    If returnstring = "" Then
                        wd2.Success = True
                    Else
                        wd2.ErrorString = returnstring
                    End If
                    GetWebTrendData = wd2
                    Return GetWebTrendData
                Else
                    If returnstring = "" Then
                        ' A refresh returns no chart data, so only the count and the status text
                        ' are set. The date, interval, value and time slots stay Nothing. On
                        ' failure slot 0 also stays Nothing and only slot 5 is set.
                        ret(0) = 0
                        ret(5) = "Success"
                    Else
                        ret(5) = returnstring
                    End If
                    GetWebTrendData = ret
                    Return GetWebTrendData
                End If

            Case "HistoryRequest"

                ' The request is logged before validation, so rejected requests are recorded
                ' too. The log name is "ReadDB" & chart GUID, one per chart instance.
                If OASLogs.m_LogTransactionsReadDB Then

                    ' The request details are collected in one builder and passed to
                    ' LogCustomString in a single call once every field has been appended. The
                    ' per-tag lines are indented with two spaces under their headings.
                    Dim sbhr = New StringBuilder
                    sbhr.AppendLine("GetWebTrendData.HistoryRequest:")
                    sbhr.Append(" ChartInstanceGUID: ")
                    sbhr.AppendLine(localChartInstanceGUID)
                    sbhr.Append(" SampleRate: ")
                    sbhr.AppendLine(localSampleRate.ToString)
                    sbhr.Append(" TimeFrame: ")
                    sbhr.AppendLine(localTimeFrame.ToString)
                    If localTagNames Is Nothing Then
                        sbhr.AppendLine(" Tag Names are null")
                    Else
                        sbhr.AppendLine(" Tag Names:")
                        For Each s In localTagNames
                            ' Empty tag entries are left out of the log. The stat processing list
                            ' below is logged entry by entry, including empty ones.
                            If s <> "" Then
                                sbhr.Append("  ")
                                sbhr.AppendLine(s)
                            End If
                        Next
                    End If
                    If localHistoryTags Is Nothing Then
                        sbhr.AppendLine(" History Tags are null")
                    Else
                        sbhr.AppendLine(" History Tags:")
                        For Each s In localHistoryTags
                            If s <> "" Then
                                sbhr.Append("  ")
                                sbhr.AppendLine(s)
                            End If
                        Next
                    End If
                    sbhr.Append(" HistoryStartDate: ")
                    ' Dates are logged with a 24-hour pattern and no time zone or Kind. A UTC date
                    ' and a local date with the same clock reading therefore look identical in
                    ' this log.
                    sbhr.AppendLine(HistoryStartDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    sbhr.Append(" HistoryEndDate: ")
                    sbhr.AppendLine(HistoryEndDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    sbhr.Append(" ReturnAllDataWithTimes: ")
                    sbhr.AppendLine(ReturnAllDataWithTimes.ToString)
                    If HistoryStatProcessingStrings Is Nothing Then
                        sbhr.AppendLine(" History Stat Processing is null")
                    Else
                        sbhr.AppendLine(" History Stat Processing:")
                        For Each s In HistoryStatProcessingStrings
                            sbhr.Append("  ")
                            sbhr.AppendLine(s)
                        Next
                    End If
                    OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, sbhr.ToString)

                End If

                ' The request is rejected only when both arrays are Nothing. One of them being
                ' Nothing is accepted.
                If localTagNames Is Nothing And localHistoryTags Is Nothing Then

                    If OASLogs.m_LogTransactionsReadDB Then
                        ' The rejection is written after the request details above, so one ReadDB
                        ' log shows both what was asked and why it was refused.
                        OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, "GetWebTrendData.HistoryRequest: No tags or history tags were specified.")
                    End If

                    If UseProtobuf Then
                        Dim ror As New BrilaRel.Get_Web_Trend_Data_Result
                        ror.ErrorString = "No tags or history tags were specified."
                        GetWebTrendData = ror
                        Return GetWebTrendData
                    Else
                        ret(5) = "No tags or history tags were specified."
                        GetWebTrendData = ret
                        Return GetWebTrendData
                    End If
                End If

                ' Each HistoryRequest takes a new matching index, passed to
                ' RequestHistoryWithJustTagNames for local groups. It wraps to 1 once it
                ' reaches Integer.MaxValue, so the next increment cannot overflow.
                Dim localHistoryMatchingIndex As Integer
                SyncLock m_HistoryMatchingIndexLock
                    m_LastHistoryMatchingIndexForWebTrend += 1
                    If m_LastHistoryMatchingIndexForWebTrend = Integer.MaxValue Then
                        m_LastHistoryMatchingIndexForWebTrend = 1
                    End If
                    ' The value is copied while the lock is held, so this request keeps its own
                    ' index even if another request increments the counter right after. Example: a
                    ' counter at Integer.MaxValue - 1 becomes Integer.MaxValue, is reset to 1, and
                    ' this request uses 1.
                    localHistoryMatchingIndex = m_LastHistoryMatchingIndexForWebTrend
                End SyncLock

                'get the tags in groups of networknodes/scada hosts
                Dim NodeWithHistoryTags As Boolean = False
                ' At least one non-empty history tag switches the whole request to
                ' localHistoryTags. Tag count and grouping then come from that array, and
                ' localTagNames is not read.
                If localHistoryTags IsNot Nothing AndAlso localHistoryTags.GetLength(0) > 0 Then
                    For Each s In localHistoryTags
                        If s <> "" Then
                            NodeWithHistoryTags = True
                            Exit For
                        End If
                    Next
                End If

                ' Num_Of_Tag_Names stays 0 when localTagNames is Nothing and localHistoryTags
                ' holds only empty strings or no entries. No group then forms, the stat array
                ' becomes empty, and the request returns success without contacting any node.
                Dim Num_Of_Tag_Names As Integer
                If NodeWithHistoryTags Then
                    Num_Of_Tag_Names = localHistoryTags.GetLength(0)
                ElseIf localTagNames IsNot Nothing Then
                    Num_Of_Tag_Names = localTagNames.GetLength(0)
                End If
                ' Groups as in the refresh branch, but each group also keeps one stat processing
                ' text per tag, in the same order as its tag list.
                Dim DictOfStandAlone_Node_RemoteSCADA_Tag_And_ProcessingType As New Dictionary(Of String, Object)
                Dim currStand_Node_RemoteSCADA_Tag_And_ProcessingType As ClassNetworkNodeWithTagsAndHistoryStatProcessing
                Dim localStandAloneNetworknode, localStandAloneRemoteScadaHost, localStandAloneTag As String
                Dim network_node_remote_scada_host_and_tag As String
                Dim localStandAloneReturnString As String = ""
                ' Stat processing is matched to tags by position and padded with "Avg" up to
                ' the tag count. Example: 3 tags with {"Max"} give {"Max","Avg","Avg"}. Extra
                ' entries are ignored. ReDim builds a new array, so the caller's array is not
                ' changed.
                If HistoryStatProcessingStrings Is Nothing Then
                    Dim cntvi As Integer
                    ' With zero tags this ReDim uses an upper bound of -1, which yields an empty
                    ' array, and the fill loop does not run at all.
                    ReDim HistoryStatProcessingStrings(Num_Of_Tag_Names - 1)
                    For cntvi = 0 To Num_Of_Tag_Names - 1
                        HistoryStatProcessingStrings(cntvi) = "Avg"
                    Next
                ElseIf HistoryStatProcessingStrings.GetLength(0) < Num_Of_Tag_Names Then
                    Dim _not_handled_length As Integer = HistoryStatProcessingStrings.GetLength(0)
                    If _not_handled_length < 0 Then _not_handled_length = 0
                    ReDim Preserve HistoryStatProcessingStrings(Num_Of_Tag_Names - 1)
                    Dim cntvi As Integer
                    For cntvi = _not_handled_length To Num_Of_Tag_Names - 1
                        HistoryStatProcessingStrings(cntvi) = "Avg"
                    Next
                End If

                ' Each input position is visited once, and its tag and stat entry are taken from
                ' the same index. This works because the padding above guarantees the stat array
                ' is at least Num_Of_Tag_Names long.
                For cnttag = 0 To Num_Of_Tag_Names - 1

                    Dim valueoftag As String
                    If NodeWithHistoryTags Then
                        ' When the history array is chosen, its length drives the loop.
                        ' localTagNames may then be Nothing or any length without affecting
                        ' grouping.
                        valueoftag = localHistoryTags(cnttag)
                    Else
                        valueoftag = localTagNames(cnttag)
                    End If

                    network_node_remote_scada_host_and_tag = ModuleCommon_Utils.GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(valueoftag, localStandAloneNetworknode,
                                                                                       localStandAloneRemoteScadaHost, localStandAloneTag)
                    If network_node_remote_scada_host_and_tag <> "" Then

                        If DictOfStandAlone_Node_RemoteSCADA_Tag_And_ProcessingType.ContainsKey(network_node_remote_scada_host_and_tag) Then
                            currStand_Node_RemoteSCADA_Tag_And_ProcessingType =
                            DirectCast(DictOfStandAlone_Node_RemoteSCADA_Tag_And_ProcessingType(network_node_remote_scada_host_and_tag),
                                       ClassNetworkNodeWithTagsAndHistoryStatProcessing)
                        Else
                            currStand_Node_RemoteSCADA_Tag_And_ProcessingType =
                                New ClassNetworkNodeWithTagsAndHistoryStatProcessing(localStandAloneNetworknode, localStandAloneRemoteScadaHost)
                            DictOfStandAlone_Node_RemoteSCADA_Tag_And_ProcessingType.Add(network_node_remote_scada_host_and_tag, currStand_Node_RemoteSCADA_Tag_And_ProcessingType)
                        End If

                        ' Tag and stat entry are appended as a pair. Within a group, index i of
                        ' ListOfTags and index i of ListOfStatProcessing therefore always describe
                        ' the same tag.
                        currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfTags.Add(localStandAloneTag)
                        ' The stat entry is taken by the tag's input position, so tags dropped
                        ' for an empty key still use up their stat entry.
                        currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfStatProcessing.Add(HistoryStatProcessingStrings(cnttag))

                    End If

                Next

                For Each kv As KeyValuePair(Of String, Object) In DictOfStandAlone_Node_RemoteSCADA_Tag_And_ProcessingType

                    currStand_Node_RemoteSCADA_Tag_And_ProcessingType = DirectCast(kv.Value, ClassNetworkNodeWithTagsAndHistoryStatProcessing)

                    ' Only the local group with no remote host checks the licence and runs the
                    ' in-process request. Every other group goes through the node status
                    ' table.
                    If currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode = "localhost" And currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName = "" Then

                        ' As in the refresh branch, the usage record is made before the licence is
                        ' tested, so it is written even when the history request is then refused.
                        UsageLedger.RecordFirstSeen("WebTrend", "license-check-OASWebComm-statproc")
                        If OASLicense.WebTrend_License Then

                            Dim localbStatTypes() As Integer
                            ' The integer stat array has one element per tag in this group, so
                            ' position i lines up with the i-th tag handed to
                            ' RequestHistoryWithJustTagNames.
                            ReDim localbStatTypes(currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfStatProcessing.Count - 1)
                            ' Example: stat entries {"max", "Foo", "LastSample"} become the codes
                            ' {1, 0, 3}. "Foo" falls to the Case Else default.
                            For cntst = 0 To currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfStatProcessing.Count - 1

                                ' The comparison is on the upper-cased text, so "max" and
                                ' "MAX" match. Any unrecognised text is sent as 0, the same as
                                ' AVG.
                                Select Case currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfStatProcessing(cntst).ToUpper
                                    Case "AVG"
                                        localbStatTypes(cntst) = 0
                                    Case "MAX"
                                        localbStatTypes(cntst) = 1
                                    Case "MIN"
                                        localbStatTypes(cntst) = 2
                                    Case "LASTSAMPLE"
                                        localbStatTypes(cntst) = 3
                                    Case Else
                                        localbStatTypes(cntst) = 0
                                End Select

                            Next

                            Dim ppw As String
                            ppw = localEncrPassword
                            If InitCall Then
                                ppw = BrilaRel.ABFunctions.ComputeABAsString(localUserName, ppw)
                            End If
                            ' The local call receives the caller's chart GUID without any node
                            ' suffix, this request's matching index, whether history tags were
                            ' chosen, the final ReturnAllDataWithTimes value and the mapped stat
                            ' codes. No Try surrounds it, so an exception it raises leaves
                            ' GetWebTrendData.
                            OASTrends.RequestHistoryWithJustTagNames(localUserName, ppw,
                                                       localChartInstanceGUID, currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfTags.ToArray,
                                                       HistoryStartDate, HistoryEndDate, localHistoryMatchingIndex,
                                                       NodeWithHistoryTags, ReturnAllDataWithTimes, localbStatTypes, False)
                        Else

                            If OASLogs.m_LogTransactionsReadDB Then
                                OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, "*** GetWebTrendData.HistoryRequest: OPC Web Trend License is not in service.")
                            End If
                            ' This text differs from the RefreshAllData licence message, and
                            ' callers matching on it must use this form.
                            localStandAloneReturnString = "OPC Web Trend License is not in service."

                        End If

                    Else

                        network_node_remote_scada_host_and_tag = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode & "_RemoteSCADAHost_" &
                            currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName

                        ' The status table and key format are shared with the refresh and read
                        ' paths. A node first seen in a history request therefore gets the entry
                        ' that later NewData calls use for their refresh flag and wait count.
                        SyncLock m_NetworkNodesForWebTrend
                            If m_NetworkNodesForWebTrend.ContainsKey(network_node_remote_scada_host_and_tag) Then
                                nodestatus = DirectCast(m_NetworkNodesForWebTrend(network_node_remote_scada_host_and_tag), ClassNetworkNodeStatus)
                            Else
                                nodestatus = New ClassNetworkNodeStatus(network_node_remote_scada_host_and_tag, currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode,
                                currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName)
                                m_NetworkNodesForWebTrend.Add(network_node_remote_scada_host_and_tag, nodestatus)
                            End If
                        End SyncLock

                        ' The remote log name adds the node suffix, so each node gets its own
                        ' log beside the chart's.
                        If OASLogs.m_LogTransactionsReadDB Then
                            ' The per-node log name is the ReadDB prefix plus the same chart GUID,
                            ' node and host joined by underscores that name the per-node chart
                            ' instance.
                            OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode &
                                    "_" & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName, "GetWebTrendData.HistoryRequest: NetworkNode: " & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode)
                        End If

                        If nodestatus.VersionNumber > 0 Then

                            ' Protocol selection repeats the refresh branch. Versions from 300 up
                            ' get a protobuf packet, 1 to 299 get the legacy array, and 0 or below
                            ' get no call and the generic failure text.
                            If nodestatus.VersionNumber >= 300 Then

                                Try

                                    Dim ms = New MemoryStream
                                    Dim x = New Get_Web_Trend_Data
                                    ' Version 4 tells the receiver the history fields
                                    ' (HistoryTagNames, ReturnAllDataWithTimes,
                                    ' HistoryStatProcessing) are filled. Version 1 messages
                                    ' leave them out.
                                    x.Version = 4
                                    If nodestatus.VersionNumber < 311 Then
                                        x.UserName = localUserName
                                        x.EncryptedPassword = localEncrPassword
                                    Else
                                        If currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName <> "" Then
                                            x.UserName = ""
                                            x.EncryptedPassword = ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                                        End If
                                    End If
                                    x.RequestType = RequestType
                                    x.ChartInstanceGUID = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode &
                                        "_" & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName
                                    x.SampleRate = localSampleRate
                                    x.TimeFrame = localTimeFrame
                                    x.TagNames = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfTags.ToArray
                                    x.HistoryStartDate = HistoryStartDate
                                    x.HistoryEndDate = HistoryEndDate
                                    ' TagNames holds only this node's tags, while
                                    ' HistoryTagNames is the caller's whole array, sent to
                                    ' every node.
                                    x.HistoryTagNames = localHistoryTags
                                    ' This carries the value after the
                                    ' WEBTrendHistoryReturnAllValues override at entry. A node may
                                    ' therefore be asked for timed data even when the caller did
                                    ' not request it.
                                    x.ReturnAllDataWithTimes = ReturnAllDataWithTimes
                                    ' Only this group's stat entries are sent. They were padded
                                    ' with Avg before grouping and line up with TagNames by
                                    ' position.
                                    x.HistoryStatProcessing = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfStatProcessing.ToArray
                                    ProtoBuf.Serializer.Serialize(Of Get_Web_Trend_Data)(ms, x)
                                    Dim workbytes() As Byte = ms.ToArray

                                    Dim msp = New MemoryStream
                                    Dim p = New OASPacket
                                    If currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName <> "" Then
                                        p.Version = 2
                                        p.LDCMode = 1
                                        p.LDCHost = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName
                                    Else
                                        p.Version = 1
                                    End If
                                    p.CommandNumber = 31
                                    p.DataAsBytes = workbytes
                                    ProtoBuf.Serializer.Serialize(Of OASPacket)(msp, p)
                                    Dim workBytes2() As Byte = msp.ToArray

                                    Dim result() As Byte
                                    If currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode = "localhost" Then
                                        ' As in the refresh branch, a "localhost" group here
                                        ' always has a remote host and is served in-process, with
                                        ' the caller's credentials passed as arguments alongside
                                        ' the packet.
                                        result = OASNetwork.SecureWCFOPCSystems(workBytes2, True, False, True, localUserName, localEncrPassword, "")
                                    Else
                                        SyncLock nodestatus.LockList
                                            result = nodestatus.OPCWCF.SecureBrilaRel(workBytes2, localUserName, localEncrPassword, currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName <> "")
                                        End SyncLock
                                    End If

                                    ' As in the refresh branch, a Nothing or undecodable reply
                                    ' throws into the Catch below and is reported with the generic
                                    ' text, not the exception's message.
                                    Dim msr = New MemoryStream(result)
                                    Dim rhr = ProtoBuf.Serializer.Deserialize(Of Get_Web_Trend_Data_Result)(msr)

                                    ' A successful history request does not change
                                    ' NeedsWebTrendRefresh or WaitGetWebTrendDataCount.
                                    If rhr.Success = False Then
                                        ' The node's error text replaces any error recorded for an
                                        ' earlier group, so only the last failing group reaches
                                        ' the caller.
                                        localStandAloneReturnString = rhr.ErrorString
                                    End If

                                Catch ex As Exception
                                    ' History failures reuse the refresh failure text, so the
                                    ' message alone does not tell which request failed.
                                    localStandAloneReturnString = "Network Node: " & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode & " RemoteSCADAHostingNode: " &
                                        currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName & " RefreshAllData failed"
                                End Try
                            Else

                                Dim workmessage(2) As Object
                                If currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName = "" Then
                                    workmessage(0) = NetworkDestination.Networknode
                                    workmessage(1) = "GetWebTrendData"

                                    ' The legacy version 4 message has 13 parameters, the
                                    ' refresh message's 10 plus history tags, the return-all
                                    ' flag and stat processing. The order must match what the
                                    ' receiving node reads.
                                    Dim messageparameters(12) As Object
                                    ' Element 0 is 4 here, against 1 in the refresh form. It tells
                                    ' the receiver that elements 10 to 12 are present.
                                    messageparameters(0) = 4
                                    messageparameters(1) = localUserName
                                    messageparameters(2) = localEncrPassword
                                    messageparameters(3) = RequestType
                                    messageparameters(4) = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode &
                                        "_" & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName
                                    messageparameters(5) = localSampleRate
                                    messageparameters(6) = localTimeFrame
                                    messageparameters(7) = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfTags.ToArray
                                    messageparameters(8) = HistoryStartDate
                                    messageparameters(9) = HistoryEndDate
                                    ' Element 10 is the caller's full history tag array, possibly
                                    ' Nothing, while element 7 holds only this group's tags.
                                    messageparameters(10) = localHistoryTags
                                    messageparameters(11) = ReturnAllDataWithTimes
                                    messageparameters(12) = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfStatProcessing.ToArray

                                    workmessage(2) = messageparameters

                                Else
                                    ReDim workmessage(5)
                                    workmessage(0) = NetworkDestination.RemoteSCADAHost
                                    workmessage(1) = 1
                                    workmessage(2) = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName
                                    workmessage(3) = ""
                                    workmessage(4) = "GetWebTrendData"

                                    Dim messageparameters(12) As Object
                                    messageparameters(0) = 4
                                    messageparameters(1) = localUserName
                                    messageparameters(2) = localEncrPassword
                                    messageparameters(3) = RequestType
                                    messageparameters(4) = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode &
                                        "_" & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName
                                    messageparameters(5) = localSampleRate
                                    messageparameters(6) = localTimeFrame
                                    messageparameters(7) = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfTags.ToArray
                                    messageparameters(8) = HistoryStartDate
                                    messageparameters(9) = HistoryEndDate
                                    messageparameters(10) = localHistoryTags
                                    messageparameters(11) = ReturnAllDataWithTimes
                                    messageparameters(12) = currStand_Node_RemoteSCADA_Tag_And_ProcessingType.ListOfStatProcessing.ToArray

                                    workmessage(5) = messageparameters

                                End If
                                Dim rhd() As Object

                                Try
                                    If currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode = "localhost" Then
                                        rhd = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(workmessage), False, False, False, "", "", ""))
                                    Else
                                        SyncLock nodestatus.LockList
                                            rhd = ClassByteConvert.FromByte(nodestatus.OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(workmessage)))
                                        End SyncLock
                                    End If

                                Catch
                                    rhd = Nothing
                                End Try

                                ' As in the refresh branch, a transport failure or an empty reply
                                ' yields the generic text. A status other than "Success" is
                                ' reported with the node's own status text after the prefix.
                                If rhd Is Nothing Then
                                    localStandAloneReturnString = "Network Node: " & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode & " RemoteSCADAHostingNode: " &
                                        currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName & " RefreshAllData failed"
                                Else
                                    If CStr(rhd(5)) <> "Success" Then
                                        localStandAloneReturnString = "Network Node: " & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode & " RemoteSCADAHostingNode: " &
                                            currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName & " " & CStr(rhd(5))
                                    End If
                                End If

                            End If
                        Else
                            localStandAloneReturnString = "Network Node: " & currStand_Node_RemoteSCADA_Tag_And_ProcessingType.NetworkNode & " RemoteSCADAHostingNode: " &
                                currStand_Node_RemoteSCADA_Tag_And_ProcessingType.RemoteSCADAHostName & " RefreshAllData failed"
                        End If
                    End If
                Next

                ' Holds the last error recorded across all groups. Empty means every group
                ' succeeded, or that no group existed at all.
                Dim work_node_status_message As String = localStandAloneReturnString

                ' Like RefreshAllData, success means no group set an error string.
                If UseProtobuf Then
                    Dim wd2 As New BrilaRel.Get_Web_Trend_Data_Result
                    If work_node_status_message = "" Then
                        wd2.Success = True
                        ' Success and failure both go to the chart's ReadDB log. Failures start
                        ' with "***", like the licence refusal above.
                        If OASLogs.m_LogTransactionsReadDB Then
                            OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, "GetWebTrendData.HistoryRequest returned with success.")
                        End If
                    Else
                        wd2.ErrorString = work_node_status_message
                        If OASLogs.m_LogTransactionsReadDB Then
                            OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, "*** GetWebTrendData.HistoryRequest returned with errors: " & work_node_status_message)
                        End If
                    End If
                    GetWebTrendData = wd2
                    Return GetWebTrendData
                Else
                    If work_node_status_message = "" Then
                        ret(0) = 0
                        ret(5) = "Success"
                        If OASLogs.m_LogTransactionsReadDB Then
                            OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, "GetWebTrendData.HistoryRequest returned with success.")
                        End If
                    Else
                        If OASLogs.m_LogTransactionsReadDB Then
                            OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, "*** GetWebTrendData.HistoryRequest returned with errors: " & work_node_status_message)
                        End If
                        ret(5) = work_node_status_message
                    End If
                    GetWebTrendData = ret
                    Return GetWebTrendData
                End If

            Case "NewData", "HistoryData"
                ' get a list of the networknodes and remotescadahosts, then a list of the tags in each of those,
                ' and loop through each network node and remote scada host

                Dim WriteToTransactionFileOrTrending_hd As Boolean = False
                ' cntrunning marks how far row parsing has got. It is reported as "Error
                ' Index" by the outer Catch to show the step that threw.
                Dim cntrunning As Integer = 0
                ' Created only for HistoryData with ReadDB logging on. For NewData it is never
                ' assigned, so every use below tests WriteToTransactionFileOrTrending_hd first.
                Dim hd_sw As StringBuilder
                ' The Try covers validation, grouping, every node read, row parsing and result
                ' assembly. Any exception not caught by an inner handler ends in the single Catch
                ' at the end, which puts the message in ret(5).
                Try

                    Dim localTimeSpan As TimeSpan
                    Dim localConvertedDate As DateTime
                    ' isHistoryData is True exactly when RequestType is "HistoryData". It selects
                    ' the history row layout, with names from index 12 and format 3 only, instead
                    ' of the live layout.
                    Dim isHistoryData As Boolean = False
                    ' HistoryDataToGet starts True only when the chart GUID is not yet registered
                    ' for history. The group scan further down can clear it again.
                    Dim HistoryDataToGet As Boolean = False
                    If RequestType = "HistoryData" Then
                        If OASLogs.m_LogTransactionsReadDB Then
                            WriteToTransactionFileOrTrending_hd = True
                            hd_sw = New StringBuilder
                        End If
                        ' HistoryData for a chart GUID not yet in
                        ' m_colHistoryChartInstanceGUIDs first has to start the history
                        ' request.
                        SyncLock OASTrends.m_colHistoryChartInstanceGUIDs
                            ' Only membership of the caller's plain chart GUID is tested, once,
                            ' before any group is read. Later changes to the collection during
                            ' this call do not change the decision.
                            If Not OASTrends.m_colHistoryChartInstanceGUIDs.ContainsKey(localChartInstanceGUID) Then
                                HistoryDataToGet = True
                            End If
                        End SyncLock
                        isHistoryData = True
                    End If

                    If localTagNames Is Nothing And localHistoryTags Is Nothing Then
                        If Not UseProtobuf Then
                            ret(5) = "No tags or history tags were specified."
                        End If
                        GetWebTrendData = ret
                        Return GetWebTrendData
                    End If

                    ' History tag selection works exactly as in HistoryRequest, so both request
                    ' types build the same groups from the same inputs.
                    Dim NodeWithHistoryTags As Boolean = False
                    If localHistoryTags IsNot Nothing AndAlso localHistoryTags.GetLength(0) > 0 Then
                        For Each s In localHistoryTags
                            If s <> "" Then
                                NodeWithHistoryTags = True
                                Exit For
                            End If
                        Next
                    End If

                    Dim Num_Of_Tag_Names As Integer
                    If NodeWithHistoryTags Then
                        Num_Of_Tag_Names = localHistoryTags.GetLength(0)
                    ElseIf localTagNames IsNot Nothing Then
                        Num_Of_Tag_Names = localTagNames.GetLength(0)
                    End If
                    ' Groups are keyed by the parsed key. Value and time lists are keyed by group
                    ' key & "_" & tag, which the final assembly rebuilds for each input position.
                    Dim DictOfStandAlone_Node_RemoteSCADA_Tag As New Dictionary(Of String, Object)
                    Dim DictOfListOfValues As New Dictionary(Of String, Object)
                    Dim DictOfListOfTimes As New Dictionary(Of String, Object)
                    Dim ListOfHistoryErrors As New List(Of Object)
                    ' The largest per-group value count seen. It becomes ret(0) and the length
                    ' that every value and time list is padded to.
                    Dim overallTotalNumberOfValues As Integer = 0
                    Dim currStand_Node_RemoteSCADA_Tag As ClassNetworkNodeWithTags
                    Dim localStandAloneNetworknode, localStandAloneRemoteScadaHost, localStandAloneTag As String
                    Dim network_node_remote_scada_host_and_tag As String
                    Dim localValueList As List(Of String)
                    Dim localTimeList As List(Of Double)

                    For cnttag = 0 To Num_Of_Tag_Names - 1

                        Dim valueoftag As String
                        If NodeWithHistoryTags Then
                            valueoftag = localHistoryTags(cnttag)
                        Else
                            valueoftag = localTagNames(cnttag)
                        End If

                        ' Unlike HistoryRequest, no stat processing entry is taken per tag here.
                        ' The read path only needs the node, the host and the tag part.
                        network_node_remote_scada_host_and_tag = ModuleCommon_Utils.GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(valueoftag, localStandAloneNetworknode, localStandAloneRemoteScadaHost, localStandAloneTag)
                        If network_node_remote_scada_host_and_tag <> "" Then

                            If DictOfStandAlone_Node_RemoteSCADA_Tag.ContainsKey(network_node_remote_scada_host_and_tag) Then
                                currStand_Node_RemoteSCADA_Tag =
                                DirectCast(DictOfStandAlone_Node_RemoteSCADA_Tag(network_node_remote_scada_host_and_tag), ClassNetworkNodeWithTags)
                            Else
                                currStand_Node_RemoteSCADA_Tag =
                                    New ClassNetworkNodeWithTags(localStandAloneNetworknode, localStandAloneRemoteScadaHost)
                                DictOfStandAlone_Node_RemoteSCADA_Tag.Add(network_node_remote_scada_host_and_tag, currStand_Node_RemoteSCADA_Tag)
                            End If

                            ' One entry is recorded per input tag position, including ("", "")
                            ' for tags that parse to no key. The output pen lists are built
                            ' from this list, so pen i in the result always matches input tag
                            ' i, whatever group it was read from.
                            ListOfHistoryErrors.Add(New ClassStringAndString(network_node_remote_scada_host_and_tag, localStandAloneTag))
                            currStand_Node_RemoteSCADA_Tag.ListOfTags.Add(localStandAloneTag)

                        Else

                            ListOfHistoryErrors.Add(New ClassStringAndString("", ""))
                        End If

                    Next

                    If RequestType = "HistoryData" Then
                        ' The automatic HistoryRequest is made only when every group is local.
                        ' A single remote group clears HistoryDataToGet, and the read goes
                        ' ahead.
                        If HistoryDataToGet Then
                            For Each kv2 As KeyValuePair(Of String, Object) In DictOfStandAlone_Node_RemoteSCADA_Tag
                                currStand_Node_RemoteSCADA_Tag = DirectCast(kv2.Value, ClassNetworkNodeWithTags)
                                If Not (currStand_Node_RemoteSCADA_Tag.NetworkNode = "localhost" And currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName = "") Then
                                    HistoryDataToGet = False
                                    Exit For
                                End If
                            Next
                        End If

                        ' The HistoryData log is started here. The row details parsed below are
                        ' appended to the same builder, which is written either at the end or in
                        ' the Catch.
                        If WriteToTransactionFileOrTrending_hd Then
                            hd_sw.AppendLine("GetWebTrendData.HistoryData:")
                            hd_sw.Append(" ChartInstanceGUID: ")
                            hd_sw.AppendLine(localChartInstanceGUID)
                            ' This note is logged only when the nested HistoryRequest below will
                            ' actually run, that is, after the remote group scan has left the flag
                            ' set.
                            If HistoryDataToGet Then
                                hd_sw.AppendLine(" Chart Instance did not exist and HistoryRequest was called")
                            End If
                            hd_sw.Append(" SampleRate: ")
                            hd_sw.AppendLine(localSampleRate.ToString)
                            hd_sw.Append(" TimeFrame: ")
                            hd_sw.AppendLine(localTimeFrame.ToString)
                            If localTagNames Is Nothing Then
                                hd_sw.AppendLine(" Tag Names are null")
                            Else
                                hd_sw.AppendLine(" Tag Names:")
                                For Each s In localTagNames
                                    If s <> "" Then
                                        hd_sw.Append("  ")
                                        hd_sw.AppendLine(s)
                                    End If
                                Next
                            End If
                            If localHistoryTags Is Nothing Then
                                hd_sw.AppendLine(" History Tags are null")
                            Else
                                hd_sw.AppendLine(" History Tags:")
                                For Each s In localHistoryTags
                                    If s <> "" Then
                                        hd_sw.Append("  ")
                                        hd_sw.AppendLine(s)
                                    End If
                                Next
                            End If
                            hd_sw.Append(" HistoryStartDate: ")
                            hd_sw.AppendLine(HistoryStartDate.ToString("yyyy-MM-dd HH:mm:ss"))
                            hd_sw.Append(" HistoryEndDate: ")
                            hd_sw.AppendLine(HistoryEndDate.ToString("yyyy-MM-dd HH:mm:ss"))
                            hd_sw.Append(" ReturnAllDataWithTimes: ")
                            hd_sw.AppendLine(ReturnAllDataWithTimes.ToString)
                            If HistoryStatProcessingStrings Is Nothing Then
                                hd_sw.AppendLine(" History Stat Processing is null")
                            Else
                                hd_sw.AppendLine(" History Stat Processing:")
                                For Each s In HistoryStatProcessingStrings
                                    hd_sw.Append("  ")
                                    hd_sw.AppendLine(s)
                                Next
                            End If
                        End If

                        ' The nested HistoryRequest result is discarded. The caller is told
                        ' history is not ready yet and is expected to call HistoryData again.
                        If HistoryDataToGet Then

                            ' The nested call passes FromNetworkCall False and the same InitCall,
                            ' so it applies the same password handling. Passing a possibly Nothing
                            ' stat array lets it pad that array with Avg itself. It also draws a
                            ' new history matching index.
                            GetWebTrendData(localUserName, localEncrPassword, "HistoryRequest",
                                   localChartInstanceGUID, localSampleRate,
                                   localTimeFrame, localTagNames,
                                   localHistoryTags, HistoryStartDate, HistoryEndDate,
                                   ReturnAllDataWithTimes, HistoryStatProcessingStrings,
                                   UseProtobuf, InitCall, False)

                            ' Whatever the nested call reported, the caller receives the same "not
                            ' yet available" text. It must poll HistoryData again to get values.
                            If UseProtobuf Then
                                Dim wd2 As New BrilaRel.Get_Web_Trend_Data_Result
                                wd2.ErrorString = "History data not yet available."
                                GetWebTrendData = wd2
                                Return GetWebTrendData
                            Else
                                ret(5) = "History data not yet available."
                                GetWebTrendData = ret
                                Return GetWebTrendData
                            End If

                        End If
                    End If

                    ' These dates, the interval count and the point cap live outside the group
                    ' loop. Values set while reading one group therefore carry into the next and
                    ' into the final ret slots.
                    Dim localFirstDate As DateTime
                    Dim localLastDate As DateTime
                    Dim overallFirstDate As DateTime
                    Dim overallLastDate As DateTime
                    Dim localNumOfTimeIntervals As Integer
                    Dim localMaxNumberOfValues As Integer

                    ' Groups are read one after another, and each fills its own per-group value
                    ' and time lists before they are merged into the overall dictionaries.
                    For Each kv As KeyValuePair(Of String, Object) In DictOfStandAlone_Node_RemoteSCADA_Tag
                        currStand_Node_RemoteSCADA_Tag = DirectCast(kv.Value, ClassNetworkNodeWithTags)
                        currStand_Node_RemoteSCADA_Tag = DirectCast(kv.Value, ClassNetworkNodeWithTags)

                        Dim megasDatas() As Object
                        ' The plain local group is read in-process with the caller's unsuffixed
                        ' chart GUID, the same GUID the local refresh call is given. Remote groups
                        ' are read by their per-node GUID instead.
                        If (currStand_Node_RemoteSCADA_Tag.NetworkNode = "localhost" And currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName = "") Then

                            UsageLedger.RecordFirstSeen("WebTrend", "license-check-OASWebComm-update")
                            If OASLicense.WebTrend_License Then

                                Dim chartInstanceMissing As Boolean = False

                                ' Only NewData recreates a missing local chart instance.
                                ' HistoryData relies on the HistoryRequest triggered through
                                ' HistoryDataToGet instead.
                                If RequestType = "NewData" Then
                                    SyncLock OASTrends.TrendDataForCharts.m_colChartInstanceGUIDs
                                        If Not OASTrends.TrendDataForCharts.m_colChartInstanceGUIDs.ContainsKey(localChartInstanceGUID) Then
                                            chartInstanceMissing = True
                                        End If
                                    End SyncLock
                                End If

                                ' chartInstanceMissing can only be True for NewData. For
                                ' HistoryData the local group goes straight to the read.
                                If chartInstanceMissing Then
                                    Dim ppw As String
                                    ppw = localEncrPassword
                                    If InitCall Then
                                        ppw = BrilaRel.ABFunctions.ComputeABAsString(localUserName, ppw)
                                    End If
                                    ' The refresh repeats the RefreshAllData local call, including
                                    ' the factor of 1000 and the InitCall password handling. It
                                    ' sends only this group's tags.
                                    OASTrends.SecureSyncRefreshChartData(localUserName, ppw,
                                                       localChartInstanceGUID, localSampleRate * 1000, localTimeFrame * 1000,
                                                       currStand_Node_RemoteSCADA_Tag.ListOfTags.ToArray, eVer.ver2)

                                    Dim chartInstanceFound As Boolean = False
                                    Dim waitCount As Integer = 0
                                    ' Waits for the refresh to register the chart instance,
                                    ' checking before each 100 ms sleep. The loop exits after
                                    ' the 51st sleep, so it waits about 5.1 seconds at most,
                                    ' and at least 100 ms even when the instance is found on
                                    ' the first check. SyncGetChartData is called whether or
                                    ' not the instance appeared.
                                    Do Until chartInstanceFound
                                        SyncLock OASTrends.TrendDataForCharts.m_colChartInstanceGUIDs
                                            If OASTrends.TrendDataForCharts.m_colChartInstanceGUIDs.ContainsKey(localChartInstanceGUID) Then
                                                chartInstanceFound = True
                                            End If
                                        End SyncLock
                                        System.Threading.Thread.Sleep(100)
                                        waitCount += 1
                                        If waitCount > 50 Then Exit Do
                                    Loop

                                End If

                                ' The read happens even when the wait above timed out. Without
                                ' a licence megasDatas is not assigned here.
                                megasDatas = DirectCast(OASTrends.SyncGetChartData(localChartInstanceGUID, localSampleRate, localTimeFrame, True, False), Object())

                            End If

                        Else

                            ' Same status key and table as RefreshAllData. The refresh flag and
                            ' wait count left there decide whether this group is read in this
                            ' call.
                            network_node_remote_scada_host_and_tag = currStand_Node_RemoteSCADA_Tag.NetworkNode & "_RemoteSCADAHost_" & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName

                            SyncLock m_NetworkNodesForWebTrend
                                If m_NetworkNodesForWebTrend.ContainsKey(network_node_remote_scada_host_and_tag) Then
                                    nodestatus = DirectCast(m_NetworkNodesForWebTrend(network_node_remote_scada_host_and_tag), ClassNetworkNodeStatus)
                                Else
                                    nodestatus = New ClassNetworkNodeStatus(network_node_remote_scada_host_and_tag, currStand_Node_RemoteSCADA_Tag.NetworkNode, currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName)
                                    m_NetworkNodesForWebTrend.Add(network_node_remote_scada_host_and_tag, nodestatus)
                                End If
                            End SyncLock

                            If nodestatus.VersionNumber > 0 Then

                                If nodestatus.VersionNumber >= 300 Then

                                    ' Everything for a protobuf node sits in this Try: the forced
                                    ' refresh, the wait count check, the read and the row
                                    ' conversion. An exception leaves megasDatas Nothing for the
                                    ' group instead of failing the whole request.
                                    Try
                                        ' A node flagged for refresh is sent RefreshAllData
                                        ' for this chart and group, and no data is read from
                                        ' it in the same call. A failed refresh leaves
                                        ' NeedsWebTrendRefresh set, so the next call tries
                                        ' again. The failure text is not added to the result.
                                        If nodestatus.NeedsWebTrendRefresh Then

                                            If nodestatus.VersionNumber > 0 Then

                                                If nodestatus.VersionNumber >= 300 Then
                                                    Try
                                                        Dim ms = New MemoryStream
                                                        Dim x = New Get_Web_Trend_Data
                                                        ' The forced refresh always sends request type
                                                        ' RefreshAllData in a version 1 message, whatever
                                                        ' this call's RequestType is. A flagged node is
                                                        ' therefore refreshed for HistoryData calls as well.
                                                        x.Version = 1
                                                        If nodestatus.VersionNumber < 311 Then
                                                            x.UserName = localUserName
                                                            x.EncryptedPassword = localEncrPassword
                                                        Else
                                                            If currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName <> "" Then
                                                                x.UserName = ""
                                                                x.EncryptedPassword = ABFunctions.ComputeABAsString(localUserName, localEncrPassword)
                                                            End If
                                                        End If
                                                        x.RequestType = "RefreshAllData"
                                                        x.ChartInstanceGUID = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag.NetworkNode &
                                                    "_" & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                                        x.SampleRate = localSampleRate
                                                        x.TimeFrame = localTimeFrame
                                                        x.TagNames = currStand_Node_RemoteSCADA_Tag.ListOfTags.ToArray
                                                        x.HistoryStartDate = HistoryStartDate
                                                        x.HistoryEndDate = HistoryEndDate
                                                        ProtoBuf.Serializer.Serialize(Of Get_Web_Trend_Data)(ms, x)
                                                        Dim workbytes() As Byte = ms.ToArray

                                                        Dim msp = New MemoryStream
                                                        Dim p = New OASPacket
                                                        If currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName <> "" Then
                                                            p.Version = 2
                                                            p.LDCMode = 1
                                                            p.LDCHost = currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                                        Else
                                                            p.Version = 1
                                                        End If
                                                        p.CommandNumber = 31
                                                        p.DataAsBytes = workbytes
                                                        ProtoBuf.Serializer.Serialize(Of OASPacket)(msp, p)
                                                        Dim workBytes2() As Byte = msp.ToArray

                                                        Dim result() As Byte
                                                        If currStand_Node_RemoteSCADA_Tag.NetworkNode = "localhost" Then
                                                            result = OASNetwork.SecureWCFOPCSystems(workBytes2, True, False, True, localUserName, localEncrPassword, "")
                                                        Else
                                                            SyncLock nodestatus.LockList
                                                                result = nodestatus.OPCWCF.SecureBrilaRel(workBytes2, localUserName, localEncrPassword, currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName <> "")
                                                            End SyncLock
                                                        End If

                                                        Dim msr = New MemoryStream(result)
                                                        Dim rhr = ProtoBuf.Serializer.Deserialize(Of Get_Web_Trend_Data_Result)(msr)

                                                        If rhr.Success = False Then
                                                            Dim networknodestatusmessage = rhr.ErrorString
                                                        Else
                                                            ' Only a successful refresh clears the flag and
                                                            ' starts the 20-call wait before data is read again.
                                                            nodestatus.NeedsWebTrendRefresh = False
                                                            'allow 20 calls before data is requested from this node again
                                                            nodestatus.WaitGetWebTrendDataCount = 20
                                                        End If

                                                    Catch ex As Exception
                                                        Dim networknodestatusmessage = "Network Node: " & currStand_Node_RemoteSCADA_Tag.NetworkNode & " RemoteSCADAHostingNode: " &
                                                    currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName & " RefreshAllData failed"
                                                    End Try
                                                Else

                                                    Dim workmessage(2) As Object
                                                    If currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName = "" Then
                                                        workmessage(0) = NetworkDestination.Networknode
                                                        workmessage(1) = "GetWebTrendData"

                                                        Dim messageparameters(9) As Object
                                                        messageparameters(0) = 1
                                                        messageparameters(1) = localUserName
                                                        messageparameters(2) = localEncrPassword
                                                        messageparameters(3) = "RefreshAllData"
                                                        messageparameters(4) = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag.NetworkNode &
                                                    "_" & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                                        messageparameters(5) = localSampleRate
                                                        messageparameters(6) = localTimeFrame
                                                        messageparameters(7) = currStand_Node_RemoteSCADA_Tag.ListOfTags.ToArray
                                                        messageparameters(8) = HistoryStartDate
                                                        messageparameters(9) = HistoryEndDate

                                                        workmessage(2) = messageparameters

                                                    Else
                                                        ReDim workmessage(5)
                                                        workmessage(0) = NetworkDestination.RemoteSCADAHost
                                                        workmessage(1) = 1
                                                        workmessage(2) = currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                                        workmessage(3) = ""
                                                        workmessage(4) = "GetWebTrendData"

                                                        Dim messageparameters(9) As Object
                                                        messageparameters(0) = 1
                                                        messageparameters(1) = localUserName
                                                        messageparameters(2) = localEncrPassword
                                                        messageparameters(3) = "RefreshAllData"
                                                        messageparameters(4) = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag.NetworkNode &
                                                    "_" & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                                        messageparameters(5) = localSampleRate
                                                        messageparameters(6) = localTimeFrame
                                                        messageparameters(7) = currStand_Node_RemoteSCADA_Tag.ListOfTags.ToArray
                                                        messageparameters(8) = HistoryStartDate
                                                        messageparameters(9) = HistoryEndDate

                                                        workmessage(5) = messageparameters

                                                    End If
                                                    Dim rhd() As Object

                                                    Try
                                                        If currStand_Node_RemoteSCADA_Tag.NetworkNode = "localhost" Then
                                                            rhd = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(workmessage), False, False, False, "", "", ""))
                                                        Else
                                                            SyncLock nodestatus.LockList
                                                                rhd = ClassByteConvert.FromByte(nodestatus.OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(workmessage)))
                                                            End SyncLock
                                                        End If

                                                    Catch
                                                        rhd = Nothing
                                                    End Try

                                                    If rhd Is Nothing Then
                                                        Dim networknodestatusmessage = "Network Node: " & currStand_Node_RemoteSCADA_Tag.NetworkNode & " RemoteSCADAHostingNode: " &
                                                    currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName & " RefreshAllData failed"
                                                    Else
                                                        If CStr(rhd(5)) <> "Success" Then
                                                            Dim networknodestatusmessage = "Network Node: " & currStand_Node_RemoteSCADA_Tag.NetworkNode & " RemoteSCADAHostingNode: " &
                                                        currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName & " " & CStr(rhd(5))
                                                        Else
                                                            nodestatus.NeedsWebTrendRefresh = False
                                                            'allow 20 calls before data is requested from this node again
                                                            nodestatus.WaitGetWebTrendDataCount = 20
                                                        End If
                                                    End If

                                                End If
                                            Else
                                                Dim networknodestatusmessage = "Network Node: " & currStand_Node_RemoteSCADA_Tag.NetworkNode & " RemoteSCADAHostingNode: " &
                                            currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName & " RefreshAllData failed"
                                            End If

                                            ' Continue For skips the row parsing for this group.
                                            ' Its tags still receive padded values from the
                                            ' later steps because they are in the group
                                            ' dictionary.
                                            megasDatas = Nothing
                                            Continue For

                                        End If

                                        ' After a successful refresh the node is left alone
                                        ' for WaitGetWebTrendDataCount NewData calls. Example:
                                        ' with 20 set, calls 1 to 20 count it down to 0 and
                                        ' return no data for this group, and call 21 reads
                                        ' again. The RefreshAllData request type resets the
                                        ' count to 0 instead, so reads resume at once.
                                        If nodestatus.WaitGetWebTrendDataCount > 0 Then
                                            nodestatus.WaitGetWebTrendDataCount -= 1
                                            megasDatas = Nothing
                                            Continue For
                                        End If

                                        ' Version 2 of Get_Chart_Data with FromGetWebTrendData
                                        ' set addresses the per-node instance created by the
                                        ' refresh.
                                        Dim msbc = New MemoryStream
                                        Dim xbc = New BrilaRel.Get_Chart_Data
                                        xbc.Version = 2
                                        xbc.ChartInstanceGUID = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag.NetworkNode & "_" & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                        xbc.SampleRate = localSampleRate
                                        xbc.TimeFrame = localTimeFrame
                                        xbc.FromGetWebTrendData = True
                                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Get_Chart_Data)(msbc, xbc)
                                        Dim workbytes4() As Byte = msbc.ToArray

                                        Dim mspbc = New MemoryStream
                                        Dim pbc = New OASPacket
                                        If currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName <> "" Then
                                            pbc.Version = 2
                                            pbc.LDCMode = 1
                                            pbc.LDCHost = currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                        Else
                                            pbc.Version = 1
                                        End If
                                        ' The read uses a different command number from the
                                        ' refresh and history messages, which share one number
                                        ' between them.
                                        pbc.CommandNumber = 368
                                        pbc.DataAsBytes = workbytes4
                                        ProtoBuf.Serializer.Serialize(Of OASPacket)(mspbc, pbc)
                                        Dim workBytes2bc() As Byte = mspbc.ToArray

                                        Dim resultbc() As Byte
                                        If currStand_Node_RemoteSCADA_Tag.NetworkNode = "localhost" Then
                                            ' The read passes empty credentials both in-process
                                            ' and to the node client. The refresh messages above
                                            ' pass the caller's user name and encrypted password
                                            ' instead.
                                            resultbc = OASNetwork.SecureWCFOPCSystems(workBytes2bc, True, False, False, "", "", "")
                                        Else
                                            SyncLock nodestatus.LockList
                                                ' The last argument is True here even for a group
                                                ' without a remote host. In the refresh calls it
                                                ' follows whether a host is set.
                                                resultbc = nodestatus.OPCWCF.SecureBrilaRel(workBytes2bc, "", "", True)
                                            End SyncLock
                                        End If

                                        ' A Nothing reply or Success False leaves this group
                                        ' without data for this call.
                                        If resultbc Is Nothing Then
                                            megasDatas = Nothing
                                        Else
                                            Dim msrbc As New MemoryStream(resultbc)
                                            ' A reply that does not decode throws and is caught by
                                            ' the Try around this node, leaving megasDatas Nothing
                                            ' for the group.
                                            Dim rhrbc As BrilaRel.Chart_Data = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Chart_Data)(msrbc)

                                            If rhrbc.Success Then

                                                ' Converts the protobuf Chart_Data into the same
                                                ' object-array shape the legacy SyncGetChartData
                                                ' call returns, so one parser serves both. The
                                                ' layout is version, row count, one object array per
                                                ' row, and TimeStampIsUTC last from version 2 on.
                                                ' Example: 3 rows at version 2 give 6 elements. Each
                                                ' row array has one trailing slot beyond the
                                                ' received values, left Nothing.
                                                If rhrbc.Version > 0 AndAlso rhrbc.RowsOfOASValues IsNot Nothing Then

                                                    Dim cntlen As Integer = rhrbc.RowsOfOASValues.Length + 2
                                                    If rhrbc.Version >= 2 Then cntlen += 1
                                                    ' Example: 3 rows at version 1 give cntlen 5.
                                                    ' megasDatas then has indexes 0 to 4, with the rows
                                                    ' at 2 to 4 and no TimeStampIsUTC slot.
                                                    ReDim megasDatas(cntlen - 1)
                                                    megasDatas(0) = rhrbc.Version
                                                    megasDatas(1) = rhrbc.RowsOfOASValues.Length

                                                    For cnt0 = 0 To rhrbc.RowsOfOASValues.Length - 1

                                                        Dim cntleno As Integer = rhrbc.RowsOfOASValues(cnt0).OASValues.Length + 1
                                                        Dim myObjecto(cntleno - 1) As Object
                                                        For cnt1 = 0 To rhrbc.RowsOfOASValues(cnt0).OASValues.Length - 1
                                                            ' Each received value is unwrapped through GetValue
                                                            ' into the plain object the row parser reads with
                                                            ' CStr, CInt, CDate and Convert.ToString.
                                                            myObjecto(cnt1) = rhrbc.RowsOfOASValues(cnt0).OASValues(cnt1).GetValue
                                                        Next
                                                        megasDatas(cnt0 + 2) = myObjecto

                                                    Next
                                                    If rhrbc.Version >= 2 Then megasDatas(rhrbc.RowsOfOASValues.Length + 2) = rhrbc.TimeStampIsUTC

                                                End If
                                            Else
                                                megasDatas = Nothing
                                            End If
                                        End If

                                    Catch ex As Exception
                                        megasDatas = Nothing
                                    End Try

                                Else

                                    ' Nodes below version 300 are read with the legacy
                                    ' SyncGetChartData message: 2, the per-node GUID, the sample
                                    ' rate, the time frame and True. This path has no refresh flag
                                    ' or wait count check, so such nodes are read on every call.
                                    Dim workmessage(2) As Object
                                    If currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName = "" Then
                                        workmessage(0) = NetworkDestination.Networknode
                                        workmessage(1) = "SyncGetChartData"

                                        Dim messageparameters(4) As Object
                                        messageparameters(0) = 2
                                        messageparameters(1) = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag.NetworkNode & "_" & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                        messageparameters(2) = localSampleRate
                                        messageparameters(3) = localTimeFrame
                                        messageparameters(4) = True

                                        workmessage(2) = messageparameters

                                    Else
                                        ReDim workmessage(5)
                                        workmessage(0) = NetworkDestination.RemoteSCADAHost
                                        workmessage(1) = 1
                                        workmessage(2) = currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                        workmessage(3) = ""
                                        workmessage(4) = "SyncGetChartData"

                                        Dim messageparameters(4) As Object
                                        messageparameters(0) = 2
                                        messageparameters(1) = localChartInstanceGUID & "_" & currStand_Node_RemoteSCADA_Tag.NetworkNode & "_" & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName
                                        messageparameters(2) = localSampleRate
                                        messageparameters(3) = localTimeFrame
                                        messageparameters(4) = True

                                        workmessage(5) = messageparameters

                                    End If

                                    Try
                                        If currStand_Node_RemoteSCADA_Tag.NetworkNode = "localhost" Then
                                            ' The decoded reply is used directly as megasDatas. A
                                            ' legacy node's answer is parsed with the same
                                            ' version, row count and rows layout that the protobuf
                                            ' conversion above builds.
                                            megasDatas = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(workmessage), False, False, False, "", "", ""))
                                        Else
                                            SyncLock nodestatus.LockList
                                                megasDatas = ClassByteConvert.FromByte(nodestatus.OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(workmessage)))
                                            End SyncLock
                                        End If

                                    Catch
                                        ' Any transport or decoding failure leaves this group
                                        ' without data for this call and adds no error text to the
                                        ' result.
                                        megasDatas = Nothing
                                    End Try

                                End If

                            Else
                                ' A node whose VersionNumber is not above 0 is not contacted
                                ' during a read. Its group gets no lists and no error text, while
                                ' RefreshAllData reports such a node as failed.
                                megasDatas = Nothing
                            End If

                        End If

                        ' At least the version and the row count must be present before any
                        ' row is read. A group whose read returned Nothing or too few elements
                        ' contributes no lists here and is filled with blanks or last values
                        ' further down.
                        If megasDatas IsNot Nothing AndAlso megasDatas.GetLength(0) >= 2 Then

                            ' Per-group lists are keyed by the tag part alone. They are moved into
                            ' the overall dictionaries under group key & "_" & tag once every row
                            ' of the group is parsed.
                            Dim localListOfPens As New Dictionary(Of String, Object)
                            Dim localListOfTimes As New Dictionary(Of String, Object)
                            Dim localFirstTime As Boolean = True
                            ' The multiplier keeps its value across rows, but every accepted row
                            ' resets it before use, so a skipped row never affects the next one.
                            Dim localPenIndexMultiplier As Integer = 1
                            ' Row layout as read below: rowValues(1) is the number of time
                            ' intervals, (2) the data format, (3) the value count, (4) the pen
                            ' count, (5) the value offset, (6) the first date and (7) the last
                            ' date. Pen tag names start at localStartOfValues, which is 11 for
                            ' live rows and 12 for history rows. The value block follows after
                            ' localNumberOfPensInLoop * localPenIndexMultiplier further slots.
                            ' Changing either start index shifts every index computed below.
                            Dim localStartOfValues As Integer = 11
                            ' Example: with 3 pens, live pen names occupy indexes 11 to 13, and
                            ' history pen names occupy 12 to 14.
                            If isHistoryData Then
                                localStartOfValues = 12
                            End If
                            ' The largest value count among this group's accepted rows. Trimming
                            ' later lowers it to the cap, and a history placeholder can raise it
                            ' to 1.
                            Dim localTotalNumberOfValues As Integer = 0
                            ' The row count comes from element 1, and rows occupy elements 2
                            ' to count+1. A row that is Nothing is skipped. The count is
                            ' trusted, so an array shorter than count + 2 throws and ends in
                            ' the outer Catch.
                            Dim localNumberOfRows As Integer = CInt(megasDatas(1))
                            Dim localAddBlankHistoryValue As Boolean = False
                            If Not isHistoryData Then
                                ' CInt rounds half to even, so 10 / 4 = 2.5 becomes 2 points.
                                ' A SampleRate of 0 makes the division infinite, and CInt then
                                ' throws an OverflowException that lands in the outer Catch.
                                localMaxNumberOfValues = CInt(localTimeFrame / localSampleRate)
                            End If
                            ' Set when any tag in the group is trimmed. It triggers the single
                            ' first-date recalculation after all rows of the group are parsed.
                            Dim localValuesTrimmed As Boolean = False
                            cntrunning = 1
                            For cntrow = 0 To localNumberOfRows - 1
                                cntrunning = 2
                                ' DirectCast throws if an element is not an object array. That
                                ' ends the whole request in the outer Catch with Error Index 2.
                                Dim rowValues() As Object = DirectCast(megasDatas(cntrow + 2), Object())
                                cntrunning = 3
                                ' A Nothing row is skipped without touching the interval count,
                                ' the dates or any list.
                                If rowValues IsNot Nothing Then
                                    cntrunning = 4
                                    ' Overwritten for every row, so ret(3) carries the
                                    ' interval count of the last row read across all groups.
                                    localNumOfTimeIntervals = CInt(rowValues(1))
                                    cntrunning = 5
                                    Dim localDataFormat As Integer = CInt(rowValues(2))
                                    cntrunning = 6
                                    Dim skipRow As Boolean = False
                                    ' History reads accept only format 3 rows, and live reads
                                    ' accept only formats 0 and 1. Any other row is skipped
                                    ' without error, so its pens yield no values and are later
                                    ' padded.
                                    If isHistoryData Then
                                        If localDataFormat <> 3 Then
                                            skipRow = True
                                        End If
                                    ElseIf localDataFormat <> 0 And Not (localDataFormat = 1) Then
                                        skipRow = True
                                    End If
                                    If Not skipRow Then
                                        ' Format 1 places one name slot per pen before the
                                        ' values. The other accepted formats reserve three
                                        ' slots per pen, so the value block begins at pens*3
                                        ' past the names.
                                        If localDataFormat = 1 Then
                                            ' Example: format 1 with 2 pens and start 11 puts the
                                            ' value block at 11 + 2*1 = 13, while format 0 with 2
                                            ' pens puts it at 11 + 2*3 = 17.
                                            localPenIndexMultiplier = 1
                                        Else
                                            localPenIndexMultiplier = 3
                                        End If
                                        cntrunning = 7
                                        ' The value count of this row. All pens in the row share
                                        ' it, and the value loop below reads exactly this many
                                        ' samples for each tag.
                                        Dim localNumberOfValuesInLoop As Integer = CInt(rowValues(3))
                                        cntrunning = 8
                                        If localTotalNumberOfValues < localNumberOfValuesInLoop Then
                                            localTotalNumberOfValues = localNumberOfValuesInLoop
                                        End If
                                        Dim localNumberOfPensInLoop As Integer = CInt(rowValues(4))
                                        cntrunning = 9
                                        ' localAddBlankHistoryValue is raised only for
                                        ' HistoryData with ReturnAllDataWithTimes, and only
                                        ' after a usable row has been seen.
                                        If RequestType = "HistoryData" And ReturnAllDataWithTimes Then
                                            If isHistoryData And ReturnAllDataWithTimes Then
                                                localAddBlankHistoryValue = True
                                            End If
                                        End If
                                        cntrunning = 10
                                        ' Formats 1 and 3 use the stored offset unchanged as the
                                        ' first sample index, and the index still wraps past the
                                        ' value count during reading.
                                        Dim localValueOffset As Integer = CInt(rowValues(5))
                                        Dim localValueOffsetExtra As Integer
                                        ' Format 0 stores a ring of value count + 1 slots. The
                                        ' read starts 2 past the stored offset and wraps by
                                        ' subtracting value count + 1. Example: 10 values and
                                        ' stored offset 9 give 11, which is above 10, so the
                                        ' read starts at 11 - 11 = 0. The extra slot is why
                                        ' localValueOffsetExtra is 1 only for this format.
                                        If localDataFormat = 0 Then
                                            cntrunning = 11
                                            localValueOffset += 2
                                            If localValueOffset > localNumberOfValuesInLoop Then
                                                cntrunning = 12
                                                localValueOffset -= (localNumberOfValuesInLoop + 1)
                                            End If
                                            localValueOffsetExtra = 1
                                        Else
                                            localValueOffsetExtra = 0
                                        End If
                                        cntrunning = 13
                                        If WriteToTransactionFileOrTrending_hd Then
                                            hd_sw.AppendLine("localNumberOfValuesInLoop: " & localNumberOfValuesInLoop.ToString)
                                            hd_sw.AppendLine("localNumberOfPensInLoop: " & localNumberOfPensInLoop.ToString)
                                        End If
                                        ' Maps each pen name in this row to its position, which
                                        ' selects that pen's slots in the value block. Rows are
                                        ' matched by name, so a tag's position may differ from row
                                        ' to row.
                                        Dim localTagNameForPenIndexes As New Dictionary(Of String, Object)
                                        For cntpen = 0 To localNumberOfPensInLoop - 1
                                            Dim localPenTagName As String = CStr(rowValues(localStartOfValues + cntpen))
                                            If WriteToTransactionFileOrTrending_hd Then
                                                hd_sw.AppendLine("localTagNameForPenIndexes: " & localPenTagName)
                                            End If
                                            ' If a pen name appears twice in a row, the first
                                            ' position is used.
                                            If Not localTagNameForPenIndexes.ContainsKey(localPenTagName) Then
                                                localTagNameForPenIndexes.Add(localPenTagName, cntpen)
                                            End If
                                        Next
                                        cntrunning = 14
                                        ' The first date comes from the first accepted row and
                                        ' the last date from the latest accepted row. Both
                                        ' overall dates are overwritten per group, so with
                                        ' several groups the last group that had data sets
                                        ' them.
                                        If localFirstTime Then
                                            localFirstTime = False
                                            cntrunning = 15
                                            localFirstDate = CDate(rowValues(6))
                                        End If
                                        cntrunning = 16
                                        localLastDate = CDate(rowValues(7))
                                        cntrunning = 17
                                        overallLastDate = localLastDate
                                        overallFirstDate = localFirstDate
                                        ' Values are formatted with culture 1033 (en-US) so
                                        ' the decimal separator does not follow the server's
                                        ' culture.
                                        Dim localCulture As IFormatProvider = New System.Globalization.CultureInfo(1033, True)
                                        ' The loop runs over the group's tags, not over the row's
                                        ' pens. A tag missing from this row still gets its value
                                        ' and time lists created here, and later padding fills
                                        ' them.
                                        For Each localTag As String In currStand_Node_RemoteSCADA_Tag.ListOfTags
                                            Dim localListOfValues As List(Of String)
                                            Dim localListOfTimeValues As List(Of Double)
                                            If localListOfPens.ContainsKey(localTag) Then
                                                localListOfValues = DirectCast(localListOfPens(localTag), List(Of String))
                                            Else
                                                localListOfValues = New List(Of String)
                                                localListOfPens.Add(localTag, localListOfValues)
                                                If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                                    sbNetworkCalls.AppendLine("Adding blank list of values for tag " & localTag & " to localListOfPens")
                                                End If
                                            End If
                                            ' Time lists are kept per tag beside the value lists
                                            ' and grow in step with them, one time per value. The
                                            ' result relies on this to pair each value with its
                                            ' time.
                                            If localListOfTimes.ContainsKey(localTag) Then
                                                localListOfTimeValues = DirectCast(localListOfTimes(localTag), List(Of Double))
                                            Else
                                                localListOfTimeValues = New List(Of Double)
                                                localListOfTimes.Add(localTag, localListOfTimeValues)
                                            End If
                                            If localTagNameForPenIndexes.ContainsKey(localTag) Then
                                                If WriteToTransactionFileOrTrending_hd Then
                                                    hd_sw.AppendLine(" Tag: " & localTag)
                                                End If
                                                ' For history each matching row replaces the tag's
                                                ' values, so only the last row containing the tag is
                                                ' kept. Live rows append to the list instead.
                                                If isHistoryData Then
                                                    localListOfValues.Clear()
                                                    localListOfTimeValues.Clear()
                                                End If
                                                Dim localPenIndex As Integer = CInt(localTagNameForPenIndexes(localTag))
                                                ' Every tag in the row starts at the same sample
                                                ' index, so all pens of one row are read over the
                                                ' same sample slots.
                                                Dim localValueIndex As Integer = localValueOffset
                                                ' An index or conversion failure stops this tag's
                                                ' extraction silently. Values already added are
                                                ' kept, and the list is padded later.
                                                Try
                                                    ' Exactly localNumberOfValuesInLoop samples are read
                                                    ' per tag, whatever the offset, because the index
                                                    ' wraps to 0 instead of ending the loop.
                                                    For cntvalue = 0 To localNumberOfValuesInLoop - 1
                                                        ' History rows choose between the timed and untimed
                                                        ' layouts by ReturnAllDataWithTimes. Live rows
                                                        ' always use the pen-major layout further down.
                                                        If isHistoryData Then
                                                            If ReturnAllDataWithTimes Then
                                                                ' History row with times: every sample is a record
                                                                ' of (pens + 1) slots, the time first and then one
                                                                ' value per pen. Example: history start 12, 2 pens
                                                                ' and multiplier 3 give a block start of 18. Sample
                                                                ' 4 then has its time at 18 + 4*3 = 30, and pen 1's
                                                                ' value at 30 + 1 + 1 = 32.
                                                                If rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + localValueIndex * (localNumberOfPensInLoop + 1)) Is Nothing Then
                                                                    ' A missing time is recorded as 0, so the time list
                                                                    ' stays the same length as the value list for this
                                                                    ' sample.
                                                                    localListOfTimeValues.Add(0)
                                                                Else
                                                                    Try
                                                                        localConvertedDate = CDate(rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + localValueIndex * (localNumberOfPensInLoop + 1)))
                                                                        ' And binds tighter than Or, so this reads as Local
                                                                        ' Or (Unspecified And Not TimeStampIsUTC). Those
                                                                        ' times are converted to UTC before the offset from
                                                                        ' dt1970 is taken, while UTC times and Unspecified
                                                                        ' times on a UTC server are used as they are. A null
                                                                        ' or unconvertible time becomes 0.
                                                                        If localConvertedDate.Kind = DateTimeKind.Local Or localConvertedDate.Kind = DateTimeKind.Unspecified And Not ModuleCommon.TimeStampIsUTC Then
                                                                            localTimeSpan = localConvertedDate.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                        Else
                                                                            localTimeSpan = localConvertedDate.Subtract(OASTime.dt1970)
                                                                        End If
                                                                        ' Example: a UTC time exactly one second after
                                                                        ' OASTime.dt1970 gives a span of 1000 milliseconds
                                                                        ' in the time list.
                                                                        localListOfTimeValues.Add(localTimeSpan.TotalMilliseconds)
                                                                    Catch exDate As Exception
                                                                        localListOfTimeValues.Add(0)
                                                                    End Try
                                                                End If
                                                                ' The +1 skips the time slot that opens each sample
                                                                ' record, so pen 0 is read from the slot right after
                                                                ' the time.
                                                                If rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + localValueIndex * (localNumberOfPensInLoop + 1) + localPenIndex + 1) Is Nothing Then
                                                                    If WriteToTransactionFileOrTrending_hd Then
                                                                        hd_sw.AppendLine("  null")
                                                                    End If
                                                                    If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                                                        sbNetworkCalls.AppendLine("Adding blank value to localListOfValues of values history step 1 for tag " & localTag)
                                                                    End If
                                                                    ' A missing value becomes an empty string, so the
                                                                    ' sample still takes its place and stays aligned
                                                                    ' with its time.
                                                                    localListOfValues.Add("")
                                                                Else
                                                                    If WriteToTransactionFileOrTrending_hd Then
                                                                        hd_sw.AppendLine("  " & Convert.ToString(rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + localValueIndex * (localNumberOfPensInLoop + 1) + localPenIndex + 1), localCulture))
                                                                    End If
                                                                    localListOfValues.Add(Convert.ToString(rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + localValueIndex * (localNumberOfPensInLoop + 1) + localPenIndex + 1), localCulture))
                                                                    If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                                                        sbNetworkCalls.AppendLine("Adding value to localListOfValues of values history step 2 for tag " & localTag)
                                                                    End If
                                                                End If
                                                            Else
                                                                ' History row without times: samples are records of
                                                                ' exactly pens slots with no time slot, so the value
                                                                ' is at block start + valueIndex*pens + penIndex.
                                                                ' The time list gets 0 for every such value to keep
                                                                ' both lists the same length.
                                                                If rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + localValueIndex * localNumberOfPensInLoop + localPenIndex) Is Nothing Then
                                                                    If WriteToTransactionFileOrTrending_hd Then
                                                                        hd_sw.AppendLine("  null")
                                                                    End If
                                                                    localListOfValues.Add("")
                                                                    If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                                                        sbNetworkCalls.AppendLine("Adding blank value to localListOfValues of values history step 3 for tag " & localTag)
                                                                    End If
                                                                Else
                                                                    If WriteToTransactionFileOrTrending_hd Then
                                                                        hd_sw.AppendLine("  " & Convert.ToString(rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + localValueIndex * localNumberOfPensInLoop + localPenIndex), localCulture))
                                                                    End If
                                                                    ' Example: start 12, 2 pens and multiplier 3 give a
                                                                    ' block start of 18, so sample 4 of pen 1 is read
                                                                    ' from 18 + 4*2 + 1 = 27.
                                                                    localListOfValues.Add(Convert.ToString(rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + localValueIndex * localNumberOfPensInLoop + localPenIndex), localCulture))
                                                                    If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                                                        sbNetworkCalls.AppendLine("Adding value to localListOfValues of values history step 4 for tag " & localTag)
                                                                    End If
                                                                End If
                                                                localListOfTimeValues.Add(0)
                                                            End If
                                                        Else
                                                            ' The value starts as an empty string, so a Nothing
                                                            ' slot is recorded as "" and still counts as one
                                                            ' sample.
                                                            Dim localValue As String = ""
                                                            ' Live rows are pen-major: each pen owns a
                                                            ' contiguous block of (value count +
                                                            ' localValueOffsetExtra) slots, and valueIndex walks
                                                            ' inside it. Example: format 0, 2 pens, 10 values,
                                                            ' start 11, multiplier 3 gives a block start of 17.
                                                            ' Pen 1's block begins at 17 + 11*1 = 28.
                                                            If rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + (localNumberOfValuesInLoop + localValueOffsetExtra) * localPenIndex + localValueIndex) IsNot Nothing Then
                                                                localValue = Convert.ToString(rowValues(localStartOfValues + localNumberOfPensInLoop * localPenIndexMultiplier + (localNumberOfValuesInLoop + localValueOffsetExtra) * localPenIndex + localValueIndex), localCulture)
                                                            End If
                                                            If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                                                If localValue = "" Then
                                                                    sbNetworkCalls.AppendLine("Adding blank value to localListOfValues for tag " & localTag)
                                                                Else
                                                                    sbNetworkCalls.AppendLine("Adding " & localValue & " to localListOfValues for tag " & localTag)
                                                                End If
                                                            End If
                                                            localListOfValues.Add(localValue)
                                                            ' Live values carry no time of their own, so their
                                                            ' times stay 0. The caller sees the time window only
                                                            ' through the first and last dates in ret(1) and
                                                            ' ret(2).
                                                            localListOfTimeValues.Add(0)
                                                            If Not FromNetworkCall AndAlso RequestType = "NewData" Then
                                                                If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                                                    sbNetworkCalls.AppendLine("Setting " & localValue & " to WebTrendLastValues for tag " & currStand_Node_RemoteSCADA_Tag.NetworkNode & ".RemoteSCADAHost." & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName & "_" & localTag)
                                                                End If
                                                                ' Only base NewData calls (FromNetworkCall False)
                                                                ' record values. The key is node &
                                                                ' ".RemoteSCADAHost." & host & "_" & tag, and the
                                                                ' last value written in the loop wins. The padding
                                                                ' steps look values up by the group key & "_" & tag,
                                                                ' so the two key forms have to agree for a stored
                                                                ' value to be found.
                                                                SyncLock OASTrends.WebTrendLastValues
                                                                    If OASTrends.WebTrendLastValues.ContainsKey(currStand_Node_RemoteSCADA_Tag.NetworkNode & ".RemoteSCADAHost." & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName & "_" & localTag) Then
                                                                        OASTrends.WebTrendLastValues(currStand_Node_RemoteSCADA_Tag.NetworkNode & ".RemoteSCADAHost." & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName & "_" & localTag) = localValue
                                                                    Else
                                                                        OASTrends.WebTrendLastValues.Add(currStand_Node_RemoteSCADA_Tag.NetworkNode & ".RemoteSCADAHost." & currStand_Node_RemoteSCADA_Tag.RemoteSCADAHostName & "_" & localTag, localValue)
                                                                    End If
                                                                End SyncLock
                                                            End If
                                                        End If
                                                        ' The index runs over 0..localNumberOfValuesInLoop
                                                        ' inclusive before wrapping, matching the count + 1
                                                        ' slots of a format 0 ring. For the other formats
                                                        ' the offset is taken unchanged from rowValues(5).
                                                        localValueIndex += 1
                                                        ' Example: with 10 values and offset 0, the index
                                                        ' reads 0 to 9 and never reaches 10. With offset 5
                                                        ' it reads 5 to 10 and then 0 to 3.
                                                        If localValueIndex > localNumberOfValuesInLoop Then
                                                            localValueIndex = 0
                                                        End If
                                                    Next
                                                Catch exValues As Exception
                                                End Try
                                            End If
                                            ' Live lists are cut from the oldest end to
                                            ' TimeFrame / SampleRate points. The total is then
                                            ' capped to that maximum and localValuesTrimmed
                                            ' triggers the first date recalculation below.
                                            If Not isHistoryData Then
                                                Do While localListOfValues.Count > localMaxNumberOfValues
                                                    localValuesTrimmed = True
                                                    localListOfValues.RemoveAt(0)
                                                    localListOfTimeValues.RemoveAt(0)
                                                    ' Example: TimeFrame 60 and SampleRate 2 give a cap
                                                    ' of 30. A list of 34 values loses its 4 oldest
                                                    ' values along with their times.
                                                    localTotalNumberOfValues = localMaxNumberOfValues
                                                Loop
                                            End If
                                            ' A history row with ReturnAllDataWithTimes that
                                            ' yields no values still gives each pen one blank
                                            ' value with time 0. The total then becomes 1, so
                                            ' the "not yet available" check below does not fire.
                                            ' Without any usable history row this placeholder is
                                            ' not added.
                                            If (isHistoryData And localTotalNumberOfValues < 1) AndAlso (ReturnAllDataWithTimes And localAddBlankHistoryValue) Then
                                                If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                                    sbNetworkCalls.AppendLine("Adding blank value to localListOfValues for history 5 tag " & localTag)
                                                End If
                                                localListOfValues.Add("")
                                                localListOfTimeValues.Add(0)
                                                localTotalNumberOfValues = 1
                                            End If
                                        Next
                                    End If
                                End If
                            Next

                            ' Checked inside the group loop, so a single group with no history
                            ' values ends the whole request with this message. Groups not yet
                            ' read are skipped.
                            If isHistoryData And localTotalNumberOfValues < 1 Then
                                If UseProtobuf Then
                                    Dim wd2 As New BrilaRel.Get_Web_Trend_Data_Result
                                    wd2.ErrorString = "History data not yet available."
                                    GetWebTrendData = wd2
                                    Return GetWebTrendData
                                Else
                                    ret(5) = "History data not yet available."
                                    GetWebTrendData = ret
                                    Return GetWebTrendData
                                End If
                            End If

                            ' Group lists go into the overall dictionaries under group key &
                            ' "_" & tag. If two groups produce the same key, the first one
                            ' stays.
                            If localTotalNumberOfValues > 0 Then
                                ' Example: group key K with tag T is stored under K & "_" & T, the
                                ' key the result assembly rebuilds from that tag's
                                ' ListOfHistoryErrors entry.
                                For Each localTag As String In currStand_Node_RemoteSCADA_Tag.ListOfTags
                                    If Not DictOfListOfValues.ContainsKey(kv.Key & "_" & localTag) Then
                                        ' The list object itself is stored, so the later padding
                                        ' steps extend the very list that ends up in ret(4).
                                        DictOfListOfValues.Add(kv.Key & "_" & localTag, localListOfPens(localTag))
                                        If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                            sbNetworkCalls.Append("Adding ListOfValues for " & kv.Key & "_" & localTag)
                                            Dim localLoggedValues As List(Of String) = DirectCast(localListOfPens(localTag), List(Of String))
                                            sbNetworkCalls.Append(" Count: ")
                                            sbNetworkCalls.AppendLine(localLoggedValues.Count.ToString)
                                            sbNetworkCalls.Append(" Values: ")
                                            Dim localLoggedCount As Integer = 0
                                            For Each localLoggedValue As String In localLoggedValues
                                                If localLoggedCount > 0 Then
                                                    sbNetworkCalls.Append(", ")
                                                End If
                                                localLoggedCount += 1
                                                sbNetworkCalls.Append(localLoggedValue)
                                            Next
                                            sbNetworkCalls.AppendLine()
                                        End If
                                    End If
                                    If Not DictOfListOfTimes.ContainsKey(kv.Key & "_" & localTag) Then
                                        DictOfListOfTimes.Add(kv.Key & "_" & localTag, localListOfTimes(localTag))
                                    End If
                                Next
                                If overallTotalNumberOfValues < localTotalNumberOfValues Then
                                    overallTotalNumberOfValues = localTotalNumberOfValues
                                End If
                            Else
                                ' A group with no values still gets empty lists, so the
                                ' padding steps and result assembly find every key.
                                For Each localTag As String In currStand_Node_RemoteSCADA_Tag.ListOfTags
                                    If Not DictOfListOfValues.ContainsKey(kv.Key & "_" & localTag) Then
                                        DictOfListOfValues.Add(kv.Key & "_" & localTag, New List(Of String))
                                    End If
                                    If Not DictOfListOfTimes.ContainsKey(kv.Key & "_" & localTag) Then
                                        DictOfListOfTimes.Add(kv.Key & "_" & localTag, New List(Of Double))
                                    End If
                                Next
                            End If

                            ' After trimming, the first date is moved so the window covers
                            ' exactly the kept points. Example: last date 12:01:00, TimeFrame
                            ' 60 and SampleRate 1 give 12:00:01, which is 60 samples
                            ' inclusive.
                            If localValuesTrimmed Then
                                ' AddSeconds treats both TimeFrame and SampleRate as seconds here,
                                ' and the recalculated first date also replaces the overall first
                                ' date.
                                localFirstDate = localLastDate.AddSeconds(-(localTimeFrame - localSampleRate))
                                overallFirstDate = localFirstDate
                            End If

                        End If

                    Next

                    ' The overall count is the longest list seen, even where a group's own
                    ' total was smaller.
                    Dim localMaxCount As Integer = 0
                    For Each localValueList In DictOfListOfValues.Values
                        If localMaxCount < localValueList.Count Then
                            localMaxCount = localValueList.Count
                        End If
                    Next
                    If overallTotalNumberOfValues < localMaxCount Then
                        overallTotalNumberOfValues = localMaxCount
                    End If

                    Try
                        ' The count check is logged only for NewData, only when trending logs are
                        ' on, and only when at least one value exists.
                        If overallTotalNumberOfValues > 0 And RequestType = "NewData" And WriteToNetworkCallsTag Then
                            sbNetworkCalls.AppendLine("Checking Counts:")
                            If FromNetworkCall Then
                                sbNetworkCalls.AppendLine(" FromNetworkCall")
                            Else
                                sbNetworkCalls.AppendLine(" BaseCall")
                            End If
                            sbNetworkCalls.Append(" overallTotalNumberOfValues: ")
                            sbNetworkCalls.AppendLine(overallTotalNumberOfValues.ToString)
                            sbNetworkCalls.Append(" localChartInstanceGUID: ")
                            sbNetworkCalls.AppendLine(localChartInstanceGUID)
                        End If
                        ' Any exception during padding is swallowed. Lists may then be left at
                        ' different lengths, and the method still reports Success.
                        SyncLock OASTrends.WebTrendLastValues
                            For Each de As KeyValuePair(Of String, Object) In DictOfListOfValues
                                localValueList = DirectCast(de.Value, List(Of String))
                                If overallTotalNumberOfValues > 0 And RequestType = "NewData" And WriteToNetworkCallsTag Then
                                    sbNetworkCalls.Append(" de.Key: ")
                                    sbNetworkCalls.AppendLine(de.Key)
                                    sbNetworkCalls.Append("  Count: ")
                                    sbNetworkCalls.AppendLine(localValueList.Count.ToString)
                                    sbNetworkCalls.Append("  Values: ")
                                    Dim localLoggedCount As Integer = 0
                                    For Each localLoggedValue As String In localValueList
                                        If localLoggedCount > 0 Then
                                            sbNetworkCalls.Append(", ")
                                        End If
                                        localLoggedCount += 1
                                        sbNetworkCalls.Append(localLoggedValue)
                                    Next
                                    sbNetworkCalls.AppendLine()
                                End If
                                ' Starts empty for each list, so a key with no stored last value
                                ' is padded with empty strings.
                                Dim localLastValue As String = ""
                                ' Network calls pad with "" rather than a stored last value.
                                If Not FromNetworkCall AndAlso OASTrends.WebTrendLastValues.ContainsKey(de.Key) Then
                                    localLastValue = CStr(OASTrends.WebTrendLastValues(de.Key))
                                End If
                                ' Shorter lists are topped up to the longest list's count with
                                ' the last known value, so every pen returns the same number
                                ' of points. Example: counts 5 and 3 give the second list two
                                ' copies of its last stored value.
                                Do While localValueList.Count < overallTotalNumberOfValues
                                    If Not FromNetworkCall And WriteToNetworkCallsTag Then
                                        sbNetworkCalls.AppendLine("Adding " & localLastValue & " from WebTrendLastValues for tag " & de.Key)
                                    End If
                                    localValueList.Add(localLastValue)
                                    If Not FromNetworkCall And overallTotalNumberOfValues > 0 And RequestType = "NewData" And WriteToNetworkCallsTag Then
                                        sbNetworkCalls.Append("   Adding value: " & localLastValue)
                                    End If
                                Loop
                                If overallTotalNumberOfValues > 0 And RequestType = "NewData" And WriteToNetworkCallsTag Then
                                    sbNetworkCalls.Append("  After Set Count: ")
                                    sbNetworkCalls.AppendLine(localValueList.Count.ToString)
                                End If
                            Next
                        End SyncLock
                    Catch exLastValues As Exception
                    End Try

                    ' Time lists are padded with 0 to the same count as the value lists.
                    For Each localTimeList In DictOfListOfTimes.Values
                        Do While localTimeList.Count < overallTotalNumberOfValues
                            localTimeList.Add(0)
                        Loop
                    Next

                    Dim localListOfPenValues As New List(Of List(Of String))
                    Dim localListOfPenTimes As New List(Of List(Of Double))
                    ' The result is assembled in input order from ListOfHistoryErrors.
                    ' Unparsable tags and keys never filled become empty lists, so the result
                    ' always has one value list and one time list per input tag.
                    For Each localHistoryEntry As ClassStringAndString In ListOfHistoryErrors
                        ' An empty first string marks a tag that parsed to no key. Such a position
                        ' gets two fresh empty lists below and is never padded.
                        If localHistoryEntry.String01Value <> "" Then
                            If DictOfListOfValues.ContainsKey(localHistoryEntry.String01Value & "_" & localHistoryEntry.String02Value) Then
                                localValueList = DirectCast(DictOfListOfValues(localHistoryEntry.String01Value & "_" & localHistoryEntry.String02Value), List(Of String))
                                localListOfPenValues.Add(localValueList)
                            Else
                                ' A fresh empty list stands in for a key that no group filled, for
                                ' example a group skipped for its refresh flag or wait count. The
                                ' pen keeps its position this way.
                                localValueList = New List(Of String)
                                localListOfPenValues.Add(localValueList)
                            End If
                            ' This pass runs only for base NewData calls with at least one value.
                            ' For HistoryData and network calls, lists created empty for unfilled
                            ' keys stay empty.
                            If Not FromNetworkCall And overallTotalNumberOfValues > 0 And RequestType = "NewData" Then
                                Dim localLastValue As String = ""
                                SyncLock OASTrends.WebTrendLastValues
                                    If OASTrends.WebTrendLastValues.ContainsKey(localHistoryEntry.String01Value & "_" & localHistoryEntry.String02Value) Then
                                        localLastValue = CStr(OASTrends.WebTrendLastValues(localHistoryEntry.String01Value & "_" & localHistoryEntry.String02Value))
                                    End If
                                End SyncLock
                                ' Second padding pass for pens in result order. It covers
                                ' lists created empty above for keys that were never filled.
                                Do While localValueList.Count < overallTotalNumberOfValues
                                    localValueList.Add(localLastValue)
                                    If WriteToNetworkCallsTag Then
                                        sbNetworkCalls.AppendLine("     Adding value to " & localHistoryEntry.String01Value & "_" & localHistoryEntry.String02Value & ": " & localLastValue)
                                    End If
                                Loop
                            End If
                            If DictOfListOfTimes.ContainsKey(localHistoryEntry.String01Value & "_" & localHistoryEntry.String02Value) Then
                                localTimeList = DirectCast(DictOfListOfTimes(localHistoryEntry.String01Value & "_" & localHistoryEntry.String02Value), List(Of Double))
                                localListOfPenTimes.Add(localTimeList)
                            Else
                                localTimeList = New List(Of Double)
                                localListOfPenTimes.Add(localTimeList)
                            End If
                            ' The times of those lists are padded with 0 under the same condition,
                            ' so each pen's time list stays as long as its value list.
                            If Not FromNetworkCall And overallTotalNumberOfValues > 0 And RequestType = "NewData" Then
                                Do While localTimeList.Count < overallTotalNumberOfValues
                                    localTimeList.Add(0)
                                Loop
                            End If
                        Else
                            localListOfPenValues.Add(New List(Of String))
                            localListOfPenTimes.Add(New List(Of Double))
                        End If
                    Next

                    ' The HistoryData log is written once, after parsing, with every row detail
                    ' appended above.
                    If WriteToTransactionFileOrTrending_hd Then
                        OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, hd_sw.ToString)
                    End If

                    ' If no group produced rows, both dates keep their default DateTime value
                    ' and are converted like any other date.
                    Dim overallFirstDateKind As DateTimeKind = overallFirstDate.Kind
                    ' The window dates use the same Kind rule as the per-sample times, so ret(1),
                    ' ret(2) and the sample times all share one time base.
                    If overallFirstDate.Kind = DateTimeKind.Local Or overallFirstDate.Kind = DateTimeKind.Unspecified And Not ModuleCommon.TimeStampIsUTC Then
                        localTimeSpan = overallFirstDate.ToUniversalTime.Subtract(OASTime.dt1970)
                    Else
                        localTimeSpan = overallFirstDate.Subtract(OASTime.dt1970)
                    End If
                    ' Example: a first date exactly one minute after dt1970, in UTC, gives 60000
                    ' in ret(1).
                    ret(1) = localTimeSpan.TotalMilliseconds
                    ' The interval count comes from the last non-Nothing row read in any group,
                    ' including rows later skipped for their format. It stays 0 when no row was
                    ' read.
                    ret(3) = localNumOfTimeIntervals
                    Dim overallLastDateKind As DateTimeKind = overallLastDate.Kind
                    If overallLastDate.Kind = DateTimeKind.Local Or overallLastDate.Kind = DateTimeKind.Unspecified And Not ModuleCommon.TimeStampIsUTC Then
                        localTimeSpan = overallLastDate.ToUniversalTime.Subtract(OASTime.dt1970)
                    Else
                        localTimeSpan = overallLastDate.Subtract(OASTime.dt1970)
                    End If
                    ret(2) = localTimeSpan.TotalMilliseconds
                    ret(4) = localListOfPenValues
                    ' ret(0) is the longest list length seen across all groups, which is also the
                    ' length the padding steps aimed for.
                    ret(0) = overallTotalNumberOfValues
                    ret(5) = "Success"
                    ' Slots 4 and 6 hold the value lists and the time lists in input tag order,
                    ' with one entry per input position.
                    ret(6) = localListOfPenTimes

                    If overallTotalNumberOfValues > 0 And RequestType = "NewData" And WriteToNetworkCallsTag Then
                        Try
                            sbNetworkCalls.AppendLine("GetWebTrendData:")
                            If FromNetworkCall Then
                                sbNetworkCalls.AppendLine(" FromNetworkCall")
                            Else
                                sbNetworkCalls.AppendLine(" BaseCall")
                            End If
                            sbNetworkCalls.Append(" overallTotalNumberOfValues: ")
                            sbNetworkCalls.AppendLine(overallTotalNumberOfValues.ToString)
                            sbNetworkCalls.Append(" overallFirstDate: ")
                            sbNetworkCalls.AppendLine(overallFirstDate.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                            sbNetworkCalls.Append(" overallFirstDate.Kind: ")
                            sbNetworkCalls.AppendLine(overallFirstDateKind.ToString)
                            sbNetworkCalls.Append(" overallLastDate: ")
                            sbNetworkCalls.AppendLine(overallLastDate.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                            sbNetworkCalls.Append(" overallLastDate.Kind: ")
                            sbNetworkCalls.AppendLine(overallLastDateKind.ToString)
                            sbNetworkCalls.Append(" localChartInstanceGUID: ")
                            sbNetworkCalls.AppendLine(localChartInstanceGUID)
                            sbNetworkCalls.AppendLine(" Pen Values:")
                            Dim localPenCount As Integer = 0
                            For Each localPenValues As List(Of String) In localListOfPenValues
                                localPenCount += 1
                                sbNetworkCalls.AppendLine("  Pen " & localPenCount.ToString)
                                sbNetworkCalls.AppendLine("   Count " & localPenValues.Count.ToString)
                                sbNetworkCalls.Append("    ")
                                For cntpv = 0 To localPenValues.Count - 1
                                    If cntpv > 0 Then
                                        sbNetworkCalls.Append(", ")
                                    End If
                                    sbNetworkCalls.Append(localPenValues(cntpv))
                                Next
                                sbNetworkCalls.AppendLine()
                            Next
                            sbNetworkCalls.AppendLine(" Pen Times:")
                            localPenCount = 0
                            For Each localPenTimes As List(Of Double) In localListOfPenTimes
                                localPenCount += 1
                                sbNetworkCalls.AppendLine("  Pen " & localPenCount.ToString)
                                sbNetworkCalls.AppendLine("   Count " & localPenTimes.Count.ToString)
                                sbNetworkCalls.Append("    ")
                                For cntpt = 0 To localPenTimes.Count - 1
                                    If cntpt > 0 Then
                                        sbNetworkCalls.Append(", ")
                                    End If
                                    sbNetworkCalls.Append(localPenTimes(cntpt).ToString)
                                Next
                                sbNetworkCalls.AppendLine()
                            Next
                        Catch exLog As Exception
                            ' A logging failure is recorded in the same builder and does not
                            ' affect ret, which is already complete at this point.
                            sbNetworkCalls.AppendLine("GetWebTrendData logging: Exception: " & exLog.Message)
                        End Try
                    End If

                    ' The trending transaction log is written only when this branch completes. On
                    ' an exception the Catch logs just the message, and the collected text is not
                    ' written.
                    If WriteToNetworkCallsTag AndAlso sbNetworkCalls.Length > 0 Then
                        OASLogs.LogTransaction(sbNetworkCalls.ToString)
                    End If

                    ' ret is the result even when UseProtobuf is set.
                    GetWebTrendData = ret

                Catch exx As Exception
                    ' On an exception ret(5) holds the message, and the other slots keep
                    ' whatever was filled before the failure.
                    If OASLogs.m_LogTransactionsTrending Then
                        OASLogs.LogTransaction("GetWebTrendData: Exception: " & exx.Message)
                    End If
                    ' The ReadDB log receives the text collected so far plus the exception and the
                    ' step index, so a partly parsed row shows where reading stopped.
                    If WriteToTransactionFileOrTrending_hd Then
                        hd_sw.AppendLine("GetWebTrendData: Exception: " & exx.Message & " Error Index: " & cntrunning.ToString)
                        OASLogs.LogCustomString("ReadDB" & localChartInstanceGUID, hd_sw.ToString)
                    End If
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("GetWebTrendData: Exception: " & exx.Message & " Error Index: " & cntrunning.ToString)
                    End If
                    ret(5) = exx.Message
                    GetWebTrendData = ret
                End Try

                Return GetWebTrendData

            ' Request types are matched as exact strings, and anything else gets "Invalid
            ' Request Type" in the caller's chosen result form.
            Case Else
                If UseProtobuf Then
                    Dim wd2 As New BrilaRel.Get_Web_Trend_Data_Result
                    wd2.ErrorString = "Invalid Request Type"
                    GetWebTrendData = wd2
                Else
                    ret(5) = "Invalid Request Type"
                    GetWebTrendData = ret
                End If
                Return GetWebTrendData

        End Select

    End Function

End Class
