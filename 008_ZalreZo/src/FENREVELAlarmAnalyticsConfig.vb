Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' One priority band of the alarm-management triage. Maps alarms onto
''' target acceptable-percent buckets via EITHER a numeric priority range
''' OR a set of alarm groups.
''' </summary>
<Serializable()> _
Public Class AlarmAnalyticsBand
	Public Property Name As String = ""                 ' e.g. "Highest", "High", "Low"
	Public Property TargetPercent As Double = 0         ' acceptable % of total alarms
	''' <summary>
	''' Min not above max is enforced only in priority mode.
	''' </summary>
	Public Property MinPriority As Long = 0             ' priority band (matchBy = priority)
	Public Property MaxPriority As Long = 0
	''' <summary>
	''' Must be non-empty only in group mode.
	''' </summary>
	Public Property Groups As List(Of String) = New List(Of String)()  ' group band (matchBy = group)
End Class

''' <summary>
''' Persisted alarm-management analytics configuration (settings + bands).
''' Serialized to AlarmAnalytics.AlarmAnalytics in configFilesDir.
''' </summary>
<Serializable()> _
Public Class AlarmAnalyticsConfig
	Public Property MatchBy As String = "priority"      ' "priority" | "group"
	Public Property UnmatchedBandName As String = "Unclassified"
	Public Property Source As String = "manual"         ' notes origin of the band values
	Public Property Bands As List(Of AlarmAnalyticsBand) = New List(Of AlarmAnalyticsBand)()
End Class

''' <summary>
''' Load/save/validate for the alarm-management analytics configuration.
''' Thread-safe singleton cache.
''' </summary>
Module FENREVELAlarmAnalyticsConfigStore
	Private m_config As AlarmAnalyticsConfig = Nothing
	Private ReadOnly m_lock As New Object

	Private Function FilePath() As String
		Return FENREVELSystem.configFilesDir & Path.DirectorySeparatorChar & "AlarmAnalytics.AlarmAnalytics"
	End Function

	''' <summary>Returns the active configuration (loads from disk / defaults on first use).</summary>
	Friend Function GetConfig() As AlarmAnalyticsConfig
		SyncLock m_lock
			' Loaded once on first call and then shared; the lock stops two first callers from
			' both reading the file.
			If m_config Is Nothing Then m_config = LoadOrDefault()
			Return m_config
		End SyncLock
	End Function

	''' <summary>Validates and persists the config. Returns True on success; errMsg set on failure.</summary>
	Friend Function SaveConfig(ByVal cfg As AlarmAnalyticsConfig, ByRef errMsg As String) As Boolean
		' Validation runs before the lock and before the file is opened, so a rejected config
		' leaves both the file and the cached config as they were.
		errMsg = Validate(cfg)
		If errMsg <> "" Then
			Return False
		End If

		SyncLock m_lock
			Try
				Using fs As FileStream = New FileStream(FilePath(), FileMode.Create)
					Dim bf As BinaryFormatter = New BinaryFormatter
					bf.Binder = TypeOnlyBinder.Default
					bf.Serialize(fs, cfg)
				End Using
				' Reached only after the stream closes without error, so a failed write keeps the
				' previous config in memory. The caller's own object becomes the cached one.
				m_config = cfg
				Return True
			Catch ex As Exception
				errMsg = "Error saving alarm analytics configuration: " & ex.Message
				Return False
			End Try
		End SyncLock
	End Function

	Private Function LoadOrDefault() As AlarmAnalyticsConfig
		Try
			Dim fp As String = FilePath()
			If File.Exists(fp) Then
				Using fs As FileStream = New FileStream(fp, FileMode.Open, FileAccess.Read)
					Dim bf As BinaryFormatter = New BinaryFormatter
					bf.Binder = TypeOnlyBinder.Default
					Dim cfg As AlarmAnalyticsConfig = TryCast(bf.Deserialize(fs), AlarmAnalyticsConfig)
					' A file of another type (TryCast gives Nothing) or with no bands is treated
					' like a missing file, so callers always get at least one band.
					If cfg IsNot Nothing AndAlso cfg.Bands IsNot Nothing AndAlso cfg.Bands.Count > 0 Then
						Return cfg
					End If
				End Using
			End If
		Catch
			' Corrupt/missing file → fall through to defaults.
		End Try
		Return DefaultConfig()
	End Function

	''' <summary>Sensible starting triage set so the view is never empty on first use.</summary>
	Friend Function DefaultConfig() As AlarmAnalyticsConfig
		Dim cfg As New AlarmAnalyticsConfig
		cfg.MatchBy = "priority"
		cfg.UnmatchedBandName = "Unclassified"
		cfg.Bands = New List(Of AlarmAnalyticsBand) From {
			New AlarmAnalyticsBand With {.Name = "Highest", .TargetPercent = 5, .MinPriority = 800, .MaxPriority = Integer.MaxValue},
			New AlarmAnalyticsBand With {.Name = "High", .TargetPercent = 15, .MinPriority = 300, .MaxPriority = 799},
			New AlarmAnalyticsBand With {.Name = "Low", .TargetPercent = 80, .MinPriority = 0, .MaxPriority = 299}
		}
		Return cfg
	End Function

	Private Function Validate(ByVal cfg As AlarmAnalyticsConfig) As String
		If cfg Is Nothing Then Return "No configuration supplied."
		' A null MatchBy counts as empty and is rejected. The check ignores case and surrounding
		' spaces, so " Group " passes, but the stored value is not changed.
		Dim matchMode As String = If(cfg.MatchBy, "").Trim().ToLowerInvariant()
		If matchMode <> "priority" AndAlso matchMode <> "group" Then
			Return "matchBy must be 'priority' or 'group'."
		End If
		If cfg.Bands Is Nothing OrElse cfg.Bands.Count = 0 Then
			Return "At least one band is required."
		End If
		For Each b As AlarmAnalyticsBand In cfg.Bands
			' Stops at the first failing band, so the message names only that band.
			If b Is Nothing OrElse String.IsNullOrWhiteSpace(b.Name) Then _
				Return "Every band needs a name."
			If b.TargetPercent < 0 OrElse b.TargetPercent > 100 Then _
				Return "Band '" & b.Name & "' targetPercent must be between 0 and 100."
			' Equal min and max is allowed. Each band is checked on its own, and no band is
			' compared with another.
			If matchMode = "priority" AndAlso b.MinPriority > b.MaxPriority Then _
				Return "Band '" & b.Name & "' has min priority greater than max."
			If matchMode = "group" AndAlso (b.Groups Is Nothing OrElse b.Groups.Count = 0) Then _
				Return "Band '" & b.Name & "' needs at least one alarm group (group mode)."
		Next
		Return ""
	End Function
End Module
