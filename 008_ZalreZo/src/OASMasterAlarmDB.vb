Imports System.IO
Imports System.Runtime.Serialization.Formatters

Module OASMasterAlarmDB
    ' ------------------------------------------------------------------------------------------
    ' Master Alarm DB. The authoring store that holds flags/justified/rationale and the other
    ' rationalization fields. It reuses the generic connection + schema-evolution engine
    ' (DBConnectionTester) and the existing SQL drivers. Connection settings persist to a small
    ' binary file; the row-level methods below are the contract the callers use. Keyed by
    ' AlarmId (tag:limittype) so operator edits, inserted rows, renames and deletions are stable.
    ' ------------------------------------------------------------------------------------------

    Friend Const KeyCol As String = "AlarmId"

    Private ReadOnly m_lock As New Object
    Private m_config As MADBConfig

    ''' <summary>The Master Alarm DB column catalog as name, sqlType pairs. One source of truth
    ''' shared by the engine schema and the row Allowed set, so the client can never write an
    ''' off-schema column (which would fail a typed provider at runtime).</summary>
    Friend Function Schema() As List(Of KeyValuePair(Of String, String))
        ' Built fresh on every call, so callers may alter the returned list freely. The AlarmId
        ' entry is the only one typed "key"; numeric fields are "int" and everything else, dates
        ' included, is "text".
        Return New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(KeyCol, "key"),
            New KeyValuePair(Of String, String)("Tag", "text"),
            New KeyValuePair(Of String, String)("LimitType", "text"),
            New KeyValuePair(Of String, String)("Status", "text"),
            New KeyValuePair(Of String, String)("Justified", "int"),
            New KeyValuePair(Of String, String)("Rationale", "text"),
            New KeyValuePair(Of String, String)("Cause", "text"),
            New KeyValuePair(Of String, String)("ConsequenceCategory", "text"),
            New KeyValuePair(Of String, String)("Action", "text"),
            New KeyValuePair(Of String, String)("ResponseTimeBand", "text"),
            New KeyValuePair(Of String, String)("Priority", "int"),
            New KeyValuePair(Of String, String)("PriorityLabel", "text"),
            New KeyValuePair(Of String, String)("Setpoint", "text"),
            New KeyValuePair(Of String, String)("Deadband", "text"),
            New KeyValuePair(Of String, String)("OnDelay", "text"),
            New KeyValuePair(Of String, String)("AlarmClass", "text"),
            New KeyValuePair(Of String, String)("RationalizedBy", "text"),
            New KeyValuePair(Of String, String)("RationalizedRoles", "text"),
            New KeyValuePair(Of String, String)("RationalizedDate", "text"),
            New KeyValuePair(Of String, String)("PhilosophyVersion", "int"),
            New KeyValuePair(Of String, String)("Notes", "text"),
            New KeyValuePair(Of String, String)("UpdatedUtc", "text")
        }
    End Function

    ''' <summary>Allowed column names for an UpsertRow from the client (the schema names).</summary>
    Friend Function AllowedColumns() As HashSet(Of String)
        ' Matching ignores case, so a client key "status" passes the filter and is kept under the
        ' casing the client sent.
        Return New HashSet(Of String)(Schema().ConvertAll(Function(c) c.Key), StringComparer.OrdinalIgnoreCase)
    End Function

    Private Function FilePath() As String
        Return configFilesDir & IO.Path.DirectorySeparatorChar & "MasterAlarmDB.MADBConfig"
    End Function

    ''' <summary>Default SQLite store path: MasterAlarmDB\MasterAlarmDB.sqlite in the parent
    ''' directory of the service config files.</summary>
    Friend Function DefaultSqlitePath() As String
        ' TrimEnd matters: with a trailing separator, GetDirectoryName would return the config
        ' directory itself. Example: "/srv/app/config/" trims to "/srv/app/config", whose parent
        ' is "/srv/app", giving "/srv/app/MasterAlarmDB/MasterAlarmDB.sqlite".
        Dim parent = System.IO.Path.GetDirectoryName(configFilesDir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Return IO.Path.Combine(parent, "MasterAlarmDB", "MasterAlarmDB.sqlite")
    End Function

    ''' <summary>The current persisted config (loaded/defaulted once, cached).</summary>
    Friend Function GetConfig() As MADBConfig
        SyncLock m_lock
            ' Loaded once per process. Later changes to the file outside SaveConfig are not seen;
            ' only SaveConfig replaces the cached instance.
            If m_config Is Nothing Then m_config = LoadOrDefault()
            Return m_config
        End SyncLock
    End Function

    ''' <summary>Validate and persist the config. The table name is the only identifier embedded
    ''' in SQL, so it is strictly validated here as a defense-in-depth against injection.</summary>
    Friend Function SaveConfig(cfg As MADBConfig, ByRef errMsg As String) As Boolean
        ' Validation runs before the lock and before any file is opened, so rejected input leaves
        ' both the file and the cache alone.
        errMsg = Validate(cfg)
        If errMsg <> "" Then Return False
        SyncLock m_lock
            Try
                Using stream = New IO.FileStream(FilePath(), FileMode.Create)
                    Dim binFormatter As New Binary.BinaryFormatter
                    binFormatter.Binder = TypeOnlyBinder.Default
                    binFormatter.Serialize(stream, cfg)
                End Using
                ' The cache is swapped only after Serialize returns, so a failed write keeps the
                ' previously cached config in memory.
                m_config = cfg
                Return True
            Catch ex As Exception
                errMsg = "Error saving Master Alarm Database configuration: " & ex.Message
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Any failure, a missing file or an object of another type falls back to defaults without an
    ''' error. The defaults are not written to disk here.
    ''' </summary>
    Private Function LoadOrDefault() As MADBConfig
        Try
            Dim p = FilePath()
            If File.Exists(p) Then
                Using stream = New IO.FileStream(p, FileMode.Open, FileAccess.Read)
                    Dim binFormatter As New Binary.BinaryFormatter
                    binFormatter.Binder = TypeOnlyBinder.Default
                    Dim cfg = TryCast(binFormatter.Deserialize(stream), MADBConfig)
                    If cfg IsNot Nothing Then Return cfg
                End Using
            End If
        Catch
        End Try
        Return DefaultConfig()
    End Function

    Friend Function DefaultConfig() As MADBConfig
        Return New MADBConfig With {
            .Provider = DBProviderTypes.SQLite,
            .Database = DefaultSqlitePath(),
            .TableName = "MasterAlarmDB",
            .Source = "sqlite-default"
        }
    End Function

    Private Function Validate(cfg As MADBConfig) As String
        If cfg Is Nothing Then Return "No configuration supplied."
        If String.IsNullOrWhiteSpace(cfg.TableName) Then Return "A table name is required."
        ' Only the trimmed text is checked. Char.IsLetterOrDigit also accepts non-ASCII letters,
        ' and '.' allows a qualified name such as "dbo.Alarms".
        For Each ch In cfg.TableName.Trim()
            If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "."c) Then
                Return "Table name may contain only letters, digits, '_' and '.'."
            End If
        Next
        ' Both branches apply the same rule and differ only in wording; Server, User and Port are
        ' not checked.
        If cfg.Provider = DBProviderTypes.SQLite Then
            If String.IsNullOrWhiteSpace(cfg.Database) Then Return "A SQLite file path is required."
        Else
            If String.IsNullOrWhiteSpace(cfg.Database) Then Return "A database name is required."
        End If
        Return ""
    End Function

    ''' <summary>Project the generic persisted config into the runtime connection.</summary>
    Friend Function Target() As DBTarget
        Dim cfg = GetConfig()
        If cfg.Provider = DBProviderTypes.SQLite Then
            ' Make sure the store directory exists before the engine tries to create/open the
            ' file, so a first-run table create succeeds on a fresh machine.
            Try
                Dim dir = IO.Path.GetDirectoryName(cfg.Database)
                ' A bare file name yields an empty directory, so nothing is created. Errors are
                ' swallowed here and surface when the engine opens the file.
                If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Catch
            End Try
        End If
        ' The timeout is fixed at 15 seconds and does not come from the saved config.
        Return New DBTarget With {
            .Provider = cfg.Provider,
            .Server = cfg.Server,
            .Database = cfg.Database,
            .Port = cfg.Port,
            .User = cfg.User,
            .Pwd = cfg.Pwd,
            .UseWinAuth = cfg.UseWinAuth,
            .TrustCert = cfg.TrustCert,
            .TimeoutSec = 15
        }
    End Function

    ''' <summary>Ensure the configured table exists with (and grows to) the Master Alarm DB columns
    ''' via the generic schema-evolution engine. Returns True on success; otherwise errMsg holds
    ''' a short message.</summary>
    Friend Function EnsureReady(ByRef errMsg As String) As Boolean
        ' Every row operation calls this first, so each Seed, Upsert and Query also runs the
        ' schema check.
        errMsg = DBConnectionTester.EnsureTable(Target(), GetConfig().TableName, Schema(), KeyCol)
        Return errMsg = ""
    End Function

    ''' <summary>Reconnect Test. Open the driver against the saved credentials and return the
    ''' tester's result array. Nothing is written.</summary>
    Friend Function TestConnection() As String()
        Dim t = Target()
        Return DBConnectionTester.TestConnection(t.Provider, t.Server, t.Database, t.Port,
            t.User, t.Pwd, t.UseWinAuth, t.TrustCert, t.TimeoutSec)
    End Function

    ''' <summary>Seed: INSERT only keys not already present, pre-filled authoring fields from each
    ''' candidate. Existing rows are never touched (idempotent, preserves operator edits). Returns
    ''' true on success and reports the number inserted via the out parameter.</summary>
    Friend Function Seed(alarms As List(Of Dictionary(Of String, Object)), ByRef inserted As Integer, ByRef errMsg As String) As Boolean
        inserted = 0
        If Not EnsureReady(errMsg) Then Return False
        ' One timestamp covers the whole batch. Because UpdatedUtc is stored as text, this
        ' fixed-width year-first format sorts chronologically as a string, which the Query
        ' ordering depends on.
        Dim ts = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
        Dim rows As New List(Of Dictionary(Of String, Object))
        For Each a In alarms
            ' A candidate missing AlarmId, Tag or LimitType throws KeyNotFoundException and aborts
            ' the seed before any insert. The int columns are sent as explicit nulls.
            rows.Add(New Dictionary(Of String, Object) From {
                {KeyCol, a(KeyCol)},
                {"Tag", a("Tag")},
                {"LimitType", a("LimitType")},
                {"Status", "not-started"},
                {"Justified", Nothing},
                {"Priority", Nothing},
                {"PhilosophyVersion", Nothing},
                {"UpdatedUtc", ts}
            })
        Next
        errMsg = DBConnectionTester.InsertMissingRows(Target(), GetConfig().TableName, KeyCol, rows, inserted)
        Return errMsg = ""
    End Function

    ''' <summary>UpsertRow: one row by alarmId, writing only columns in the Allowed set (insert or
    ''' update via the driver's Upsert). UpdatedUtc is always stamped here.</summary>
    Friend Function Upsert(row As Dictionary(Of String, Object), ByRef errMsg As String) As Boolean
        ' Convert.ToString turns a Nothing key into "", so a null AlarmId is rejected along with a
        ' blank one.
        If row Is Nothing OrElse Not row.ContainsKey(KeyCol) OrElse String.IsNullOrWhiteSpace(Convert.ToString(row(KeyCol))) Then
            errMsg = "A row alarmId is required."
            Return False
        End If
        If Not EnsureReady(errMsg) Then Return False
        Dim allowed = AllowedColumns()
        Dim cleaned As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kvp In row
            ' Unknown columns are dropped without an error, so a typo in a field name is lost
            ' silently.
            If allowed.Contains(kvp.Key) Then cleaned(kvp.Key) = kvp.Value
        Next
        ' Any UpdatedUtc the client sent is overwritten.
        cleaned("UpdatedUtc") = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
        errMsg = DBConnectionTester.UpsertRow(Target(), GetConfig().TableName, KeyCol, cleaned)
        Return errMsg = ""
    End Function

    ''' <summary>Query: rows filtered by status/tag (empty = no filter), ordered by UpdatedUtc,
    ''' capped at limit. Returns the matching rows; errMsg is set on failure (empty list returned).</summary>
    Friend Function Query(status As String, tag As String, limit As Integer, ByRef errMsg As String) As List(Of Dictionary(Of String, Object))
        ' Cleared first so that a successful call never returns a stale message.
        errMsg = ""
        If Not EnsureReady(errMsg) Then Return New List(Of Dictionary(Of String, Object))
        Dim eq As New List(Of KeyValuePair(Of String, Object))
        If Not String.IsNullOrWhiteSpace(status) Then eq.Add(New KeyValuePair(Of String, Object)("Status", status.Trim()))
        If Not String.IsNullOrWhiteSpace(tag) Then eq.Add(New KeyValuePair(Of String, Object)("Tag", tag.Trim()))
        Try
            ' The limit is passed through unchanged; how zero or a negative value is treated is
            ' decided by QueryRows.
            Return DBConnectionTester.QueryRows(Target(), GetConfig().TableName, eq, "UpdatedUtc", limit)
        Catch ex As Exception
            errMsg = ex.Message
            Return New List(Of Dictionary(Of String, Object))
        End Try
    End Function

End Module
