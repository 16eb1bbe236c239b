Imports System.Collections.Concurrent

''' <summary>
''' Keeps one quality state per tag name, created on first assessment and held until RemoveTag.
''' </summary>
Public Class TagQualityTracker

    ' Events
    Public Event Info(message As String)
    Public Event Debug(message As String)
    Public Event [Error](message As String, ex As Exception)
    ' Quality state cache
    Private ReadOnly _qualityStates As ConcurrentDictionary(Of String, TagQualityState)

    ' Configuration
    Private ReadOnly _failureThreshold As Integer = 3
    Private ReadOnly _recoveryThreshold As Integer = 2


    Public Sub New()
        _qualityStates = New ConcurrentDictionary(Of String, TagQualityState)()
    End Sub

    ''' <summary>
    ''' Assess tag quality and determine if movement is needed
    ''' </summary>
    ''' <param name="tagName">Tag name to assess</param>
    ''' <param name="hasValue">Whether tag has a value</param>
    ''' <param name="currentQuality">Current quality from PLC</param>
    ''' <returns>TagQualityDecision with action to take</returns>
    Public Function AssessTagQuality(tagName As String, hasValue As Boolean, currentQuality As TagQualityLevel) As TagQualityDecision

        Dim state = _qualityStates.GetOrAdd(tagName, Function(key) New TagQualityState(key))
        ' Read before UpdateQuality changes the state, since the decision compares the earlier
        ' level with the new one.
        Dim previousQuality = state.CurrentQuality

        ' Update quality state with new reading
        state.UpdateQuality(hasValue, currentQuality)

        ' Determine what action to take based on quality transitions
        Dim decision = New TagQualityDecision With {
            .TagName = tagName,
            .NewQuality = state.CurrentQuality,
            .Action = TagQualityAction.NoChange
        }

        ' Quality-based movement rules
        If state.CurrentQuality = TagQualityLevel.Bad AndAlso previousQuality <> TagQualityLevel.Bad Then
            ' Tag just went bad - move to quarantine
            decision.Action = TagQualityAction.MoveToQuarantine

        ElseIf state.CurrentQuality = TagQualityLevel.Good AndAlso previousQuality = TagQualityLevel.Bad Then
            ' Tag recovered - move back to main group
            decision.Action = TagQualityAction.RestoreToMainGroup

        ElseIf state.CurrentQuality = TagQualityLevel.Uncertain Then
            ' Tag is uncertain - monitor but don't move yet
            decision.Action = TagQualityAction.MonitorClosely

        End If

        ' Quarantine is signalled only on entering Bad, so repeated Bad readings give NoChange.
        ' Restore needs a direct Bad-to-Good step, so Bad, Uncertain, Good gives MonitorClosely
        ' then NoChange.
        Return decision

    End Function


    ''' <summary>
    ''' Get quality statistics for monitoring
    ''' </summary>
    Public Function GetQualityStatistics() As QualityStatistics

        ' Each count reads the states separately, so under concurrent updates the counts need not
        ' add up to TotalTags.
        Dim stats = New QualityStatistics With {
            .Timestamp = DateTime.UtcNow,
            .TotalTags = _qualityStates.Count,
            .GoodQualityTags = _qualityStates.Values.Where(Function(x) x.CurrentQuality = TagQualityLevel.Good).Count,
            .BadQualityTags = _qualityStates.Values.Where(Function(x) x.CurrentQuality = TagQualityLevel.Bad).Count,
            .UncertainQualityTags = _qualityStates.Values.Where(Function(x) x.CurrentQuality = TagQualityLevel.Uncertain).Count
        }

        Return stats

    End Function

    ''' <summary>
    ''' Remove a tag from quality tracking
    ''' </summary>
    ''' <param name="tagName">Tag name to remove</param>
    Public Sub RemoveTag(tagName As String)
        ' Removing an untracked tag does nothing; a later assessment starts a fresh state.
        _qualityStates.TryRemove(tagName, Nothing)
    End Sub

    ''' <summary>
    ''' Get quality state for a specific tag
    ''' </summary>
    ''' <param name="tagName">Tag name</param>
    ''' <returns>TagQualityState if found, Nothing otherwise</returns>
    Public Function GetTagQualityState(tagName As String) As TagQualityState
        ' Unknown tags return Nothing and, unlike AssessTagQuality, add no entry.
        Return _qualityStates.GetValueOrDefault(tagName)
    End Function

    ''' <summary>
    ''' Get all quality states for diagnostics
    ''' </summary>
    ''' <returns>List of all quality states</returns>
    Public Function GetAllQualityStates() As List(Of TagQualityState)
        Return _qualityStates.Values.ToList()
    End Function

End Class
