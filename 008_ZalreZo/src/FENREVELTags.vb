' Holds the shared state of OASTags: arrays of parameter names and types, dictionaries of client
' observers and pending NVQT and group results, and concurrent queues through which tag
' configuration, property lookups, CSV imports and tag additions are requested. A Threading.Timer
' created with these fields calls ProcessTagNVQTs every 30 ms. Many string lists collect the items
' gathered during CSV import, grouped by kind of client tag. The methods here bump a tag-set
' change counter atomically and keep hashTableOfSystemUpdates in step with those tag parameters
' that take their values from a system data source.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Partial Class OASTags


    ''' <summary>
    ''' These parameter arrays have no initializer, so they stay Nothing until code elsewhere
    ''' assigns them, and readers must not index them before then.
    ''' </summary>
    Private Shared ParametersArray As String()

    Private Shared ParametersForLiveData As String()

    Friend Shared AllPossibleParametersForLiveData As String()
    Private Shared ParameterTypesArray As String()

    Friend Shared m_LastUsedTagConfigurationFilePath As String

    ''' <summary>
    ''' Only TagSetChanged below changes this counter, through Interlocked, so increments from
    ''' several threads are never lost; since the field is Friend, code elsewhere can read it
    ''' directly.
    ''' </summary>
    Friend Shared m_TagSetChangeCount As Integer = 0
    ''' <summary>
    ''' Dictionary(Of String, Object) is not synchronized, so this and the other plain Dictionary
    ''' fields need a lock or a single thread whenever they are written while also being read.
    ''' </summary>
    Friend Shared m_TagIDs As New Dictionary(Of String, Object)


    '---------------------------------------------------------------------------------------------------------------------------
    '               Queue of requests
    '---------------------------------------------------------------------------------------------------------------------------
    Private Shared m_NVQTNewValuesClientList As New Dictionary(Of String, Object) 'List of clients that have requested to be added as observers of NVQTs

    Private Shared m_NQNewGroupClientList As New Dictionary(Of String, Object) 'List of clients that have requested to be added as observers of Groups

    ''' <summary>
    ''' Keyed by client like the observer lists above; paired with m_NVQTLastCheckTime, which starts
    ''' at the UTC time the shared fields are initialised rather than at a fixed epoch.
    ''' </summary>
    Private Shared m_NVQTLastTimeClientAccessed As New Dictionary(Of String, Object)
    Private Shared m_NVQTLastCheckTime As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' New NVQT results and group results are held here per key until they are collected;
    ''' m_NewGroupNQs is Friend, while the NVQT and queue dictionaries stay private to OASTags.
    ''' </summary>
    Private Shared m_NewNVQTs As New Dictionary(Of String, Object)
    Friend Shared m_NewGroupNQs As New Dictionary(Of String, Object)
    Private Shared m_GroupQList As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Plain shared flag with no locking or Volatile access, so a write on one thread is not
    ''' guaranteed to be seen at once by another.
    ''' </summary>
    Friend Shared NVQTNeeded As Boolean = False

    ''' <summary>
    ''' System.Threading.Timer waits 30 ms, then runs ProcessTagNVQTs on a thread-pool thread every
    ''' 30 ms. A callback can begin while the previous one is still running, and the timer exists
    ''' from the moment the shared fields are first initialised. The state argument is Nothing.
    ''' </summary>
    Private Shared ProcessTagNVQTsTimer As New Threading.Timer(AddressOf ProcessTagNVQTs, Nothing, _
                                                                                 30, 30)
    ''' <summary>
    ''' Private flag kept beside the timer. With callbacks able to overlap, any check-and-set of
    ''' this Boolean is not atomic on its own.
    ''' </summary>
    Private Shared m_InProcessTagNVQTs As Boolean = False
    ''' <summary>
    ''' ConcurrentQueue lets several threads enqueue and dequeue without a lock; replies are kept
    ''' apart in the plain m_TagNVQTsResponses dictionary.
    ''' </summary>
    Private Shared m_TagNVQTsQueue As New ConcurrentQueue(Of Object)
    Private Shared m_TagNVQTsResponses As New Dictionary(Of String, Object)


    ''' <summary>
    ''' Friend dictionary of refresh values shared with other parts of OASTags; as a plain
    ''' Dictionary it follows the same locking rule as the others.
    ''' </summary>
    Friend Shared hashTableOfRefreshValues As New Dictionary(Of String, Object)


    ''' <summary>
    ''' Config requests enter through this queue, and the answers go to m_TagConfigResponses, which
    ''' is a ConcurrentDictionary exposed only as IDictionary. Callers therefore use the interface
    ''' members, where Add on an existing key throws instead of the TryAdd-style methods.
    ''' </summary>
    Friend Shared m_TagConfigQueue As New ConcurrentQueue(Of Object)
    Friend Shared m_TagConfigResponses As IDictionary(Of String, Object) = New ConcurrentDictionary(Of String, Object)

    ''' <summary>
    ''' Request queue for adding tags and parameters. Its results dictionary is a plain Dictionary,
    ''' unlike the concurrent one used for tag config responses.
    ''' </summary>
    Friend Shared m_AddTagsAndParametersQueue As New ConcurrentQueue(Of Object)
    Friend Shared m_AddTagsAndParametersResultsHashtable As New Dictionary(Of String, Object)

    Private Shared m_TagGetTagPropertiesQueue As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' ReadOnly fixes only the reference to the slot dictionary. Entries can still be added and
    ''' removed, and ConcurrentDictionary allows that from several threads.
    ''' </summary>
    Private Shared ReadOnly m_TagGetTagPropertiesSlots As New ConcurrentDictionary(Of String, ClassTagGetTagPropertiesSlot)

    Friend Shared m_SetTagParameterFromTagParameterConfigQueue As New ConcurrentQueue(Of Object)


    ''' <summary>
    ''' Defaults to True, so the default configuration path below is the one in effect unless other
    ''' code clears this flag or sets another path.
    ''' </summary>
    Friend Shared m_LoadDefaultTagConfiguration As Boolean = True
    ''' <summary>
    ''' Starts with a literal backslash but joins the file name with the platform separator. On
    ''' Windows this yields \DemoFiles\DemoTags.Tags, while on a '/' platform it yields
    ''' \DemoFiles/DemoTags.Tags.
    ''' </summary>
    Friend Shared m_TagConfigurationFilePath As String = "\DemoFiles" & System.IO.Path.DirectorySeparatorChar & "DemoTags.Tags"
    Friend Shared m_CSVImportTagsQueue As New ConcurrentQueue(Of Object)
    Friend Shared m_CSVImportTagsResultsHashtable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Shared flag for a pending tag file save. Nothing in this part of the class sets or clears
    ''' it.
    ''' </summary>
    Friend Shared NeedSaveTagFile As Boolean = False

    Friend Shared TagCSVImportRequestForProcessAllClientRawValues As Boolean = False
    Friend Shared OKToTagCSVImportForProcessAllClientRawValues As Boolean = False
    ''' <summary>
    ''' Both events are created non-signaled, so any Wait on them blocks until some thread calls
    ''' Set. They are ManualResetEventSlim, so once set they stay set until Reset.
    ''' </summary>
    Friend Shared m_Ev_CSVImpAllSet As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_CSVImpAllClr As New System.Threading.ManualResetEventSlim(False)
    Private Shared m_RootNameGroup As String = "!@#*^%gxrzbt*&%Group"


    ''' <summary>
    ''' TrackingTags is a plain Dictionary and TrackTags a plain Boolean; neither has a lock of its
    ''' own in this part of the class.
    ''' </summary>
    Friend Shared TrackingTags As New Dictionary(Of String, Object)
    Friend Shared TrackTags As Boolean = False

    ''' <summary>
    ''' Maps a key of the form ReferencePath.Name.ParameterName to the update delegate of that
    ''' parameter. RegisterTagSystemUpdates locks this dictionary itself while it edits it.
    ''' </summary>
    Friend Shared hashTableOfSystemUpdates As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Interlocked.Increment adds one atomically and wraps from Integer.MaxValue to
    ''' Integer.MinValue without raising an overflow exception.
    ''' </summary>
    Friend Shared Sub TagSetChanged()
        System.Threading.Interlocked.Increment(m_TagSetChangeCount)
    End Sub

    Friend Shared IgnoreTagCSVImportErrors As Boolean = False
    ''' <summary>
    ''' Case-sensitive by default, since no comparer is given to the Dictionary.
    ''' </summary>
    Friend Shared m_CSVImportTagPropertyNames As New Dictionary(Of String, Object)

    ''' <summary>
    ''' From here down, each kind of client tag filled by CSV import has four lists, named for
    ''' source tags, target tags, reference groups and parameter type strings. They start empty and
    ''' stay allocated for the life of the class.
    ''' </summary>
    Friend Shared m_AddClientTags_TargetTagAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TargetTagAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TargetTagAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TargetTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddUDPClientTags_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddUDPClientTags_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddUDPClientTags_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddUDPClientTags_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_CalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_CalcTagClientItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_CalcTagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_CalcTagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_SetAlarmCalcTagClientItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientAlarmTextItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientResetTimeOnAndCountItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientTotal_Active_Tag_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Active_Tag_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Active_Tag_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Active_Tag_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Gain_Tag_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTotal_Reset_Tag_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientTableNameItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTableNameItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTableNameItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientTableNameItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientWhereStringItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientWhereStringItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientWhereStringItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientWhereStringItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientOrderByStringItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientOPCEnableCommAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientDriverInterfaceEnableCommAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientQualityStatsResetByTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_AlarmEnableWithTagAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_AlarmEnableWithTagAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_AlarmEnableWithTagAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_AlarmEnableWithTagAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_TagClientExecuteDeviceReadItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_DriverInterfaceTagClientExecuteDeviceReadItemAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    Friend Shared m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagSourceTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagTargetTags_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddClientTags_SourceTagValueForBadQualityAdd_ClientTagParameterTypeStrings_ListFromCSVImport As New List(Of String)

    ''' <summary>
    ''' These two lists stand alone rather than in groups of four: one for client tags whose data is
    ''' to be refreshed, one for driver interface tags to remove.
    ''' </summary>
    Friend Shared m_AllClientTags_RefreshAllClientTagData_ListFromCSVImport As New List(Of String)
    Friend Shared m_RemoveDriverInterfaceTags_ListFromCSVImport As New List(Of String)

    ''' <summary>
    ''' OPC item import keeps five lists on the source side and five matching lists with the Target_
    ''' prefix on the target side.
    ''' </summary>
    Friend Shared m_AddOPCItemTags_OPCItems_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_OPCAccessPaths_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_SendTagNames_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_ReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_ParameterTypeStrings_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_Target_OPCItems_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_Target_OPCAccessPaths_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_Target_SendTagNames_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_Target_ReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddOPCItemTags_Target_ParameterTypeStrings_ListFromCSVImport As New List(Of String)

    ''' <summary>
    ''' Driver interface tag import keeps only send tag names, reference groups and parameter type
    ''' strings, with no source or target split.
    ''' </summary>
    Friend Shared m_AddDriverInterfaceTags_SendTagNames_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddDriverInterfaceTags_ReferenceGroups_ListFromCSVImport As New List(Of String)
    Friend Shared m_AddDriverInterfaceTags_ParameterTypeStrings_ListFromCSVImport As New List(Of String)

    ''' <summary>
    ''' Ten group column headers. ReadOnly stops the array from being replaced, but its elements can
    ''' still be overwritten.
    ''' </summary>
    Friend Shared ReadOnly GroupCSVProperties As String() = {"Path", "Name", "ExpName", "ISA95 Lvl", "Site Id", "WkCtr Type", "WkUnit Type", "WkUnit Id", "EqMod Id", "CtlMod Id"}

    ''' <summary>
    ''' A Nothing tag is ignored. Otherwise the whole group of registrations happens under one lock
    ''' on hashTableOfSystemUpdates, so other code that locks the same dictionary never sees part of
    ''' a tag registered.
    ''' </summary>
    Friend Shared Sub RegisterTagSystemUpdates(ByVal localTag As ClassTag)
        If localTag IsNot Nothing Then
            SyncLock hashTableOfSystemUpdates
                ' Value is always passed on; alarm limits are passed only when their
                ' Is...AlarmLimit check returns True. For ReferencePath "Plant.Area" and Name
                ' "Temp", the keys become "Plant.Area.Temp.Value",
                ' "Plant.Area.Temp.HighAlarmLimit" and so on.
                RegisterSystemParam(localTag.Value, localTag.ReferencePath & "." & localTag.Name & ".Value")
                ' When a limit's check returns False, RegisterSystemParam is not called for it, so
                ' any entry stored earlier under that limit's key is neither updated nor removed
                ' by this method.
                If localTag.IsHighHighAlarmLimit() Then
                    RegisterSystemParam(localTag.HighHighAlarmLimit, localTag.ReferencePath & "." & localTag.Name & ".HighHighAlarmLimit")
                End If
                If localTag.IsHighAlarmLimit() Then
                    RegisterSystemParam(localTag.HighAlarmLimit, localTag.ReferencePath & "." & localTag.Name & ".HighAlarmLimit")
                End If
                If localTag.IsLowAlarmLimit() Then
                    RegisterSystemParam(localTag.LowAlarmLimit, localTag.ReferencePath & "." & localTag.Name & ".LowAlarmLimit")
                End If
                If localTag.IsLowLowAlarmLimit() Then
                    RegisterSystemParam(localTag.LowLowAlarmLimit, localTag.ReferencePath & "." & localTag.Name & ".LowLowAlarmLimit")
                End If
                If localTag.IsDigitalAlarmLimit() Then
                    RegisterSystemParam(localTag.DigitalAlarmLimit, localTag.ReferencePath & "." & localTag.Name & ".DigitalAlarmLimit")
                End If
                If localTag.IsROCAlarmLimit() Then
                    RegisterSystemParam(localTag.ROCAlarmLimit, localTag.ReferencePath & "." & localTag.Name & ".ROCAlarmLimit")
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Takes no lock itself; its caller shown here, RegisterTagSystemUpdates, already holds the
    ''' lock on hashTableOfSystemUpdates. A Nothing param leaves any existing entry for the key
    ''' untouched.
    ''' </summary>
    Private Shared Sub RegisterSystemParam(ByVal param As ClassParameter, ByVal key As String)
        If param IsNot Nothing Then
            ' A parameter with a system data source gets an entry, and one without loses it.
            ' Calling this again for the same key after the source changes therefore adds or
            ' removes the entry to match.
            If param.HasSystemDataSource() Then
                ' Called on every registration of a system-sourced parameter, not only the first
                ' one.
                ModuleSystemCounters.StartSampling()
                ' The delegate is bound to this exact param instance. Overwriting an existing key
                ' makes later updates go to the newest parameter object rather than one registered
                ' earlier under the same path.
                If hashTableOfSystemUpdates.ContainsKey(key) Then
                    hashTableOfSystemUpdates(key) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf param.UpdateSystemCounterValue)
                Else
                    hashTableOfSystemUpdates.Add(key, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf param.UpdateSystemCounterValue))
                End If
            ElseIf hashTableOfSystemUpdates.ContainsKey(key) Then
                hashTableOfSystemUpdates.Remove(key)
            End If
        End If
    End Sub

End Class
