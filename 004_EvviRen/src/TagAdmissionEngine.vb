Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Text.RegularExpressions

''' <summary>
''' Pre-commit tag admission pipeline (extended).
''' </summary>
''' <remarks>
''' Philosophy:
''' 1. Never depend on enumerating SMM/CIP (which may expose AOIs, system/internal objects, or disallow enum).
''' 2. Use a limited sample to derive a "structurally similar" tag existence probability distribution.
''' 3. If the sample shows an extremely high probe failure rate → enter conservative mode: do NOT force the full batch probe; only mark Suspect.
''' 4. If the failure rate is not high but remaining (non-verified) tags are still few → full batch probe is allowed to resolve the remainder.
''' 5. Highly ambiguous or unreachable tags eventually fall into Suspect && the caller (activity scheduler) defers them, or the upper layer initiates "feature-flag-driven on-demand re-evaluation" (partial or full probing).
'''
''' Key differences (relative to the original version):
''' - Introduces optimistic admission (AcceptAll) and conservative mode (DeferExistence) on a very high sample failure rate to avoid hanging at the admission stage.
''' - "Suspect but verifiable" tags can be trickled back into the formal execution stream in batches (activity scheduler consumption), maintaining async decoupling (cooperative stepping).
''' - Abandons blocking waits on projected execution; all low-level probe calls remain on the Task.Run side; ExistenceProbeAsync uses Task.Run internally to handle blocking-style libplctag calls (independent of the main execution semaphore).
''' </remarks>
Public Class TagAdmissionEngine

    ''' <summary>
    ''' Info and Warning are also raised from probe tasks on thread-pool threads, so handlers
    ''' can run concurrently and off the caller's thread.
    ''' </summary>
    Public Event Info(message As String)
    Public Event Warning(message As String)
    Public Event [Error](message As String, ex As Exception)
    Public Event Progress(processed As Integer, total As Integer, phase As String, message As String)

    Private ReadOnly _config As PlcConnectionConfig

    Private _existenceSampleRatio As Double = 0.05  '  e.g. 0.02 = 2%
    Private _minSample As Integer = 40  '  Minimum sample count (prevents overly sparse sampling)
    Private _existenceConcurrency As Integer = 32
    '  ===== Structural syntax (for fast filtering) =====
    Private ReadOnly _structRegex As Regex
    ''' <summary>
    ''' Upper bound for every dimension in ExtractIndex and for the first index in
    ''' PreflightAsync.
    ''' </summary>
    Private ReadOnly _maxArrayIndex As Integer = 32767

    ' === Sample failure ratio threshold (exceeding this ratio enters conservative mode and skips full batch probing) ===
    Public Property HighFailureSampleThreshold As Double = 0.9  ' e.g. 0.90 = 90%

    ' === If the remaining count for full probing is less than or equal to this value, a full probe is attempted ===
    Public Property FullExistenceUpperLimit As Integer = 1000

    ' === Timeout used when probing a single element ===
    Public Property ProbeTimeoutMs As Integer = 500

    ' Verbose details log
    Public Property EnableVerboseAdmissionLogs As Boolean = False

    ' Optimistic admission ratio threshold: when sample failure ratio is below this value, accept all remaining unverified tags optimistically
    Public Property AcceptAllIfSampleFailureBelow As Double = 0.15
    ' Conservative mode: disables optimistic admission of the remaining tags
    Public Property ConservativeMode As Boolean = False
    Public Property EnableAdaptiveTimeout As Boolean = True

    Public Sub New(config As PlcConnectionConfig)
        _config = config
        ' Every instance probes with 64 concurrent tasks, replacing the initializer value.
        _existenceConcurrency = 64
        ' Base names may contain colons; indexes are unsigned digit lists, and each dot member
        ' may carry its own index.
        _structRegex = New Regex("^[A-Za-z_][A-Za-z0-9_:]*(\[[0-9]+(,[0-9]+)*\])?(\.(ACC|PRE|EN|DN|TT|[A-Za-z_][A-Za-z0-9_]*)(\[[0-9]+(,[0-9]+)*\])?)*$",
                                 RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    End Sub

    Private Function Sample(source As List(Of TagRequest), ratio As Double, minCount As Integer) As List(Of TagRequest)
        If source.Count = 0 Then Return New List(Of TagRequest)()
        ' Target is the larger of ratio and minimum, capped at the list size, e.g. 1000 tags
        ' at 0.05 gives 50 with step 20, and 100 tags gives 40 with step 2. _minSample must
        ' stay positive or target can reach 0 and the step division fails.
        Dim target = Math.Max(minCount, CInt(source.Count * ratio))
        target = Math.Min(target, source.Count)
        ' When the list has fewer than twice the target, the step is 1 and the sample is just
        ' the first target entries.
        Dim [step] = Math.Max(1, source.Count \ target)
        Dim result As New List(Of TagRequest)(target)
        For i = 0 To source.Count - 1 Step [step]
            result.Add(source(i))
            If result.Count >= target Then Exit For
        Next
        Return result
    End Function

    ''' <summary>
    ''' True when the name has a closed bracket and no member access after it, e.g. A[3] is true
    ''' and A[3].B is false.
    ''' </summary>
    Private Shared Function IsPureBoolArrayElement(tagName As String) As Boolean
        If String.IsNullOrWhiteSpace(tagName) Then Return False
        Dim idx = tagName.IndexOf("["c)
        If idx < 0 Then Return False
        Dim endIdx = tagName.IndexOf("]"c, idx + 1)
        If endIdx < 0 Then Return False
        If endIdx < tagName.Length - 1 AndAlso tagName.IndexOf("."c, endIdx + 1) >= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 when there is no bracket and -1 for a missing close bracket, a non-numeric
    ''' value, an Integer overflow, or any dimension outside 0.._maxArrayIndex. Only the first
    ''' bracket is read, e.g. A[5,7] gives 5 and A[2,40000] gives -1.
    ''' </summary>
    Private Function ExtractIndex(tagName As String) As Integer
        Try
            Dim idxStart = tagName.IndexOf("["c)
            If idxStart < 0 Then Return 0
            Dim idxEnd = tagName.IndexOf("]"c, idxStart + 1)
            If idxEnd < 0 Then Return -1
            Dim inner = tagName.Substring(idxStart + 1, idxEnd - idxStart - 1)
            Dim parsed As Integer
            If inner.Contains(",") Then
                Dim dims = inner.Split(","c)
                For Each d In dims
                    Dim val As Integer
                    If Not Integer.TryParse(d.Trim(), val) OrElse val < 0 OrElse val > _maxArrayIndex Then Return -1
                Next
                ' Safe to parse here because every dimension passed TryParse above.
                Return Integer.Parse(dims(0).Trim())
            Else
                If Integer.TryParse(inner, parsed) Then
                    Return parsed
                End If
                Return -1
            End If
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Existence probe result: tags that were found and tags that failed.
    ''' </summary>
    Public Class ExistenceProbeResult
        ''' <summary>
        ''' Used as concurrent, case-insensitive sets; the Boolean value is always True.
        ''' </summary>
        Public Property Success As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Public Property Failures As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    End Class

    Public Class ReevaluateResult
        Public Property Processed As Integer
        Public Property Successes As List(Of String)
        Public Property Failures As List(Of String)
    End Class

    Public Async Function PreflightAsync(tags As List(Of TagRequest), cancellationToken As CancellationToken) As Task(Of BulkAdmissionResult)
        Dim bulkAdmissionResult As New BulkAdmissionResult()
        ' Returns an empty result without raising any event.
        If tags Is Nothing OrElse tags.Count = 0 Then Return bulkAdmissionResult
        RaiseEvent Info($"[Admission] Preflight start Total={tags.Count}")
        '  ===== 1. Structural filtering =====
        For Each tagRequest In tags
            ' IsMatch needs a non-Nothing TagName; invalid names are recorded with the first
            ' reason only, since TryAdd keeps an existing key.
            If Not _structRegex.IsMatch(tagRequest.TagName) Then
                bulkAdmissionResult.Invalid.TryAdd(tagRequest.TagName, "InvalidSyntax")
                Continue For
            End If

            If tagRequest.TagName.Contains("[") Then
                Dim idx = ExtractIndex(tagRequest.TagName)
                ' Catches both malformed indexes (-1) and a first index above _maxArrayIndex.
                If idx < 0 OrElse idx > _maxArrayIndex Then
                    bulkAdmissionResult.Invalid.TryAdd(tagRequest.TagName, "ArrayIndexOutOfRange")
                    Continue For
                End If
            End If
            bulkAdmissionResult.StructurallyValid.Add(tagRequest)
        Next
        RaiseEvent Info($"[Admission] Structural: Valid={bulkAdmissionResult.StructurallyValid.Count} Invalid={bulkAdmissionResult.Invalid.Count}")

        ' ===== 2. Sampling existence probe =====
        Dim sampleList = Sample(bulkAdmissionResult.StructurallyValid, _existenceSampleRatio, _minSample)

        Dim sampleExist As ExistenceProbeResult = Nothing
        Dim sampleFailureRatio As Double = 0
        ' Empty only when no tag passed structural checks, in which case the ratio stays 0.
        If sampleList.Count > 0 Then
            sampleExist = Await ExistenceProbeAsync(sampleList, cancellationToken)
            Dim failureCount = sampleExist.Failures.Count
            sampleFailureRatio = If(sampleList.Count > 0, CDbl(failureCount) / sampleList.Count, 0)

            RaiseEvent Info($"[Admission] Sample: Tested={sampleList.Count} Failures={failureCount} FailureRatio={sampleFailureRatio:P1}")
        End If

        ' ===== 3. Determine whether to enter conservative mode (sample failure ratio too high) =====
        If sampleList.Count > 0 AndAlso sampleFailureRatio >= HighFailureSampleThreshold Then
            ' Conservative mode: tags outside the sample go to Suspect.
            '   (The sample might be all non-existent; we do not attempt a full probe to save resources.)
            For Each tagRequest In bulkAdmissionResult.StructurallyValid
                ' Sample tags are neither Suspect nor recorded as Verified or Invalid in this
                ' branch, so they stay in StructurallyValid and come back in step 4 as
                ' remaining, where they may be probed a second time.
                If Not sampleExist.Success.ContainsKey(tagRequest.TagName) AndAlso Not sampleExist.Failures.ContainsKey(tagRequest.TagName) Then
                    bulkAdmissionResult.Suspect.Add(tagRequest)
                End If
            Next
            bulkAdmissionResult.StructurallyValid = bulkAdmissionResult.StructurallyValid.Where(Function(x) Not bulkAdmissionResult.Suspect.Any(Function(s) s.TagName = x.TagName)).ToList()
            bulkAdmissionResult.Flags.Add("HighFailureSample")
            RaiseEvent Warning($"[Admission] High failure ratio ({sampleFailureRatio:P1}) Suspect={bulkAdmissionResult.Suspect.Count}")
        Else
            ' Non-conservative: sample successes count toward Verified.
            If sampleExist IsNot Nothing Then
                For Each s In sampleExist.Success.Keys
                    bulkAdmissionResult.Verified.Add(s)
                Next
                For Each f In sampleExist.Failures.Keys
                    bulkAdmissionResult.Invalid.TryAdd(f, "NotFound")
                Next
            End If
        End If

        ' ===== 4. Whether to enter full probing for remaining =====
        Dim remaining = bulkAdmissionResult.StructurallyValid.Where(Function(x) Not bulkAdmissionResult.Verified.Contains(x.TagName) AndAlso Not bulkAdmissionResult.Invalid.ContainsKey(x.TagName)).ToList()

        If remaining.Count > 0 Then
            '  Optimistic admission path: low probe failure rate → treat remaining as Verified (optimistic assumption)
            If Not ConservativeMode AndAlso sampleFailureRatio < AcceptAllIfSampleFailureBelow Then
                For Each tag In remaining
                    If Not bulkAdmissionResult.Invalid.ContainsKey(tag.TagName) Then bulkAdmissionResult.Verified.Add(tag.TagName)
                Next
                bulkAdmissionResult.Flags.Add("OptimisticAdmit")
                RaiseEvent Info($"[Admission] Optimistic admission applied. Accepted remaining {remaining.Count} (Sample Failure {sampleFailureRatio:P2})")
            ElseIf remaining.Count <= FullExistenceUpperLimit Then
                RaiseEvent Info($"[Admission] Full existence check for {remaining.Count}")
                Dim full = Await ExistenceProbeAsync(remaining, cancellationToken)
                For Each succ In full.Success.Keys
                    bulkAdmissionResult.Verified.Add(succ)
                Next
                For Each fail In full.Failures.Keys
                    bulkAdmissionResult.Invalid.TryAdd(fail, "NotFound")
                Next
            Else
                ' These tags are not removed from StructurallyValid, so only the Suspect
                ' filter in step 5 keeps them out of Admissible.
                bulkAdmissionResult.Suspect.AddRange(remaining)
                bulkAdmissionResult.Flags.Add("DeferredExistence")
                RaiseEvent Warning($"[Admission] Deferred existence (Remaining={remaining.Count}) ConservativeMode={ConservativeMode} FailureRatio={sampleFailureRatio:P2}")
            End If
        End If

        ' ===== 5. Outcome: Admissible = Verified + (StructurallyValid - Invalid - Suspect) =====
        ' StructurallyValid already has Suspect entries removed in the conservative branch, but include the check for safety.
        bulkAdmissionResult.Admissible = bulkAdmissionResult.Verified.Concat(
            bulkAdmissionResult.StructurallyValid.Where(Function(t) Not bulkAdmissionResult.Invalid.ContainsKey(t.TagName) AndAlso Not bulkAdmissionResult.Suspect.Any(Function(s) s.TagName = t.TagName)).
                Select(Function(t) t.TagName)
        ).Distinct(StringComparer.OrdinalIgnoreCase).ToList()

        If EnableVerboseAdmissionLogs Then
            RaiseEvent Info($"[Admission] Summary Admissible={bulkAdmissionResult.Admissible.Count} Verified={bulkAdmissionResult.Verified.Count} Invalid={bulkAdmissionResult.Invalid.Count} Suspect={bulkAdmissionResult.Suspect.Count} Flags=[{String.Join(",", bulkAdmissionResult.Flags)}]")
        End If
        Return bulkAdmissionResult
    End Function

    ''' <summary>
    ''' Re-evaluate suspect tags in small batches (partial probing, asynchronous, can be triggered by a timer or a feature flag).
    ''' </summary>
    Public Async Function ReevaluateAsync(suspects As List(Of TagRequest), maxToProcess As Integer, cancellationToken As CancellationToken) As Task(Of ReevaluateResult)
        Dim reevaluateResult As New ReevaluateResult()
        ' On Nothing or empty input, Processed is 0 and Successes and Failures are left
        ' Nothing.
        If suspects Is Nothing OrElse suspects.Count = 0 Then Return reevaluateResult
        ' Always takes from the front and never modifies suspects, so the caller must drop
        ' processed entries or the same batch repeats. A maxToProcess of 0 or less gives an
        ' empty batch.
        Dim batch = suspects.Take(maxToProcess).ToList()
        RaiseEvent Info($"[Admission] Re-evaluating {batch.Count}/{suspects.Count} suspect tags")
        Dim probeResult = Await ExistenceProbeAsync(batch, cancellationToken)
        ' Keys are case-insensitive, so duplicate names collapse and Processed can exceed
        ' Successes plus Failures.
        reevaluateResult.Successes = probeResult.Success.Keys.ToList()
        reevaluateResult.Failures = probeResult.Failures.Keys.ToList()
        reevaluateResult.Processed = batch.Count
        RaiseEvent Info($"[Admission] Re-eval processed={reevaluateResult.Processed} Success={reevaluateResult.Successes.Count} Fail={reevaluateResult.Failures.Count}")
        Return reevaluateResult
    End Function

    ''' <summary>
    ''' Batched and asynchronous probing (libplctag is generally blocking; create/destroy are executed synchronously within Task.Run)
    ''' </summary>
    Private Async Function ExistenceProbeAsync(tags As List(Of TagRequest), ct As CancellationToken) As Task(Of ExistenceProbeResult)
        Dim existenceProbeResult = New ExistenceProbeResult()
        ' Created per call, so the concurrency cap applies to one probe run only; concurrent
        ' PreflightAsync or ReevaluateAsync calls each get their own limit.
        Dim existenceProbeSemaphore = New SemaphoreSlim(_existenceConcurrency)
        Dim probeTasks As New List(Of Task)()

        For Each request In tags
            ' Caps in-flight probes at _existenceConcurrency; cancellation while waiting
            ' throws out of this method.
            Await existenceProbeSemaphore.WaitAsync(ct)
            probeTasks.Add(Task.Run(Sub()
                                        Try
                                            ' Inside the Try, so a cancelled probe is caught
                                            ' below and recorded as a failure rather than
                                            ' thrown.
                                            ct.ThrowIfCancellationRequested()
                                            ' MICRO800 gets at least 500 ms; other processors
                                            ' use ProbeTimeoutMs as set.
                                            Dim timeout = If(_config.ProcessorType = ProcessorType.MICRO800,
                                                     Math.Max(ProbeTimeoutMs, 500),
                                                     ProbeTimeoutMs)
                                            ' Compute the probe name and elem_size
                                            Dim probeName = request.TagName
                                            ' Types not listed in the Select below keep this
                                            ' 4-byte element size.
                                            Dim elemSize As Integer = 4
                                            Dim elemCount As Integer = 1

                                            If request.DataType = PlcDataType.BOOL AndAlso request.TagName.Contains("[") AndAlso IsPureBoolArrayElement(request.TagName) Then
                                                Dim baseName = request.TagName.Substring(0, request.TagName.IndexOf("["c))
                                                Dim bitIndex = ExtractIndex(request.TagName)
                                                ' Each DWORD holds 32 BOOLs, so the bit index maps
                                                ' to its DWORD, e.g. Flags[70] is probed as Flags[2]
                                                ' because 70 \ 32 = 2. Results are still keyed by
                                                ' the requested name, not the probe name.
                                                Dim dwordIndex = bitIndex \ 32
                                                probeName = $"{baseName}[{dwordIndex}]"
                                                elemSize = 4
                                                elemCount = 1
                                                RaiseEvent Info($"Probing BOOL array: {request.TagName} via DWORD {probeName}")
                                            Else
                                                Select Case request.DataType
                                                    Case PlcDataType.BOOL, PlcDataType.SINT, PlcDataType.USINT, PlcDataType.Byte_Type
                                                        elemSize = 1
                                                    Case PlcDataType.INT, PlcDataType.UINT, PlcDataType.WORD
                                                        elemSize = 2
                                                    Case PlcDataType.DINT, PlcDataType.REAL, PlcDataType.UDINT, PlcDataType.DWORD
                                                        elemSize = 4
                                                    Case PlcDataType.LINT, PlcDataType.LREAL, PlcDataType.ULINT, PlcDataType.LWORD
                                                        elemSize = 8
                                                    Case PlcDataType.STR
                                                        elemSize = 88
                                                End Select
                                            End If

                                            If tags.Count > 1000 Then
                                                Dim expandedTimeout = CInt(timeout * 1.5)
                                            End If

                                            ' TagStringPrefix must carry the connection
                                            ' attributes, because the element size, count and
                                            ' name are appended with ampersands.
                                            Dim handle = LibPlcTagMethods.plc_tag_create($"{_config.TagStringPrefix}&elem_size={elemSize}&elem_count={elemCount}&name={probeName}", timeout)

                                            If handle >= 0 Then
                                                ' A non-negative handle counts as found; it is
                                                ' destroyed at once because the handle is only
                                                ' needed for this check.
                                                existenceProbeResult.Success.TryAdd(request.TagName, True)
                                                LibPlcTagMethods.plc_tag_destroy(handle)
                                            Else
                                                Dim errorStatus = handle
                                                existenceProbeResult.Failures.TryAdd(request.TagName, True)
                                                ' Only about the first ten failures are logged,
                                                ' because the count is read while other probes are
                                                ' still adding.
                                                If existenceProbeResult.Failures.Count <= 10 Then
                                                    RaiseEvent Warning($"[Admission] Probe FAILED: {request.TagName} (via {probeName}, error={errorStatus})")
                                                End If
                                            End If

                                        Catch ex As Exception
                                            ' Any exception, cancellation included, counts the
                                            ' tag as not found.
                                            existenceProbeResult.Failures.TryAdd(request.TagName, True)
                                        Finally
                                            existenceProbeSemaphore.Release()
                                        End Try
                                    End Sub, ct))  ' end of Task.Run
        Next

        Await Task.WhenAll(probeTasks)
        Return existenceProbeResult
    End Function


End Class  ' class TagAdmissionEngine
