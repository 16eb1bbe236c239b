''' <summary>
''' The built-in alarm configuration and the structural checks FENREVELAlarmConfigStore runs
''' before it saves one. The default takes its consequence levels, response bands and priority
''' classes from the built-in alarm philosophy; it defines no backlog bands or conditions.
''' </summary>
Friend NotInheritable Class AlarmConfigDocument

    Private Sub New()
    End Sub

    Friend Shared Function DefaultConfig() As AlarmConfig
        Dim Philosophy As AlarmPhilosophyConfig = FENREVELAlarmPhilosophyConfigStore.DefaultConfig()
        Return New AlarmConfig With {
            .SchemaVersion = 1,
            .SourceDocument = Philosophy.Provenance,
            .SourceDocumentVersion = Philosophy.Version.ToString(),
            .IsRevision = False,
            .SeverityLevels = Philosophy.SeverityLevels,
            .ResponseBands = Philosophy.ResponseBands,
            .PriorityClasses = Philosophy.PriorityClasses
        }
    End Function

    ''' <summary>
    ''' "" when the configuration is sound, otherwise the reason it is not: ranks contiguous
    ''' from 0 with names, the rank-0 level not alarm-worthy, distinct engine priorities,
    ''' backlog bands with distinct labels and a time span as MaxTime, and conditions that name
    ''' an existing level and backlog band.
    ''' </summary>
    Friend Shared Function Validate(ByVal Cfg As AlarmConfig) As String
        If Cfg Is Nothing Then Return "No alarm configuration supplied."
        If Cfg.SeverityLevels Is Nothing OrElse Cfg.SeverityLevels.Count < 1 Then Return "At least one severity level is required."

        Dim Levels = Cfg.SeverityLevels.OrderBy(Function(s) s.Rank).ToList
        For i = 0 To Levels.Count - 1
            If Levels(i).Rank <> i Then Return "Severity level ranks must be contiguous starting at 0."
            If String.IsNullOrWhiteSpace(Levels(i).Name) Then Return "Every severity level needs a name."
        Next
        If Levels(0).IsAlarmWorthy Then Return "The rank-0 severity level must be marked not alarm-worthy."

        If Cfg.ResponseBands IsNot Nothing Then
            Dim Bands = Cfg.ResponseBands.OrderBy(Function(r) r.Rank).ToList
            For i = 0 To Bands.Count - 1
                If Bands(i).Rank <> i Then Return "Response-band ranks must be contiguous starting at 0."
                If String.IsNullOrWhiteSpace(Bands(i).Name) Then Return "Every response band needs a name."
            Next
        End If

        If Cfg.PriorityClasses IsNot Nothing Then
            Dim Classes = Cfg.PriorityClasses.OrderBy(Function(p) p.Rank).ToList
            Dim SeenPriority As New HashSet(Of Integer)
            For i = 0 To Classes.Count - 1
                If Classes(i).Rank <> i Then Return "Priority-class ranks must be contiguous starting at 0."
                If String.IsNullOrWhiteSpace(Classes(i).Label) Then Return "Every priority class needs a label."
                If Not SeenPriority.Add(Classes(i).EnginePriority) Then Return "Priority classes must have distinct engine-priority values."
            Next
        End If

        Dim BacklogLabels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If Cfg.BacklogBands IsNot Nothing Then
            For Each Band In Cfg.BacklogBands
                If String.IsNullOrWhiteSpace(Band.Label) Then Return "Every backlog band needs a label."
                If Not BacklogLabels.Add(Band.Label.Trim()) Then Return "Backlog band '" & Band.Label & "' is defined twice."
                Dim Span As TimeSpan
                If Not TimeSpan.TryParse(If(Band.MaxTime, ""), Globalization.CultureInfo.InvariantCulture, Span) OrElse Span <= TimeSpan.Zero Then
                    Return "Backlog band '" & Band.Label & "' needs a positive time span as its maximum time (e.g. 00:15:00)."
                End If
            Next
        End If

        If Cfg.Conditions IsNot Nothing Then
            For Each Condition In Cfg.Conditions
                If Condition.LevelRank < 0 OrElse Condition.LevelRank >= Levels.Count Then Return "A condition names severity rank " & Condition.LevelRank & ", which is not defined."
                If Not String.IsNullOrWhiteSpace(Condition.BacklogBandLabel) AndAlso Not BacklogLabels.Contains(Condition.BacklogBandLabel.Trim()) Then
                    Return "A condition names backlog band '" & Condition.BacklogBandLabel & "', which is not defined."
                End If
            Next
        End If

        Return ""
    End Function

End Class
