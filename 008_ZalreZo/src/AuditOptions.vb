Imports System.IO

''' <summary>
''' In-memory holder for audit / CRUD tracking options.
''' Kept separate from <see cref="OASOptions"/> so these settings can be edited live
''' while the software is running and persisted on demand.
''' </summary>
Module AuditOptions

    Private Const FOLDER_NAME As String = "Audit"
    Private Const FILE_NAME As String = "audit-options.config"

    Private ReadOnly s_lock As New Object()

    '*************************************************************************************
    'Audit Options

    ''' <summary>
    ''' Master switch for CRUD audit logging. Defaults to false.
    ''' </summary>
    Friend Property Enabled As Boolean = False

    ''' <summary>
    ''' When true, audit event timestamps are stored as UTC; when false they are stored as
    ''' server local time.
    ''' </summary>
    Friend Property TimestampUseUtc As Boolean = True

    ''' <summary>
    ''' Retention period, in days, that audit events are intended to be kept.
    ''' </summary>
    Friend Property RetentionDays As Integer = 365

    ''' <summary>
    ''' Audit add/edit/delete/reorder operations on core configuration objects.
    ''' </summary>
    Friend Property AuditConfigCrud As Boolean = True

    ''' <summary>
    ''' Audit save/load of the full software configuration.
    ''' </summary>
    Friend Property AuditSaveLoad As Boolean = True

    ''' <summary>
    ''' Audit CSV tag imports.
    ''' </summary>
    Friend Property AuditCsvImport As Boolean = True

    ''' <summary>
    ''' Audit CSV exports.
    ''' </summary>
    Friend Property AuditCsvExport As Boolean = False

    ''' <summary>
    ''' Audit tag value writes.
    ''' </summary>
    Friend Property AuditTagValueWrites As Boolean = False

    ''' <summary>
    ''' Audit engine lifecycle events.
    ''' </summary>
    Friend Property AuditEngineLifecycle As Boolean = True

    Friend ReadOnly Property FolderPath As String
        Get
            ' CommonApplicationData is machine-wide, so every user and the service resolve to the
            ' same folder.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SolbeTix", FOLDER_NAME)
        End Get
    End Property

    Friend ReadOnly Property FilePath As String
        Get
            Return Path.Combine(FolderPath, FILE_NAME)
        End Get
    End Property

    ''' <summary>
    ''' Loads audit options from a previously persisted `audit-options.config` file,
    ''' if it exists, and then deletes that file.
    ''' </summary>
    Friend Sub Load()
        ' Serializes Load with Save, so a save cannot run while a file is half applied.
        SyncLock s_lock
            Try
                ' With no file, the current values stay as they are.
                If File.Exists(FilePath) = False Then
                    Return
                End If

                Dim lines() As String = File.ReadAllLines(FilePath)
                For Each line As String In lines
                    Dim trimmed As String = line.Trim
                    If trimmed.Length = 0 Then
                        Continue For
                    End If
                    If trimmed.StartsWith("#") Then
                        Continue For
                    End If

                    Dim splitIdx As Integer = trimmed.IndexOf("="c)
                    ' Skips lines with no "=" and lines whose name would be empty, such as
                    ' "=true". In "RetentionDays=30", splitIdx is 13.
                    If splitIdx <= 0 Then
                        Continue For
                    End If

                    Dim settingName As String = trimmed.Substring(0, splitIdx).Trim
                    ' Splits at the first "=" only, so "a=b=c" gives the name "a" and the value
                    ' "b=c".
                    Dim settingValue As String = trimmed.Substring(splitIdx + 1).Trim

                    ' Lines are applied in file order, so when a name appears twice the last value
                    ' wins. Unknown names are ignored.
                    ApplyOne(settingName, settingValue)
                Next

                ' After loading the legacy file, try to delete it. Non-fatal if delete fails.
                Try
                    ' The file is deleted only after every line has been applied. If reading
                    ' throws, the outer Catch skips this delete and the file stays for the next
                    ' Load.
                    File.Delete(FilePath)
                Catch
                End Try
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Persists current settings via <see cref="OASOptions.localSaveOptions"/>.
    ''' All errors are swallowed.
    ''' </summary>
    Friend Sub Save()
        SyncLock s_lock
            Try
                OASOptions.localSaveOptions()
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies a single override from a flat-file line.
    ''' </summary>
    Friend Sub ApplyOne(name As String, value As String)
        Try
            Select Case name
                Case NameOf(Enabled) : Enabled = ParseBool(value, Enabled)
                Case NameOf(TimestampUseUtc) : TimestampUseUtc = ParseBool(value, TimestampUseUtc)
                Case NameOf(RetentionDays)
                    Dim parsedInt As Integer
                    ' Zero is accepted. A negative or non-numeric value keeps the current
                    ' retention.
                    If Integer.TryParse(value, parsedInt) AndAlso parsedInt >= 0 Then
                        RetentionDays = parsedInt
                    End If
                Case NameOf(AuditConfigCrud) : AuditConfigCrud = ParseBool(value, AuditConfigCrud)
                Case NameOf(AuditSaveLoad) : AuditSaveLoad = ParseBool(value, AuditSaveLoad)
                Case NameOf(AuditCsvImport) : AuditCsvImport = ParseBool(value, AuditCsvImport)
                Case NameOf(AuditCsvExport) : AuditCsvExport = ParseBool(value, AuditCsvExport)
                Case NameOf(AuditTagValueWrites) : AuditTagValueWrites = ParseBool(value, AuditTagValueWrites)
                Case NameOf(AuditEngineLifecycle) : AuditEngineLifecycle = ParseBool(value, AuditEngineLifecycle)
            End Select
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds a Dictionary snapshot of all audit settings.
    ''' </summary>
    Friend Function Snapshot() As Dictionary(Of String, Object)
        ' Keys are case-sensitive. Values are boxed copies taken at call time, so later property
        ' changes do not show up in the dictionary.
        Return New Dictionary(Of String, Object)(StringComparer.Ordinal) From {
            {NameOf(Enabled), Enabled},
            {NameOf(TimestampUseUtc), TimestampUseUtc},
            {NameOf(RetentionDays), RetentionDays},
            {NameOf(AuditConfigCrud), AuditConfigCrud},
            {NameOf(AuditSaveLoad), AuditSaveLoad},
            {NameOf(AuditCsvImport), AuditCsvImport},
            {NameOf(AuditCsvExport), AuditCsvExport},
            {NameOf(AuditTagValueWrites), AuditTagValueWrites},
            {NameOf(AuditEngineLifecycle), AuditEngineLifecycle}
        }
    End Function

    Private Function ParseBool(value As String, fallback As Boolean) As Boolean
        ' "Enabled=" reaches here as an empty string, so the setting keeps its current value.
        If String.IsNullOrEmpty(value) Then
            Return fallback
        End If
        Dim parsed As Boolean
        ' Boolean.TryParse accepts "True" or "False" in any case. "1" and "0" are handled below,
        ' and anything else, such as "yes", keeps the fallback.
        If Boolean.TryParse(value, parsed) Then
            Return parsed
        End If
        Select Case value
            Case "1" : Return True
            Case "0" : Return False
            Case Else : Return fallback
        End Select
    End Function

    ''' <summary>
    ''' Returns the list of audit setting property names.
    ''' </summary>
    Friend ReadOnly PropertyNames() As String =
    {
        NameOf(Enabled),
        NameOf(TimestampUseUtc),
        NameOf(RetentionDays),
        NameOf(AuditConfigCrud),
        NameOf(AuditSaveLoad),
        NameOf(AuditCsvImport),
        NameOf(AuditCsvExport),
        NameOf(AuditTagValueWrites),
        NameOf(AuditEngineLifecycle)
    }

End Module
