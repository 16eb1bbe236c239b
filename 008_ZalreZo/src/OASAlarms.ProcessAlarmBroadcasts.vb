' Builds packed alarm snapshots for OASAlarms on a throttled schedule and hands them to
' BroadcastAlarmData. Each pass drains the queued new alarms and, when needed, rebuilds four
' cached full-list arrays from colAlarms. It then rebuilds four new-alarm arrays and broadcasts
' both sets. All eight arrays share one layout: m_NumberOfAlarmHeaders header slots (variant code,
' matching index, full/new flag, record count, license code) followed by fixed-width records, and
' each wider variant repeats the narrower one's leading fields. Every array built in a pass
' carries the same m_AlarmMatchingIndex, and m_FullAlarmDataNeedsRebuild carries a pending rebuild
' across passes until a refresh is requested.
Imports MTConnect
Imports System.Net.Mail
Imports MTConnect.Devices.Data
Imports Newtonsoft.Json.Linq
Imports System.Collections.Concurrent
Imports NormeTra.UaBase
Imports NormeTra.UaServer
Imports MTConnect.Observations

Partial Class OASAlarms

    ''' <summary>
    ''' Runs one broadcast pass, but only on every ProcessAlarmsCountTarget-th call. ForceRefresh
    ''' does not bypass that gate; once the gate is passed it forces the index bump, the full
    ''' rebuild and the full broadcast. The full arrays are rebuilt only when a refresh is pending
    ''' in colAlarmGUIDsRefresh and something changed, or on ForceRefresh. The new-alarm arrays are
    ''' rebuilt on every pass that gets through, header-only when nothing is queued. Exceptions are
    ''' logged when error logging is on and are not rethrown.
    ''' </summary>
    Private Shared Sub ProcessAlarmBroadcasts(ForceRefresh As Boolean)
        Try

            ' m_LastProcessAlarmBroadcastsStep is a progress marker written at each stage and not
            ' read in this method; after a logged exception its value shows the last stage reached
            ' before the failure.
            m_LastProcessAlarmBroadcastsStep = 1
            ' Throttle example: with ProcessAlarmsCountTarget = 5, calls one to four raise the
            ' counter to 1..4 and return, and the fifth raises it to 5, resets it and does the
            ' work. A target of 1 or less lets every call through.
            ProcessAlarmsCount = ProcessAlarmsCount + 1
            If ProcessAlarmsCount < ProcessAlarmsCountTarget Then
                Exit Sub
            Else
                ' The counter is reset before any work, so a pass that later throws still starts a
                ' fresh count, and the next pass comes another full target's worth of calls later.
                ProcessAlarmsCount = 0
            End If

            Try
                ' Only m_FullAlarmData is tested, but all four full arrays are created together
                ' here and rebuilt together below, so they are either all Nothing or all
                ' allocated.
                If (m_FullAlarmData Is Nothing) Then
                    m_LastProcessAlarmBroadcastsStep = 2
                    ' These are header-only arrays, indices 0 to m_NumberOfAlarmHeaders - 1. Slots
                    ' 0 through 4 are written below, so m_NumberOfAlarmHeaders must be at least 5;
                    ' otherwise the writes throw IndexOutOfRangeException, which the inner handler
                    ' logs.
                    ReDim m_FullAlarmData(m_NumberOfAlarmHeaders - 1)
                    ReDim m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders - 1)
                    ReDim m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders - 1)
                    ReDim m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders - 1)
                    ' The full set is marked stale and the index advanced so that the first pass
                    ' that sees a refresh request builds real records instead of resending these
                    ' empty headers.
                    m_FullAlarmDataNeedsRebuild = True
                    m_AlarmMatchingIndex = m_AlarmMatchingIndex + 1
                    ' Header slot 0 identifies the record layout: 1 for the base array, 2 with the
                    ' acknowledging user, 4 with units, and 7 with limit, document and comment.
                    ' Every header block in this method writes the same codes, so the four
                    ' variants stay distinguishable by this slot alone.
                    m_FullAlarmData(0) = 1
                    m_FullAlarmDataWithUser(0) = 2
                    m_FullAlarmDataWithUnits(0) = 4
                    m_FullAlarmDataWithLimitDocumentAndComment(0) = 7

                    ' Slot 1 carries m_AlarmMatchingIndex, and every array built in the same pass
                    ' receives the same value.
                    m_FullAlarmData(1) = m_AlarmMatchingIndex
                    m_FullAlarmDataWithUser(1) = m_AlarmMatchingIndex
                    m_FullAlarmDataWithUnits(1) = m_AlarmMatchingIndex
                    m_FullAlarmDataWithLimitDocumentAndComment(1) = m_AlarmMatchingIndex

                    ' Slot 2 is 0 for a full-list array and 1 for a new-alarm array, as the
                    ' new-alarm header blocks below show.
                    m_FullAlarmData(2) = 0
                    m_FullAlarmDataWithUser(2) = 0
                    m_FullAlarmDataWithUnits(2) = 0
                    m_FullAlarmDataWithLimitDocumentAndComment(2) = 0

                    ' Slot 3 is the record count, zero here because no records follow the headers
                    ' yet.
                    m_FullAlarmData(3) = 0
                    m_FullAlarmDataWithUser(3) = 0
                    m_FullAlarmDataWithUnits(3) = 0
                    m_FullAlarmDataWithLimitDocumentAndComment(3) = 0

                    ' Slot 4 is a license code, derived the same way in all four header blocks of
                    ' this method. If the scan has not run, it is 4. With both licenses it is 4
                    ' when FullyLicensed, else 2. AlarmNET only gives 1 or 2, WebAlarm only gives
                    ' 3 or 2, and neither gives 0. Example: a scanned license with
                    ' WebAlarm_License set, AlarmNET_License not set and FullyLicensed set skips
                    ' the first two tests and yields 3.
                    If OASLicense.LicenseScanned Then
                        If OASLicense.AlarmNET_License And OASLicense.WebAlarm_License Then
                            If OASLicense.FullyLicensed Then
                                m_FullAlarmData(4) = 4 'Both
                                m_FullAlarmDataWithUser(4) = 4
                                m_FullAlarmDataWithUnits(4) = 4
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 4
                            Else
                                m_FullAlarmData(4) = 2 'Both Not Licensed
                                m_FullAlarmDataWithUser(4) = 2
                                m_FullAlarmDataWithUnits(4) = 2
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        ElseIf OASLicense.AlarmNET_License Then
                            If OASLicense.FullyLicensed Then
                                m_FullAlarmData(4) = 1 'AlarmNet Only
                                m_FullAlarmDataWithUser(4) = 1
                                m_FullAlarmDataWithUnits(4) = 1
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 1
                            Else
                                m_FullAlarmData(4) = 2 'Not Licensed
                                m_FullAlarmDataWithUser(4) = 2
                                m_FullAlarmDataWithUnits(4) = 2
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        ElseIf OASLicense.WebAlarm_License Then
                            If OASLicense.FullyLicensed Then
                                m_FullAlarmData(4) = 3 'WebAlarm Only
                                m_FullAlarmDataWithUser(4) = 3
                                m_FullAlarmDataWithUnits(4) = 3
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 3
                            Else
                                m_FullAlarmData(4) = 2 'Not Licensed
                                m_FullAlarmDataWithUser(4) = 2
                                m_FullAlarmDataWithUnits(4) = 2
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        Else
                            ' Neither license flag set gives 0 regardless of FullyLicensed, which
                            ' this branch does not consult.
                            m_FullAlarmData(4) = 0 'None, no alarm engine supported and licensed
                            m_FullAlarmDataWithUser(4) = 0
                            m_FullAlarmDataWithUnits(4) = 0
                            m_FullAlarmDataWithLimitDocumentAndComment(4) = 0
                        End If
                    Else
                        ' Before the license scan has run, the code reports 4, the same value as
                        ' being fully licensed for both.
                        m_FullAlarmData(4) = 4 'Both
                        m_FullAlarmDataWithUser(4) = 4
                        m_FullAlarmDataWithUnits(4) = 4
                        m_FullAlarmDataWithLimitDocumentAndComment(4) = 4
                    End If
                End If
                m_LastProcessAlarmBroadcastsStep = 3
                Dim i As Integer
                Dim CAlarm As ClassAlarm
                ' An upper bound of -1 gives zero-length arrays rather than Nothing, so both
                ' locals hold a valid empty array until they are resized.
                Dim CAlarms(-1) As ClassAlarm
                Dim CountA As Integer
                Dim NewAlarms(-1) As ClassAlarm
                Dim NewAlarmsCount As Integer
                ' Stages 4, 5 and 6 are written back to back with no work between them, so a
                ' logged value of 6 means the failure came during the new-alarm snapshot that
                ' follows.
                m_LastProcessAlarmBroadcastsStep = 4

                m_LastProcessAlarmBroadcastsStep = 5

                m_LastProcessAlarmBroadcastsStep = 6

                ' The queued new alarms are snapshotted here, with the count fixing the array
                ' size. For a count of 0, ReDim with upper bound -1 yields an empty array and the
                ' copy is skipped.
                NewAlarmsCount = colNewAlarms.Count
                ReDim NewAlarms(NewAlarmsCount - 1)

                If NewAlarmsCount > 0 Then
                    ' The queue is emptied right after its values are copied, so alarms taken here
                    ' are not picked up again by the next pass.
                    colNewAlarms.Values.CopyTo(NewAlarms, 0)
                    colNewAlarms.Clear()
                End If

                m_LastProcessAlarmBroadcastsStep = 7

                ' Any new alarm, or a forced refresh, makes the cached full list stale and starts
                ' a new matching index for this pass.
                If NewAlarmsCount > 0 Or ForceRefresh = True Then
                    m_FullAlarmDataNeedsRebuild = True
                    ' The wraparound keeps the Integer from overflowing. At 2147483645 the
                    ' increment gives 2147483646; at 2147483646 the index is reset to 0 and the
                    ' increment gives 1. Once the index is in 1..2147483646 it stays there and
                    ' never reaches Integer.MaxValue.
                    If m_AlarmMatchingIndex > 2147483645 Then
                        m_AlarmMatchingIndex = 0
                    End If
                    m_AlarmMatchingIndex = m_AlarmMatchingIndex + 1
                End If


                Dim RefreshAlarmsCount As Integer

                ' Only the count is read under the lock on colAlarmGUIDsRefresh; this method
                ' neither reads the entries further nor clears them.
                SyncLock ModuleCommon.colAlarmGUIDsRefresh
                    RefreshAlarmsCount = ModuleCommon.colAlarmGUIDsRefresh.Count
                End SyncLock

                ' The full list is rebuilt only when a refresh is pending and the cache is stale,
                ' or when forced. A stale flag set by new alarms in earlier passes survives until
                ' a pass sees RefreshAlarmsCount > 0. When refreshes are pending but nothing
                ' changed, the previously built full arrays are resent unchanged by the broadcast
                ' below.
                If (RefreshAlarmsCount > 0 And m_FullAlarmDataNeedsRebuild = True) Or ForceRefresh = True Then
                    m_LastProcessAlarmBroadcastsStep = 8
                    ' The flag is cleared at the start of the rebuild; only first-run
                    ' initialization, a later new alarm or a forced refresh sets it again.
                    m_FullAlarmDataNeedsRebuild = False

                    ' The current alarms are copied into a fixed array so the records are written
                    ' from a stable list. CountA sizes all four arrays and goes into header slot
                    ' 3.
                    CountA = colAlarms.Count
                    ReDim CAlarms(CountA - 1)
                    If CountA > 0 Then
                        colAlarms.Values.CopyTo(CAlarms, 0)
                    End If


                    ' Each array holds the headers plus CountA fixed-width records. For example,
                    ' with 5 header slots, 3 alarms and 13 base fields, m_FullAlarmData gets 5 + 3
                    ' * 13 = 44 elements, indices 0 to 43. With no alarms each array shrinks to
                    ' the header block. ReDim without Preserve discards the old contents, which is
                    ' why every header slot is written again below.
                    ReDim m_FullAlarmData(m_NumberOfAlarmHeaders + (CountA * m_NumberOfAlarmFields) - 1)
                    ReDim m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (CountA * m_NumberOfAlarmFieldsWithUser) - 1)
                    ReDim m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (CountA * m_NumberOfAlarmFieldsWithUnits) - 1)
                    ReDim m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (CountA * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) - 1)


                    ' The variant codes 1, 2, 4 and 7 are the same as in the first-run headers,
                    ' and they must stay in step with the record layouts written in the loop.
                    m_FullAlarmData(0) = 1
                    m_FullAlarmDataWithUser(0) = 2
                    m_FullAlarmDataWithUnits(0) = 4
                    m_FullAlarmDataWithLimitDocumentAndComment(0) = 7

                    ' Stamped with this pass's index, which the new-alarm arrays built below also
                    ' carry.
                    m_FullAlarmData(1) = m_AlarmMatchingIndex
                    m_FullAlarmDataWithUser(1) = m_AlarmMatchingIndex
                    m_FullAlarmDataWithUnits(1) = m_AlarmMatchingIndex
                    m_FullAlarmDataWithLimitDocumentAndComment(1) = m_AlarmMatchingIndex

                    m_FullAlarmData(2) = 0
                    m_FullAlarmDataWithUser(2) = 0
                    m_FullAlarmDataWithUnits(2) = 0
                    m_FullAlarmDataWithLimitDocumentAndComment(2) = 0

                    ' Slot 3 now holds how many records follow, so the record region can be walked
                    ' as CountA blocks of the variant's field width.
                    m_FullAlarmData(3) = CountA
                    m_FullAlarmDataWithUser(3) = CountA
                    m_FullAlarmDataWithUnits(3) = CountA
                    m_FullAlarmDataWithLimitDocumentAndComment(3) = CountA

                    ' The license code is derived as in the first-run block and recomputed on
                    ' every rebuild, so a license scan that has finished since the last pass is
                    ' reflected here.
                    If OASLicense.LicenseScanned Then
                        If OASLicense.AlarmNET_License And OASLicense.WebAlarm_License Then
                            If OASLicense.FullyLicensed Then
                                m_FullAlarmData(4) = 4 'Both
                                m_FullAlarmDataWithUser(4) = 4
                                m_FullAlarmDataWithUnits(4) = 4
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 4
                            Else
                                m_FullAlarmData(4) = 2 'Both Not Licensed
                                m_FullAlarmDataWithUser(4) = 2
                                m_FullAlarmDataWithUnits(4) = 2
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        ElseIf OASLicense.AlarmNET_License Then
                            If OASLicense.FullyLicensed Then
                                m_FullAlarmData(4) = 1 'AlarmNet Only
                                m_FullAlarmDataWithUser(4) = 1
                                m_FullAlarmDataWithUnits(4) = 1
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 1
                            Else
                                m_FullAlarmData(4) = 2 'Not Licensed
                                m_FullAlarmDataWithUser(4) = 2
                                m_FullAlarmDataWithUnits(4) = 2
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        ElseIf OASLicense.WebAlarm_License Then
                            If OASLicense.FullyLicensed Then
                                m_FullAlarmData(4) = 3 'WebAlarm Only
                                m_FullAlarmDataWithUser(4) = 3
                                m_FullAlarmDataWithUnits(4) = 3
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 3
                            Else
                                m_FullAlarmData(4) = 2 'Not Licensed
                                m_FullAlarmDataWithUser(4) = 2
                                m_FullAlarmDataWithUnits(4) = 2
                                m_FullAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        Else
                            m_FullAlarmData(4) = 0 'None, no alarm engine supported and licensed
                            m_FullAlarmDataWithUser(4) = 0
                            m_FullAlarmDataWithUnits(4) = 0
                            m_FullAlarmDataWithLimitDocumentAndComment(4) = 0
                        End If
                    Else
                        m_FullAlarmData(4) = 4 'Both
                        m_FullAlarmDataWithUser(4) = 4
                        m_FullAlarmDataWithUnits(4) = 4
                        m_FullAlarmDataWithLimitDocumentAndComment(4) = 4
                    End If

                    m_LastProcessAlarmBroadcastsStep = 9

                    ' The CountA > 0 guard is redundant with the loop bounds, since For 0 To -1
                    ' already runs zero times.
                    i = 0
                    If CountA > 0 Then
                        m_LastProcessAlarmBroadcastsStep = 10
                        For i = 0 To CountA - 1
                            ' Record i starts at m_NumberOfAlarmHeaders + i * width, where width
                            ' is the variant's field count, and the trailing constant is the field
                            ' offset within the record. Example: with 5 header slots and a width
                            ' of 14, record 2's offset 6 sits at 5 + 28 + 6 = 39.
                            CAlarm = CAlarms(i)
                            ' With RetainAllRealtimeAlarms, the key at offset 0 is AlarmID, an
                            ' underscore and AlarmDateTime as 17 digits from year to milliseconds,
                            ' so occurrences of one alarm at different times get distinct keys.
                            ' Otherwise the bare AlarmID is used and those occurrences share a
                            ' key.
                            If ModuleCommon.RetainAllRealtimeAlarms = True Then
                                m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 0) = CAlarm.AlarmID & "_" & CAlarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")
                                m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 0) = CAlarm.AlarmID & "_" & CAlarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")
                                m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 0) = CAlarm.AlarmID & "_" & CAlarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")
                                m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 0) = CAlarm.AlarmID & "_" & CAlarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")

                            Else
                                m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 0) = CAlarm.AlarmID
                                m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 0) = CAlarm.AlarmID
                                m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 0) = CAlarm.AlarmID
                                m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 0) = CAlarm.AlarmID

                            End If

                            ' Offsets 1 to 12 are identical in all four variants, so each of these
                            ' fields sits at the same offset from a record's start whatever the
                            ' variant.
                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 1) = CAlarm.AlarmType
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 1) = CAlarm.AlarmType
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 1) = CAlarm.AlarmType
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 1) = CAlarm.AlarmType

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 2) = CAlarm.Group
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 2) = CAlarm.Group
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 2) = CAlarm.Group
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 2) = CAlarm.Group

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 3) = CAlarm.Priority
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 3) = CAlarm.Priority
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 3) = CAlarm.Priority
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 3) = CAlarm.Priority

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 4) = CAlarm.Text
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 4) = CAlarm.Text
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 4) = CAlarm.Text
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 4) = CAlarm.Text

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 5) = CAlarm.Active
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 5) = CAlarm.Active
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 5) = CAlarm.Active
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 5) = CAlarm.Active

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 6) = CAlarm.Acked
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 6) = CAlarm.Acked
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 6) = CAlarm.Acked
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 6) = CAlarm.Acked

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 7) = CAlarm.TimeDelay
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 7) = CAlarm.TimeDelay
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 7) = CAlarm.TimeDelay
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 7) = CAlarm.TimeDelay

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 8) = CAlarm.AlarmValue
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 8) = CAlarm.AlarmValue
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 8) = CAlarm.AlarmValue
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 8) = CAlarm.AlarmValue

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 9) = CAlarm.ClearedValue
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 9) = CAlarm.ClearedValue
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 9) = CAlarm.ClearedValue
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 9) = CAlarm.ClearedValue

                            ' Offsets 10 to 12 receive the raised, cleared and acknowledged
                            ' timestamps as the alarm holds them, without the string formatting
                            ' applied to the key at offset 0.
                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 10) = CAlarm.AlarmDateTime
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 10) = CAlarm.AlarmDateTime
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 10) = CAlarm.AlarmDateTime
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 10) = CAlarm.AlarmDateTime

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 11) = CAlarm.ClearedDateTime
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 11) = CAlarm.ClearedDateTime
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 11) = CAlarm.ClearedDateTime
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 11) = CAlarm.ClearedDateTime

                            m_FullAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 12) = CAlarm.AckedDateTime
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 12) = CAlarm.AckedDateTime
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 12) = CAlarm.AckedDateTime
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 12) = CAlarm.AckedDateTime

                            ' Offset 13, the acknowledging user, is written only to the three
                            ' wider variants; the base array gets no write at this offset.
                            m_FullAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 13) = CAlarm.AckedUser
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 13) = CAlarm.AckedUser
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 13) = CAlarm.AckedUser

                            ' Units at offset 14 go only to the units variant and the widest
                            ' variant, so each wider layout extends the narrower one without
                            ' moving its fields.
                            m_FullAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 14) = CAlarm.Units
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 14) = CAlarm.Units

                            ' Offsets 15 to 20 exist only in the widest variant: limit, document,
                            ' comment, the blank-comment flag, the last commenting user and the
                            ' time offset. Its width must therefore be at least 21.
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 15) = CAlarm.AlarmLimit
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 16) = CAlarm.Document
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 17) = CAlarm.Comment
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 18) = CAlarm.CommentIsBlank
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 19) = CAlarm.LastUserForComment
                            m_FullAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 20) = CAlarm.TimeOffset

                        Next i
                    End If
                End If
                ' The new-alarm arrays are rebuilt from this pass's drained queue. ForceRefresh
                ' with an empty queue also lands here and produces header-only arrays with count
                ' 0, the same shape as the Else branch.
                If NewAlarmsCount > 0 Or ForceRefresh = True Then
                    m_LastProcessAlarmBroadcastsStep = 11
                    ' These are sized like the full arrays but from NewAlarmsCount; for example, 2
                    ' new alarms with 13 base fields over 5 header slots give m_NewAlarmData 5 +
                    ' 26 = 31 elements.
                    ReDim m_NewAlarmData(m_NumberOfAlarmHeaders + (NewAlarmsCount * m_NumberOfAlarmFields) - 1)
                    ReDim m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (NewAlarmsCount * m_NumberOfAlarmFieldsWithUser) - 1)
                    ReDim m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (NewAlarmsCount * m_NumberOfAlarmFieldsWithUnits) - 1)
                    ReDim m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (NewAlarmsCount * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) - 1)

                    ' The variant codes and the m_AlarmMatchingIndex value are the same as in this
                    ' pass's full arrays.
                    m_NewAlarmData(0) = 1
                    m_NewAlarmDataWithUser(0) = 2
                    m_NewAlarmDataWithUnits(0) = 4
                    m_NewAlarmDataWithLimitDocumentAndComment(0) = 7

                    m_NewAlarmData(1) = m_AlarmMatchingIndex
                    m_NewAlarmDataWithUser(1) = m_AlarmMatchingIndex
                    m_NewAlarmDataWithUnits(1) = m_AlarmMatchingIndex
                    m_NewAlarmDataWithLimitDocumentAndComment(1) = m_AlarmMatchingIndex

                    ' Slot 2 is 1 here to mark new-alarm arrays, where the full-list arrays carry
                    ' 0.
                    m_NewAlarmData(2) = 1
                    m_NewAlarmDataWithUser(2) = 1
                    m_NewAlarmDataWithUnits(2) = 1
                    m_NewAlarmDataWithLimitDocumentAndComment(2) = 1

                    ' Slot 3 is the number of records that follow, equal to the number of alarms
                    ' taken from colNewAlarms.
                    m_NewAlarmData(3) = NewAlarmsCount
                    m_NewAlarmDataWithUser(3) = NewAlarmsCount
                    m_NewAlarmDataWithUnits(3) = NewAlarmsCount
                    m_NewAlarmDataWithLimitDocumentAndComment(3) = NewAlarmsCount

                    ' The license code is derived the same way as in the other header blocks.
                    If OASLicense.LicenseScanned Then
                        If OASLicense.AlarmNET_License And OASLicense.WebAlarm_License Then
                            If OASLicense.FullyLicensed Then
                                m_NewAlarmData(4) = 4 'Both
                                m_NewAlarmDataWithUser(4) = 4
                                m_NewAlarmDataWithUnits(4) = 4
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 4
                            Else
                                m_NewAlarmData(4) = 2 'Both Not Licensed
                                m_NewAlarmDataWithUser(4) = 2
                                m_NewAlarmDataWithUnits(4) = 2
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        ElseIf OASLicense.AlarmNET_License Then
                            If OASLicense.FullyLicensed Then
                                m_NewAlarmData(4) = 1 'AlarmNet Only
                                m_NewAlarmDataWithUser(4) = 1
                                m_NewAlarmDataWithUnits(4) = 1
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 1
                            Else
                                m_NewAlarmData(4) = 2 'Not Licensed
                                m_NewAlarmDataWithUser(4) = 2
                                m_NewAlarmDataWithUnits(4) = 2
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        ElseIf OASLicense.WebAlarm_License Then
                            If OASLicense.FullyLicensed Then
                                m_NewAlarmData(4) = 3 'WebAlarm Only
                                m_NewAlarmDataWithUser(4) = 3
                                m_NewAlarmDataWithUnits(4) = 3
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 3
                            Else
                                m_NewAlarmData(4) = 2 'Not Licensed
                                m_NewAlarmDataWithUser(4) = 2
                                m_NewAlarmDataWithUnits(4) = 2
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        Else
                            m_NewAlarmData(4) = 0 'None, no alarm engine supported and licensed
                            m_NewAlarmDataWithUser(4) = 0
                            m_NewAlarmDataWithUnits(4) = 0
                            m_NewAlarmDataWithLimitDocumentAndComment(4) = 0
                        End If
                    Else
                        m_NewAlarmData(4) = 4 'Both
                        m_NewAlarmDataWithUser(4) = 4
                        m_NewAlarmDataWithUnits(4) = 4
                        m_NewAlarmDataWithLimitDocumentAndComment(4) = 4
                    End If
                    m_LastProcessAlarmBroadcastsStep = 12

                    ' The records use the same layout and offsets as the full-list loop, filled
                    ' from the NewAlarms snapshot. With ForceRefresh and no queued alarms, the
                    ' range 0 To -1 runs no iterations.
                    For i = 0 To NewAlarmsCount - 1
                        CAlarm = NewAlarms(i)
                        ' The key at offset 0 is chosen the same way as in the full-list loop, so
                        ' keys in the two sets are formed identically.
                        If ModuleCommon.RetainAllRealtimeAlarms = True Then
                            m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 0) = CAlarm.AlarmID & "_" & CAlarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")
                            m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 0) = CAlarm.AlarmID & "_" & CAlarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")
                            m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 0) = CAlarm.AlarmID & "_" & CAlarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")
                            m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 0) = CAlarm.AlarmID & "_" & CAlarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")
                        Else
                            m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 0) = CAlarm.AlarmID
                            m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 0) = CAlarm.AlarmID
                            m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 0) = CAlarm.AlarmID
                            m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 0) = CAlarm.AlarmID
                        End If

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 1) = CAlarm.AlarmType
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 1) = CAlarm.AlarmType
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 1) = CAlarm.AlarmType
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 1) = CAlarm.AlarmType

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 2) = CAlarm.Group
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 2) = CAlarm.Group
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 2) = CAlarm.Group
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 2) = CAlarm.Group

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 3) = CAlarm.Priority
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 3) = CAlarm.Priority
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 3) = CAlarm.Priority
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 3) = CAlarm.Priority

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 4) = CAlarm.Text
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 4) = CAlarm.Text
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 4) = CAlarm.Text
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 4) = CAlarm.Text

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 5) = CAlarm.Active
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 5) = CAlarm.Active
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 5) = CAlarm.Active
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 5) = CAlarm.Active

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 6) = CAlarm.Acked
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 6) = CAlarm.Acked
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 6) = CAlarm.Acked
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 6) = CAlarm.Acked

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 7) = CAlarm.TimeDelay
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 7) = CAlarm.TimeDelay
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 7) = CAlarm.TimeDelay
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 7) = CAlarm.TimeDelay

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 8) = CAlarm.AlarmValue
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 8) = CAlarm.AlarmValue
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 8) = CAlarm.AlarmValue
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 8) = CAlarm.AlarmValue

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 9) = CAlarm.ClearedValue
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 9) = CAlarm.ClearedValue
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 9) = CAlarm.ClearedValue
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 9) = CAlarm.ClearedValue

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 10) = CAlarm.AlarmDateTime
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 10) = CAlarm.AlarmDateTime
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 10) = CAlarm.AlarmDateTime
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 10) = CAlarm.AlarmDateTime

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 11) = CAlarm.ClearedDateTime
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 11) = CAlarm.ClearedDateTime
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 11) = CAlarm.ClearedDateTime
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 11) = CAlarm.ClearedDateTime

                        m_NewAlarmData(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFields) + 12) = CAlarm.AckedDateTime
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 12) = CAlarm.AckedDateTime
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 12) = CAlarm.AckedDateTime
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 12) = CAlarm.AckedDateTime

                        ' From offset 13 on, the variant-specific extras follow the full-list
                        ' loop: the user from offset 13, units at 14, and offsets 15 to 20 only in
                        ' the widest array.
                        m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUser) + 13) = CAlarm.AckedUser
                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 13) = CAlarm.AckedUser
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 13) = CAlarm.AckedUser

                        m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithUnits) + 14) = CAlarm.Units
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 14) = CAlarm.Units

                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 15) = CAlarm.AlarmLimit
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 16) = CAlarm.Document
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 17) = CAlarm.Comment
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 18) = CAlarm.CommentIsBlank
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 19) = CAlarm.LastUserForComment
                        m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders + (i * m_NumberOfAlarmFieldsWithLimitDocumentAndComment) + 20) = CAlarm.TimeOffset


                    Next i

                Else
                    ' With nothing queued and no force, fresh header-only arrays with flag 1 and
                    ' count 0 are still built, so the unconditional new-alarm broadcast below has
                    ' well-formed input. They carry the matching index unchanged from the last
                    ' pass that advanced it.
                    m_LastProcessAlarmBroadcastsStep = 13
                    ReDim m_NewAlarmData(m_NumberOfAlarmHeaders - 1)
                    ReDim m_NewAlarmDataWithUser(m_NumberOfAlarmHeaders - 1)
                    ReDim m_NewAlarmDataWithUnits(m_NumberOfAlarmHeaders - 1)
                    ReDim m_NewAlarmDataWithLimitDocumentAndComment(m_NumberOfAlarmHeaders - 1)

                    m_NewAlarmData(0) = 1
                    m_NewAlarmDataWithUser(0) = 2
                    m_NewAlarmDataWithUnits(0) = 4
                    m_NewAlarmDataWithLimitDocumentAndComment(0) = 7

                    m_NewAlarmData(1) = m_AlarmMatchingIndex
                    m_NewAlarmDataWithUser(1) = m_AlarmMatchingIndex
                    m_NewAlarmDataWithUnits(1) = m_AlarmMatchingIndex
                    m_NewAlarmDataWithLimitDocumentAndComment(1) = m_AlarmMatchingIndex

                    m_NewAlarmData(2) = 1
                    m_NewAlarmDataWithUser(2) = 1
                    m_NewAlarmDataWithUnits(2) = 1
                    m_NewAlarmDataWithLimitDocumentAndComment(2) = 1

                    m_NewAlarmData(3) = 0
                    m_NewAlarmDataWithUser(3) = 0
                    m_NewAlarmDataWithUnits(3) = 0
                    m_NewAlarmDataWithLimitDocumentAndComment(3) = 0

                    If OASLicense.LicenseScanned Then
                        If OASLicense.AlarmNET_License And OASLicense.WebAlarm_License Then
                            If OASLicense.FullyLicensed Then
                                m_NewAlarmData(4) = 4 'Both
                                m_NewAlarmDataWithUser(4) = 4
                                m_NewAlarmDataWithUnits(4) = 4
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 4
                            Else
                                m_NewAlarmData(4) = 2 'Both Not Licensed
                                m_NewAlarmDataWithUser(4) = 2
                                m_NewAlarmDataWithUnits(4) = 2
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        ElseIf OASLicense.AlarmNET_License Then
                            If OASLicense.FullyLicensed Then
                                m_NewAlarmData(4) = 1 'AlarmNet Only
                                m_NewAlarmDataWithUser(4) = 1
                                m_NewAlarmDataWithUnits(4) = 1
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 1
                            Else
                                m_NewAlarmData(4) = 2 'Not Licensed
                                m_NewAlarmDataWithUser(4) = 2
                                m_NewAlarmDataWithUnits(4) = 2
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        ElseIf OASLicense.WebAlarm_License Then
                            If OASLicense.FullyLicensed Then
                                m_NewAlarmData(4) = 3 'WebAlarm Only
                                m_NewAlarmDataWithUser(4) = 3
                                m_NewAlarmDataWithUnits(4) = 3
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 3
                            Else
                                m_NewAlarmData(4) = 2 'Not Licensed
                                m_NewAlarmDataWithUser(4) = 2
                                m_NewAlarmDataWithUnits(4) = 2
                                m_NewAlarmDataWithLimitDocumentAndComment(4) = 2
                            End If
                        Else
                            m_NewAlarmData(4) = 0 'None, no alarm engine supported and licensed
                            m_NewAlarmDataWithUser(4) = 0
                            m_NewAlarmDataWithUnits(4) = 0
                            m_NewAlarmDataWithLimitDocumentAndComment(4) = 0
                        End If
                    Else
                        m_NewAlarmData(4) = 4 'Both
                        m_NewAlarmDataWithUser(4) = 4
                        m_NewAlarmDataWithUnits(4) = 4
                        m_NewAlarmDataWithLimitDocumentAndComment(4) = 4
                    End If

                End If

                ' Stages 14 and 15 are written back to back, so a logged 15 means the failure came
                ' in the full-list broadcast call.
                m_LastProcessAlarmBroadcastsStep = 14

                m_LastProcessAlarmBroadcastsStep = 15

                ' The full list goes out only when a refresh is pending or on ForceRefresh. The
                ' fifth argument True separates this call from the new-alarm call below, which
                ' passes False. The arrays sent may be the cached ones from an earlier pass when
                ' no rebuild was needed.
                If RefreshAlarmsCount > 0 Or ForceRefresh = True Then
                    BroadcastAlarmData(m_FullAlarmData, m_FullAlarmDataWithUser, m_FullAlarmDataWithUnits, m_FullAlarmDataWithLimitDocumentAndComment, True, ForceRefresh, False)
                End If

                m_LastProcessAlarmBroadcastsStep = 16
                ' The new-alarm arrays are broadcast on every pass that gets past the throttle,
                ' even when they hold only headers. Every write in this method goes into an array
                ' freshly created by ReDim, so an array already passed to BroadcastAlarmData is
                ' not modified afterwards by this method.
                BroadcastAlarmData(m_NewAlarmData, m_NewAlarmDataWithUser, m_NewAlarmDataWithUnits, m_NewAlarmDataWithLimitDocumentAndComment, False, ForceRefresh, False)

            Catch ex As Exception
                ' Failures in the pass itself are logged and swallowed. Arrays reassigned before
                ' the failure keep whatever was written to them, and
                ' m_LastProcessAlarmBroadcastsStep holds the last stage reached.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ProcessAlarmBroadcasts Exception: Exception: " & ex.Message)
            End Try
        Catch ex As Exception
            ' The outer handler catches exceptions from the throttle code outside the inner Try,
            ' or one raised while the inner handler logs, and logs it with a different prefix.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessAlarmBroadcasts: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
