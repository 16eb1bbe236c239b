Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks

Partial Public Class BulkReadEngine

#Region "CIP-Aware Dispatch Wrapper"

    ''' <summary>
    ''' CIP-aware dispatch wrapper. Records attempt/success/error on the analyzer
    ''' for every group. Classifies CIP status on failure.
    ''' </summary>
    Private Async Function ExecuteBulkGroupWithCipMonitoringTimed(
        group As BulkGroup,
        results As ConcurrentDictionary(Of String, Object),
        qualities As ConcurrentDictionary(Of String, TagQuality),
        timing As BulkReadTiming) As Task

        ' Start timestamp rather than a stopwatch. Elapsed time therefore includes RecordAttempt
        ' and the whole read. A group that starts and finishes 250 ms apart reports 250.
        Dim sw = DateTime.UtcNow

        Try
            ' Recording the attempt inside the Try means a failure here also marks the group's
            ' tags Bad. Each attempt is then followed by either RecordSuccess or
            ' AnalyzeGroupCipError.
            _cipAnalyzer.RecordAttempt(group.GroupType, group.Tags.Count)

            ' ALL groups go through CIP monitoring, not just array types.
            ' Primitives route to ReadIndividualTags.
            Select Case group.GroupType
                Case "TIMERS"
                    Await ReadTimerArrayBulk(group, results, qualities, timing)
                Case "DINTS"
                    Await ReadDintArrayBulk(group, results, qualities, timing)
                Case "REALS"
                    Await ReadRealArrayBulk(group, results, qualities, timing)
                Case "BOOLS"
                    Await ReadBoolArrayBulk(group, results, qualities, timing)
                Case "INTS"
                    Await ReadIntArrayBulk(group, results, qualities, timing)
                Case "SINTS"
                    Await ReadSintArrayBulk(group, results, qualities, timing)
                Case "LINTS"
                    Await ReadLintArrayBulk(group, results, qualities, timing)
                Case "LREALS"
                    Await ReadLrealArrayBulk(group, results, qualities, timing)
                Case "USINTS"
                    Await ReadUsintArrayBulk(group, results, qualities, timing)
                Case "UINTS"
                    Await ReadUintArrayBulk(group, results, qualities, timing)
                Case "UDINTS"
                    Await ReadUdintArrayBulk(group, results, qualities, timing)
                Case "ULINTS"
                    Await ReadUlintArrayBulk(group, results, qualities, timing)
                Case "BYTES"
                    Await ReadByteArrayBulk(group, results, qualities, timing)
                Case "WORDS"
                    Await ReadWordArrayBulk(group, results, qualities, timing)
                Case "DWORDS"
                    Await ReadDwordArrayBulk(group, results, qualities, timing)
                Case "LWORDS"
                    Await ReadLwordArrayBulk(group, results, qualities, timing)
                Case "COUNTERS", "CONTROLS",
                     "PIDS", "MESSAGES",
                     "ALARM_DIGITALS", "ALARM_ANALOGS"
                    Await ReadIndividualTags(group, results, qualities)
                Case "UDT_STRUCTURE"
                    ' Route UDT structure groups to pipelined individual reads.
                    ' UDTs are read via their members' full tag names (e.g. Motor1.Data.Current).
                    RaiseEvent Info($"📦 Reading UDT '{group.BaseName}' using pipelined individual reads ({group.Tags.Count} members)")
                    Await ReadIndividualTags(group, results, qualities)
                Case "INDIVIDUAL"
                    Await ReadIndividualTags(group, results, qualities)
                ' Unrecognised group types fall back to tag-by-tag reads instead of throwing, so a
                ' new type string still gets read.
                Case Else
                    Await ReadIndividualTags(group, results, qualities)
            End Select

            Dim ms = (DateTime.UtcNow - sw).TotalMilliseconds
            ' Success means only that the reader returned without throwing. Tags it marked Bad
            ' individually still count toward this group's success.
            _cipAnalyzer.RecordSuccess(group.GroupType, group.Tags.Count, ms)
            ' Timing is optional. The increment is atomic because groups may complete
            ' concurrently. Failed groups are never counted here.
            If timing IsNot Nothing Then Interlocked.Increment(timing.GroupsCompleted)

        Catch ex As Exception
            ' Analyze the error to determine if it's a structural issue.
            Dim ms = (DateTime.UtcNow - sw).TotalMilliseconds
            ' Elapsed time is captured before the tags are filled, so the fill loop does not
            ' inflate the reported failure duration.
            AnalyzeGroupCipError(ex, group, ms)

            ' Fill failed tags with Nothing and Bad quality so callers don't silently get stale
            ' values. Existing entries are left as they are.
            For Each t In group.Tags
                results.TryAdd(t.TagName, Nothing)
                qualities.TryAdd(t.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

#End Region


End Class
