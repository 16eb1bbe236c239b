' Holds a serializable alarm configuration made of severity levels, response bands, priority
' classes, backlog bands and conditions, and keeps one copy of it in a module-level cache guarded
' by a lock. GetConfig fills the cache on its first call, reading the binary file or, failing
' that, taking AlarmConfigDocument.DefaultConfig. SaveConfig runs AlarmConfigDocument.Validate,
' writes the file, and only then swaps the cache, so a failed write leaves the previous config
' active. ProposeConfig hands out a fresh default without touching the cache or the file.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

<Serializable()> _
Public Class AlarmSeverityLevel
	Public Property Rank As Integer = 0
	Public Property Name As String = ""
	Public Property Definition As String = ""
	Public Property AnchorSafety As String = ""
	Public Property AnchorEnvironment As String = ""
	Public Property AnchorAsset As String = ""
	Public Property AnchorProduction As String = ""
	Public Property MoneyThreshold As Double? = Nothing
	Public Property IsAlarmWorthy As Boolean = True
End Class

<Serializable()> _
Public Class AlarmResponseBand
	Public Property Rank As Integer = 0
	Public Property Name As String = ""
	Public Property MaxSeconds As Integer? = Nothing    ' Nothing = no seconds bound
	Public Property Definition As String = ""
End Class

<Serializable()> _
Public Class AlarmPriorityClass
	Public Property Rank As Integer = 0
	Public Property Label As String = ""                ' Highest, High, Low
	Public Property EnginePriority As Integer = 0       ' maps onto the engine's existing band (e.g. 800/300/0)
	Public Property TargetPercent As Double = 0
	Public Property ColorHint As String = ""
End Class

<Serializable()> _
Public Class AlarmBacklogBand
	Public Property Rank As Integer = 0
	Public Property Label As String = ""                ' criticality-dependent backlog band (e.g. SHIFT-SAFETY)
	Public Property MaxTime As String = ""              ' TIME span, e.g. "1.00:00:00", "00:15:00"
	Public Property Definition As String = ""
End Class

<Serializable()> _
Public Class AlarmCondition
	Public Property LevelRank As Integer = 0
	Public Property BacklogBandLabel As String = ""
	Public Property CriticalityMinToAlarm As Integer = 0   ' worst (lowest) criticality weighting at which the condition alarms
	Public Property Rationale As String = ""
End Class

<Serializable()> _
Public Class AlarmConfig
	Public Property SchemaVersion As Integer = 1
	Public Property SourceDocument As String = ""
	Public Property SourceDocumentVersion As String = ""
	''' <summary>
	''' Set when the object is constructed, so each new config carries its creation time unless a
	''' caller overwrites it.
	''' </summary>
	Public Property TriggerDateTime As DateTime = DateTime.Now
	' True when the save came from a genuine "edit this revision" (violations
	' accepted); False for implementations of a software standard.
	Public Property IsRevision As Boolean = False
	Public Property SeverityLevels As List(Of AlarmSeverityLevel) = New List(Of AlarmSeverityLevel)()
	Public Property ResponseBands As List(Of AlarmResponseBand) = New List(Of AlarmResponseBand)()
	Public Property PriorityClasses As List(Of AlarmPriorityClass) = New List(Of AlarmPriorityClass)()
	Public Property BacklogBands As List(Of AlarmBacklogBand) = New List(Of AlarmBacklogBand)()
	Public Property Conditions As List(Of AlarmCondition) = New List(Of AlarmCondition)()
End Class

Friend Module FENREVELAlarmConfigStore
	Private m_config As AlarmConfig = Nothing
	Private ReadOnly m_lock As New Object

	Private Function FilePath() As String
		' The file lives in an AlarmAnalytics subfolder of configFilesDir. If that folder is
		' missing, opening the stream for a save throws, and SaveConfig reports the error through
		' errMsg. On load, File.Exists returns False, so defaults are used.
		Return FENREVELSystem.configFilesDir & Path.DirectorySeparatorChar & "AlarmAnalytics" & Path.DirectorySeparatorChar & "AlarmAnalytics.AlarmConfig"
	End Function

	Friend Function GetConfig() As AlarmConfig
		SyncLock m_lock
			' Loading happens inside the lock, so concurrent first callers trigger one load.
			' Callers receive the shared cached object itself, not a copy, so edits to it change
			' what later callers see.
			If m_config Is Nothing Then m_config = LoadOrDefault()
			Return m_config
		End SyncLock
	End Function

	' RDP side-by-side: overlay proposal for review WITHOUT persisting (hence
	' not taking the lock -- the cached config is never replaced).
	Friend Function ProposeConfig() As AlarmConfig
		Return AlarmConfigDocument.DefaultConfig()
	End Function

	Friend Function SaveConfig(ByVal cfg As AlarmConfig, ByRef errMsg As String) As Boolean
		errMsg = AlarmConfigDocument.Validate(cfg)
		' Validation runs before the lock is taken, so an invalid config never reaches the disk or
		' the cache.
		If errMsg <> "" Then Return False

		SyncLock m_lock
			Try
				' FileMode.Create truncates any existing file before the new content is written.
				Using fs As FileStream = New FileStream(FilePath(), FileMode.Create)
					Dim bf As BinaryFormatter = New BinaryFormatter
					bf.Binder = TypeOnlyBinder.Default
					bf.Serialize(fs, cfg)
				End Using
				' Reached only after Serialize completes. Any exception skips this line and keeps
				' the previous cached config.
				m_config = cfg
				Return True
			Catch ex As Exception
				errMsg = "Error saving alarm configuration: " & ex.Message
				Return False
			End Try
		End SyncLock
	End Function

	Private Function LoadOrDefault() As AlarmConfig
		Try
			Dim fp As String = FilePath()
			If File.Exists(fp) Then
				Using fs As FileStream = New FileStream(fp, FileMode.Open, FileAccess.Read)
					Dim bf As BinaryFormatter = New BinaryFormatter
					bf.Binder = TypeOnlyBinder.Default
					Dim cfg As AlarmConfig = TryCast(bf.Deserialize(fs), AlarmConfig)
					' A file that deserializes to some other type, or that has no severity levels,
					' is treated as unusable, and the defaults are used instead.
					If cfg IsNot Nothing AndAlso cfg.SeverityLevels IsNot Nothing AndAlso cfg.SeverityLevels.Count > 0 Then
						Return cfg
					End If
				End Using
			End If
		Catch
			' Corrupt/missing/incompatible file → fall through to defaults.
		End Try
		' The default is returned but not written back, so the file stays absent until a
		' SaveConfig succeeds.
		Return AlarmConfigDocument.DefaultConfig()
	End Function
End Module
