Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json.Linq

''' <summary>
''' Offline SNMP MIB dictionary: object OID -> a readable description (object name, module,
''' syntax type, enum constants, access, units and the MIB's own DESCRIPTION).
'''
''' The built-in set is read from the embedded SnmpMibDictionary.json resource. Reload merges
''' the MIBs imported by SNMPMibImport over it and publishes the merged set.
''' Read path: nodes(oid) -> {n, m, k, t, a, u, e, d}.
''' </summary>
Friend NotInheritable Class SNMPMibDictionary

    Private Sub New()
    End Sub

    ''' <summary>An entry: the names, syntax and the description material.</summary>
    Friend NotInheritable Class Entry
        Friend Oid As String = ""
        Friend Name As String = ""
        ''' <remarks>The owning MIB module.</remarks>
        Friend ModuleName As String = ""
        Friend Kind As String = ""
        ''' <remarks>The syntax/base type name.</remarks>
        Friend BaseType As String = ""
        Friend Access As String = ""
        Friend Units As String = ""
        ''' <remarks>The MIB's own DESCRIPTION statement.</remarks>
        Friend Description As String = ""
        ''' <remarks>Constant name -> value, for enumerated objects.</remarks>
        Friend Enums As Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' What the last (re)load did.
    ''' </summary>
    Friend NotInheritable Class ImportStatus
        ''' <remarks>Folder scanned for user MIBs.</remarks>
        Friend Folder As String = ""
        ''' <remarks>Per-file outcomes.</remarks>
        Friend Files As New List(Of SNMPMibImport.FileReport)
        ''' <remarks>Objects brought in.</remarks>
        Friend Imported As Integer
        ''' <remarks>Trouble summary; empty when all was well.</remarks>
        Friend Note As String = ""
        Friend LoadedAt As Date
    End Class

    ''' <summary>
    ''' Load catches its own errors, so the lazy value never faults. A failed or partial built-in
    ''' load stays cached for the life of the process, and Reload does not retry it.
    ''' </summary>
    Private Shared ReadOnly s_Nodes As New Lazy(Of Dictionary(Of String, Entry))(AddressOf Load, System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)
    ''' <remarks>Last load error message ("" = none).</remarks>
    Private Shared s_LoadError As String = ""

    ''' <summary>The merged dictionary (built-in + imported user MIBs).</summary>
    Private Shared s_Merged As Dictionary(Of String, Entry)

    ''' <summary>What the last reload did.</summary>
    Private Shared s_Status As New ImportStatus
    Private Shared ReadOnly s_ReloadLock As New Object

    ''' <summary>The dictionary to look into — the merged set, built when it is first asked for;
    ''' lock-free snapshot reads.</summary>
    Private Shared Function Current() As Dictionary(Of String, Entry)
        ' Two threads that both see Nothing here both call Reload. The lock runs them one after
        ' the other, and the later build replaces the earlier one.
        Dim d = System.Threading.Volatile.Read(s_Merged)
        If d IsNot Nothing Then Return d
        Reload()
        Return System.Threading.Volatile.Read(s_Merged)
    End Function

    ''' <summary>
    ''' (Re)build the merged dictionary: runs the importer over the built-in nodes and publishes
    ''' the result; concurrent callers share one build. Returns the load report.
    ''' </summary>
    Friend Shared Function Reload() As ImportStatus
        SyncLock s_ReloadLock
            Dim builtIn = s_Nodes.Value
            Dim report As New ImportStatus With {.LoadedAt = Date.Now}
            ' The importer merges into a copy so callers holding the old set are not disturbed;
            ' the merged set publishes atomically.
            Dim merged As New Dictionary(Of String, Entry)(builtIn, StringComparer.Ordinal)
            Try
                report.Folder = SNMPMibImport.Folder()
                Dim note As String = ""
                Dim loaded = SNMPMibImport.LoadFolder(builtIn, report.Files, note)
                report.Note = note
                For Each kv In loaded
                    ' A user MIB entry replaces a built-in entry with the same OID.
                    merged(kv.Key) = kv.Value
                Next
                ' This counts overriding entries too, so it is not the number of new OIDs.
                report.Imported = loaded.Count
            Catch ex As Exception
                report.Note = "Cannot load the imported MIBs: " & ex.Message
                ' A failure while logging is swallowed so that the report is still published.
                Try
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "SNMP",
                                                    "MIB Dictionary", "Import", 2,
                                                    report.Note, False, False, "", New StackFrame(0, True))
                Catch
                End Try
            End Try
            ' The status is assigned before the merged set is published. A reader that sees the
            ' new set through the volatile read also sees this report.
            s_Status = report
            System.Threading.Volatile.Write(s_Merged, merged)
            Return report
        End SyncLock
    End Function

    ''' <summary>What the last reload did.</summary>
    Friend Shared Function Status() As ImportStatus
        Current() ' make sure there is one to report
        Return s_Status
    End Function

    ''' <summary>Number of built-in entries.</summary>
    Friend Shared ReadOnly Property Count As Integer
        Get
            Return s_Nodes.Value.Count
        End Get
    End Property

    ''' <summary>Last load error ("" = none).</summary>
    Friend Shared ReadOnly Property LoadError As String
        Get
            ' Reading Value runs Load first, because s_LoadError is only set during Load.
            Dim c = s_Nodes.Value.Count ' force the load
            Return s_LoadError
        End Get
    End Property

    ''' <summary>Resolve an OID to its entry plus the instance residue OID (longest matching
    ''' prefix). Returns Nothing when no node matches.</summary>
    Friend Shared Function Resolve(ByVal oid As String, ByRef instance As String) As Entry
        instance = ""
        Dim nodes = Current()
        Dim clean As String = If(oid, "").Trim.TrimStart("."c)
        Dim key As String = clean
        Do
            Dim e As Entry = Nothing
            If nodes.TryGetValue(key, e) Then
                ' Instance resolution
                instance = If(key.Length < clean.Length, clean.Substring(key.Length + 1), "")
                Return e
            End If
            ' Drop one OID segment and perform a longest-match test.
            Dim dot = key.LastIndexOf("."c)
            ' With no dot left, the whole OID has been tried down to its first arc without a
            ' match.
            If dot < 0 Then Exit Do
            key = key.Substring(0, dot)
        Loop
        Return Nothing
    End Function

    ''' <summary>Load the embedded dictionary resource into memory. Fail-soft: a problem
    ''' (missing resource, bad format) is recorded in s_LoadError.</summary>
    Private Shared Function Load() As Dictionary(Of String, Entry)
        Dim dict As New Dictionary(Of String, Entry)(StringComparer.Ordinal)
        Try
            Dim asm = Assembly.GetExecutingAssembly()
            ' Manifest names carry a namespace prefix, so the first name ending in the file name
            ' is used, ignoring case.
            Dim resource = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith("SnmpMibDictionary.json", StringComparison.OrdinalIgnoreCase))
            If resource Is Nothing Then
                s_LoadError = "SnmpMibDictionary.json is not embedded in the engine."
                Return dict
            End If
            Dim json As String
            Using stream = asm.GetManifestResourceStream(resource), reader As New StreamReader(stream)
                json = reader.ReadToEnd()
            End Using
            Dim root = JObject.Parse(json)
            For Each prop In CType(root("nodes"), JObject).Properties()
                Dim obj = CType(prop.Value, JObject)
                Dim e As New Entry With {
                    .Oid = prop.Name,
                    .Name = CStr(obj("n")),
                    .ModuleName = CStr(obj("m")),
                    .Kind = CStr(obj("k")),
                    .BaseType = If(CStr(obj("t")), ""),
                    .Access = If(CStr(obj("a")), ""),
                    .Units = If(CStr(obj("u")), ""),
                    .Description = If(CStr(obj("d")), "")
                }
                ' Enums stays Nothing when there is no "e" object, so readers must check it before
                ' use.
                Dim enumObj = TryCast(obj("e"), JObject)
                If enumObj IsNot Nothing Then
                    e.Enums = New Dictionary(Of String, String)()
                    For Each ep In enumObj.Properties()
                        e.Enums(ep.Name) = CStr(ep.Value)
                    Next
                End If
                dict(prop.Name) = e
            Next
        Catch ex As Exception
            s_LoadError = "Cannot load the SNMP MIB dictionary: " & ex.Message
            Try
                FENREVELLogs.LogSystemErrorWithStack(0, True, "SNMP",
                                                "MIB Dictionary", "Load", 1, s_LoadError, False, False, "", New StackFrame(0, True))
            Catch
            End Try
        End Try
        Return dict
    End Function

End Class
