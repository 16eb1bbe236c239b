Namespace oBIXServer

''' <summary>
''' The runtime data for one OAS tag, as read from the engine's property rows. The
''' tag's identity is set at construction; the other parameters are filled in after it.
''' </summary>
Friend NotInheritable Class ObixServerPointInfo
    Private _Details As ObixServerTagInfo
    Private _LimitSettings As New Dictionary(Of String, ObixServerLimitInfo)(StringComparer.Ordinal)
    ''' <summary>
    ''' The names of the columns a point read names, in read order; the values along a
    ''' row line up with these. It is built once.
    ''' </summary>
    Private Shared _Columns As String() = ColumnsOf()

    ''' <summary>The names of the columns a point read names, in read order.</summary>
    Friend Shared ReadOnly Property Columns As String()
        Get
            ' This is the shared array itself, so callers must not write into it, or every later
            ' read sees the change.
            Return _Columns
        End Get
    End Property

    ''' <summary>
    ''' Built once when the class is first used, so the list follows ObixServerPoints.Limits as it
    ''' stands then. The fixed columns come first, then four per limit in limit order; with 4 limits
    ''' that is 15 + 16 = 31 names.
    ''' </summary>
    Private Shared Function ColumnsOf() As String()
        Dim names As New List(Of String) From {
            "Tag",
            "Value - Data Type",
            "Value - Desc",
            "Value - Read Only Value",
            "Value - OPC Enumerated",
            "Value - Units",
            "Value - High Range",
            "Value - Low Range",
            "Value - OPC Enumerated Values",
            "Value - Source",
            "Value - Driver Interface",
            "Value - Driver Interface Enable Comm",
            "Value - Driver Interface Enable Comm Tag",
            "Value - OPC Enable Comm",
            "Value - OPC Enable Comm Tag"
        }
        ' These four suffixes must match the names FromRow reads, or the read returns no value for
        ' that limit column.
        For Each limit As String In ObixServerPoints.Limits
            Dim parameter As String = ObixServerPoints.ParameterOf(limit)
            names.Add(parameter & " - Value")
            names.Add(parameter & " - Alarm Enable")
            names.Add(parameter & " - Alarm Enable With Tag")
            names.Add(parameter & " - Read Only Value")
        Next
        Return names.ToArray()
    End Function

    ''' <param name="details">The tag's identity, which must not be Nothing.</param>
    Friend Sub New(details As ObixServerTagInfo)
        ' A point is never built without an identity, so Details is never Nothing.
        ArgumentNullException.ThrowIfNull(details, NameOf(details))
        _Details = details
    End Sub

    ''' <summary>The tag's identity.</summary>
    Friend ReadOnly Property Details As ObixServerTagInfo
        Get
            Return _Details
        End Get
    End Property

    '----------------------------------------------------------------------------------------------------
    ' The parameters the point reads beyond its type and description.

    ''' <summary>The tag's engineering units; empty when the tag carries none.</summary>
    Friend Property Units As String = ""

    ''' <summary>The tag's high engineering units; Nothing when the tag carries none.</summary>
    Friend Property HighRange As Double?

    ''' <summary>The tag's low engineering units; Nothing when the tag carries none.</summary>
    Friend Property LowRange As Double?

    ''' <summary>The tag's enumeration texts; empty when the tag carries none.</summary>
    Friend Property EnumTexts As IReadOnlyList(Of String) = {}

    '----------------------------------------------------------------------------------------------------
    ' The write-back parameters of the tag's value.

    ''' <summary>What drives the tag: a parameter's source, or blank for a tag with no driver.</summary>
    Friend Property Source As String = ""

    ''' <summary>The name of the driver interface that drives a driver-interface source.</summary>
    Friend Property DriverInterface As String = ""

    ''' <summary>True when the tag gates its driver-interface write-back on a communication enable.</summary>
    Friend Property DriverEnableComm As Boolean

    ''' <summary>The communication-enable tag a driver-interface write-back waits on.</summary>
    Friend Property DriverEnableCommTag As String = ""

    ''' <summary>True when the tag gates its OPC write-back on a communication enable.</summary>
    Friend Property OpcEnableComm As Boolean

    ''' <summary>The communication-enable tag an OPC write-back waits on.</summary>
    Friend Property OpcEnableCommTag As String = ""

    '----------------------------------------------------------------------------------------------------
    ' Each limit the tag carries. A limit without an entry presents as the hidden default.

    ''' <summary>
    ''' Each limit the tag carries, keyed by limit name; a limit that is not shown is
    ''' represented by an absent entry.
    ''' </summary>
    Friend ReadOnly Property LimitSettings As Dictionary(Of String, ObixServerLimitInfo)
        Get
            Return _LimitSettings
        End Get
    End Property

    ''' <summary>
    ''' The setting a limit carries, or the hidden default for a limit that has no entry.
    ''' </summary>
    ''' <param name="limit">A limit name.</param>
    ''' <returns>The limit's setting, or the hidden default.</returns>
    Friend Function LimitOf(limit As String) As ObixServerLimitInfo
        Dim setting As ObixServerLimitInfo = Nothing

        ' TryGetValue throws on a Nothing key, so a Nothing name is checked first. A stored
        ' Nothing setting also falls back to Hidden.
        If limit IsNot Nothing AndAlso LimitSettings.TryGetValue(limit, setting) AndAlso setting IsNot Nothing Then
            Return setting
        Else
            Return ObixServerLimitInfo.Hidden
        End If
    End Function

    '----------------------------------------------------------------------------------------------------
    ' The source the point's value arrives by. An OPC item is its own source; a name that
    ' is a parameter source type is a driver source only when that type is a driver
    ' interface source; any other name is a driver interface; and a blank source, or
    ' "System", is no driver source.

    ''' <summary>True when a write of the value arrives through a driver.</summary>
    Friend ReadOnly Property IsDriverSource As Boolean
        Get
            If Source.Length = 0 OrElse Source = "System" Then
                Return False
            End If

            Dim parameterSource As ClassParameter.ParameterSourceType
            ' TryParse with ignoreCase False accepts only an exact-case name, but it also accepts
            ' digits and comma lists.
            If [Enum].TryParse(Source, False, parameterSource) Then
                ' This rejects numbers and combined values: a Source of "1" parses but does not
                ' round-trip, so it is no driver source.
                If Not [Enum].IsDefined(parameterSource) OrElse parameterSource.ToString() <> Source Then
                    Return False
                End If
                Return ClassParameter.IsDriverInterfaceSource(parameterSource)
            Else
                ' Any other text, including a source type name in the wrong case, is taken as a
                ' driver interface name.
                Return True
            End If
        End Get
    End Property

    ''' <summary>True when a write is routed through an OPC item.</summary>
    Friend ReadOnly Property IsOpcSource As Boolean
        Get
            Return Source = ClassParameter.ParameterSourceType.OPCItem.ToString()
        End Get
    End Property

    ''' <summary>
    ''' The name of the communication-enable tag a write of the value waits on, or the
    ''' empty name when the source carries no enable-comm tag. A source takes the tag
    ''' only when its toggle is on.
    ''' </summary>
    Friend ReadOnly Property EnableCommTag As String
        Get
            ' When both kinds apply, the OPC setting wins. With its toggle off a source gives the
            ' empty name even if a tag name is filled in.
            If IsOpcSource AndAlso OpcEnableComm Then
                Return OpcEnableCommTag.Trim()
            ElseIf IsDriverSource AndAlso DriverEnableComm Then
                Return DriverEnableCommTag.Trim()
            Else
                Return ""
            End If
        End Get
    End Property

    '----------------------------------------------------------------------------------------------------
    ' Points read from the engine's property rows.

    ''' <summary>
    ''' The point one full tag name reads as, or Nothing for a full name the read gives
    ''' no row.
    ''' </summary>
    ''' <param name="result">The engine's result.</param>
    ''' <param name="fullName">The full tag name to find.</param>
    ''' <returns>The point, or Nothing.</returns>
    Friend Shared Function FromEngine(result As Object(), fullName As String) As ObixServerPointInfo
        ' Each call parses the whole result; to look up many names, AllFromEngine parses it once.
        Dim read As ObixServerPropertyRows = ObixServerPropertyRows.FromEngine(result)

        For Each row In read.Rows
            ' The first row with the name wins, the same rule AllFromEngine keeps for repeats.
            If row.Key = fullName Then
                Return FromRow(read, row.Value)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Every point the read names, keyed by each tag's full name. A repeated tag name
    ''' keeps its first point.
    ''' </summary>
    ''' <param name="result">The engine's result.</param>
    ''' <returns>The points, keyed by full tag name.</returns>
    Friend Shared Function AllFromEngine(result As Object()) As IReadOnlyDictionary(Of String, ObixServerPointInfo)
        Dim read As ObixServerPropertyRows = ObixServerPropertyRows.FromEngine(result)
        Dim points As New Dictionary(Of String, ObixServerPointInfo)(StringComparer.Ordinal)

        For Each row In read.Rows
            ' Rows with no name are skipped. Keys are ordinal, so names that differ only in case
            ' are separate points.
            If row.Key IsNot Nothing AndAlso Not points.ContainsKey(row.Key) Then
                points(row.Key) = FromRow(read, row.Value)
            End If
        Next

        Return points
    End Function

    ''' <summary>One point, from one row of a property read.</summary>
    Private Shared Function FromRow(read As ObixServerPropertyRows, row As Object()) As ObixServerPointInfo
        ' The argument order is data type, description, read-only, enumerated.
        Dim identity As New ObixServerTagInfo(ObixServerPropertyRows.TextOf(read.ValueOf(row, "Value - Data Type")), ObixServerPropertyRows.TextOf(read.ValueOf(row, "Value - Desc")), ObixServerPropertyRows.BoolOf(read.ValueOf(row, "Value - Read Only Value")), ObixServerPropertyRows.BoolOf(read.ValueOf(row, "Value - OPC Enumerated")))
        Dim point As New ObixServerPointInfo(identity) With {
            .Units = ObixServerPropertyRows.TextOf(read.ValueOf(row, "Value - Units")),
            .HighRange = ObixServerPropertyRows.NumberOf(read.ValueOf(row, "Value - High Range")),
            .LowRange = ObixServerPropertyRows.NumberOf(read.ValueOf(row, "Value - Low Range")),
            .EnumTexts = ObixServerPropertyRows.TextsOf(read.ValueOf(row, "Value - OPC Enumerated Values")),
            .Source = ObixServerPropertyRows.TextOf(read.ValueOf(row, "Value - Source")),
            .DriverInterface = ObixServerPropertyRows.TextOf(read.ValueOf(row, "Value - Driver Interface")),
            .DriverEnableComm = ObixServerPropertyRows.BoolOf(read.ValueOf(row, "Value - Driver Interface Enable Comm")),
            .DriverEnableCommTag = ObixServerPropertyRows.TextOf(read.ValueOf(row, "Value - Driver Interface Enable Comm Tag")),
            .OpcEnableComm = ObixServerPropertyRows.BoolOf(read.ValueOf(row, "Value - OPC Enable Comm")),
            .OpcEnableCommTag = ObixServerPropertyRows.TextOf(read.ValueOf(row, "Value - OPC Enable Comm Tag"))
        }
        For Each limit In ObixServerPoints.Limits
            Dim parameter As String = ObixServerPoints.ParameterOf(limit)
            ' A limit is shown when either alarm enable is on.
            Dim shown As Boolean = ObixServerPropertyRows.BoolOf(read.ValueOf(row, parameter & " - Alarm Enable")) _
                OrElse ObixServerPropertyRows.BoolOf(read.ValueOf(row, parameter & " - Alarm Enable With Tag"))
            ' Every limit in Limits gets an entry, hidden or not, so LimitOf falls back to Hidden
            ' only for other names. The value is kept as the engine gave it.
            point.LimitSettings(limit) = New ObixServerLimitInfo(read.ValueOf(row, parameter & " - Value"), shown, ObixServerPropertyRows.BoolOf(read.ValueOf(row, parameter & " - Read Only Value")))
        Next
        Return point
    End Function
End Class

''' <summary>
''' The runtime data for one limit setting: the value, whether the limit is shown,
''' and whether the value is read-only. It is immutable.
''' </summary>
Friend NotInheritable Class ObixServerLimitInfo
    Private _Value As Object
    Private _Shown As Boolean
    Private _IsReadOnly As Boolean
    ''' <summary>
    ''' One instance serves every absent limit, which works only because the class cannot change
    ''' after construction.
    ''' </summary>
    Private Shared _Hidden As New ObixServerLimitInfo(Nothing, False, False)

    ''' <param name="value">The limit's setting.</param>
    ''' <param name="shown">Whether the limit is exposed.</param>
    ''' <param name="isReadOnly">Whether the setting is read-only.</param>
    Friend Sub New(value As Object, shown As Boolean, isReadOnly As Boolean)
        _Value = value
        _Shown = shown
        _IsReadOnly = isReadOnly
    End Sub

    ''' <summary>The limit's setting, which a hidden limit carries as Nothing.</summary>
    Friend ReadOnly Property Value As Object
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>True when the limit is exposed.</summary>
    Friend ReadOnly Property Shown As Boolean
        Get
            Return _Shown
        End Get
    End Property

    ''' <summary>True when the limit's setting is read-only.</summary>
    Friend ReadOnly Property IsReadOnly As Boolean
        Get
            Return _IsReadOnly
        End Get
    End Property

    ''' <summary>The hidden default: a limit that is not shown and carries no value.</summary>
    Friend Shared ReadOnly Property Hidden As ObixServerLimitInfo
        Get
            Return _Hidden
        End Get
    End Property
End Class

End Namespace
