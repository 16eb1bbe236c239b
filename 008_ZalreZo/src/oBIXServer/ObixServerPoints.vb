Imports System.Globalization
Imports ZalreZo.oBIXCore

Namespace oBIXServer

    ''' <summary>
    '''   Builds one oBIX <b>point</b>, the shape an oBIX client sees for a
    '''   single tag. The point carries:
    '''   <list type="bullet">
    '''     <item>its current value: val for a scalar point, a child list for an array;</item>
    '''     <item>its unit, its range and its limits;</item>
    '''     <item>a range URI (enum points) and a write operation.</item>
    '''   </list>
    '''   The same class serves an enum point's range operation.
    '''
    '''   <para>
    '''   One batched read fetches the value, every limit's alarm
    '''   active/acknowledged pair and the enable item together. The status
    '''   follows this order: disabled, down, fault, unackedAlarm, alarm,
    '''   unacked, ok.
    '''   </para>
    ''' </summary>
    Friend NotInheritable Class ObixServerPoints

        ''' <summary>The range operation segment on a point's href (enum points).</summary>
        Friend Const RangeSegment As String = "range"

        ''' <summary>The write-point operation segment.</summary>
        Friend Const WritePointSegment As String = "writePoint"

        ''' <summary>Child name carrying the engineering unit.</summary>
        Friend Const UnitsChild As String = "oas_units"

        ''' <summary><c>oas_timestamp</c>: child carrying a point's timestamp.</summary>
        Friend Const TimestampChild As String = "oas_timestamp"

        ''' <summary><c>description</c>: the child carrying the tag's description.</summary>
        Friend Const DescriptionChild As String = "description"

        ''' <summary>
        ''' The class holds only shared members and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

#Region " Limit layout "

        ''' <summary>The point limits, in the order they are read and shown.</summary>
        Friend Shared ReadOnly Property Limits As String() = {"HighHigh", "High", "Low", "LowLow", "Digital", "ROC"}

        ''' <summary>The child names of the limits, parallel to <see cref="Limits" />.</summary>
        Friend Shared ReadOnly Property LimitChildren As String() = {"oas_highHighLimit", "oas_highLimit", "oas_lowLimit", "oas_lowLowLimit", "oas_digitalLimit", "oas_rocLimit"}

        ''' <summary>The display name carried on each limit child, parallel to <see cref="Limits" />.</summary>
        Private Shared ReadOnly s_LimitDisplayNames As String() = {"High High Alarm Limit", "High Alarm Limit", "Low Alarm Limit", "Low Low Alarm Limit", "Digital Alarm Limit", "Rate of Change Alarm Limit"}

        ''' <summary>
        '''   The oBIX kind of one point, from its tag details alone. A type
        '''   with no kind of its own reads as <c>str</c>.
        ''' </summary>
        Friend Shared Function KindOf(ByVal info As ObixServerPointInfo) As ObixKind
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
            ' A type with no kind of its own falls back to str rather than failing.
            Return ObixServerTags.KindOf(info.Details).GetValueOrDefault(ObixKind.Str)
        End Function

        ''' <summary>
        '''   The item kind of a point's array elements, the kind its list
        '''   children carry:
        '''   <list type="bullet">
        '''     <item>double and single arrays are <c>real</c>;</item>
        '''     <item>integer and byte arrays are <c>int</c>;</item>
        '''     <item>bool arrays are <c>bool</c>;</item>
        '''     <item>any other type is <c>str</c>.</item>
        '''   </list>
        ''' </summary>
        Friend Shared Function ItemKindOf(ByVal info As ObixServerPointInfo) As ObixKind
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))

            ' This mapping is used only for list points. Scalar types all fall to str here.
            Select Case info.Details.DataType
                Case "ArrayDouble", "ArraySingle" : Return ObixKind.Real
                Case "ArrayInteger", "ArrayByte" : Return ObixKind.Int
                Case "ArrayBool" : Return ObixKind.Bool
                Case Else : Return ObixKind.Str
            End Select
        End Function

        ''' <summary>
        '''   The names read for one point: the value, then each limit's alarm
        '''   active and acknowledged items, then the enable item if any.
        '''   Callers read this same list, so the readings line up with it.
        ''' </summary>
        Friend Shared Function ReadNamesOf(ByVal fullName As String, ByVal info As ObixServerPointInfo) As IReadOnlyList(Of String)
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))

            ' The order built here is the layout that StatusOf indexes into. The value is at 0,
            ' and limit i has its active item at 1 + 2i and its acknowledged item at 2 + 2i. With
            ' the six limits that gives indexes 1 to 12, so the enable item, when present, lands
            ' at 13. Reordering Limits or inserting a name here shifts every status reading.
            Dim Names As New List(Of String) From {fullName & ".Value"}

            For Each Limit As String In Limits
                Names.Add(fullName & "." & Limit & "AlarmActive")
                Names.Add(fullName & "." & Limit & "AlarmAcknowledged")
            Next

            ' The enable item rides the same batched read.
            Dim EnableTag As String = info.EnableCommTag
            If EnableTag.Length > 0 Then Names.Add(EnableTag)

            Return Names
        End Function

        ''' <summary>
        '''   One point as an oBIX <c>obj</c>: read, then translated.
        ''' </summary>
        Friend Shared Function Point(ByVal user As ObixServerUser, ByVal fullName As String, ByVal tagName As String, ByVal info As ObixServerPointInfo, ByVal href As String, ByVal engine As ObixServerEngine) As ObixObject
            If user Is Nothing Then Throw New ArgumentNullException(NameOf(user))
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
            If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))

            Return PointOf(user, fullName, tagName, info, href, engine.Read(user, ReadNamesOf(fullName, info)), engine)
        End Function

        ''' <summary>
        '''   Translates one point from its readings. This is kept apart from
        '''   the read, so the value-to-document logic can be tested with no
        '''   live read.
        ''' </summary>
        Friend Shared Function PointOf(ByVal user As ObixServerUser, ByVal fullName As String, ByVal tagName As String, ByVal info As ObixServerPointInfo, ByVal href As String, ByVal readings As IReadOnlyList(Of ObixServerReading), ByVal engine As ObixServerEngine) As ObixObject
            If user Is Nothing Then Throw New ArgumentNullException(NameOf(user))
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
            If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))

            ' This recomputes the same list Point read with, so the counts and indexes agree with
            ' the engine's answer.
            Dim ReadNames As IReadOnlyList(Of String) = ReadNamesOf(fullName, info)
            ' More readings than names are allowed; fewer would make StatusOf index past the end,
            ' so they are refused here instead.
            If readings Is Nothing OrElse readings.Count < ReadNames.Count Then Throw New ObixServerEngineException("The engine's read gave too few readings.")

            ' A null reading in the value slot is handled as a failed read rather than throwing.
            Dim Value As ObixServerReading = If(readings(0), ObixServerReading.Bad)

            Dim Kind As ObixKind = KindOf(info)
            ' This is computed once and fed to both ContractsOf and FacetsOf, so the WritablePoint
            ' contract and the writable marker agree.
            Dim MayWrite As Boolean = UserMayWrite(user, fullName, info, engine)

            Dim Builder As New ObixObjectBuilder(Kind) With {.Href = href, .DisplayName = tagName}
            Dim Contracts As IReadOnlyList(Of String) = ObixServerTags.ContractsOf(info.Details, MayWrite)
            For Each Contract As String In Contracts
                Builder.[Is].Add(Contract)
            Next

            Dim Good As Boolean = Value.Good

            ' A list point gets only its contracts, its typed children and a status. Facets, the
            ' write op, limits, alarm and history refs, description, units and timestamp are all
            ' skipped for it.
            If Kind = ObixKind.List Then

                ' An array point is a typed list with one child per element.
                ' Its element kind comes from the array's item type.
                Dim ItemKind As ObixKind = ItemKindOf(info)
                Builder.[Of].Add("obix:" & ElementName(ItemKind))

                Dim Items As List(Of ObixObject) = Nothing
                ' ItemsOf is tried only on a good read. A good read whose elements do not all
                ' convert is still reported as a fault.
                If Good Then Items = ItemsOf(Value.Value, ItemKind)

                If Items Is Nothing Then
                    Good = False
                Else
                    Builder.Children.AddRange(Items)
                End If

            Else

                Dim Text As String = Nothing

                If Good Then
                    If Kind = ObixKind.Enum Then
                        Text = EnumNameOf(Value.Value, info.EnumTexts)

                    Else
                        Text = ValOf(Value.Value, Kind, info.Details.DataType)
                    End If
                End If

                If Text Is Nothing Then
                    ' A value that could not be read or converted keeps the
                    ' contracts and is marked null; the status then reports
                    ' the failure.
                    Good = False
                    Builder.IsNull = True
                Else
                    Builder.Val = Text
                    Builder.Display = DisplayOf(Text, Kind, Value.Value, info.Units)
                End If

                ' Facets are added even when the value is null, so a client still sees the unit,
                ' range and writability of a point that failed to read.
                FacetsOf(Builder, Kind, info, href, MayWrite)

                ' The per-point write op appears only when the user can
                ' write the point.
                If Contracts.Contains("obix:WritablePoint") Then
                    Builder.Children.Add(WritePointOp(WritePointHref(href)))
                End If

                ' A limit child is marked writable only where the user may
                ' write that limit.
                Dim WritableLimits As ISet(Of String) = LimitsWritable(user, fullName, info, engine)

                For Each Limit As String In Limits
                    ' Limit children appear in Limits order. A limit that is not shown is skipped,
                    ' and only shown limits were checked for writability.
                    If IsLimitShown(info, Limit) Then Builder.Children.Add(LimitChild(Limit, info.LimitOf(Limit), LimitHref(href, Limit), WritableLimits.Contains(Limit)))
                Next

                ' An alarm-capable point carries a point-relative alarm ref,
                ' if the engine exposes alarms.
                If engine.ExposeAlarms AndAlso ObixServerAlarms.HasAlarms(info) Then Builder.Children.Add(ObixServerAlarms.PointRef(WithSlash(href)))

                ' A logged tag carries one history ref for each data log
                ' that logs it.
                If engine.ExposeHistories Then Builder.Children.AddRange(HistoryRefsOf(user, fullName, href, engine))

                ' The tag's description, as a standard child.
                If info.Details.Description.Length > 0 Then Builder.Children.Add(StrOf(DescriptionChild, info.Details.Description))

                ' The engineering unit text, as a standard child.
                If info.Units.Length > 0 Then Builder.Children.Add(StrOf(UnitsChild, info.Units))

                ' The value's timestamp, in the engine's time zone.
                If Value.Timestamp IsNot Nothing Then
                    ' The timestamp and its tz name both come from this one zone, so the two
                    ' agree.
                    Dim Zone As TimeZoneInfo = engine.TimeZone
                    Builder.Children.Add(New ObixObjectBuilder(ObixKind.Abstime) With {.Name = TimestampChild, .Val = ObixServerLobby.AbstimeVal(Value.Timestamp.Value, Zone), .Tz = ObixServerLobby.IanaNameOf(Zone)}.Build())
                End If
            End If

            ' A failed list or scalar value has cleared Good above.
            Dim Status As String = StatusOf(user, fullName, info, Good, readings, ReadNames.Count, engine)

            ' An ok status is left off; oBIX reads a missing status as ok.
            If Status <> "ok" Then Builder.Status = Status

            Return Builder.Build()
        End Function

        ''' <summary>
        '''   One history ref for each data log that logs the point. A failure
        '''   to list the logs must not fail the tag read: the refs are
        '''   metadata, not the value.
        ''' </summary>
        Private Shared Function HistoryRefsOf(ByVal user As ObixServerUser, ByVal fullName As String, ByVal href As String, ByVal engine As ObixServerEngine) As IReadOnlyList(Of ObixObject)
            Dim ValueTag As String = fullName & ".Value"

            Try
                ' A Nothing answer from the engine is treated as no logs, giving no history refs.
                Return ObixServerHistories.PointRefs(href, ValueTag, If(engine.HistoryLogsOf(user, ValueTag), Array.Empty(Of String)()))
            Catch ex As Exception
                engine.LogError("The data logs could not be read for a point: " & ex.Message)
                Return Array.Empty(Of ObixObject)()
            End Try
        End Function

#End Region

#Region " Capability gates "

        ''' <summary>
        '''   Whether the user may write this point at all. Both the
        '''   <c>obix:WritablePoint</c> contract and the write op come from
        '''   this one call, so they never disagree.
        '''   <para>
        '''   These points are never writable here:
        '''   <list type="bullet">
        '''     <item>read-only tags;</item>
        '''     <item>enum points;</item>
        '''     <item>list points.</item>
        '''   </list>
        '''   Any other point needs the user's write permission on the tag.
        '''   </para>
        ''' </summary>
        Friend Shared Function UserMayWrite(ByVal user As ObixServerUser, ByVal fullName As String, ByVal info As ObixServerPointInfo, ByVal engine As ObixServerEngine) As Boolean
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))

            Dim Kind As ObixKind = KindOf(info)

            ' The AndAlso chain puts the engine permission query last, so read-only, enum and list
            ' points never reach the engine.
            Return Not info.Details.IsReadOnly AndAlso Kind <> ObixKind.Enum AndAlso Kind <> ObixKind.List AndAlso ObixServerTags.WritableTags(user, {fullName}, engine).Count > 0
        End Function

        ''' <summary>
        '''   Whether the point carries the <c>obix:WritablePoint</c> contract,
        '''   and with it the write op.
        ''' </summary>
        Friend Shared Function HasWritePoint(ByVal user As ObixServerUser, ByVal fullName As String, ByVal info As ObixServerPointInfo, ByVal engine As ObixServerEngine) As Boolean
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))

            Return ObixServerTags.ContractsOf(info.Details, UserMayWrite(user, fullName, info, engine)).Contains("obix:WritablePoint")
        End Function

        ''' <summary>
        '''   A point's write href: the point href's <c>writePoint</c> slot.
        ''' </summary>
        Friend Shared Function WritePointHref(ByVal pointHref As String) As String
            Return WithSlash(pointHref) & WritePointSegment & "/"
        End Function

        ''' <summary>
        '''   The point's write op declaration.
        ''' </summary>
        Friend Shared Function WritePointOp(ByVal href As String) As ObixObject
            Dim Builder As New ObixObjectBuilder(ObixKind.Op) With {.Name = WritePointSegment, .Href = href}
            Builder.[In].Add("obix:WritePointIn")
            Builder.Out.Add("obix:Point")
            Return Builder.Build()
        End Function

#End Region

#Region " Limits "

        ''' <summary>The engine parameter name for one limit's set point.</summary>
        Friend Shared Function ParameterOf(ByVal limit As String) As String
            Return limit & "AlarmLimit"
        End Function

        ''' <summary>The limit that a limit child's name stands for.</summary>
        ''' <remarks>Total over <see cref="LimitChildren" />; <see langword="Nothing" /> for any other name.</remarks>
        Friend Shared Function LimitOfChild(ByVal name As String) As String
            Dim Index As Integer = Array.IndexOf(LimitChildren, name)
            ' Any name outside LimitChildren, Nothing included, gives Nothing rather than
            ' throwing.
            Return If(Index >= 0, Limits(Index), Nothing)
        End Function

        ''' <summary>The kind of one limit's value: the digital limit is <c>bool</c>, every other limit is <c>real</c>.</summary>
        Friend Shared Function LimitKindOf(ByVal limit As String) As ObixKind

            Select Case limit
                ' The digital limit is a bool; every other limit, including ROC, is a real.
                Case "Digital" : Return ObixKind.Bool
                Case Else : Return ObixKind.Real
            End Select

        End Function

        ''' <summary>Whether a point shows the limit. A list point never does.</summary>
        Friend Shared Function IsLimitShown(ByVal info As ObixServerPointInfo, ByVal limit As String) As Boolean
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))

            Return KindOf(info) <> ObixKind.List AndAlso info.LimitOf(limit).Shown
        End Function

        ''' <summary>One limit child's href: the point href's slot named after the limit's child name.</summary>
        Friend Shared Function LimitHref(ByVal pointHref As String, ByVal limit As String) As String
            ' The limit must be one of Limits. IndexOf returns -1 for any other name, and indexing
            ' LimitChildren with -1 throws.
            Return WithSlash(pointHref) & LimitChildren(Array.IndexOf(Limits, limit)) & "/"
        End Function

        ''' <summary>
        '''   The limits the user may write. Only shown limits that are not
        '''   read-only are candidates; one batched engine query then checks
        '''   their set-point parameters. None are writable when the engine
        '''   does not allow writes.
        ''' </summary>
        Friend Shared Function LimitsWritable(ByVal user As ObixServerUser, ByVal fullName As String, ByVal info As ObixServerPointInfo, ByVal engine As ObixServerEngine) As ISet(Of String)
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
            If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))

            Dim Writable As New HashSet(Of String)(StringComparer.Ordinal)
            ' With writes disabled, the parameter query is skipped entirely.
            If Not engine.AllowWrites Then Return Writable

            ' Every shown limit that is not read-only goes into one batched
            ' query.
            Dim Pending As New List(Of String)
            For Each Limit As String In Limits
                If IsLimitShown(info, Limit) AndAlso Not info.LimitOf(Limit).IsReadOnly Then Pending.Add(Limit)
            Next

            If Pending.Count = 0 Then Return Writable

            Dim WriteNames As String() = Pending.Select(Function(limit As String) fullName & "." & ParameterOf(limit)).ToArray()

            ' The flags are parallel to WriteNames, for example "Tank.HighAlarmLimit" at index 0.
            ' A Nothing or short flag list leaves the unanswered limits not writable.
            Dim Flags As IReadOnlyList(Of Boolean) = engine.WritableParameters(user, WriteNames)
            For Index As Integer = 0 To Pending.Count - 1
                If Flags IsNot Nothing AndAlso Index < Flags.Count AndAlso Flags(Index) Then Writable.Add(Pending(Index))
            Next

            Return Writable
        End Function

        ''' <summary>One point's built limit child, with its writability looked up.</summary>
        Friend Shared Function LimitChildOf(ByVal user As ObixServerUser, ByVal fullName As String, ByVal info As ObixServerPointInfo, ByVal limit As String, ByVal href As String, ByVal engine As ObixServerEngine) As ObixObject
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))

            Return LimitChild(limit, info.LimitOf(limit), href, LimitsWritable(user, fullName, info, engine).Contains(limit))
        End Function

        ''' <summary>
        '''   One limit child, built from the limit's setting. It is null when
        '''   the value does not convert, and carries the writable flag when
        '''   granted.
        ''' </summary>
        Private Shared Function LimitChild(ByVal limit As String, ByVal setting As ObixServerLimitInfo, ByVal href As String, ByVal writable As Boolean) As ObixObject
            ' The limit must be one of Limits, or the parallel arrays below are indexed with -1.
            Dim Index As Integer = Array.IndexOf(Limits, limit)
            Dim Kind As ObixKind = LimitKindOf(limit)
            Dim Builder As New ObixObjectBuilder(Kind) With {.Name = LimitChildren(Index), .Href = href, .DisplayName = s_LimitDisplayNames(Index)}

            Dim LimitVal As String = Nothing
            If Kind = ObixKind.Bool Then
                Dim LimitFlag As Boolean? = BoolValueOf(setting.Value)
                If LimitFlag IsNot Nothing Then LimitVal = If(LimitFlag.Value, "true", "false")
            Else
                Dim LimitReal As Double? = LimitRealOf(setting.Value)
                If LimitReal IsNot Nothing Then LimitVal = RealText(LimitReal.Value)
            End If

            If LimitVal Is Nothing Then
                Builder.IsNull = True
            Else
                Builder.Val = LimitVal
            End If

            If writable Then Builder.Writable = True

            Return Builder.Build()
        End Function

        ''' <summary>
        '''   A limit value as a number. The invariant forms come first; then
        '''   numeric text in the current culture.
        ''' </summary>
        Private Shared Function LimitRealOf(ByVal value As Object) As Double?
            Dim Number As Double? = RealOf(value)
            If Number IsNot Nothing Then Return Number

            Dim Text As String = TryCast(value, String)

            Dim Parsed As Double
            ' Limit text falls back to the current culture after the invariant forms fail. Under a
            ' culture with a comma decimal mark, "1,5" reads as 1.5 here but is refused by RealOf.
            If Text IsNot Nothing AndAlso Double.TryParse(Text.Trim(), NumberStyles.Float, CultureInfo.CurrentCulture, Parsed) Then Return Parsed

            Return Nothing
        End Function

#End Region

#Region " Range "

        ''' <summary>
        '''   An enumeration point's range: a list with one child for each
        '''   enumeration text, in order. Each child is named with the text's
        '''   name and displays the text itself.
        ''' </summary>
        Friend Shared Function RangeOf(ByVal info As ObixServerPointInfo, ByVal href As String) As ObixObject
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))

            Dim Builder As New ObixObjectBuilder(ObixKind.List) With {.Href = href}
            Builder.[Is].Add("obix:Range")
            Builder.[Of].Add("obix:obj")

            ' The names are parallel to EnumTexts, so child Index carries name Names(Index) and
            ' shows text EnumTexts(Index). EnumNameOf uses the same naming, so a value's name
            ' matches a range child.
            Dim Names As String() = ObixServerTags.NamesOf(info.EnumTexts)
            For Index As Integer = 0 To Names.Length - 1
                Builder.Children.Add(New ObixObjectBuilder(ObixKind.Obj) With {.Name = Names(Index), .DisplayName = info.EnumTexts(Index)}.Build())
            Next

            Return Builder.Build()
        End Function

        ''' <summary>
        '''   The range-child name for a current value: the name of the
        '''   enumeration text that equals the value's text.
        '''   <see langword="Nothing" /> when no text matches.
        ''' </summary>
        Friend Shared Function EnumNameOf(ByVal value As Object, ByVal texts As IReadOnlyList(Of String)) As String
            If value Is Nothing OrElse texts Is Nothing Then Return Nothing

            Dim Text As String = ObixServerPropertyRows.TextOf(value)

            Dim Names As String() = ObixServerTags.NamesOf(texts)

            For Index As Integer = 0 To texts.Count - 1
                ' When texts are duplicated, the first match wins.
                If texts(Index) = Text Then Return Names(Index)
            Next

            Return Nothing
        End Function

#End Region

#Region " Status / alarms "

        ''' <summary>
        '''   The point status. Checks run in this order; the first match wins:
        '''   <list type="number">
        '''     <item><c>disabled</c>: the driver source is disabled.</item>
        '''     <item><c>disabled</c>: the enable item read good and is false.</item>
        '''     <item><c>down</c>: the driver source is in error or connecting.</item>
        '''     <item><c>fault</c>: the value failed.</item>
        '''     <item><c>unackedAlarm</c>: an active limit is not acknowledged.</item>
        '''     <item><c>alarm</c>: any limit is active.</item>
        '''     <item><c>unacked</c>: an alarm-capable point has a cleared alarm still unacknowledged.</item>
        '''     <item><c>ok</c>: none of the above.</item>
        '''   </list>
        ''' </summary>
        Friend Shared Function StatusOf(ByVal user As ObixServerUser, ByVal fullName As String, ByVal info As ObixServerPointInfo, ByVal good As Boolean, ByVal readings As IReadOnlyList(Of ObixServerReading), ByVal readCount As Integer, ByVal engine As ObixServerEngine) As String
            Dim DriverState As String = ""
            ' A Nothing status from the engine is treated as no driver state, so the driver checks
            ' below do not match.
            If info.IsDriverSource AndAlso info.DriverInterface.Length > 0 Then DriverState = If(engine.DriverStatus(info.DriverInterface), "")

            If DriverState = "disabled" Then Return "disabled"

            If info.EnableCommTag.Length > 0 Then
                ' readCount - 1 is the enable item only because ReadNamesOf appends it last, and
                ' only when EnableCommTag is non-empty. A bad or missing enable reading never
                ' disables the point.
                Dim EnableReading As ObixServerReading = If(readings(readCount - 1), ObixServerReading.Bad)
                If EnableReading.Good AndAlso Not ObixServerPropertyRows.BoolOf(EnableReading.Value) Then Return "disabled"
            End If

            ' A down driver source takes precedence over a failed value.
            If DriverState = "error" OrElse DriverState = "connecting" Then Return "down"
            If Not good Then Return "fault"

            ' Alarm state from the limits' active and acknowledged readings;
            ' a failed reading counts as inactive or acknowledged.
            Dim AnyAlarm As Boolean = False
            Dim AnyUnacked As Boolean = False

            For Index As Integer = 0 To Limits.Length - 1
                ' For example, Low sits at index 2, so its active reading is readings(5) and its
                ' acknowledged reading is readings(6).
                Dim ActiveReading As ObixServerReading = If(readings(1 + 2 * Index), ObixServerReading.Bad)
                Dim AckedReading As ObixServerReading = If(readings(2 + 2 * Index), ObixServerReading.Bad)

                If ActiveReading.Good AndAlso ObixServerPropertyRows.BoolOf(ActiveReading.Value) Then
                    AnyAlarm = True
                    ' An acknowledged flag counts only while its limit is active. A bad
                    ' acknowledged reading counts as acknowledged, so it never raises
                    ' unackedAlarm.
                    If AckedReading.Good AndAlso Not ObixServerPropertyRows.BoolOf(AckedReading.Value) Then AnyUnacked = True
                End If
            Next

            If AnyUnacked Then Return "unackedAlarm"
            If AnyAlarm Then Return "alarm"

            ' An alarm-capable point whose alarm has cleared but is still
            ' unacknowledged.
            If ObixServerAlarms.HasAlarms(info) AndAlso engine.UnackedCleared(user, fullName) Then Return "unacked"

            Return "ok"
        End Function

#End Region

        ''' <summary>
        '''   The oBIX value text of one engine value:
        '''   <list type="bullet">
        '''     <item><c>real</c> and <c>int</c> as invariant round-trip text;</item>
        '''     <item><c>bool</c> as its lexical literals;</item>
        '''     <item>any other kind as the value's text.</item>
        '''   </list>
        '''   <see langword="Nothing" /> when the value does not convert.
        ''' </summary>
        Friend Shared Function ValOf(ByVal value As Object, ByVal kind As ObixKind, Optional ByVal dataType As String = Nothing) As String
            If value Is Nothing Then Return Nothing

            Select Case kind

                ' A single is written as its shortest single-precision round trip.
                Case ObixKind.Real
                    Dim Number As Double? = RealOf(value)
                    If Number Is Nothing Then Return Nothing
                    ' The dataType check covers a Single tag whose value arrives as a Double. For
                    ' example, 0.1F widened to Double prints as 0.100000001490116, but narrowing
                    ' back with CSng and formatting with "R" gives "0.1".
                    If dataType = "Single" OrElse dataType = "ArraySingle" OrElse TypeOf (value) Is Single Then Return RealText(CSng(Number.Value))
                    Return RealText(Number.Value)

                Case ObixKind.Int
                    Dim Integer64 As Long? = LongOf(value)
                    Return If(Integer64 Is Nothing, Nothing, Integer64.Value.ToString(CultureInfo.InvariantCulture))

                Case ObixKind.Bool
                    Dim Flag As Boolean? = BoolValueOf(value)
                    Return If(Flag Is Nothing, Nothing, If(Flag.Value, "true", "false"))

                Case Else : Return ObixServerPropertyRows.TextOf(value)
            End Select

        End Function

        ''' <summary>The display text of a value: a number with its unit, an enum's raw text, else none.</summary>
        Private Shared Function DisplayOf(ByVal val As String, ByVal kind As ObixKind, ByVal value As Object, ByVal units As String) As String
            Select Case kind
                ' Units that are empty or only whitespace give the bare value. Otherwise the
                ' trimmed unit follows one space, so "21.5" with " kPa" shows as "21.5 kPa".
                Case ObixKind.Real, ObixKind.Int : Return If(String.IsNullOrWhiteSpace(units), val, val & " " & units.Trim())
                ' The display is the raw enum text, while val carries the range child's name.
                Case ObixKind.Enum : Return ObixServerPropertyRows.TextOf(value)
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        '''   Adds a point's facets to its builder:
        '''   <list type="bullet">
        '''     <item>a numeric point's unit and range;</item>
        '''     <item>an enum point's range href;</item>
        '''     <item>the writable marker.</item>
        '''   </list>
        ''' </summary>
        Private Shared Function FacetsOf(ByVal point As ObixObjectBuilder, ByVal kind As ObixKind, ByVal info As ObixServerPointInfo, ByVal href As String, ByVal mayWrite As Boolean) As ObixObjectBuilder
            If kind = ObixKind.Real OrElse kind = ObixKind.Int Then

                point.Unit = ObixServerUnits.UnitOf(info.Units)

                ' Both ends must be present and High must be strictly greater than Low. An equal
                ' or inverted pair leaves off min and max but keeps the unit.
                If info.HighRange IsNot Nothing AndAlso info.LowRange IsNot Nothing AndAlso info.HighRange.Value > info.LowRange.Value Then

                    If kind = ObixKind.Real Then
                        point.Min = RealText(info.LowRange.Value)
                        point.Max = RealText(info.HighRange.Value)
                    Else

                        ' An integer's range is the integers inside the source
                        ' range: the low end rounds up, the high end rounds
                        ' down. If no integer lies inside, both are omitted.
                        Dim Low As Double = Math.Ceiling(info.LowRange.Value)
                        Dim High As Double = Math.Floor(info.HighRange.Value)

                        ' For example, a source range of 0.5 to 10.7 gives min 1 and max 10. A
                        ' range of 0.2 to 0.8 gives Ceiling 1 and Floor 0, so both are left off.
                        If Low <= High AndAlso Low >= Long.MinValue AndAlso High <= Long.MaxValue Then
                            point.Min = CLng(Low).ToString(CultureInfo.InvariantCulture)
                            point.Max = CLng(High).ToString(CultureInfo.InvariantCulture)
                        End If
                    End If
                End If

            End If

            ' An enumeration point's range operation lives under the point's href.
            If kind = ObixKind.Enum Then point.Range = WithSlash(href) & "range/"

            ' Writable only where the user can write.
            If mayWrite Then point.Writable = True

            Return point
        End Function

        ''' <summary>A point href as a slash-terminated base for child names.</summary>
        Private Shared Function WithSlash(ByVal href As String) As String
            ' A missing href makes every derived href start at the root, for example
            ' "/writePoint/".
            If String.IsNullOrEmpty(href) Then Return "/"
            Return If(href.EndsWith("/"c), href, href & "/")
        End Function

        ''' <summary>
        '''   The list children of an array tag's value, one value child per
        '''   element, in the array's item kind.
        '''   <see langword="Nothing" /> when the value is not a list, or when
        '''   any element does not convert.
        ''' </summary>
        Private Shared Function ItemsOf(ByVal value As Object, ByVal itemKind As ObixKind) As List(Of ObixObject)
            ' A String is itself an IEnumerable of characters, so it is rejected before the
            ' enumerable check. Otherwise a text value would become one child per character.
            If value Is Nothing OrElse TypeOf (value) Is String Then Return Nothing

            Dim Enumerable As IEnumerable = TryCast(value, IEnumerable)
            If Enumerable Is Nothing Then Return Nothing

            Dim Items As New List(Of ObixObject)

            For Each Element As Object In Enumerable
                Dim Text As String = ValOf(Element, itemKind)
                ' One failed element fails the whole list; the caller then clears Good and adds no
                ' children. An empty array still yields an empty list, and the point stays good.
                If Text Is Nothing Then Return Nothing

                Items.Add(New ObixObjectBuilder(itemKind) With {.Val = Text}.Build())
            Next

            Return Items
        End Function

        ''' <summary>The oBIX element name of an item kind: real, int, bool, else str.</summary>
        Private Shared Function ElementName(ByVal kind As ObixKind) As String
            Select Case kind
                Case ObixKind.Real : Return "real"
                Case ObixKind.Int : Return "int"
                Case ObixKind.Bool : Return "bool"
                Case Else : Return "str"
            End Select
        End Function

        ''' <summary>The oBIX lexical form of a real number (<c>xsd:double</c> semantics).</summary>
        Friend Shared Function RealText(ByVal number As Double) As String

            ' These are the xsd lexical forms for NaN and the infinities. Without these checks,
            ' ToString would give .NET's own symbols, which a client parsing xsd:double would
            ' refuse.
            If Double.IsNaN(number) Then Return "NaN"
            If Double.IsPositiveInfinity(number) Then Return "INF"
            If Double.IsNegativeInfinity(number) Then Return "-INF"

            ' "R" with the invariant culture gives text that parses back to the same double, with
            ' a point as the decimal mark.
            Return number.ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The oBIX lexical form of a single (<c>xsd:float</c> semantics): its shortest round trip.</summary>
        Private Shared Function RealText(ByVal number As Single) As String

            If Single.IsNaN(number) Then Return "NaN"
            If Single.IsPositiveInfinity(number) Then Return "INF"
            If Single.IsNegativeInfinity(number) Then Return "-INF"

            Return number.ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        '''   A numeric value as a real, with the <c>NaN</c>/<c>INF</c> lexical
        '''   forms mapped. <see langword="Nothing" /> when not convertible.
        ''' </summary>
        Private Shared Function RealOf(ByVal value As Object) As Double?
            If TypeOf (value) Is Boolean Then Return Nothing

            Dim Text As String = TryCast(value, String)
            If Text IsNot Nothing Then

                Select Case Text.Trim()
                    Case "NaN" : Return Double.NaN
                    Case "INF", "Infinity" : Return Double.PositiveInfinity
                    Case "-INF", "-Infinity" : Return Double.NegativeInfinity
                    Case Else
                        Dim Parsed As Double
                        ' The parse is invariant only. Culture-specific text such as "1,5" yields
                        ' Nothing here, and only LimitRealOf retries it.
                        If Double.TryParse(Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, Parsed) Then Return Parsed
                        Return Nothing
                End Select

            End If

            If TypeOf (value) Is IConvertible Then
                Try
                    Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
                Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                    Return Nothing
                End Try
            End If

            ' Structured values are not numeric.
            Return Nothing
        End Function

        ''' <summary>
        '''   A value as a long.
        '''   <list type="bullet">
        '''     <item>Integer types convert exactly.</item>
        '''     <item>Integer text parses as is.</item>
        '''     <item>Decimals and other numbers round half away from zero.</item>
        '''   </list>
        '''   <see langword="Nothing" /> for bools, non-numeric values and values
        '''   outside the long range.
        ''' </summary>
        Private Shared Function LongOf(ByVal value As Object) As Long?

            If TypeOf (value) Is Boolean Then Return Nothing

            If TypeOf (value) Is ULong Then

                Dim Unsigned As ULong = CULng(value)

                ' A ulong past the signed range is not an int.
                If Unsigned > CULng(Long.MaxValue) Then Return Nothing
                Return CLng(Unsigned)
            End If

            If TypeOf (value) Is Long OrElse TypeOf (value) Is Integer OrElse TypeOf (value) Is Short OrElse
                TypeOf (value) Is SByte OrElse TypeOf (value) Is Byte OrElse TypeOf (value) Is UShort OrElse TypeOf (value) Is UInteger Then

                Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
            End If

            Dim Text As String = TryCast(value, String)

            Dim Integer64 As Long
            ' Integer text parses exactly. Text such as "2.5" fails here and goes on through
            ' RealOf, so it rounds to 3.
            If Text IsNot Nothing AndAlso Long.TryParse(Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, Integer64) Then Return Integer64

            ' A decimal rounds exactly; out of the long range it is not an int.
            If TypeOf (value) Is Decimal Then
                ' The rounding is half away from zero, so 2.5D gives 3 and -2.5D gives -3.
                Dim Rounded As Decimal = Math.Round(CDec(value), MidpointRounding.AwayFromZero)
                If Rounded < Long.MinValue OrElse Rounded > Long.MaxValue Then Return Nothing
                Return Convert.ToInt64(Rounded)
            End If

            Dim [Real] As Double? = RealOf(value)
            If [Real] Is Nothing OrElse Double.IsNaN([Real].Value) OrElse Double.IsInfinity([Real].Value) Then Return Nothing

            Dim RoundedReal As Double = Math.Round([Real].Value, MidpointRounding.AwayFromZero)
            ' The test uses >= because Long.MaxValue as a Double is 2^63, which is one past the
            ' largest long. Only values strictly below it convert with CLng.
            If RoundedReal < Long.MinValue OrElse RoundedReal >= Long.MaxValue Then Return Nothing

            Return CLng(RoundedReal)
        End Function

        ''' <summary>
        '''   A value as a boolean. Text takes its lexical forms and
        '''   <c>0</c>/<c>1</c>; a number is true when nonzero.
        '''   <see langword="Nothing" /> when not convertible.
        ''' </summary>
        Private Shared Function BoolValueOf(ByVal value As Object) As Boolean?
            If TypeOf (value) Is Boolean Then Return CBool(value)

            Dim Text As String = TryCast(value, String)
            If Text IsNot Nothing Then

                Dim Parsed As Boolean
                ' Boolean.TryParse takes "true" and "false" in any letter case. Any other text
                ' except "1" and "0" yields Nothing and is not tried as a number, so the text "2"
                ' is Nothing while the number 2 is true.
                If Boolean.TryParse(Text.Trim(), Parsed) Then Return Parsed

                Select Case Text.Trim()
                    Case "1" : Return True
                    Case "0" : Return False
                End Select

                Return Nothing
            End If

            Dim [Real] As Double? = RealOf(value)
            ' NaN has no truth value. An infinity is nonzero and reads as true.
            If [Real] Is Nothing OrElse Double.IsNaN([Real].Value) Then Return Nothing

            Return [Real].Value <> 0
        End Function

        ''' <summary>Builds a named <c>str</c> child.</summary>
        Private Shared Function StrOf(ByVal name As String, ByVal val As String) As ObixObject
            ' A Nothing value is written as an empty string, not as a null child.
            Return New ObixObjectBuilder(ObixKind.Str) With {.Name = name, .Val = If(val, "")}.Build()
        End Function

    End Class

End Namespace
