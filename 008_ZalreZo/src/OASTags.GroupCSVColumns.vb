Imports BrilaRel

Partial Friend Class OASTags

    ' *******************************************************************************
    ' TagGroups - CSV Import/Export
    '
    ' Mapping between ClassGroup properties and the per-tag Group columns of the
    ' tag CSV. Group columns are named "G<N> - <PropName>" (G1 = root).
    ' *******************************************************************************

    ''' <summary>
    ''' Builds the Group-column header name for a per-tag group level
    ''' (e.g. GroupCSVColumnName(2, "ISA95 Lvl") = "G2 - ISA95 Lvl").
    ''' </summary>
    Friend Shared Function GroupCSVColumnName(ByVal Level As Integer _
                                             , ByVal PropertyName As String _
                                             ) As String

        Return "G" & Level.ToString & " - " & PropertyName

    End Function

    ''' <summary>
    ''' Returns the maximum level of all tag groups
    ''' </summary>
    Friend Shared Function MaxGroupDepth() As Integer

        Try

            ' BaseGroup counts as depth 0, so root-level groups are depth 1, which matches G1.
            ' With no groups, or on error, the result is 0.
            Return MaxGroupDepthProcess(BaseGroup, 0)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: MaxGroupDepth: Main Exception: " & ex.Message)
            Return 0
        End Try

    End Function

    Private Shared Function MaxGroupDepthProcess(ByVal localGroup As ClassGroup _
                                                , ByVal Depth As Integer _
                                                ) As Integer

        Dim DepthReturn As Integer = Depth

        Dim arrGroups() As ClassGroup = localGroup.GetGroups()
        Dim subGroup As ClassGroup
        Dim subDepth As Integer

        If arrGroups IsNot Nothing Then
            For Each subGroup In arrGroups
                If subGroup IsNot Nothing Then
                    ' Each child is one level deeper than its parent. The deepest branch decides
                    ' the result.
                    subDepth = MaxGroupDepthProcess(subGroup, Depth + 1)
                    If subDepth > DepthReturn Then DepthReturn = subDepth
                End If
            Next subGroup
        End If

        Return DepthReturn

    End Function

    ' ----- TagGroups CSV export/import --------------------------------------------

    ''' <summary>
    ''' Parses a per-tag Group column header into its level.
    ''' "G<N> - <Property>" -> N when <Property> is a recognized member of
    ''' GroupCSVProperties, otherwise 0 (not a tag group column).
    ''' </summary>
    Friend Shared Function ParseGroupColumnLevel(ByVal ColumnName As String) As Integer

        If ColumnName Is Nothing Then Return 0
        Dim Header As String = ColumnName.Trim()
        If Not Header.StartsWith("G") Then Return 0

        Dim Separator As Integer = Header.IndexOf(" - ")
        ' A value of -1 means no separator. A value of 1 means no digits between "G" and " - ", as
        ' in "G - Name".
        If Separator < 2 Then Return 0

        Dim Level As Integer
        ' Digits between "G" and the separator, e.g. "G12 - Name" gives Separator 3 and
        ' Substring(1, 2) = "12".
        If Not Integer.TryParse(Header.Substring(1, Separator - 1), Level) Then Return 0
        If Level < 1 Then Return 0

        ' The property part must match a GroupCSVProperties entry exactly. Extra spaces after the
        ' separator make the header unrecognized.
        Dim PropName As String = Header.Substring(Separator + 3)
        For Each Prop As String In GroupCSVProperties
            If PropName = Prop Then Return Level
        Next Prop

        Return 0

    End Function

    ''' <summary>
    ''' Returns the property name part of a per-tag Group column header
    ''' (empty string when the header is not a recognized Group column).
    ''' </summary>
    Friend Shared Function ParseGroupColumnProperty(ByVal ColumnName As String) As String

        If ParseGroupColumnLevel(ColumnName) < 1 Then Return ""
        Dim Header As String = ColumnName.Trim()
        ' The first " - " is the same separator ParseGroupColumnLevel used. The rest of the header
        ' is returned whole, even if it contains " - ".
        Return Header.Substring(Header.IndexOf(" - ") + 3)

    End Function

    ''' <summary>
    ''' Returns the group chain paths for a dot-separated group path,
    ''' from the shallowest to the deepest group ("Site", "Site.Area").
    ''' Empty segments are skipped.
    ''' </summary>
    Friend Shared Function GroupChainPaths(ByVal ReferencePath As String) As String()

        ' A null or empty path gives an empty array.
        If ReferencePath Is Nothing OrElse ReferencePath = "" Then Return Array.Empty(Of String)()

        Dim Segments As String() = ReferencePath.Split("."c)
        Dim Paths As New List(Of String)
        Dim Accumulated As String = ""

        For Each Segment As String In Segments
            ' Empty segments are dropped, e.g. "Site..Area" gives "Site" and "Site.Area".
            ' ApplyGroupCSVBlock rejects such a path instead.
            If Segment = "" Then Continue For
            If Accumulated = "" Then
                Accumulated = Segment
            Else
                Accumulated = Accumulated & "." & Segment
            End If
            Paths.Add(Accumulated)
        Next Segment

        Return Paths.ToArray()

    End Function

    ''' <summary>
    ''' True when both Group CSV blocks declare the same value for every
    ''' GroupCSVProperties entry (unset properties compare as blank).
    ''' </summary>
    Friend Shared Function GroupCSVBlocksMatch(ByVal BlockA As Dictionary(Of String, String) _
                                              , ByVal BlockB As Dictionary(Of String, String) _
                                              ) As Boolean

        For Each Prop As String In GroupCSVProperties
            Dim ValueA As String = ""
            Dim ValueB As String = ""
            ' A missing key compares as blank, and values are trimmed, so " A" and "A" match. Both
            ' blocks must be non-null.
            If BlockA.ContainsKey(Prop) Then ValueA = BlockA(Prop).Trim()
            If BlockB.ContainsKey(Prop) Then ValueB = BlockB(Prop).Trim()
            If ValueA <> ValueB Then Return False
        Next Prop

        Return True

    End Function

    ''' <summary>
    ''' Returns every group of the runtime group tree as its full dot-separated
    ''' path (parents before their children).
    ''' </summary>
    Friend Shared Function AllGroupPaths() As List(Of String)

        Dim Paths As New List(Of String)

        Try

            ' On an exception the paths gathered so far are still returned.
            AllGroupPathsProcess(BaseGroup, "", Paths)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: AllGroupPaths: Main Exception: " & ex.Message)
        End Try

        Return Paths

    End Function

    Private Shared Sub AllGroupPathsProcess(ByVal localGroup As ClassGroup _
                                           , ByVal Prefix As String _
                                           , ByVal Paths As List(Of String) _
                                           )

        Dim arrGroups As ClassGroup() = localGroup.GetGroups()
        If arrGroups Is Nothing Then Return

        For Each subGroup As ClassGroup In arrGroups
            If subGroup Is Nothing Then Continue For

            Dim SubPath As String
            If Prefix = "" Then
                SubPath = subGroup.Name
            Else
                SubPath = Prefix & "." & subGroup.Name
            End If

            ' The path is added before recursing, so each parent precedes its children
            ' (depth-first order). Nothing entries are skipped.
            Paths.Add(SubPath)
            AllGroupPathsProcess(subGroup, SubPath, Paths)
        Next subGroup

    End Sub

    ''' <summary>
    ''' Orders two dot-separated group paths parent-before-child (shallowest
    ''' first), then ordinally.
    ''' </summary>
    Friend Shared Function CompareGroupPathDepth(ByVal PathA As String _
                                                , ByVal PathB As String _
                                                ) As Integer

        ' Depth is the segment count, e.g. "Site.Area" = 2. Empty segments count too, and a null
        ' path throws.
        Dim DepthA As Integer = PathA.Split("."c).GetLength(0)
        Dim DepthB As Integer = PathB.Split("."c).GetLength(0)
        If DepthA <> DepthB Then Return DepthA.CompareTo(DepthB)

        ' Paths of equal depth get a fixed ordinal order, so sorting by this comparison does not
        ' depend on input order.
        Return String.CompareOrdinal(PathA, PathB)

    End Function

    ''' <summary>
    ''' Trimmed text, or nothing when blank.
    ''' </summary>
    Private Shared Function GroupCSVTextOrNothing(ByVal Value As String) As String

        If Value Is Nothing Then Return Nothing
        Dim CleanValue As String = Value.Trim()
        If CleanValue = "" Then Return Nothing
        Return CleanValue

    End Function

    ''' <summary>
    ''' Applies one group block from the per-tag Group CSV to the group tree,
    ''' creating missing groups. GroupPath is dot-separated. The property
    ''' block keys match GroupCSVProperties. Properties not in the block keep
    ''' their values; blank "ExpName", "Site Id", "WkUnit Id", "EqMod Id" and
    ''' "CtlMod Id" are set to Nothing, a blank ISA-95 level to 0 and blank
    ''' type columns to -1. Returns an empty string on success, else an error message.
    ''' </summary>
    Friend Shared Function ApplyGroupCSVBlock(ByVal SecUserName As String _
                                             , ByVal SecPasswordEncrypted As String _
                                             , ByVal GroupPath As String _
                                             , ByVal Block As Dictionary(Of String, String) _
                                             ) As String

        Try

            ' Segments are not trimmed, so " Area" stays a different group from "Area". Only blank
            ' or whitespace-only segments are rejected.
            Dim Segments As String() = GroupPath.Split("."c)
            If Segments.GetLength(0) < 1 Then Return "Invalid Tag Group Path"

            For Each Segment As String In Segments
                If Segment.Trim() = "" Then Return "Invalid Tag Group Path '" & GroupPath & "'"
            Next Segment

            If Block.ContainsKey("Name") Then
                Dim NameTrimmed As String = Block("Name").Trim()
                ' Name is only checked against the last path segment and is never applied. A blank
                ' Name is not checked.
                If NameTrimmed <> "" AndAlso NameTrimmed <> Segments(Segments.GetLength(0) - 1) Then
                    Return "Tag Group Name '" & NameTrimmed & "' does not match the last segment of Path '" & GroupPath & "'"
                End If
            End If

            ' Ensure all Groups exist
            Dim localGroup As ClassGroup = BaseGroup
            Dim subGroup As ClassGroup = Nothing
            ' Every missing level is created on the way down, before any column value is checked,
            ' so a later error return still leaves the new groups in the tree. The loop runs at
            ' least once, so subGroup is the deepest group afterwards.
            For Level As Integer = 0 To Segments.GetLength(0) - 1
                subGroup = localGroup.GetGroup(Segments(Level))
                If subGroup Is Nothing Then
                    localGroup.AddGroup(Segments(Level))
                    ' The group is fetched again after AddGroup; if it is still Nothing, the
                    ' import of this block stops here.
                    subGroup = localGroup.GetGroup(Segments(Level))
                    If subGroup Is Nothing Then Return "Unable to create Tag Group '" & GroupPath & "'"
                End If
                localGroup = subGroup
            Next Level

            ' gi starts from the group's current values, so properties missing from Block keep
            ' their values. A type of -1 means no type, and level 0 means no ISA-95 level.
            Dim gi As New GroupInfo()
            gi.Name = subGroup.Name
            gi.Isa95Level = CInt(subGroup.Isa95Level)
            gi.Isa95WorkCenterType = If(subGroup.Isa95WorkCenterType.HasValue, CInt(subGroup.Isa95WorkCenterType.Value), -1)
            gi.Isa95WorkUnitType = If(subGroup.Isa95WorkUnitType.HasValue, CInt(subGroup.Isa95WorkUnitType.Value), -1)
            gi.ExportNameOverride = subGroup.ExportNameOverride
            gi.SiteId = subGroup.SiteId
            gi.WorkUnitId = subGroup.WorkUnitId
            gi.EquipmentModuleId = subGroup.EquipmentModuleId
            gi.ControlModuleId = subGroup.ControlModuleId

            If Block.ContainsKey("ISA95 Lvl") Then
                Dim ValueTrimmed As String = Block("ISA95 Lvl").Trim()
                If ValueTrimmed = "" Then
                    gi.Isa95Level = 0
                Else
                    Dim Level As Isa95Level
                    ' Enum names match without regard to case, and Enum.TryParse also accepts
                    ' numeric text.
                    If [Enum].TryParse(ValueTrimmed, True, Level) Then
                        gi.Isa95Level = CInt(Level)
                    Else
                        ' Returning here skips the update, so the group keeps its old properties.
                        ' Groups created above are not removed.
                        Return "Unknown ISA-95 Level '" & ValueTrimmed & "' for Tag Group '" & GroupPath & "'"
                    End If
                End If
            End If

            If Block.ContainsKey("WkCtr Type") Then
                Dim ValueTrimmed As String = Block("WkCtr Type").Trim()
                If ValueTrimmed = "" Then
                    gi.Isa95WorkCenterType = -1
                Else
                    Dim WorkCenterType As Isa95WorkCenterType
                    If [Enum].TryParse(ValueTrimmed, True, WorkCenterType) Then
                        gi.Isa95WorkCenterType = CInt(WorkCenterType)
                    Else
                        Return "Unknown Work Center Type '" & ValueTrimmed & "' for Tag Group '" & GroupPath & "'"
                    End If
                End If
            End If

            If Block.ContainsKey("WkUnit Type") Then
                Dim ValueTrimmed As String = Block("WkUnit Type").Trim()
                If ValueTrimmed = "" Then
                    gi.Isa95WorkUnitType = -1
                Else
                    Dim WorkUnitType As Isa95WorkUnitType
                    If [Enum].TryParse(ValueTrimmed, True, WorkUnitType) Then
                        gi.Isa95WorkUnitType = CInt(WorkUnitType)
                    Else
                        Return "Unknown Work Unit Type '" & ValueTrimmed & "' for Tag Group '" & GroupPath & "'"
                    End If
                End If
            End If

            ' A blank cell clears the value to Nothing. Export writes Nothing as blank, so the
            ' value round-trips.
            If Block.ContainsKey("ExpName") Then gi.ExportNameOverride = GroupCSVTextOrNothing(Block("ExpName"))
            If Block.ContainsKey("Site Id") Then gi.SiteId = GroupCSVTextOrNothing(Block("Site Id"))
            If Block.ContainsKey("WkUnit Id") Then gi.WorkUnitId = GroupCSVTextOrNothing(Block("WkUnit Id"))
            If Block.ContainsKey("EqMod Id") Then gi.EquipmentModuleId = GroupCSVTextOrNothing(Block("EqMod Id"))
            If Block.ContainsKey("CtlMod Id") Then gi.ControlModuleId = GroupCSVTextOrNothing(Block("CtlMod Id"))

            ' Update the group properties
            Dim gpu As Get_GroupsResult = OASTagGroups.SecureUpdateGroupProperties(SecUserName, SecPasswordEncrypted, GroupPath, gi, True)
            ' A Nothing result is treated as a failed update. Otherwise the service's own error
            ' text is returned.
            If gpu Is Nothing Then Return "Error updating Tag Group '" & GroupPath & "'"
            If Not gpu.Success Then Return gpu.ErrorString

            Return ""

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: ApplyGroupCSVBlock: Main Exception: " & ex.Message)
            ' The exception text is returned to the caller as well as logged.
            Return "Error updating Tag Group '" & GroupPath & "': " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the CSV value of one Group column property for a group
    ''' ("Path" returns GroupPath). Unknown property names evaluate to an empty string.
    ''' </summary>
    Friend Shared Function GroupCSVValue(ByVal localGroup As ClassGroup _
                                        , ByVal GroupPath As String _
                                        , ByVal PropertyName As String _
                                        ) As String

        If localGroup Is Nothing Then Return ""

        Select Case PropertyName
            Case "Path"
                Return GroupPath
            Case "Name"
                Return localGroup.Name
            Case "ExpName"
                Return If(localGroup.ExportNameOverride, "")
            Case "ISA95 Lvl"
                ' Level 0 is written as blank, and import turns a blank level back into 0, so the
                ' value round-trips.
                If CInt(localGroup.Isa95Level) = 0 Then Return ""
                Return localGroup.Isa95Level.ToString()
            Case "Site Id"
                Return If(localGroup.SiteId, "")
            Case "WkCtr Type"
                ' The enum name is written, which import parses back. A group with no type gives
                ' blank, which import stores as -1.
                If localGroup.Isa95WorkCenterType.HasValue Then Return localGroup.Isa95WorkCenterType.Value.ToString()
                Return ""
            Case "WkUnit Type"
                If localGroup.Isa95WorkUnitType.HasValue Then Return localGroup.Isa95WorkUnitType.Value.ToString()
                Return ""
            Case "WkUnit Id"
                Return If(localGroup.WorkUnitId, "")
            Case "EqMod Id"
                Return If(localGroup.EquipmentModuleId, "")
            Case "CtlMod Id"
                Return If(localGroup.ControlModuleId, "")
            Case Else
                Return ""
        End Select

    End Function

End Class
