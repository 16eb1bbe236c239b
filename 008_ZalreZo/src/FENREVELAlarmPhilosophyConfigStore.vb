Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

'Store for the alarm philosophy config (AlarmPhilosophy.AlarmPhilosophy in
'configFilesDir). Loaded lazily into memory, kept current by Save. The
'philosophy is the plant's alarm-class policy: how bad an alarm is versus
'how urgently it demands a response, and the plant-wide target mix of Low/
'High/Critical alarms.
'
'Saving a philosophy re-derives the generated priority-band map so the
'analytics keep following the policy.
'
'The built-in default philosophy has
'  4 consequence levels  (None / Minor / Major / Severe),
'  3 response-time bands (>30 min / 5–30 min / <5 min),
'  3 priority classes   (engine priority 100 / 500 / 900, target mix 80 / 15 / 5)
'  and a consequence × response-rank matrix.
Module FENREVELAlarmPhilosophyConfigStore

    ''' <summary>
    ''' Nothing until the first GetConfig or a successful SaveConfig. Always read and written
    ''' under m_lock.
    ''' </summary>
    Private m_config As AlarmPhilosophyConfig
    Private ReadOnly m_lock As New Object

    Private Function FilePath() As String
        Return FENREVELSystem.configFilesDir & Path.DirectorySeparatorChar & "AlarmPhilosophy.AlarmPhilosophy"
    End Function

    '======================================================================
    'Return the current philosophy, loading it (or the bundled default) on
    'first use.
    '======================================================================
    Friend Function GetConfig() As AlarmPhilosophyConfig
        SyncLock m_lock
            ' The lock makes the first load happen once. Every caller then gets this same
            ' instance, not a copy.
            If m_config Is Nothing Then m_config = LoadOrDefault()
            Return m_config
        End SyncLock
    End Function

    '======================================================================
    'Validate and persist a philosophy, then regenerate the derived band
    'map. Stamps Version. Returns False with errMsg when the config is
    'structurally invalid.
    '======================================================================
    Friend Function SaveConfig(cfg As AlarmPhilosophyConfig, ByRef errMsg As String) As Boolean
        ' Runs before the lock is taken, so a rejected config never touches the file, the
        ' cache or the version.
        errMsg = Validate(cfg)
        If errMsg <> "" Then Return False

        SyncLock m_lock
            Try
                ' When nothing is cached yet, the stored version is read from disk but not
                ' cached.
                Dim prior As Integer = If(m_config Is Nothing, LoadOrDefault().Version, m_config.Version)
                ' Example: a prior version of 0 or 1 gives 2, and 4 gives 5. The caller's
                ' object is stamped even if the write below then fails.
                cfg.Version = Math.Max(1, prior) + 1

                ' FileMode.Create truncates the existing file. The cache is replaced only
                ' after Serialize returns, so a failed write keeps the previous in-memory
                ' config.
                Using filestream As New FileStream(FilePath(), FileMode.Create)
                    Dim formatter As New BinaryFormatter
                    formatter.Binder = TypeOnlyBinder.Default
                    formatter.Serialize(filestream, cfg)
                End Using
                ' The caller's object itself becomes the cached config.
                m_config = cfg
            Catch ex As Exception
                errMsg = "Error saving alarm philosophy: " & ex.Message
                Return False
            End Try
        End SyncLock

        'now re-derive the runtime band map
        Dim regenErr As String = ""
        ' Runs outside the lock. When it fails, the philosophy is already on disk and cached,
        ' so False here does not mean nothing changed.
        If Not RegenerateBandMap(cfg, regenErr) Then
            errMsg = "Philosophy saved, but the priority-band map could not be regenerated: " & regenErr
            Return False
        End If
        Return True
    End Function

    '======================================================================
    'Derive the analytics band map from the philosophy: one band per
    'priority class, matched by engine priority, ordered by descending
    'priority-class rank.
    '======================================================================
    Friend Function RegenerateBandMap(cfg As AlarmPhilosophyConfig, ByRef errMsg As String) As Boolean
        Dim bands As New List(Of AlarmAnalyticsBand)
        ' Highest rank first. The default gives Critical, High, Low.
        For Each p In cfg.PriorityClasses.OrderByDescending(Function(c) c.Rank)
            ' Min and Max are the same value, so each band covers exactly one engine priority,
            ' e.g. 500..500 for High.
            bands.Add(New AlarmAnalyticsBand With {
                .Name = p.Label,
                .TargetPercent = p.TargetPercent,
                .MinPriority = p.EnginePriority,
                .MaxPriority = p.EnginePriority
            })
        Next

        Dim analytics As New AlarmAnalyticsConfig With {
            .MatchBy = "priority",
            .UnmatchedBandName = "Unclassified",
            .Source = "philosophy",
            .Bands = bands
        }
        Return FENREVELAlarmAnalyticsConfigStore.SaveConfig(analytics, errMsg)
    End Function

    Private Function LoadOrDefault() As AlarmPhilosophyConfig
        Try
            Dim fpath As String = FilePath()
            If File.Exists(fpath) Then
                Using filestream As New FileStream(fpath, FileMode.Open, FileAccess.Read)
                    Dim formatter As New BinaryFormatter
                    formatter.Binder = TypeOnlyBinder.Default
                    Dim cfg = TryCast(formatter.Deserialize(filestream), AlarmPhilosophyConfig)
                    ' A file that deserializes but has no consequence levels is treated like a
                    ' missing file.
                    If cfg IsNot Nothing AndAlso cfg.SeverityLevels IsNot Nothing AndAlso cfg.SeverityLevels.Count > 0 Then
                        Return cfg
                    End If
                End Using
            End If
        Catch
            'unreadable config -> fall through to the bundled default
        End Try
        ' Any read or deserialize failure also ends here. The default is returned but not
        ' written to disk.
        Return DefaultConfig()
    End Function

    Friend Function DefaultConfig() As AlarmPhilosophyConfig
        Dim sevs As New List(Of AlarmSeverityLevel) _
            From {
                New AlarmSeverityLevel With {.Rank = 0, .Name = "None", .Definition = "No real consequence — not an alarm; log as an event.", .IsAlarmWorthy = False},
                New AlarmSeverityLevel With {.Rank = 1, .Name = "Minor", .Definition = "Minor process upset; recoverable with routine action."},
                New AlarmSeverityLevel With {.Rank = 2, .Name = "Major", .Definition = "Equipment damage or large financial loss."},
                New AlarmSeverityLevel With {.Rank = 3, .Name = "Severe", .Definition = "Personnel injury or major environmental release."}
            }

        Dim bands As New List(Of AlarmResponseBand) _
            From {
                New AlarmResponseBand With {.Rank = 0, .Name = ">30 min", .MaxSeconds = Nothing, .Definition = "More than 30 minutes to respond effectively."},
                New AlarmResponseBand With {.Rank = 1, .Name = "5–30 min", .MaxSeconds = 1800, .Definition = "Between 5 and 30 minutes to respond."},
                New AlarmResponseBand With {.Rank = 2, .Name = "<5 min", .MaxSeconds = 300, .Definition = "Less than 5 minutes to respond."}
            }

        Dim prioClasses As New List(Of AlarmPriorityClass) _
            From {
                New AlarmPriorityClass With {.Rank = 0, .Label = "Low", .EnginePriority = 100, .TargetPercent = 80.0, .ColorHint = "good"},
                New AlarmPriorityClass With {.Rank = 1, .Label = "High", .EnginePriority = 500, .TargetPercent = 15.0, .ColorHint = "watch"},
                New AlarmPriorityClass With {.Rank = 2, .Label = "Critical", .EnginePriority = 900, .TargetPercent = 5.0, .ColorHint = "high"}
            }

        'matrix: consequence rank (0..3) × response rank (0..2) -> priority class rank (-1 = not an alarm).
        Dim cells As New List(Of AlarmMatrixCell)
        ' Adds one matrix row: the cells for response ranks 0, 1 and 2 of one consequence
        ' rank.
        Dim emit = Sub(sevRank As Integer, c0 As Integer, c1 As Integer, c2 As Integer)
                       cells.Add(New AlarmMatrixCell With {.SeverityRank = sevRank, .ResponseBandRank = 0, .PriorityClassRank = c0})
                       cells.Add(New AlarmMatrixCell With {.SeverityRank = sevRank, .ResponseBandRank = 1, .PriorityClassRank = c1})
                       cells.Add(New AlarmMatrixCell With {.SeverityRank = sevRank, .ResponseBandRank = 2, .PriorityClassRank = c2})
                   End Sub
        ' Rank 0 (None) maps to -1 in every band, as Validate requires. Example: emit(2, 0, 1,
        ' 2) makes Major × <5 min class rank 2, Critical.
        emit(0, -1, -1, -1)
        emit(1, 0, 0, 1)
        emit(2, 0, 1, 2)
        emit(3, 1, 2, 2)

        Return New AlarmPhilosophyConfig With {
            .SchemaVersion = 1,
            .Version = 1,
            .Provenance = "DefaultScale",
            .SeverityLevels = sevs,
            .ResponseBands = bands,
            .PriorityClasses = prioClasses,
            .Matrix = cells
        }
    End Function

    '======================================================================
    'Derive the priority class for a (severity rank, response band rank)
    'position from the matrix. A cell that is missing or marked "not an
    'alarm" returns Nothing.
    '======================================================================
    Friend Function DerivePriorityClass(cfg As AlarmPhilosophyConfig, severityRank As Integer, responseBandRank As Integer) As AlarmPriorityClass
        If cfg Is Nothing OrElse cfg.Matrix Is Nothing Then Return Nothing

        ' If the matrix holds several cells for one position, only the first counts.
        Dim cell = cfg.Matrix.FirstOrDefault(Function(c) c.SeverityRank = severityRank AndAlso c.ResponseBandRank = responseBandRank)
        If cell Is Nothing OrElse cell.PriorityClassRank < 0 Then Return Nothing 'not an alarm / missing

        ' Also Nothing when the cell names a rank that no priority class has.
        Return cfg.PriorityClasses.FirstOrDefault(Function(p) p.Rank = cell.PriorityClassRank)
    End Function

    '======================================================================
    'Validation. Enforces the structural guarantees:
    ' * consequence/response/priority ranks are contiguous from 0;
    ' * the rank-0 consequence level is not alarm-worthy;
    ' * priority classes have distinct engine priorities;
    ' * the priority-class target percentages sum to 100;
    ' * exactly one matrix cell per (severity, response) position, mapping
    '   to a defined priority class (or "not an alarm" for rank 0).
    'Returns "" when valid, otherwise a human-readable reason.
    '======================================================================
    Private Function Validate(cfg As AlarmPhilosophyConfig) As String
        If cfg Is Nothing Then Return "No philosophy supplied."
        ' At least two levels, because rank 0 must be not alarm-worthy and another level is
        ' needed beside it.
        If cfg.SeverityLevels Is Nothing OrElse cfg.SeverityLevels.Count < 2 Then Return "At least two consequence levels are required (including None)."
        If cfg.ResponseBands Is Nothing OrElse cfg.ResponseBands.Count < 1 Then Return "At least one response-time band is required."
        If cfg.PriorityClasses Is Nothing OrElse cfg.PriorityClasses.Count < 1 Then Return "At least one priority class is required."
        If cfg.Matrix Is Nothing Then Return "The priority matrix is required."

        ' Sorting and then comparing each rank to its index rejects both gaps and repeats.
        ' Ranks 0,1,1 fail at index 2.
        Dim sevs = cfg.SeverityLevels.OrderBy(Function(s) s.Rank).ToList
        For i = 0 To sevs.Count - 1
            If sevs(i).Rank <> i Then Return "Consequence level ranks must be contiguous starting at 0 (None)."
            If String.IsNullOrWhiteSpace(sevs(i).Name) Then Return "Every consequence level needs a name."
        Next
        If sevs(0).IsAlarmWorthy Then Return "The rank-0 consequence level (None) must be marked not alarm-worthy."

        Dim bands = cfg.ResponseBands.OrderBy(Function(r) r.Rank).ToList
        For i = 0 To bands.Count - 1
            If bands(i).Rank <> i Then Return "Response-band ranks must be contiguous starting at 0."
            If String.IsNullOrWhiteSpace(bands(i).Name) Then Return "Every response band needs a name."
        Next

        Dim prios = cfg.PriorityClasses.OrderBy(Function(p) p.Rank).ToList
        Dim seenPriority As New HashSet(Of Integer)
        Dim targetTotal As Double = 0
        For i = 0 To prios.Count - 1
            If prios(i).Rank <> i Then Return "Priority-class ranks must be contiguous starting at 0."
            If String.IsNullOrWhiteSpace(prios(i).Label) Then Return "Every priority class needs a label."
            ' HashSet.Add returns False on a repeat. Without this check, two bands would cover
            ' the same single engine priority.
            If Not seenPriority.Add(prios(i).EnginePriority) Then Return "Priority classes must have distinct engine-priority values."
            If prios(i).TargetPercent < 0 OrElse prios(i).TargetPercent > 100 Then Return "Priority class '" & prios(i).Label & "' target must be between 0 and 100."
            ' The total below may be off by at most 0.5. For example, 80 + 15 + 4.6 = 99.6
            ' passes, and 99.4 fails.
            targetTotal += prios(i).TargetPercent
        Next

        'target mix must account for every alarm
        If Math.Abs(targetTotal - 100.0) > 0.5 Then Return "Priority-class target percentages must sum to 100 (currently " & targetTotal.ToString("0.#") & ")."

        ' Because ranks were checked contiguous, these are exactly 0 to count-1.
        Dim classRanks As New HashSet(Of Integer)(prios.Select(Function(p) p.Rank))
        For Each s In sevs
            For Each r In bands
                ' Every (consequence, band) pair must be present. Cells whose ranks fall
                ' outside these ranges are never looked at.
                Dim cells = cfg.Matrix.Where(Function(c) c.SeverityRank = s.Rank AndAlso c.ResponseBandRank = r.Rank).Take(2).ToList()
                If cells.Count = 0 Then Return "The matrix is missing the cell for '" & s.Name & "' × '" & r.Name & "'."
                Dim cell = cells(0)
                If cells.Count > 1 Then Return "The matrix has a duplicate cell for '" & s.Name & "' × '" & r.Name & "'."
                ' Any level that is not alarm-worthy, not only rank 0, must map to -1.
                If s.IsAlarmWorthy Then
                    If Not classRanks.Contains(cell.PriorityClassRank) Then Return "The matrix cell for '" & s.Name & "' × '" & r.Name & "' must map to a priority class."
                Else
                    If cell.PriorityClassRank <> -1 Then Return "The matrix cell for the not-alarm-worthy level '" & s.Name & "' must be 'not an alarm'."
                End If
            Next
        Next

        ' SaveConfig treats an empty string as valid and any other text as the rejection
        ' reason.
        Return ""
    End Function

End Module
