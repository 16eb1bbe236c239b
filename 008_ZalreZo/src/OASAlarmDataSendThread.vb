' Filters raw alarm packets for one client connection and queues the alarms that pass, alongside
' small holder types for alarm data and for acknowledging alarms by ID. A caller configures a
' ClassAlarmDataSendThread through its Set methods: groups, types, priority range, the four
' active/acked state flags and user credentials. It then feeds each raw packet to AddRawData,
' which parses the flat Object array, applies those filters under a lock on the group dictionary
' and enqueues one result into queueSyncMessages. The result is a BrilaRel.Alarm_Packet when
' UseProtobuf is set and a re-packed Object array otherwise, so the consumer must read the queue
' in the matching format. m_SentAlarms carries state between calls, so an alarm already sent keeps
' getting updates after it stops matching the state filters, while ClassAlarmIDsWithUser
' separately decides whether a user may acknowledge an alarm of a given priority and group.
Imports System.Collections.Concurrent

''' <summary>
''' Per-client filter state and outgoing queue. AddRawData filters one raw alarm packet and
''' queues it as an BrilaRel.Alarm_Packet or as an Object array, depending on UseProtobuf.
''' </summary>
Public Class ClassAlarmDataSendThread

    Friend alarmData() As Object
    Friend SyncConnection As Boolean = True

    Friend Version As Integer = 0
    Private ar As IAsyncResult


    ''' <summary>
    ''' Each entry is the output of one AddRawData call: a BrilaRel.Alarm_Packet or an Object array,
    ''' chosen by UseProtobuf at the time of that call. The concurrent queue lets AddRawData enqueue
    ''' while a sender dequeues on another thread.
    ''' </summary>
    Friend queueSyncMessages As New ConcurrentQueue(Of Object)
    Public Delegate Sub SendDataDelegate()

    ''' <summary>
    ''' Exact-match group filter whose keys and values are the group strings as given. An empty
    ''' dictionary means no group filter, so AddRawData passes every group. It is also the lock
    ''' object that guards the filter pass in AddRawData and the rebuild in SetAlarmGroups.
    ''' </summary>
    Private m_AlarmGroups As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Prefixes taken from "startswith:" entries with that prefix removed; an alarm group beginning
    ''' with any of them passes. They are only consulted when the exact dictionary is non-empty and
    ''' holds no exact match.
    ''' </summary>
    Private m_StartsWithAlarmGroups() As String = {}

    ''' <summary>
    ''' Both priority bounds are inclusive: with the defaults 0 and 1000000, priorities 0 and
    ''' 1000000 pass while -1 does not.
    ''' </summary>
    Private m_MinPriority As Integer = 0
    Private m_MaxPriority As Integer = 1000000

    ''' <summary>
    ''' Unlike the group filter, an empty type dictionary rejects every alarm, because AddRawData
    ''' requires the alarm type to be an exact key here.
    ''' </summary>
    Private m_AlarmTypes As New Dictionary(Of String, Object)

    ''' <summary>
    ''' The four flags select alarms by state: active and unacknowledged, active and acknowledged,
    ''' not active and unacknowledged, not active and acknowledged. Each one defaults to included.
    ''' </summary>
    Private m_IncludeActive As Boolean = True
    Private m_IncludeActiveAcked As Boolean = True
    Private m_IncludeNotActive As Boolean = True
    Private m_IncludeNotActiveAcked As Boolean = True
    Private m_HistoryMode As Boolean
    ''' <summary>
    ''' m_User and m_Password are read on every AddRawData call to look up the security group, so a
    ''' change takes effect with the next packet. m_User is also compared with the user in each
    ''' record when deciding OKToComment.
    ''' </summary>
    Private m_User As String
    Private m_Password As String
    Private localMasterOverride As Boolean = False


    ''' <summary>
    ''' Alarm IDs already sent to this client, mapped to their last sent text. The dictionary is
    ''' emptied by a type 0 packet, and an entry is removed when its alarm arrives with text
    ''' "DELETEALARM". An ID present here is sent even when it now fails the state flags, so the
    ''' client sees the state change instead of keeping an old copy.
    ''' </summary>
    Private m_SentAlarms As New Dictionary(Of String, Object)

    Friend TimeCreated As Date = Date.UtcNow ' used to determine if the send thread is stale, used in the Alarm History connections
    ''' <summary>
    ''' Running total of alarms put in the queue by AddRawData; a packet in which no alarm passed
    ''' adds zero. Only ClearQueue resets it.
    ''' </summary>
    Friend QueuedAlarmCount As Long = 0


    Friend NeedsFullRefresh As Boolean = False
    Friend LastPolledUtc As Date = Date.UtcNow
    Friend UseProtobuf As Boolean ' False to use the old method of sending data, true to use Protobuf
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Rebuilds both group filters from scratch under the group lock. Entries starting with
    ''' "startswith:" in any letter case become prefixes, and every entry, including those prefix
    ''' entries in their full form, becomes an exact key. Passing Nothing leaves both filters empty,
    ''' which lets every group through.
    ''' </summary>
    Friend Sub SetAlarmGroups(ByVal AlarmGroups() As String)
        SyncLock m_AlarmGroups
            m_AlarmGroups.Clear()
            m_StartsWithAlarmGroups = {}
            Dim tmpStartsWithAlarmGroups As New List(Of Object)
            If AlarmGroups Is Nothing Then Exit Sub
            Dim Group As String
            Dim ContainsFound As Boolean = False
            For Each Group In AlarmGroups
                ' The "CONTAINS(" test is case-sensitive and stops the scan at once. The exit
                ' below then leaves both filters empty, so every group passes no matter what else
                ' was listed.
                If Group.StartsWith("CONTAINS(") = True Then
                    ' do an exit here
                    ContainsFound = True
                    Exit For
                ElseIf Group.ToLower.StartsWith("startswith:") = True Then
                    ' Removes the 11 characters of "startswith:", so "StartsWith:Tank" stores the
                    ' prefix "Tank". The later comparison of a group against this prefix is
                    ' case-sensitive.
                    tmpStartsWithAlarmGroups.Add(Group.Remove(0, 11))
                End If
            Next
            If ContainsFound = True Then
                Exit Sub
            End If
            If tmpStartsWithAlarmGroups.Count > 0 Then
                ' Copies the collected prefixes into the fixed array; with two prefixes the array
                ' is resized to indices 0 and 1.
                ReDim m_StartsWithAlarmGroups(tmpStartsWithAlarmGroups.Count - 1)
                tmpStartsWithAlarmGroups.CopyTo(m_StartsWithAlarmGroups, 0)
            End If
            Dim TmpAlarmGroup As String
            ' Duplicate entries are skipped, so listing the same group twice is harmless.
            For Each TmpAlarmGroup In AlarmGroups
                If m_AlarmGroups.ContainsKey(TmpAlarmGroup) = False Then
                    m_AlarmGroups.Add(TmpAlarmGroup, TmpAlarmGroup)
                End If
            Next
        End SyncLock
    End Sub

    Friend Sub SetMinPriority(ByVal MinPriority As Integer)
        m_MinPriority = MinPriority
    End Sub

    Friend Sub SetMaxPriority(ByVal MaxPriority As Integer)
        m_MaxPriority = MaxPriority
    End Sub

    ''' <summary>
    ''' Replaces the type filter. Passing Nothing or an empty array leaves it empty, after which
    ''' AddRawData sends no alarms at all, including alarms already recorded in m_SentAlarms.
    ''' </summary>
    Friend Sub SetAlarmTypes(ByVal AlarmTypes() As String)
        SyncLock m_AlarmTypes
            m_AlarmTypes.Clear()
            If AlarmTypes Is Nothing Then Exit Sub
            Dim AlarmType As String
            For Each AlarmType In AlarmTypes
                If m_AlarmTypes.ContainsKey(AlarmType) = False Then
                    m_AlarmTypes.Add(AlarmType, AlarmType)
                End If
            Next
        End SyncLock
    End Sub

    Friend Sub SetIncludeActive(ByVal IncludeActive As Boolean)
        m_IncludeActive = IncludeActive
    End Sub

    Friend Sub SetIncludeActiveAcked(ByVal IncludeActiveAcked As Boolean)
        m_IncludeActiveAcked = IncludeActiveAcked
    End Sub

    Friend Sub SetIncludeNotActive(ByVal IncludeNotActive As Boolean)
        m_IncludeNotActive = IncludeNotActive
    End Sub

    Friend Sub SetIncludeNotActiveAcked(ByVal IncludeNotActiveAcked As Boolean)
        m_IncludeNotActiveAcked = IncludeNotActiveAcked
    End Sub

    Friend Sub SetFromREST(ByVal FromREST As Boolean)

    End Sub

    Friend Sub SetHistoryMode(ByVal HistoryMode As Boolean)
        m_HistoryMode = HistoryMode
    End Sub

    ''' <summary>
    ''' MasterOverride is passed together with the user and password to the security lookup on each
    ''' AddRawData call.
    ''' </summary>
    Friend Sub SetUser(ByVal User As String, ByVal MasterOverride As Boolean)
        m_User = User
        localMasterOverride = MasterOverride
    End Sub

    Friend Sub SetPassword(ByVal Password As String)
        m_Password = Password
    End Sub


    ''' <summary>
    ''' Parses one raw packet, filters its alarms and enqueues one message, even when no alarm
    ''' passes. In the header, index 0 is the version, 1 the matching index, 2 the packet type and 3
    ''' the alarm count. Index 4 is the license mode, except that packet type 3 puts an instance
    ''' GUID at 4 and the license mode at 5. Any exception, such as a failed cast or an index past
    ''' the end, is logged and nothing is enqueued, though m_SentAlarms keeps changes already made
    ''' for earlier records.
    ''' </summary>
    Public Sub AddRawData(ByVal rawAlarmData() As Object)
        Try
            If rawAlarmData Is Nothing Then Exit Sub
            Dim TotalSize As Integer = rawAlarmData.GetLength(0)
            ' An array of fewer than five elements cannot hold the header, so the packet is
            ' dropped without touching the queue or m_SentAlarms.
            If TotalSize < 5 Then Exit Sub
            Dim httpInd As Integer
            Dim Ind As Integer
            Dim ActualAlarmCount As Integer = 0
            If UseProtobuf = True Then

                Dim alarmDataObjectList As New List(Of BrilaRel.Alarm_Data)

                ' httpVersion decides both the record width and which optional fields are read;
                ' alarmPacket.Version receives the same element converted to Int16.
                Dim httpVersion As Integer = CType(rawAlarmData(0), Integer)

                Dim alarmPacket As New BrilaRel.Alarm_Packet
                alarmPacket.Version = CType(rawAlarmData(0), Int16)
                alarmPacket.MatchingIndex = CType(rawAlarmData(1), String)
                Dim PacketType As Integer = CType(rawAlarmData(2), Integer)
                alarmPacket.PacketType = PacketType
                Dim AlarmCount As Integer = CType(rawAlarmData(3), Integer)
                ' Packet type 3 carries the instance GUID at index 4, which moves the license mode
                ' to index 5 and the first record to index 6.
                If PacketType = 3 Then
                    If TotalSize < 6 Then
                        Exit Sub
                    End If
                    alarmPacket.InstanceGUID = CType(rawAlarmData(4), String)
                    alarmPacket.LicenseMode = CType(rawAlarmData(5), Integer)
                Else
                    alarmPacket.LicenseMode = CType(rawAlarmData(4), Integer)
                End If

                ' Record width per version: 13 for version 1 and below, 14 for versions 2 and 3,
                ' 15 for version 4, 18 for version 5, 20 for version 6, and 21 for version 7 and
                ' above. These widths must agree with the offsets read below.
                Dim NumberOfProperties As Integer
                If httpVersion >= 6 Then
                    If httpVersion >= 7 Then
                        NumberOfProperties = 21
                    Else
                        NumberOfProperties = 20
                    End If
                ElseIf httpVersion > 1 Then
                    If httpVersion >= 4 Then
                        NumberOfProperties = 15
                        If httpVersion >= 5 Then
                            NumberOfProperties = 18
                        End If
                    Else
                        NumberOfProperties = 14
                    End If
                Else
                    NumberOfProperties = 13
                End If

                ' Record n starts at numberToSkip + n * NumberOfProperties. For version 5, packet
                ' type 0 and n = 2, that is 5 + 2 * 18 = 41, so the record's AlarmID is element 41
                ' and its priority is element 44.
                Dim numberToSkip As Integer
                If PacketType = 3 Then
                    numberToSkip = 6
                Else
                    numberToSkip = 5
                End If
                ' The security group is fetched once per packet and shared by every record; its
                ' feature flags are read lazily further down.
                Dim saveSecurity As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(m_User, m_Password, localMasterOverride)
                Dim rUserGroups As New List(Of Object)


                Dim CheckedSecurity As Boolean = False
                Dim SecurityDeleteAlarms As Boolean
                Dim SecurityAddComments As Boolean
                Dim SecurityEditComments As Boolean
                ' The whole filter pass runs under the group lock, so SetAlarmGroups cannot
                ' replace the group filters partway through a packet.
                SyncLock m_AlarmGroups
                    ' A type 0 packet resets the sent-alarm memory before any record is filtered,
                    ' so alarms in that packet are judged only by the current filters.
                    If PacketType = 0 Then
                        m_SentAlarms.Clear() 'need to clear the already sent alarm list before checking for if it needs to be sent next
                    End If
                    ' AlarmCount comes from the packet itself. If it claims more records than the
                    ' array holds, the read past the end throws and the catch drops the packet.
                    For httpInd = 0 To AlarmCount - 1
                        Ind = numberToSkip + httpInd * NumberOfProperties

                        Dim AlarmID As String = CType(rawAlarmData(Ind + 0), String)
                        Dim AlarmType As String = CType(rawAlarmData(Ind + 1), String)

                        Dim Group As String = CType(rawAlarmData(Ind + 2), String)
                        Dim Priority As Integer = CType(rawAlarmData(Ind + 3), Integer)
                        Dim AlarmText As String = CType(rawAlarmData(Ind + 4), String)
                        Dim AlarmActive As Boolean = CType(rawAlarmData(Ind + 5), Boolean)
                        Dim AlarmAcked As Boolean = CType(rawAlarmData(Ind + 6), Boolean)
                        Dim SendAlarm As Boolean = False

                        ' An empty exact dictionary passes every group; otherwise an exact key
                        ' match or any prefix match passes. The prefix loop has no early exit, but
                        ' it only ever sets the flag to True.
                        If m_AlarmGroups.Count < 1 Then
                            SendAlarm = True ' no filters, so just send
                        ElseIf m_AlarmGroups.ContainsKey(Group) = True Then
                            SendAlarm = True ' matched the exact alarm group
                        ElseIf m_StartsWithAlarmGroups.GetLength(0) > 0 Then
                            For Each TmpString In m_StartsWithAlarmGroups
                                If Group.StartsWith(TmpString) = True Then
                                    SendAlarm = True
                                End If
                            Next
                        End If

                        If SendAlarm = True Then
                            ' The type check is applied only to alarms that passed the group
                            ' filter.
                            If m_AlarmTypes.ContainsKey(AlarmType) = False Then SendAlarm = False
                        End If

                        If SendAlarm = True Then
                            If (Priority >= m_MinPriority And Priority <= m_MaxPriority) = False Then
                                SendAlarm = False
                            End If
                        End If

                        ' The state filter maps each active/acked combination to one include flag.
                        ' An alarm rejected here is revived when its ID is in m_SentAlarms, but
                        ' only because it already passed group, type and priority; a failure on
                        ' those earlier filters is final.
                        If SendAlarm = True Then
                            If AlarmActive = True And AlarmAcked = False Then
                                If m_IncludeActive = False Then
                                    SendAlarm = False
                                End If
                            ElseIf AlarmActive = True And AlarmAcked = True Then
                                If m_IncludeActiveAcked = False Then
                                    SendAlarm = False
                                End If
                            ElseIf AlarmActive = False And AlarmAcked = False Then
                                If m_IncludeNotActive = False Then
                                    SendAlarm = False
                                End If
                            ElseIf AlarmActive = False And AlarmAcked = True Then
                                If m_IncludeNotActiveAcked = False Then
                                    SendAlarm = False
                                End If
                            End If
                            If SendAlarm = False Then
                                If m_SentAlarms.ContainsKey(AlarmID) = True Then
                                    SendAlarm = True
                                End If
                            End If
                        End If

                        ' Updates the memory of sent alarms. The text "DELETEALARM" removes the
                        ' ID, so a later rejected update for that alarm is not revived; any other
                        ' text adds the ID or overwrites its stored text.
                        If SendAlarm = True Then
                            If AlarmText = "DELETEALARM" Then
                                m_SentAlarms.Remove(AlarmID)
                            Else
                                If m_SentAlarms.ContainsKey(AlarmID) Then
                                    m_SentAlarms(AlarmID) = AlarmText
                                Else
                                    m_SentAlarms.Add(AlarmID, AlarmText)
                                End If
                            End If
                            ' Only alarms that passed every filter get here, and ActualAlarmCount
                            ' counts them for QueuedAlarmCount.
                            Dim alarmDataObject As New BrilaRel.Alarm_Data
                            ActualAlarmCount = ActualAlarmCount + 1
                            alarmDataObject.AlarmID = CType(rawAlarmData(Ind + 0), String)
                            alarmDataObject.AlarmType = CType(rawAlarmData(Ind + 1), String)
                            alarmDataObject.Group = CType(rawAlarmData(Ind + 2), String)
                            alarmDataObject.Priority = CType(rawAlarmData(Ind + 3), Integer)
                            alarmDataObject.Text = AlarmText
                            alarmDataObject.Active = CType(rawAlarmData(Ind + 5), Boolean)
                            alarmDataObject.Acked = CType(rawAlarmData(Ind + 6), Boolean)
                            alarmDataObject.TimeDelay = CType(rawAlarmData(Ind + 7), Integer)
                            alarmDataObject.AlarmValue = CType(rawAlarmData(Ind + 8), Double)
                            ' The cleared value and cleared time are copied, and
                            ' ClearedValueIncluded is set, only when both element 9 and element 11
                            ' are present. If just one of them is set, neither is copied.
                            If rawAlarmData(Ind + 9) IsNot Nothing AndAlso rawAlarmData(Ind + 11) IsNot Nothing Then
                                alarmDataObject.ClearedValueIncluded = True
                                alarmDataObject.ClearedValue = CType(rawAlarmData(Ind + 9), Double)
                                alarmDataObject.ClearedDateTime = CType(rawAlarmData(Ind + 11), Date)
                            End If
                            ' Offset 10 is always read, so a Nothing there converts to the default
                            ' Date value.
                            alarmDataObject.AlarmDateTime = CType(rawAlarmData(Ind + 10), Date)
                            If rawAlarmData(Ind + 12) IsNot Nothing Then
                                alarmDataObject.AckedDateIncluded = True
                                alarmDataObject.AckedDateTime = CType(rawAlarmData(Ind + 12), Date)
                            End If
                            ' Each higher version adds fields at fixed offsets: 13 from version 2,
                            ' 14 from version 4, 15 to 17 from version 5, 18 and 19 from version
                            ' 6, and 20 from version 7.
                            If httpVersion > 1 Then
                                alarmDataObject.AckedUser = CType(rawAlarmData(Ind + 13), String)
                            End If
                            If httpVersion >= 4 Then
                                alarmDataObject.Units = CType(rawAlarmData(Ind + 14), String)
                            End If
                            If httpVersion >= 5 Then
                                alarmDataObject.AlarmLimit = CType(rawAlarmData(Ind + 15), Double)
                                alarmDataObject.Document = CType(rawAlarmData(Ind + 16), String)
                                alarmDataObject.Comment = CType(rawAlarmData(Ind + 17), String)
                            End If
                            ' In history mode no permissions are computed, so OKToDeleteAlarms and
                            ' OKToComment keep their defaults. The three feature lookups run at
                            ' most once per packet, on the first record that needs them.
                            If httpVersion >= 6 AndAlso m_HistoryMode = False Then
                                If CheckedSecurity = False Then
                                    SecurityDeleteAlarms = saveSecurity.GetEnableFeature("DeleteAlarms")
                                    SecurityAddComments = saveSecurity.GetEnableFeature("AddAlarmComments")
                                    SecurityEditComments = saveSecurity.GetEnableFeature("EditAlarmComments")
                                    CheckedSecurity = True
                                End If
                                alarmDataObject.OKToDeleteAlarms = SecurityDeleteAlarms
                                ' When element 18 is True, OKToComment follows the
                                ' AddAlarmComments feature alone. Otherwise it is granted by
                                ' EditAlarmComments or when m_User equals the user in element 19.
                                ' Example: "op1" without EditAlarmComments gets True when element
                                ' 18 is False and element 19 is "op1", and False when element 19
                                ' is "op2".
                                Dim bInclude As Boolean = CType(rawAlarmData(Ind + 18), Boolean)
                                Dim strUser As String = CType(rawAlarmData(Ind + 19), String)
                                Dim bOkToComment As Boolean
                                If bInclude = True Then
                                    If SecurityAddComments = True Then
                                        bOkToComment = True
                                    Else
                                        bOkToComment = False
                                    End If
                                Else
                                    If SecurityEditComments = True Then
                                        bOkToComment = True
                                    ElseIf m_User = strUser Then
                                        bOkToComment = True
                                    Else
                                        bOkToComment = False
                                    End If
                                End If
                                alarmDataObject.OKToComment = bOkToComment
                            End If
                            If httpVersion >= 7 Then
                                alarmDataObject.TimeOffset = CType(rawAlarmData(Ind + 20), Integer)
                            End If
                            alarmDataObjectList.Add(alarmDataObject)
                        End If
                    Next
                End SyncLock

                ' The packet is enqueued even with an empty Alarms array, for example when every
                ' record was filtered out, so the client still receives the header.
                alarmPacket.Alarms = alarmDataObjectList.ToArray()
                Me.queueSyncMessages.Enqueue(alarmPacket)
                Me.QueuedAlarmCount += ActualAlarmCount
            Else

                ' In the legacy format the Object array mirrors the input header and records but
                ' holds only the sent alarms. Computed permissions replace elements 18 and 19, and
                ' the time offsets move to the end.
                Dim tmpData As New List(Of Object)
                Dim httpVersion As Integer = CType(rawAlarmData(0), Integer)
                tmpData.Add(httpVersion)
                tmpData.Add(rawAlarmData(1))
                Dim PacketType As Integer = CType(rawAlarmData(2), Integer)
                tmpData.Add(PacketType)
                Dim AlarmCount As Integer = CType(rawAlarmData(3), Integer)
                ' Placeholder for the alarm count; element 3 of the final array is overwritten
                ' with the number actually sent once filtering is done.
                tmpData.Add(0)
                tmpData.Add(rawAlarmData(4))
                ' Element 5 is copied only for packet type 3. Exiting on a short packet here still
                ' leaves the queue untouched, because tmpData is not enqueued yet.
                If PacketType = 3 Then
                    If TotalSize < 6 Then Exit Sub
                    tmpData.Add(rawAlarmData(5))
                End If

                ' This width table and the filter pass below repeat the Protobuf branch, so any
                ' change to widths or filtering rules must be made in both branches.
                Dim NumberOfProperties As Integer
                If httpVersion >= 6 Then
                    If httpVersion >= 7 Then
                        NumberOfProperties = 21
                    Else
                        NumberOfProperties = 20
                    End If
                ElseIf httpVersion > 1 Then
                    If httpVersion >= 4 Then
                        NumberOfProperties = 15
                        If httpVersion >= 5 Then
                            NumberOfProperties = 18
                        End If
                    Else
                        NumberOfProperties = 14
                    End If
                Else
                    NumberOfProperties = 13
                End If

                Dim numberToSkip As Integer
                If PacketType = 3 Then
                    numberToSkip = 6
                Else
                    numberToSkip = 5
                End If
                Dim saveSecurity As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(m_User, m_Password, localMasterOverride)
                ' Holds one time offset per sent alarm, kept apart so the offsets can be appended
                ' after all the records.
                Dim tmpOffsetList As New List(Of Object)


                Dim CheckedSecurity As Boolean = False
                Dim SecurityDeleteAlarms As Boolean
                Dim SecurityAddComments As Boolean
                Dim SecurityEditComments As Boolean
                SyncLock m_AlarmGroups
                    If PacketType = 0 Then
                        m_SentAlarms.Clear() 'need to clear the already sent alarm list before checking for if it needs to be sent next
                    End If
                    For httpInd = 0 To AlarmCount - 1
                        Ind = numberToSkip + httpInd * NumberOfProperties

                        Dim AlarmID As String = CType(rawAlarmData(Ind + 0), String)
                        Dim AlarmType As String = CType(rawAlarmData(Ind + 1), String)

                        Dim Group As String = CType(rawAlarmData(Ind + 2), String)
                        Dim Priority As Integer = CType(rawAlarmData(Ind + 3), Integer)
                        Dim AlarmText As String = CType(rawAlarmData(Ind + 4), String)
                        Dim AlarmActive As Boolean = CType(rawAlarmData(Ind + 5), Boolean)
                        Dim AlarmAcked As Boolean = CType(rawAlarmData(Ind + 6), Boolean)
                        Dim SendAlarm As Boolean = False

                        If m_AlarmGroups.Count < 1 Then
                            SendAlarm = True ' no filters, so just send
                        ElseIf m_AlarmGroups.ContainsKey(Group) = True Then
                            SendAlarm = True ' matched the exact alarm group
                        ElseIf m_StartsWithAlarmGroups.GetLength(0) > 0 Then
                            For Each TmpString In m_StartsWithAlarmGroups
                                If Group.StartsWith(TmpString) = True Then
                                    SendAlarm = True
                                End If
                            Next
                        End If

                        If SendAlarm = True Then
                            If m_AlarmTypes.ContainsKey(AlarmType) = False Then SendAlarm = False
                        End If

                        If SendAlarm = True Then
                            If (Priority >= m_MinPriority And Priority <= m_MaxPriority) = False Then
                                SendAlarm = False
                            End If
                        End If

                        If SendAlarm = True Then
                            If AlarmActive = True And AlarmAcked = False Then
                                If m_IncludeActive = False Then
                                    SendAlarm = False
                                End If
                            ElseIf AlarmActive = True And AlarmAcked = True Then
                                If m_IncludeActiveAcked = False Then
                                    SendAlarm = False
                                End If
                            ElseIf AlarmActive = False And AlarmAcked = False Then
                                If m_IncludeNotActive = False Then
                                    SendAlarm = False
                                End If
                            ElseIf AlarmActive = False And AlarmAcked = True Then
                                If m_IncludeNotActiveAcked = False Then
                                    SendAlarm = False
                                End If
                            End If
                            If SendAlarm = False Then
                                If m_SentAlarms.ContainsKey(AlarmID) = True Then
                                    SendAlarm = True
                                End If
                            End If
                        End If

                        If SendAlarm = True Then
                            If AlarmText = "DELETEALARM" Then
                                m_SentAlarms.Remove(AlarmID)
                            Else
                                If m_SentAlarms.ContainsKey(AlarmID) Then
                                    m_SentAlarms(AlarmID) = AlarmText
                                Else
                                    m_SentAlarms.Add(AlarmID, AlarmText)
                                End If
                            End If
                            ActualAlarmCount = ActualAlarmCount + 1
                            ' Each sent record is written inline with the version's width minus
                            ' the time offset: 13 fields for version 1, 14 for versions 2 and 3,
                            ' 15 for version 4, 18 for version 5, and 20 for version 6 and up.
                            tmpData.Add(rawAlarmData(Ind + 0)) 'AlarmID
                            tmpData.Add(rawAlarmData(Ind + 1)) 'AlarmType
                            tmpData.Add(rawAlarmData(Ind + 2)) 'AlarmGroup
                            tmpData.Add(rawAlarmData(Ind + 3)) 'AlarmPriority
                            tmpData.Add(AlarmText) 'AlarmText
                            tmpData.Add(rawAlarmData(Ind + 5)) 'AlarmActive
                            tmpData.Add(rawAlarmData(Ind + 6)) 'AlarmAcked
                            tmpData.Add(rawAlarmData(Ind + 7)) 'DelayTime
                            tmpData.Add(rawAlarmData(Ind + 8)) 'AlarmValue
                            tmpData.Add(rawAlarmData(Ind + 9)) 'ClearedValue
                            tmpData.Add(rawAlarmData(Ind + 10)) 'AlarmDateTime
                            tmpData.Add(rawAlarmData(Ind + 11)) 'ClearedDateTime
                            tmpData.Add(rawAlarmData(Ind + 12)) 'AckedDateTime
                            If httpVersion > 1 Then
                                tmpData.Add(rawAlarmData(Ind + 13)) 'AckUser
                            End If
                            If httpVersion >= 4 Then
                                tmpData.Add(rawAlarmData(Ind + 14))
                            End If
                            If httpVersion >= 5 Then
                                'add the AlarmLimit, Document and Comment
                                tmpData.Add(rawAlarmData(Ind + 15))
                                tmpData.Add(rawAlarmData(Ind + 16))
                                tmpData.Add(rawAlarmData(Ind + 17))
                            End If
                            ' Version 6 and above always add two fields here, so the record width
                            ' stays fixed. History mode passes raw elements 18 and 19 through;
                            ' otherwise the computed OKToDelete and OKToComment flags take their
                            ' place, using the same rules as the Protobuf branch.
                            If httpVersion >= 6 Then
                                'add OKToDelete and OKToComment
                                If m_HistoryMode = True Then
                                    'not used by the client
                                    tmpData.Add(rawAlarmData(Ind + 18))
                                    tmpData.Add(rawAlarmData(Ind + 19))
                                Else
                                    If CheckedSecurity = False Then
                                        SecurityDeleteAlarms = saveSecurity.GetEnableFeature("DeleteAlarms")
                                        SecurityAddComments = saveSecurity.GetEnableFeature("AddAlarmComments")
                                        SecurityEditComments = saveSecurity.GetEnableFeature("EditAlarmComments")
                                        CheckedSecurity = True
                                    End If
                                    tmpData.Add(SecurityDeleteAlarms)
                                    Dim bInclude As Boolean = CType(rawAlarmData(Ind + 18), Boolean)
                                    Dim strUser As String = CType(rawAlarmData(Ind + 19), String)
                                    Dim bOkToComment As Boolean
                                    If bInclude = True Then
                                        If SecurityAddComments = True Then
                                            bOkToComment = True
                                        Else
                                            bOkToComment = False
                                        End If
                                    Else
                                        If SecurityEditComments = True Then
                                            bOkToComment = True
                                        ElseIf m_User = strUser Then
                                            bOkToComment = True
                                        Else
                                            bOkToComment = False
                                        End If
                                    End If
                                    tmpData.Add(bOkToComment)
                                End If
                            End If
                            ' Every sent alarm adds exactly one offset, which is zero when the
                            ' version carries none, so the tail always has ActualAlarmCount
                            ' entries.
                            If httpVersion >= 7 Then
                                'need to send it for any version 7 or higher since it is variable length
                                tmpOffsetList.Add(rawAlarmData(Ind + 20))
                            Else
                                'not set in older versions
                                tmpOffsetList.Add(0)
                            End If
                        End If
                    Next
                End SyncLock

                ' Example: version 7, packet type 0 and two alarms sent give 5 header elements, 2
                ' * 20 inline fields and 2 offsets, 47 elements in total. When nothing was sent,
                ' only the header remains.
                If tmpOffsetList.Count > 0 Then
                    'add the time offsets at the end
                    tmpData.AddRange(tmpOffsetList)
                End If
                ' tmpData always holds at least the five header values here, so the array has at
                ' least five elements and index 3 exists.
                Dim finalArray(tmpData.Count - 1) As Object
                tmpData.CopyTo(finalArray, 0)

                'set the ActualAlarmCount
                finalArray(3) = ActualAlarmCount


                Me.queueSyncMessages.Enqueue(finalArray)
                Me.QueuedAlarmCount += ActualAlarmCount
            End If

        Catch ex As Exception
            If ZalreZo.OASLogs.m_LogErrors Then ZalreZo.OASLogs.LogError("ClassAlarmDataSendThread: AddRawData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Drops every pending message and resets the counter together; m_SentAlarms and the filters
    ''' stay as they are.
    ''' </summary>
    Friend Sub ClearQueue()
        Me.queueSyncMessages.Clear()
        Me.QueuedAlarmCount = 0
    End Sub


End Class


''' <summary>
''' Plain holder for one alarm's fields; the constructor assigns each argument to the matching field
''' without any checks.
''' </summary>
Public Class ClassAlarmHolder
    Friend AlarmID As String
    Friend AlarmType As String
    Friend AlarmGroup As String
    Friend AlarmPriority As Integer
    Friend AlarmText As String

    Friend AlarmActive As Boolean
    Friend AlarmAcked As Boolean
    Friend DelayTime As Integer
    Friend AlarmValue As Double
    Friend ClearedValue As Double
    Friend AlarmDateTime As DateTime
    Friend ClearedDateTime As DateTime
    Friend AckedDateTime As DateTime
    Friend AckUser As String

    Friend AlarmUnits As String
    Friend AlarmLimit As Double
    Friend Document As String
    Friend Comment As String
    Friend OKToDelete As Boolean
    Friend OKToComment As Boolean
    Friend TimeOffset As Integer


    Public Sub New(ByVal NewAlarmID As String, ByVal NewAlarmType As String, ByVal NewAlarmGroup As String, ByVal NewAlarmPriority As Integer, ByVal NewAlarmText As String, ByVal NewAlarmActive As Boolean, ByVal NewAlarmAcked As Boolean, ByVal NewDelayTime As Integer,
     ByVal NewAlarmValue As Double, ByVal NewClearedValue As Double, ByVal NewAlarmDateTime As DateTime, ByVal NewClearedDateTime As DateTime, ByVal NewAckedDateTime As DateTime, ByVal NewAckUser As String, ByVal NewAlarmUnits As String, ByVal NewAlarmLimit As Double,
     ByVal NewDocument As String, ByVal NewComment As String, ByVal NewOKToDelete As Boolean, ByVal NewOKToComment As Boolean, ByVal NewTimeOffset As Integer)
        AlarmID = NewAlarmID
        AlarmType = NewAlarmType
        AlarmGroup = NewAlarmGroup
        AlarmPriority = NewAlarmPriority
        AlarmText = NewAlarmText

        AlarmActive = NewAlarmActive
        AlarmAcked = NewAlarmAcked
        DelayTime = NewDelayTime
        AlarmValue = NewAlarmValue
        ClearedValue = NewClearedValue
        AlarmDateTime = NewAlarmDateTime
        ClearedDateTime = NewClearedDateTime
        AckedDateTime = NewAckedDateTime
        AckUser = NewAckUser

        AlarmUnits = NewAlarmUnits
        AlarmLimit = NewAlarmLimit
        Document = NewDocument
        Comment = NewComment
        OKToDelete = NewOKToDelete
        OKToComment = NewOKToComment
        TimeOffset = NewTimeOffset
    End Sub
End Class
''' <summary>
''' Carries a list of alarm IDs together with security credentials and a user name. The constructor
''' copies the ID array, so later changes to the caller's array do not reach this object, and
''' NewAlarmIDs must not be Nothing because GetLength is called on it unchecked.
''' </summary>
Public Class ClassAlarmIDsAndUser
    Friend SecUserName As String
    Friend SecPasswordEncrypted As String
    Friend AlarmIDs() As String
    Friend User As String

    Public Sub New(ByVal NewSecUserName As String, ByVal NewSecPasswordEncrypted As String, ByVal NewAlarmIDs() As String, ByVal NewUser As String)
        SecUserName = NewSecUserName
        SecPasswordEncrypted = NewSecPasswordEncrypted
        ReDim AlarmIDs(NewAlarmIDs.GetLength(0) - 1)
        NewAlarmIDs.CopyTo(AlarmIDs, 0)
        User = NewUser
    End Sub
End Class

''' <summary>
''' Carries alarm IDs to acknowledge along with the acknowledging user's security limits, and
''' answers per alarm through CheckIfOKToAck.
''' </summary>
Public Class ClassAlarmIDsWithUser
    Friend AlarmIDs() As String
    Friend User As String
    Friend CheckForSecurity As Boolean
    Friend SecMinPriority As Integer
    Friend SecMaxPriority As Integer
    Friend SecGroupsDisableAll As Boolean
    ''' <summary>
    ''' Both tables key group names in upper case for case-insensitive lookups; names that differ
    ''' only in case collapse to the first one given.
    ''' </summary>
    Friend SecGroupsIncludeHashtable As New Dictionary(Of String, Object)
    Friend SecGroupsDisableHashtable As New Dictionary(Of String, Object)

    Public Sub New(ByVal AckedAlarmIDs() As String, ByVal AckedUser As String, ByVal localCheckForSecurity As Boolean, ByVal localSecMinPriority As Integer, ByVal localSecMaxPriority As Integer, ByVal localSecGroupsDisableAll As Boolean,
                   ByVal IncludeGroups() As String, ByVal DisableGroups() As String)
        ' The ID array is copied. The security limits and group tables are filled only when
        ' localCheckForSecurity is True; otherwise they keep their defaults and CheckIfOKToAck
        ' never reads them. A Nothing AckedAlarmIDs throws, the exception is logged, and fields
        ' assigned after that point keep their defaults.
        Try
            ReDim AlarmIDs(AckedAlarmIDs.GetLength(0) - 1)
            AckedAlarmIDs.CopyTo(AlarmIDs, 0)
            User = AckedUser
            CheckForSecurity = localCheckForSecurity
            If localCheckForSecurity = True Then
                SecMinPriority = localSecMinPriority
                SecMaxPriority = localSecMaxPriority
                SecGroupsDisableAll = localSecGroupsDisableAll
                Dim TmpString As String
                If IncludeGroups IsNot Nothing Then
                    For Each TmpString In IncludeGroups
                        If SecGroupsIncludeHashtable.ContainsKey(TmpString.ToUpper) = False Then SecGroupsIncludeHashtable.Add(TmpString.ToUpper, TmpString)
                    Next
                End If
                If DisableGroups IsNot Nothing Then
                    For Each TmpString In DisableGroups
                        If SecGroupsDisableHashtable.ContainsKey(TmpString.ToUpper) = False Then SecGroupsDisableHashtable.Add(TmpString.ToUpper, TmpString)
                    Next
                End If
            End If
        Catch ex As Exception
            If ZalreZo.OASLogs.m_LogErrors Then ZalreZo.OASLogs.LogError("ClassAlarmIDsWithUser: AckedAlarmIDs: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' With SecGroupsDisableAll set, only groups in the include table may be acknowledged;
    ''' otherwise every group may be except those in the disable table. Example: min 0, max 500,
    ''' DisableAll True and include "BOILER" give True for priority 300 in "boiler", False for
    ''' priority 600, and False for priority 300 in "pump". An exception, such as one from a Nothing
    ''' AlarmGroup, is logged and the function returns False.
    ''' </summary>
    Friend Function CheckIfOKToAck(ByVal Priority As Integer, ByVal AlarmGroup As String) As Boolean
        Try
            If CheckForSecurity = False Then Return True
            If Priority < SecMinPriority Then Return False
            If Priority > SecMaxPriority Then Return False
            If SecGroupsDisableAll = True Then
                If SecGroupsIncludeHashtable.ContainsKey(AlarmGroup.ToUpper) = True Then Return True
                Return False
            Else
                If SecGroupsDisableHashtable.ContainsKey(AlarmGroup.ToUpper) = True Then Return False
                Return True
            End If
        Catch ex As Exception
            If ZalreZo.OASLogs.m_LogErrors Then ZalreZo.OASLogs.LogError("ClassAlarmIDsWithUser: CheckIfOKToAck: Main Exception: " & ex.Message)
        End Try
    End Function

End Class
