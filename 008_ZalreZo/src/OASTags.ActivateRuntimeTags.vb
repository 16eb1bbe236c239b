' Activates a batch of ClassTag objects for runtime in two phases. Inside a fixed nest of eight
' locks, each non-null tag is started with the shared localTime and bound into the shared update
' tables through instance delegates keyed on its path. It also gets file-source work items on the
' file data source queue, and any client items saved under its name are handed back to it. Each
' parameter is then scanned to fill local parallel lists with subscription rows and trend names.
' After the locks are released, each non-empty row group goes to its subsystem in one call, and
' the trend and MQTT registrations always run.
Imports System.Collections.Concurrent
Imports System.Linq.Expressions
Imports MongoDB.Driver
Imports MongoDB.Driver.Core.DependencyInjection
Imports OASConnectionInterfaces
Imports OASDriver_TagProcessing
Imports BrateRa.DriverLibrary
Imports Org.BouncyCastle.Tls
Imports UAClientComm_Namespace
Imports NormeTra.UaBase
Imports NormeTra.UaServer

Partial Friend Class OASTags
	''' <summary>
	''' Registers every non-null tag in tags for runtime. Each tag gets delegates in the shared
	''' update tables for alarm disable, time-on, averages, refresh, rate of change, date-time
	''' sources, totals and simulation, and its file sources are queued. Every source and dependency
	''' tag a parameter needs is collected into parallel lists and handed to the driver, client-tag,
	''' UDP, trend and MQTT subsystems after the locks are released. Null entries in tags are
	''' skipped. RuntimeAlreadyActive is passed unchanged to every AddClientTags and
	''' AddUDPClientTags call. localTime goes to StartingRuntime and to SetCommonTime of every
	''' enabled alarm limit, so all tags in one call share the same time.
	''' </summary>
	Private Shared Sub ActivateRuntimeTags(ByVal tags() As ClassTag, ByVal localTime As Date, ByVal RuntimeAlreadyActive As Boolean)
        ' Everything below runs inside this one Try. If any step throws, control goes straight to
        ' the Catch at the end. Tags already handled keep their delegates and queued file entries,
        ' the current tag may be left with only part of its registration, and later tags are not
        ' touched. None of the hand-off calls after the lock nest runs, so every row collected so
        ' far is dropped. SyncLock releases each lock it holds as the exception passes out of it,
        ' so no lock stays held after a failure.
        Try
            ' Each group of lists is parallel. Entry i of a group's ParamNames, RefPath or
            ' ReferencePath, ItemType and ToAdd lists together describes one subscription row.
            ' Every Add must therefore be made to all lists of the group together and in the same
            ' order, or rows shift and a source tag is bound to the wrong parameter. ItemType
            ' names the parameter the row belongs to ("Value", "HighHighAlarmLimit" and so on).
            ' The num counter next to each group only gates the hand-off call after the loop, and
            ' must be incremented once per row.
            Dim arrOPCItemToAdd As New List(Of String)
            ' Entry i is the access path for the OPC item at entry i of arrOPCItemToAdd, copied as
            ' it stands, including an empty string. Value adds a row to the OPC group only when
            ' something needs its item kept on scan. An enabled limit adds one whenever its
            ' source, item and EnableOPCComm qualify. One tag can therefore add from zero to seven
            ' rows here, and numOPCTags ends equal to the length of each of the five OPC lists.
            Dim arrOPCItemsOPCAccessPathAdd As New List(Of String)
            ' The ParamNames lists of every group hold the bare tag Name, not the full path, and
            ' the path goes into the RefPath or ReferencePath entry at the same index. For Pump
            ' under Plant.Line1, a row holds "Pump" in this list and "Plant.Line1" in the path
            ' list, and a root tag holds an empty path. A receiver that needs the full name has to
            ' join the two. Two tags with the same Name under different paths are told apart only
            ' by the path entry.
            Dim arrParamNames As New List(Of String)
            Dim arrRefPath As New List(Of String)
            ' The ItemType lists receive only seven literals in this method: "Value",
            ' "HighHighAlarmLimit", "HighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit",
            ' "DigitalAlarmLimit" and "ROCAlarmLimit". Each is written by the block that handles
            ' that parameter, so code that dispatches on the item type sees no other string from
            ' here. A copied block that keeps the wrong literal would attach a source to the wrong
            ' parameter of the right tag, and no error would be raised.
            Dim arrItemType As New List(Of String)

            ' These two lists are not parallel with the three driver-interface lists below them.
            ' Every non-null tag adds exactly one entry to each, whatever its source:
            ' "<TempName>.Value" and TempName. They feed the UDP broadcast and MQTT registration
            ' at the end. The ParamNames, RefPath and ItemType lists below get rows only for
            ' parameters that pass the driver-interface filter, so their length differs.
            Dim arrDriverInterfaceItemToAdd As New List(Of String)
            ' For tag Pump under Plant.Line1, this list gets "Plant.Line1.Pump" while
            ' arrDriverInterfaceItemToAdd gets "Plant.Line1.Pump.Value" at the same index. For a
            ' root tag the pair is "Pump" and "Pump.Value". Entry i here followed by ".Value"
            ' therefore always equals entry i of the list above. Despite the list's name, its
            ' strings are full tag paths, not ReferencePath values, and they are passed to
            ' AddMQTTBrokerTags as they stand.
            Dim arrDriverInterfaceItemsReferencePathAdd As New List(Of String)
            ' The three lists from here on grow together only when Value or an enabled limit
            ' passes the driver-interface test, one row per qualifying parameter. Their length
            ' equals numDriverInterfaceTags, and one tag can add between zero and seven rows. Only
            ' these three lists are handed to AddDriverInterfaceTags after the locks are released,
            ' while the two lists above go to the UDP broadcast and MQTT calls. For example, a tag
            ' whose Value and HighAlarmLimit both qualify adds two rows, item types "Value" then
            ' "HighAlarmLimit".
            Dim arrDriverInterfaceParamNames As New List(Of String)
            Dim arrDriverInterfaceRefPath As New List(Of String)
            Dim arrDriverInterfaceItemType As New List(Of String)

            ' numOPCTags is raised by exactly one next to each set of five OPC Adds, so after the
            ' loop it equals the length of each OPC list. Suppose a tag's Value qualifies for an
            ' OPC row and its HighHighAlarmLimit and LowAlarmLimit are enabled and OPC-sourced: it
            ' adds 3. Every num counter in this method follows the same pattern, one increment per
            ' row and never per tag. A counter that drifted from its lists would make the hand-off
            ' gate disagree with the data it passes.
            Dim numOPCTags As Integer = 0
            ' numTargetOPCTags counts rows in the five target OPC lists. No limit block touches
            ' these lists, so only Value can add such a row, and the count ends at most equal to
            ' the number of non-null entries in tags.
            Dim numTargetOPCTags As Integer = 0
            ' This counts rows in the driver-interface ParamNames, RefPath and ItemType lists
            ' only. It does not count the ItemToAdd list above, which grows for every tag.
            Dim numDriverInterfaceTags As Integer = 0
            ' A row here needs TargetEnable, a non-empty TargetOPCItem and TargetDestinationType
            ' OPCItem on Value. Entry i of this list is that TargetOPCItem, and entry i of the
            ' access-path list beside it is the TargetOPCAccessPath used with it. The owner and
            ' path entries work as in the other groups, and the item type is always "Value".
            Dim arrOPCTargetItemToAdd As New List(Of String)
            Dim arrOPCTargetItemsOPCAccessPathAdd As New List(Of String)
            Dim arrTargetParamNames As New List(Of String)
            Dim arrTargetRefPath As New List(Of String)
            Dim arrTargetItemType As New List(Of String)

            ' The target group holds TargetTag names in its ToAdd list and registers them as
            ' IsTargetTag.
            Dim numTargetTags As Integer = 0
            ' TargetDestinationType holds one value, so for a given Value at most one of the two
            ' target groups gets a row: OPCItem selects the target OPC group above and Tag selects
            ' this one. For example, a Value with TargetEnable on, destination Tag and TargetTag
            ' "Plant.Setpoint" adds ("Plant.Setpoint", "Pump", "Plant", "Value") here. That name
            ' is later passed on in the IsTargetTag call.
            Dim arrTargetTagAdd As New List(Of String)
            Dim arrTargetTagParamNames As New List(Of String)
            Dim arrTargetTagReferencePath As New List(Of String)
            Dim arrTargetTagItemType As New List(Of String)

            ' This is a shared scratch array. GetCalcSourceTags or GetSetAlarmTextCalcSourceTags
            ' reassigns it before every use, and its entries are copied into lists right away, so
            ' nothing carries over between parameters.
            Dim tagParts() As String = {}

            ' Plain Tag sources of Value and every enabled limit are collected here and registered
            ' with update type None.
            Dim numClientTagItems As Integer = 0
            ' One tag can add up to seven rows here: Value first, then the enabled limits in the
            ' order HighHigh, High, Low, LowLow, Digital, ROC. Each needs source type Tag and a
            ' non-empty TagClientItem. Take Pump under Plant with Value reading Plant.Flow and
            ' LowAlarmLimit reading Plant.MinFlow. It gives the rows (Plant.Flow, Pump, Plant,
            ' Value) and (Plant.MinFlow, Pump, Plant, LowAlarmLimit) in that order, and
            ' numClientTagItems grows by 2.
            Dim arrClientTagItemsToAdd As New List(Of String)
            Dim arrClientTagParamNames As New List(Of String)
            Dim arrClientTagReferencePath As New List(Of String)
            Dim arrClientTagItemType As New List(Of String)

            ' UDP client sources of Value and every enabled limit are collected here and
            ' registered with the UDP receiver.
            Dim numUDPClientTagItems As Integer = 0
            ' A parameter reaches this group only when its source is UDPClientTag and its
            ' UDPClientItem is non-empty. ParameterSource holds one value, so a parameter that
            ' adds a row here adds none to the plain client-tag group, the OPC group or the
            ' formula group. One tag can add up to seven rows, in the same Value-then-limits order
            ' as the client-tag group.
            Dim arrUDPClientTagItemsToAdd As New List(Of String)
            Dim arrUDPClientTagParamNames As New List(Of String)
            Dim arrUDPClientTagReferencePath As New List(Of String)
            Dim arrUDPClientTagItemType As New List(Of String)

            ' Alarm-text rows come only from limits in Append, Overwrite or Preset mode, one per
            ' limit. They register as SetAlarmText.
            Dim numDynamicAlarmTextTags As Integer = 0
            ' Entry i is the limit's SetAlarmTextTag, added with no check that it is non-empty. A
            ' limit in Append, Overwrite or Preset mode with a blank SetAlarmTextTag therefore
            ' still contributes a row with an empty source name. Each enabled limit adds at most
            ' one row, so one tag adds up to six. Value has no alarm-text block and never adds a
            ' row here.
            Dim arrSetAlarmTextFromTagToAdd As New List(Of String)
            Dim arrSetAlarmTextFromTagParamNames As New List(Of String)
            Dim arrSetAlarmTextFromTagReferencePath As New List(Of String)
            Dim arrSetAlarmTextFromTagItemType As New List(Of String)

            ' Rows here come from Calc formulas, plus JSON for Value. They register as
            ' CalcTagsAdded, and one owner may appear in several rows.
            Dim numCalcClientTagItems As Integer = 0
            ' A single parameter can add any number of rows here, one per name returned by
            ' GetCalcSourceTags. Take tag Mix under Plant, whose Value formula reads Plant.A and
            ' Plant.B and whose enabled HighHighAlarmLimit formula reads Plant.C. It adds three
            ' rows with item types Value, Value and HighHighAlarmLimit, and numCalcClientTagItems
            ' grows by 3. The count therefore measures formula inputs, not tags or parameters.
            Dim arrCalcClientTagItemsToAdd As New List(Of String)
            Dim arrCalcClientTagParamNames As New List(Of String)
            Dim arrCalcClientTagReferencePath As New List(Of String)
            Dim arrCalcClientTagItemType As New List(Of String)

            ' Rows here come from SetAlarmText Calculation formulas on alarm limits. They register
            ' as SetAlarmTextCalcTagsAdded.
            Dim numClientSetAlarmTextTags As Integer = 0
            ' Rows come from GetSetAlarmTextCalcSourceTags on enabled limits whose SetAlarmText is
            ' Calculation, one row per returned name. A limit's SetAlarmText has one value, so the
            ' limit feeds either this group or the single-row alarm-text group above, never both.
            ' Its Calc value formula can still add rows to the formula group at the same time.
            Dim arrSetAlarmTextClientTagToAdd As New List(Of String)
            Dim arrSetAlarmTextClientTagParamNames As New List(Of String)
            Dim arrSetAlarmTextClientTagReferencePath As New List(Of String)
            Dim arrSetAlarmTextClientTagItemType As New List(Of String)

            ' Rows here come from Value or any enabled limit with ResetTimeOnAndCount set. They
            ' register as ResetTimeOnAndCount.
            Dim numResetTimeOnAndCountTagItems As Integer = 0
            ' The source entry is the parameter's ResetTimeOnAndCountTag, added whenever
            ' ResetTimeOnAndCount is true with no check that the name is non-empty. Value and each
            ' enabled limit are tested with their own flag and tag, so one tag can add up to seven
            ' rows. Two parameters of the same tag may name the same reset source.
            Dim arrResetTimeOnAndCountTagItemsToAdd As New List(Of String)
            Dim arrResetTimeOnAndCountParamNames As New List(Of String)
            Dim arrResetTimeOnAndCountReferencePath As New List(Of String)
            Dim arrResetTimeOnAndCountItemType As New List(Of String)

            ' Rows here come from Value only. They register as Total_Active_By_Tag.
            Dim numTotal_Active_ByTags As Integer = 0
            ' The three total groups each need both their By_Tag flag and a non-empty tag name on
            ' Value. Because they are separate groups, a Value with all three enabled adds one row
            ' to each. All three rows share the owner, path and item type "Value", but their
            ' sources are Total_Active_Tag, Total_Gain_Tag and Total_Reset_Tag respectively.
            ' Limits never add rows to any of them.
            Dim arrTotal_Active_ByTag_ToAdd As New List(Of String)
            Dim arrTotal_Active_ByTag_ParamNames As New List(Of String)
            Dim arrTotal_Active_ByTag_ReferencePath As New List(Of String)
            Dim arrTotal_Active_ByTag_ItemType As New List(Of String)

            ' Gain-by-tag rows come from Value only and register as Total_Gain_By_Tag.
            Dim numTotal_Gain_ByTags As Integer = 0
            ' Entry i is the Total_Gain_Tag of the owning Value. The row is skipped when the name
            ' is blank even if Total_Gain_By_Tag is set, so the count is at most one per tag.
            Dim arrTotal_Gain_ByTag_ToAdd As New List(Of String)
            Dim arrTotal_Gain_ByTag_ParamNames As New List(Of String)
            Dim arrTotal_Gain_ByTag_ReferencePath As New List(Of String)
            Dim arrTotal_Gain_ByTag_ItemType As New List(Of String)

            ' Reset-by-tag rows come from Value only and register as Total_Reset_By_Tag.
            Dim numTotal_Reset_ByTags As Integer = 0
            ' Entry i is the Total_Reset_Tag of the owning Value. The same both-conditions rule
            ' applies as in the active and gain groups, with the same limit of one row per tag.
            Dim arrTotal_Reset_ByTag_ToAdd As New List(Of String)
            Dim arrTotal_Reset_ByTag_ParamNames As New List(Of String)
            Dim arrTotal_Reset_ByTag_ReferencePath As New List(Of String)
            Dim arrTotal_Reset_ByTag_ItemType As New List(Of String)

            ' Rows here come from Value and enabled limits. They register as TableName, and the
            ' where and order-by groups follow the same pattern.
            Dim numTableNameFromTags As Integer = 0
            ' The TableName, WhereString and OrderByString groups add a row whenever their
            ' UseTagValueFor flag is set, and pass the named tag on as it stands with no emptiness
            ' check. Value and each enabled limit are tested separately, so one tag can add up to
            ' seven rows to each of the three groups. A parameter with all three flags set adds
            ' one row to each.
            Dim arrTableNameFromTagToAdd As New List(Of String)
            Dim arrTableNameFromTagParamNames As New List(Of String)
            Dim arrTableNameFromTagReferencePath As New List(Of String)
            Dim arrTableNameFromTagItemType As New List(Of String)

            ' Where-string rows come from Value and enabled limits and register as WhereString.
            Dim numWhereClauseFromTags As Integer = 0
            ' Entry i is the TagForWhereString of the parameter named by the item type at entry i,
            ' and a blank name is passed on unchanged.
            Dim arrWhereClauseFromTagToAdd As New List(Of String)
            Dim arrWhereClauseFromTagParamNames As New List(Of String)
            Dim arrWhereClauseFromTagReferencePath As New List(Of String)
            Dim arrWhereClauseFromTagItemType As New List(Of String)

            ' Order-by rows come from Value and enabled limits and register as OrderByString.
            Dim numOrderByStringFromTags As Integer = 0
            ' Entry i is the TagForOrderByString of its parameter. For the limits the flag is read
            ' as UseTagValueForOrderByString() with parentheses, which VB treats the same as the
            ' bare form used for Value, so both spellings test the same thing.
            Dim arrOrderByStringFromTagToAdd As New List(Of String)
            Dim arrOrderByStringFromTagParamNames As New List(Of String)
            Dim arrOrderByStringFromTagReferencePath As New List(Of String)
            Dim arrOrderByStringFromTagItemType As New List(Of String)

            ' The enable-comm control tags are collected per parameter. The OPC and
            ' driver-interface kinds use separate groups and update types.
            Dim numIsOPCEnableCommTags As Integer = 0
            ' A row needs the parameter's OPCEnableComm flag and a non-empty OPCEnableCommTag.
            ' OPCEnableComm is a different property from EnableOPCComm, which gates the OPC item
            ' rows, so swapping the two in an edit would change which parameters get which rows.
            ' Example: Value with OPCEnableComm on and OPCEnableCommTag "Plant.CommOn" adds
            ' ("Plant.CommOn", "Pump", "Plant", "Value").
            Dim arrIsOPCEnableCommTagToAdd As New List(Of String)
            Dim arrIsOPCEnableCommTagParamNames As New List(Of String)
            Dim arrIsOPCEnableCommTagReferencePath As New List(Of String)
            Dim arrIsOPCEnableCommTagItemType As New List(Of String)

            ' Driver-interface enable-comm rows register as IsDriverInterfaceEnableCommTag.
            Dim numIsDriverInterfaceEnableCommTags As Integer = 0
            ' A row needs DriverInterfaceEnableComm and a non-empty DriverInterfaceEnableCommTag.
            ' The driver-interface item rows test a separate property, EnableDriverInterfaceComm.
            ' A parameter can therefore have an enable-comm source listed here while its own item
            ' row is withheld, or the reverse.
            Dim arrIsDriverInterfaceEnableCommTagToAdd As New List(Of String)
            Dim arrIsDriverInterfaceEnableCommTagParamNames As New List(Of String)
            Dim arrIsDriverInterfaceEnableCommTagReferencePath As New List(Of String)
            Dim arrIsDriverInterfaceEnableCommTagItemType As New List(Of String)

            ' Quality-stats reset rows come from Value only and register as
            ' IsQualityStatsResetByTag.
            Dim numIsQualityStatsResetByTags As Integer = 0
            ' Value adds a row only when QualityStatsResetByTag is true and QualityStatsResetTag
            ' is non-empty, so the count is at most one per tag. The limits' quality settings play
            ' no part.
            Dim arrIsQualityStatsResetByTagToAdd As New List(Of String)
            Dim arrIsQualityStatsResetByTagParamNames As New List(Of String)
            Dim arrIsQualityStatsResetByTagReferencePath As New List(Of String)
            Dim arrIsQualityStatsResetByTagItemType As New List(Of String)

            ' This group and the driver-interface device-read group below both register as
            ' ExecuteDeviceRead.
            Dim numIsInitiateDeviceReadTagTags As Integer = 0
            ' Rows need EnableDeviceRead and a non-empty DeviceReadTag on the parameter, and entry
            ' i holds that DeviceReadTag. Value and each enabled limit are tested separately, so
            ' one tag can add up to seven rows.
            Dim arrIsInitiateDeviceReadTagToAdd As New List(Of String)
            Dim arrIsInitiateDeviceReadTagParamNames As New List(Of String)
            Dim arrIsInitiateDeviceReadTagReferencePath As New List(Of String)
            Dim arrIsInitiateDeviceReadTagItemType As New List(Of String)

            ' Driver-interface device-read rows register as ExecuteDeviceRead, the same update
            ' type as the group above.
            Dim numIsDriverInterfaceExecuteDeviceReadTagTags As Integer = 0
            ' Rows need DriverInterfaceEnableDeviceRead and a non-empty
            ' DriverInterfaceDeviceReadTag. The same flag also narrows which parameters get a
            ' driver-interface item row. Turning it on for a source other than ABClassic, ABLogix,
            ' ABSmart, Siemens or oBIX removes the parameter's row from the driver-interface
            ' group. It then gets a row here only if its DriverInterfaceDeviceReadTag is named,
            ' and otherwise gets neither row.
            Dim arrIsDriverInterfaceExecuteDeviceReadTagToAdd As New List(Of String)
            Dim arrIsDriverInterfaceExecuteDeviceReadTagParamNames As New List(Of String)
            Dim arrIsDriverInterfaceExecuteDeviceReadTagReferencePath As New List(Of String)
            Dim arrIsDriverInterfaceExecuteDeviceReadTagItemType As New List(Of String)

            ' Rows here come from parameters whose bad-quality source is SetToTagValue. They
            ' register as SourceTagValueForBadQuality.
            Dim numSourceValuesOnBadQualityIsTagValue As Integer = 0
            ' Entry i is TagForSourceOnBadQuality, added only when SourceValuesOnBadQuality equals
            ' SetToTagValue and the name is non-empty. Every other bad-quality mode adds nothing.
            ' Value and each enabled limit are tested separately, so one tag can add up to seven
            ' rows.
            Dim arrSourceValuesOnBadQualityTagValueToAdd As New List(Of String)
            Dim arrSourceValuesOnBadQualityTagValueParamNames As New List(Of String)
            Dim arrSourceValuesOnBadQualityTagValueReferencePath As New List(Of String)
            Dim arrSourceValuesOnBadQualityTagValueItemType As New List(Of String)

            ' Rows here come only from alarm limits and register as AlarmEnableWithTag.
            Dim numAlarmEnableWarningWithTags As Integer = 0
            ' Entry i is the limit's AlarmEnableTag, added whenever AlarmEnableWithTag is true
            ' with no emptiness check, so a blank name travels on as a source. Each enabled limit
            ' adds at most one row, so one tag adds up to six.
            Dim arrAlarmEnableWarningWithTagToAdd As New List(Of String)
            Dim arrAlarmEnableWarningWithTagParamNames As New List(Of String)
            Dim arrAlarmEnableWarningWithTagReferencePath As New List(Of String)
            Dim arrAlarmEnableWarningWithTagItemType As New List(Of String)

            ' Each entry is a full parameter name for the trend charts, one per trend parameter of
            ' each tag.
            Dim arrTrendTagNames As New List(Of String)

            ' Locks are always taken in this order: AllPreviousClientTags, refresh values,
            ' date-time updates, total updates, simulation updates, the file data source queue,
            ' central-time updates, then AVG updates. Any other code that holds two of these
            ' objects at once has to take them in this same order. Otherwise two threads can each
            ' hold one lock while waiting for the other, and neither ever continues. All per-tag
            ' delegate registration below happens inside this nest, so no other holder of these
            ' locks sees a tag half registered.
            SyncLock ModuleCommon.AllPreviousClientTags
                ' AllPreviousClientTags is held for the whole loop, although it is read only near
                ' the end of each tag. No other holder of this lock can change the dictionary
                ' while any tag in the batch is being restored. All eight locks stay held until
                ' the last tag is done, so code waiting on any one of them waits for the whole
                ' batch, and that wait grows with the number of tags and parameters.
                SyncLock hashTableOfRefreshValues
                    SyncLock hashTableOfDateTimeUpdates
                        SyncLock hashTableOfTotalUpdates
                            SyncLock hashTableOfSimulationUpdates
                                ' The lock object here is the file data source queue itself. The
                                ' Enqueue calls below run while this lock is held, so code that
                                ' locks the same queue object cannot see it part way through a
                                ' batch. Code that uses the queue without taking this lock is not
                                ' held back by it.
                                SyncLock OASFileDataSource.m_ConfigToDataSourceFilesInCPU
                                    ' hashTableOfCentralTimeUpdates is taken seventh, although the
                                    ' time-on delegate written to it comes early in each tag's
                                    ' work. Lock order and write order are independent, because
                                    ' every table is locked before the first tag is touched. The
                                    ' order of writes within a tag can therefore change without
                                    ' affecting lock order, but the order of these SyncLock lines
                                    ' cannot.
                                    SyncLock hashTableOfCentralTimeUpdates
                                        SyncLock hashTableOfAVGUpdates
                                            ' These loop variables are reused across tags, and
                                            ' ParamName is reassigned before every use.
                                            Dim temp As ClassTag
                                            ' temp takes each element of tags in turn and is
                                            ' Nothing for a null element. Every member access on
                                            ' it in the loop sits behind a null check.
                                            Dim TempName As String
                                            Dim ParamName As String
                                            Dim trendParameterName As String
                                            ' arrTrendParameterNames is assigned only for tags
                                            ' with trend parameters and read only inside that same
                                            ' If. A value left from an earlier tag is therefore
                                            ' never used for a later one.
                                            Dim arrTrendParameterNames As String()

                                            ' tags may contain Nothing entries, and both null
                                            ' checks below skip them. For each tag, the order is
                                            ' fixed: update-table delegates, file queue entries,
                                            ' subscription rows, restored client items, then trend
                                            ' names.
                                            For Each temp In tags
                                                ' For an empty tags array the loop body never runs,
                                                ' every counter stays 0 and every list stays empty.
                                                ' After the locks, only AddTrendPoints and
                                                ' AddMQTTBrokerTags are called, each with a
                                                ' zero-length array. If tags itself is Nothing, For
                                                ' Each throws while the locks are held and the outer
                                                ' Catch logs it. None of the calls after the loop
                                                ' runs in that case.
                                                If Not temp Is Nothing Then
                                                    ' The tag is started before it is entered in any
                                                    ' update table or subscription list. Every delegate
                                                    ' registered below therefore points at a tag on
                                                    ' which StartingRuntime has already run with this
                                                    ' localTime.
                                                    temp.StartingRuntime(True, localTime)
                                                    ' TempName is the full tag path: Pump under
                                                    ' Plant.Line1 gives "Plant.Line1.Pump", and a root
                                                    ' tag gives "Pump". All tag-level tables below are
                                                    ' keyed by it.
                                                    If temp.ReferencePath <> "" Then
                                                        ' The two properties are joined by one dot with no
                                                        ' trimming or checks. TempName keys the
                                                        ' alarm-disable, time-on, AVG and refresh tables and
                                                        ' the AllPreviousClientTags lookup, so those use the
                                                        ' form without a leading dot. The date-time, total,
                                                        ' simulation and ROC keys below are built from
                                                        ' ReferencePath & "." and keep the dot even for root
                                                        ' tags. Code that looks up a tag's entry has to know
                                                        ' which of the two forms that table uses.
                                                        TempName = temp.ReferencePath & "." & temp.Name
                                                    Else
                                                        ' For root tag Pump, TempName is "Pump", so its
                                                        ' tag-level table keys and its entries in the UDP
                                                        ' broadcast and MQTT lists carry no leading dot.
                                                        TempName = temp.Name
                                                    End If

                                                    ' Entries are added for every non-null tag before
                                                    ' any configuration check, so this list always has
                                                    ' one entry per non-null tag.
                                                    arrDriverInterfaceItemToAdd.Add(TempName & ".Value")
                                                    ' These Adds come before any flag is read, so even a
                                                    ' tag with no source, alarm or trend configured
                                                    ' reaches the UDP broadcast and MQTT calls. Two
                                                    ' entries in tags with the same path add the same
                                                    ' pair of strings twice, since nothing here removes
                                                    ' duplicates.
                                                    arrDriverInterfaceItemsReferencePathAdd.Add(TempName)

                                                    '*****************************'
                                                    'Process the Parameter Tags'
                                                    '*****************************'

                                                    If temp.HasAlarmDisable Then
                                                        ' The table may already hold an entry under this
                                                        ' name from an earlier activation. The indexer
                                                        ' replaces that entry because Add would throw on an
                                                        ' existing key, and the replacement binds the
                                                        ' delegate to this ClassTag instance. If storing
                                                        ' fails, the entry is logged and removed, so the
                                                        ' table is never left holding a delegate for this
                                                        ' name from before the failure.
                                                        Try
                                                            ' hashTableOfProcessAlarms is not one of the eight
                                                            ' objects locked by the enclosing SyncLock nest, so
                                                            ' this check and the write below are not covered by
                                                            ' those locks. Only tags whose HasAlarmDisable is
                                                            ' true reach this point. A tag whose flag is now
                                                            ' false keeps any entry left under its name by an
                                                            ' earlier activation, because the normal path here
                                                            ' never removes an entry.
                                                            If hashTableOfProcessAlarms.ContainsKey(TempName) Then
                                                                hashTableOfProcessAlarms(TempName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.UpdateProcessAlarmsForDisable)
                                                            Else
                                                                ' AddressOf temp.UpdateProcessAlarmsForDisable
                                                                ' creates a delegate bound to this ClassTag object,
                                                                ' so the table holds a reference to the tag for as
                                                                ' long as the entry stays. Each call through it acts
                                                                ' on this instance, not on any earlier ClassTag
                                                                ' registered under the same name.
                                                                hashTableOfProcessAlarms.Add(TempName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.UpdateProcessAlarmsForDisable))
                                                            End If
                                                        Catch ex As Exception
                                                            ' The error is logged before the entry is removed,
                                                            ' so a failed registration leaves a log line and no
                                                            ' delegate under this name.
                                                            If OASLogs.m_LogErrors Then OASLogs.LogError("StartActualRuntime: Settting UpdateProcessAlarmsForDisable Delegate Exception: " & ex.Message)
                                                            ' This cleanup runs only if the check or write above
                                                            ' threw. The inner Catch keeps the exception from
                                                            ' reaching the outer one, so a failed alarm-disable
                                                            ' registration does not end the activation. The tag
                                                            ' goes on to the time-on step and every later step
                                                            ' as usual.
                                                            If hashTableOfProcessAlarms.ContainsKey(TempName) Then
                                                                hashTableOfProcessAlarms.Remove(TempName)
                                                            End If
                                                        End Try
                                                    End If

                                                    ' Time-on and count updates go in the central-time
                                                    ' table, keyed by TempName without a parameter
                                                    ' suffix. There is one entry per tag, however many
                                                    ' parameters have time-on enabled.
                                                    If temp.HasATimeOnAndCountEnabled Then
                                                        ' Only the tag-level HasATimeOnAndCountEnabled flag
                                                        ' is tested. The single delegate bound here is the
                                                        ' tag's only time-on entry, whichever of Value and
                                                        ' the limits have time-on set. For example, Pump
                                                        ' under Plant with time-on on Value and on
                                                        ' HighAlarmLimit still gets one entry, "Plant.Pump",
                                                        ' not two.
                                                        Try
                                                            If hashTableOfCentralTimeUpdates.ContainsKey(TempName) Then
                                                                ' Replacing an existing entry rebinds it to the new
                                                                ' ClassTag. After a reactivation, the earlier
                                                                ' instance no longer receives central-time calls
                                                                ' through this table, even if it is still referenced
                                                                ' elsewhere.
                                                                hashTableOfCentralTimeUpdates(TempName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.UpdateTimeOnParameters)
                                                            Else
                                                                ' The first activation of a path takes this branch.
                                                                ' A later activation with the same TempName takes
                                                                ' the indexer branch above, so the table never holds
                                                                ' two time-on entries for one path.
                                                                hashTableOfCentralTimeUpdates.Add(TempName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.UpdateTimeOnParameters))
                                                            End If
                                                        Catch ex As Exception
                                                            ' As with the alarm-disable table, a failed time-on
                                                            ' registration is logged and leaves no delegate
                                                            ' under TempName.
                                                            If OASLogs.m_LogErrors Then OASLogs.LogError("StartActualRuntime: Settting UpdateTimeOnParameters Delegate Exception: " & ex.Message)
                                                            If hashTableOfCentralTimeUpdates.ContainsKey(TempName) Then
                                                                hashTableOfCentralTimeUpdates.Remove(TempName)
                                                            End If
                                                        End Try
                                                    End If

                                                    ' Both the average and the moving-sum calculation go
                                                    ' through the same AVGUpdate delegate. A tag with
                                                    ' both flags set still gets only one entry under
                                                    ' TempName. On failure the entry is removed without
                                                    ' logging.
                                                    If temp.IsAVGCalc Or temp.IsMOVSUMCalc Then
                                                        Try
                                                            ' Suppose a tag has neither IsAVGCalc nor
                                                            ' IsMOVSUMCalc now but had one in an earlier
                                                            ' activation. It keeps its old AVG entry, still
                                                            ' bound to the earlier ClassTag, because this block
                                                            ' is skipped and nothing else here removes the
                                                            ' entry. The same holds for every flag-gated table
                                                            ' in this loop.
                                                            If hashTableOfAVGUpdates.ContainsKey(TempName) Then
                                                                hashTableOfAVGUpdates(TempName) = New ModuleCommon.DelegateAVGUpdate(AddressOf temp.AVGUpdate)
                                                            Else
                                                                hashTableOfAVGUpdates.Add(TempName, New ModuleCommon.DelegateAVGUpdate(AddressOf temp.AVGUpdate))
                                                            End If
                                                        Catch ex As Exception
                                                            If hashTableOfAVGUpdates.ContainsKey(TempName) Then
                                                                hashTableOfAVGUpdates.Remove(TempName)
                                                            End If
                                                        End Try
                                                    End If

                                                    'Add Refresh values to Parameters
                                                    If hashTableOfRefreshValues.ContainsKey(TempName) Then
                                                        ' Refresh is the one table every non-null tag enters
                                                        ' without a flag check, so if no exception ends the
                                                        ' loop it has an entry for each distinct TempName in
                                                        ' tags. If tags holds two objects with the same
                                                        ' path, both are started. The later object's
                                                        ' delegate replaces the earlier one here and in
                                                        ' every other table, so the later object wins
                                                        ' everywhere, while both still add rows to the
                                                        ' subscription lists.
                                                        hashTableOfRefreshValues(TempName) = New ModuleCommon.DelegateRefreshValues(AddressOf temp.RefreshValues)
                                                    Else
                                                        ' Example: the first activation of "Plant.Pump"
                                                        ' takes this branch. Reactivating the same path
                                                        ' takes the replace branch, and the table still
                                                        ' holds one refresh entry for it.
                                                        hashTableOfRefreshValues.Add(TempName, New ModuleCommon.DelegateRefreshValues(AddressOf temp.RefreshValues))
                                                    End If
                                                    'Check For ROC Execute
                                                    If temp.HasROC Then
                                                        ' ParamName is set to the ROC key here, but the
                                                        ' lines below build the same string inline instead
                                                        ' of reading it. A change to the key format
                                                        ' therefore has to be made in all four places, or
                                                        ' the check, the replace and the add would disagree.
                                                        ParamName = temp.ReferencePath & "." & temp.Name & ".." & "ROC"
                                                        ' The key is always ReferencePath & "." & Name &
                                                        ' "..ROC", even when ReferencePath is empty. Pump
                                                        ' under Plant gives "Plant.Pump..ROC", and a root
                                                        ' tag Pump gives ".Pump..ROC". The double dot stops
                                                        ' it from colliding with parameter keys such as
                                                        ' "Plant.Pump.Value" in the same date-time table.
                                                        ' Code that looks up or removes this entry must
                                                        ' build the key the same way.
                                                        If hashTableOfDateTimeUpdates.ContainsKey(temp.ReferencePath & "." & temp.Name & ".." & "ROC") Then
                                                            ' HasROC is tested on its own, apart from
                                                            ' IsROCAlarmLimit, so a tag can get this
                                                            ' CheckForROCExecute entry without an enabled ROC
                                                            ' limit. An enabled ROC limit with a date-time
                                                            ' source gets its own, separate entry further down.
                                                            ' For Pump under Plant that entry is keyed
                                                            ' "Plant.Pump.ROCAlarmLimit", next to
                                                            ' "Plant.Pump..ROC" in the same table.
                                                            hashTableOfDateTimeUpdates(temp.ReferencePath & "." & temp.Name & ".." & "ROC") = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.CheckForROCExecute)
                                                        Else
                                                            hashTableOfDateTimeUpdates.Add(temp.ReferencePath & "." & temp.Name & ".." & "ROC", New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.CheckForROCExecute))
                                                        End If
                                                    End If

                                                    ' ParameterSource holds a single value, so at most
                                                    ' one of the three enqueues below runs for a
                                                    ' parameter. The work is queued for the file data
                                                    ' source rather than applied here. The queue object
                                                    ' is locked by the enclosing SyncLock while entries
                                                    ' are added. The name omits the ReferencePath part
                                                    ' when it is empty: "Pump.Value" for a root tag,
                                                    ' "Plant.Pump.Value" otherwise.
                                                    If temp.Value.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.FileText Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                        ' For these file-source names, ParamName always
                                                        ' equals TempName followed by "." and the parameter:
                                                        ' "Pump.Value" for a root tag, "Plant.Pump.Value"
                                                        ' otherwise. Every limit's file-source name below
                                                        ' follows the same rule, with the limit's name as
                                                        ' suffix. File-source names and date-time keys
                                                        ' therefore differ by a leading dot for root tags.
                                                        If temp.ReferencePath = "" Then
                                                            ParamName = temp.Name & "." & "Value"
                                                        Else
                                                            ParamName = temp.ReferencePath & "." & temp.Name & "." & "Value"
                                                        End If
                                                        ' The command text chosen here must match the file
                                                        ' type of the parameter, because the queued entry
                                                        ' carries no other indication of it.
                                                        If temp.Value.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then
                                                            ' The first element of the payload array is the
                                                            ' parameter name and the second is the parameter
                                                            ' object itself. The command text is the only thing
                                                            ' that distinguishes binary, text and XML sources in
                                                            ' the queued entry.
                                                            Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", {ParamName, temp.Value})
                                                            ' Each parameter with a file source yields exactly
                                                            ' one queued entry, so a tag adds at most seven: one
                                                            ' for Value and one per enabled limit. Entries are
                                                            ' queued in tag order. Within a tag, Value comes
                                                            ' first, then HighHigh, High, Low, LowLow, Digital
                                                            ' and ROC, so a consumer that reads the queue first
                                                            ' in, first out sees them in that order.
                                                            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                        End If
                                                        If temp.Value.ParameterSource = ClassParameter.ParameterSourceType.FileText Then
                                                            Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", {ParamName, temp.Value})
                                                            ' Example: root tag Log with a FileText Value queues
                                                            ' the text command with payload {"Log.Value",
                                                            ' temp.Value}. The binary and XML branches are
                                                            ' skipped because ParameterSource holds FileText.
                                                            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                        End If
                                                        If temp.Value.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", {ParamName, temp.Value})
                                                            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                        End If
                                                    End If
                                                    '**************************
                                                    If temp.IsHighHighAlarmLimit Then
                                                        ' Limit file sources are queued only for enabled
                                                        ' limits. With IsHighHighAlarmLimit false, a
                                                        ' HighHighAlarmLimit configured with FileText queues
                                                        ' nothing here, and no later step in this method
                                                        ' queues it either.
                                                        If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Or temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If temp.ReferencePath = "" Then
                                                                ParamName = temp.Name & "." & "HighHighAlarmLimit"
                                                            Else
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "HighHighAlarmLimit"
                                                            End If
                                                            ' For Pump under Plant with a FileBinary high-high
                                                            ' limit, the queued payload is
                                                            ' {"Plant.Pump.HighHighAlarmLimit",
                                                            ' temp.HighHighAlarmLimit} with the binary command
                                                            ' text. The name uses the TempName form, without a
                                                            ' leading dot for root tags.
                                                            If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", {ParamName, temp.HighHighAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then
                                                                ' A text-file high-high limit queues the text
                                                                ' command. The payload shape, name first and
                                                                ' parameter object second, is the same for every
                                                                ' file type and every parameter.
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", {ParamName, temp.HighHighAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", {ParamName, temp.HighHighAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                        End If
                                                    End If
                                                    ' The high limit's block mirrors the high-high one
                                                    ' with "HighAlarmLimit" in the name. Root tag Pump
                                                    ' with a FileXML high limit queues
                                                    ' "Pump.HighAlarmLimit" with the XML command text,
                                                    ' and the object in the payload is
                                                    ' temp.HighAlarmLimit.
                                                    If temp.IsHighAlarmLimit Then
                                                        If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Or temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If temp.ReferencePath = "" Then
                                                                ParamName = temp.Name & "." & "HighAlarmLimit"
                                                            Else
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "HighAlarmLimit"
                                                            End If
                                                            If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", {ParamName, temp.HighAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", {ParamName, temp.HighAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", {ParamName, temp.HighAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                        End If
                                                    End If
                                                    ' Each of the six limit blocks reads only its own
                                                    ' limit's properties and writes its own suffix. A
                                                    ' block copied from another limit must have every
                                                    ' property reference and the suffix changed
                                                    ' together, or one limit's object would be queued
                                                    ' under another limit's name.
                                                    If temp.IsLowAlarmLimit Then
                                                        If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Or temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If temp.ReferencePath = "" Then
                                                                ParamName = temp.Name & "." & "LowAlarmLimit"
                                                            Else
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "LowAlarmLimit"
                                                            End If
                                                            If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then
                                                                ' Example: a FileBinary low limit on Pump under
                                                                ' Plant queues {"Plant.Pump.LowAlarmLimit",
                                                                ' temp.LowAlarmLimit} with the binary command text.
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", {ParamName, temp.LowAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", {ParamName, temp.LowAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", {ParamName, temp.LowAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                        End If
                                                    End If
                                                    ' The enabled-limit test comes first, so the
                                                    ' ParameterSource of a disabled low-low limit is
                                                    ' never read here, whatever it holds.
                                                    If temp.IsLowLowAlarmLimit Then
                                                        If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Or temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If temp.ReferencePath = "" Then
                                                                ParamName = temp.Name & "." & "LowLowAlarmLimit"
                                                            Else
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "LowLowAlarmLimit"
                                                            End If
                                                            If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", {ParamName, temp.LowLowAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", {ParamName, temp.LowLowAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", {ParamName, temp.LowLowAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                        End If
                                                    End If
                                                    ' The digital limit is queued the same way as the
                                                    ' analog limits. A FileText digital limit on Valve
                                                    ' under Plant queues
                                                    ' {"Plant.Valve.DigitalAlarmLimit",
                                                    ' temp.DigitalAlarmLimit} with the text command.
                                                    If temp.IsDigitalAlarmLimit Then
                                                        If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Or temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If temp.ReferencePath = "" Then
                                                                ParamName = temp.Name & "." & "DigitalAlarmLimit"
                                                            Else
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "DigitalAlarmLimit"
                                                            End If
                                                            If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", {ParamName, temp.DigitalAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", {ParamName, temp.DigitalAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", {ParamName, temp.DigitalAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                        End If
                                                    End If
                                                    ' ROC-limit file sources are queued here, separately
                                                    ' from the tag-level "..ROC" date-time entry
                                                    ' registered above. HasROC and IsROCAlarmLimit are
                                                    ' tested independently, so a tag may have both,
                                                    ' either, or neither.
                                                    If temp.IsROCAlarmLimit Then
                                                        If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Or temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If temp.ReferencePath = "" Then
                                                                ParamName = temp.Name & "." & "ROCAlarmLimit"
                                                            Else
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "ROCAlarmLimit"
                                                            End If
                                                            If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", {ParamName, temp.ROCAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", {ParamName, temp.ROCAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                            If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                                Dim configData As New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", {ParamName, temp.ROCAlarmLimit})
                                                                OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(configData)
                                                            End If
                                                        End If
                                                    End If
                                                    '***************
                                                    '***************
                                                    If temp.HasDateTimeDataSource Then
                                                        ' Parameter date-time entries are checked only when
                                                        ' the tag-level HasDateTimeDataSource is true. A
                                                        ' parameter whose own flag is set is skipped
                                                        ' entirely when the tag flag is false. Keys here
                                                        ' always put a dot after ReferencePath, so Value of
                                                        ' root tag Pump is ".Pump.Value". The file-source
                                                        ' names above, by contrast, drop the ReferencePath
                                                        ' part when it is empty and give "Pump.Value".
                                                        If temp.Value.HasDateTimeDataSource Then
                                                            ' Date-time keys for Value and the limits are built
                                                            ' here directly, never through TempName. For Pump
                                                            ' under Plant.Line1 the Value key is
                                                            ' "Plant.Line1.Pump.Value". Each key gets its own
                                                            ' delegate bound to that parameter object rather
                                                            ' than to the tag, so the tag-level ROC entry and
                                                            ' these parameter entries share the table without
                                                            ' sharing a target.
                                                            ParamName = temp.ReferencePath & "." & temp.Name & "." & "Value"
                                                            If hashTableOfDateTimeUpdates.ContainsKey(ParamName) Then
                                                                ' The delegate is bound to the object that
                                                                ' temp.Value returns at this moment. If that
                                                                ' property later returned a different object, this
                                                                ' entry would still call the one it was bound to.
                                                                hashTableOfDateTimeUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.Value.UpdateDateTimeValue)
                                                            Else
                                                                hashTableOfDateTimeUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.Value.UpdateDateTimeValue))
                                                            End If
                                                        End If
                                                        If temp.IsHighHighAlarmLimit Then
                                                            ' A limit's date-time entry needs three things at
                                                            ' once: the tag's HasDateTimeDataSource, the limit
                                                            ' being enabled, and the limit's own
                                                            ' HasDateTimeDataSource. Missing any of them adds
                                                            ' nothing and removes nothing, so an entry from an
                                                            ' earlier activation stays in place.
                                                            If temp.HighHighAlarmLimit.HasDateTimeDataSource Then
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "HighHighAlarmLimit"
                                                                If hashTableOfDateTimeUpdates.ContainsKey(ParamName) Then
                                                                    hashTableOfDateTimeUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.HighHighAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    hashTableOfDateTimeUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.HighHighAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        If temp.IsHighAlarmLimit Then
                                                            If temp.HighAlarmLimit.HasDateTimeDataSource Then
                                                                ' The high limit's key is
                                                                ' "Plant.Pump.HighAlarmLimit" for Pump under Plant
                                                                ' and ".Pump.HighAlarmLimit" for root tag Pump,
                                                                ' bound to temp.HighAlarmLimit.UpdateDateTimeValue.
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "HighAlarmLimit"
                                                                If hashTableOfDateTimeUpdates.ContainsKey(ParamName) Then
                                                                    hashTableOfDateTimeUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.HighAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    hashTableOfDateTimeUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.HighAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        If temp.IsLowAlarmLimit Then
                                                            If temp.LowAlarmLimit.HasDateTimeDataSource Then
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "LowAlarmLimit"
                                                                If hashTableOfDateTimeUpdates.ContainsKey(ParamName) Then
                                                                    hashTableOfDateTimeUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.LowAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    hashTableOfDateTimeUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.LowAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        If temp.IsLowLowAlarmLimit Then
                                                            If temp.LowLowAlarmLimit.HasDateTimeDataSource Then
                                                                ' For root tag Tank the low-low key is
                                                                ' ".Tank.LowLowAlarmLimit", with the leading dot.
                                                                ' Its file-source name, if it had one, would be
                                                                ' "Tank.LowLowAlarmLimit".
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "LowLowAlarmLimit"
                                                                If hashTableOfDateTimeUpdates.ContainsKey(ParamName) Then
                                                                    hashTableOfDateTimeUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.LowLowAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    hashTableOfDateTimeUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.LowLowAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        If temp.IsDigitalAlarmLimit Then
                                                            If temp.DigitalAlarmLimit.HasDateTimeDataSource Then
                                                                ' The digital limit's date-time entry needs the same
                                                                ' three conditions, and its key ends in
                                                                ' ".DigitalAlarmLimit".
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "DigitalAlarmLimit"
                                                                If hashTableOfDateTimeUpdates.ContainsKey(ParamName) Then
                                                                    hashTableOfDateTimeUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.DigitalAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    hashTableOfDateTimeUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.DigitalAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        If temp.IsROCAlarmLimit Then
                                                            If temp.ROCAlarmLimit.HasDateTimeDataSource Then
                                                                ' The ROC limit's key ends in ".ROCAlarmLimit" with
                                                                ' a single dot. For Pump under Plant it is
                                                                ' "Plant.Pump.ROCAlarmLimit", which never collides
                                                                ' with the tag-level "Plant.Pump..ROC" key in this
                                                                ' same table.
                                                                ParamName = temp.ReferencePath & "." & temp.Name & "." & "ROCAlarmLimit"
                                                                If hashTableOfDateTimeUpdates.ContainsKey(ParamName) Then
                                                                    hashTableOfDateTimeUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.ROCAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    hashTableOfDateTimeUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.ROCAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                    ' This runs inside all eight locks, after the
                                                    ' date-time entries and before the total and
                                                    ' simulation entries for the same tag.
                                                    RegisterTagSystemUpdates(temp)
                                                    '*********************
                                                    'Total Logic
                                                    '*********************
                                                    If temp.Value.Total_Enable Then
                                                        ' Totals are registered for Value only, and no limit
                                                        ' gets a total entry. The key uses the dotted form:
                                                        ' root tag Meter gives ".Meter.Value", and Meter
                                                        ' under Site gives "Site.Meter.Value".
                                                        ParamName = temp.ReferencePath & "." & temp.Name & "." & "Value"
                                                        If hashTableOfTotalUpdates.ContainsKey(ParamName) Then
                                                            ' Replacing rebinds the key to the current Value
                                                            ' object's UpdateTotal. With Total_Enable false
                                                            ' nothing is written, so an entry from an earlier
                                                            ' activation is left in place.
                                                            hashTableOfTotalUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.Value.UpdateTotal)
                                                        Else
                                                            hashTableOfTotalUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.Value.UpdateTotal))
                                                        End If
                                                    End If
                                                    '*********************
                                                    'Simulate Logic
                                                    '*********************
                                                    If temp.Value.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                        ' The simulation table is separate from the
                                                        ' date-time table, so both can hold ".Pump.Value"
                                                        ' for a root tag without conflict. A Value registers
                                                        ' here only when its ParameterSource is Simulation,
                                                        ' which also means it adds no OPC, Tag, UDP or
                                                        ' formula rows below.
                                                        ParamName = temp.ReferencePath & "." & temp.Name & "." & "Value"
                                                        If hashTableOfSimulationUpdates.ContainsKey(ParamName) Then
                                                            hashTableOfSimulationUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.Value.UpdateSimulationValue)
                                                        Else
                                                            hashTableOfSimulationUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.Value.UpdateSimulationValue))
                                                        End If
                                                    End If
                                                    ' A limit's simulation entry is registered only
                                                    ' while the limit is enabled. The key names the
                                                    ' limit, for example
                                                    ' "Plant.Pump.HighHighAlarmLimit".
                                                    If temp.IsHighHighAlarmLimit Then
                                                        ' The limit must be enabled and its own
                                                        ' ParameterSource must be Simulation, and the
                                                        ' Value's source plays no part. A tag with an
                                                        ' OPC-read Value and a simulated high-high limit
                                                        ' gets only the "...HighHighAlarmLimit" key in this
                                                        ' table.
                                                        If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            ParamName = temp.ReferencePath & "." & temp.Name & "." & "HighHighAlarmLimit"
                                                            If hashTableOfSimulationUpdates.ContainsKey(ParamName) Then
                                                                hashTableOfSimulationUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.HighHighAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                hashTableOfSimulationUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.HighHighAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    If temp.IsHighAlarmLimit Then
                                                        If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            ParamName = temp.ReferencePath & "." & temp.Name & "." & "HighAlarmLimit"
                                                            If hashTableOfSimulationUpdates.ContainsKey(ParamName) Then
                                                                hashTableOfSimulationUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.HighAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                hashTableOfSimulationUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.HighAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    If temp.IsLowAlarmLimit Then
                                                        If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            ' For Pump under Plant with a simulated low limit,
                                                            ' the key is "Plant.Pump.LowAlarmLimit", bound to
                                                            ' temp.LowAlarmLimit.UpdateSimulationValue. A root
                                                            ' tag's key starts with a dot.
                                                            ParamName = temp.ReferencePath & "." & temp.Name & "." & "LowAlarmLimit"
                                                            If hashTableOfSimulationUpdates.ContainsKey(ParamName) Then
                                                                hashTableOfSimulationUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.LowAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                hashTableOfSimulationUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.LowAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    If temp.IsLowLowAlarmLimit Then
                                                        If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            ParamName = temp.ReferencePath & "." & temp.Name & "." & "LowLowAlarmLimit"
                                                            If hashTableOfSimulationUpdates.ContainsKey(ParamName) Then
                                                                hashTableOfSimulationUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.LowLowAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                hashTableOfSimulationUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.LowLowAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    If temp.IsDigitalAlarmLimit Then
                                                        If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            ParamName = temp.ReferencePath & "." & temp.Name & "." & "DigitalAlarmLimit"
                                                            If hashTableOfSimulationUpdates.ContainsKey(ParamName) Then
                                                                hashTableOfSimulationUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.DigitalAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                hashTableOfSimulationUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.DigitalAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    If temp.IsROCAlarmLimit Then
                                                        If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            ' The ROC limit's simulation key ends in
                                                            ' ".ROCAlarmLimit" and lives in the simulation
                                                            ' table. The tag-level "..ROC" key lives in the
                                                            ' date-time table.
                                                            ParamName = temp.ReferencePath & "." & temp.Name & "." & "ROCAlarmLimit"
                                                            If hashTableOfSimulationUpdates.ContainsKey(ParamName) Then
                                                                hashTableOfSimulationUpdates(ParamName) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.ROCAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                hashTableOfSimulationUpdates.Add(ParamName, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf temp.ROCAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    ' Value joins the OPC group only when all of these
                                                    ' hold: its source is OPCItem, its item is
                                                    ' non-empty, EnableOPCComm is on, and at least one
                                                    ' consumer needs the value continuously. Those
                                                    ' consumers are time-on, trending, any enabled
                                                    ' alarm, KeepOPCItemOnScan or totals. An OPC Value
                                                    ' with IsTrendPoint true and EnableOPCComm false
                                                    ' adds no row. With EnableOPCComm true it adds
                                                    ' (item, access path, "Pump", "Plant", "Value"). An
                                                    ' OPC Value that nothing trends, totals, times or
                                                    ' alarms on, and that is not kept on scan, adds no
                                                    ' row.
                                                    If (temp.Value.ParameterSource = ClassParameter.ParameterSourceType.OPCItem) And (temp.Value.OPCItem <> "") Then
                                                        ' HasAlarmEnabled is a tag-level flag, so an enabled
                                                        ' alarm on any limit is enough to give Value an OPC
                                                        ' row even when Value itself is not trended,
                                                        ' totalled or timed.
                                                        If (temp.Value.TimeOnAndCountEnable = True OrElse temp.Value.IsTrendPoint OrElse temp.HasAlarmEnabled OrElse temp.Value.KeepOPCItemOnScan = True OrElse temp.Value.TimeOnAndCountEnable = True OrElse temp.Value.Total_Enable = True) And temp.Value.EnableOPCComm Then
                                                            numOPCTags += 1
                                                            arrOPCItemToAdd.Add(temp.Value.OPCItem)
                                                            arrOPCItemsOPCAccessPathAdd.Add(temp.Value.OPCAccessPath)
                                                            arrParamNames.Add(temp.Name)
                                                            arrRefPath.Add(temp.ReferencePath)
                                                            arrItemType.Add("Value")
                                                        End If
                                                    End If
                                                    ' For Value, a driver-interface source qualifies if
                                                    ' it names a DriverInterface or its source is GPIO.
                                                    ' GPIO needs no DriverInterface name. The
                                                    ' alarm-limit blocks below have no GPIO exception
                                                    ' and always require a non-empty DriverInterface.
                                                    If (temp.Value.ParameterSourceIsDriverInterface And (temp.Value.DriverInterface <> "" Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.GPIO)) Then
                                                        ' A row is added only if something needs continuous
                                                        ' values from the device: time-on and count,
                                                        ' trending, an enabled alarm,
                                                        ' DriverInterfaceKeepItemOnScan or totals.
                                                        ' Driver-interface communication must also be
                                                        ' enabled. A Value that is only read on demand gets
                                                        ' no row here.
                                                        If (temp.Value.TimeOnAndCountEnable = True OrElse temp.Value.IsTrendPoint OrElse temp.HasAlarmEnabled OrElse temp.Value.DriverInterfaceKeepItemOnScan = True OrElse temp.Value.TimeOnAndCountEnable = True OrElse temp.Value.Total_Enable = True) And temp.Value.EnableDriverInterfaceComm Then
                                                            ' A parameter with DriverInterfaceEnableDeviceRead
                                                            ' set gets a row here only if its source is
                                                            ' ABClassic, ABLogix, ABSmart, Siemens or oBIX. Any
                                                            ' other source with device read enabled gets no
                                                            ' continuous driver-interface row. Such a source
                                                            ' still gets a DriverInterfaceDeviceReadTag row
                                                            ' further down if that tag name is set. With device
                                                            ' read off, every qualifying source gets a row.
                                                            If temp.Value.DriverInterfaceEnableDeviceRead = False Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.oBIX Then
                                                                ' Only the three row lists get an entry here, since
                                                                ' arrDriverInterfaceItemToAdd and
                                                                ' arrDriverInterfaceItemsReferencePathAdd were
                                                                ' already filled for this tag before any check.
                                                                ' Example: a Value with
                                                                ' ParameterSourceIsDriverInterface true, source GPIO
                                                                ' and no DriverInterface name, with trending on,
                                                                ' EnableDriverInterfaceComm on and device read off,
                                                                ' adds the row ("Pump", "Plant", "Value").
                                                                numDriverInterfaceTags += 1
                                                                arrDriverInterfaceParamNames.Add(temp.Name)
                                                                arrDriverInterfaceRefPath.Add(temp.ReferencePath)
                                                                arrDriverInterfaceItemType.Add("Value")
                                                            End If
                                                        End If
                                                    End If
                                                    '************************
                                                    'TargetTags Logic
                                                    '************************
                                                    If temp.Value.TargetEnable And temp.Value.TargetOPCItem <> "" And temp.Value.TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                                        ' Only Value is tested for targets, and no limit
                                                        ' block adds target rows. A Value with TargetEnable
                                                        ' on, a named TargetOPCItem and destination OPCItem
                                                        ' adds that item with its TargetOPCAccessPath. With
                                                        ' TargetEnable off nothing is added, whatever the
                                                        ' other target fields hold.
                                                        numTargetOPCTags += 1
                                                        arrOPCTargetItemToAdd.Add(temp.Value.TargetOPCItem)
                                                        arrOPCTargetItemsOPCAccessPathAdd.Add(temp.Value.TargetOPCAccessPath)
                                                        arrTargetParamNames.Add(temp.Name)
                                                        arrTargetRefPath.Add(temp.ReferencePath)
                                                        arrTargetItemType.Add("Value")
                                                    End If

                                                    ' A row is added only when targeting is enabled, a
                                                    ' TargetTag is named and the destination type is
                                                    ' Tag. Unlike the other groups, the ToAdd entry here
                                                    ' is the TargetTag, not a source of this tag's
                                                    ' value.
                                                    If temp.Value.TargetEnable And temp.Value.TargetTag <> "" And temp.Value.TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                                        ' With TargetEnable on and destination Tag but
                                                        ' TargetTag empty, nothing is added, so that Value
                                                        ' gets no target row at all.
                                                        numTargetTags += 1
                                                        arrTargetTagAdd.Add(temp.Value.TargetTag)
                                                        arrTargetTagParamNames.Add(temp.Name)
                                                        arrTargetTagReferencePath.Add(temp.ReferencePath)
                                                        arrTargetTagItemType.Add("Value")
                                                    End If
                                                    '****************************
                                                    If temp.Value.ParameterSource = ClassParameter.ParameterSourceType.Tag And temp.Value.TagClientItem <> "" Then
                                                        ' A Value whose source is Tag but whose
                                                        ' TagClientItem is empty adds no row, so it passes
                                                        ' no source on through this group.
                                                        numClientTagItems += 1
                                                        arrClientTagItemsToAdd.Add(temp.Value.TagClientItem)
                                                        arrClientTagParamNames.Add(temp.Name)
                                                        arrClientTagReferencePath.Add(temp.ReferencePath)
                                                        arrClientTagItemType.Add("Value")
                                                    End If

                                                    ' UDP client sources need a non-empty UDPClientItem.
                                                    ' Their rows go to the UDP receiver rather than the
                                                    ' client-tag subsystem.
                                                    If temp.Value.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And temp.Value.UDPClientItem <> "" Then
                                                        ' Example: a UDPClientTag Value on Pump under Plant
                                                        ' with UDPClientItem "Remote.Flow" adds
                                                        ' ("Remote.Flow", "Pump", "Plant", "Value") to the
                                                        ' UDP group and nothing to the client-tag group.
                                                        numUDPClientTagItems += 1
                                                        arrUDPClientTagItemsToAdd.Add(temp.Value.UDPClientItem)
                                                        arrUDPClientTagParamNames.Add(temp.Name)
                                                        arrUDPClientTagReferencePath.Add(temp.ReferencePath)
                                                        arrUDPClientTagItemType.Add("Value")
                                                    End If

                                                    ' Calc and JSON sources are both expanded through
                                                    ' GetCalcSourceTags. One row is added per source
                                                    ' tag, each owned by this tag's Name with item type
                                                    ' "Value". A formula that reads three tags adds
                                                    ' three rows with the same owner. An empty result
                                                    ' adds nothing. Names repeated within one formula
                                                    ' are added as often as they are returned.
                                                    If temp.Value.ParameterSource = ClassParameter.ParameterSourceType.Calc Or temp.Value.ParameterSource = ClassParameter.ParameterSourceType.JSON Then
                                                        ' tagParts is replaced by the array
                                                        ' GetCalcSourceTags returns. If that were Nothing,
                                                        ' GetLength would throw, and the outer Catch would
                                                        ' end the whole activation and skip every hand-off
                                                        ' call. An empty array only skips the inner loop.
                                                        tagParts = temp.Value.GetCalcSourceTags
                                                        Dim intCnt As Integer
                                                        If tagParts.GetLength(0) > 0 Then
                                                            ' GetLength(0) on this one-dimensional array is its
                                                            ' length. For three returned names intCnt runs 0, 1,
                                                            ' 2, and the rows are added in the order the names
                                                            ' were returned.
                                                            For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                numCalcClientTagItems += 1
                                                                arrCalcClientTagItemsToAdd.Add(tagParts(intCnt))
                                                                arrCalcClientTagParamNames.Add(temp.Name)
                                                                arrCalcClientTagReferencePath.Add(temp.ReferencePath)
                                                                arrCalcClientTagItemType.Add("Value")
                                                            Next
                                                        End If
                                                    End If
                                                    '*********************
                                                    If temp.Value.ResetTimeOnAndCount Then
                                                        ' Like the TableName, WhereString and OrderByString
                                                        ' blocks, and unlike the other Value blocks, this
                                                        ' adds its row with no emptiness check on the source
                                                        ' name. ResetTimeOnAndCount on with a blank
                                                        ' ResetTimeOnAndCountTag therefore passes an empty
                                                        ' string on as the source.
                                                        numResetTimeOnAndCountTagItems += 1
                                                        arrResetTimeOnAndCountTagItemsToAdd.Add(temp.Value.ResetTimeOnAndCountTag)
                                                        arrResetTimeOnAndCountParamNames.Add(temp.Name)
                                                        arrResetTimeOnAndCountReferencePath.Add(temp.ReferencePath)
                                                        arrResetTimeOnAndCountItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.Total_Active_By_Tag And temp.Value.Total_Active_Tag <> "" Then
                                                        ' Both conditions are needed. Total_Active_By_Tag
                                                        ' true with a blank Total_Active_Tag adds nothing,
                                                        ' and so does a named tag with the flag off.
                                                        numTotal_Active_ByTags += 1
                                                        arrTotal_Active_ByTag_ToAdd.Add(temp.Value.Total_Active_Tag)
                                                        arrTotal_Active_ByTag_ParamNames.Add(temp.Name)
                                                        arrTotal_Active_ByTag_ReferencePath.Add(temp.ReferencePath)
                                                        arrTotal_Active_ByTag_ItemType.Add("Value")
                                                    End If

                                                    If temp.Value.Total_Gain_By_Tag And temp.Value.Total_Gain_Tag <> "" Then
                                                        ' Example: Value with Total_Gain_By_Tag on and
                                                        ' Total_Gain_Tag "Plant.Gain" adds ("Plant.Gain",
                                                        ' "Pump", "Plant", "Value") here.
                                                        numTotal_Gain_ByTags += 1
                                                        arrTotal_Gain_ByTag_ToAdd.Add(temp.Value.Total_Gain_Tag)
                                                        arrTotal_Gain_ByTag_ParamNames.Add(temp.Name)
                                                        arrTotal_Gain_ByTag_ReferencePath.Add(temp.ReferencePath)
                                                        arrTotal_Gain_ByTag_ItemType.Add("Value")
                                                    End If

                                                    If temp.Value.Total_Reset_By_Tag And temp.Value.Total_Reset_Tag <> "" Then
                                                        ' The three total blocks are independent tests on
                                                        ' Value. Their order here only sets the order in
                                                        ' which rows are collected, and each group is handed
                                                        ' off in its own call.
                                                        numTotal_Reset_ByTags += 1
                                                        arrTotal_Reset_ByTag_ToAdd.Add(temp.Value.Total_Reset_Tag)
                                                        arrTotal_Reset_ByTag_ParamNames.Add(temp.Name)
                                                        arrTotal_Reset_ByTag_ReferencePath.Add(temp.ReferencePath)
                                                        arrTotal_Reset_ByTag_ItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.UseTagValueForTableName Then
                                                        ' Example: UseTagValueForTableName on with
                                                        ' TagForTableName "Plant.Table" adds ("Plant.Table",
                                                        ' "Pump", "Plant", "Value"). With the flag on and
                                                        ' the name blank, the row is still added, with an
                                                        ' empty source.
                                                        numTableNameFromTags += 1
                                                        arrTableNameFromTagToAdd.Add(temp.Value.TagForTableName)
                                                        arrTableNameFromTagParamNames.Add(temp.Name)
                                                        arrTableNameFromTagReferencePath.Add(temp.ReferencePath)
                                                        arrTableNameFromTagItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.UseTagValueForWhereString Then
                                                        numWhereClauseFromTags += 1
                                                        arrWhereClauseFromTagToAdd.Add(temp.Value.TagForWhereString)
                                                        arrWhereClauseFromTagParamNames.Add(temp.Name)
                                                        arrWhereClauseFromTagReferencePath.Add(temp.ReferencePath)
                                                        arrWhereClauseFromTagItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.UseTagValueForOrderByString Then
                                                        ' The order-by row is added independently of the
                                                        ' table-name and where-string rows above, so a Value
                                                        ' with all three flags on adds one row to each of
                                                        ' the three groups.
                                                        numOrderByStringFromTags += 1
                                                        arrOrderByStringFromTagToAdd.Add(temp.Value.TagForOrderByString)
                                                        arrOrderByStringFromTagParamNames.Add(temp.Name)
                                                        arrOrderByStringFromTagReferencePath.Add(temp.ReferencePath)
                                                        arrOrderByStringFromTagItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.OPCEnableComm And temp.Value.OPCEnableCommTag <> "" Then
                                                        numIsOPCEnableCommTags += 1
                                                        arrIsOPCEnableCommTagToAdd.Add(temp.Value.OPCEnableCommTag)
                                                        arrIsOPCEnableCommTagParamNames.Add(temp.Name)
                                                        arrIsOPCEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                        arrIsOPCEnableCommTagItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.DriverInterfaceEnableComm And temp.Value.DriverInterfaceEnableCommTag <> "" Then
                                                        ' Example: Value with DriverInterfaceEnableComm on
                                                        ' and DriverInterfaceEnableCommTag "Plant.DIEnable"
                                                        ' adds ("Plant.DIEnable", "Pump", "Plant", "Value").
                                                        ' This is tested whether or not Value got a
                                                        ' driver-interface item row above.
                                                        numIsDriverInterfaceEnableCommTags += 1
                                                        arrIsDriverInterfaceEnableCommTagToAdd.Add(temp.Value.DriverInterfaceEnableCommTag)
                                                        arrIsDriverInterfaceEnableCommTagParamNames.Add(temp.Name)
                                                        arrIsDriverInterfaceEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                        arrIsDriverInterfaceEnableCommTagItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.QualityStatsResetByTag And temp.Value.QualityStatsResetTag <> "" Then
                                                        ' Example: QualityStatsResetByTag on with
                                                        ' QualityStatsResetTag "Plant.ResetStats" adds
                                                        ' ("Plant.ResetStats", "Pump", "Plant", "Value"). If
                                                        ' either condition is unmet, nothing is added.
                                                        numIsQualityStatsResetByTags += 1
                                                        arrIsQualityStatsResetByTagToAdd.Add(temp.Value.QualityStatsResetTag)
                                                        arrIsQualityStatsResetByTagParamNames.Add(temp.Name)
                                                        arrIsQualityStatsResetByTagReferencePath.Add(temp.ReferencePath)
                                                        arrIsQualityStatsResetByTagItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.EnableDeviceRead And temp.Value.DeviceReadTag <> "" Then
                                                        ' EnableDeviceRead here is separate from
                                                        ' DriverInterfaceEnableDeviceRead in the next block.
                                                        ' A Value with both flags on and both tag names set
                                                        ' adds one row to each group. Both groups are later
                                                        ' registered with ExecuteDeviceRead, in two separate
                                                        ' calls.
                                                        numIsInitiateDeviceReadTagTags += 1
                                                        arrIsInitiateDeviceReadTagToAdd.Add(temp.Value.DeviceReadTag)
                                                        arrIsInitiateDeviceReadTagParamNames.Add(temp.Name)
                                                        arrIsInitiateDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                        arrIsInitiateDeviceReadTagItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.DriverInterfaceEnableDeviceRead And temp.Value.DriverInterfaceDeviceReadTag <> "" Then
                                                        ' Example: a driver-interface Value with
                                                        ' DriverInterfaceEnableDeviceRead on and
                                                        ' DriverInterfaceDeviceReadTag "Plant.ReadNow" adds
                                                        ' ("Plant.ReadNow", "Pump", "Plant", "Value") here.
                                                        ' This happens whether or not its source is one of
                                                        ' the five types that keep a driver-interface item
                                                        ' row.
                                                        numIsDriverInterfaceExecuteDeviceReadTagTags += 1
                                                        arrIsDriverInterfaceExecuteDeviceReadTagToAdd.Add(temp.Value.DriverInterfaceDeviceReadTag)
                                                        arrIsDriverInterfaceExecuteDeviceReadTagParamNames.Add(temp.Name)
                                                        arrIsDriverInterfaceExecuteDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                        arrIsDriverInterfaceExecuteDeviceReadTagItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.Value.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And temp.Value.TagForSourceOnBadQuality <> "" Then
                                                        ' Example: Value with SourceValuesOnBadQuality
                                                        ' SetToTagValue and TagForSourceOnBadQuality
                                                        ' "Plant.Fallback" adds ("Plant.Fallback", "Pump",
                                                        ' "Plant", "Value"). With a blank name nothing is
                                                        ' added.
                                                        numSourceValuesOnBadQualityIsTagValue += 1
                                                        arrSourceValuesOnBadQualityTagValueToAdd.Add(temp.Value.TagForSourceOnBadQuality)
                                                        arrSourceValuesOnBadQualityTagValueParamNames.Add(temp.Name)
                                                        arrSourceValuesOnBadQualityTagValueReferencePath.Add(temp.ReferencePath)
                                                        arrSourceValuesOnBadQualityTagValueItemType.Add("Value")
                                                    End If
                                                    '*********************
                                                    If temp.IsHighHighAlarmLimit Then
                                                        ' SetCommonTime runs only for enabled limits, after
                                                        ' StartingRuntime for the tag and before any of the
                                                        ' limit's rows are gathered. Value gets no
                                                        ' SetCommonTime call in this method. A disabled
                                                        ' high-high limit is not stamped and adds no rows at
                                                        ' all, whatever its other settings.
                                                        temp.HighHighAlarmLimit.SetCommonTime(localTime)
                                                        ' Unlike Value, an enabled limit joins the OPC group
                                                        ' without any on-scan test: source OPCItem, a
                                                        ' non-empty item and EnableOPCComm are enough. A
                                                        ' high-high limit read from OPC therefore gets a row
                                                        ' while enabled, even if nothing trends, totals or
                                                        ' times it.
                                                        If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And temp.HighHighAlarmLimit.OPCItem <> "" And temp.HighHighAlarmLimit.EnableOPCComm Then
                                                            numOPCTags += 1
                                                            arrOPCItemToAdd.Add(temp.HighHighAlarmLimit.OPCItem)
                                                            arrOPCItemsOPCAccessPathAdd.Add(temp.HighHighAlarmLimit.OPCAccessPath)
                                                            arrParamNames.Add(temp.Name)
                                                            arrRefPath.Add(temp.ReferencePath)
                                                            arrItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        ' The limit's driver row needs a named
                                                        ' DriverInterface and EnableDriverInterfaceComm. The
                                                        ' device-read source-type exception then applies
                                                        ' exactly as for Value.
                                                        If temp.HighHighAlarmLimit.ParameterSourceIsDriverInterface And temp.HighHighAlarmLimit.DriverInterface <> "" And temp.HighHighAlarmLimit.EnableDriverInterfaceComm Then
                                                            ' Once the outer test has passed, a limit with
                                                            ' DriverInterfaceEnableDeviceRead off always gets a
                                                            ' row. With it on, only ABClassic, ABLogix, ABSmart,
                                                            ' Siemens and oBIX sources do. Example: a high-high
                                                            ' limit with device read on and source ABLogix adds
                                                            ' ("Pump", "Plant", "HighHighAlarmLimit"). The same
                                                            ' limit with any other driver-interface source adds
                                                            ' nothing here.
                                                            If temp.HighHighAlarmLimit.DriverInterfaceEnableDeviceRead = False Or temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX Then
                                                                numDriverInterfaceTags += 1
                                                                arrDriverInterfaceParamNames.Add(temp.Name)
                                                                arrDriverInterfaceRefPath.Add(temp.ReferencePath)
                                                                arrDriverInterfaceItemType.Add("HighHighAlarmLimit")
                                                            End If
                                                        End If
                                                        ' The OPCItem, Tag, UDPClientTag and Calc tests
                                                        ' compare ParameterSource with four different
                                                        ' values, so for one limit at most one of those four
                                                        ' blocks adds rows.
                                                        If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And temp.HighHighAlarmLimit.TagClientItem <> "" Then
                                                            numClientTagItems += 1
                                                            arrClientTagItemsToAdd.Add(temp.HighHighAlarmLimit.TagClientItem)
                                                            arrClientTagParamNames.Add(temp.Name)
                                                            arrClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrClientTagItemType.Add("HighHighAlarmLimit")
                                                        End If

                                                        If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And temp.HighHighAlarmLimit.UDPClientItem <> "" Then
                                                            numUDPClientTagItems += 1
                                                            arrUDPClientTagItemsToAdd.Add(temp.HighHighAlarmLimit.UDPClientItem)
                                                            arrUDPClientTagParamNames.Add(temp.Name)
                                                            arrUDPClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrUDPClientTagItemType.Add("HighHighAlarmLimit")
                                                        End If

                                                        ' Only Calc is expanded for limits. A limit with a
                                                        ' JSON source gets no formula rows, unlike Value.
                                                        If temp.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then
                                                            ' Each returned name adds a row with item type
                                                            ' "HighHighAlarmLimit". A limit formula reading
                                                            ' Plant.Max and Plant.Offset adds two rows, both
                                                            ' owned by this tag.
                                                            tagParts = temp.HighHighAlarmLimit.GetCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numCalcClientTagItems += 1
                                                                    arrCalcClientTagItemsToAdd.Add(tagParts(intCnt))
                                                                    arrCalcClientTagParamNames.Add(temp.Name)
                                                                    arrCalcClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrCalcClientTagItemType.Add("HighHighAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' Append, Overwrite and Preset each subscribe the
                                                        ' single SetAlarmTextTag. Calculation mode
                                                        ' subscribes the formula's source tags in the next
                                                        ' block instead. Any other SetAlarmText value adds
                                                        ' no alarm-text row.
                                                        If temp.HighHighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or temp.HighHighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or temp.HighHighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            ' Example: a high-high limit in Overwrite mode with
                                                            ' SetAlarmTextTag "Plant.Msg" adds ("Plant.Msg",
                                                            ' "Pump", "Plant", "HighHighAlarmLimit"). The mode
                                                            ' is read from this limit alone, so other limits of
                                                            ' the same tag may use different modes or none.
                                                            numDynamicAlarmTextTags += 1
                                                            arrSetAlarmTextFromTagToAdd.Add(temp.HighHighAlarmLimit.SetAlarmTextTag)
                                                            arrSetAlarmTextFromTagParamNames.Add(temp.Name)
                                                            arrSetAlarmTextFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrSetAlarmTextFromTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        'SetAlarmText Calc Tags
                                                        If temp.HighHighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            ' One row is added per source tag of the alarm-text
                                                            ' formula, all owned by this tag with item type
                                                            ' "HighHighAlarmLimit". An empty formula result adds
                                                            ' nothing.
                                                            tagParts = temp.HighHighAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim intCnt As Integer
                                                            ' tagParts now holds the alarm-text formula names,
                                                            ' replacing the array from the limit's value formula
                                                            ' a few lines up. Those earlier names were already
                                                            ' copied into the formula group. Each name here adds
                                                            ' one row, in the order returned.
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numClientSetAlarmTextTags += 1
                                                                    arrSetAlarmTextClientTagToAdd.Add(tagParts(intCnt))
                                                                    arrSetAlarmTextClientTagParamNames.Add(temp.Name)
                                                                    arrSetAlarmTextClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrSetAlarmTextClientTagItemType.Add("HighHighAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' A row is added whenever AlarmEnableWithTag is set,
                                                        ' with AlarmEnableTag as the source.
                                                        If temp.HighHighAlarmLimit.AlarmEnableWithTag Then
                                                            ' No emptiness check is made on AlarmEnableTag, so a
                                                            ' blank name is passed on as a source. Two limits of
                                                            ' one tag that name the same AlarmEnableTag each add
                                                            ' their own row.
                                                            numAlarmEnableWarningWithTags += 1
                                                            arrAlarmEnableWarningWithTagToAdd.Add(temp.HighHighAlarmLimit.AlarmEnableTag)
                                                            arrAlarmEnableWarningWithTagParamNames.Add(temp.Name)
                                                            arrAlarmEnableWarningWithTagReferencePath.Add(temp.ReferencePath)
                                                            arrAlarmEnableWarningWithTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        ' The limit's own ResetTimeOnAndCount flag and tag
                                                        ' are used, independent of Value's. Value and this
                                                        ' limit can each add a row, both owned by the same
                                                        ' tag and told apart by item type.
                                                        If temp.HighHighAlarmLimit.ResetTimeOnAndCount Then
                                                            numResetTimeOnAndCountTagItems += 1
                                                            arrResetTimeOnAndCountTagItemsToAdd.Add(temp.HighHighAlarmLimit.ResetTimeOnAndCountTag)
                                                            arrResetTimeOnAndCountParamNames.Add(temp.Name)
                                                            arrResetTimeOnAndCountReferencePath.Add(temp.ReferencePath)
                                                            arrResetTimeOnAndCountItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.HighHighAlarmLimit.UseTagValueForTableName Then
                                                            ' Each limit has its own UseTagValueForTableName
                                                            ' flag and TagForTableName. A tag with Value and two
                                                            ' enabled limits all set adds three table-name rows,
                                                            ' which may name the same source tag three times.
                                                            numTableNameFromTags += 1
                                                            arrTableNameFromTagToAdd.Add(temp.HighHighAlarmLimit.TagForTableName)
                                                            arrTableNameFromTagParamNames.Add(temp.Name)
                                                            arrTableNameFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrTableNameFromTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.HighHighAlarmLimit.UseTagValueForWhereString Then
                                                            numWhereClauseFromTags += 1
                                                            arrWhereClauseFromTagToAdd.Add(temp.HighHighAlarmLimit.TagForWhereString)
                                                            arrWhereClauseFromTagParamNames.Add(temp.Name)
                                                            arrWhereClauseFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrWhereClauseFromTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.HighHighAlarmLimit.UseTagValueForOrderByString() Then
                                                            numOrderByStringFromTags += 1
                                                            arrOrderByStringFromTagToAdd.Add(temp.HighHighAlarmLimit.TagForOrderByString)
                                                            arrOrderByStringFromTagParamNames.Add(temp.Name)
                                                            arrOrderByStringFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrOrderByStringFromTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.HighHighAlarmLimit.OPCEnableComm And temp.HighHighAlarmLimit.OPCEnableCommTag <> "" Then
                                                            ' The comm-enable fields are read from the limit,
                                                            ' not from Value. A limit can therefore have its own
                                                            ' comm-enable source when Value has none, and the
                                                            ' row carries item type "HighHighAlarmLimit".
                                                            numIsOPCEnableCommTags += 1
                                                            arrIsOPCEnableCommTagToAdd.Add(temp.HighHighAlarmLimit.OPCEnableCommTag)
                                                            arrIsOPCEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsOPCEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsOPCEnableCommTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        If temp.HighHighAlarmLimit.DriverInterfaceEnableComm And temp.HighHighAlarmLimit.DriverInterfaceEnableCommTag <> "" Then
                                                            ' The high-high limit's driver-interface enable-comm
                                                            ' row is tested whether or not the limit got a
                                                            ' driver-interface item row above, since the two
                                                            ' tests read different properties.
                                                            numIsDriverInterfaceEnableCommTags += 1
                                                            arrIsDriverInterfaceEnableCommTagToAdd.Add(temp.HighHighAlarmLimit.DriverInterfaceEnableCommTag)
                                                            arrIsDriverInterfaceEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceEnableCommTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        If temp.HighHighAlarmLimit.EnableDeviceRead And temp.HighHighAlarmLimit.DeviceReadTag <> "" Then
                                                            ' The plain device-read row for the limit reads
                                                            ' EnableDeviceRead and DeviceReadTag on the limit
                                                            ' itself. Value's device-read settings do not carry
                                                            ' over to its limits.
                                                            numIsInitiateDeviceReadTagTags += 1
                                                            arrIsInitiateDeviceReadTagToAdd.Add(temp.HighHighAlarmLimit.DeviceReadTag)
                                                            arrIsInitiateDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsInitiateDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsInitiateDeviceReadTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        If temp.HighHighAlarmLimit.DriverInterfaceEnableDeviceRead And temp.HighHighAlarmLimit.DriverInterfaceDeviceReadTag <> "" Then
                                                            ' The same DriverInterfaceEnableDeviceRead flag that
                                                            ' decided the limit's driver-interface row above
                                                            ' also gates this row. For a limit with device read
                                                            ' on and a source outside the five listed types,
                                                            ' this row can be present while the driver-interface
                                                            ' item row is not.
                                                            numIsDriverInterfaceExecuteDeviceReadTagTags += 1
                                                            arrIsDriverInterfaceExecuteDeviceReadTagToAdd.Add(temp.HighHighAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        If temp.HighHighAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And temp.HighHighAlarmLimit.TagForSourceOnBadQuality <> "" Then
                                                            ' This is the last test for the high-high limit.
                                                            ' After it, the limit has added at most one row to
                                                            ' each single-row group and any number to the two
                                                            ' formula groups. The high limit's rows follow next
                                                            ' in every group.
                                                            numSourceValuesOnBadQualityIsTagValue += 1
                                                            arrSourceValuesOnBadQualityTagValueToAdd.Add(temp.HighHighAlarmLimit.TagForSourceOnBadQuality)
                                                            arrSourceValuesOnBadQualityTagValueParamNames.Add(temp.Name)
                                                            arrSourceValuesOnBadQualityTagValueReferencePath.Add(temp.ReferencePath)
                                                            arrSourceValuesOnBadQualityTagValueItemType.Add("HighHighAlarmLimit")
                                                        End If
                                                        '*********************
                                                    End If
                                                    ' The high limit follows the same collection rules
                                                    ' as the high-high block. Every row it adds carries
                                                    ' item type "HighAlarmLimit".
                                                    If temp.IsHighAlarmLimit Then
                                                        ' This stamps the high limit with the caller's
                                                        ' localTime before its rows are gathered.
                                                        temp.HighAlarmLimit.SetCommonTime(localTime)
                                                        ' The high limit's OPC row has the same three
                                                        ' conditions as the high-high one. A tag with both
                                                        ' limits read from OPC adds two OPC rows, item types
                                                        ' "HighHighAlarmLimit" then "HighAlarmLimit", and
                                                        ' numOPCTags grows by 2 from them.
                                                        If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And temp.HighAlarmLimit.OPCItem <> "" And temp.HighAlarmLimit.EnableOPCComm Then
                                                            numOPCTags += 1
                                                            arrOPCItemToAdd.Add(temp.HighAlarmLimit.OPCItem)
                                                            arrOPCItemsOPCAccessPathAdd.Add(temp.HighAlarmLimit.OPCAccessPath)
                                                            arrParamNames.Add(temp.Name)
                                                            arrRefPath.Add(temp.ReferencePath)
                                                            arrItemType.Add("HighAlarmLimit")
                                                        End If
                                                        If temp.HighAlarmLimit.ParameterSourceIsDriverInterface And temp.HighAlarmLimit.DriverInterface <> "" And temp.HighAlarmLimit.EnableDriverInterfaceComm Then
                                                            ' A row needs DriverInterfaceEnableDeviceRead off,
                                                            ' or a source of ABClassic, ABLogix, ABSmart,
                                                            ' Siemens or oBIX. A high limit with device read on
                                                            ' and any other source gets only the device-read row
                                                            ' further down, and only if its
                                                            ' DriverInterfaceDeviceReadTag is named.
                                                            If temp.HighAlarmLimit.DriverInterfaceEnableDeviceRead = False Or temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX Then
                                                                numDriverInterfaceTags += 1
                                                                arrDriverInterfaceParamNames.Add(temp.Name)
                                                                arrDriverInterfaceRefPath.Add(temp.ReferencePath)
                                                                arrDriverInterfaceItemType.Add("HighAlarmLimit")
                                                            End If
                                                        End If
                                                        ' The high limit's Tag source is tested against its
                                                        ' own TagClientItem. A high limit and a low limit of
                                                        ' one tag may both read the same source tag, giving
                                                        ' two rows with different item types.
                                                        If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And temp.HighAlarmLimit.TagClientItem <> "" Then
                                                            numClientTagItems += 1
                                                            arrClientTagItemsToAdd.Add(temp.HighAlarmLimit.TagClientItem)
                                                            arrClientTagParamNames.Add(temp.Name)
                                                            arrClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrClientTagItemType.Add("HighAlarmLimit")
                                                        End If

                                                        ' A high limit fed by a UDP client item adds here
                                                        ' under "HighAlarmLimit". Its source holds one
                                                        ' value, so it added nothing in the Tag block just
                                                        ' above.
                                                        If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And temp.HighAlarmLimit.UDPClientItem <> "" Then
                                                            numUDPClientTagItems += 1
                                                            arrUDPClientTagItemsToAdd.Add(temp.HighAlarmLimit.UDPClientItem)
                                                            arrUDPClientTagParamNames.Add(temp.Name)
                                                            arrUDPClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrUDPClientTagItemType.Add("HighAlarmLimit")
                                                        End If

                                                        If temp.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then
                                                            ' High-limit formula rows go into the same group as
                                                            ' Value's and high-high's, interleaved in tag order.
                                                            ' One owner's rows for different parameters sit side
                                                            ' by side and are told apart only by item type.
                                                            tagParts = temp.HighAlarmLimit.GetCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numCalcClientTagItems += 1
                                                                    arrCalcClientTagItemsToAdd.Add(tagParts(intCnt))
                                                                    arrCalcClientTagParamNames.Add(temp.Name)
                                                                    arrCalcClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrCalcClientTagItemType.Add("HighAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' Append, Overwrite and Preset are tested against
                                                        ' the high limit's own SetAlarmText. A high limit in
                                                        ' Calculation mode skips this block and is handled
                                                        ' by the next one.
                                                        If temp.HighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or temp.HighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or temp.HighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            numDynamicAlarmTextTags += 1
                                                            arrSetAlarmTextFromTagToAdd.Add(temp.HighAlarmLimit.SetAlarmTextTag)
                                                            arrSetAlarmTextFromTagParamNames.Add(temp.Name)
                                                            arrSetAlarmTextFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrSetAlarmTextFromTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        'SetAlarmText Calc Tags
                                                        If temp.HighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            ' Calculation-mode alarm text on the high limit is
                                                            ' expanded through GetSetAlarmTextCalcSourceTags,
                                                            ' not GetCalcSourceTags. Its names go to the
                                                            ' alarm-text formula group, which is registered with
                                                            ' SetAlarmTextCalcTagsAdded.
                                                            tagParts = temp.HighAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numClientSetAlarmTextTags += 1
                                                                    arrSetAlarmTextClientTagToAdd.Add(tagParts(intCnt))
                                                                    arrSetAlarmTextClientTagParamNames.Add(temp.Name)
                                                                    arrSetAlarmTextClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrSetAlarmTextClientTagItemType.Add("HighAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' The high limit's AlarmEnableWithTag is independent
                                                        ' of the high-high one. Each enabled limit with the
                                                        ' flag adds its own row, even when both name the
                                                        ' same AlarmEnableTag.
                                                        If temp.HighAlarmLimit.AlarmEnableWithTag Then
                                                            numAlarmEnableWarningWithTags += 1
                                                            arrAlarmEnableWarningWithTagToAdd.Add(temp.HighAlarmLimit.AlarmEnableTag)
                                                            arrAlarmEnableWarningWithTagParamNames.Add(temp.Name)
                                                            arrAlarmEnableWarningWithTagReferencePath.Add(temp.ReferencePath)
                                                            arrAlarmEnableWarningWithTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        If temp.HighAlarmLimit.ResetTimeOnAndCount Then
                                                            numResetTimeOnAndCountTagItems += 1
                                                            arrResetTimeOnAndCountTagItemsToAdd.Add(temp.HighAlarmLimit.ResetTimeOnAndCountTag)
                                                            arrResetTimeOnAndCountParamNames.Add(temp.Name)
                                                            arrResetTimeOnAndCountReferencePath.Add(temp.ReferencePath)
                                                            arrResetTimeOnAndCountItemType.Add("HighAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.HighAlarmLimit.UseTagValueForTableName Then
                                                            ' Example: a high limit with UseTagValueForTableName
                                                            ' on and TagForTableName "Plant.HighTable" adds
                                                            ' ("Plant.HighTable", "Pump", "Plant",
                                                            ' "HighAlarmLimit").
                                                            numTableNameFromTags += 1
                                                            arrTableNameFromTagToAdd.Add(temp.HighAlarmLimit.TagForTableName)
                                                            arrTableNameFromTagParamNames.Add(temp.Name)
                                                            arrTableNameFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrTableNameFromTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.HighAlarmLimit.UseTagValueForWhereString Then
                                                            ' High-limit where-string rows take
                                                            ' TagForWhereString as it is. Together with Value
                                                            ' and the other limits, one tag can add up to seven
                                                            ' where-string rows.
                                                            numWhereClauseFromTags += 1
                                                            arrWhereClauseFromTagToAdd.Add(temp.HighAlarmLimit.TagForWhereString)
                                                            arrWhereClauseFromTagParamNames.Add(temp.Name)
                                                            arrWhereClauseFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrWhereClauseFromTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.HighAlarmLimit.UseTagValueForOrderByString() Then
                                                            numOrderByStringFromTags += 1
                                                            arrOrderByStringFromTagToAdd.Add(temp.HighAlarmLimit.TagForOrderByString)
                                                            arrOrderByStringFromTagParamNames.Add(temp.Name)
                                                            arrOrderByStringFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrOrderByStringFromTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.HighAlarmLimit.OPCEnableComm And temp.HighAlarmLimit.OPCEnableCommTag <> "" Then
                                                            numIsOPCEnableCommTags += 1
                                                            arrIsOPCEnableCommTagToAdd.Add(temp.HighAlarmLimit.OPCEnableCommTag)
                                                            arrIsOPCEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsOPCEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsOPCEnableCommTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        If temp.HighAlarmLimit.DriverInterfaceEnableComm And temp.HighAlarmLimit.DriverInterfaceEnableCommTag <> "" Then
                                                            ' The high limit's DriverInterfaceEnableCommTag is
                                                            ' listed under "HighAlarmLimit", separately from any
                                                            ' row Value adds for its own enable-comm tag.
                                                            numIsDriverInterfaceEnableCommTags += 1
                                                            arrIsDriverInterfaceEnableCommTagToAdd.Add(temp.HighAlarmLimit.DriverInterfaceEnableCommTag)
                                                            arrIsDriverInterfaceEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceEnableCommTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        If temp.HighAlarmLimit.EnableDeviceRead And temp.HighAlarmLimit.DeviceReadTag <> "" Then
                                                            ' Example: a high limit with EnableDeviceRead on and
                                                            ' DeviceReadTag "Plant.ReadHigh" adds
                                                            ' ("Plant.ReadHigh", "Pump", "Plant",
                                                            ' "HighAlarmLimit") to the device-read group.
                                                            numIsInitiateDeviceReadTagTags += 1
                                                            arrIsInitiateDeviceReadTagToAdd.Add(temp.HighAlarmLimit.DeviceReadTag)
                                                            arrIsInitiateDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsInitiateDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsInitiateDeviceReadTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        If temp.HighAlarmLimit.DriverInterfaceEnableDeviceRead And temp.HighAlarmLimit.DriverInterfaceDeviceReadTag <> "" Then
                                                            numIsDriverInterfaceExecuteDeviceReadTagTags += 1
                                                            arrIsDriverInterfaceExecuteDeviceReadTagToAdd.Add(temp.HighAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagItemType.Add("HighAlarmLimit")
                                                        End If
                                                        If temp.HighAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And temp.HighAlarmLimit.TagForSourceOnBadQuality <> "" Then
                                                            ' The high limit's bad-quality row uses its own
                                                            ' TagForSourceOnBadQuality, so Value and the limit
                                                            ' can name different fallback tags.
                                                            numSourceValuesOnBadQualityIsTagValue += 1
                                                            arrSourceValuesOnBadQualityTagValueToAdd.Add(temp.HighAlarmLimit.TagForSourceOnBadQuality)
                                                            arrSourceValuesOnBadQualityTagValueParamNames.Add(temp.Name)
                                                            arrSourceValuesOnBadQualityTagValueReferencePath.Add(temp.ReferencePath)
                                                            arrSourceValuesOnBadQualityTagValueItemType.Add("HighAlarmLimit")
                                                        End If
                                                        '*********************
                                                    End If
                                                    ' The low limit follows the high-high collection
                                                    ' rules. Its rows carry item type "LowAlarmLimit".
                                                    If temp.IsLowAlarmLimit Then
                                                        ' The low limit is stamped before any of its rows
                                                        ' are gathered, like every other enabled limit. An
                                                        ' enabled low limit with no qualifying source or
                                                        ' flags adds no rows but is still stamped.
                                                        temp.LowAlarmLimit.SetCommonTime(localTime)
                                                        ' Example: Pump under Plant with an enabled low
                                                        ' limit reading OPC item "Dev.PumpLow", with
                                                        ' EnableOPCComm on, adds ("Dev.PumpLow", its access
                                                        ' path, "Pump", "Plant", "LowAlarmLimit") to the OPC
                                                        ' group.
                                                        If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And temp.LowAlarmLimit.OPCItem <> "" And temp.LowAlarmLimit.EnableOPCComm Then
                                                            numOPCTags += 1
                                                            arrOPCItemToAdd.Add(temp.LowAlarmLimit.OPCItem)
                                                            arrOPCItemsOPCAccessPathAdd.Add(temp.LowAlarmLimit.OPCAccessPath)
                                                            arrParamNames.Add(temp.Name)
                                                            arrRefPath.Add(temp.ReferencePath)
                                                            arrItemType.Add("LowAlarmLimit")
                                                        End If
                                                        If temp.LowAlarmLimit.ParameterSourceIsDriverInterface And temp.LowAlarmLimit.DriverInterface <> "" And temp.LowAlarmLimit.EnableDriverInterfaceComm Then
                                                            ' Example: a low limit with
                                                            ' ParameterSourceIsDriverInterface true, a named
                                                            ' DriverInterface, EnableDriverInterfaceComm on and
                                                            ' device read off adds ("Pump", "Plant",
                                                            ' "LowAlarmLimit"). With device read on, it still
                                                            ' does if its source is ABSmart, and otherwise it
                                                            ' does not.
                                                            If temp.LowAlarmLimit.DriverInterfaceEnableDeviceRead = False Or temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX Then
                                                                numDriverInterfaceTags += 1
                                                                arrDriverInterfaceParamNames.Add(temp.Name)
                                                                arrDriverInterfaceRefPath.Add(temp.ReferencePath)
                                                                arrDriverInterfaceItemType.Add("LowAlarmLimit")
                                                            End If
                                                        End If
                                                        ' This adds a row for a low-limit Tag source that
                                                        ' names a non-empty TagClientItem.
                                                        If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And temp.LowAlarmLimit.TagClientItem <> "" Then
                                                            numClientTagItems += 1
                                                            arrClientTagItemsToAdd.Add(temp.LowAlarmLimit.TagClientItem)
                                                            arrClientTagParamNames.Add(temp.Name)
                                                            arrClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrClientTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        ' Example: a low limit with source UDPClientTag and
                                                        ' UDPClientItem "Remote.Low" adds ("Remote.Low",
                                                        ' "Pump", "Plant", "LowAlarmLimit") to the UDP
                                                        ' group.
                                                        If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And temp.LowAlarmLimit.UDPClientItem <> "" Then
                                                            numUDPClientTagItems += 1
                                                            arrUDPClientTagItemsToAdd.Add(temp.LowAlarmLimit.UDPClientItem)
                                                            arrUDPClientTagParamNames.Add(temp.Name)
                                                            arrUDPClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrUDPClientTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        If temp.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then
                                                            ' Example: a low-limit formula reading Plant.Min
                                                            ' adds ("Plant.Min", "Pump", "Plant",
                                                            ' "LowAlarmLimit") to the formula group, after any
                                                            ' rows the higher limits of the same tag added.
                                                            tagParts = temp.LowAlarmLimit.GetCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numCalcClientTagItems += 1
                                                                    arrCalcClientTagItemsToAdd.Add(tagParts(intCnt))
                                                                    arrCalcClientTagParamNames.Add(temp.Name)
                                                                    arrCalcClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrCalcClientTagItemType.Add("LowAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' A low limit in Preset mode contributes its
                                                        ' SetAlarmTextTag once. Both this block and the
                                                        ' Calculation block below test the same property, so
                                                        ' it cannot also add rows there.
                                                        If temp.LowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or temp.LowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or temp.LowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            numDynamicAlarmTextTags += 1
                                                            arrSetAlarmTextFromTagToAdd.Add(temp.LowAlarmLimit.SetAlarmTextTag)
                                                            arrSetAlarmTextFromTagParamNames.Add(temp.Name)
                                                            arrSetAlarmTextFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrSetAlarmTextFromTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        'SetAlarmText Calc Tags
                                                        If temp.LowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            tagParts = temp.LowAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numClientSetAlarmTextTags += 1
                                                                    arrSetAlarmTextClientTagToAdd.Add(tagParts(intCnt))
                                                                    arrSetAlarmTextClientTagParamNames.Add(temp.Name)
                                                                    arrSetAlarmTextClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrSetAlarmTextClientTagItemType.Add("LowAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' An enabled low limit with AlarmEnableWithTag on
                                                        ' adds its AlarmEnableTag under "LowAlarmLimit",
                                                        ' even when the high limits of the same tag have the
                                                        ' flag off.
                                                        If temp.LowAlarmLimit.AlarmEnableWithTag Then
                                                            numAlarmEnableWarningWithTags += 1
                                                            arrAlarmEnableWarningWithTagToAdd.Add(temp.LowAlarmLimit.AlarmEnableTag)
                                                            arrAlarmEnableWarningWithTagParamNames.Add(temp.Name)
                                                            arrAlarmEnableWarningWithTagReferencePath.Add(temp.ReferencePath)
                                                            arrAlarmEnableWarningWithTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        ' Low-limit reset rows carry item type
                                                        ' "LowAlarmLimit". With ResetTimeOnAndCount set on
                                                        ' Value and on all six enabled limits, the reset
                                                        ' group gets seven rows from one tag.
                                                        If temp.LowAlarmLimit.ResetTimeOnAndCount Then
                                                            numResetTimeOnAndCountTagItems += 1
                                                            arrResetTimeOnAndCountTagItemsToAdd.Add(temp.LowAlarmLimit.ResetTimeOnAndCountTag)
                                                            arrResetTimeOnAndCountParamNames.Add(temp.Name)
                                                            arrResetTimeOnAndCountReferencePath.Add(temp.ReferencePath)
                                                            arrResetTimeOnAndCountItemType.Add("LowAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.LowAlarmLimit.UseTagValueForTableName Then
                                                            numTableNameFromTags += 1
                                                            arrTableNameFromTagToAdd.Add(temp.LowAlarmLimit.TagForTableName)
                                                            arrTableNameFromTagParamNames.Add(temp.Name)
                                                            arrTableNameFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrTableNameFromTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.LowAlarmLimit.UseTagValueForWhereString Then
                                                            numWhereClauseFromTags += 1
                                                            arrWhereClauseFromTagToAdd.Add(temp.LowAlarmLimit.TagForWhereString)
                                                            arrWhereClauseFromTagParamNames.Add(temp.Name)
                                                            arrWhereClauseFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrWhereClauseFromTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.LowAlarmLimit.UseTagValueForOrderByString() Then
                                                            numOrderByStringFromTags += 1
                                                            arrOrderByStringFromTagToAdd.Add(temp.LowAlarmLimit.TagForOrderByString)
                                                            arrOrderByStringFromTagParamNames.Add(temp.Name)
                                                            arrOrderByStringFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrOrderByStringFromTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.LowAlarmLimit.OPCEnableComm And temp.LowAlarmLimit.OPCEnableCommTag <> "" Then
                                                            numIsOPCEnableCommTags += 1
                                                            arrIsOPCEnableCommTagToAdd.Add(temp.LowAlarmLimit.OPCEnableCommTag)
                                                            arrIsOPCEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsOPCEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsOPCEnableCommTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        If temp.LowAlarmLimit.DriverInterfaceEnableComm And temp.LowAlarmLimit.DriverInterfaceEnableCommTag <> "" Then
                                                            numIsDriverInterfaceEnableCommTags += 1
                                                            arrIsDriverInterfaceEnableCommTagToAdd.Add(temp.LowAlarmLimit.DriverInterfaceEnableCommTag)
                                                            arrIsDriverInterfaceEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceEnableCommTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        If temp.LowAlarmLimit.EnableDeviceRead And temp.LowAlarmLimit.DeviceReadTag <> "" Then
                                                            ' The EnableDeviceRead flag read here is the low
                                                            ' limit's own, and Value's setting has no effect on
                                                            ' whether this row is added.
                                                            numIsInitiateDeviceReadTagTags += 1
                                                            arrIsInitiateDeviceReadTagToAdd.Add(temp.LowAlarmLimit.DeviceReadTag)
                                                            arrIsInitiateDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsInitiateDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsInitiateDeviceReadTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        If temp.LowAlarmLimit.DriverInterfaceEnableDeviceRead And temp.LowAlarmLimit.DriverInterfaceDeviceReadTag <> "" Then
                                                            numIsDriverInterfaceExecuteDeviceReadTagTags += 1
                                                            arrIsDriverInterfaceExecuteDeviceReadTagToAdd.Add(temp.LowAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagItemType.Add("LowAlarmLimit")
                                                        End If
                                                        If temp.LowAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And temp.LowAlarmLimit.TagForSourceOnBadQuality <> "" Then
                                                            numSourceValuesOnBadQualityIsTagValue += 1
                                                            arrSourceValuesOnBadQualityTagValueToAdd.Add(temp.LowAlarmLimit.TagForSourceOnBadQuality)
                                                            arrSourceValuesOnBadQualityTagValueParamNames.Add(temp.Name)
                                                            arrSourceValuesOnBadQualityTagValueReferencePath.Add(temp.ReferencePath)
                                                            arrSourceValuesOnBadQualityTagValueItemType.Add("LowAlarmLimit")
                                                        End If
                                                        '*********************
                                                    End If
                                                    ' The low-low limit follows the same rules. Its rows
                                                    ' carry item type "LowLowAlarmLimit".
                                                    If temp.IsLowLowAlarmLimit Then
                                                        ' The low-low limit is stamped and then tested
                                                        ' against the same groups in the same order as the
                                                        ' other limits. In each group its rows follow the
                                                        ' low limit's rows of the same tag and precede the
                                                        ' digital limit's.
                                                        temp.LowLowAlarmLimit.SetCommonTime(localTime)
                                                        If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And temp.LowLowAlarmLimit.OPCItem <> "" And temp.LowLowAlarmLimit.EnableOPCComm Then
                                                            numOPCTags += 1
                                                            arrOPCItemToAdd.Add(temp.LowLowAlarmLimit.OPCItem)
                                                            arrOPCItemsOPCAccessPathAdd.Add(temp.LowLowAlarmLimit.OPCAccessPath)
                                                            arrParamNames.Add(temp.Name)
                                                            arrRefPath.Add(temp.ReferencePath)
                                                            arrItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        If temp.LowLowAlarmLimit.ParameterSourceIsDriverInterface And temp.LowLowAlarmLimit.DriverInterface <> "" And temp.LowLowAlarmLimit.EnableDriverInterfaceComm Then
                                                            If temp.LowLowAlarmLimit.DriverInterfaceEnableDeviceRead = False Or temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX Then
                                                                numDriverInterfaceTags += 1
                                                                arrDriverInterfaceParamNames.Add(temp.Name)
                                                                arrDriverInterfaceRefPath.Add(temp.ReferencePath)
                                                                arrDriverInterfaceItemType.Add("LowLowAlarmLimit")
                                                            End If
                                                        End If
                                                        ' Example: a Tag-sourced low-low limit on Pump under
                                                        ' Plant with TagClientItem "Plant.Floor" adds
                                                        ' ("Plant.Floor", "Pump", "Plant",
                                                        ' "LowLowAlarmLimit").
                                                        If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And temp.LowLowAlarmLimit.TagClientItem <> "" Then
                                                            numClientTagItems += 1
                                                            arrClientTagItemsToAdd.Add(temp.LowLowAlarmLimit.TagClientItem)
                                                            arrClientTagParamNames.Add(temp.Name)
                                                            arrClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrClientTagItemType.Add("LowLowAlarmLimit")
                                                        End If

                                                        ' Example: a low-low limit with source UDPClientTag
                                                        ' and an empty UDPClientItem adds nothing here. Its
                                                        ' source is not Tag, so it added nothing in the
                                                        ' block above either.
                                                        If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And temp.LowLowAlarmLimit.UDPClientItem <> "" Then
                                                            numUDPClientTagItems += 1
                                                            arrUDPClientTagItemsToAdd.Add(temp.LowLowAlarmLimit.UDPClientItem)
                                                            arrUDPClientTagParamNames.Add(temp.Name)
                                                            arrUDPClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrUDPClientTagItemType.Add("LowLowAlarmLimit")
                                                        End If

                                                        If temp.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then
                                                            tagParts = temp.LowLowAlarmLimit.GetCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numCalcClientTagItems += 1
                                                                    arrCalcClientTagItemsToAdd.Add(tagParts(intCnt))
                                                                    arrCalcClientTagParamNames.Add(temp.Name)
                                                                    arrCalcClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrCalcClientTagItemType.Add("LowLowAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' The low-low limit's alarm-text mode is read on its
                                                        ' own. Append, Overwrite and Preset all add the same
                                                        ' kind of single row, and the mode itself is not
                                                        ' stored in the row.
                                                        If temp.LowLowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or temp.LowLowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or temp.LowLowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            numDynamicAlarmTextTags += 1
                                                            arrSetAlarmTextFromTagToAdd.Add(temp.LowLowAlarmLimit.SetAlarmTextTag)
                                                            arrSetAlarmTextFromTagParamNames.Add(temp.Name)
                                                            arrSetAlarmTextFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrSetAlarmTextFromTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        'SetAlarmText Calc Tags
                                                        If temp.LowLowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            ' Each name from the low-low alarm-text formula
                                                            ' becomes a row. If the formula's result names
                                                            ' Plant.A twice, two identical rows are added, since
                                                            ' nothing here removes duplicates.
                                                            tagParts = temp.LowLowAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numClientSetAlarmTextTags += 1
                                                                    arrSetAlarmTextClientTagToAdd.Add(tagParts(intCnt))
                                                                    arrSetAlarmTextClientTagParamNames.Add(temp.Name)
                                                                    arrSetAlarmTextClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrSetAlarmTextClientTagItemType.Add("LowLowAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        If temp.LowLowAlarmLimit.AlarmEnableWithTag Then
                                                            numAlarmEnableWarningWithTags += 1
                                                            arrAlarmEnableWarningWithTagToAdd.Add(temp.LowLowAlarmLimit.AlarmEnableTag)
                                                            arrAlarmEnableWarningWithTagParamNames.Add(temp.Name)
                                                            arrAlarmEnableWarningWithTagReferencePath.Add(temp.ReferencePath)
                                                            arrAlarmEnableWarningWithTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        If temp.LowLowAlarmLimit.ResetTimeOnAndCount Then
                                                            numResetTimeOnAndCountTagItems += 1
                                                            arrResetTimeOnAndCountTagItemsToAdd.Add(temp.LowLowAlarmLimit.ResetTimeOnAndCountTag)
                                                            arrResetTimeOnAndCountParamNames.Add(temp.Name)
                                                            arrResetTimeOnAndCountReferencePath.Add(temp.ReferencePath)
                                                            arrResetTimeOnAndCountItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.LowLowAlarmLimit.UseTagValueForTableName Then
                                                            numTableNameFromTags += 1
                                                            arrTableNameFromTagToAdd.Add(temp.LowLowAlarmLimit.TagForTableName)
                                                            arrTableNameFromTagParamNames.Add(temp.Name)
                                                            arrTableNameFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrTableNameFromTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.LowLowAlarmLimit.UseTagValueForWhereString Then
                                                            numWhereClauseFromTags += 1
                                                            arrWhereClauseFromTagToAdd.Add(temp.LowLowAlarmLimit.TagForWhereString)
                                                            arrWhereClauseFromTagParamNames.Add(temp.Name)
                                                            arrWhereClauseFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrWhereClauseFromTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.LowLowAlarmLimit.UseTagValueForOrderByString() Then
                                                            numOrderByStringFromTags += 1
                                                            arrOrderByStringFromTagToAdd.Add(temp.LowLowAlarmLimit.TagForOrderByString)
                                                            arrOrderByStringFromTagParamNames.Add(temp.Name)
                                                            arrOrderByStringFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrOrderByStringFromTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.LowLowAlarmLimit.OPCEnableComm And temp.LowLowAlarmLimit.OPCEnableCommTag <> "" Then
                                                            numIsOPCEnableCommTags += 1
                                                            arrIsOPCEnableCommTagToAdd.Add(temp.LowLowAlarmLimit.OPCEnableCommTag)
                                                            arrIsOPCEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsOPCEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsOPCEnableCommTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        If temp.LowLowAlarmLimit.DriverInterfaceEnableComm And temp.LowLowAlarmLimit.DriverInterfaceEnableCommTag <> "" Then
                                                            numIsDriverInterfaceEnableCommTags += 1
                                                            arrIsDriverInterfaceEnableCommTagToAdd.Add(temp.LowLowAlarmLimit.DriverInterfaceEnableCommTag)
                                                            arrIsDriverInterfaceEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceEnableCommTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        If temp.LowLowAlarmLimit.EnableDeviceRead And temp.LowLowAlarmLimit.DeviceReadTag <> "" Then
                                                            numIsInitiateDeviceReadTagTags += 1
                                                            arrIsInitiateDeviceReadTagToAdd.Add(temp.LowLowAlarmLimit.DeviceReadTag)
                                                            arrIsInitiateDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsInitiateDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsInitiateDeviceReadTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        If temp.LowLowAlarmLimit.DriverInterfaceEnableDeviceRead And temp.LowLowAlarmLimit.DriverInterfaceDeviceReadTag <> "" Then
                                                            ' Low-low driver-interface device-read rows are
                                                            ' registered with ExecuteDeviceRead later, in the
                                                            ' same call as every other parameter's rows of this
                                                            ' group.
                                                            numIsDriverInterfaceExecuteDeviceReadTagTags += 1
                                                            arrIsDriverInterfaceExecuteDeviceReadTagToAdd.Add(temp.LowLowAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        If temp.LowLowAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And temp.LowLowAlarmLimit.TagForSourceOnBadQuality <> "" Then
                                                            ' This is the last test for the low-low limit. Its
                                                            ' bad-quality row, if any, follows those of Value
                                                            ' and the higher limits of the same tag.
                                                            numSourceValuesOnBadQualityIsTagValue += 1
                                                            arrSourceValuesOnBadQualityTagValueToAdd.Add(temp.LowLowAlarmLimit.TagForSourceOnBadQuality)
                                                            arrSourceValuesOnBadQualityTagValueParamNames.Add(temp.Name)
                                                            arrSourceValuesOnBadQualityTagValueReferencePath.Add(temp.ReferencePath)
                                                            arrSourceValuesOnBadQualityTagValueItemType.Add("LowLowAlarmLimit")
                                                        End If
                                                        '*********************
                                                    End If
                                                    ' The digital limit follows the same rules. Its rows
                                                    ' carry item type "DigitalAlarmLimit".
                                                    If temp.IsDigitalAlarmLimit Then
                                                        ' The digital limit goes through the same steps as
                                                        ' the analog limits. Nothing here treats its value
                                                        ' differently, and only the item-type string
                                                        ' "DigitalAlarmLimit" marks its rows.
                                                        temp.DigitalAlarmLimit.SetCommonTime(localTime)
                                                        If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And temp.DigitalAlarmLimit.OPCItem <> "" And temp.DigitalAlarmLimit.EnableOPCComm Then
                                                            numOPCTags += 1
                                                            arrOPCItemToAdd.Add(temp.DigitalAlarmLimit.OPCItem)
                                                            arrOPCItemsOPCAccessPathAdd.Add(temp.DigitalAlarmLimit.OPCAccessPath)
                                                            arrParamNames.Add(temp.Name)
                                                            arrRefPath.Add(temp.ReferencePath)
                                                            arrItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        If temp.DigitalAlarmLimit.ParameterSourceIsDriverInterface And temp.DigitalAlarmLimit.DriverInterface <> "" And temp.DigitalAlarmLimit.EnableDriverInterfaceComm Then
                                                            ' The digital limit's driver-interface test matches
                                                            ' the analog limits'. It needs a named
                                                            ' DriverInterface and EnableDriverInterfaceComm,
                                                            ' then either device read off or one of the five
                                                            ' listed source types.
                                                            If temp.DigitalAlarmLimit.DriverInterfaceEnableDeviceRead = False Or temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX Then
                                                                numDriverInterfaceTags += 1
                                                                arrDriverInterfaceParamNames.Add(temp.Name)
                                                                arrDriverInterfaceRefPath.Add(temp.ReferencePath)
                                                                arrDriverInterfaceItemType.Add("DigitalAlarmLimit")
                                                            End If
                                                        End If
                                                        If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And temp.DigitalAlarmLimit.TagClientItem <> "" Then
                                                            numClientTagItems += 1
                                                            arrClientTagItemsToAdd.Add(temp.DigitalAlarmLimit.TagClientItem)
                                                            arrClientTagParamNames.Add(temp.Name)
                                                            arrClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrClientTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        ' Example: a digital limit on Valve under Plant with
                                                        ' source UDPClientTag and UDPClientItem
                                                        ' "Remote.State" adds ("Remote.State", "Valve",
                                                        ' "Plant", "DigitalAlarmLimit") to the UDP group.
                                                        If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And temp.DigitalAlarmLimit.UDPClientItem <> "" Then
                                                            numUDPClientTagItems += 1
                                                            arrUDPClientTagItemsToAdd.Add(temp.DigitalAlarmLimit.UDPClientItem)
                                                            arrUDPClientTagParamNames.Add(temp.Name)
                                                            arrUDPClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrUDPClientTagItemType.Add("DigitalAlarmLimit")
                                                        End If

                                                        If temp.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then
                                                            ' Digital-limit formula names join the formula group
                                                            ' under "DigitalAlarmLimit". A formula whose result
                                                            ' is empty leaves the group unchanged.
                                                            tagParts = temp.DigitalAlarmLimit.GetCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numCalcClientTagItems += 1
                                                                    arrCalcClientTagItemsToAdd.Add(tagParts(intCnt))
                                                                    arrCalcClientTagParamNames.Add(temp.Name)
                                                                    arrCalcClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrCalcClientTagItemType.Add("DigitalAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        If temp.DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or temp.DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or temp.DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            numDynamicAlarmTextTags += 1
                                                            arrSetAlarmTextFromTagToAdd.Add(temp.DigitalAlarmLimit.SetAlarmTextTag)
                                                            arrSetAlarmTextFromTagParamNames.Add(temp.Name)
                                                            arrSetAlarmTextFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrSetAlarmTextFromTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        'SetAlarmText Calc Tags
                                                        If temp.DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            ' The digital limit's alarm-text formula is expanded
                                                            ' the same way, and its rows carry
                                                            ' "DigitalAlarmLimit" into the alarm-text formula
                                                            ' group.
                                                            tagParts = temp.DigitalAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numClientSetAlarmTextTags += 1
                                                                    arrSetAlarmTextClientTagToAdd.Add(tagParts(intCnt))
                                                                    arrSetAlarmTextClientTagParamNames.Add(temp.Name)
                                                                    arrSetAlarmTextClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrSetAlarmTextClientTagItemType.Add("DigitalAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' An enabled digital limit with AlarmEnableWithTag
                                                        ' on adds one alarm-enable row under
                                                        ' "DigitalAlarmLimit", taking AlarmEnableTag as it
                                                        ' stands.
                                                        If temp.DigitalAlarmLimit.AlarmEnableWithTag Then
                                                            numAlarmEnableWarningWithTags += 1
                                                            arrAlarmEnableWarningWithTagToAdd.Add(temp.DigitalAlarmLimit.AlarmEnableTag)
                                                            arrAlarmEnableWarningWithTagParamNames.Add(temp.Name)
                                                            arrAlarmEnableWarningWithTagReferencePath.Add(temp.ReferencePath)
                                                            arrAlarmEnableWarningWithTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        If temp.DigitalAlarmLimit.ResetTimeOnAndCount Then
                                                            numResetTimeOnAndCountTagItems += 1
                                                            arrResetTimeOnAndCountTagItemsToAdd.Add(temp.DigitalAlarmLimit.ResetTimeOnAndCountTag)
                                                            arrResetTimeOnAndCountParamNames.Add(temp.Name)
                                                            arrResetTimeOnAndCountReferencePath.Add(temp.ReferencePath)
                                                            arrResetTimeOnAndCountItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.DigitalAlarmLimit.UseTagValueForTableName Then
                                                            numTableNameFromTags += 1
                                                            arrTableNameFromTagToAdd.Add(temp.DigitalAlarmLimit.TagForTableName)
                                                            arrTableNameFromTagParamNames.Add(temp.Name)
                                                            arrTableNameFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrTableNameFromTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.DigitalAlarmLimit.UseTagValueForWhereString Then
                                                            numWhereClauseFromTags += 1
                                                            arrWhereClauseFromTagToAdd.Add(temp.DigitalAlarmLimit.TagForWhereString)
                                                            arrWhereClauseFromTagParamNames.Add(temp.Name)
                                                            arrWhereClauseFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrWhereClauseFromTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.DigitalAlarmLimit.UseTagValueForOrderByString() Then
                                                            numOrderByStringFromTags += 1
                                                            arrOrderByStringFromTagToAdd.Add(temp.DigitalAlarmLimit.TagForOrderByString)
                                                            arrOrderByStringFromTagParamNames.Add(temp.Name)
                                                            arrOrderByStringFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrOrderByStringFromTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.DigitalAlarmLimit.OPCEnableComm And temp.DigitalAlarmLimit.OPCEnableCommTag <> "" Then
                                                            numIsOPCEnableCommTags += 1
                                                            arrIsOPCEnableCommTagToAdd.Add(temp.DigitalAlarmLimit.OPCEnableCommTag)
                                                            arrIsOPCEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsOPCEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsOPCEnableCommTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        If temp.DigitalAlarmLimit.DriverInterfaceEnableComm And temp.DigitalAlarmLimit.DriverInterfaceEnableCommTag <> "" Then
                                                            numIsDriverInterfaceEnableCommTags += 1
                                                            arrIsDriverInterfaceEnableCommTagToAdd.Add(temp.DigitalAlarmLimit.DriverInterfaceEnableCommTag)
                                                            arrIsDriverInterfaceEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceEnableCommTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        If temp.DigitalAlarmLimit.EnableDeviceRead And temp.DigitalAlarmLimit.DeviceReadTag <> "" Then
                                                            numIsInitiateDeviceReadTagTags += 1
                                                            arrIsInitiateDeviceReadTagToAdd.Add(temp.DigitalAlarmLimit.DeviceReadTag)
                                                            arrIsInitiateDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsInitiateDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsInitiateDeviceReadTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        If temp.DigitalAlarmLimit.DriverInterfaceEnableDeviceRead And temp.DigitalAlarmLimit.DriverInterfaceDeviceReadTag <> "" Then
                                                            numIsDriverInterfaceExecuteDeviceReadTagTags += 1
                                                            arrIsDriverInterfaceExecuteDeviceReadTagToAdd.Add(temp.DigitalAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        If temp.DigitalAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And temp.DigitalAlarmLimit.TagForSourceOnBadQuality <> "" Then
                                                            numSourceValuesOnBadQualityIsTagValue += 1
                                                            arrSourceValuesOnBadQualityTagValueToAdd.Add(temp.DigitalAlarmLimit.TagForSourceOnBadQuality)
                                                            arrSourceValuesOnBadQualityTagValueParamNames.Add(temp.Name)
                                                            arrSourceValuesOnBadQualityTagValueReferencePath.Add(temp.ReferencePath)
                                                            arrSourceValuesOnBadQualityTagValueItemType.Add("DigitalAlarmLimit")
                                                        End If
                                                        '*********************
                                                    End If
                                                    ' The rate-of-change limit follows the same rules.
                                                    ' Its rows carry item type "ROCAlarmLimit". It is
                                                    ' separate from the tag-level "..ROC" date-time
                                                    ' entry registered above.
                                                    If temp.IsROCAlarmLimit Then
                                                        ' The ROC limit is the last enabled limit to be
                                                        ' stamped and scanned. Its rows are the last of this
                                                        ' tag in every group it touches, just before the
                                                        ' next tag's Value rows.
                                                        temp.ROCAlarmLimit.SetCommonTime(localTime)

                                                        ' Example: a ROC limit with source OPCItem, item
                                                        ' "Dev.Rate" and EnableOPCComm on adds ("Dev.Rate",
                                                        ' its access path, "Pump", "Plant",
                                                        ' "ROCAlarmLimit"), the last OPC row for this tag.
                                                        If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And temp.ROCAlarmLimit.OPCItem <> "" And temp.ROCAlarmLimit.EnableOPCComm Then
                                                            numOPCTags += 1
                                                            arrOPCItemToAdd.Add(temp.ROCAlarmLimit.OPCItem)
                                                            arrOPCItemsOPCAccessPathAdd.Add(temp.ROCAlarmLimit.OPCAccessPath)
                                                            arrParamNames.Add(temp.Name)
                                                            arrRefPath.Add(temp.ReferencePath)
                                                            arrItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        If temp.ROCAlarmLimit.ParameterSourceIsDriverInterface And temp.ROCAlarmLimit.DriverInterface <> "" And temp.ROCAlarmLimit.EnableDriverInterfaceComm Then
                                                            ' The same device-read rule applies as for the other
                                                            ' limits: with DriverInterfaceEnableDeviceRead on,
                                                            ' only ABClassic, ABLogix, ABSmart, Siemens and oBIX
                                                            ' sources get a row.
                                                            If temp.ROCAlarmLimit.DriverInterfaceEnableDeviceRead = False Or temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX Then
                                                                numDriverInterfaceTags += 1
                                                                arrDriverInterfaceParamNames.Add(temp.Name)
                                                                arrDriverInterfaceRefPath.Add(temp.ReferencePath)
                                                                arrDriverInterfaceItemType.Add("ROCAlarmLimit")
                                                            End If
                                                        End If
                                                        If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And temp.ROCAlarmLimit.TagClientItem <> "" Then
                                                            numClientTagItems += 1
                                                            arrClientTagItemsToAdd.Add(temp.ROCAlarmLimit.TagClientItem)
                                                            arrClientTagParamNames.Add(temp.Name)
                                                            arrClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrClientTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And temp.ROCAlarmLimit.UDPClientItem <> "" Then
                                                            numUDPClientTagItems += 1
                                                            arrUDPClientTagItemsToAdd.Add(temp.ROCAlarmLimit.UDPClientItem)
                                                            arrUDPClientTagParamNames.Add(temp.Name)
                                                            arrUDPClientTagReferencePath.Add(temp.ReferencePath)
                                                            arrUDPClientTagItemType.Add("ROCAlarmLimit")
                                                        End If

                                                        If temp.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then
                                                            ' ROC-limit formula names are added with item type
                                                            ' "ROCAlarmLimit". This is the tag's last
                                                            ' value-formula expansion, and only the ROC
                                                            ' alarm-text expansion can reassign tagParts after
                                                            ' it.
                                                            tagParts = temp.ROCAlarmLimit.GetCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numCalcClientTagItems += 1
                                                                    arrCalcClientTagItemsToAdd.Add(tagParts(intCnt))
                                                                    arrCalcClientTagParamNames.Add(temp.Name)
                                                                    arrCalcClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrCalcClientTagItemType.Add("ROCAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        ' A ROC limit in Append, Overwrite or Preset mode
                                                        ' adds one alarm-text row under "ROCAlarmLimit",
                                                        ' taking SetAlarmTextTag as it stands, blank or not.
                                                        If temp.ROCAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or temp.ROCAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or temp.ROCAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            numDynamicAlarmTextTags += 1
                                                            arrSetAlarmTextFromTagToAdd.Add(temp.ROCAlarmLimit.SetAlarmTextTag)
                                                            arrSetAlarmTextFromTagParamNames.Add(temp.Name)
                                                            arrSetAlarmTextFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrSetAlarmTextFromTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        'SetAlarmText Calc Tags
                                                        If temp.ROCAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            ' This is the final reassignment of tagParts for
                                                            ' this tag. The next tag's first formula expansion
                                                            ' replaces it again before it is read.
                                                            tagParts = temp.ROCAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim intCnt As Integer
                                                            If tagParts.GetLength(0) > 0 Then
                                                                For intCnt = 0 To tagParts.GetLength(0) - 1
                                                                    numClientSetAlarmTextTags += 1
                                                                    arrSetAlarmTextClientTagToAdd.Add(tagParts(intCnt))
                                                                    arrSetAlarmTextClientTagParamNames.Add(temp.Name)
                                                                    arrSetAlarmTextClientTagReferencePath.Add(temp.ReferencePath)
                                                                    arrSetAlarmTextClientTagItemType.Add("ROCAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        If temp.ROCAlarmLimit.AlarmEnableWithTag Then
                                                            numAlarmEnableWarningWithTags += 1
                                                            arrAlarmEnableWarningWithTagToAdd.Add(temp.ROCAlarmLimit.AlarmEnableTag)
                                                            arrAlarmEnableWarningWithTagParamNames.Add(temp.Name)
                                                            arrAlarmEnableWarningWithTagReferencePath.Add(temp.ReferencePath)
                                                            arrAlarmEnableWarningWithTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        If temp.ROCAlarmLimit.ResetTimeOnAndCount Then
                                                            numResetTimeOnAndCountTagItems += 1
                                                            arrResetTimeOnAndCountTagItemsToAdd.Add(temp.ROCAlarmLimit.ResetTimeOnAndCountTag)
                                                            arrResetTimeOnAndCountParamNames.Add(temp.Name)
                                                            arrResetTimeOnAndCountReferencePath.Add(temp.ReferencePath)
                                                            arrResetTimeOnAndCountItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.ROCAlarmLimit.UseTagValueForTableName Then
                                                            numTableNameFromTags += 1
                                                            arrTableNameFromTagToAdd.Add(temp.ROCAlarmLimit.TagForTableName)
                                                            arrTableNameFromTagParamNames.Add(temp.Name)
                                                            arrTableNameFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrTableNameFromTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.ROCAlarmLimit.UseTagValueForWhereString Then
                                                            numWhereClauseFromTags += 1
                                                            arrWhereClauseFromTagToAdd.Add(temp.ROCAlarmLimit.TagForWhereString)
                                                            arrWhereClauseFromTagParamNames.Add(temp.Name)
                                                            arrWhereClauseFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrWhereClauseFromTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.ROCAlarmLimit.UseTagValueForOrderByString() Then
                                                            numOrderByStringFromTags += 1
                                                            arrOrderByStringFromTagToAdd.Add(temp.ROCAlarmLimit.TagForOrderByString)
                                                            arrOrderByStringFromTagParamNames.Add(temp.Name)
                                                            arrOrderByStringFromTagReferencePath.Add(temp.ReferencePath)
                                                            arrOrderByStringFromTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        '*********************
                                                        If temp.ROCAlarmLimit.OPCEnableComm And temp.ROCAlarmLimit.OPCEnableCommTag <> "" Then
                                                            numIsOPCEnableCommTags += 1
                                                            arrIsOPCEnableCommTagToAdd.Add(temp.ROCAlarmLimit.OPCEnableCommTag)
                                                            arrIsOPCEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsOPCEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsOPCEnableCommTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        If temp.ROCAlarmLimit.DriverInterfaceEnableComm And temp.ROCAlarmLimit.DriverInterfaceEnableCommTag <> "" Then
                                                            numIsDriverInterfaceEnableCommTags += 1
                                                            arrIsDriverInterfaceEnableCommTagToAdd.Add(temp.ROCAlarmLimit.DriverInterfaceEnableCommTag)
                                                            arrIsDriverInterfaceEnableCommTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceEnableCommTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceEnableCommTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        If temp.ROCAlarmLimit.EnableDeviceRead And temp.ROCAlarmLimit.DeviceReadTag <> "" Then
                                                            numIsInitiateDeviceReadTagTags += 1
                                                            arrIsInitiateDeviceReadTagToAdd.Add(temp.ROCAlarmLimit.DeviceReadTag)
                                                            arrIsInitiateDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsInitiateDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsInitiateDeviceReadTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        If temp.ROCAlarmLimit.DriverInterfaceEnableDeviceRead And temp.ROCAlarmLimit.DriverInterfaceDeviceReadTag <> "" Then
                                                            numIsDriverInterfaceExecuteDeviceReadTagTags += 1
                                                            arrIsDriverInterfaceExecuteDeviceReadTagToAdd.Add(temp.ROCAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagParamNames.Add(temp.Name)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagReferencePath.Add(temp.ReferencePath)
                                                            arrIsDriverInterfaceExecuteDeviceReadTagItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        If temp.ROCAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And temp.ROCAlarmLimit.TagForSourceOnBadQuality <> "" Then
                                                            ' This is the last row test for the tag. After this
                                                            ' block the tag's contribution to every row group is
                                                            ' complete, and only the restore of earlier client
                                                            ' items and the trend names remain.
                                                            numSourceValuesOnBadQualityIsTagValue += 1
                                                            arrSourceValuesOnBadQualityTagValueToAdd.Add(temp.ROCAlarmLimit.TagForSourceOnBadQuality)
                                                            arrSourceValuesOnBadQualityTagValueParamNames.Add(temp.Name)
                                                            arrSourceValuesOnBadQualityTagValueReferencePath.Add(temp.ReferencePath)
                                                            arrSourceValuesOnBadQualityTagValueItemType.Add("ROCAlarmLimit")
                                                        End If
                                                        '*********************
                                                    End If

                                                    '*******************
                                                    Dim myHashSet As HashSet(Of String) = Nothing
                                                    ' Client items subscribed under this tag's name in
                                                    ' an earlier run are handed back to the new ClassTag
                                                    ' instance. The lookup uses the bare TempName,
                                                    ' without a parameter suffix. A tag with no entry
                                                    ' gets nothing restored.
                                                    If ModuleCommon.AllPreviousClientTags.ContainsKey(TempName) Then
                                                        ' The HashSet is the one stored in the shared
                                                        ' dictionary. Its contents are copied out below
                                                        ' instead of being passed on directly.
                                                        myHashSet = ModuleCommon.AllPreviousClientTags(TempName)
                                                    End If
                                                    ' myHashSet stays Nothing when there is no entry, so
                                                    ' this block runs only for tags found in
                                                    ' AllPreviousClientTags. An entry stored with the
                                                    ' value Nothing is treated the same way and restores
                                                    ' nothing.
                                                    If Not myHashSet Is Nothing Then
                                                        ' VB sizes arrays by upper bound, so Count - 1 gives
                                                        ' exactly Count slots. A set of 3 names gives
                                                        ' indexes 0 to 2. An empty set gives bound -1, which
                                                        ' is a zero-length array, and AddClientItems then
                                                        ' receives an empty array rather than Nothing.
                                                        Dim arrNewList(myHashSet.Count - 1) As String
                                                        ' CopyTo fills arrNewList from index 0 in the set's
                                                        ' enumeration order, which HashSet does not define,
                                                        ' so the names reach AddClientItems in no particular
                                                        ' order. The entry stays in AllPreviousClientTags
                                                        ' afterwards, since nothing here removes it.
                                                        myHashSet.CopyTo(arrNewList, 0)
                                                        ' The set is copied into an array while the
                                                        ' AllPreviousClientTags lock is still held, so the
                                                        ' copy reflects the set as it stood under that lock.
                                                        temp.AddClientItems(arrNewList)
                                                    End If
                                                    '*******************
                                                End If

                                                ' This block sits outside the null check above, so
                                                ' it repeats the check. A tag with no trend
                                                ' parameters adds nothing.
                                                If Not temp Is Nothing AndAlso temp.NumberOfTrendParameters > 0 Then
                                                    ' GetTrendPointParameterNames is called only when
                                                    ' NumberOfTrendParameters is above zero. If it
                                                    ' returned Nothing, the For Each below would throw,
                                                    ' and the outer Catch would end the activation
                                                    ' before any hand-off call.
                                                    arrTrendParameterNames = temp.GetTrendPointParameterNames
                                                    For Each trendParameterName In arrTrendParameterNames
                                                        ' Each name gets its parameter appended:
                                                        ' "Plant.Pump.Value", or "Pump.Value" when
                                                        ' ReferencePath is empty.
                                                        If temp.ReferencePath = "" Then
                                                            arrTrendTagNames.Add(temp.Name & "." & trendParameterName)
                                                        Else
                                                            arrTrendTagNames.Add(temp.ReferencePath & "." & temp.Name & "." & trendParameterName)
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End SyncLock
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            ' From here on, none of the eight locks is held. The loop only collects rows into
            ' local lists. The driver, client-tag, UDP, trend and MQTT subsystems are called here,
            ' after the locks are released, so none of those calls runs while the update tables
            ' are locked. Any new subscription kind should follow the same split: collect rows
            ' inside the loop and hand them off here.
            If numDriverInterfaceTags > 0 Then
                ' Rows hold only the tag name, reference path and item type, not a device address.
                ' The driver side resolves the item from the tag itself.
                OASDrivers.AddDriverInterfaceTags(arrDriverInterfaceParamNames.ToArray, arrDriverInterfaceRefPath.ToArray, arrDriverInterfaceItemType.ToArray, False, "", False)
            End If
            ' Within each group, rows follow the order of tags. Within one tag, Value comes first,
            ' then HighHigh, High, Low, LowLow, Digital and ROC. Each ToArray call copies its
            ' list, and the four arrays passed to one call are index-aligned, so element i of each
            ' describes the same row. For example, two tags each with a Tag-sourced Value give
            ' arrays of length 2, in the order of tags.
            If numClientTagItems > 0 Then
                ' Plain Tag sources register with update type None. The other groups below use the
                ' same AddClientTags signature and differ only in the ClientTagValueUpdateType
                ' passed, which tells the client-tag side what a change of the source tag is
                ' applied to.
                OASClientTags.AddClientTags(arrClientTagParamNames.ToArray, arrClientTagReferencePath.ToArray, arrClientTagItemType.ToArray, arrClientTagItemsToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.None)
            End If
            ' A zero count skips the call entirely, so for a batch with no UDP client sources the
            ' UDP receiver is not called at all, rather than being called with empty arrays. The
            ' same holds for every count-gated call here.
            If numUDPClientTagItems > 0 Then
                ' UDP client sources go to the UDP receiver, not the client-tag subsystem. Rows
                ' follow the same name, path, item type and source order as AddClientTags.
                OASUDPReceive.AddUDPClientTags(arrUDPClientTagParamNames.ToArray, arrUDPClientTagReferencePath.ToArray, arrUDPClientTagItemType.ToArray, arrUDPClientTagItemsToAdd.ToArray, RuntimeAlreadyActive)
            End If
            ' The count is the total number of formula names returned across every Value and
            ' enabled limit, not the number of tags with formulas. For example, three tags whose
            ' formulas each name two tags give 6 rows in one call.
            If numCalcClientTagItems > 0 Then
                ' Calc and JSON source tags register as CalcTagsAdded, separately from plain Tag
                ' sources. A tag that is both a plain source and a formula input is registered
                ' once in each group.
                OASClientTags.AddClientTags(arrCalcClientTagParamNames.ToArray, arrCalcClientTagReferencePath.ToArray, arrCalcClientTagItemType.ToArray, arrCalcClientTagItemsToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.CalcTagsAdded)
            End If
            ' This call is skipped when no enabled limit in the batch uses Calculation alarm text,
            ' or when every such formula returned an empty array.
            If numClientSetAlarmTextTags > 0 Then
                ' These rows come from SetAlarmText Calculation formulas. They are kept apart from
                ' value formulas by the update type, even though both lists are filled from calc
                ' source tags.
                OASClientTags.AddClientTags(arrSetAlarmTextClientTagParamNames.ToArray, arrSetAlarmTextClientTagReferencePath.ToArray, arrSetAlarmTextClientTagItemType.ToArray, arrSetAlarmTextClientTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.SetAlarmTextCalcTagsAdded)
            End If
            If numDynamicAlarmTextTags > 0 Then
                ' These rows come from Append, Overwrite and Preset alarm text. Each enabled limit
                ' that uses one of these modes contributes one row.
                OASClientTags.AddClientTags(arrSetAlarmTextFromTagParamNames.ToArray, arrSetAlarmTextFromTagReferencePath.ToArray, arrSetAlarmTextFromTagItemType.ToArray, arrSetAlarmTextFromTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.SetAlarmText)
            End If
            ' Reset rows from Value and the limits go in one call, and the item type in each row
            ' names the parameter the reset source belongs to.
            If numResetTimeOnAndCountTagItems > 0 Then
                OASClientTags.AddClientTags(arrResetTimeOnAndCountParamNames.ToArray, arrResetTimeOnAndCountReferencePath.ToArray, arrResetTimeOnAndCountItemType.ToArray, arrResetTimeOnAndCountTagItemsToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.ResetTimeOnAndCount)
            End If
            ' Totals by active, gain and reset tag are registered in three separate calls, one per
            ' update type, even when one tag feeds all three.
            If numTotal_Active_ByTags > 0 Then
                ' Every row in the three total calls has item type "Value", since only Value feeds
                ' these groups, and each call sees at most one row per tag.
                OASClientTags.AddClientTags(arrTotal_Active_ByTag_ParamNames.ToArray, arrTotal_Active_ByTag_ReferencePath.ToArray, arrTotal_Active_ByTag_ItemType.ToArray, arrTotal_Active_ByTag_ToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.Total_Active_By_Tag)
            End If
            '*********************
            If numTotal_Gain_ByTags > 0 Then
                OASClientTags.AddClientTags(arrTotal_Gain_ByTag_ParamNames.ToArray, arrTotal_Gain_ByTag_ReferencePath.ToArray, arrTotal_Gain_ByTag_ItemType.ToArray, arrTotal_Gain_ByTag_ToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.Total_Gain_By_Tag)
            End If
            '*********************
            If numTotal_Reset_ByTags > 0 Then
                ' This call is skipped when no Value in the batch has both Total_Reset_By_Tag on
                ' and a named Total_Reset_Tag.
                OASClientTags.AddClientTags(arrTotal_Reset_ByTag_ParamNames.ToArray, arrTotal_Reset_ByTag_ReferencePath.ToArray, arrTotal_Reset_ByTag_ItemType.ToArray, arrTotal_Reset_ByTag_ToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.Total_Reset_By_Tag)
            End If
            '*********************
            If numTableNameFromTags > 0 Then
                ' Table-name, where-string and order-by sources are registered separately, so a
                ' tag used for two of them is subscribed twice with different update types.
                OASClientTags.AddClientTags(arrTableNameFromTagParamNames.ToArray, arrTableNameFromTagReferencePath.ToArray, arrTableNameFromTagItemType.ToArray, arrTableNameFromTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.TableName)
            End If
            '*********************
            If numWhereClauseFromTags > 0 Then
                ' This call is skipped when no parameter in the batch has
                ' UseTagValueForWhereString set. A set flag with a blank name still counts and is
                ' passed on.
                OASClientTags.AddClientTags(arrWhereClauseFromTagParamNames.ToArray, arrWhereClauseFromTagReferencePath.ToArray, arrWhereClauseFromTagItemType.ToArray, arrWhereClauseFromTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.WhereString)
            End If
            '*********************
            If numOrderByStringFromTags > 0 Then
                OASClientTags.AddClientTags(arrOrderByStringFromTagParamNames.ToArray, arrOrderByStringFromTagReferencePath.ToArray, arrOrderByStringFromTagItemType.ToArray, arrOrderByStringFromTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.OrderByString)
            End If
            '*********************
            If numIsOPCEnableCommTags > 0 Then
                ' Enable-comm tags for OPC and for the driver interface use different update types
                ' and are registered in separate calls.
                OASClientTags.AddClientTags(arrIsOPCEnableCommTagParamNames.ToArray, arrIsOPCEnableCommTagReferencePath.ToArray, arrIsOPCEnableCommTagItemType.ToArray, arrIsOPCEnableCommTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.IsOPCEnableCommTag)
            End If
            '*********************
            If numIsDriverInterfaceEnableCommTags > 0 Then
                ' This call is skipped when no parameter in the batch has both
                ' DriverInterfaceEnableComm on and a DriverInterfaceEnableCommTag named.
                OASClientTags.AddClientTags(arrIsDriverInterfaceEnableCommTagParamNames.ToArray, arrIsDriverInterfaceEnableCommTagReferencePath.ToArray, arrIsDriverInterfaceEnableCommTagItemType.ToArray, arrIsDriverInterfaceEnableCommTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.IsDriverInterfaceEnableCommTag)
            End If
            '*********************
            If numIsQualityStatsResetByTags > 0 Then
                ' Quality-stats reset rows are collected for the Value parameter only, so every
                ' row here has item type "Value".
                OASClientTags.AddClientTags(arrIsQualityStatsResetByTagParamNames.ToArray, arrIsQualityStatsResetByTagReferencePath.ToArray, arrIsQualityStatsResetByTagItemType.ToArray, arrIsQualityStatsResetByTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.IsQualityStatsResetByTag)
            End If
            '*********************
            If numIsInitiateDeviceReadTagTags > 0 Then
                ' This group and the DriverInterfaceDeviceReadTag group below both pass
                ' ExecuteDeviceRead. Only the separate calls and their row contents keep the two
                ' kinds of device-read request apart.
                OASClientTags.AddClientTags(arrIsInitiateDeviceReadTagParamNames.ToArray, arrIsInitiateDeviceReadTagReferencePath.ToArray, arrIsInitiateDeviceReadTagItemType.ToArray, arrIsInitiateDeviceReadTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.ExecuteDeviceRead)
            End If
            '*********************
            If numIsDriverInterfaceExecuteDeviceReadTagTags > 0 Then
                ' These are the driver-interface device-read rows. They are registered with the
                ' same update type as the group above.
                OASClientTags.AddClientTags(arrIsDriverInterfaceExecuteDeviceReadTagParamNames.ToArray, arrIsDriverInterfaceExecuteDeviceReadTagReferencePath.ToArray, arrIsDriverInterfaceExecuteDeviceReadTagItemType.ToArray, arrIsDriverInterfaceExecuteDeviceReadTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.ExecuteDeviceRead)
            End If
            '*********************
            If numSourceValuesOnBadQualityIsTagValue > 0 Then
                ' These rows come only from parameters that use SetToTagValue and name a non-empty
                ' TagForSourceOnBadQuality.
                OASClientTags.AddClientTags(arrSourceValuesOnBadQualityTagValueParamNames.ToArray, arrSourceValuesOnBadQualityTagValueReferencePath.ToArray, arrSourceValuesOnBadQualityTagValueItemType.ToArray, arrSourceValuesOnBadQualityTagValueToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.SourceTagValueForBadQuality)
            End If
            '*********************
            If numAlarmEnableWarningWithTags > 0 Then
                ' Alarm-enable rows come only from alarm limits. The Value parameter has no
                ' AlarmEnableWithTag entry.
                OASClientTags.AddClientTags(arrAlarmEnableWarningWithTagParamNames.ToArray, arrAlarmEnableWarningWithTagReferencePath.ToArray, arrAlarmEnableWarningWithTagItemType.ToArray, arrAlarmEnableWarningWithTagToAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.AlarmEnableWithTag)
            End If
            '*********************
            If numTargetTags > 0 Then
                ' Target rows register with IsTargetTag. Their source entries are TargetTag names,
                ' so the named tag is subscribed like any other dependency.
                OASClientTags.AddClientTags(arrTargetTagParamNames.ToArray, arrTargetTagReferencePath.ToArray, arrTargetTagItemType.ToArray, arrTargetTagAdd.ToArray, RuntimeAlreadyActive, OASClientTags.ClientTagValueUpdateType.IsTargetTag)
            End If
            '*********************
            If arrDriverInterfaceItemToAdd.Count > 0 Then
                ' Every non-null tag contributed one "<TempName>.Value" entry, so this is skipped
                ' only when tags held no usable entry. The source type plays no part in this list.
                OASUDPBroadcast.m_UDPBroadcastRuntime.AddTags(arrDriverInterfaceItemToAdd.ToArray)
            End If

            ' This call always runs, even with an empty array. Names carry the parameter, such as
            ' "Plant.Pump.Value", or "Pump.Value" for a root tag.
            OASTrends.TrendDataForCharts.AddTrendPoints(arrTrendTagNames.ToArray)
            ' This call always runs, even with an empty array. It receives bare tag names with
            ' ReferencePath, such as "Plant.Pump", without the ".Value" suffix that the UDP
            ' broadcast list uses.
            OASMQTT.AddMQTTBrokerTags(arrDriverInterfaceItemsReferencePathAdd.ToArray)
        Catch ex As Exception

            ' Only ex.Message is passed to LogError, and only when OASLogs.m_LogErrors is true.
            ' The exception is not rethrown, so the caller cannot tell from this method whether
            ' activation finished.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ActivateRuntimeTags Exception: " & ex.Message)
        End Try
    End Sub


End Class
