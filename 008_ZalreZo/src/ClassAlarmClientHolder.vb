' Buffers alarm updates for one polling client and keeps only the alarms that match the client's
' priority range, alarm types and alarm groups. The alarm source calls UpdateAlarm and
' ClearAlarms. The client calls GetWebAlarmData to drain the pending changes as rows of strings,
' and calls UpdateFilter when its filter changes. Two dictionaries share the same key of host
' name, backslash and alarm ID: m_NewAlarms holds the changes not yet delivered, and
' m_AlarmPreviouslyAdded remembers each alarm that passed the filter so a deletion marker can be
' queued for it later. Access to these dictionaries is serialised by locking m_NewAlarms.
Imports ZalreZo.OASTime

Public Class ClassAlarmClientHolder
    Private m_AlarmInstanceGuid As String
    Private m_MinPriority As Integer
    Private m_MaxPriority As Integer
    ''' <summary>
    ''' Accepted alarm types, used as a set whose key and value are the same string. When it is
    ''' empty, no alarm passes the filter in UpdateAlarm.
    ''' </summary>
    Private m_AlarmTypes As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Accepted alarm groups, also used as a set. Unlike the types, an empty set accepts every
    ''' group.
    ''' </summary>
    Private m_AlarmGroups As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds the changes not yet handed to the client, keyed by host name and alarm ID, and each
    ''' GetWebAlarmData call empties it. It is also the lock object for the filter sets and both
    ''' alarm dictionaries.
    ''' </summary>
    Private m_NewAlarms As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds the latest holder for each alarm that passed the filter. The entries stay after
    ''' delivery so UpdateFilter and ClearAlarms can queue a deletion marker for them.
    ''' </summary>
    Private m_AlarmPreviouslyAdded As New Dictionary(Of String, Object)
    ''' <summary>
    ''' UpdateFilter and GetWebAlarmData refresh this, so it records the client's last call rather
    ''' than the last alarm that arrived.
    ''' </summary>
    Friend LastTimeAccessed As DateTime = DateTime.UtcNow

    Sub New(ByVal AlarmInstanceGuid As String,
            ByVal AlarmGroups() As String,
            ByVal MinPriority As Integer,
            ByVal MaxPriority As Integer,
            ByVal AlarmTypes() As String,
            ByVal IncludeActive As Boolean,
            ByVal IncludeActiveAcked As Boolean,
            ByVal IncludeNotActive As Boolean,
            ByVal IncludeNotActiveAcked As Boolean)
        m_AlarmInstanceGuid = AlarmInstanceGuid
        ' Empty strings and repeated names are skipped. A null or empty array leaves every group
        ' accepted.
        If AlarmGroups IsNot Nothing AndAlso AlarmGroups.GetLength(0) > 0 Then
            For Each Alrm As String In AlarmGroups
                If Alrm <> "" Then
                    If Not m_AlarmGroups.ContainsKey(Alrm) Then m_AlarmGroups.Add(Alrm, Alrm)
                End If
            Next
        End If
        m_MinPriority = MinPriority
        m_MaxPriority = MaxPriority
        ' A null or empty type list leaves m_AlarmTypes empty, and then every alarm is rejected
        ' until UpdateFilter supplies types.
        If AlarmTypes IsNot Nothing AndAlso AlarmTypes.GetLength(0) > 0 Then
            For Each Alrm As String In AlarmTypes
                If Alrm <> "" Then
                    If Not m_AlarmTypes.ContainsKey(Alrm) Then m_AlarmTypes.Add(Alrm, Alrm)
                End If
            Next
        End If
    End Sub
    Friend Sub UpdateFilter(ByVal AlarmGroups() As String,
            ByVal MinPriority As Integer,
            ByVal MaxPriority As Integer,
            ByVal AlarmTypes() As String,
            ByVal IncludeActive As Boolean,
            ByVal IncludeActiveAcked As Boolean,
            ByVal IncludeNotActive As Boolean,
            ByVal IncludeNotActiveAcked As Boolean)
        LastTimeAccessed = DateTime.UtcNow
        m_MinPriority = MinPriority
        m_MaxPriority = MaxPriority
        SyncLock m_NewAlarms
        ' The filter sets are rebuilt under the same lock that UpdateAlarm holds, so an incoming
        ' alarm never sees a half-filled set.
        m_AlarmGroups.Clear()
        If AlarmGroups IsNot Nothing AndAlso AlarmGroups.GetLength(0) > 0 Then
            For Each Alrm As String In AlarmGroups
                If Alrm <> "" Then
                    If Not m_AlarmGroups.ContainsKey(Alrm) Then m_AlarmGroups.Add(Alrm, Alrm)
                End If
            Next
        End If

        m_AlarmTypes.Clear()
        If AlarmTypes IsNot Nothing AndAlso AlarmTypes.GetLength(0) > 0 Then
            For Each Alrm As String In AlarmTypes
                If Alrm <> "" Then
                    If Not m_AlarmTypes.ContainsKey(Alrm) Then m_AlarmTypes.Add(Alrm, Alrm)
                End If
            Next
        End If
        End SyncLock

        ' Pending changes are discarded. Each alarm the client was given is re-queued marked
        ' DELETEALARM and inactive, so the client drops what it showed under the old filter.
        ' Matching alarms come back through later UpdateAlarm calls.
        SyncLock m_NewAlarms
            m_NewAlarms.Clear()
            For Each NewAlarm As KeyValuePair(Of String, Object) In m_AlarmPreviouslyAdded
                Dim newVal As ClassAlarmHolder = DirectCast(NewAlarm.Value, ClassAlarmHolder)
                newVal.AlarmText = "DELETEALARM"
                newVal.AlarmActive = False
                If m_NewAlarms.ContainsKey(NewAlarm.Key) Then
                    m_NewAlarms(NewAlarm.Key) = newVal
                Else
                    m_NewAlarms.Add(NewAlarm.Key, newVal)
                End If
            Next
        End SyncLock
    End Sub
    Friend Sub UpdateAlarm(ByVal NetworkNodeAndRemoteSCADAHostingName As String,
                                ByVal AlarmType As String,
                                ByVal AlarmID As String,
                                ByVal AlarmGroup As String,
                                ByVal AlarmPriority As Integer,
                                ByVal AlarmText As String,
                                ByVal AlarmUnits As String,
                                ByVal AlarmActive As Boolean,
                                ByVal AlarmAcked As Boolean,
                                ByVal AlarmValue As Double,
                                ByVal ClearedValue As Double,
                                ByVal AlarmDateTime As Date,
                                ByVal ClearedDateTime As Date,
                                ByVal AckedDateTime As Date,
                                ByVal DelayTime As Double,
                                ByVal AlarmLimit As Double,
                                ByVal AckUser As String,
                                ByVal Document As String,
                                ByVal Comment As String,
                                ByVal OKToDelete As Boolean,
                                ByVal OKToComment As Boolean,
                                ByVal TimeOffset As Integer)
        SyncLock m_NewAlarms
        ' The alarm is kept only when its priority lies in the inclusive range, its type is
        ' listed, and its group is listed or no groups were given. Example: with min 1, max 5,
        ' types {A} and no groups, an alarm of priority 3 and type A passes, while priority 6 or
        ' type B is dropped.
        If AlarmPriority >= m_MinPriority And AlarmPriority <= m_MaxPriority And m_AlarmTypes.ContainsKey(AlarmType) And (m_AlarmGroups.Count < 1 Or m_AlarmGroups.ContainsKey(AlarmGroup)) Then
            Dim newAlarm As New ClassAlarmHolder(AlarmID, AlarmType, AlarmGroup, AlarmPriority, AlarmText, AlarmActive, AlarmAcked, CInt(DelayTime), AlarmValue, ClearedValue, AlarmDateTime, ClearedDateTime, AckedDateTime, AckUser, AlarmUnits, AlarmLimit, Document, Comment, OKToDelete, OKToComment, TimeOffset)
            ' The key joins host name and ID, so "NodeA" and "42" give "NodeA\42". Equal IDs from
            ' different hosts therefore stay apart.
            Dim addedAlarmName As String = NetworkNodeAndRemoteSCADAHostingName & "\" & AlarmID
            SyncLock m_NewAlarms
                ' A newer update for the same alarm overwrites the undelivered one, so the client
                ' only sees the latest state.
                If m_NewAlarms.ContainsKey(addedAlarmName) Then
                    m_NewAlarms(addedAlarmName) = newAlarm
                Else
                    m_NewAlarms.Add(addedAlarmName, newAlarm)
                End If
                ' Recording the alarm here makes it a target for later deletion markers.
                If m_AlarmPreviouslyAdded.ContainsKey(addedAlarmName) Then
                    m_AlarmPreviouslyAdded(addedAlarmName) = newAlarm
                Else
                    m_AlarmPreviouslyAdded.Add(addedAlarmName, newAlarm)
                End If
            End SyncLock
        End If
        End SyncLock
    End Sub
    Friend Sub ClearAlarms(ByVal NetworkNodeAndRemoteSCADAHosting As String)
        SyncLock m_NewAlarms
            ' Matching keys are collected first because a Dictionary cannot be modified while it
            ' is being enumerated.
            Dim lst As New List(Of Object)
            For Each NewAlarm As KeyValuePair(Of String, Object) In m_NewAlarms
                ' The trailing backslash keeps host "Node1" from matching keys under "Node10\".
                If NewAlarm.Key.StartsWith(NetworkNodeAndRemoteSCADAHosting & "\") Then
                    lst.Add(NewAlarm.Key)
                End If
            Next
            For Each strID As String In lst
                m_NewAlarms.Remove(strID)
            Next
            ' Each previously added alarm from that host is then queued as an inactive DELETEALARM
            ' marker, replacing any update just removed.
            For Each NewAlarm As KeyValuePair(Of String, Object) In m_AlarmPreviouslyAdded
                If NewAlarm.Key.StartsWith(NetworkNodeAndRemoteSCADAHosting & "\") Then
                    Dim newValue As ClassAlarmHolder = DirectCast(NewAlarm.Value, ClassAlarmHolder)
                    newValue.AlarmText = "DELETEALARM"
                    newValue.AlarmActive = False
                    If m_NewAlarms.ContainsKey(NewAlarm.Key) Then
                        m_NewAlarms(NewAlarm.Key) = newValue
                    Else
                        m_NewAlarms.Add(NewAlarm.Key, newValue)
                    End If
                End If
            Next
        End SyncLock

    End Sub
    Friend Function GetWebAlarmData(ByVal localFullNetworkNodeName As String) As List(Of List(Of String))
        LastTimeAccessed = DateTime.UtcNow
        Dim lstReturn As New List(Of List(Of String))
        Dim NewAlarm As ClassAlarmHolder
        ' Numbers are formatted with the en-US culture (LCID 1033) instead of the thread culture,
        ' so values do not depend on the current thread's locale settings.
        Dim OutProvider As System.IFormatProvider = New System.Globalization.CultureInfo(1033, True)
        SyncLock m_NewAlarms
            For Each NewAlarm In m_NewAlarms.Values
                ' Each row holds 21 strings in a fixed order: node name, alarm fields, three
                ' timestamps, then user, units, document, comment and the two permission flags.
                Dim lst As New List(Of String)
                lst.Add(localFullNetworkNodeName)
                lst.Add(NewAlarm.AlarmID)
                lst.Add(NewAlarm.AlarmType)
                lst.Add(NewAlarm.AlarmGroup)
                lst.Add(NewAlarm.AlarmPriority.ToString)
                lst.Add(NewAlarm.AlarmText)
                lst.Add(NewAlarm.AlarmActive.ToString)
                lst.Add(NewAlarm.AlarmAcked.ToString)
                lst.Add(NewAlarm.DelayTime.ToString)
                lst.Add(Convert.ToString(NewAlarm.AlarmValue, OutProvider))
                lst.Add(Convert.ToString(NewAlarm.AlarmLimit, OutProvider))
                lst.Add(Convert.ToString(NewAlarm.ClearedValue, OutProvider))
                Dim ts As TimeSpan
                ' The time is shifted by the negated TimeOffset and then expressed in milliseconds
                ' since dt1970. Local and Unspecified kinds are converted to UTC first, and a Utc
                ' value is used as it is.
                Dim myDateTimeWithOffset As DateTime = ModuleCommon_Utils.AddHoursToDate(NewAlarm.AlarmDateTime, (0 - NewAlarm.TimeOffset))
                If myDateTimeWithOffset.Kind = DateTimeKind.Local Or myDateTimeWithOffset.Kind = DateTimeKind.Unspecified Then
                    ts = myDateTimeWithOffset.ToUniversalTime.Subtract(dt1970)
                Else
                    ts = myDateTimeWithOffset.Subtract(dt1970)
                End If
                lst.Add(ts.TotalMilliseconds.ToString(OutProvider))
                ' The cleared time and the acked time go through the same shift and conversion.
                myDateTimeWithOffset = ModuleCommon_Utils.AddHoursToDate(NewAlarm.ClearedDateTime, (0 - NewAlarm.TimeOffset))
                If myDateTimeWithOffset.Kind = DateTimeKind.Local Or myDateTimeWithOffset.Kind = DateTimeKind.Unspecified Then
                    ts = myDateTimeWithOffset.ToUniversalTime.Subtract(dt1970)
                Else
                    ts = myDateTimeWithOffset.Subtract(dt1970)
                End If
                lst.Add(ts.TotalMilliseconds.ToString(OutProvider))
                myDateTimeWithOffset = ModuleCommon_Utils.AddHoursToDate(NewAlarm.AckedDateTime, (0 - NewAlarm.TimeOffset))
                If myDateTimeWithOffset.Kind = DateTimeKind.Local Or myDateTimeWithOffset.Kind = DateTimeKind.Unspecified Then
                    ts = myDateTimeWithOffset.ToUniversalTime.Subtract(dt1970)
                Else
                    ts = myDateTimeWithOffset.Subtract(dt1970)
                End If
                lst.Add(ts.TotalMilliseconds.ToString(OutProvider))
                lst.Add(NewAlarm.AckUser)
                lst.Add(NewAlarm.AlarmUnits)
                lst.Add(NewAlarm.Document)
                lst.Add(NewAlarm.Comment)
                lst.Add(NewAlarm.OKToDelete.ToString)
                lst.Add(NewAlarm.OKToComment.ToString)
                lstReturn.Add(lst)
            Next
            ' Clearing after the copy means each change, deletion markers included, is delivered
            ' once, and the next call returns only what arrived since.
            m_NewAlarms.Clear()
        End SyncLock
        Return lstReturn
    End Function
End Class
