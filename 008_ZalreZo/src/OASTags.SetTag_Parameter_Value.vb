' Applies a list of property values to one parameter of a tag and, while runtime runs, routes that
' parameter to the drivers and tag links that now depend on it. SetTag_Parameter_Value picks the
' target parameter and, for an alarm limit, uses HasAlarmLimit, EnablesAlarm, AddAlarmLimit and
' AlarmLimitOf to find it or create it first. It then writes each property and collects one
' failure line per rejected write. During a runtime CSV import, the follow-up goes to
' QueueImportedParameter, which appends rows to the shared ListFromCSVImport lists through
' QueueLink. Any other runtime change calls the driver layer directly, and KeepsDriverScan makes
' the add-or-remove decision on both paths.
Imports System.Text

Partial Friend Class OASTags

#Region "Set Tag Parameter Value"

    ''' <summary>
    ''' Sets properties of one parameter ("Value" or an alarm limit) of a tag: the mirror of
    ''' localGetTag_Parameter_ValueProcess, with the same property names (those of the CSV
    ''' headings) and values in the form it gives back, each set through
    ''' ClassParameter.WriteValueForProperty in the order given. An alarm limit the tag does not
    ''' have is added first, except from a CSV import, where a row carries every limit column:
    ''' there the limit is added only when the row enables it. Returns "" when every property
    ''' was set, else one line per failure.
    ''' </summary>
    Friend Shared Function SetTag_Parameter_Value(ByVal Parameter As String, ByVal Properties() As String, ByVal Values() As Object, ByVal Tag As ClassTag, ByVal Version As Integer, ByVal FromCSVImport As Boolean, ByVal CommonTime As DateTime) As String

        ' A missing tag is reported as one failure line; an empty or absent property list is
        ' treated as nothing to do and counts as success.
        If Tag Is Nothing Then Return "Cannot Set Tag Parameter, Tag does not exist" & vbCrLf
        If Properties Is Nothing OrElse Properties.Length = 0 Then Return ""

        ' FullName is used only in messages; for example, ReferencePath "Area1" and Name "Pump"
        ' give "Area1.Pump", while a tag with an empty ReferencePath uses its name alone.
        Dim FullName As String = If(Tag.ReferencePath = "", Tag.Name, Tag.ReferencePath & "." & Tag.Name)

        Try

            Dim Target As ClassParameter
            ' The parameter name selects the ClassParameter to write; every branch that does not
            ' assign Target returns before Target is read.
            Select Case Parameter
                Case "Tag"
                    ' The tag name column names the tag; it is no property.
                    Return ""
                Case "Value"
                    Target = Tag.Value
                Case "HighHighAlarmLimit", "HighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit", "DigitalAlarmLimit", "ROCAlarmLimit"
                    ' Outside a CSV import, any write to a missing limit creates it. From an
                    ' import, a HighAlarmLimit row whose AlarmEnable is "0" or blank leaves the
                    ' tag without that limit and reports success, while "1" or "True" creates it.
                    If Not HasAlarmLimit(Tag, Parameter) Then
                        If FromCSVImport AndAlso Not EnablesAlarm(Properties, Values) Then Return ""
                        AddAlarmLimit(Tag, Parameter, CommonTime)
                    End If
                    ' The limit is looked up after AddAlarmLimit so that a newly created limit is
                    ' found; if it still does not exist, the check below reports it.
                    Target = AlarmLimitOf(Tag, Parameter)
                Case Else
                    Return "Tag " & FullName & ": Cannot Set Tag Parameter, Invalid Parameter: " & Parameter & vbCrLf
            End Select

            If Target Is Nothing Then Return "Tag " & FullName & ": Cannot Set Tag Parameter, Parameter does not exist: " & Parameter & vbCrLf

            ' The source is captured before any write because the writes may change it; the
            ' runtime branches below compare it with the new state to decide whether the parameter
            ' must leave driver scan.
            Dim WasDriverSourced As Boolean = Target.ParameterSourceIsDriverInterface
            Dim Errors As New StringBuilder
            ' Each property is written independently, so a failure does not stop the later ones.
            ' If Values is shorter than Properties, the missing entries are written as Nothing;
            ' surplus values are ignored.
            For PropertyIndex As Integer = 0 To Properties.Length - 1
                Dim PropertyValue As Object = If(Values IsNot Nothing AndAlso PropertyIndex < Values.Length, Values(PropertyIndex), Nothing)
                Dim Result As String = Target.WriteValueForProperty(Properties(PropertyIndex), PropertyValue, CommonTime)
                ' Each failure becomes one line, for example "Tag Area1.Pump: Value " followed by
                ' the text returned by WriteValueForProperty.
                If Result <> "" Then Errors.Append("Tag ").Append(FullName).Append(": ").Append(Parameter).Append(" ").Append(Result).Append(vbCrLf)
            Next
            ' Outside runtime, only the configuration changes: nothing is queued or sent to
            ' drivers here.
            If FromCSVImport AndAlso OASRuntime.m_InRuntime Then
                QueueImportedParameter(Tag, Parameter, Target, WasDriverSourced)
            ElseIf OASRuntime.m_InRuntime Then
                ' Any other change goes to the drivers at once, as an import commits its lists.
                If KeepsDriverScan(Target) Then
                    ' A parameter that must be scanned is registered with the driver layer as a
                    ' single-element batch.
                    OASDrivers.AddDriverInterfaceTags({Tag.Name}, {Tag.ReferencePath}, {Parameter}, False, "", False)
                ElseIf WasDriverSourced Then
                    ' Removal happens only when the parameter was driver-sourced before the writes
                    ' and no longer qualifies for scan; a parameter that never was driver-sourced
                    ' is left alone.
                    OASDrivers.RemoveDriverInterfaceTags({Target.FullTagPathWithParameter})
                End If
            End If
            ' An empty string means every property was set.
            Return Errors.ToString

        Catch ex As Exception
            ' Writes completed before the exception are not undone here. The exception is logged
            ' only when m_LogErrors is set, but it is always returned as a failure line.
            If m_LogErrors Then LogError("Tags: SetTag_Parameter_Value: " & FullName & " " & Parameter & ": " & ex.Message)
            Return "Tag " & FullName & ": Error Setting " & Parameter & ": " & ex.Message & vbCrLf
        End Try

    End Function

    ''' <summary>
    ''' Hands a parameter that a CSV import (REST create and update among them) set while runtime
    ''' runs on, as ActivateRuntimeTags does at the start of runtime: it goes into the
    ''' ListFromCSVImport lists that localProcessCSVImport commits once the import is done. A
    ''' parameter read from a driver that keeps it on scan goes into the driver add lists, one that
    ''' no longer does into the remove list; each tag its properties take values from goes with it
    ''' into the lists of that link; and when client tag links already take this parameter as their
    ''' source (made before the parameter was), it goes into the refresh list, so they get its value.
    ''' </summary>
    Private Shared Sub QueueImportedParameter(ByVal Tag As ClassTag, ByVal Parameter As String, ByVal P As ClassParameter, ByVal WasDriverSourced As Boolean)
        ' This is the same decision the non-import path makes, but the rows are deferred to lists
        ' that are committed after the whole import.
        If KeepsDriverScan(P) Then
            m_AddDriverInterfaceTags_SendTagNames_ListFromCSVImport.Add(Tag.Name)
            m_AddDriverInterfaceTags_ReferenceGroups_ListFromCSVImport.Add(Tag.ReferencePath)
            m_AddDriverInterfaceTags_ParameterTypeStrings_ListFromCSVImport.Add(Parameter)
        ElseIf WasDriverSourced Then
            m_RemoveDriverInterfaceTags_ListFromCSVImport.Add(P.FullTagPathWithParameter)
        End If
        ' Each list group is passed in the fixed order source, target tag, reference group and
        ' parameter, which is the order QueueLink fills. A parameter can add rows to several
        ' groups when several of the conditions below hold.
        If P.ParameterSource = ClassParameter.ParameterSourceType.Tag Then QueueLink({m_AddClientTags_TagClientItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.TagClientItem, Tag, Parameter)
        If P.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag Then QueueLink({m_AddUDPClientTags_ClientTagSourceTags_ListFromCSVImport, m_AddUDPClientTags_ClientTagTargetTags_ListFromCSVImport, m_AddUDPClientTags_ClientTagReferenceGroups_ListFromCSVImport, m_AddUDPClientTags_ClientTagParameterTypeStrings_ListFromCSVImport}, P.UDPClientItem, Tag, Parameter)
        ' A JSON source takes its source tags the same way a calculation does, but only for the
        ' "Value" parameter; a JSON alarm limit queues no calculation links.
        If P.ParameterSource = ClassParameter.ParameterSourceType.Calc OrElse (Parameter = "Value" AndAlso P.ParameterSource = ClassParameter.ParameterSourceType.JSON) Then
            ' One row is queued per source tag the calculation reads, so a calculation reading
            ' three tags adds three rows to each of the four lists.
            For Each SourceTag As String In P.GetCalcSourceTags
                QueueLink({m_AddClientTags_CalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_CalcTagClientItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_CalcTagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_CalcTagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, SourceTag, Tag, Parameter)
            Next
        End If
        ' Calculation and the Append, Overwrite and Preset modes exclude each other, and any other
        ' SetAlarmText mode queues no alarm-text link.
        If P.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
            For Each SourceTag As String In P.GetSetAlarmTextCalcSourceTags
                QueueLink({m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, SourceTag, Tag, Parameter)
            Next
        ElseIf P.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append OrElse P.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite OrElse P.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
            QueueLink({m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.SetAlarmTextTag, Tag, Parameter)
        End If
        ' Each of the following flags independently links one source tag to this parameter; a flag
        ' that is set with a blank tag name is skipped by QueueLink.
        If P.HasTagTarget Then QueueLink({m_AddClientTags_TargetTagAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TargetTagAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TargetTagAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TargetTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.TargetTag, Tag, Parameter)
        If P.ResetTimeOnAndCount Then QueueLink({m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.ResetTimeOnAndCountTag, Tag, Parameter)
        If P.Total_Active_By_Tag Then QueueLink({m_AddClientTags_TagClientTotal_Active_Tag_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientTotal_Active_Tag_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientTotal_Active_Tag_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientTotal_Active_Tag_ClientTagParameterTypeStrings_ListFromCSVImport}, P.Total_Active_Tag, Tag, Parameter)
        If P.Total_Gain_By_Tag Then QueueLink({m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagParameterTypeStrings_ListFromCSVImport}, P.Total_Gain_Tag, Tag, Parameter)
        If P.Total_Reset_By_Tag Then QueueLink({m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagParameterTypeStrings_ListFromCSVImport}, P.Total_Reset_Tag, Tag, Parameter)
        If P.UseTagValueForTableName Then QueueLink({m_AddClientTags_TagClientTableNameItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientTableNameItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientTableNameItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientTableNameItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.TagForTableName, Tag, Parameter)
        If P.UseTagValueForWhereString Then QueueLink({m_AddClientTags_TagClientWhereStringItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientWhereStringItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientWhereStringItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientWhereStringItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.TagForWhereString, Tag, Parameter)
        If P.UseTagValueForOrderByString Then QueueLink({m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.TagForOrderByString, Tag, Parameter)
        If P.OPCEnableComm Then QueueLink({m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.OPCEnableCommTag, Tag, Parameter)
        If P.DriverInterfaceEnableComm Then QueueLink({m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.DriverInterfaceEnableCommTag, Tag, Parameter)
        If P.QualityStatsResetByTag Then QueueLink({m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.QualityStatsResetTag, Tag, Parameter)
        If P.AlarmEnableWithTag Then QueueLink({m_AddClientTags_AlarmEnableWithTagAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_AlarmEnableWithTagAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_AlarmEnableWithTagAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_AlarmEnableWithTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.AlarmEnableTag, Tag, Parameter)
        If P.EnableDeviceRead Then QueueLink({m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.DeviceReadTag, Tag, Parameter)
        If P.DriverInterfaceEnableDeviceRead Then QueueLink({m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.DriverInterfaceDeviceReadTag, Tag, Parameter)
        If P.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue Then QueueLink({m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagSourceTags_ListFromCSVImport, m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagTargetTags_ListFromCSVImport, m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagReferenceGroups_ListFromCSVImport, m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagParameterTypeStrings_ListFromCSVImport}, P.TagForSourceOnBadQuality, Tag, Parameter)
        ' colTagClientValues is locked because it is shared state; the presence of the path means
        ' existing client links already use this parameter, so those links need a refresh once the
        ' parameter exists.
        SyncLock ModuleCommon.colTagClientValues
            If ModuleCommon.colTagClientValues.ContainsKey(P.FullTagPathWithParameter) Then m_AllClientTags_RefreshAllClientTagData_ListFromCSVImport.Add(P.FullTagPathWithParameter)
        End SyncLock
    End Sub

    ''' <summary>A parameter read from a driver that keeps it on scan.</summary>
    Private Shared Function KeepsDriverScan(ByVal P As ClassParameter) As Boolean
        ' All three conditions must hold. A driver-sourced parameter with communication disabled
        ' therefore counts as off scan, and the callers remove it if it was driver-sourced before.
        Return P.ParameterSourceIsDriverInterface AndAlso P.EnableDriverInterfaceComm AndAlso P.NeedToKeepOnScanDriverInterface
    End Function

    ''' <summary>One row of a link: the source tag, this tag, its group and the parameter, into the four parallel lists of the link.</summary>
    Private Shared Sub QueueLink(ByVal Lists As List(Of String)(), ByVal SourceTag As String, ByVal Tag As ClassTag, ByVal Parameter As String)
        ' A blank source is skipped before anything is added, and the four lists are always
        ' appended together. This keeps them parallel, so index n in each list describes the same
        ' link.
        If SourceTag = "" Then Return
        Lists(0).Add(SourceTag) : Lists(1).Add(Tag.Name) : Lists(2).Add(Tag.ReferencePath) : Lists(3).Add(Parameter)
    End Sub

    ''' <summary>
    ''' Returns True if any AlarmEnable column reads "1" or parses as a true Boolean, such as "True"
    ''' or "true". Values such as "0", "False", blank, "yes", a missing value or a Nothing Values
    ''' array all give False.
    ''' </summary>
    Private Shared Function EnablesAlarm(ByVal Properties() As String, ByVal Values() As Object) As Boolean
        For PropertyIndex As Integer = 0 To Properties.Length - 1
            If Properties(PropertyIndex) = "AlarmEnable" AndAlso Values IsNot Nothing AndAlso PropertyIndex < Values.Length AndAlso Values(PropertyIndex) IsNot Nothing Then
                Dim Text As String = Values(PropertyIndex).ToString.Trim
                Dim Enabled As Boolean
                If Text = "1" OrElse (Boolean.TryParse(Text, Enabled) AndAlso Enabled) Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A name that is not one of the six limits gives False, although the caller only passes limit
    ''' names.
    ''' </summary>
    Private Shared Function HasAlarmLimit(ByVal Tag As ClassTag, ByVal Parameter As String) As Boolean
        Select Case Parameter
            Case "HighHighAlarmLimit" : Return Tag.IsHighHighAlarmLimit
            Case "HighAlarmLimit" : Return Tag.IsHighAlarmLimit
            Case "LowAlarmLimit" : Return Tag.IsLowAlarmLimit
            Case "LowLowAlarmLimit" : Return Tag.IsLowLowAlarmLimit
            Case "DigitalAlarmLimit" : Return Tag.IsDigitalAlarmLimit
            Case "ROCAlarmLimit" : Return Tag.IsROCAlarmLimit
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Creation goes through the tag's CheckIf method for that limit, with the import's common
    ''' time; an unknown name does nothing.
    ''' </summary>
    Private Shared Sub AddAlarmLimit(ByVal Tag As ClassTag, ByVal Parameter As String, ByVal CommonTime As DateTime)
        Select Case Parameter
            Case "HighHighAlarmLimit" : Tag.CheckIfHighHighAlarmLimit(CommonTime)
            Case "HighAlarmLimit" : Tag.CheckIfHighAlarmLimit(CommonTime)
            Case "LowAlarmLimit" : Tag.CheckIfLowAlarmLimit(CommonTime)
            Case "LowLowAlarmLimit" : Tag.CheckIfLowLowAlarmLimit(CommonTime)
            Case "DigitalAlarmLimit" : Tag.CheckIfDigitalAlarmLimit(CommonTime)
            Case "ROCAlarmLimit" : Tag.CheckIfROCAlarmLimit(CommonTime)
        End Select
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown name or an absent limit, and the caller turns that into a
    ''' "Parameter does not exist" failure line.
    ''' </summary>
    Private Shared Function AlarmLimitOf(ByVal Tag As ClassTag, ByVal Parameter As String) As ClassParameter
        Select Case Parameter
            Case "HighHighAlarmLimit" : Return Tag.HighHighAlarmLimit
            Case "HighAlarmLimit" : Return Tag.HighAlarmLimit
            Case "LowAlarmLimit" : Return Tag.LowAlarmLimit
            Case "LowLowAlarmLimit" : Return Tag.LowLowAlarmLimit
            Case "DigitalAlarmLimit" : Return Tag.DigitalAlarmLimit
            Case "ROCAlarmLimit" : Return Tag.ROCAlarmLimit
        End Select
        Return Nothing
    End Function

#End Region

End Class
