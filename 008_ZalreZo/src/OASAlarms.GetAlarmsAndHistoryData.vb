' Collects alarm data into this engine's shared collections and serves it back to callers. Raw
' alarms arrive as object arrays or protobuf messages; each is converted to a ClassAlarmToProcess
' on AlarmsToProcessQueue, and its group is registered in colAlarmGroups. Readers look up one
' alarm, list standing alarms, or block in GetAllAlarms on a request/response dictionary pair
' matched by GUID. History requests are checked against the user's security, narrowed by group and
' priority, and then bound to a ClassAlarmDataSendThread kept per instance GUID. Calls go through
' m_AlarmDBConfigQueue unless the caller asks to run directly or the runtime is stopped.
Imports System.Collections.Concurrent
Imports System.Threading
Imports BrilaRel
Imports ToolboxVB

Partial Friend Class OASAlarms

    ''' <summary>
    ''' Each element of alarmObjects must itself be an Object() with at least 30 entries in a fixed
    ''' positional layout. Index 3 is the group, and indexes 1 to 29 feed the ClassAlarmToProcess
    ''' constructor in order.
    ''' </summary>
    Friend Shared Sub RawAlarmsToProcess(alarmObjects As Object())
        Try
            If alarmObjects Is Nothing Then Return
            Dim LoopTo As Integer = alarmObjects.GetLength(0)
            ' Locks are taken as colAlarmGroups first, then AlarmsToProcessQueue, the same order
            ' RawAlarmsToProcess_Protobuf uses. A batch's group registrations and its enqueues are
            ' therefore seen together by other holders of these locks.
            SyncLock ModuleCommon.colAlarmGroups
                SyncLock AlarmsToProcessQueue
                    For x As Integer = 0 To LoopTo - 1
                        Dim localArray As Object() = CType(alarmObjects(x), Object())
                        Dim tempNotActiveAlarms As Integer = CInt(localArray(0))
                        Dim ReceivedAlarmGroup As String = CStr(localArray(3))
                        ' An empty group is still enqueued but is never added to colAlarmGroups. A
                        ' group that is already known is skipped, so repeated alarms don't add
                        ' duplicate keys.
                        If ReceivedAlarmGroup <> "" Then
                            If ModuleCommon.colAlarmGroups.ContainsKey(ReceivedAlarmGroup) = False Then
                                ModuleCommon.colAlarmGroups.Add(ReceivedAlarmGroup, ReceivedAlarmGroup)
                            End If
                        End If
                        ' A failed conversion on any element throws out of the loop. Alarms
                        ' already enqueued from earlier elements stay queued, while the rest of
                        ' the batch is dropped and only the exception message is logged.
                        AlarmsToProcessQueue.Enqueue(New ClassAlarmToProcess(CStr(localArray(1)), CStr(localArray(2)), CStr(localArray(3)), CInt(localArray(4)), CStr(localArray(5)), CStr(localArray(6)), CBool(localArray(7)), CDbl(localArray(8)), CDate(localArray(9)), CInt(localArray(10)), CBool(localArray(11)), CBool(localArray(12)), CInt(localArray(13)), CInt(localArray(14)), CInt(localArray(15)), CInt(localArray(16)), CInt(localArray(17)), CInt(localArray(18)), CInt(localArray(19)), CInt(localArray(20)), CStr(localArray(21)), CStr(localArray(22)), CStr(localArray(23)), CInt(localArray(24)), CDbl(localArray(25)), CStr(localArray(26)), CStr(localArray(27)), CBool(localArray(28)), CDate(localArray(29))))
                    Next x
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RawAlarmsToProcess: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Protobuf counterpart of RawAlarmsToProcess. It takes the fields by name from each
    ''' Alarm_To_Send instead of by array position, and has the same locking, group registration and
    ''' error handling.
    ''' </summary>
    Friend Shared Sub RawAlarmsToProcess_Protobuf(localAlarms_To_Send As Alarm_To_Send())
        Try
            If localAlarms_To_Send Is Nothing Then Return
            SyncLock ModuleCommon.colAlarmGroups
                SyncLock AlarmsToProcessQueue
                    For Each localAlarm_To_Send In localAlarms_To_Send
                        Dim ReceivedAlarmGroup As String = localAlarm_To_Send.Group
                        If ReceivedAlarmGroup <> "" Then
                            If ModuleCommon.colAlarmGroups.ContainsKey(ReceivedAlarmGroup) = False Then
                                ModuleCommon.colAlarmGroups.Add(ReceivedAlarmGroup, ReceivedAlarmGroup)
                            End If
                        End If
                        ' The constructor arguments follow the same order as the positional array
                        ' path. This lets both input formats produce identical ClassAlarmToProcess
                        ' entries.
                        AlarmsToProcessQueue.Enqueue(New ClassAlarmToProcess(localAlarm_To_Send.AlarmID, localAlarm_To_Send.AlarmType, localAlarm_To_Send.Group, localAlarm_To_Send.Priority, localAlarm_To_Send.Text, localAlarm_To_Send.Units, localAlarm_To_Send.Active, localAlarm_To_Send.Value, localAlarm_To_Send.GetDateTime, localAlarm_To_Send.TimeDelay, localAlarm_To_Send.AckDirectly, localAlarm_To_Send.ForceNewAlarm, localAlarm_To_Send.AdditionalAlarmLogDataInteger01, localAlarm_To_Send.AdditionalAlarmLogDataInteger02, localAlarm_To_Send.AdditionalAlarmLogDataInteger03, localAlarm_To_Send.AdditionalAlarmLogDataInteger04, localAlarm_To_Send.AdditionalAlarmLogDataInteger05, localAlarm_To_Send.AdditionalAlarmLogDataInteger06, localAlarm_To_Send.AdditionalAlarmLogDataInteger07, localAlarm_To_Send.AdditionalAlarmLogDataInteger08, localAlarm_To_Send.TagName, localAlarm_To_Send.TagReference, localAlarm_To_Send.TagParameter, localAlarm_To_Send.TimeStampOffsetHours, localAlarm_To_Send.AlarmLimit, localAlarm_To_Send.Document, localAlarm_To_Send.Comment, localAlarm_To_Send.ForceAlarmDateTime, localAlarm_To_Send.GetAlarmDateTime))
                    Next
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RawAlarmsToProcess: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null or empty ID, for an ID not found, or for a stored value that
    ''' isn't a ClassAlarm. Any lookup exception is swallowed and also gives Nothing.
    ''' </summary>
    Friend Shared Function GetAlarm(AlarmID As String) As ClassAlarm
        If String.IsNullOrEmpty(AlarmID) Then Return Nothing
        Try
            Dim localObject As Object = Nothing
            If colAlarms.TryGetValue(AlarmID, localObject) Then Return TryCast(localObject, ClassAlarm)
            ' When RetainAllRealtimeAlarms is on and the exact ID misses, the last 18 characters
            ' are cut off and the lookup is tried once more. For example, a 25-character ID is
            ' retried as its first 7 characters, while an ID of 18 characters or fewer gets no
            ' second try.
            If ModuleCommon.RetainAllRealtimeAlarms AndAlso AlarmID.Length > 18 Then If colAlarms.TryGetValue(AlarmID.Remove(AlarmID.Length - 18), localObject) Then Return TryCast(localObject, ClassAlarm)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function


    ' ---------------------------------------------------------------------------------------------
    ' GET STANDING ALARMS
    ' ---------------------------------------------------------------------------------------------
    '
    '   Walks every entry in colAlarms and collects the ones where Active = True,
    '   optionally filtered to one alarm group, sorted oldest first.
    '
    '   An alarm that has been active for StaleAfterMinutes or longer is flagged stale.
    '   A negative StaleAfterMinutes becomes 1440 (24 hours).
    '   Top outside 1..5000 becomes 100.  The total and stale counts are taken before Top is applied.
    '
    ' ---------------------------------------------------------------------------------------------
    Friend Shared Function SecureGetStandingAlarms(SecUserName As String, SecPasswordEncrypted As String, StaleAfterMinutes As Integer, Group As String, Top As Integer) As Object
        Try
            ' -- Security check --
            Dim LocalMessage As String = ""
            ' A failed check returns an error object instead of throwing. The validator's own
            ' message is appended after two blank lines.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", LocalMessage, False) Then
                Return New With {.status = "error", .message = "Invalid Security Access for Reading Alarms" & vbCrLf & vbCrLf & LocalMessage}
            End If

            ' -- Defaults for optional REST parameters --
            If StaleAfterMinutes < 0 Then StaleAfterMinutes = 1440
            ' Example: Top = 0 or Top = 6000 both become 100, while Top = 5000 is kept.
            If Top <= 0 OrElse Top > 5000 Then Top = 100

            ' -- Take a snapshot of all alarms into a plain List --
            Dim localActiveAlarms As New List(Of ClassAlarm)
            ' The copy is attempted up to five times, with a 20 ms pause after each failure. If
            ' every attempt fails, the list is left empty and the result reports zero active
            ' alarms rather than an error.
            Dim ActiveSnapshotRetryCount As Integer = 1
            Do
                Try
                    localActiveAlarms.Clear()
                    For Each localValueObject In colAlarms.Values
                        Dim localAlarm As ClassAlarm = CType(localValueObject, ClassAlarm)
                        localActiveAlarms.Add(localAlarm)
                    Next
                    ' A full copy ends the loop at once, so a successful first pass never sleeps.
                    Exit Do
                Catch
                    localActiveAlarms.Clear()
                    Thread.Sleep(20)
                End Try
                ActiveSnapshotRetryCount += 1
            Loop While ActiveSnapshotRetryCount <= 5

            ' All ages below are measured from this one local-time reading, so every alarm in a
            ' response is aged against the same instant.
            Dim EngineUTC As DateTime = DateTime.Now
            Dim GroupFilter As String = If(Group, "").Trim()
            Dim FilteredAlarms As New List(Of ClassAlarm)

            For Each A In localActiveAlarms
                ' Null entries and inactive alarms are skipped here. Filtering happens after the
                ' snapshot so the copy loop stays short.
                If A Is Nothing OrElse Not A.Active Then Continue For
                If GroupFilter <> "" Then
                    ' Group matching ignores case and treats a null alarm group as empty. A blank
                    ' or all-space Group argument therefore applies no group filter at all.
                    If Not String.Equals(If(A.Group, ""), GroupFilter, StringComparison.OrdinalIgnoreCase) Then Continue For
                End If
                FilteredAlarms.Add(A)
            Next

            ' Sorting ascending by AlarmDateTime puts the longest-standing alarms first. When Top
            ' trims the list, the oldest alarms are the ones returned.
            FilteredAlarms.Sort(Function(x As ClassAlarm, y As ClassAlarm) x.AlarmDateTime.CompareTo(y.AlarmDateTime))

            Dim StaleCount As Integer = 0

            Dim Items As New List(Of Object)
            For Each A In FilteredAlarms
                ' A timestamp later than EngineUTC would give a negative age, so the age is
                ' clamped to 0, and such an alarm is never stale unless StaleAfterMinutes is 0.
                Dim AgeSeconds As Double = Math.Max((EngineUTC - A.AlarmDateTime).TotalSeconds, 0)
                ' Example: StaleAfterMinutes = 60 gives a 3600-second threshold. An alarm aged
                ' 3700 s is stale, and one aged 3599 s is not.
                Dim IsStale As Boolean = (AgeSeconds >= StaleAfterMinutes * 60.0)
                If IsStale Then StaleCount += 1
                ' Continue For rather than Exit For lets StaleCount keep counting past the Top
                ' cut-off. For example, with Top = 2 and five filtered alarms, two items are
                ' listed but the stale count covers all five.
                If Items.Count >= Top Then Continue For
                Items.Add(New With {
                    .alarmId = A.AlarmID,
                    .alarmType = A.AlarmType,
                    .group = A.Group,
                    .priority = A.Priority,
                    .acked = A.Acked,
                    .alarmDateTime = A.AlarmDateTime.ToString("yyyy-MM-dd HH:mm:ss"),
                    .ageSeconds = Math.Round(AgeSeconds, 0),
                    .ageHours = Math.Round(AgeSeconds / 3600.0, 2),
                    .stale = IsStale})
            Next

            ' The response is an anonymous object. Its property names are the lower-camel keys
            ' that callers see, and totalActive is the filtered count before Top.
            Return New With {.status = "ok", .now = EngineUTC.ToString("yyyy-MM-dd HH:mm:ss"), .staleAfterMinutes = StaleAfterMinutes, .totalActive = FilteredAlarms.Count, .staleCount = StaleCount, .standing = Items}

        Catch ex As Exception
            Return New With {.status = "error", .message = "Error reading standing alarms: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Blocking request/response exchange. A GUID is registered in the request dictionary that
    ''' matches the format, and the method then polls the matching response dictionary for an entry
    ''' under that GUID.
    ''' </summary>
    Friend Shared Function GetAllAlarms(UseProtobuf As Boolean) As Object


        Dim RequestID As String = Guid.NewGuid.ToString

        If UseProtobuf Then
            SyncLock GetAllAlarmsRequests_Proto
                ' The stored value is only the format flag. The request ID, used as the key, is
                ' what ties the later response back to this caller.
                GetAllAlarmsRequests_Proto.Add(RequestID, UseProtobuf)
            End SyncLock
        Else
            SyncLock GetAllAlarmsRequests
                GetAllAlarmsRequests.Add(RequestID, UseProtobuf)
            End SyncLock
        End If

TryAgainToGetAllAlarms:

        ' The 100 ms sleep runs before every check, including the first, so even an immediate
        ' answer costs at least one delay. There is no timeout: waiting ends only when a response
        ' appears or alarm processing stops.
        Threading.Thread.Sleep(100)

        ' When processing is not running, all four request and response dictionaries are cleared,
        ' not just this caller's entry. Any other caller still polling then finds no response and
        ' also returns the not-in-Runtime error on its next pass.
        If Not m_ProcessAlarmsShouldBeRunning Then
            SyncLock GetAllAlarmsRequests
                GetAllAlarmsRequests.Clear()
            End SyncLock
            SyncLock GetAllAlarmsResponses
                GetAllAlarmsResponses.Clear()
            End SyncLock
            SyncLock GetAllAlarmsRequests_Proto
                GetAllAlarmsRequests_Proto.Clear()
            End SyncLock
            SyncLock GetAllAlarmsResponses_Proto
                GetAllAlarmsResponses_Proto.Clear()
            End SyncLock

            If UseProtobuf Then
                ' The protobuf caller receives its error in the response message's ErrorString.
                ' The array caller instead gets a two-element {"Error", message} array.
                Dim localError_Response As New BrilaRel.Get_All_Alarms_Response
                localError_Response.ErrorString = OEMSettings.OEM_Engine_Service & " is not in Runtime"
                Return localError_Response
            Else
                Return New Object() {"Error", OEMSettings.OEM_Engine_Service & " is not in Runtime"}
            End If
        Else
            If UseProtobuf Then
                SyncLock GetAllAlarmsResponses_Proto
                    If GetAllAlarmsResponses_Proto.ContainsKey(RequestID) Then
                        Dim localResultsObjects As Object = GetAllAlarmsResponses_Proto(RequestID)
                        ' The response is removed as it is taken, so each request ID is answered
                        ' once and the dictionary does not grow with finished requests.
                        GetAllAlarmsResponses_Proto.Remove(RequestID)
                        Dim localResultsArray As Get_All_Alarms_Response = CType(localResultsObjects, Get_All_Alarms_Response)
                        Return localResultsArray
                    Else
                        ' Jumping back from inside the SyncLock block leaves that block and
                        ' releases the lock. Because of that, the 100 ms sleep runs without
                        ' holding GetAllAlarmsResponses_Proto.
                        GoTo TryAgainToGetAllAlarms
                    End If

                End SyncLock

            Else
                SyncLock GetAllAlarmsResponses
                    If GetAllAlarmsResponses.ContainsKey(RequestID) Then
                        Dim localResultsArray As Object() = CType(GetAllAlarmsResponses(RequestID), Object())
                        GetAllAlarmsResponses.Remove(RequestID)
                        ' A successful array response is wrapped as {"Success", results}, matching
                        ' the two-element shape of the error reply.
                        Return New Object() {"Success", localResultsArray}
                    End If
                End SyncLock
                GoTo TryAgainToGetAllAlarms

            End If
        End If

    End Function

    ''' <summary>
    ''' Strips a known alarm suffix from an alarm ID and returns the tag name, passing the suffix
    ''' back through localAlarmParameter. Example: "Tank1_HiHi" returns "Tank1" with parameter
    ''' "_HiHi".
    ''' </summary>
    Private Shared Function GetTagNameFromAlarmID(ByVal localAlarmID As String, ByRef localAlarmParameter As String) As String
        Try
            Dim RemoveLength As Integer = 0
            ' "_HiHi" is tested before "_Hi", which keeps "X_HiHi" from matching the shorter
            ' suffix and leaving "X_Hi". The "_Event" forms end in "_Event", so they never match
            ' the plain suffix and are checked separately.
            If localAlarmID.EndsWith("_HiHi") Then
                localAlarmParameter = "_HiHi"
                RemoveLength = 5
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_HiHi_Event") Then
                    localAlarmParameter = "_HiHi_Event"
                    RemoveLength = 11
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_Hi") Then
                    localAlarmParameter = "_Hi"
                    RemoveLength = 3
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_Hi_Event") Then
                    localAlarmParameter = "_Hi_Event"
                    RemoveLength = 9
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_Lo") Then
                    localAlarmParameter = "_Lo"
                    RemoveLength = 3
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_Lo_Event") Then
                    localAlarmParameter = "_Lo_Event"
                    RemoveLength = 9
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_LoLo") Then
                    localAlarmParameter = "_LoLo"
                    RemoveLength = 5
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_LoLo_Event") Then
                    localAlarmParameter = "_LoLo_Event"
                    RemoveLength = 11
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_ROC") Then
                    localAlarmParameter = "_ROC"
                    RemoveLength = 4
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_ROC_Event") Then
                    localAlarmParameter = "_ROC_Event"
                    RemoveLength = 10
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_Dig") Then
                    localAlarmParameter = "_Dig"
                    RemoveLength = 4
                End If
            End If
            If RemoveLength = 0 Then
                If localAlarmID.EndsWith("_Dig_Event") Then
                    localAlarmParameter = "_Dig_Event"
                    RemoveLength = 10
                End If
            End If
            ' Only the first suffix that matches is removed, since each later test is guarded by
            ' RemoveLength = 0.
            If RemoveLength > 0 Then
                Return localAlarmID.Remove(localAlarmID.Length - RemoveLength, RemoveLength)
            End If
            ' With no known suffix the result is Nothing, and localAlarmParameter keeps whatever
            ' value the caller passed in. An exception instead returns an empty string, so callers
            ' see two different failure values.
            Return Nothing

        Catch ex As Exception
            Return ""
        End Try
    End Function


    Friend Shared Sub ProcessHistoryAlarmResults(localArrayOfResults As Object())
        Try
            Dim ArraySize As Integer = localArrayOfResults.GetLength(0)
            If ArraySize < 0 Then Return
            ' Every element of the batch is enqueued under one lock, so a reader holding
            ' m_HistoryAlarmResultsQueue sees a batch either not started or complete. A null array
            ' throws on GetLength, and that is only logged.
            SyncLock m_HistoryAlarmResultsQueue
                For x As Integer = 0 To ArraySize - 1
                    m_HistoryAlarmResultsQueue.Enqueue(localArrayOfResults(x))
                Next
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessHistoryAlarmResults: Main Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Either runs the history request inline or defers it to the alarm database configuration
    ''' queue. The inline path is taken when the caller asks for it or when the runtime is stopped.
    ''' </summary>
    Friend Shared Sub HistoryAlarmDataWithCustomFields(SecUserName As String, SecPasswordEncrypted As String, Value As Object, VersionNumber As Integer, CallDirectly As Boolean, FromWebAlarm As Boolean, localMasterOverride As Boolean, FromREST As Boolean)

        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                HistoryAlarmDataWithCustomFieldsProcess(SecUserName, SecPasswordEncrypted, Value, VersionNumber, FromWebAlarm, localMasterOverride, FromREST)
            Else
                Dim Parameters(6) As Object
                Parameters(0) = SecUserName
                Parameters(1) = SecPasswordEncrypted
                Parameters(2) = Value
                Parameters(3) = VersionNumber
                ' The queued parameter array always carries False in the FromWebAlarm slot,
                ' whatever the caller passed. Only the direct path forwards the real FromWebAlarm
                ' value.
                Parameters(4) = False
                Parameters(5) = localMasterOverride
                Parameters(6) = FromREST
                Dim RequestID As String = Guid.NewGuid.ToString
                SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                    ' The entry is tagged with this method's name and a fresh GUID. The queue
                    ' consumer must unpack Parameters in this exact order: user, password, value,
                    ' version, web flag, master override, REST flag.
                    OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("HistoryAlarmDataWithCustomFields", Parameters, RequestID))
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: HistoryAlarmDataWithCustomFields: Main Exception: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Value must be an Object() laid out as: 0 request version, 1 instance GUID, 2 start time, 3
    ''' matching index, 4 group list, 5 and 6 min and max priority, 7 alarm types, 8 to 11 REST
    ''' include flags, and 12 a version number when the request version is 3 or more.
    ''' </summary>
    Friend Shared Sub HistoryAlarmDataWithCustomFieldsProcess(SecUserName As String, SecPasswordEncrypted As String, Value As Object, VersionNumber As Integer, FromWebAlarm As Boolean, localMasterOverride As Boolean, FromREST As Boolean)
        Try

            Dim localValue As Object() = CType(Value, Object())

            If localValue Is Nothing Then Return
            Dim Version As Integer = CInt(localValue(0))
            Dim AlarmInstanceGUID As String = CStr(localValue(1))
            Dim StartDateTime As String = CStr(localValue(2))
            Dim HistoryMatchingIndex As Integer = CInt(localValue(3))
            Dim FriendlyAlarmGroupList As String() = CType(localValue(4), String())
            Dim AllGroupsMatch As Boolean = False
            Dim MinMessagePriority As Integer = CInt(localValue(5))
            Dim MaxMessagePriority As Integer = CInt(localValue(6))
            Dim localVersion As Integer = 0
            If Version >= 3 Then
                ' For request versions below 3, the VersionNumber argument is used instead of
                ' element 12.
                localVersion = CInt(localValue(12))
            Else
                localVersion = VersionNumber
            End If

            If Not ModuleCommon.SecurityEnableAll Then
                Try
                    Dim Security As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                    If Security Is Nothing Then Return
                    ' Despite its name, AllGroupsMatch is True when the user lacks EnableAll or
                    ' security is not yet ready. In other words, True means the request must be
                    ' narrowed by the user's group and priority limits.
                    AllGroupsMatch = Not Security.EnableAll Or Not OASSecurity.Securities.Ready()
                    If Version < 2 Then
                        ' Version 0 and 1 requests cannot carry group limits. A restricted user
                        ' asking in those formats therefore gets no history request at all.
                        If AllGroupsMatch Then Return
                    End If
                    If AllGroupsMatch Then
                        Dim DisableAllGroupsFilter As Boolean = Security.AlarmHistoryGroupsDisableAll
                        Dim IncludeAllGroups As String() = Security.AlarmHistoryGroupsIncludeList
                        Dim DisableAllGroups As String() = Security.AlarmHistoryGroupsDisableList
                        Dim MinMessagePriorityRead As Integer = Security.AlarmHistoryMinPriority
                        Dim MaxMessagePriorityRead As Integer = Security.AlarmHistoryMaxPriority
                        ' The requested priority range is clamped inside the user's allowed range.
                        ' Example: a request for 0..1000 from a user limited to 100..900 becomes
                        ' 100..900, while a request for 200..500 is left as is.
                        If MinMessagePriority < MinMessagePriorityRead Then MinMessagePriority = MinMessagePriorityRead
                        If MaxMessagePriority > MaxMessagePriorityRead Then MaxMessagePriority = MaxMessagePriorityRead
                        If FriendlyAlarmGroupList Is Nothing Then FriendlyAlarmGroupList = New String() {}
                        Dim localAlarmGroups As New List(Of String)
                        If FriendlyAlarmGroupList.GetLength(0) < 1 Then
                            ' An empty group request under include-only mode becomes the
                            ' user's include list. If that list is Nothing or empty, it becomes
                            ' only the fixed string below.
                            If DisableAllGroupsFilter Then
                                If IncludeAllGroups IsNot Nothing AndAlso IncludeAllGroups.GetLength(0) > 0 Then
                                    FriendlyAlarmGroupList = IncludeAllGroups
                                Else
                                    FriendlyAlarmGroupList = New String() {"cvasdf3ht3HNFh257NFEh4"}
                                End If
                            Else
                                ' In exclusion mode, an empty request is expanded to every known
                                ' group except the disabled ones. If the disabled list is empty,
                                ' the request stays empty.
                                If DisableAllGroups IsNot Nothing AndAlso DisableAllGroups.GetLength(0) > 0 Then
                                    Dim localDictionary As New Dictionary(Of String, Object)
                                    ' The fixed string is always placed first in the built list,
                                    ' so the list is never empty even if every known group is
                                    ' disabled.
                                    localAlarmGroups.Add("cvasdf3ht3HNFh257NFEh4")
                                    For Each localDisabledGroup In DisableAllGroups
                                        ' Group names are compared in upper case, so disabled-list
                                        ' entries that differ only in case count once and match
                                        ' known groups regardless of case.
                                        If localDictionary.ContainsKey(localDisabledGroup.ToUpper) = False Then localDictionary.Add(localDisabledGroup.ToUpper, localDisabledGroup)
                                    Next
                                    SyncLock ModuleCommon.colAlarmGroups
                                        ' These built-in group names are registered before the
                                        ' list is built, so they can appear in the result even if
                                        ' no alarm in those groups has been received yet.
                                        If ModuleCommon.colAlarmGroups.ContainsKey("System") = False Then ModuleCommon.colAlarmGroups.Add("System", "System")
                                        If ModuleCommon.colAlarmGroups.ContainsKey("DataLog") = False Then ModuleCommon.colAlarmGroups.Add("DataLog", "DataLog")
                                        If ModuleCommon.colAlarmGroups.ContainsKey("OPC") = False Then ModuleCommon.colAlarmGroups.Add("OPC", "OPC")
                                        If ModuleCommon.colAlarmGroups.ContainsKey("Tag Client") = False Then ModuleCommon.colAlarmGroups.Add("Tag Client", "Tag Client")
                                        If ModuleCommon.colAlarmGroups.ContainsKey("Operator Events") = False Then ModuleCommon.colAlarmGroups.Add("Operator Events", "Operator Events")
                                        If ModuleCommon.colAlarmGroups.ContainsKey("OPC Alarm And Event") = False Then ModuleCommon.colAlarmGroups.Add("OPC Alarm And Event", "OPC Alarm And Event")
                                        If ModuleCommon.colAlarmGroups.ContainsKey("Communications") = False Then ModuleCommon.colAlarmGroups.Add("Communications", "Communications")
                                        If ModuleCommon.colAlarmGroups.ContainsKey(OASFileDataSource.FileDataSourceAlarmGroup) = False Then ModuleCommon.colAlarmGroups.Add(OASFileDataSource.FileDataSourceAlarmGroup, OASFileDataSource.FileDataSourceAlarmGroup)
                                        For Each key As String In ModuleCommon.colAlarmGroups.Values
                                            If localDictionary.ContainsKey(key.ToUpper) = False Then localAlarmGroups.Add(key)
                                        Next
                                    End SyncLock
                                    FriendlyAlarmGroupList = localAlarmGroups.ToArray

                                End If
                            End If

                        Else

                            If DisableAllGroupsFilter Then
                                localAlarmGroups.Add("cvasdf3ht3HNFh257NFEh4")
                                Dim localDictionary As New Dictionary(Of String, Object)
                                ' Include mode keeps only the requested groups that are also on
                                ' the user's include list, comparing case-insensitively. Example:
                                ' a request for {"A","b"} with includes {"B"} gives the fixed
                                ' string plus "b".
                                For Each localIncludedGroups In IncludeAllGroups
                                    If localDictionary.ContainsKey(localIncludedGroups.ToUpper) = False Then localDictionary.Add(localIncludedGroups.ToUpper, localIncludedGroups)
                                Next

                                For Each key As String In FriendlyAlarmGroupList
                                    If localDictionary.ContainsKey(key.ToUpper) Then localAlarmGroups.Add(key)
                                Next
                                FriendlyAlarmGroupList = localAlarmGroups.ToArray
                            Else
                                localAlarmGroups.Add("cvasdf3ht3HNFh257NFEh4")
                                Dim localDictionary As New Dictionary(Of String, Object)
                                For Each localDisabledGroups In DisableAllGroups
                                    If localDictionary.ContainsKey(localDisabledGroups.ToUpper) = False Then localDictionary.Add(localDisabledGroups.ToUpper, localDisabledGroups)
                                Next

                                ' Exclusion mode keeps each requested group unless it is on the
                                ' user's disabled list. The fixed string is again placed first.
                                For Each key As String In FriendlyAlarmGroupList
                                    If localDictionary.ContainsKey(key.ToUpper) = False Then localAlarmGroups.Add(key)
                                Next
                                FriendlyAlarmGroupList = localAlarmGroups.ToArray
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any error while resolving security ends the request silently, with nothing
                    ' logged and no history query started.
                    Return
                End Try
            End If

            ' These two fields are set before the database call, so the history request counts as
            ' pending from this point even if the call below throws.
            m_LastAlarmHistoryRefreshOrStillPendingUTC = DateTime.UtcNow
            m_AlarmHistoryIsPending = True
            OASAlarmLog.AlarmDBs.HistoryAlarmDataWithCustomFields(AlarmInstanceGUID, StartDateTime, HistoryMatchingIndex, localVersion, FromWebAlarm)
            SyncLock ModuleCommon.m_colHistoryAlarmInstanceGUIDs
                Dim localAlarmDataSendThread As ClassAlarmDataSendThread = Nothing
                ' One send thread is kept per instance GUID. A repeat request with the same GUID
                ' reuses that thread and refreshes its TimeCreated instead of adding a second
                ' entry.
                If ModuleCommon.m_colHistoryAlarmInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then
                    localAlarmDataSendThread = CType(ModuleCommon.m_colHistoryAlarmInstanceGUIDs(AlarmInstanceGUID), ClassAlarmDataSendThread)
                End If
                If localAlarmDataSendThread Is Nothing Then
                    localAlarmDataSendThread = New ClassAlarmDataSendThread
                    ModuleCommon.m_colHistoryAlarmInstanceGUIDs.Add(AlarmInstanceGUID, localAlarmDataSendThread)
                Else
                    localAlarmDataSendThread.TimeCreated = DateTime.UtcNow
                End If
                localAlarmDataSendThread.SyncConnection = True
                ' Request version 1 fixes the thread at version 1. For version 2 and above,
                ' localVersion is used only when it is 6 or more, and otherwise the thread version
                ' is 2; a version 0 request leaves the thread version unchanged.
                If Version = 1 Then
                    localAlarmDataSendThread.Version = 1
                End If
                If Version >= 2 Then
                    If localVersion >= 6 Then
                        localAlarmDataSendThread.Version = localVersion
                    Else
                        localAlarmDataSendThread.Version = 2
                    End If
                    ' Group, priority and type filters apply only to version 2 and later. The REST
                    ' include flags at indexes 8 to 11 are read only when FromREST is set.
                    localAlarmDataSendThread.SetAlarmGroups(FriendlyAlarmGroupList)
                    localAlarmDataSendThread.SetMinPriority(MinMessagePriority)
                    localAlarmDataSendThread.SetMaxPriority(MaxMessagePriority)
                    localAlarmDataSendThread.SetAlarmTypes(CType(localValue(7), String()))
                    If FromREST Then
                        localAlarmDataSendThread.SetIncludeActive(CBool(localValue(8)))
                        localAlarmDataSendThread.SetIncludeNotActive(CBool(localValue(9)))
                        localAlarmDataSendThread.SetIncludeActiveAcked(CBool(localValue(10)))
                        localAlarmDataSendThread.SetIncludeNotActiveAcked(CBool(localValue(11)))
                        localAlarmDataSendThread.SetFromREST(FromREST)
                    End If
                End If
                localAlarmDataSendThread.SetHistoryMode(True)
                localAlarmDataSendThread.SetUser(SecUserName, localMasterOverride)
                localAlarmDataSendThread.SetPassword(SecPasswordEncrypted)
                ' The thread's pending messages are cleared under that queue's own lock, nested
                ' inside the GUID dictionary lock. Messages from a previous request on a reused
                ' thread are therefore not sent with the new history.
                SyncLock localAlarmDataSendThread.queueSyncMessages
                    localAlarmDataSendThread.ClearQueue()
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: HistoryAlarmDataWithCustomFields: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the custom-fields path, security is checked before dispatch, and a restricted user is
    ''' simply refused. Only a user with EnableAll and security ready, or a master override, passes.
    ''' </summary>
    Private Shared Sub localSyncHistoryAlarmDataWithStrings(SecUserName As String, SecPasswordEncrypted As String, AlarmInstanceGUID As String, StartDateTime As String, EndDateTime As String, HistoryMatchingIndex As Integer, CallDirectly As Boolean, FromWebAlarm As Boolean, localMasterOverride As Boolean)

        Try
            If Not localMasterOverride Then
                ' The per-user check is skipped only when global EnableAll is on and security is
                ' ready. The check inside repeats the Ready test, so not-ready security always
                ' refuses a non-override caller.
                If Not ModuleCommon.SecurityEnableAll Or Not OASSecurity.Securities.Ready() Then
                    Try
                        Dim Security As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                        If Security Is Nothing Then Return
                        If Not Security.EnableAll Or Not OASSecurity.Securities.Ready() Then Return
                    Catch ex As Exception
                        Return
                    End Try
                End If
            End If


            If CallDirectly Or OASRuntime.m_Stopped Then
                localSyncHistoryAlarmDataWithStringsProcess(SecUserName, SecPasswordEncrypted, AlarmInstanceGUID, StartDateTime, EndDateTime, HistoryMatchingIndex, FromWebAlarm)
            Else
                ' The queued array holds six entries and does not include CallDirectly or
                ' FromWebAlarm. Only the direct path passes FromWebAlarm on to the process method.
                Dim Parameters(5) As Object
                Parameters(0) = SecUserName
                Parameters(1) = SecPasswordEncrypted
                Parameters(2) = AlarmInstanceGUID
                Parameters(3) = StartDateTime
                Parameters(4) = EndDateTime
                Parameters(5) = HistoryMatchingIndex
                Dim RequestID As String = Guid.NewGuid.ToString
                SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                    OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSyncHistoryAlarmDataWithStrings", Parameters, RequestID))
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryAlarmDataWithStrings: Main Exception: " & ex.Message)
        End Try


    End Sub

End Class
