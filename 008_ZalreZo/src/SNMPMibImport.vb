' Reads SNMP MIB text files from a folder under the configuration files directory and turns their
' definitions into dictionary entries keyed by dotted OID. LoadFolder drives the work. Each file
' is tokenised by Tokenize and split into modules and definitions by ParseFile, ParseBody,
' ParseClauses and ParseType. Resolve then places definitions in the OID tree by passing over all
' modules until a pass adds nothing, and KindOf and BaseTypeOf classify each definition and find
' its stored type. Only entries whose OID is not in the built-in dictionary, or already added in
' the same load, are returned, and each file gets a FileReport of counts and problems.
' SecureSNMPMibs checks the caller, asks SNMPMibDictionary for a reload or its status, and
' flattens the reports into an object array.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Imports SNMP MIB files into the SNMP MIB dictionary.
'''
''' The MIB text files are dropped into the system's MIBs folder
''' (ConfigFiles\MIBs). Each file is tokenised, each module
''' ("&lt;NAME&gt; DEFINITIONS ::= BEGIN") is found, its definitions are read,
''' and the OID of every definition is worked out from the module's IMPORTS list,
''' the other modules and the well-known roots of the OID tree. A report is kept
''' for each file.
'''
''' **Values array:**
''' 1.  Values(1) = "Reload" reloads the MIBs folder; anything else (the default
'''     is "List") returns the current status.
''' </summary>
Friend NotInheritable Class SNMPMibImport

    ''' <summary>
    ''' Folder under ConfigFiles where the SNMP MIB text files are dropped.
    ''' </summary>
    Friend Const FolderName As String = "MIBs"

    ''' <summary>
    ''' Cap on how many files one load reads; files past this, in name order, are dropped and a note
    ''' says so.
    ''' </summary>
    Private Const MaxFiles As Integer = 500
    ''' <summary>
    ''' 5 * 1024 * 1024 = 5,242,880 bytes; a larger file is reported and skipped without being read.
    ''' </summary>
    Private Const MaxFileBytes As Long = 5 * 1024 * 1024
    ''' <summary>
    ''' Longest DESCRIPTION kept, in characters; longer text is cut here and gets " ..." appended.
    ''' </summary>
    Private Const MaxDescription As Integer = 1000

    ''' <summary>Number of fields on each line of the report result set.</summary>
    Friend Const ReportFields As Integer = 5

    ''' <summary>The well-known roots of the OID tree by their textual name.</summary>
    Private Shared ReadOnly s_Roots As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
        {"ccitt", "0"}, {"iso", "1"}, {"joint-iso-ccitt", "2"},
        {"org", "1.3"}, {"dod", "1.3.6"}, {"internet", "1.3.6.1"},
        {"directory", "1.3.6.1.1"}, {"mgmt", "1.3.6.1.2"}, {"mib-2", "1.3.6.1.2.1"},
        {"transmission", "1.3.6.1.2.1.10"}, {"experimental", "1.3.6.1.3"},
        {"private", "1.3.6.1.4"}, {"enterprises", "1.3.6.1.4.1"},
        {"security", "1.3.6.1.5"}, {"snmpV2", "1.3.6.1.6"},
        {"snmpDomains", "1.3.6.1.6.1"}, {"snmpProxys", "1.3.6.1.6.2"},
        {"snmpModules", "1.3.6.1.6.3"}, {"zeroDotZero", "0.0"}}

    ''' <summary>The SMI and TC modules that nearly every MIB references; they are
    ''' treated as known, so they are not reported as missing.</summary>
    Private Shared ReadOnly s_SmiModules As String() =
        {"SNMPv2-SMI", "SNMPv2-TC", "SNMPv2-CONF", "RFC1155-SMI", "RFC-1212",
         "RFC-1215", "RFC1065-SMI", "INET-ADDRESS-MIB", "SNMP-FRAMEWORK-MIB", "IANAifType-MIB"}

    ''' <summary>The base data types, by the name a MIB uses, with the name they
    ''' are stored as.</summary>
    Private Shared ReadOnly s_BaseTypes As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
        {"INTEGER", "INTEGER"}, {"Integer32", "Integer32"},
        {"Unsigned32", "Unsigned32"}, {"Gauge32", "Gauge32"}, {"Gauge", "Gauge32"},
        {"Counter32", "Counter32"}, {"Counter", "Counter32"}, {"Counter64", "Counter64"},
        {"TimeTicks", "TimeTicks"}, {"OCTET STRING", "OCTET STRING"},
        {"OBJECT IDENTIFIER", "OBJECT IDENTIFIER"}, {"IpAddress", "IpAddress"},
        {"NetworkAddress", "IpAddress"}, {"Opaque", "Opaque"}, {"BITS", "Bits"}}

    ''' <summary>The standard textual conventions with the base type they come
    ''' from, used when no MIB in the folder defines them.</summary>
    Private Shared ReadOnly s_StandardTcs As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
        {"DisplayString", "OCTET STRING"}, {"PhysAddress", "OCTET STRING"},
        {"MacAddress", "OCTET STRING"}, {"OwnerString", "OCTET STRING"},
        {"SnmpAdminString", "OCTET STRING"}, {"DateAndTime", "OCTET STRING"},
        {"InetAddress", "OCTET STRING"}, {"InetAddressIPv4", "OCTET STRING"},
        {"InetAddressIPv6", "OCTET STRING"}, {"InetAddressDNS", "OCTET STRING"},
        {"Ipv6Address", "OCTET STRING"}, {"TAddress", "OCTET STRING"},
        {"SnmpEngineID", "OCTET STRING"}, {"TruthValue", "INTEGER"},
        {"RowStatus", "INTEGER"}, {"StorageType", "INTEGER"},
        {"InetAddressType", "INTEGER"}, {"TestAndIncr", "INTEGER"},
        {"TimeInterval", "INTEGER"}, {"InetVersion", "INTEGER"},
        {"InetScopeType", "INTEGER"}, {"TimeStamp", "TimeTicks"},
        {"AutonomousType", "OBJECT IDENTIFIER"}, {"VariablePointer", "OBJECT IDENTIFIER"},
        {"RowPointer", "OBJECT IDENTIFIER"}, {"TDomain", "OBJECT IDENTIFIER"},
        {"InterfaceIndex", "Integer32"}, {"InterfaceIndexOrZero", "Integer32"},
        {"InetPortNumber", "Unsigned32"}, {"InetZoneIndex", "Unsigned32"},
        {"InetAddressPrefixLength", "Unsigned32"}, {"PhysicalIndex", "Integer32"},
        {"PhysicalIndexOrZero", "Integer32"}, {"CounterBasedGauge64", "Counter64"},
        {"ZeroBasedCounter32", "Gauge32"}, {"ZeroBasedCounter64", "Counter64"},
        {"KBytes", "Integer32"}, {"ProductID", "OBJECT IDENTIFIER"}}

    ''' <summary>The enumerations of the standard textual conventions, used when
    ''' the object's syntax gives none.</summary>
    Private Shared ReadOnly s_StandardTcEnums As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.Ordinal) From {
        {"TruthValue", New Dictionary(Of String, String) From {{"1", "true"}, {"2", "false"}}},
        {"RowStatus", New Dictionary(Of String, String) From {{"1", "active"}, {"2", "notInService"}, {"3", "notReady"}, {"4", "createAndGo"}, {"5", "createAndWait"}, {"6", "destroy"}}},
        {"StorageType", New Dictionary(Of String, String) From {{"1", "other"}, {"2", "volatile"}, {"3", "nonVolatile"}, {"4", "permanent"}, {"5", "readOnly"}}},
        {"InetAddressType", New Dictionary(Of String, String) From {{"0", "unknown"}, {"1", "ipv4"}, {"2", "ipv6"}, {"3", "ipv4z"}, {"4", "ipv6z"}, {"16", "dns"}}}}

    ''' <summary>The macro names whose definitions are read as objects with an
    ''' OID value.</summary>
    Private Shared ReadOnly s_Macros As New HashSet(Of String)(StringComparer.Ordinal) From {
        "OBJECT-TYPE", "MODULE-IDENTITY", "OBJECT-IDENTITY", "NOTIFICATION-TYPE",
        "TRAP-TYPE", "OBJECT-GROUP", "NOTIFICATION-GROUP", "MODULE-COMPLIANCE",
        "AGENT-CAPABILITIES"}

    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub


    ''' <summary>The folder where the MIB files are dropped.</summary>
    Friend Shared Function Folder() As String
        ' Depends on configFilesDir being set; EnsureFolder checks for an empty value before
        ' calling this.
        Return Path.Combine(FENREVELSystem.configFilesDir, FolderName)
    End Function

    ''' <summary>Make sure the system's MIBs folder exists.</summary>
    Friend Shared Sub EnsureFolder()
        Try
            ' With an empty directory, Path.Combine would give the bare relative path "MIBs", so
            ' nothing is created in that case.
            If String.IsNullOrEmpty(FENREVELSystem.configFilesDir) Then Exit Sub
            Dim folderPath As String = SNMPMibImport.Folder()
            If Not Directory.Exists(folderPath) Then Directory.CreateDirectory(folderPath)

        Catch

        End Try
    End Sub


    ''' <summary>Reloads or lists the MIBs folder and reports the result.</summary>
    Friend Shared Function SecureSNMPMibs(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                          ByVal Values() As Object, ByVal CallDirectly As Boolean,
                                          ByVal UseProtobuf As Boolean) As Object
        Try

            Dim UserID As String = ""
            ' The caller must pass the user check before anything is read or reloaded; on failure
            ' the second element carries the message and the UserID value filled in by the check.
            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", UserID, False) = False Then
                Return New Object() {"Error", "Invalid Security Access for SNMP MIBs" & vbCrLf & vbCrLf & UserID}
            End If


            ' The action is taken from Values(1), and Values(0) is not used here. A missing array,
            ' a one-element array or a Nothing entry all fall back to "list", which means status
            ' only.
            Dim action As String = If(Values IsNot Nothing AndAlso Values.Length > 1 AndAlso Values(1) IsNot Nothing,
                                      CStr(Values(1)), "list")
            Dim result As SNMPMibDictionary.ImportStatus
            ' The comparison ignores case, so "Reload", "RELOAD" and "reload" all trigger a
            ' reload; any other text returns the current status.
            If String.Equals(action, "reload", StringComparison.OrdinalIgnoreCase) Then
                result = SNMPMibDictionary.Reload()
            Else
                result = SNMPMibDictionary.Status()
            End If


            ' The report is one flat list holding ReportFields (5) strings per file: name,
            ' modules, added, already known, and problems joined by " | ". Two files therefore
            ' give 10 strings, and a reader walks them in steps of 5.
            Dim report As New List(Of String)
            For Each f As SNMPMibImport.FileReport In result.Files
                report.AddRange({f.File, f.Modules, f.Added.ToString(Globalization.CultureInfo.InvariantCulture),
                                 f.AlreadyKnown.ToString(Globalization.CultureInfo.InvariantCulture),
                                 String.Join(" | ", f.Problems)})
            Next

            ' The success layout is "Success", folder, flat report, dictionary count, imported
            ' count, note, and load time formatted with the invariant culture so the text does not
            ' depend on the server locale.
            Return New Object() {"Success", result.Folder, report.ToArray, SNMPMibDictionary.Count,
                    result.Imported, result.Note,
                    result.LoadedAt.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)}

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("SNMPMibImport: SecureSNMPMibs: " & "Main Exception: " & ex.Message)
            ' Any exception, including one from the dictionary reload, is logged when logging is
            ' on and returned as an "Error" pair instead of being thrown to the caller.
            Return New Object() {"Error", "Error loading SNMP MIBs: " & ex.Message}
        End Try
    End Function

    ''' <summary>Reads the MIB files in the folder and returns, by OID, the objects
    ''' that are not in the built-in dictionary. A report is added for each file.</summary>
    Friend Shared Function LoadFolder(ByVal builtIn As Dictionary(Of String, SNMPMibDictionary.Entry),
                                      ByVal reports As List(Of SNMPMibImport.FileReport),
                                      ByRef note As String) As Dictionary(Of String, SNMPMibDictionary.Entry)
        ' Holds only the new entries keyed by OID. It is also consulted while filling so that a
        ' second definition of the same OID counts as already known.
        Dim added As New Dictionary(Of String, SNMPMibDictionary.Entry)(StringComparer.Ordinal)
        note = ""

        Dim folderPath As String = SNMPMibImport.Folder()
        Try
            ' A folder that cannot be created, or whose files cannot be listed, ends the load
            ' early; the reason goes to note and an empty result is returned.
            If Not Directory.Exists(folderPath) Then Directory.CreateDirectory(folderPath)
        Catch ex As Exception
            note = "Cannot create the MIBs folder: " & ex.Message
            Return added
        End Try

        Dim files As List(Of String)
        Try
            ' Sorting by file name makes the MaxFiles cut and the first-wins choices later
            ' (ModulesByName, added) the same on every load.
            files = Directory.GetFiles(folderPath).OrderBy(Function(f) Path.GetFileName(f),
                                                           StringComparer.OrdinalIgnoreCase).ToList()
        Catch ex As Exception
            note = "Cannot read the MIBs folder: " & ex.Message
            Return added
        End Try

        ' The note is written before the list is cut because the check needs the full count.
        If files.Count > MaxFiles Then note = "Only the first " & MaxFiles.ToString() & " files are read."
        If files.Count > MaxFiles Then files = files.Take(MaxFiles).ToList()

        Dim modules As New List(Of MibModule)
        ' Keyed by file name so the per-module loop below can find the report again through
        ' MibModule.FileName, which ParseFile sets to this same name.
        Dim reportByFile As New Dictionary(Of String, SNMPMibImport.FileReport)(StringComparer.OrdinalIgnoreCase)
        For Each filePath As String In files
            ' Every file gets a report, even one that is skipped for size or fails to read, so the
            ' caller sees a line for each file.
            Dim rep As New SNMPMibImport.FileReport With {.File = Path.GetFileName(filePath)}
            reports.Add(rep)
            reportByFile(rep.File) = rep

            Try
                ' The size is checked before ReadAllText so an oversized file is never loaded into
                ' memory.
                If New FileInfo(filePath).Length > MaxFileBytes Then
                    rep.Problems.Add("Larger than 5 MB - not read.")
                    Continue For
                End If

                Dim text As String = File.ReadAllText(filePath)
                ' ParseFile adds its own parse problems to rep.Problems; a module whose body
                ' failed part-way is still returned with the definitions read so far.
                Dim mods As List(Of MibModule) = ParseFile(rep.File, text, rep.Problems)
                If mods.Count = 0 Then
                    rep.Problems.Add("No MIB module found (expected ""<NAME> DEFINITIONS ::= BEGIN"").")
                    Continue For
                End If

                ' For example, a file holding IF-MIB and a second module gives "IF-MIB, <second
                ' name>" in the report.
                rep.Modules = String.Join(", ", mods.Select(Function(m) m.Name))
                modules.AddRange(mods)

            Catch ex As Exception
                rep.Problems.Add("Cannot read the file: " & ex.Message)
            End Try
        Next

        ' With no modules at all there is nothing to resolve, and only the per-file reports carry
        ' information.
        If modules.Count = 0 Then Return added

        ' The object identifiers are found from the definitions and names.
        Resolve(modules, builtIn)

        ' The OIDs of the table entries: those in the built-in dictionary and the
        ' objects with an INDEX or AUGMENTS clause.
        Dim rowOids As New HashSet(Of String)(StringComparer.Ordinal)
        ' Rows known from the built-in dictionary count too, so a column in a folder MIB is
        ' classed correctly even when its entry object is defined elsewhere.
        For Each be As KeyValuePair(Of String, SNMPMibDictionary.Entry) In builtIn
            If be.Value.Kind = "row" Then rowOids.Add(be.Key)
        Next

        For Each m As MibModule In modules
            For Each d As Def In m.Defs
                ' This must run after Resolve, since rows are identified by OID and OIDs only
                ' exist once resolved.
                If d.Oid <> "" AndAlso d.Macro = "OBJECT-TYPE" AndAlso d.HasIndex Then rowOids.Add(d.Oid)
            Next
        Next

        ' The modules that are known, so that only the missing ones are reported.
        Dim byName As Dictionary(Of String, MibModule) = ModulesByName(modules)
        ' The known set starts with the SMI and TC modules, then adds every module named in the
        ' built-in dictionary and every module parsed from the folder. Only imports from modules
        ' outside this set are named as missing.
        Dim knownModules As New HashSet(Of String)(s_SmiModules, StringComparer.Ordinal)
        For Each e As SNMPMibDictionary.Entry In builtIn.Values
            knownModules.Add(e.ModuleName)
        Next
        knownModules.UnionWith(byName.Keys)

        For Each m As MibModule In modules
            ' This lookup cannot miss, because each module's FileName came from a report that was
            ' added above.
            Dim rep As SNMPMibImport.FileReport = reportByFile(m.FileName)
            Dim unresolved As New List(Of String)
            For Each d As Def In m.Defs
                ' An empty kind means the macro is not one KindOf classifies, so the definition is
                ' neither counted nor reported.
                Dim kind As String = KindOf(d, rowOids)
                If kind = "" Then Continue For
                If d.Oid = "" Then
                    unresolved.Add(d.Name)
                ElseIf builtIn.ContainsKey(d.Oid) OrElse added.ContainsKey(d.Oid) Then
                    rep.AlreadyKnown += 1
                Else
                    Dim e As New SNMPMibDictionary.Entry With {.Oid = d.Oid, .Name = d.Name,
                                                              .ModuleName = m.Name, .Kind = kind,
                                                              .Access = d.Access, .Units = d.Units,
                                                              .Description = d.Description}
                    ' Access is kept only for scalars and columns; nodes, tables, rows and
                    ' notifications are stored with empty access even if the MIB gave one.
                    If kind <> "scalar" AndAlso kind <> "column" Then e.Access = ""
                    If d.Syntax IsNot Nothing Then
                        If kind = "scalar" OrElse kind = "column" Then
                            Dim enums As Dictionary(Of String, String) = Nothing
                            ' The base type and enumerations are worked out only for scalars and
                            ' columns. Depth starts at 0, and enums starts as Nothing so the first
                            ' enumeration met on the chain wins.
                            e.BaseType = BaseTypeOf(d.Syntax, m, byName, enums, 0)
                            e.Enums = enums
                        End If
                    End If
                    added(d.Oid) = e
                    rep.Added += 1
                End If
            Next

            ' Definitions whose OID could not be worked out are listed in the report,
            ' with the imported modules that are not known.
            If unresolved.Count > 0 Then
                ' Lists the distinct modules this module imports from that are not known, sorted,
                ' as a hint about which MIB files would let the missing OIDs resolve.
                Dim missingModules As List(Of String) =
                        (From n In m.Imports.Values Distinct Where Not knownModules.Contains(n)).OrderBy(Function(x) x, StringComparer.Ordinal).ToList()
                ' At most five unresolved names are shown, followed by ", ..." when there are
                ' more. With 7 unresolved, the message says 7 and names the first 5.
                rep.Problems.Add(m.Name & ": " & unresolved.Count.ToString() & " definition(s) could not be placed in the OID tree (" &
                                 String.Join(", ", unresolved.Take(5)) & If(unresolved.Count > 5, ", ...", "") &
                                 ") - " & If(missingModules.Count > 0,
                                             "add the MIB file(s) for " & String.Join(", ", missingModules) & " to the folder.",
                                             "add the MIB files they import to the folder."))
            End If
        Next

        Return added
    End Function

    ''' <summary>The kind of object, from its macro and its place in the tree: the
    ''' names and structure objects ("node"), notifications ("notification"), table
    ''' objects ("table"), table entries ("row"), the columns below a table entry
    ''' ("column") and the scalars ("scalar").</summary>
    Private Shared Function KindOf(ByVal d As Def, ByVal rowOids As HashSet(Of String)) As String
        ' Plain OBJECT IDENTIFIER assignments, identities, groups and compliance statements all
        ' become "node"; macros not listed here give "".
        Select Case d.Macro
            Case "OBJECT IDENTIFIER", "MODULE-IDENTITY", "OBJECT-IDENTITY",
                 "OBJECT-GROUP", "NOTIFICATION-GROUP", "MODULE-COMPLIANCE",
                 "AGENT-CAPABILITIES"
                Return "node"

            Case "NOTIFICATION-TYPE", "TRAP-TYPE"
                Return "notification"

            Case "OBJECT-TYPE"
                ' A SEQUENCE OF syntax marks the table object and is checked before INDEX,
                ' although only the entry object carries an INDEX or AUGMENTS clause.
                If d.Syntax IsNot Nothing AndAlso d.Syntax.SequenceOf Then Return "table"
                If d.HasIndex Then Return "row"

                ' A column is an OBJECT-TYPE whose OID minus its last arc is a known row. For
                ' 1.3.6.1.2.1.2.2.1.5, the parent is 1.3.6.1.2.1.2.2.1; if that is in rowOids, the
                ' result is "column", otherwise "scalar".
                If d.Oid <> "" Then
                    Dim n As Integer = d.Oid.LastIndexOf("."c)
                    If n > 0 AndAlso rowOids.Contains(d.Oid.Substring(0, n)) Then Return "column"
                End If

                Return "scalar"
        End Select

        ' Reached for any macro outside the cases above; the caller skips such definitions.
        Return ""
    End Function

    ''' <summary>
    ''' When two files define a module with the same name, the first in the list wins. Because files
    ''' are read in sorted name order, that is the one from the earlier file name.
    ''' </summary>
    Private Shared Function ModulesByName(ByVal modules As List(Of MibModule)) As Dictionary(Of String, MibModule)
        Dim mods As New Dictionary(Of String, MibModule)(StringComparer.Ordinal)

        For Each m As MibModule In modules
            If Not mods.ContainsKey(m.Name) Then mods(m.Name) = m
        Next

        Return mods
    End Function

    ''' <summary>Works out the object identifier of every definition from the
    ''' identifier of the object it is defined under, repeating until no more can
    ''' be worked out.</summary>
    Private Shared Sub Resolve(ByVal modules As List(Of MibModule),
                               ByVal builtIn As Dictionary(Of String, SNMPMibDictionary.Entry))
        ' oids is keyed "Module::name" and keeps the first OID recorded for that pair. shortOids
        ' is keyed by bare name. unique, despite its name, collects the bare names seen with two
        ' different OIDs, and those are never resolved by bare name.
        Dim oids As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim shortOids As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim unique As New HashSet(Of String)(StringComparer.Ordinal)

        ' Called for every built-in entry and for each definition as it resolves, so later lookups
        ' in the same pass can already use the new OIDs.
        Dim record As Action(Of String, String, String) =
            Sub(moduleName As String, name As String, oid As String)
                Dim key As String = moduleName & "::" & name
                If Not oids.ContainsKey(key) Then oids(key) = oid

                Dim previous As String = Nothing
                If shortOids.TryGetValue(name, previous) Then
                    ' For example, if two modules each define "fooEntry" with different OIDs,
                    ' "fooEntry" goes into this set and the bare-name fallback in find skips it.
                    If previous <> oid Then unique.Add(name)
                Else
                    shortOids(name) = oid
                End If
            End Sub

        ' Built-in entries are recorded first, so names imported from modules only in the built-in
        ' dictionary can resolve without their MIB file.
        For Each e As KeyValuePair(Of String, SNMPMibDictionary.Entry) In builtIn
            record(e.Value.ModuleName, e.Value.Name, e.Key)
        Next

        Dim mods As Dictionary(Of String, MibModule) = ModulesByName(modules)

        ' Looks a name up in this order: the module's own resolved definitions; the imported name
        ' in recorded OIDs, then in the source module's parsed definitions; the well-known roots;
        ' and finally a bare name seen with only one OID anywhere.
        Dim find As Func(Of MibModule, String, String) =
            Function(m As MibModule, name As String) As String
                Dim local As Def = Nothing
                ' A local definition that is not yet resolved falls through to the other lookups
                ' rather than stopping the search.
                If m.ByName.TryGetValue(name, local) AndAlso local.Oid <> "" Then Return local.Oid

                Dim fromName As String = Nothing
                If m.Imports.TryGetValue(name, fromName) Then
                    Dim fromOid As String = Nothing
                    ' Recorded OIDs are tried before the source module's definitions so that
                    ' built-in entries count for imports.
                    If oids.TryGetValue(fromName & "::" & name, fromOid) Then Return fromOid

                    Dim fromModule As MibModule = Nothing
                    Dim fromDef As Def = Nothing
                    If mods.TryGetValue(fromName, fromModule) AndAlso
                       fromModule.ByName.TryGetValue(name, fromDef) AndAlso
                       fromDef.Oid <> "" Then Return fromDef.Oid
                End If

                Dim root As String = Nothing
                ' Roots such as "enterprises" → "1.3.6.1.4.1" anchor chains that are not imported
                ' from any module.
                If s_Roots.TryGetValue(name, root) Then Return root

                ' This lets a MIB that uses a name without importing it still resolve, as long as
                ' the name is not ambiguous.
                If Not unique.Contains(name) AndAlso shortOids.TryGetValue(name, root) Then Return root

                Return ""
            End Function

        ' Definitions may point at names defined later or in other files, so passes repeat until
        ' one resolves nothing new. Each successful pass resolves at least one definition and none
        ' is ever unset, so the loop ends after at most as many passes as there are definitions.
        Dim progress As Boolean = True
        While progress
            progress = False

            For Each m As MibModule In modules
                For Each d As Def In m.Defs
                    If d.Oid <> "" Then Continue For

                    Dim oid As String = ""
                    If d.Macro = "TRAP-TYPE" Then
                        Dim enterprise As String = find(m, d.TrapEnterprise)
                        ' A trap is placed at enterprise.0.number. If the enterprise resolves to E
                        ' and the trap number is 3, the OID is E.0.3. Without either part the trap
                        ' stays unresolved for this pass.
                        If enterprise <> "" AndAlso d.TrapNumber <> "" Then oid = enterprise & ".0." & d.TrapNumber
                    Else
                        ' For example { ifEntry 5 }, with ifEntry resolved to 1.3.6.1.2.1.2.2.1,
                        ' gives 1.3.6.1.2.1.2.2.1.5.
                        oid = OidFromValue(m, d.OidValue, find)
                    End If

                    ' An unresolved definition is simply retried on the next pass, because a name
                    ' it needs may resolve later in this one.
                    If oid <> "" Then
                        d.Oid = oid
                        record(m.Name, d.Name, oid)
                        progress = True
                    End If
                Next
            Next
        End While
    End Sub

    ''' <summary>Builds an OID from the references; the first reference may be a name
    ''' that is looked up, the others must be numbers. A reference can end with a
    ''' number in parentheses.</summary>
    Private Shared Function OidFromValue(ByVal m As MibModule, ByVal elems As List(Of String),
                                         ByVal lookup As Func(Of MibModule, String, String)) As String
        ' An empty reference list, as produced when the value had no braces, never resolves.
        If elems.Count = 0 Then Return ""
        Dim parts As New List(Of String)

        For index As Integer = 0 To elems.Count - 1
            Dim e As String = elems(index)
            Dim open As Integer = e.IndexOf("("c)

            ' For an element such as "iso(1)", only the number in the parentheses is used, so {
            ' iso(1) org(3) dod(6) } gives "1.3.6" without any lookup.
            If open > 0 AndAlso e.EndsWith(")") Then
                parts.Add(e.Substring(open + 1, e.Length - open - 2))
            ElseIf IsNumber(e) Then
                parts.Add(e)
            ElseIf index = 0 Then
                Dim oid As String = lookup(m, e)
                If oid = "" Then Return ""
                parts.Add(oid)
            Else
                Return ""
            End If
        Next

        ' Each part may itself contain dots, such as a looked-up parent, so the join gives the
        ' full OID.
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Accepts only non-empty strings of digits. A sign or dot makes the element a name, which
    ''' outside the first position leaves the OID unresolved.
    ''' </summary>
    Private Shared Function IsNumber(ByVal s As String) As Boolean
        If s = "" Then Return False
        For Each c As Char In s
            If Not Char.IsDigit(c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Gives the base data type of a syntax, following the textual
    ''' conventions defined in the modules, then the standard ones. The first
    ''' enumeration found on the way is returned in enums.</summary>
    Private Shared Function BaseTypeOf(ByVal t As TypeInfo, ByVal m As MibModule,
                                       ByVal modules As Dictionary(Of String, MibModule),
                                       ByRef enums As Dictionary(Of String, String),
                                       ByVal depth As Integer) As String
        ' The enumeration nearest the object wins: one on the object's own syntax is kept even if
        ' a textual convention further down the chain has its own.
        If enums Is Nothing AndAlso t.Enums IsNot Nothing Then enums = t.Enums
        Dim baseName As String = Nothing
        ' The base-type table is checked before the depth limit, so a chain that reaches a base
        ' type is always answered. Alias names are mapped: "Gauge" → "Gauge32" and "Counter" →
        ' "Counter32".
        If s_BaseTypes.TryGetValue(t.Base, baseName) Then Return baseName
        ' Depth 6 caps the chain of textual conventions, which also stops a loop such as A defined
        ' as B and B defined as A; such a chain yields "".
        If depth > 6 OrElse t.Base = "" Then Return ""

        Dim defined As TypeInfo = Nothing
        Dim owner As MibModule = m
        ' Looks for the convention in this order: the current module, the module it is imported
        ' from, then any parsed module. The owner moves with it so the next step searches from the
        ' module that defined it.
        If Not m.Tcs.TryGetValue(t.Base, defined) Then
            Dim fromName As String = Nothing
            Dim fromModule As MibModule = Nothing
            If m.Imports.TryGetValue(t.Base, fromName) AndAlso
               modules.TryGetValue(fromName, fromModule) AndAlso fromModule.Tcs.TryGetValue(t.Base, defined) Then
                owner = fromModule
            Else
                defined = Nothing
                ' Also covers conventions used without being imported; the first module in the
                ' dictionary that defines the name wins.
                For Each mm As MibModule In modules.Values
                    If mm.Tcs.TryGetValue(t.Base, defined) Then
                        owner = mm
                        Exit For
                    End If
                Next
            End If
        End If

        ' The recursion uses the convention's own syntax, so enumerations and further aliases
        ' defined there are picked up.
        If defined IsNot Nothing Then
            Return BaseTypeOf(defined, owner, modules, enums, depth + 1)
        End If

        Dim fromStandard As String = Nothing
        If s_StandardTcs.TryGetValue(t.Base, fromStandard) Then
            Dim standardEnums As Dictionary(Of String, String) = Nothing
            ' The standard table's enumerations are copied so that changes to the entry cannot
            ' reach the shared static table. For example, TruthValue with no local definition
            ' gives "INTEGER" and {1: true, 2: false}.
            If enums Is Nothing AndAlso s_StandardTcEnums.TryGetValue(t.Base, standardEnums) Then
                enums = New Dictionary(Of String, String)(standardEnums)
            End If
            Return fromStandard
        End If

        ' An unknown type gives an empty base type; the entry is still added, keeping any
        ' enumeration already found.
        Return ""
    End Function

    ''' <summary>
    ''' A token's text and whether it came from a quoted string, which lets Cursor.Peek keep string
    ''' contents from matching keywords.
    ''' </summary>
    Private Structure Tok
        Friend Text As String
        Friend IsString As Boolean
    End Structure

    ''' <summary>
    ''' Splits MIB text into tokens. "--" comments are dropped, quoted strings become single tokens,
    ''' '…'H and '…'B style literals are kept whole, "::=" and ".." are single tokens, words may
    ''' contain single hyphens, and any other character is a token by itself.
    ''' </summary>
    Private Shared Function Tokenize(ByVal src As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i As Integer = 0
        Dim n As Integer = src.Length

        While i < n
            Dim c As Char = src(i)

            If Char.IsWhiteSpace(c) Then
                i += 1

            ElseIf c = "-"c AndAlso i + 1 < n AndAlso src(i + 1) = "-"c Then
                ' A comment ends at the end of the line or at the next "--", whichever comes
                ' first, so code after an inline "-- note --" on the same line is still read.
                i += 2
                While i < n AndAlso src(i) <> ControlChars.Lf AndAlso src(i) <> ControlChars.Cr
                    If src(i) = "-"c AndAlso i + 1 < n AndAlso src(i + 1) = "-"c Then
                        i += 2
                        Exit While
                    End If
                    i += 1
                End While

            ElseIf c = """"c Then
                Dim s As New StringBuilder
                i += 1
                While i < n
                    If src(i) = """"c Then
                        ' A doubled quote inside a string stands for one quote character rather
                        ' than ending the string.
                        If i + 1 < n AndAlso src(i + 1) = """"c Then
                            s.Append(""""c)
                            i += 2
                            Continue While
                        End If
                        i += 1
                        Exit While
                    End If
                    s.Append(src(i))
                    i += 1
                End While
                ' Whitespace runs are collapsed to single spaces, so a multi-line DESCRIPTION is
                ' stored as one line.
                toks.Add(New Tok With {.Text = Regex.Replace(s.ToString(), "\s+", " ").Trim(), .IsString = True})

            ElseIf c = "'"c Then
                ' With no closing quote, tokenising stops here and only the tokens read so far are
                ' returned.
                Dim e As Integer = src.IndexOf("'"c, i + 1)
                If e < 0 Then Exit While
                e += 1
                ' Keeps one letter after the closing quote as part of the token, so '0A'H is a
                ' single token.
                If e < n AndAlso Char.IsLetter(src(e)) Then e += 1
                toks.Add(New Tok With {.Text = src.Substring(i, e - i)})
                i = e

            ElseIf c = ":"c AndAlso i + 2 < n AndAlso src(i + 1) = ":"c AndAlso src(i + 2) = "="c Then
                toks.Add(New Tok With {.Text = "::="})
                i += 3

            ElseIf c = "."c AndAlso i + 1 < n AndAlso src(i + 1) = "."c Then
                toks.Add(New Tok With {.Text = ".."})
                i += 2

            ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                Dim e As Integer = i
                ' A hyphen joins a word only when it is not the start of "--". "SNMPv2-SMI" is
                ' therefore one token, while "abc--x" gives "abc" followed by a comment.
                While e < n AndAlso (Char.IsLetterOrDigit(src(e)) OrElse src(e) = "_"c OrElse
                      (src(e) = "-"c AndAlso Not (e + 1 < n AndAlso src(e + 1) = "-"c)))
                    e += 1
                End While
                ' A trailing hyphen is trimmed from the word, leaving at least one character. A
                ' leading "-" on a number is never part of the word; it becomes its own token, so
                ' "-1" is two tokens.
                While e > i + 1 AndAlso src(e - 1) = "-"c
                    e -= 1
                End While
                toks.Add(New Tok With {.Text = src.Substring(i, e - i)})
                i = e

            Else
                ' Single-character punctuation such as "{", "}", "(", ")", ",", ";" and "|" comes
                ' out here.
                toks.Add(New Tok With {.Text = c.ToString()})
                i += 1
            End If
        End While

        Return toks
    End Function

    ''' <summary>
    ''' Finds each "&lt;NAME&gt; DEFINITIONS" pair, skips to BEGIN, and parses the body into a
    ''' MibModule. Tokens outside any module are skipped one at a time.
    ''' </summary>
    Private Shared Function ParseFile(ByVal fileName As String, ByVal text As String,
                                      ByVal problems As List(Of String)) As List(Of MibModule)
        Dim modules As New List(Of MibModule)
        Dim c As New Cursor With {.Toks = Tokenize(text)}

        While Not c.AtEnd
            ' Checking one token ahead means the module name is the token just before DEFINITIONS;
            ' the cursor then moves past DEFINITIONS.
            If c.Peek(1) = "DEFINITIONS" Then
                Dim m As New MibModule With {.FileName = fileName, .Name = c.Next().Text}
                c.Pos += 1

                ' Skips anything between DEFINITIONS and BEGIN, such as "::=" or tagging keywords,
                ' then steps past BEGIN itself.
                While Not c.AtEnd AndAlso c.Peek() <> "BEGIN"
                    c.Pos += 1
                End While
                c.Pos += 1

                ' A failure in the body does not drop the module. What was parsed is kept, and the
                ' message is added to the file's problems.
                Try
                    ParseBody(c, m)
                Catch ex As Exception
                    problems.Add(m.Name & ": parsing stopped early (" & ex.Message & ").")
                End Try

                ' ByName keeps the first definition of each name in file order; later duplicates
                ' stay in Defs but are not found by name.
                For Each d As Def In m.Defs
                    If Not m.ByName.ContainsKey(d.Name) Then m.ByName(d.Name) = d
                Next

                modules.Add(m)
            Else
                c.Pos += 1
            End If
        End While

        Return modules
    End Function

    ''' <summary>
    ''' Reads definitions until END, which closes the module. Unrecognised tokens are skipped one by
    ''' one, so unsupported syntax costs only the definitions it hides.
    ''' </summary>
    Private Shared Sub ParseBody(ByVal c As Cursor, ByVal m As MibModule)
        Dim t As String
        While Not c.AtEnd
            t = c.Peek()

            ' Stepping past END leaves the cursor where ParseFile can look for another module in
            ' the same file.
            If t = "END" Then
                c.Pos += 1
                Return

            ElseIf t = "IMPORTS" Then
                c.Pos += 1
                Dim names As New List(Of String)
                ' Names collect until FROM, and the token after FROM names their source. "a, b
                ' FROM X c FROM Y;" maps a and b to X, and c to Y.
                While Not c.AtEnd AndAlso c.Peek() <> ";"
                    Dim item As String = c.Next().Text
                    If item = "FROM" Then
                        If c.AtEnd Then Exit While
                        Dim fromModule As String = c.Next().Text
                        For Each nm As String In names
                            ' When a name is imported twice, the first source module wins.
                            If Not m.Imports.ContainsKey(nm) Then m.Imports(nm) = fromModule
                        Next
                        names.Clear()
                    ElseIf item <> "," Then
                        names.Add(item)
                    End If
                End While
                c.Pos += 1

            ElseIf t = "EXPORTS" Then
                While Not c.AtEnd AndAlso c.Peek() <> ";"
                    c.Pos += 1
                End While
                c.Pos += 1

            ElseIf c.Peek(1) = "MACRO" Then
                ' A macro definition's body is skipped up to and past its closing END, so that END
                ' is not taken as the end of the module.
                While Not c.AtEnd AndAlso c.Peek() <> "END"
                    c.Pos += 1
                End While
                c.Pos += 1

            ElseIf IsIdentifier(t) AndAlso Char.IsLower(t(0)) AndAlso c.Peek(1) = "OBJECT" AndAlso
                   c.Peek(2) = "IDENTIFIER" AndAlso c.Peek(3) = "::=" Then
                ' Only a name starting with a lower-case letter counts as a value assignment; the
                ' four tokens "name OBJECT IDENTIFIER ::=" are consumed before the braces are
                ' read.
                Dim d As New Def With {.FileName = m.FileName, .ModuleName = m.Name,
                                       .Name = t, .Macro = "OBJECT IDENTIFIER"}
                c.Pos += 4
                d.OidValue = ParseOidValue(c)
                m.Defs.Add(d)

            ElseIf IsIdentifier(t) AndAlso Char.IsLower(t(0)) AndAlso s_Macros.Contains(c.Peek(1)) Then
                Dim d As New Def With {.FileName = m.FileName, .ModuleName = m.Name,
                                       .Name = t, .Macro = c.Peek(1)}
                c.Pos += 2
                ParseClauses(c, d)
                If c.Peek() = "::=" Then
                    c.Pos += 1
                    ' A TRAP-TYPE value is a bare trap number, not a braced OID; Resolve combines
                    ' it with the ENTERPRISE clause.
                    If d.Macro = "TRAP-TYPE" Then
                        If Not c.AtEnd Then d.TrapNumber = c.Next().Text
                    Else
                        d.OidValue = ParseOidValue(c)
                    End If
                End If
                m.Defs.Add(d)

            ElseIf IsIdentifier(t) AndAlso Char.IsUpper(t(0)) AndAlso c.Peek(1) = "::=" Then
                c.Pos += 2
                ' An upper-case name followed by "::=" is a type assignment. Only the SYNTAX of a
                ' TEXTUAL-CONVENTION is kept, stored under the type name for BaseTypeOf.
                If c.Peek() = "TEXTUAL-CONVENTION" Then
                    c.Pos += 1
                    Dim d As New Def With {.Name = t}
                    ParseClauses(c, d)
                    If d.Syntax IsNot Nothing Then m.Tcs(t) = d.Syntax
                Else
                    Dim ti As TypeInfo = ParseType(c)
                    ' SEQUENCE types (the row structure) are not stored as conventions, since they
                    ' have no base type to follow.
                    If Not ti.IsSequence Then m.Tcs(t) = ti
                End If

            Else
                ' Advancing one token on anything unrecognised keeps the loop moving, so the body
                ' parser cannot stall on unknown input.
                c.Pos += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' True for any token that starts with a letter. Callers test the case of the first letter
    ''' separately to tell value names from type names.
    ''' </summary>
    Private Shared Function IsIdentifier(ByVal t As String) As Boolean
        Return t <> "" AndAlso Char.IsLetter(t(0))
    End Function

    ''' <summary>
    ''' Reads a definition's clauses up to its "::=" or the module's END, keeping SYNTAX, UNITS,
    ''' access, the first DESCRIPTION, INDEX/AUGMENTS and ENTERPRISE; any other clause is skipped.
    ''' </summary>
    Private Shared Sub ParseClauses(ByVal c As Cursor, ByVal d As Def)
        While Not c.AtEnd
            Select Case c.Peek()
                ' Stopping at END as well keeps a definition without a value from running past the
                ' end of the module.
                Case "::=", "END"
                    Return

                Case "SYNTAX"
                    c.Pos += 1
                    d.Syntax = ParseType(c)
                    ' A textual convention (empty Macro) stops right after SYNTAX. Its SYNTAX is
                    ' the last clause and no "::=" follows, so going on would consume the next
                    ' definition.
                    If d.Macro <> "" Then Exit Select
                    Return

                Case "UNITS"
                    c.Pos += 1
                    If Not c.AtEnd Then d.Units = c.Next().Text

                Case "MAX-ACCESS", "ACCESS"
                    c.Pos += 1
                    If Not c.AtEnd Then d.Access = c.Next().Text

                Case "DESCRIPTION"
                    c.Pos += 1
                    If c.AtEnd Then Exit Select
                    Dim t As String = c.Next().Text
                    ' The clause token is consumed even when a description is already set, so the
                    ' string is never read as a clause.
                    If d.Description <> "" Then Exit Select
                    ' A 1500-character description is stored as its first 1000 characters,
                    ' trailing spaces trimmed, plus " ...".
                    d.Description = If(t.Length > MaxDescription,
                                       t.Substring(0, MaxDescription).TrimEnd() & " ...", t)

                Case "INDEX", "AUGMENTS"
                    ' Only the presence of the clause is kept; the index list itself is skipped as
                    ' a group.
                    d.HasIndex = True
                    c.Pos += 1
                    If c.Peek() = "{" Then c.SkipGroup()

                Case "ENTERPRISE"
                    c.Pos += 1
                    If Not c.AtEnd Then d.TrapEnterprise = c.Next().Text

                ' Skips braced, bracketed or parenthesised clause bodies such as OBJECTS { … } or
                ' DEFVAL { … } whole, so names inside them are never taken as clause keywords.
                Case "{", "(", "["
                    c.SkipGroup()

                Case Else
                    c.Pos += 1
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Reads one type reference: a tag and IMPLICIT are skipped, SEQUENCE and CHOICE are marked or
    ''' skipped, two-word base types are joined, and trailing enumerations and constraints are
    ''' handled.
    ''' </summary>
    Private Shared Function ParseType(ByVal c As Cursor) As TypeInfo
        Dim t As New TypeInfo

        ' Tags such as "[APPLICATION 4]" are skipped so the type after them is what is recorded.
        If c.Peek() = "[" Then c.SkipGroup()
        If c.Peek() = "IMPLICIT" Then c.Pos += 1

        Dim w As String = c.Peek()

        If w = "SEQUENCE" Then
            c.Pos += 1
            If c.Peek() = "OF" Then
                c.Pos += 1
                t.SequenceOf = True
                ' For SEQUENCE OF, Base holds the row type name and SequenceOf marks the object as
                ' a table.
                If Not c.AtEnd Then t.Base = c.Next().Text
            Else
                ' A SEQUENCE type's body is skipped; IsSequence stops ParseBody from storing it as
                ' a textual convention.
                t.IsSequence = True
                If c.Peek() = "{" Then c.SkipGroup()
            End If
            Return t

        ElseIf w = "OCTET" AndAlso c.Peek(1) = "STRING" Then
            t.Base = "OCTET STRING"
            c.Pos += 2

        ElseIf w = "OBJECT" AndAlso c.Peek(1) = "IDENTIFIER" Then
            t.Base = "OBJECT IDENTIFIER"
            c.Pos += 2

        ElseIf w = "CHOICE" Then
            c.Pos += 1
            If c.Peek() = "{" Then c.SkipGroup()
            Return t

        ElseIf IsIdentifier(w) Then
            t.Base = w
            c.Pos += 1

        Else
            Return t
        End If

        ' Braces after a type hold named numbers, for INTEGER { up(1), down(2) } and for BITS
        ' alike.
        If c.Peek() = "{" Then t.Enums = ParseEnums(c)
        ' A constraint such as "(SIZE (0..255))" is skipped as one nested group; it does not
        ' change the stored type.
        If c.Peek() = "(" Then c.SkipGroup()

        Return t
    End Function

    ''' <summary>
    ''' Reads "{ name(value), … }" into a map from value to name. The value tokens are joined, so
    ''' "(-1)", tokenised as "-" and "1", is stored under "-1".
    ''' </summary>
    Private Shared Function ParseEnums(ByVal c As Cursor) As Dictionary(Of String, String)
        Dim enums As New Dictionary(Of String, String)(StringComparer.Ordinal)

        c.Pos += 1
        While Not c.AtEnd AndAlso c.Peek() <> "}"
            Dim name As String = c.Next().Text
            If c.Peek() = "(" Then
                c.Pos += 1
                Dim v As String = ""
                While Not c.AtEnd AndAlso c.Peek() <> ")"
                    v &= c.Next().Text
                End While
                c.Pos += 1
                ' The first name for a value wins, and an item without parentheses adds nothing.
                If v <> "" AndAlso Not enums.ContainsKey(v) Then enums(v) = name
            End If
            If c.Peek() = "," Then c.Pos += 1
        End While
        c.Pos += 1

        ' Nothing rather than an empty map is returned, so BaseTypeOf keeps looking further down
        ' the chain for an enumeration.
        If enums.Count > 0 Then Return enums
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads "{ … }" into a list of elements, turning name(number) into the single string
    ''' "name(number)" that OidFromValue reads back.
    ''' </summary>
    Private Shared Function ParseOidValue(ByVal c As Cursor) As List(Of String)
        Dim reference As New List(Of String)
        ' Without an opening brace the list stays empty and the definition can never resolve.
        If c.Peek() <> "{" Then Return reference

        c.Pos += 1
        While Not c.AtEnd AndAlso c.Peek() <> "}"
            Dim name As String = c.Next().Text
            If c.Peek() = "(" Then
                c.Pos += 1
                Dim number As String = ""
                While Not c.AtEnd AndAlso c.Peek() <> ")"
                    number &= c.Next().Text
                End While
                c.Pos += 1
                reference.Add(name & "(" & number & ")")
            Else
                reference.Add(name)
            End If
        End While
        ' Steps past the closing brace, so the cursor rests on whatever follows the value.
        c.Pos += 1

        Return reference
    End Function

    ''' <summary>
    ''' Per-file outcome of a load, turned into five report fields by SecureSNMPMibs. Modules is a
    ''' comma-joined list of module names.
    ''' </summary>
    Friend NotInheritable Class FileReport
        Friend File As String = ""
        Friend Modules As String = ""
        Friend Added As Integer
        Friend AlreadyKnown As Integer
        Friend Problems As New List(Of String)
    End Class

    ''' <summary>
    ''' A parsed type reference. Base is a base type or convention name, Enums is Nothing when no
    ''' named numbers were given, SequenceOf marks a table type, and IsSequence marks a row
    ''' structure.
    ''' </summary>
    Private NotInheritable Class TypeInfo
        Friend Base As String = ""
        Friend Enums As Dictionary(Of String, String)
        Friend SequenceOf As Boolean
        Friend IsSequence As Boolean
    End Class

    ''' <summary>
    ''' One definition from a module. OidValue holds the raw braced elements until Resolve sets Oid,
    ''' and Oid stays "" while unresolved.
    ''' </summary>
    Private NotInheritable Class Def
        Friend FileName As String = ""
        Friend ModuleName As String = ""
        Friend Name As String = ""
        Friend Macro As String = ""
        Friend OidValue As New List(Of String)
        Friend TrapEnterprise As String = ""
        Friend TrapNumber As String = ""
        Friend Syntax As TypeInfo
        Friend Access As String = ""
        Friend Units As String = ""
        Friend Description As String = ""
        Friend HasIndex As Boolean
        ''' <summary>
        ''' The resolved dotted OID. Resolve tests for "" to decide what still needs work, and a
        ''' value once set is never changed.
        ''' </summary>
        Friend Oid As String = ""
    End Class

    ''' <summary>
    ''' A parsed module. Imports maps each imported name to its source module, Tcs maps type names
    ''' to their syntax, and ByName indexes Defs by their first occurrence.
    ''' </summary>
    Private NotInheritable Class MibModule
        Friend FileName As String = ""
        Friend Name As String = ""
        Friend [Imports] As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Friend Defs As New List(Of Def)
        Friend Tcs As New Dictionary(Of String, TypeInfo)(StringComparer.Ordinal)
        Friend ByName As New Dictionary(Of String, Def)(StringComparer.Ordinal)
    End Class

    ''' <summary>
    ''' A read position in a token list. Peek returns "" past the end, so comparisons need no bound
    ''' checks.
    ''' </summary>
    Private NotInheritable Class Cursor
        Friend Toks As List(Of Tok)
        Friend Pos As Integer

        Friend ReadOnly Property AtEnd() As Boolean
            Get
                Return Pos >= Toks.Count
            End Get
        End Property

        Friend Function Peek(Optional ByVal ahead As Integer = 0) As String
            Dim i As Integer = Pos + ahead
            ' String tokens are returned with a leading ChrW(1), so a quoted "END" or "::=" never
            ' matches a keyword test.
            If i >= Toks.Count OrElse Toks(i).IsString Then
                Return If(i >= Toks.Count, "", ChrW(1) & Toks(i).Text)
            End If
            Return Toks(i).Text
        End Function

        ''' <summary>
        ''' Has no bound check of its own; reading past the end raises an exception, which ParseFile
        ''' catches and reports as parsing having stopped early.
        ''' </summary>
        Friend Function [Next]() As Tok
            Dim current As Tok = Toks(Pos)
            Pos += 1
            Return current
        End Function

        ''' <summary>
        ''' Skips a balanced group starting at the current token. If the current token is not "{",
        ''' "(" or "[", it just advances one.
        ''' </summary>
        Friend Sub SkipGroup()
            Dim open As String = Peek()
            Dim close As String = If(open = "{", "}", If(open = "(", ")",
                                  If(open = "[", "]", "")))
            If close = "" Then
                Pos += 1
                Return
            End If
            ' Counting nested openers makes "( SIZE ( 0..255 ) )" go to depth 1, 2, 1 and then 0,
            ' stopping right after the outer ")". An unbalanced group runs to the end of the
            ' tokens.
            Dim depth As Integer = 0
            While Not AtEnd
                Dim t As String = Peek()
                Pos += 1
                If t = open Then depth += 1
                If t = close Then
                    depth -= 1
                    If depth = 0 Then Exit While
                End If
            End While
        End Sub
    End Class

End Class
