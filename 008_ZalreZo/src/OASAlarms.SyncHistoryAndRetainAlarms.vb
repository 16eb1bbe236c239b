' Serves alarm history requests and keeps the real-time alarm list across restarts. The Secure
' entry points forward to private methods. Those either run the matching Process method at once
' (when CallDirectly or OASRuntime.m_Stopped is set) or box their arguments into
' OASAlarmLog.m_AlarmDBConfigQueue under a method name. Each Process method parses the date
' strings and asks OASAlarmLog.AlarmDBs for the history. It then creates or refreshes the
' ClassAlarmDataSendThread kept for that instance GUID in
' ModuleCommon.m_colHistoryAlarmInstanceGUIDs. StoreRealTimeAlarms writes colAlarms to a binary
' file, and LoadRealTimeAlarms reads it back and pushes each alarm's state onto its tag.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Management
Imports ZalreZo.OASTags

Partial Friend Class OASAlarms

#Region "Declarations"

#End Region

#Region "Process Methods"

    ''' <summary>
    ''' Runs an unfiltered history request with no security check of its own; SecUserName and
    ''' SecPasswordEncrypted are accepted but never read here. It asks AlarmDBs with 0 as the fifth
    ''' argument and leaves the entry's Version untouched, unlike the user variant below.
    ''' </summary>
    Friend Shared Sub localSyncHistoryAlarmDataWithStringsProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal HistoryMatchingIndex As Integer, ByVal FromWebAlarm As Boolean)
        Try
            ' These two shared fields are set before the dates are parsed, so they are updated
            ' even when a bad date string makes the call exit without any history request.
            m_LastAlarmHistoryRefreshOrStillPendingUTC = Date.UtcNow
            m_AlarmHistoryIsPending = True

            Dim MyStart As Date
            Dim MyEnd As Date
            ' The dates are read with this one culture object rather than the thread's current
            ' culture. The True argument lets user overrides apply when that culture is also the
            ' current one.
            Dim cultureInfo As New CultureInfo(1033, True)
            Try
                MyStart = Convert.ToDateTime(StartDateTime, cultureInfo)
                MyEnd = Convert.ToDateTime(EndDateTime, cultureInfo)
            Catch ex As Exception
                Exit Sub
            End Try

            ' The database request is issued before the registry entry for the GUID exists or is
            ' reset below.
            OASAlarmLog.AlarmDBs.HistoryAlarmData(AlarmInstanceGUID, MyStart, MyEnd, HistoryMatchingIndex, 0, FromWebAlarm)

            Dim found As ClassAlarmDataSendThread
            ' The lock covers lookup, insert and update together, so two requests for the same
            ' GUID cannot both add an entry. The lock order is the registry first, then the
            ' entry's queueSyncMessages; keep that order in any code that takes both.
            SyncLock ModuleCommon.m_colHistoryAlarmInstanceGUIDs
                found = Nothing
                If ModuleCommon.m_colHistoryAlarmInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then
                    found = CType(ModuleCommon.m_colHistoryAlarmInstanceGUIDs(AlarmInstanceGUID), ClassAlarmDataSendThread)
                End If
                If found Is Nothing Then
                    found = New ClassAlarmDataSendThread
                    ModuleCommon.m_colHistoryAlarmInstanceGUIDs.Add(AlarmInstanceGUID, found)
                Else
                    ' A reused entry keeps its other settings; only its creation time is
                    ' refreshed, along with the flag and queue below.
                    found.TimeCreated = Date.UtcNow
                End If
                found.SyncConnection = True
                ' The queue is reset under its own lock because other code may read or write
                ' queueSyncMessages while the entry is live.
                SyncLock found.queueSyncMessages
                    found.ClearQueue()
                End SyncLock
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryAlarmDataWithStrings: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks security before deciding how to run, so a refused request is neither run nor queued.
    ''' With localMasterOverride set, the check is skipped. Otherwise the check runs when global
    ''' SecurityEnableAll is off or security is not Ready. The user's group must exist, have
    ''' EnableAll set, and security must be Ready. A lookup that throws also ends the call silently.
    ''' </summary>
    Private Shared Sub localSyncHistoryAlarmDataWithStringsAndUser(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal HistoryMatchingIndex As Integer, ByVal CallDirectly As Boolean, ByVal FromWebAlarm As Boolean, ByVal localMasterOverride As Boolean)
        Try

            If localMasterOverride = False AndAlso (ModuleCommon.SecurityEnableAll = False Or OASSecurity.Securities.Ready() = False) Then
                Try
                    Dim sg As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                    If sg Is Nothing Then Exit Sub
                    If Not sg.EnableAll Or OASSecurity.Securities.Ready() = False Then Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try
            End If

            ' CallDirectly or a stopped runtime runs the work on this thread; otherwise it is
            ' deferred to the config queue.
            If CallDirectly Or OASRuntime.m_Stopped Then
                localSyncHistoryAlarmDataWithStringsAndUserProcess(SecUserName, SecPasswordEncrypted, AlarmInstanceGUID, StartDateTime, EndDateTime, HistoryMatchingIndex, FromWebAlarm)
            Else
                ' The seven values here are indexed in parameter order for the queue reader.
                Dim p(6) As Object
                p(0) = SecUserName
                p(1) = SecPasswordEncrypted
                p(2) = AlarmInstanceGUID
                p(3) = StartDateTime
                p(4) = EndDateTime
                p(5) = HistoryMatchingIndex
                p(6) = FromWebAlarm

                ' Each queued item gets a fresh GUID string as its ID. The method name string and
                ' the order of p must match whatever reads m_AlarmDBConfigQueue. p(5) holds a
                ' boxed Integer and p(6) a boxed Boolean.
                Dim myNewID As String = Guid.NewGuid.ToString
                SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                    OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSyncHistoryAlarmDataWithStringsAndUser", p, myNewID))
                End SyncLock
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryAlarmDataWithStringsAndUser: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the plain Process method, but it passes 1 as the fifth argument to
    ''' HistoryAlarmData and marks the registry entry with Version 1.
    ''' </summary>
    Friend Shared Sub localSyncHistoryAlarmDataWithStringsAndUserProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal HistoryMatchingIndex As Integer, ByVal FromWebAlarm As Boolean)
        Try
            m_LastAlarmHistoryRefreshOrStillPendingUTC = Date.UtcNow
            m_AlarmHistoryIsPending = True

            Dim MyStart As Date
            Dim MyEnd As Date
            Dim cultureInfo As New CultureInfo(1033, True)
            Try
                MyStart = Convert.ToDateTime(StartDateTime, cultureInfo)
                MyEnd = Convert.ToDateTime(EndDateTime, cultureInfo)
            Catch ex As Exception
                Exit Sub
            End Try

            OASAlarmLog.AlarmDBs.HistoryAlarmData(AlarmInstanceGUID, MyStart, MyEnd, HistoryMatchingIndex, 1, FromWebAlarm)

            Dim found As ClassAlarmDataSendThread
            SyncLock ModuleCommon.m_colHistoryAlarmInstanceGUIDs
                found = Nothing
                If ModuleCommon.m_colHistoryAlarmInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then
                    found = CType(ModuleCommon.m_colHistoryAlarmInstanceGUIDs(AlarmInstanceGUID), ClassAlarmDataSendThread)
                End If
                If found Is Nothing Then
                    found = New ClassAlarmDataSendThread
                    ModuleCommon.m_colHistoryAlarmInstanceGUIDs.Add(AlarmInstanceGUID, found)
                Else
                    found.TimeCreated = Date.UtcNow
                End If
                found.SyncConnection = True
                ' Version is set on every call, so a reused entry that last served a filtered
                ' request drops back to 1.
                found.Version = 1
                SyncLock found.queueSyncMessages
                    found.ClearQueue()
                End SyncLock
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryAlarmDataWithStringsAndUser: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the user variant, this does no security check before queuing; the check and the group
    ''' filtering happen in the Process method. localMasterOverride therefore travels in the queued
    ''' parameters.
    ''' </summary>
    Private Shared Sub localSyncHistoryAlarmDataWithStringsAndUserAndFilter(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal HistoryMatchingIndex As Integer, ByVal AlarmGroups As String(), ByVal MinPriority As Integer, ByVal MaxPriority As Integer, ByVal AlarmTypes As String(), ByVal IncludeActive As Boolean, ByVal IncludeActiveAcked As Boolean, ByVal IncludeNotActive As Boolean, ByVal IncludeNotActiveAcked As Boolean, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal FromWebAlarm As Boolean, ByVal UseProtobuf As Boolean, ByVal localMasterOverride As Boolean, ByVal FromREST As Boolean)
        Try

            If CallDirectly Or OASRuntime.m_Stopped Then
                localSyncHistoryAlarmDataWithStringsAndUserAndFilterProcess(SecUserName, SecPasswordEncrypted, AlarmInstanceGUID, StartDateTime, EndDateTime, HistoryMatchingIndex, AlarmGroups, MinPriority, MaxPriority, AlarmTypes, IncludeActive, IncludeActiveAcked, IncludeNotActive, IncludeNotActiveAcked, Version, FromWebAlarm, UseProtobuf, localMasterOverride, FromREST)
            Else
                ' Nineteen slots follow the Process method's parameter order. CallDirectly has no
                ' slot because it only decides whether to queue. Arrays and booleans are stored
                ' boxed, so the reader must cast each slot back to its parameter type.
                Dim p(18) As Object
                p(0) = SecUserName
                p(1) = SecPasswordEncrypted
                p(2) = AlarmInstanceGUID
                p(3) = StartDateTime
                p(4) = EndDateTime
                p(5) = HistoryMatchingIndex
                p(6) = AlarmGroups
                p(7) = MinPriority
                p(8) = MaxPriority
                p(9) = AlarmTypes
                p(10) = IncludeActive
                p(11) = IncludeActiveAcked
                p(12) = IncludeNotActive
                p(13) = IncludeNotActiveAcked
                p(14) = Version
                p(15) = FromWebAlarm
                p(16) = UseProtobuf
                p(17) = localMasterOverride
                p(18) = FromREST

                Dim myNewID As String = Guid.NewGuid.ToString
                SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                    OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSyncHistoryAlarmDataWithStringsAndUserAndFilter", p, myNewID))
                End SyncLock
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryAlarmDataWithStringsAndUserAndFilter: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Narrows the requested groups and priority range to what the user's security group allows,
    ''' then issues a filtered history request. It also stores the filter, user and format on the
    ''' registry entry for that GUID. When localMasterOverride is set or global SecurityEnableAll is
    ''' on, the request passes through unchanged.
    ''' </summary>
    Friend Shared Sub localSyncHistoryAlarmDataWithStringsAndUserAndFilterProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal HistoryMatchingIndex As Integer, ByVal AlarmGroups As String(), ByVal MinPriority As Integer, ByVal MaxPriority As Integer, ByVal AlarmTypes As String(), ByVal IncludeActive As Boolean, ByVal IncludeActiveAcked As Boolean, ByVal IncludeNotActive As Boolean, ByVal IncludeNotActiveAcked As Boolean, ByVal Version As Integer, ByVal FromWebAlarm As Boolean, ByVal UseProtobuf As Boolean, ByVal localMasterOverride As Boolean, ByVal FromREST As Boolean)
        Try
            ' Any exception inside this block, including a failed group lookup, exits without
            ' issuing a request.
            If localMasterOverride = False And ModuleCommon.SecurityEnableAll = False Then
                Try
                    Dim sg As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                    If sg Is Nothing Then Exit Sub
                    ' Narrowing applies when the group lacks EnableAll or security is not Ready. A
                    ' group with EnableAll and Ready security gets its request as sent.
                    If Not sg.EnableAll Or OASSecurity.Securities.Ready() = False Then
                        Dim AllowAllAlarmHistoryGroups As Boolean = sg.AlarmHistoryGroupsDisableAll
                        Dim AllowAlarmHistoryGroups As String() = sg.AlarmHistoryGroupsIncludeList
                        Dim DisableAlarmHistoryGroups As String() = sg.AlarmHistoryGroupsDisableList
                        Dim MinAlarmHistoryPriority As Integer = sg.AlarmHistoryMinPriority
                        Dim MaxAlarmHistoryPriority As Integer = sg.AlarmHistoryMaxPriority
                        ' The range is clamped to the user's limits. For example, a request of
                        ' 0..1000 with limits 100..500 becomes 100..500. A request of 200..300
                        ' stays unchanged. Nothing here ensures Min stays at or below Max.
                        If MinPriority < MinAlarmHistoryPriority Then
                            MinPriority = MinAlarmHistoryPriority
                        End If
                        If MaxPriority > MaxAlarmHistoryPriority Then
                            MaxPriority = MaxAlarmHistoryPriority
                        End If

                        ' A Nothing array is treated like an empty one, so it takes the
                        ' empty-request path below.
                        If AlarmGroups Is Nothing Then AlarmGroups = New String() {}
                        Dim outList As New List(Of String)
                        ' An empty request resolves from the user's lists. With
                        ' AlarmHistoryGroupsDisableAll set, it becomes the include list, or only the
                        ' fixed string below when that list is missing or empty. Without
                        ' it, it becomes every known group not in the disable list. If neither
                        ' applies, it stays empty.
                        If AlarmGroups.GetLength(0) < 1 Then
                            If AllowAllAlarmHistoryGroups Then
                                If AllowAlarmHistoryGroups IsNot Nothing AndAlso AllowAlarmHistoryGroups.GetLength(0) > 0 Then
                                    AlarmGroups = AllowAlarmHistoryGroups
                                Else
                                    AlarmGroups = New String() {"cvasdf3ht3HNFh257NFEh4"}
                                End If

                            ElseIf DisableAlarmHistoryGroups IsNot Nothing AndAlso DisableAlarmHistoryGroups.GetLength(0) > 0 Then
                                ' The fixed string always goes first in the list built here.
                                outList.Add("cvasdf3ht3HNFh257NFEh4")
                                ' Disabled names are keyed by upper case, so matching ignores
                                ' case, and duplicate names in the list collapse to one key.
                                Dim adic As New Dictionary(Of String, Object)
                                For Each ag As String In DisableAlarmHistoryGroups
                                    If adic.ContainsKey(ag.ToUpper) = False Then
                                        adic.Add(ag.ToUpper, ag)
                                    End If
                                Next

                                ' The built-in group names are added to the shared colAlarmGroups,
                                ' under its lock, before the scan. They stay there after this call
                                ' and are seen by every later reader.
                                SyncLock ModuleCommon.colAlarmGroups
                                    If ModuleCommon.colAlarmGroups.ContainsKey("System") = False Then ModuleCommon.colAlarmGroups.Add("System", "System")
                                    If ModuleCommon.colAlarmGroups.ContainsKey("DataLog") = False Then ModuleCommon.colAlarmGroups.Add("DataLog", "DataLog")
                                    If ModuleCommon.colAlarmGroups.ContainsKey("OPC") = False Then ModuleCommon.colAlarmGroups.Add("OPC", "OPC")
                                    If ModuleCommon.colAlarmGroups.ContainsKey("Tag Client") = False Then ModuleCommon.colAlarmGroups.Add("Tag Client", "Tag Client")
                                    If ModuleCommon.colAlarmGroups.ContainsKey("Operator Events") = False Then ModuleCommon.colAlarmGroups.Add("Operator Events", "Operator Events")
                                    If ModuleCommon.colAlarmGroups.ContainsKey("OPC Alarm And Event") = False Then ModuleCommon.colAlarmGroups.Add("OPC Alarm And Event", "OPC Alarm And Event")
                                    If ModuleCommon.colAlarmGroups.ContainsKey("Communications") = False Then ModuleCommon.colAlarmGroups.Add("Communications", "Communications")
                                    If ModuleCommon.colAlarmGroups.ContainsKey(OASFileDataSource.FileDataSourceAlarmGroup) = False Then ModuleCommon.colAlarmGroups.Add(OASFileDataSource.FileDataSourceAlarmGroup, OASFileDataSource.FileDataSourceAlarmGroup)
                                    ' Each known group whose upper-case name is not disabled is
                                    ' kept. For example, with known groups {System, OPC, Boiler}
                                    ' and a disable list {"opc"}, the result is {fixed string,
                                    ' System, Boiler}.
                                    For Each s As String In ModuleCommon.colAlarmGroups.Values
                                        If adic.ContainsKey(s.ToUpper) = False Then
                                            outList.Add(s)
                                        End If
                                    Next
                                End SyncLock
                                AlarmGroups = outList.ToArray

                            End If

                        Else
                            ' With AlarmHistoryGroupsDisableAll set, the include list acts as a
                            ' whitelist over the requested groups.
                            If AllowAllAlarmHistoryGroups Then
                                outList.Add("cvasdf3ht3HNFh257NFEh4")
                                Dim adic As New Dictionary(Of String, Object)
                                For Each ag As String In AllowAlarmHistoryGroups
                                    If adic.ContainsKey(ag.ToUpper) = False Then
                                        adic.Add(ag.ToUpper, ag)
                                    End If
                                Next
                                ' Only requested groups found in the include list survive, matched
                                ' without regard to case. For example, a request of {Boiler,
                                ' Pumps} with an include list {"pumps"} gives {fixed string,
                                ' Pumps}. Requested names keep their own spelling, and duplicates
                                ' in the request are kept.
                                For Each s As String In AlarmGroups
                                    If adic.ContainsKey(s.ToUpper) Then
                                        outList.Add(s)
                                    End If
                                Next
                                AlarmGroups = outList.ToArray
                            Else
                                ' Without that flag, the disable list acts as a blacklist. For
                                ' example, a request of {Boiler, Pumps} with a disable list
                                ' {"BOILER"} gives {fixed string, Pumps}.
                                outList.Add("cvasdf3ht3HNFh257NFEh4")
                                Dim adic As New Dictionary(Of String, Object)
                                For Each ag As String In DisableAlarmHistoryGroups
                                    If adic.ContainsKey(ag.ToUpper) = False Then
                                        adic.Add(ag.ToUpper, ag)
                                    End If
                                Next
                                For Each s As String In AlarmGroups
                                    If adic.ContainsKey(s.ToUpper) = False Then
                                        outList.Add(s)
                                    End If
                                Next
                                AlarmGroups = outList.ToArray
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Exit Sub
                End Try
            End If
            ' As in the other Process methods, these flags are set before date parsing, but here
            ' only after the security block has let the request through.
            m_LastAlarmHistoryRefreshOrStillPendingUTC = Date.UtcNow
            m_AlarmHistoryIsPending = True

            Dim MyStart As Date
            Dim MyEnd As Date
            Dim cultureInfo As New CultureInfo(1033, True)
            Try
                MyStart = Convert.ToDateTime(StartDateTime, cultureInfo)
                MyEnd = Convert.ToDateTime(EndDateTime, cultureInfo)
            Catch ex As Exception
                Exit Sub
            End Try

            ' The narrowed groups and priorities are used both for this request and for the
            ' registry entry below, so both see the same filter.
            OASAlarmLog.AlarmDBs.HistoryAlarmDataUseFilters(AlarmInstanceGUID, MyStart, MyEnd, HistoryMatchingIndex, Version, AlarmGroups, MinPriority, MaxPriority, AlarmTypes, IncludeActive, IncludeActiveAcked, IncludeNotActive, IncludeNotActiveAcked, FromWebAlarm)

            Dim found As ClassAlarmDataSendThread
            SyncLock ModuleCommon.m_colHistoryAlarmInstanceGUIDs
                found = Nothing
                If ModuleCommon.m_colHistoryAlarmInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then
                    found = CType(ModuleCommon.m_colHistoryAlarmInstanceGUIDs(AlarmInstanceGUID), ClassAlarmDataSendThread)
                End If
                If found Is Nothing Then
                    found = New ClassAlarmDataSendThread
                    ModuleCommon.m_colHistoryAlarmInstanceGUIDs.Add(AlarmInstanceGUID, found)
                Else
                    found.TimeCreated = Date.UtcNow
                End If
                found.SyncConnection = True
                ' A requested Version of 6 or more is stored as given; anything lower is stored as
                ' 2. For example, 3 becomes 2 and 7 stays 7.
                If Version >= 6 Then
                    found.Version = Version
                Else
                    found.Version = 2
                End If
                ' Groups, priorities and types are replaced on every call, so a reused entry takes
                ' on the new filter.
                found.SetAlarmGroups(AlarmGroups)
                found.SetMinPriority(MinPriority)
                found.SetMaxPriority(MaxPriority)
                found.SetAlarmTypes(AlarmTypes)
                ' The four include-state filters and the REST flag are set only for REST callers.
                ' On other calls, a reused entry keeps whatever values it held before.
                If FromREST Then
                    found.SetIncludeActive(IncludeActive)
                    found.SetIncludeNotActive(IncludeNotActive)
                    found.SetIncludeActiveAcked(IncludeActiveAcked)
                    found.SetIncludeNotActiveAcked(IncludeNotActiveAcked)
                    found.SetFromREST(FromREST)
                End If
                ' The user name, override flag and encrypted password are kept on the entry along
                ' with history mode and the output format.
                found.SetHistoryMode(True)
                found.SetUser(SecUserName, localMasterOverride)
                found.SetPassword(SecPasswordEncrypted)
                found.UseProtobuf = UseProtobuf
                ' The queue is cleared last, after every setting is in place.
                SyncLock found.queueSyncMessages
                    found.ClearQueue()
                End SyncLock
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryAlarmDataWithStringsAndUserAndFilter: Main Exception: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "OpcCallbacks"

    ''' <summary>
    ''' Takes Date values directly, so there is no parsing step and no early exit for bad dates.
    ''' Otherwise it follows the plain Process method: fifth argument 0, no Version change and no
    ''' security check.
    ''' </summary>
    Friend Shared Sub SyncHistoryAlarmDataProcess(ByVal AlarmInstanceGUID As String, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal HistoryMatchingIndex As Integer, ByVal FromWebAlarm As Boolean)
        Try
            m_LastAlarmHistoryRefreshOrStillPendingUTC = Date.UtcNow
            m_AlarmHistoryIsPending = True

            ' The pending flags above are set before this request, as in the string-based methods.
            OASAlarmLog.AlarmDBs.HistoryAlarmData(AlarmInstanceGUID, StartDateTime, EndDateTime, HistoryMatchingIndex, 0, FromWebAlarm)

            Dim found As ClassAlarmDataSendThread

            SyncLock ModuleCommon.m_colHistoryAlarmInstanceGUIDs
                found = Nothing
                If ModuleCommon.m_colHistoryAlarmInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then
                    found = CType(ModuleCommon.m_colHistoryAlarmInstanceGUIDs(AlarmInstanceGUID), ClassAlarmDataSendThread)
                End If
                If found Is Nothing Then
                    found = New ClassAlarmDataSendThread
                    ModuleCommon.m_colHistoryAlarmInstanceGUIDs.Add(AlarmInstanceGUID, found)
                Else
                    found.TimeCreated = Date.UtcNow
                End If
                found.SyncConnection = True
                SyncLock found.queueSyncMessages
                    found.ClearQueue()
                End SyncLock
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SyncHistoryAlarmData: Main Exception: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Secure Methods"

    ''' <summary>
    ''' Forwards every argument unchanged; security handling is left to the called method.
    ''' </summary>
    Friend Shared Sub SecureSyncHistoryAlarmDataWithStrings(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal HistoryMatchingIndex As Integer, ByVal CallDirectly As Boolean, ByVal FromWebAlarm As Boolean, ByVal localMasterOverride As Boolean)
        localSyncHistoryAlarmDataWithStrings(SecUserName, SecPasswordEncrypted, AlarmInstanceGUID, StartDateTime, EndDateTime, HistoryMatchingIndex, CallDirectly, FromWebAlarm, localMasterOverride)
    End Sub

    ''' <summary>
    ''' Forwards to the user variant, which applies the security check before running or queuing the
    ''' request.
    ''' </summary>
    Friend Shared Sub SecureSyncHistoryAlarmDataWithStringsAndUser(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal HistoryMatchingIndex As Integer, ByVal CallDirectly As Boolean, ByVal FromWebAlarm As Boolean, ByVal localMasterOverride As Boolean)
        localSyncHistoryAlarmDataWithStringsAndUser(SecUserName, SecPasswordEncrypted, AlarmInstanceGUID, StartDateTime, EndDateTime, HistoryMatchingIndex, CallDirectly, FromWebAlarm, localMasterOverride)
    End Sub

    ''' <summary>
    ''' Forwards to the filtered variant. The security check and group narrowing happen later in its
    ''' Process method, whether it runs at once or from the queue.
    ''' </summary>
    Friend Shared Sub SecureSyncHistoryAlarmDataWithStringsAndUserAndFilter(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal HistoryMatchingIndex As Integer, ByVal AlarmGroups As String(), ByVal MinPriority As Integer, ByVal MaxPriority As Integer, AlarmTypes As String(), ByVal IncludeActive As Boolean, ByVal IncludeActiveAcked As Boolean, ByVal IncludeNotActive As Boolean, ByVal IncludeNotActiveAcked As Boolean, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal FromWebAlarm As Boolean, ByVal UseProtobuf As Boolean, ByVal localMasterOverride As Boolean, ByVal FromREST As Boolean)
        localSyncHistoryAlarmDataWithStringsAndUserAndFilter(SecUserName, SecPasswordEncrypted, AlarmInstanceGUID, StartDateTime, EndDateTime, HistoryMatchingIndex, AlarmGroups, MinPriority, MaxPriority, AlarmTypes, IncludeActive, IncludeActiveAcked, IncludeNotActive, IncludeNotActiveAcked, Version, CallDirectly, FromWebAlarm, UseProtobuf, localMasterOverride, FromREST)
    End Sub

#End Region

#Region "RetainRealTimeAlarms"

    ''' <summary>
    ''' Does nothing unless EnableRetainAlarmsFile is set. Errors are logged and never thrown to the
    ''' caller.
    ''' </summary>
    Friend Shared Sub StoreRealTimeAlarms()
        If EnableRetainAlarmsFile Then
            Try
                Dim myStream As FileStream = Nothing
                Try
                    Dim RealAlarmsFilePath As String
                    ' A path starting with a single backslash is taken relative to
                    ' OASSystem.baseDir, with that backslash removed. For example, "\Alarms.dat"
                    ' becomes baseDir & "Alarms.dat". A path starting with "\\" or anything else
                    ' is used as given.
                    If RetainAlarmsFilePath.StartsWith("\") AndAlso RetainAlarmsFilePath.StartsWith("\\") = False Then
                        RealAlarmsFilePath = OASSystem.baseDir & RetainAlarmsFilePath.Remove(0, 1)
                    Else
                        RealAlarmsFilePath = RetainAlarmsFilePath
                    End If

                    ' FileMode.Create truncates any existing file. A failure partway through is
                    ' logged, and the catch below closes the stream and removes the partial file.
                    myStream = New FileStream(RealAlarmsFilePath, FileMode.Create)
                    Dim myFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    myFormatter.Binder = TypeOnlyBinder.Default

                    ' The layout is the version Integer 2, then the entry count, then each key
                    ' followed by its ClassAlarm. LoadRealTimeAlarms reads the items back in
                    ' exactly this order, so any change here must be mirrored there.
                    Dim ver As Integer = 2
                    myFormatter.Serialize(myStream, ver)

                    ' The count is written before the loop, so colAlarms must not gain or lose
                    ' entries while the file is being written, or the loader's count would not
                    ' match.
                    myFormatter.Serialize(myStream, colAlarms.Count)
                    For Each kvp As KeyValuePair(Of String, Object) In colAlarms
                        myFormatter.Serialize(myStream, kvp.Key)
                        Dim ca As ClassAlarm = CType(kvp.Value, ClassAlarm)
                        myFormatter.Serialize(myStream, ca)
                    Next

                    ' The stream is closed only on success; the error path below closes it itself.
                    myStream.Close()

                Catch ex As Exception
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: StoreRealTimeAlarms: Exception: " & ex.Message)
                    ' The partial file is deleted so a later load fails at open rather than
                    ' reading a cut-off list. Any error during this cleanup is ignored.
                    Try
                        If myStream IsNot Nothing Then
                            myStream.Close()
                            File.Delete(myStream.Name)
                        End If
                    Catch
                    End Try
                End Try

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: StoreRealTimeAlarms: Main Exception")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads the file written by StoreRealTimeAlarms and applies each alarm to its tag. It returns
    ''' False when the file cannot be read or colAlarms ends up empty. Otherwise it returns True,
    ''' even if every loaded entry is then dropped as unmatched.
    ''' </summary>
    Friend Shared Function LoadRealTimeAlarms() As Boolean
        Try
            Dim myStream As FileStream = Nothing
            Try
                Dim RealAlarmsFilePath As String
                If RetainAlarmsFilePath.StartsWith("\") AndAlso RetainAlarmsFilePath.StartsWith("\\") = False Then
                    RealAlarmsFilePath = OASSystem.baseDir & RetainAlarmsFilePath.Remove(0, 1)
                Else
                    RealAlarmsFilePath = RetainAlarmsFilePath
                End If
                myStream = New FileStream(RealAlarmsFilePath, FileMode.Open)
                Dim myFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                myFormatter.Binder = TypeOnlyBinder.Default

                ' The first item is the format version. Version 2 or higher is the key-and-alarm
                ' sequence; anything lower is read as one Hashtable.
                Dim ver As Integer = CInt(myFormatter.Deserialize(myStream))
                If ver >= 2 Then
                    Dim count As Integer = CInt(myFormatter.Deserialize(myStream))
                    For i As Integer = 0 To count - 1
                        Dim skey As String = CStr(myFormatter.Deserialize(myStream))
                        Dim ca As ClassAlarm = CType(myFormatter.Deserialize(myStream), ClassAlarm)
                        ' In this branch, alarms merge into the existing colAlarms. A key already
                        ' present keeps its current entry, and the file's copy is discarded.
                        If colAlarms.ContainsKey(skey) = False Then colAlarms.Add(skey, ca)
                    Next

                Else
                    ' In this branch, colAlarms is replaced by a new dictionary built from the
                    ' Hashtable. Anything held before is lost, and keys become their ToString
                    ' forms.
                    Dim hash As Hashtable = CType(myFormatter.Deserialize(myStream), Hashtable)
                    colAlarms = New Dictionary(Of String, Object)
                    If hash IsNot Nothing Then
                        For Each entry As Object In hash
                            Dim de As DictionaryEntry = CType(entry, DictionaryEntry)
                            colAlarms.Add(de.Key.ToString, de.Value)
                        Next
                    End If
                End If

                myStream.Close()

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("LoadRealTimeAlarms: Exception")
                Try
                    If myStream IsNot Nothing Then myStream.Close()
                Catch
                End Try
                Return False
            End Try

            ' The count includes entries that were in colAlarms before loading, so a non-empty
            ' list yields True even when the file held no alarms.
            If colAlarms.Count > 0 Then
                'Find cached alarm data and set the tags and alarms
                Dim badList As New List(Of Object)
                Dim OPCTag As ClassTag
                ' Tags are looked up and updated under the m_Tags lock. The keys of unusable
                ' entries are only collected during the loop, because colAlarms cannot be changed
                ' while it is being enumerated.
                SyncLock OASTags.m_Tags
                    For Each kvp As KeyValuePair(Of String, Object) In colAlarms
                        Dim CA As ClassAlarm = CType(kvp.Value, ClassAlarm)
                        If CA.TagName = "" Then
                            badList.Add(kvp.Key)
                        Else
                            Dim tagkey As String
                            ' The tag key is the bare TagName, or TagReference and TagName joined
                            ' by a dot. For example, reference "Remote1" and name "Pump1" give
                            ' "Remote1.Pump1".
                            If CA.TagReference = "" Then
                                tagkey = CA.TagName
                            Else
                                tagkey = CA.TagReference & "." & CA.TagName
                            End If

                            If OASTags.m_Tags.ContainsKey(tagkey) Then
                                OPCTag = CType(OASTags.m_Tags(tagkey), ClassTag)
                                ' The stored parameter, active flag and text are pushed onto the
                                ' live tag, so a tag's alarm state after load follows the retained
                                ' alarm.
                                OPCTag.SetAlarmState(CA.TagParameter, CA.Active, CA.Text)
                            Else
                                badList.Add(kvp.Key)
                            End If
                        End If
                    Next
                End SyncLock
                ' Entries with no tag name, or with no matching tag, are removed from colAlarms
                ' after the tag lock is released.
                If badList.Count > 0 Then
                    For Each key As String In badList
                        colAlarms.Remove(key)
                    Next
                End If
                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: LoadRealTimeAlarms: Main Exception")
            Return False
        End Try
    End Function

#End Region


End Class
