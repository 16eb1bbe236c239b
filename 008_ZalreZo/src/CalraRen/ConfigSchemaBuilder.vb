' Turns a configuration category name into a ConfigSchema for a client. The category's default
' properties become field descriptors, and optional overview blocks are read from a JSON help
' file. Build drives the flow: GetPropertyList supplies the ClassProperty list, GetOverview reads
' the features section (and, for Drivers, the drivers section), and Project converts each usable
' property. The help file is parsed once and cached in module-level fields under a lock, and is
' reloaded only when its last-write time changes. Project relies on small helpers to turn .NET
' types, enum defaults, delayed-enum triplets and binding expressions into strings.
Imports BrateRa
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json.Linq

Namespace CalraRen
Partial Public Class SchemaHelp
    Public Property summary As String
    Public Property detail As String
    Public Property example As String
    Public Property related As List(Of String)
    Public Property docKey As String
    Public Property sinceVersion As String
End Class

Public Module ConfigSchemaBuilder

    ''' <summary>
    ''' Cached parse of the help file, shared by every caller; it stays Nothing until the first
    ''' successful load.
    ''' </summary>
    Private m_helpContent As JObject = Nothing
    ''' <summary>
    ''' UTC last-write time of the file that produced m_helpContent; each read compares against it
    ''' to detect edits.
    ''' </summary>
    Private m_helpContentMTime As DateTime = DateTime.MinValue
    Private ReadOnly m_helpLock As New Object

    ''' <summary>
    ''' Returns Nothing only when there are no properties and neither overview was found, so a
    ''' category with only help text still yields a schema with an empty field list; driverType is
    ''' used only when configType is "Drivers".
    ''' </summary>
    Public Function Build(ByVal configType As String, Optional driverType As String = "") As ConfigSchema
        Dim props As List(Of ClassProperty) = GetPropertyList(configType)
        Dim overview As OverviewBlock = GetOverview("features", configType)
        Dim driverOverview As OverviewBlock = Nothing

        If configType = "Drivers" AndAlso Not String.IsNullOrEmpty(driverType) Then
            driverOverview = GetOverview("drivers", driverType)
        End If

        If props Is Nothing AndAlso overview Is Nothing AndAlso driverOverview Is Nothing Then
            Return Nothing
        End If

        Dim s As New ConfigSchema() With {
                    .configType = configType,
                    .overview = overview,
                    .driverOverview = driverOverview
                }

        If Not props Is Nothing Then
            For Each p As ClassProperty In props
                ' Properties with an empty name or a name beginning with "<" are left out of
                ' fields.
                If Not String.IsNullOrEmpty(p.PropName) AndAlso Not p.PropName.StartsWith("<") Then
                    s.fields.Add(Project(p))
                End If
            Next
        End If

        Return s
    End Function

    Private Function HelpContentPath() As String
        ' The help file is located beneath the directory of the executing assembly, under
        ' webapps/config/help.
        Dim binDir As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Dim parentDir As String = ""
        Return IO.Path.Combine(binDir, parentDir & "webapps", "config", "help", "config-help.json")
    End Function

    Private Function HelpContent() As JObject
        Try
            Dim path As String = HelpContentPath()

            If Not File.Exists(path) Then
                Return Nothing
            End If

            ' The timestamp is read before the lock is taken; any change from the cached time
            ' forces a re-parse.
            Dim mtime As DateTime = File.GetLastWriteTimeUtc(path)

            SyncLock m_helpLock
                If m_helpContent Is Nothing OrElse mtime <> m_helpContentMTime Then
                    ' If parsing throws, neither field is assigned, so the old cache and time
                    ' remain and the next call tries again, while the Catch below returns Nothing
                    ' for this call.
                    m_helpContent = JObject.Parse(File.ReadAllText(path))
                    m_helpContentMTime = mtime
                End If

                Return m_helpContent
            End SyncLock

        Catch
            ' Read errors and malformed JSON end here, so callers see them exactly as they see a
            ' missing file.
            Return Nothing
        End Try
    End Function

    Private Function ParseSteps(arr As JArray) As List(Of OverviewStep)
        ' A missing array yields Nothing rather than an empty list, so absent steps stay unset in
        ' the OverviewBlock.
        If arr Is Nothing Then
            Return Nothing
        End If

        Dim steps As New List(Of OverviewStep)

        For Each tok As JToken In arr
            If TypeOf tok Is JObject Then
                Dim obj As JObject = CType(tok, JObject)
                steps.Add(New OverviewStep() With {
                    .title = If(obj("title") Is Nothing, Nothing, obj("title").ToString()),
                    .detail = If(obj("detail") Is Nothing, Nothing, obj("detail").ToString()),
                    .section = If(obj("section") Is Nothing, Nothing, obj("section").ToString())
                    })
            Else
                ' Entries that are not objects, such as plain strings, become a step holding only
                ' a title: ["Open settings"] gives one step titled "Open settings".
                steps.Add(New OverviewStep() With {
                    .title = tok.ToString()
                    })
            End If
        Next

        Return steps
    End Function

    Private Function GetOverview(ByVal section As String, ByVal key As String) As OverviewBlock
        Dim doc As JObject = HelpContent()
        If doc Is Nothing Then Return Nothing

        ' The entry is found at doc(section)(key); if either level is missing or is not an object,
        ' the result is Nothing.
        Dim sectionObj As JObject = TryCast(doc(section), JObject)
        If sectionObj Is Nothing Then Return Nothing

        Dim entry As JObject = TryCast(sectionObj(key), JObject)
        If entry Is Nothing Then Return Nothing

        Dim block As New OverviewBlock() With {
            .summary = If(entry("summary") Is Nothing, Nothing, entry("summary").ToString()),
            .docKey = If(entry("docKey") Is Nothing, Nothing, entry("docKey").ToString()),
            .steps = ParseSteps(TryCast(entry("steps"), JArray)),
            .nextSteps = ParseSteps(TryCast(entry("nextSteps"), JArray))
        }

        Dim gotchasArr As JArray = TryCast(entry("gotchas"), JArray)
        ' gotchas stays Nothing when the entry has none; each token is converted with ToString, so
        ' non-string entries arrive as their JSON text.
        If Not gotchasArr Is Nothing Then
            block.gotchas = New List(Of String)
            For Each tok As JToken In gotchasArr
                block.gotchas.Add(tok.ToString())
            Next
        End If

        Return block
    End Function

    Private Function Project(p As ClassProperty) As SchemaField
        Dim isEnum As Boolean = Not p.PropType Is Nothing AndAlso p.PropType.IsEnum
        ' A property whose type is named "Enumerable" is treated as a delayed enum, whose options
        ' and selection come from PropValue rather than from an enum type.
        Dim isDelayedEnum As Boolean = Not p.PropType Is Nothing AndAlso p.PropType.Name = "Enumerable"

        Dim enumOptions As List(Of String) = Nothing
        Dim delayedSelected As String = Nothing

        If isDelayedEnum Then
            ParseDelayedEnum(p.PropValue, enumOptions, delayedSelected)
        End If

        Dim f As New SchemaField() With {
            .name = p.PropName,
            .label = p.PropDescription,
            .type = If(isDelayedEnum, "enum", TypeToName(p.PropType)),
            .inputType = CInt(p.PropInputType),
            .default = If(isDelayedEnum, delayedSelected, DefaultOf(p, isEnum)),
            .units = NullIfEmpty(p.PropUnits),
            .binding = NullIfEmpty(p.PropBinding),
            .visibleWhen = ParseVisibleWhen(p.PropBinding)
        }

        ' range is set when either bound exists, and the missing bound stays null.
        If p.MinValue.HasValue OrElse p.MaxValue.HasValue Then
            f.range = New SchemaRange() With {.min = p.MinValue, .max = p.MaxValue}
        End If

        If isEnum Then
            f.enumOptions = New List(Of String)(System.Enum.GetNames(p.PropType))
        ElseIf isDelayedEnum AndAlso Not enumOptions Is Nothing Then
            f.enumOptions = enumOptions
        End If

        ' Unspecified leaves applyTiming null; Immediate maps to "immediate" and every other value
        ' maps to "restart".
        If p.ApplyTiming <> ClassProperty.eApplyTiming.Unspecified Then
            f.applyTiming = If(p.ApplyTiming = ClassProperty.eApplyTiming.Immediate, "immediate", "restart")
        End If

        f.help = New SchemaHelp() With {
                    .summary = NullIfEmpty(p.PropHelp),
                    .detail = NullIfEmpty(p.HelpDetail),
                    .example = NullIfEmpty(p.HelpExample),
                    .related = If(Not p.RelatedNames Is Nothing AndAlso p.RelatedNames.Count > 0, p.RelatedNames, Nothing),
                    .docKey = NullIfEmpty(p.DocKey),
                    .sinceVersion = NullIfEmpty(p.SinceVersion)
                }

        Return f
    End Function

    Private Function DefaultOf(p As ClassProperty, isEnum As Boolean) As Object
        If p.PropValue Is Nothing Then
            Return Nothing
        End If

        ' Enum defaults are reported by member name; if GetName throws, the raw value is returned
        ' instead.
        If isEnum Then
            Try
                Return System.Enum.GetName(p.PropType, p.PropValue)
            Catch
                Return p.PropValue
            End Try
        End If

        Return p.PropValue
    End Function

    Private Sub ParseDelayedEnum(val As Object, ByRef options As List(Of String), ByRef selected As String)
        options = New List(Of String)
        selected = Nothing

        ' Expects a flat string array in groups of three: an element not read here, a display
        ' text, and "1" for the selected entry. For {"a","Low","0","b","High","1"} the options are
        ' Low and High and the selection is High; a later "1" overrides an earlier one.
        Dim arr As String() = TryCast(val, String())

        ' A null or non-array value leaves an empty option list and no selection.
        If arr Is Nothing Then
            Return
        End If

        ' Stopping at Length - 3 drops a trailing incomplete group, so a 7-element array yields
        ' two options.
        For i = 0 To arr.Length - 3 Step 3
            Dim display As String = arr(i + 1)
            options.Add(display)
            If arr(i + 2) = "1" Then
                selected = display
            End If
        Next
    End Sub

    Private Function NullIfEmpty(s As String) As String
        If String.IsNullOrEmpty(s) Then
            Return Nothing
        End If
        Return s
    End Function

    Private Function TypeToName(t As Type) As String
        If t Is Nothing Then
            Return "none"
        End If

        If t.IsEnum Then
            Return "enum"
        ElseIf t Is GetType(Boolean) Then
            Return "bool"
        ElseIf t Is GetType(String) Then
            Return "string"
        ElseIf t Is GetType(Integer) OrElse
               t Is GetType(Short) OrElse
               t Is GetType(UInteger) OrElse
               t Is GetType(UInt16) OrElse
               t Is GetType(Byte) Then
            Return "int"
        ElseIf t Is GetType(Double) Then
            Return "double"
        ElseIf t Is GetType(DateTime) Then
            Return "date"
        ElseIf t Is GetType(String()) Then
            Return "stringArray"
        End If

        ' Types not listed fall back to the CLR name; for example, Long gives "Int64" and Single
        ' gives "Single".
        Return t.Name
    End Function

    Private Function ParseVisibleWhen(binding As String) As String
        If String.IsNullOrEmpty(binding) Then
            Return Nothing
        End If

        ' The visibility condition is whatever follows the first comma of the binding; a binding
        ' with no comma has no condition.
        Dim idx As Integer = binding.IndexOf(","c)
        If idx < 0 Then
            Return Nothing
        End If

        Dim expr As String = binding.Substring(idx + 1).Trim()

        If expr = "" Then
            Return Nothing
        End If

        ' Compound expressions containing &, | or parentheses are not translated and give Nothing.
        If expr.IndexOfAny({"&"c, "|"c, "("c, ")"c}) >= 0 Then
            Return Nothing
        End If

        Dim negated As Boolean = expr.StartsWith("!")
        If negated Then
            expr = expr.Substring(1).Trim()
        End If

        Dim dot As Integer = expr.IndexOf("."c)
        If dot < 0 Then
            Return Humanize(expr)
        End If

        Dim controlName As String = expr.Substring(0, dot)
        Dim propName As String = expr.Substring(dot + 1)

        ' A dotted expression splits into a control and a property: "chkLog.IsChecked" gives
        ' "chkLog is on", and "!chkLog.IsChecked" gives "chkLog is off".
        If String.Equals(propName, "IsChecked", StringComparison.Ordinal) Then
            Return controlName & If(negated, " is off", " is on")
        End If

        ' Any other property reads as a comparison: "cboMode.Fast_Mode" gives "cboMode = Fast
        ' Mode", and with a leading ! it gives "cboMode is not Fast Mode".
        Return controlName & If(negated, " is not ", " = ") & Humanize(propName)
    End Function

    Private Function Humanize(s As String) As String
        If String.IsNullOrEmpty(s) Then
            Return s
        End If
        ' "_x_" is replaced first so it becomes a single space; with the underscore pass first,
        ' "A_x_B" would become "A x B" instead of "A B".
        Return s.Replace("_x_", " ").Replace("_"c, " "c)
    End Function

    Private Function GetPropertyList(ByVal configType As String) As List(Of ClassProperty)
        ' A new ClassOASProperties is created on every call.
        Dim props As New ClassOASProperties
        ' configType is matched against these literal labels; any other value gives Nothing, which
        ' Build treats as having no fields.
        Select Case configType
            Case "Options"
                Return props.GetDefaultOptionsConfig
            Case "Data Logging"
                Return props.GetDefaultDataLoggingConfig(False)
            Case "Alarm Logging"
                Return props.GetDefaultAlarmLoggingConfig
            Case "Alarm Notification"
                Return props.GetDefaultAlarmNotificationConfig
            Case "Alarm And Event OPC Servers"
                Return props.GetDefaultAlarmAndEventsConfig
            Case "Reports"
                Return props.GetDefaultReportsConfig
            Case "Recipes"
                Return props.GetDefaultRecipesConfig
            Case "Data Route"
                Return props.GetDefaultDataRouteConfig
            Case "Live Data Cloud Servers"
                Return props.GetDefaultLiveDataCloudServersConfig
            Case "UDP Broadcast"
                Return props.GetDefaultUDPBroadcastConfig
            Case "UDP Receive"
                Return props.GetDefaultUDPReceiveConfig
            Case "System Status"
                Return props.GetDefaultSystemStatusConfig
            Case "Security"
                ' Security, Users and Drivers receive the running version number; Data Logging is
                ' called with False.
                Return props.GetDefaultSecurityConfig(OASVersion.VersionNumber)
            Case "Users"
                Return props.GetDefaultUsersConfig(OASVersion.VersionNumber)
            Case "License"
                Return props.GetDefaultLicenseConfig
            Case "Drivers"
                Return props.GetDefaultDriversConfig(OASVersion.VersionNumber)
            Case Else
                Return Nothing
        End Select
    End Function
End Module
End Namespace
