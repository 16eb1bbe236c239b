Namespace oBIXCore

    '''<summary>The naming conventions for oBIX contracts and a set of convenience
    '''helpers, following oBIX 1.1 §3.10.</summary>
    '''<remarks>A contract is named with a two-part name, "prefix:Name" — "obix:..." for
    '''the standard contracts and "fenrevel:..." for vendor extensions. The standard contracts
    '''differ by version (see <see cref="Standard"/>). This class names
    '''contracts and understands the contract lists carried in an
    '''<see cref="ObixObject.Is"/> / <see cref="ObixObject.Of"/> space-separated list;
    '''it does not validate conformance, which is the server layers' concern.</remarks>
    Public NotInheritable Class ObixContracts

        '''<summary>The standard contract prefix, "obix".</summary>
        Public Const ObixPrefix As String = "obix:"

        '''<summary>The vendor-extension prefix, "fenrevel".</summary>
        Public Const FenrevelPrefix As String = "fenrevel:"

        '''<summary>The standard contract names, sorted. Each appears with the "obix:" prefix.</summary>
        Public Const About As String = "obix:About"
        Public Const AckAlarm As String = "obix:AckAlarm"
        Public Const AckAlarmIn As String = "obix:AckAlarmIn"
        Public Const AckAlarmOut As String = "obix:AckAlarmOut"
        Public Const Alarm As String = "obix:Alarm"
        Public Const AlarmFilter As String = "obix:AlarmFilter"
        Public Const AlarmQueryOut As String = "obix:AlarmQueryOut"
        Public Const AlarmSubject As String = "obix:AlarmSubject"
        Public Const BadUriErr As String = "obix:BadUriErr"
        Public Const BatchIn As String = "obix:BatchIn"
        Public Const BatchOut As String = "obix:BatchOut"
        Public Const Dimension As String = "obix:Dimension"
        Public Const History As String = "obix:History"
        Public Const HistoryAppendIn As String = "obix:HistoryAppendIn"
        Public Const HistoryAppendOut As String = "obix:HistoryAppendOut"
        Public Const HistoryCollectMode As String = "obix:HistoryCollectMode"
        Public Const HistoryFilter As String = "obix:HistoryFilter"
        Public Const HistoryQueryOut As String = "obix:HistoryQueryOut"
        Public Const HistoryRecord As String = "obix:HistoryRecord"
        Public Const HistoryRollupIn As String = "obix:HistoryRollupIn"
        Public Const HistoryRollupOut As String = "obix:HistoryRollupOut"
        Public Const HistoryRollupRecord As String = "obix:HistoryRollupRecord"
        Public Const Invoke As String = "obix:Invoke"
        Public Const Lobby As String = "obix:Lobby"
        Public Const Month As String = "obix:Month"
        Public Const Nil As String = "obix:Nil"
        Public Const PermissionErr As String = "obix:PermissionErr"
        Public Const Point As String = "obix:Point"
        Public Const PointAlarm As String = "obix:PointAlarm"
        Public Const Range As String = "obix:Range"
        Public Const Read As String = "obix:Read"
        Public Const StatefulAlarm As String = "obix:StatefulAlarm"
        Public Const Unit As String = "obix:Unit"
        Public Const UnsupportedErr As String = "obix:UnsupportedErr"
        Public Const Watch As String = "obix:Watch"
        Public Const WatchBufferPolicy As String = "obix:WatchBufferPolicy"
        Public Const WatchIn As String = "obix:WatchIn"
        Public Const WatchInItem As String = "obix:WatchInItem"
        Public Const WatchOut As String = "obix:WatchOut"
        Public Const WatchService As String = "obix:WatchService"
        Public Const Weekday As String = "obix:Weekday"
        Public Const WritablePoint As String = "obix:WritablePoint"
        Public Const Write As String = "obix:Write"
        Public Const WritePointIn As String = "obix:WritePointIn"
        Public Const FenrevelAlarmFilter As String = "fenrevel:AlarmFilter"

        'The standard contract names, per version. Version 1.1 is a superset of
        '1.0: it adds the history append and collect-mode contracts and the watch buffer
        'policy. The version 1.0 list is derived once from the version 1.1 list.
        Private Shared ReadOnly Standard11 As IReadOnlyList(Of String) =
            Array.AsReadOnly(New String() {Lobby, About, BatchIn, BatchOut, Read, Write,
                Invoke, BadUriErr, UnsupportedErr, PermissionErr, Nil, Range, Weekday, Month,
                Dimension, Unit, WatchService, Watch, WatchBufferPolicy, WatchIn, WatchInItem,
                WatchOut, Point, WritablePoint, WritePointIn, History, HistoryCollectMode,
                HistoryFilter, HistoryQueryOut, HistoryRecord, HistoryRollupIn, HistoryRollupOut,
                HistoryRollupRecord, HistoryAppendIn, HistoryAppendOut, Alarm, StatefulAlarm,
                AckAlarm, AckAlarmIn, AckAlarmOut, PointAlarm, AlarmSubject, AlarmFilter,
                AlarmQueryOut})

        ''' <summary>
        ''' Standard10 is built from Standard11, so Standard11 must stay declared above it; shared
        ''' fields initialize in text order, and Standard10 would otherwise see Nothing and throw.
        ''' Except keeps Standard11's order and drops the four 1.1-only names.
        ''' </summary>
        Private Shared ReadOnly Standard10 As IReadOnlyList(Of String) =
            Array.AsReadOnly(Standard11.Except(New String() {
                HistoryAppendIn, HistoryAppendOut, HistoryCollectMode, WatchBufferPolicy}).ToArray())

        ''' <summary>
        ''' These sets are filled from the lists, so they must follow them. Matching is ordinal and
        ''' case-sensitive, so "obix:lobby" is not a standard name.
        ''' </summary>
        Private Shared ReadOnly Set11 As New HashSet(Of String)(Standard11, StringComparer.Ordinal)
        Private Shared ReadOnly Set10 As New HashSet(Of String)(Standard10, StringComparer.Ordinal)

        'The vendor extensions carried by this implementation.
        Private Shared ReadOnly Extensions As IReadOnlyList(Of String) =
            Array.AsReadOnly(New String() {FenrevelAlarmFilter})

        'IReadOnlyList(Of T) exposes no empty singleton, so an empty list is allocated
        'once here rather than per call.
        Private Shared ReadOnly NoContracts As IReadOnlyList(Of String) =
            Array.AsReadOnly(Array.Empty(Of String)())

        ''' <summary>
        ''' Runs of separators are collapsed by RemoveEmptyEntries, so "obix:Point \t
        ''' obix:WritablePoint" yields two entries.
        ''' </summary>
        Private Shared ReadOnly ListSeparators As Char() =
            New Char() {" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr}

        ''' <summary>
        ''' The class holds only shared members and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        '''<summary>The standard contract names for <paramref name="version"/>, with the
        '''"obix:" prefix. Version 1.1 adds the history append and collect-mode contracts
        '''and the watch buffer policy to version 1.0.</summary>
        Public Shared Function Standard(version As ObixVersion) As IReadOnlyList(Of String)
            ' Any version other than V1_0 gets the 1.1 list.
            Return If(version = ObixVersion.V1_0, Standard10, Standard11)
        End Function

        '''<summary>The vendor-extension contract names, with the "fenrevel:" prefix.</summary>
        Public Shared Function FenrevelExtensions() As IReadOnlyList(Of String)
            ' Callers share this one read-only wrapper and cannot change it.
            Return Extensions
        End Function

        '''<summary>Splits a space-separated list of contract names into its entries, for
        '''an <see cref="ObixObject.Is"/> or <see cref="ObixObject.Of"/> list. Null or
        '''empty input yields an empty list.</summary>
        Public Shared Function ParseList(text As String) As IReadOnlyList(Of String)
            If String.IsNullOrEmpty(text) Then Return NoContracts
            Dim parts As String() = text.Split(ListSeparators, StringSplitOptions.RemoveEmptyEntries)
            ' Whitespace-only text such as " \t " splits to nothing and returns the shared empty
            ' list.
            Return If(parts.Length = 0, NoContracts, Array.AsReadOnly(parts))
        End Function

        '''<summary>Joins contract names into a space-separated list for an
        '''<see cref="ObixObject.Is"/> or <see cref="ObixObject.Of"/> list. Returns
        '''Nothing for an empty sequence.</summary>
        Public Shared Function FormatList(contracts As IEnumerable(Of String)) As String
            ArgumentNullException.ThrowIfNull(contracts)
            Dim list As String = String.Join(" ", contracts)
            ' An empty result becomes Nothing, so an empty list is omitted rather than written as
            ' "". For example, {"obix:Point", "obix:History"} gives "obix:Point obix:History".
            Return If(list.Length = 0, Nothing, list)
        End Function

        '''<summary>True when <paramref name="obj"/> lists <paramref name="contract"/> in its
        '''<see cref="ObixObject.Is"/>. A null contract is never implemented.</summary>
        Public Shared Function [Implements](obj As ObixObject, contract As String) As Boolean
            ArgumentNullException.ThrowIfNull(obj)
            If contract Is Nothing Then Return False

            For Each member In obj.Is
                ' The match is exact and ordinal, so a name without its "obix:" prefix does not
                ' match.
                If String.Equals(member, contract, StringComparison.Ordinal) Then Return True
            Next member
            Return False
        End Function

        '''<summary>True when <paramref name="contract"/> is a standard contract name of
        '''<paramref name="version"/>. Vendor extensions and unrecognized names are not standard.</summary>
        Public Shared Function IsStandard(contract As String, version As ObixVersion) As Boolean
            If contract Is Nothing Then Return False
            ' This uses the same version rule as Standard: only V1_0 selects the 1.0 set.
            Dim [set] As HashSet(Of String) = If(version = ObixVersion.V1_0, Set10, Set11)
            Return [set].Contains(contract)
        End Function

        '''<summary>True when <paramref name="obj"/> is a null: either it lists the Nil
        '''contract in its <see cref="ObixObject.Is"/>, or it is an element with its
        '''<see cref="ObixObject.IsNull"/> flag set and no contracts.</summary>
        Public Shared Function IsNil(obj As ObixObject) As Boolean
            ArgumentNullException.ThrowIfNull(obj)
            If [Implements](obj, Nil) Then Return True
            ' The null flag counts only on a plain Obj with no contracts. Any other object is nil
            ' only if it lists obix:Nil.
            Return obj.Kind = ObixKind.Obj AndAlso obj.IsNull AndAlso obj.Is.Count = 0
        End Function

    End Class

End Namespace
