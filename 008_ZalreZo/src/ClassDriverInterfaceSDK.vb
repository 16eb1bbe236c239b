' Keeps per-driver property definitions, at driver level and tag level, for UDI drivers and
' flattens them into shared lists, index dictionaries, CSV header fragments and a visibility
' string. Callers stage a config with AddDefaults. CheckForNewDefaults later merges the staged
' configs into m_AllDriversConfig and, if any were added or replaced, calls
' LoadDriversInfoFromAllDrivers, which rebuilds every derived table from scratch in sorted driver
' order. AddDriver and AddTags queue requests that GetAddDriverInfos and GetAddTagsInfos hand out
' in batches. The merge and the rebuild both run under SyncLock on m_AllDriversConfig.
Imports System.Collections.Concurrent
Imports System.Reflection
Imports BrateRa

Friend Class ClassDriverInterfaceSDK

#Region "Declarations"

    Private m_SDKError01 As Boolean = False
    Private m_SDKError02 As Boolean = False

    Private ConnectMethod As MethodInfo
    Private DisconnectMethod As MethodInfo
    Private m_Connected As Boolean

    ''' <summary>
    ''' Sorted "UDI "-prefixed driver names returned by GetDriverTypes. It starts empty and is
    ''' replaced only when a rebuild finds at least one driver, so a rebuild over an empty config
    ''' leaves the previous array in place.
    ''' </summary>
    Private m_DriverNamesSorted As String() = {}

    ''' <summary>
    ''' Holds the accepted config for each driver, keyed by the DriverName carried inside each
    ''' ClassUDIConfigValues. CheckForNewDefaults writes it and LoadDriversInfoFromAllDrivers reads
    ''' it, both while holding a SyncLock on this dictionary.
    ''' </summary>
    Friend m_AllDriversConfig As New Dictionary(Of String, Object) 'Holds the objects

    ''' <summary>
    ''' Built by the rebuild with one column per driver property, each preceded by CSVDelimiter. The
    ''' string therefore starts with a delimiter, so it can be appended straight after other header
    ''' columns.
    ''' </summary>
    Public UDIsCSVHeaderString As String = ""
    ''' <summary>
    ''' Driver names without the "UDI " prefix that have at least one driver property, sorted after
    ''' the rebuild. The driver CSV header is built in this order.
    ''' </summary>
    Public UDIsCSVTypesList As New List(Of Object)
    ''' <summary>
    ''' Maps each name in UDIsCSVTypesList to the List(Of Object) of its driver property names, in
    ''' the order the header lists them.
    ''' </summary>
    Public UDIsCSVPropertyNamesHashtable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Raw default value of each driver property, keyed by the encoded CSV import name built in the
    ''' rebuild. When a key repeats, the first entry is kept.
    ''' </summary>
    Public DriversPropertyDefaultValues As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps each "UDI "-prefixed driver name to the List(Of ClassProperty) of its tag properties.
    ''' It is filled with Add, so each prefixed name appears once per rebuild.
    ''' </summary>
    Public PropertyListsForDrivers As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Parallel lists: entry i in every AllDriverUDI list describes the same driver property, in
    ''' sorted driver order and then property order. Anything appended to one must be appended to
    ''' all of them, or the positions stored in AllDriverUDICSVImportIndexHashtable stop matching.
    ''' </summary>
    Public AllDriverUDIDriverNamesList As New List(Of Object)
    Public AllDriverUDIPropertyNamesList As New List(Of Object)
    Public AllDriverUDIPropertyDescList As New List(Of Object)
    Public AllDriverUDIPropertyHelpList As New List(Of Object)
    Public AllDriverUDIPropertyUnitsList As New List(Of Object)
    Public AllDriverUDIPropertyInputTypeList As New List(Of Object)
    Public AllDriverUDIPropertyBindingList As New List(Of Object)
    Public AllDriverUDIPropertyTypeList As New List(Of Object)
    Public AllDriverUDIPropertyIsEnum As New List(Of Object)
    Public AllDriverUDIPropertyDefaultValuesList As New List(Of Object)
    Public AllDriverUDIPropertyDefaultRawValuesList As New List(Of Object)
    ''' <summary>
    ''' Maps each encoded CSV import name to that property's position in the AllDriverUDI parallel
    ''' lists. When a name repeats, the first position is kept.
    ''' </summary>
    Public AllDriverUDICSVImportIndexHashtable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Tag-level counterpart of UDIsCSVHeaderString, built from TagUDIsCSVTypesList and
    ''' TagUDIsCSVPropertyNamesHashtable with the same delimiter-first layout.
    ''' </summary>
    Public TagUDIsCSVHeaderString As String = ""
    Public TagUDIsCSVTypesList As New List(Of Object)
    Public TagUDIsCSVPropertyNamesHashtable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Parallel lists for tag properties, where entry i of each describes the same tag property.
    ''' DriverNames holds the encoded "UDI_x_..." form and WithSpaces holds the "UDI ..." form.
    ''' OriginalNames holds the raw property name, and PropertyNames holds the combined encoded key.
    ''' </summary>
    Public AllTagUDIDriverNamesList As New List(Of Object)
    Public AllTagUDIDriverNamesWithSpacesList As New List(Of Object)
    Public AllTagUDIPropertyOriginalNamesList As New List(Of Object)
    Public AllTagUDIPropertyNamesList As New List(Of Object)
    ''' <summary>
    ''' Maps the encoded key "&lt;encoded driver&gt;__&lt;encoded property&gt;" to its position in
    ''' the tag parallel lists. It is filled with Add, so two tag properties that produce the same
    ''' key make the rebuild throw.
    ''' </summary>
    Public AllTagUDIPropertyNamesIndexHashtable As New Dictionary(Of String, Object)
    Public AllTagUDIPropertyDescList As New List(Of Object)
    Public AllTagUDIPropertyHelpList As New List(Of Object)
    Public AllTagUDIPropertyUnitsList As New List(Of Object)
    Public AllTagUDIPropertyInputTypeList As New List(Of Object)
    Public AllTagUDIPropertyBindingList As New List(Of Object)
    Public AllTagUDIPropertyTypeList As New List(Of Object)
    Public AllTagUDIPropertyIsEnum As New List(Of Object)
    Public AllTagUDIPropertyDefaultValuesList As New List(Of Object)
    Public AllTagUDIPropertyDefaultRawValuesList As New List(Of Object)
    ''' <summary>
    ''' Maps CSV column headings to ClassCSVParameterAndPropertyName. Unlike the other tables, the
    ''' rebuild does not clear it, so keys only accumulate across rebuilds, and each genuinely new
    ''' key resets CSVPropertyNamesChecked.
    ''' </summary>
    Public AllTagUDICSVImportTagPropertyNamesHashtable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Set to False by CheckForNewDefaults after any accepted change, and by the rebuild whenever
    ''' it adds a new CSV import heading. Nothing in this class sets it True.
    ''' </summary>
    Public CSVPropertyNamesChecked As Boolean = False 'When new driver properties loaded but not added to CSV


    ''' <summary>
    ''' Starting text of the polling-rate string in each rebuild. The rebuild appends one " &amp;
    ''' !Value_ParameterSource.&lt;encoded driver&gt;" term for each driver that has a "Polling
    ''' Rate" property.
    ''' </summary>
    Private m_ValuePollingRateBaseItems As String = "!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & " &
        "!Value_ParameterSource.JSON & !Value_ParameterSource.File & !Value_ParameterSource.OPC & " &
        "!Value_ParameterSource.OPC_x_UA & !Value_ParameterSource.MTConnect & !Value_ParameterSource.Simulation & " &
        "!Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & " &
        "!Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.CANBus & !Value_ParameterSource.MQTT & " &
        "!Value_ParameterSource.Sparkplug_x_B & !Value_ParameterSource.Kafka & !Value_ParameterSource.Azure_x_IoT & " &
        "!Value_DriverInterfaceEnableDeviceRead.IsChecked"

    ''' <summary>
    ''' The initial value is "Visible," followed by exactly the text of m_ValuePollingRateBaseItems,
    ''' which is what a rebuild produces when no driver has a "Polling Rate" property. The two
    ''' literals must be kept in step if either one changes.
    ''' </summary>
    Friend ValuePollingRateVisibleString As String = "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & " &
    "!Value_ParameterSource.JSON & !Value_ParameterSource.File & !Value_ParameterSource.OPC & " &
    "!Value_ParameterSource.OPC_x_UA & !Value_ParameterSource.MTConnect & !Value_ParameterSource.Simulation & " &
    "!Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & " &
    "!Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.CANBus & !Value_ParameterSource.MQTT & " &
    "!Value_ParameterSource.Sparkplug_x_B & !Value_ParameterSource.Kafka & !Value_ParameterSource.Azure_x_IoT & " &
    "!Value_DriverInterfaceEnableDeviceRead.IsChecked"

#End Region

#Region "Driver Config From Assembly File"

    'Holds the new objects to add.  Once a CheckForNewDefaults runs and no more are added, it clears the list.
    Private m_ConfigChanges As New Dictionary(Of String, Object)
    ''' <summary>
    ''' AddDriver fills this queue and GetAddDriverInfos drains it. Its elements are
    ''' ClassAddDriverInfo even though the type parameter is Object, and the drain relies on that
    ''' when it copies them into a typed array.
    ''' </summary>
    Private m_AddDriverQueue As New ConcurrentQueue(Of Object) 'Holds the AddDriver requests
    ''' <summary>
    ''' AddTags fills this queue and GetAddTagsInfos drains it. Its elements are ClassAddTagsInfo,
    ''' which the typed copy in the drain relies on.
    ''' </summary>
    Private m_AddTagsQueue As New ConcurrentQueue(Of Object) 'Holds the AddTags requests

    Private m_SystemErrorConfig09 As Boolean = False
    Private m_SystemErrorConfig10 As Boolean = False
    ''' <summary>
    ''' Set when CheckForNewDefaults throws. The next run that completes without an exception logs a
    ''' recovery message under error number 11 and clears it.
    ''' </summary>
    Private m_SystemErrorConfig11 As Boolean = False

    Friend m_UDIDirectoryPath As String = ""
    ''' <summary>
    ''' Starts at 1 and is incremented by CheckForNewDefaults only when a driver config is added or
    ''' replaced, so its value differs after every accepted change.
    ''' </summary>
    Friend TagConfigChangeCount As Integer = 1

#End Region

    ''' <summary>
    ''' Stages a driver's config for the next CheckForNewDefaults call. A second call for the same
    ''' DriverName before then replaces the first, so only the latest staged config per name is
    ''' compared. The key here is the DriverName argument, while CheckForNewDefaults files accepted
    ''' configs under the DriverName stored inside the config.
    ''' </summary>
    Friend Sub AddDefaults(DriverName As String, NewConfigChanges As ClassUDIConfigValues)
        SyncLock m_ConfigChanges
            If m_ConfigChanges.ContainsKey(DriverName) Then
                m_ConfigChanges(DriverName) = NewConfigChanges
            Else
                m_ConfigChanges.Add(DriverName, NewConfigChanges)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only wraps the request and queues it; nothing is processed here. GetAddDriverInfos later
    ''' returns queued requests in the order they were added.
    ''' </summary>
    Friend Sub AddDriver(DriverName As String, UserName As String, EncryptPassword As String, AddDriverArray As Object())

        Dim AddDriverInfo1 As New ClassAddDriverInfo(DriverName, UserName, EncryptPassword, AddDriverArray)
        SyncLock m_AddDriverQueue
            m_AddDriverQueue.Enqueue(AddDriverInfo1)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Snapshots the queue in FIFO order into a typed array, then swaps in a new empty queue while
    ''' holding the lock, so later calls start from requests queued after this point. It returns
    ''' Nothing rather than an empty array when nothing is queued, so callers must test for Nothing.
    ''' </summary>
    Friend Function GetAddDriverInfos() As ClassAddDriverInfo()
        SyncLock m_AddDriverQueue
            If m_AddDriverQueue.Count > 0 Then
                ' The array is sized from Count inside the lock. CopyTo from ConcurrentQueue(Of
                ' Object) into ClassAddDriverInfo() works through array covariance, and it would
                ' throw ArrayTypeMismatchException if the queue held any other type.
                Dim AddDriverInfos(0 To m_AddDriverQueue.Count - 1) As ClassAddDriverInfo

                m_AddDriverQueue.CopyTo(AddDriverInfos, 0)
                m_AddDriverQueue = New ConcurrentQueue(Of Object)
                Return AddDriverInfos
            End If
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Same pattern as AddDriver, but without a driver name. Requests wait in m_AddTagsQueue until
    ''' GetAddTagsInfos drains them.
    ''' </summary>
    Friend Sub AddTags(UserName As String, EncryptPassword As String, AddTagsArray As Object())

        Dim AddTagsInfo1 As New ClassAddTagsInfo(UserName, EncryptPassword, AddTagsArray)
        SyncLock m_AddTagsQueue
            m_AddTagsQueue.Enqueue(AddTagsInfo1)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same drain as GetAddDriverInfos: a FIFO snapshot into a typed array, then a fresh empty
    ''' queue. It returns Nothing when the queue is empty.
    ''' </summary>
    Friend Function GetAddTagsInfos() As ClassAddTagsInfo()
        SyncLock m_AddTagsQueue
            If m_AddTagsQueue.Count > 0 Then
                Dim AddTagsInfos(0 To m_AddTagsQueue.Count - 1) As ClassAddTagsInfo

                m_AddTagsQueue.CopyTo(AddTagsInfos, 0)
                m_AddTagsQueue = New ConcurrentQueue(Of Object)
                Return AddTagsInfos
            End If
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Merges staged configs into m_AllDriversConfig. A name not yet present is always added. For
    ''' an existing name, a config with FromLiveService False never replaces one with
    ''' FromLiveService True. Otherwise the new config replaces the old one when the property counts
    ''' differ or when the field-by-field comparison below finds any difference. If anything was
    ''' added or replaced, the derived tables are rebuilt afterwards.
    ''' </summary>
    Friend Sub CheckForNewDefaults()
        ' Count is read before locking as a quick way out. Configs staged after this check wait
        ' for the next call.
        If m_ConfigChanges.Count >= 1 Then

            Try
                Dim FoundChange As Boolean = False

                ' Locks are taken in the order m_AllDriversConfig, then m_ConfigChanges.
                ' AddDefaults takes only m_ConfigChanges, so callers staging configs wait only for
                ' the merge, not for the rebuild, which runs after both locks are released.
                SyncLock m_AllDriversConfig
                    SyncLock m_ConfigChanges
                        For Each NewConfigChange As ClassUDIConfigValues In m_ConfigChanges.Values
                            If m_AllDriversConfig.ContainsKey(NewConfigChange.DriverName) Then
                                'Check if it is the same or it differs
                                Dim CurrentConfig As ClassUDIConfigValues = CType(m_AllDriversConfig(NewConfigChange.DriverName), ClassUDIConfigValues)

                                ' Stays False unless a difference is found. It also stays False
                                ' when the live-service rule jumps to Sw01_NoReplace, which keeps
                                ' CurrentConfig as it is.
                                Dim UDIChanged As Boolean = False
                                'We alwasy allow the FromLiveService one to replace the FromLiveService=false one.
                                'If both are FromLiveService=false, then we dont replace it.  
                                If NewConfigChange.FromLiveService = False And CurrentConfig.FromLiveService = True Then
                                    ' Jumping past the comparison with UDIChanged False leaves the
                                    ' stored config untouched, and the staged one is then
                                    ' discarded by the Clear below.
                                    GoTo Sw01_NoReplace
                                End If

                                'Check if number of properties is the same.
                                Dim NewDriverPropertiesNames As String() = CType(NewConfigChange.DriverDefaultConfig(0), String())
                                ' Element 0 of each default-config array holds the property names.
                                ' Only the lengths of these name arrays are compared up front, so
                                ' the other nine arrays must be at least as long as the names, or
                                ' the indexing below throws into the outer Catch.
                                Dim OldDriverPropertiesNames As String() = CType(CurrentConfig.DriverDefaultConfig(0), String())
                                Dim NewTagPropertiesNames As String() = CType(NewConfigChange.TagDefaultConfig(0), String())
                                Dim OldTagPropertiesNames As String() = CType(CurrentConfig.TagDefaultConfig(0), String())

                                ' If the driver-level or tag-level property counts differ, the
                                ' config counts as changed without any field comparison. For
                                ' example, 4 old tag properties against 5 new ones leads straight
                                ' to a replacement.
                                If OldDriverPropertiesNames.Count = NewDriverPropertiesNames.Count And
                                    OldTagPropertiesNames.Count = NewTagPropertiesNames.Count Then
                                    '0-String, Name, '1-Boolean, IsEnum, '2-String, Desc, '3-String, Help, 
                                    '4-Object, DefaultValue, '5-Type, DataType, '6-String, Units, 
                                    '7-Integer, InputType, '8-String, Visible Binding, '9-Object, DefaultRawValue

                                    Dim NewPropertiesNames As String()
                                    Dim NewIsEnum As Boolean()
                                    Dim NewPropertiesDesc As String()
                                    Dim NewPropertiesHelp As String()
                                    Dim NewValues As Object()
                                    Dim NewDataTypes As Type()
                                    Dim NewPropertiesUnits As String()
                                    Dim NewPropertiesInputTypes As Integer()
                                    Dim NewPropertiesBindings As String()
                                    Dim NewPropertiesRawValues As Object()

                                    Dim OldPropertiesNames As String()
                                    Dim OldIsEnum As Boolean()
                                    Dim OldPropertiesDesc As String()
                                    Dim OldPropertiesHelp As String()
                                    Dim OldValues As Object()
                                    Dim OldDataTypes As Type()
                                    Dim OldPropertiesUnits As String()
                                    Dim OldPropertiesInputTypes As Integer()
                                    Dim OldPropertiesBindings As String()
                                    Dim OldPropertiesRawValues As Object()

                                    ' Pass 0 compares the driver-level arrays and pass 1 compares
                                    ' the tag-level arrays with the same logic. The tag pass is
                                    ' skipped once the driver pass has found a change.
                                    For DriverTagCount = 0 To 1

                                        If DriverTagCount = 0 Then
                                            NewPropertiesNames = CType(NewConfigChange.DriverDefaultConfig(0), String())
                                            NewIsEnum = CType(NewConfigChange.DriverDefaultConfig(1), Boolean())
                                            NewPropertiesDesc = CType(NewConfigChange.DriverDefaultConfig(2), String())
                                            NewPropertiesHelp = CType(NewConfigChange.DriverDefaultConfig(3), String())
                                            NewValues = CType(NewConfigChange.DriverDefaultConfig(4), Object())
                                            NewDataTypes = CType(NewConfigChange.DriverDefaultConfig(5), Type())
                                            NewPropertiesUnits = CType(NewConfigChange.DriverDefaultConfig(6), String())
                                            NewPropertiesInputTypes = CType(NewConfigChange.DriverDefaultConfig(7), Integer())
                                            NewPropertiesBindings = CType(NewConfigChange.DriverDefaultConfig(8), String())
                                            NewPropertiesRawValues = CType(NewConfigChange.DriverDefaultConfig(9), Object())

                                            OldPropertiesNames = CType(CurrentConfig.DriverDefaultConfig(0), String())
                                            OldIsEnum = CType(CurrentConfig.DriverDefaultConfig(1), Boolean())
                                            OldPropertiesDesc = CType(CurrentConfig.DriverDefaultConfig(2), String())
                                            OldPropertiesHelp = CType(CurrentConfig.DriverDefaultConfig(3), String())
                                            OldValues = CType(CurrentConfig.DriverDefaultConfig(4), Object())
                                            OldDataTypes = CType(CurrentConfig.DriverDefaultConfig(5), Type())
                                            OldPropertiesUnits = CType(CurrentConfig.DriverDefaultConfig(6), String())
                                            OldPropertiesInputTypes = CType(CurrentConfig.DriverDefaultConfig(7), Integer())
                                            OldPropertiesBindings = CType(CurrentConfig.DriverDefaultConfig(8), String())
                                            OldPropertiesRawValues = CType(CurrentConfig.DriverDefaultConfig(9), Object())

                                        Else

                                            NewPropertiesNames = CType(NewConfigChange.TagDefaultConfig(0), String())
                                            NewIsEnum = CType(NewConfigChange.TagDefaultConfig(1), Boolean())
                                            NewPropertiesDesc = CType(NewConfigChange.TagDefaultConfig(2), String())
                                            NewPropertiesHelp = CType(NewConfigChange.TagDefaultConfig(3), String())
                                            NewValues = CType(NewConfigChange.TagDefaultConfig(4), Object())
                                            NewDataTypes = CType(NewConfigChange.TagDefaultConfig(5), Type())
                                            NewPropertiesUnits = CType(NewConfigChange.TagDefaultConfig(6), String())
                                            NewPropertiesInputTypes = CType(NewConfigChange.TagDefaultConfig(7), Integer())
                                            NewPropertiesBindings = CType(NewConfigChange.TagDefaultConfig(8), String())
                                            NewPropertiesRawValues = CType(NewConfigChange.TagDefaultConfig(9), Object())

                                            OldPropertiesNames = CType(CurrentConfig.TagDefaultConfig(0), String())
                                            OldIsEnum = CType(CurrentConfig.TagDefaultConfig(1), Boolean())
                                            OldPropertiesDesc = CType(CurrentConfig.TagDefaultConfig(2), String())
                                            OldPropertiesHelp = CType(CurrentConfig.TagDefaultConfig(3), String())
                                            OldValues = CType(CurrentConfig.TagDefaultConfig(4), Object())
                                            OldDataTypes = CType(CurrentConfig.TagDefaultConfig(5), Type())
                                            OldPropertiesUnits = CType(CurrentConfig.TagDefaultConfig(6), String())
                                            OldPropertiesInputTypes = CType(CurrentConfig.TagDefaultConfig(7), Integer())
                                            OldPropertiesBindings = CType(CurrentConfig.TagDefaultConfig(8), String())
                                            OldPropertiesRawValues = CType(CurrentConfig.TagDefaultConfig(9), Object())

                                        End If

                                        ' Checks the fields in a fixed order and stops at the
                                        ' first difference. New and old entries are paired by
                                        ' position, so the same properties in a different order
                                        ' count as a change. For example, old names {"A","B"} and
                                        ' new names {"B","A"} differ at index 0, which sets
                                        ' UDIChanged.
                                        For PropertyCount = 0 To NewPropertiesNames.Count - 1
                                            If NewPropertiesNames(PropertyCount) <> OldPropertiesNames(PropertyCount) Then
                                                'Different property names.  Use the new one 
                                                UDIChanged = True
                                                Exit For
                                            End If
                                            If NewIsEnum(PropertyCount) <> OldIsEnum(PropertyCount) Then
                                                'Different IsEnum.  Use the new one 
                                                UDIChanged = True
                                                Exit For
                                            End If
                                            If NewPropertiesDesc(PropertyCount) <> OldPropertiesDesc(PropertyCount) Then
                                                'Different description.  Use the new one 
                                                UDIChanged = True
                                                Exit For
                                            End If
                                            If NewPropertiesHelp(PropertyCount) <> OldPropertiesHelp(PropertyCount) Then
                                                'Different help.  Use the new one 
                                                UDIChanged = True
                                                Exit For
                                            End If
                                            ' An exception from either the raw-value test or the
                                            ' data-type test is swallowed. For that property both
                                            ' tests are skipped, and the comparison continues with
                                            ' units.
                                            Try
                                                'Below put in Try/Catch since value can be null
                                                'For UI_UpDownEnum objects, value can never be null, but the 
                                                '  data types can be null for some drivers 
                                                'e.g. Modbus IP driver values.  So must trap for it.
                                                If CStr(NewPropertiesRawValues(PropertyCount)) <> CStr(OldPropertiesRawValues(PropertyCount)) Then
                                                    'Different value.  Use the new one 
                                                    UDIChanged = True
                                                    Exit For
                                                End If
                                                ' IsNot compares Type references. The runtime uses a
                                                ' single Type object per type, so this is an
                                                ' identity test of the data type.
                                                If NewDataTypes(PropertyCount) IsNot OldDataTypes(PropertyCount) Then
                                                    'Different data type.  Use the new one 
                                                    UDIChanged = True
                                                    Exit For
                                                End If
                                            Catch
                                            End Try
                                            If NewPropertiesUnits(PropertyCount) <> OldPropertiesUnits(PropertyCount) Then
                                                'Different units.  Use the new one 
                                                UDIChanged = True
                                                Exit For
                                            End If
                                            If NewPropertiesInputTypes(PropertyCount) <> OldPropertiesInputTypes(PropertyCount) Then
                                                'Different input type.  Use the new one 
                                                UDIChanged = True
                                                Exit For
                                            End If
                                            If NewPropertiesBindings(PropertyCount) <> OldPropertiesBindings(PropertyCount) Then
                                                'Different RowBindings.  Use the new one 
                                                UDIChanged = True
                                                Exit For
                                            End If
                                            ' For enum properties, the value in slot 4 is the
                                            ' String array of choices. It is compared first for
                                            ' Nothing, then by length, then element by element.
                                            If NewIsEnum(PropertyCount) Then
                                                Dim NewEnums As String() = CType(NewValues(PropertyCount), String())
                                                Dim OldEnums As String() = CType(OldValues(PropertyCount), String())

                                                ' Or and And do not short-circuit, so both Is
                                                ' Nothing tests always run. When both arrays are
                                                ' Nothing, Continue For moves to the next property
                                                ' and skips the element loop, which would otherwise
                                                ' index a Nothing array.
                                                If NewEnums Is Nothing Or OldEnums Is Nothing Then
                                                    'Something is different
                                                    If NewEnums Is Nothing And OldEnums Is Nothing Then
                                                        'Both are nothing, so they are equal
                                                        Continue For
                                                    Else
                                                        'One is nothing, so they are different
                                                        UDIChanged = True
                                                        Exit For
                                                    End If
                                                Else
                                                    'Length is different
                                                    If NewEnums.GetLength(0) <> OldEnums.GetLength(0) Then
                                                        UDIChanged = True
                                                        Exit For
                                                    End If
                                                End If

                                                'Now check enum names.  Even if length is same, names could be different
                                                For EnumCount = 0 To NewEnums.GetLength(0) - 1
                                                    ' This Exit For leaves only the enum loop. The
                                                    ' property loop carries on with UDIChanged already
                                                    ' True, and the check after that loop then ends the
                                                    ' driver/tag passes.
                                                    If NewEnums(EnumCount) <> OldEnums(EnumCount) Then
                                                        UDIChanged = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If

                                        Next


                                        ' Skips the tag pass once the driver pass has found a
                                        ' change.
                                        If UDIChanged Then Exit For
                                    Next

                                Else
                                    UDIChanged = True
                                End If

' Reached both by the live-service GoTo, with UDIChanged still False so nothing is replaced, and
' by normal fall-through after the comparison.
Sw01_NoReplace:
                                If UDIChanged Then
                                    ' Replaces the entry under the existing key with the whole
                                    ' staged object, including its FromLiveService flag. If that
                                    ' flag is True, later configs with FromLiveService False for
                                    ' this name are ignored.
                                    m_AllDriversConfig(NewConfigChange.DriverName) = NewConfigChange
                                    FoundChange = True
                                End If
                            Else
                                ' The first config seen for a name is accepted without any
                                ' comparison, whatever its FromLiveService value.
                                m_AllDriversConfig.Add(NewConfigChange.DriverName, NewConfigChange)
                                FoundChange = True
                            End If
                        Next
                        ' Clear runs only if the loop completes. If a cast or index throws first,
                        ' the staged entries remain and are compared again on the next call.
                        m_ConfigChanges.Clear()
                    End SyncLock
                End SyncLock

                ' The rebuild runs after both locks are released and takes the m_AllDriversConfig
                ' lock again itself.
                If FoundChange Then
                    LoadDriversInfoFromAllDrivers()
                    ' The counter and the flag change only when a config was added or replaced,
                    ' not on every call.
                    TagConfigChangeCount += 1
                    CSVPropertyNamesChecked = False
                End If

                ' The recovery entry is written once, on the first run without an exception after
                ' a failure recorded by the Catch below.
                If m_SystemErrorConfig11 Then
                    m_SystemErrorConfig11 = False
                    LogSystemError(0, False, "UDI", "SDK", "Properties", 11,
                      "CheckForNewDefaults: One or more of the drivers updated properties successfully")
                End If

            Catch ex As Exception
                ' Rebuild errors are caught inside LoadDriversInfoFromAllDrivers, so this Catch
                ' sees only merge errors, such as a failed cast of the config arrays.
                m_SystemErrorConfig11 = True
                LogSystemErrorWithStack(0, True, "UDI", "SDK", "Properties", 11,
                  "CheckForNewDefaults: Error setting up UDI driver properties " & ex.Message,,,, New StackFrame(0, True))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every derived table from m_AllDriversConfig. It clears the tables, then walks each
    ''' driver in sorted name order, reading its driver-level and then tag-level arrays and
    ''' appending to the parallel lists and index dictionaries. It finishes by building the sorted
    ''' name array and both CSV header strings. An exception ends the rebuild part-way, leaving the
    ''' tables as filled so far, and logs error number 1.
    ''' </summary>
    Friend Sub LoadDriversInfoFromAllDrivers()
        Dim UDILog As New Text.StringBuilder()
        UDILog.AppendLine("Setting All UDI Defaults")
        Try

            SyncLock m_AllDriversConfig

                ' Clearing first makes the rebuild a full replacement, not a merge. The tables
                ' stay empty until refilled below, and all of this happens inside the SyncLock on
                ' m_AllDriversConfig.
                UDIsCSVHeaderString = "" 'This holds the csv version for each Driver Type
                UDIsCSVTypesList.Clear()
                UDIsCSVPropertyNamesHashtable.Clear()
                TagUDIsCSVHeaderString = "" 'This holds the csv version for each Driver Type
                TagUDIsCSVTypesList.Clear()
                TagUDIsCSVPropertyNamesHashtable.Clear()
                DriversPropertyDefaultValues.Clear()
                PropertyListsForDrivers.Clear()
                AllDriverUDIDriverNamesList.Clear()
                AllDriverUDIPropertyNamesList.Clear()
                AllDriverUDIPropertyDescList.Clear()
                AllDriverUDIPropertyHelpList.Clear()
                AllDriverUDIPropertyUnitsList.Clear()
                AllDriverUDIPropertyInputTypeList.Clear()
                AllDriverUDIPropertyBindingList.Clear()
                AllDriverUDIPropertyTypeList.Clear()
                AllDriverUDIPropertyIsEnum.Clear()
                AllDriverUDIPropertyDefaultValuesList.Clear()
                AllDriverUDIPropertyDefaultRawValuesList.Clear()
                AllDriverUDICSVImportIndexHashtable.Clear()

                AllTagUDIDriverNamesList.Clear()
                AllTagUDIDriverNamesWithSpacesList.Clear()
                AllTagUDIPropertyOriginalNamesList.Clear()
                AllTagUDIPropertyNamesList.Clear()
                AllTagUDIPropertyNamesIndexHashtable.Clear()
                AllTagUDIPropertyDescList.Clear()
                AllTagUDIPropertyHelpList.Clear()
                AllTagUDIPropertyUnitsList.Clear()
                AllTagUDIPropertyInputTypeList.Clear()
                AllTagUDIPropertyBindingList.Clear()
                AllTagUDIPropertyTypeList.Clear()
                AllTagUDIPropertyIsEnum.Clear()
                AllTagUDIPropertyDefaultValuesList.Clear()
                AllTagUDIPropertyDefaultRawValuesList.Clear()

                ' Starts from the base items and gains one term per polling-rate driver. It is
                ' copied into ValuePollingRateVisibleString only after the driver loop finishes.
                Dim ValuePollingRateString As String = m_ValuePollingRateBaseItems

                ' Deduplicates on "UDI " plus the DriverName stored inside each config, which can
                ' differ from the dictionary key it is filed under. The first config in sorted key
                ' order wins.
                Dim UniqueDriverNames As New Dictionary(Of String, Object)
                Dim UniqueDriverNamesList As New List(Of Object)
                Dim UniqueDriverNamesSorted As New List(Of Object)

                For Each DriverName As String In m_AllDriversConfig.Keys
                    UniqueDriverNamesSorted.Add(DriverName)
                Next
                ' Sorting the keys fixes the order of every parallel list. Adding a driver whose
                ' name sorts before others therefore shifts the positions stored in the index
                ' dictionaries.
                UniqueDriverNamesSorted.Sort()

                'Does the above need to loop through ALL drivers or just
                '  one with a given same name?  Code may be over kill.
                SyncLock AllTagUDICSVImportTagPropertyNamesHashtable

                    For Each DriverName As String In UniqueDriverNamesSorted
                        Dim OneUDIConfig = CType(m_AllDriversConfig(DriverName), ClassUDIConfigValues)
                        If UniqueDriverNames.ContainsKey("UDI " & OneUDIConfig.DriverName) = False Then
                            UniqueDriverNames.Add("UDI " & OneUDIConfig.DriverName, "UDI " & OneUDIConfig.DriverName)
                            UniqueDriverNamesList.Add("UDI " & OneUDIConfig.DriverName)

                            Dim DriverNameWithSpaces As String = "UDI " & OneUDIConfig.DriverName
                            UDILog.Append(" Driver Name: ")
                            UDILog.AppendLine(OneUDIConfig.DriverName)

                            Dim DriverNameWithoutSpaces As String = DriverNameWithSpaces
                            ' Encoding replaces spaces with "_x_" and hyphens with "_y_". For
                            ' example, "UDI My Dev-2" becomes "UDI_x_My_x_Dev_y_2". This encoded
                            ' form is used in every generated key and in the polling-rate string.
                            DriverNameWithoutSpaces = DriverNameWithoutSpaces.Replace(" ", "_x_").Replace("-", "_y_")

                            '0-String, Name, '1-Boolean, IsEnum, '2-String, Desc, '3-String, Help, 
                            '4-Object, DefaultValue, '5-Type, DataType, '6-String, Units, 
                            '7-Integer, InputType, '8-String, Visible Binding, '9-Object, DefaultRawValue

                            Dim PropertyList As New List(Of ClassProperty)
                            Dim PropertyName As String()
                            Dim IsEnum As Boolean()
                            Dim PropertyDesc As String()
                            Dim PropertyHelp As String()
                            Dim PropertyDefaultValue As Object()
                            Dim PropertyDataType As Type()
                            Dim PropertyUnits As String()
                            Dim PropertyInputType As Integer()
                            Dim PropertyBinding As String()
                            Dim PropertyRawValue As Object()

                            Dim HasPollingRateProperty As Boolean = False
                            Dim DriverNamesList As New List(Of Object)

                            PropertyName = CType(OneUDIConfig.DriverDefaultConfig(0), String())
                            IsEnum = CType(OneUDIConfig.DriverDefaultConfig(1), Boolean())
                            PropertyDesc = CType(OneUDIConfig.DriverDefaultConfig(2), String())
                            PropertyHelp = CType(OneUDIConfig.DriverDefaultConfig(3), String())
                            PropertyDefaultValue = CType(OneUDIConfig.DriverDefaultConfig(4), Object())
                            PropertyDataType = CType(OneUDIConfig.DriverDefaultConfig(5), Type())
                            PropertyUnits = CType(OneUDIConfig.DriverDefaultConfig(6), String())
                            PropertyInputType = CType(OneUDIConfig.DriverDefaultConfig(7), Integer())
                            PropertyBinding = CType(OneUDIConfig.DriverDefaultConfig(8), String())
                            PropertyRawValue = CType(OneUDIConfig.DriverDefaultConfig(9), Object())

                            UDILog.AppendLine("  Driver Properties: ")
                            ' One iteration per driver property. All ten arrays are indexed at the
                            ' same position, so each must be at least as long as the name array.
                            For PropertyListIndex = 0 To PropertyName.GetLength(0) - 1
                                PropertyList.Add(New ClassProperty(PropertyName(PropertyListIndex),
                                                                   PropertyDesc(PropertyListIndex),
                                                                   PropertyHelp(PropertyListIndex),
                                                                   PropertyDataType(PropertyListIndex),
                                                                   PropertyDefaultValue(PropertyListIndex),
                                                                   CType(PropertyInputType(PropertyListIndex), ClassProperty.ePropInputType),
                                                                   PropertyBinding(PropertyListIndex),
                                                                   PropertyUnits(PropertyListIndex)))

                                ' Detection relies on the exact description text "Polling Rate",
                                ' not on the property name or type.
                                If PropertyDesc(PropertyListIndex) = "Polling Rate" Then
                                    HasPollingRateProperty = True
                                End If

                                ' These are appended together so that position i matches across
                                ' all the AllDriverUDI lists. AllDriverUDICSVImportIndexHashtable
                                ' below records Count - 1 as that position.
                                AllDriverUDIDriverNamesList.Add(OneUDIConfig.DriverName)
                                AllDriverUDIPropertyNamesList.Add(PropertyName(PropertyListIndex))
                                AllDriverUDIPropertyDescList.Add(PropertyDesc(PropertyListIndex))
                                AllDriverUDIPropertyHelpList.Add(PropertyHelp(PropertyListIndex))
                                AllDriverUDIPropertyUnitsList.Add(PropertyUnits(PropertyListIndex))
                                AllDriverUDIPropertyInputTypeList.Add(PropertyInputType(PropertyListIndex))
                                AllDriverUDIPropertyBindingList.Add(PropertyBinding(PropertyListIndex))

                                AllDriverUDIPropertyTypeList.Add(PropertyDataType(PropertyListIndex))
                                AllDriverUDIPropertyIsEnum.Add(IsEnum(PropertyListIndex))
                                AllDriverUDIPropertyDefaultValuesList.Add(PropertyDefaultValue(PropertyListIndex))
                                AllDriverUDIPropertyDefaultRawValuesList.Add(PropertyRawValue(PropertyListIndex))

                                UDILog.Append("   Name: ")
                                UDILog.AppendLine(PropertyName(PropertyListIndex))
                                UDILog.Append("   Desc: ")
                                UDILog.AppendLine(PropertyDesc(PropertyListIndex))
                                UDILog.Append("   Units: ")
                                UDILog.AppendLine(PropertyUnits(PropertyListIndex))
                                UDILog.Append("   Visible Binding: ")
                                UDILog.AppendLine(PropertyBinding(PropertyListIndex))
                                ' Only the logging is guarded. ToString on a Nothing type or raw
                                ' value throws and is swallowed, so one property's log lines can
                                ' stop after "TypeList: " or "Value: ".
                                Try
                                    UDILog.Append("   TypeList: ")
                                    UDILog.AppendLine(PropertyDataType(PropertyListIndex).ToString)
                                    UDILog.Append("   Is Enum: ")
                                    UDILog.AppendLine(IsEnum(PropertyListIndex).ToString)
                                    UDILog.Append("   Value: ")
                                    UDILog.AppendLine(PropertyRawValue(PropertyListIndex).ToString)
                                Catch
                                End Try

                                DriverNamesList.Add(PropertyName(PropertyListIndex))

                                'The PropertyDefaultValue is not put into CSV files.  Defaults are handled differently.

                                Dim CSVImportName As String = DriverNameWithoutSpaces & "__" &
                                    PropertyName(PropertyListIndex).Replace(" ", "_x_").Replace("-", "_y_")
                                If DriversPropertyDefaultValues.ContainsKey(CSVImportName) = False Then
                                    DriversPropertyDefaultValues.Add(CSVImportName, PropertyRawValue(PropertyListIndex))
                                End If
                                If AllDriverUDICSVImportIndexHashtable.ContainsKey(CSVImportName) = False Then
                                    ' Count - 1 is the position just appended. For example, if 7
                                    ' entries existed before this property, this records 7.
                                    AllDriverUDICSVImportIndexHashtable.Add(CSVImportName, AllDriverUDIDriverNamesList.Count - 1)
                                End If
                            Next
                            If HasPollingRateProperty Then
                                ' For example, this appends " &
                                ' !Value_ParameterSource.UDI_x_My_x_Dev_y_2" after the last base
                                ' item.
                                ValuePollingRateString &= " & !Value_ParameterSource." & DriverNameWithoutSpaces
                            End If

                            ' Drivers with no driver-level properties are left out of the driver
                            ' CSV header and of GetAvailableNames.
                            If DriverNamesList.Count > 0 Then
                                'This is just for CSV files, so we just need one sample.  A single driver 
                                '  name is all that is now needed
                                UDIsCSVTypesList.Add(OneUDIConfig.DriverName)
                                ' Add throws on a repeated key; the "UDI " deduplication above
                                ' prevents that for a given DriverName.
                                UDIsCSVPropertyNamesHashtable.Add(OneUDIConfig.DriverName, DriverNamesList)
                            End If

                            Dim TagNamesList As New List(Of Object)
                            Dim TagPropertyList As New List(Of ClassProperty)
                            ' The same local arrays are reused for the tag-level config, read from
                            ' TagDefaultConfig with the same ten-slot layout.
                            PropertyName = CType(OneUDIConfig.TagDefaultConfig(0), String())
                            IsEnum = CType(OneUDIConfig.TagDefaultConfig(1), Boolean())
                            PropertyDesc = CType(OneUDIConfig.TagDefaultConfig(2), String())
                            PropertyHelp = CType(OneUDIConfig.TagDefaultConfig(3), String())
                            PropertyDefaultValue = CType(OneUDIConfig.TagDefaultConfig(4), Object())
                            PropertyDataType = CType(OneUDIConfig.TagDefaultConfig(5), Type())
                            PropertyUnits = CType(OneUDIConfig.TagDefaultConfig(6), String())
                            PropertyInputType = CType(OneUDIConfig.TagDefaultConfig(7), Integer())
                            PropertyBinding = CType(OneUDIConfig.TagDefaultConfig(8), String())
                            PropertyRawValue = CType(OneUDIConfig.TagDefaultConfig(9), Object())

                            ' Registered before the tag loop fills it, so the stored entry is the
                            ' same list object being populated below.
                            PropertyListsForDrivers.Add(DriverNameWithSpaces, TagPropertyList)

                            UDILog.AppendLine("  Tag Properties: ")
                            For PropertyListIndex = 0 To PropertyName.GetLength(0) - 1
                                ' Tag properties get the raw value in ClassProperty's
                                ' default-value argument, whereas driver properties above get slot
                                ' 4.
                                Dim NewPropertyClass As New ClassProperty(PropertyName(PropertyListIndex),
                                                                   PropertyDesc(PropertyListIndex),
                                                                   PropertyHelp(PropertyListIndex),
                                                                   PropertyDataType(PropertyListIndex),
                                                                   PropertyRawValue(PropertyListIndex),
                                                                   CType(PropertyInputType(PropertyListIndex), ClassProperty.ePropInputType),
                                                                   PropertyBinding(PropertyListIndex),
                                                                   PropertyUnits(PropertyListIndex))
                                TagPropertyList.Add(NewPropertyClass)

                                TagNamesList.Add(NewPropertyClass.PropName)

                                ' These lists are appended at the start of the iteration, while
                                ' IsEnum, type and the two default-value lists are appended at its
                                ' end. The tag lists line up only once an iteration completes.
                                AllTagUDIPropertyOriginalNamesList.Add(NewPropertyClass.PropName)
                                AllTagUDIDriverNamesList.Add(DriverNameWithoutSpaces)
                                AllTagUDIDriverNamesWithSpacesList.Add(DriverNameWithSpaces)
                                Dim PropertyNameWithoutSpaces As String = DriverNameWithoutSpaces & "__" &
                                  NewPropertyClass.PropName.Replace(" ", "_x_").Replace("-", "_y_")
                                AllTagUDIPropertyNamesList.Add(PropertyNameWithoutSpaces)
                                AllTagUDIPropertyDescList.Add(NewPropertyClass.PropDescription)
                                AllTagUDIPropertyHelpList.Add(NewPropertyClass.PropHelp)
                                AllTagUDIPropertyUnitsList.Add(NewPropertyClass.PropUnits)
                                AllTagUDIPropertyInputTypeList.Add(NewPropertyClass.PropInputType)
                                AllTagUDIPropertyBindingList.Add(NewPropertyClass.PropBinding)

                                ' Add throws ArgumentException on a repeated key, which ends the
                                ' rebuild in the outer Catch with the tables partly filled.
                                AllTagUDIPropertyNamesIndexHashtable.Add(PropertyNameWithoutSpaces, AllTagUDIPropertyNamesList.Count - 1)

                                UDILog.Append("   Name: ")
                                UDILog.AppendLine(PropertyName(PropertyListIndex))
                                UDILog.Append("   Desc: ")
                                UDILog.AppendLine(PropertyDesc(PropertyListIndex))
                                UDILog.Append("   Units: ")
                                UDILog.AppendLine(PropertyUnits(PropertyListIndex))
                                UDILog.Append("   Visible Binding: ")
                                UDILog.AppendLine(PropertyBinding(PropertyListIndex))
                                Try
                                    UDILog.Append("   TypeList: ")
                                    UDILog.AppendLine(PropertyDataType(PropertyListIndex).ToString)
                                    UDILog.Append("   Is Enum: ")
                                    UDILog.AppendLine(IsEnum(PropertyListIndex).ToString)
                                    UDILog.Append("   Value: ")
                                    UDILog.AppendLine(PropertyRawValue(PropertyListIndex).ToString)
                                Catch
                                End Try


                                'The PropertyDefaultValue is not put into CSV files.  Defaults are handled differently.
                                Dim CSVImportTagName = "Value - " & DriverNameWithSpaces & " " & NewPropertyClass.PropName
                                ' Seven headings are produced per tag property, one each for Value
                                ' and the six alarm limits. Each has the form "<Parameter> - UDI
                                ' <driver> <property>", for example "Value - UDI My Dev-2 Poll
                                ' Rate", and maps to the parameter and the encoded key. Existing
                                ' headings are kept, and only a new one resets
                                ' CSVPropertyNamesChecked.
                                If AllTagUDICSVImportTagPropertyNamesHashtable.ContainsKey(CSVImportTagName) = False Then
                                    AllTagUDICSVImportTagPropertyNamesHashtable.Add(CSVImportTagName, New ClassCSVParameterAndPropertyName("Value", PropertyNameWithoutSpaces))

                                    CSVPropertyNamesChecked = False
                                End If

                                CSVImportTagName = "HighHighAlarmLimit - " & DriverNameWithSpaces & " " & NewPropertyClass.PropName
                                If AllTagUDICSVImportTagPropertyNamesHashtable.ContainsKey(CSVImportTagName) = False Then
                                    AllTagUDICSVImportTagPropertyNamesHashtable.Add(CSVImportTagName, New ClassCSVParameterAndPropertyName("HighHighAlarmLimit", PropertyNameWithoutSpaces))

                                    CSVPropertyNamesChecked = False
                                End If

                                CSVImportTagName = "HighAlarmLimit - " & DriverNameWithSpaces & " " & NewPropertyClass.PropName
                                If AllTagUDICSVImportTagPropertyNamesHashtable.ContainsKey(CSVImportTagName) = False Then
                                    AllTagUDICSVImportTagPropertyNamesHashtable.Add(CSVImportTagName, New ClassCSVParameterAndPropertyName("HighAlarmLimit", PropertyNameWithoutSpaces))

                                    CSVPropertyNamesChecked = False
                                End If

                                CSVImportTagName = "LowAlarmLimit - " & DriverNameWithSpaces & " " & NewPropertyClass.PropName
                                If AllTagUDICSVImportTagPropertyNamesHashtable.ContainsKey(CSVImportTagName) = False Then
                                    AllTagUDICSVImportTagPropertyNamesHashtable.Add(CSVImportTagName, New ClassCSVParameterAndPropertyName("LowAlarmLimit", PropertyNameWithoutSpaces))

                                    CSVPropertyNamesChecked = False
                                End If

                                CSVImportTagName = "LowLowAlarmLimit - " & DriverNameWithSpaces & " " & NewPropertyClass.PropName
                                If AllTagUDICSVImportTagPropertyNamesHashtable.ContainsKey(CSVImportTagName) = False Then
                                    AllTagUDICSVImportTagPropertyNamesHashtable.Add(CSVImportTagName, New ClassCSVParameterAndPropertyName("LowLowAlarmLimit", PropertyNameWithoutSpaces))

                                    CSVPropertyNamesChecked = False
                                End If

                                CSVImportTagName = "DigitalAlarmLimit - " & DriverNameWithSpaces & " " & NewPropertyClass.PropName
                                If AllTagUDICSVImportTagPropertyNamesHashtable.ContainsKey(CSVImportTagName) = False Then
                                    AllTagUDICSVImportTagPropertyNamesHashtable.Add(CSVImportTagName, New ClassCSVParameterAndPropertyName("DigitalAlarmLimit", PropertyNameWithoutSpaces))

                                    CSVPropertyNamesChecked = False
                                End If

                                CSVImportTagName = "ROCAlarmLimit - " & DriverNameWithSpaces & " " & NewPropertyClass.PropName
                                If AllTagUDICSVImportTagPropertyNamesHashtable.ContainsKey(CSVImportTagName) = False Then
                                    AllTagUDICSVImportTagPropertyNamesHashtable.Add(CSVImportTagName, New ClassCSVParameterAndPropertyName("ROCAlarmLimit", PropertyNameWithoutSpaces))

                                    CSVPropertyNamesChecked = False
                                End If

                                ' Appended last, so every tag list now has the same count as
                                ' AllTagUDIPropertyNamesList.
                                AllTagUDIPropertyIsEnum.Add(IsEnum(PropertyListIndex))
                                AllTagUDIPropertyTypeList.Add(PropertyDataType(PropertyListIndex))
                                AllTagUDIPropertyDefaultValuesList.Add(PropertyDefaultValue(PropertyListIndex))
                                AllTagUDIPropertyDefaultRawValuesList.Add(PropertyRawValue(PropertyListIndex))

                            Next

                            ' Drivers with no tag properties are left out of the tag CSV header,
                            ' but they still get an empty list in PropertyListsForDrivers.
                            If TagNamesList.Count > 0 Then
                                'This is just for CSV files, so we just need one sample.  A single driver 
                                '  name is all that is now needed
                                TagUDIsCSVTypesList.Add(OneUDIConfig.DriverName)
                                TagUDIsCSVPropertyNamesHashtable.Add(OneUDIConfig.DriverName, TagNamesList)
                            End If
                        End If
                    Next
                    ' Assigned only after every driver has been walked, and always with the
                    ' "Visible," prefix in front of the accumulated terms.
                    ValuePollingRateVisibleString = "Visible," & ValuePollingRateString


                End SyncLock

                'Create one list of driver names sorted alphabetically.  For form.services.interfacedriver.vb
                If UniqueDriverNamesList.Count > 0 Then
                    ' The names are already in sorted key order; sorting again orders them as the
                    ' "UDI "-prefixed strings.
                    UniqueDriverNamesList.Sort()

                    ReDim m_DriverNamesSorted(0 To UniqueDriverNamesList.Count - 1)
                    ' CopyTo from List(Of Object) into String() relies on every entry being a
                    ' String, which holds because only concatenated strings are added.
                    UniqueDriverNamesList.CopyTo(m_DriverNamesSorted, 0)
                End If

                'This is only used for the CSV so no need for 2 lists
                If UDIsCSVTypesList.Count > 1 Then
                    ' Only the order of the header columns depends on this sort, since
                    ' UDIsCSVPropertyNamesHashtable is looked up by name.
                    UDIsCSVTypesList.Sort() 'Sort alphabetically 
                End If

                If UDIsCSVTypesList.Count > 0 Then
                    ' For example, types {"Alpha","Beta"} with properties {"P1"} and {"Q"} and a
                    ' comma delimiter give ",UDI Alpha - P1,UDI Beta - Q".
                    For Each DriverType As String In UDIsCSVTypesList
                        Dim DriverProperties As List(Of Object) = CType(UDIsCSVPropertyNamesHashtable(DriverType), List(Of Object))
                        For Each DriverProperty As String In DriverProperties
                            UDIsCSVHeaderString &= CSVDelimiter
                            UDIsCSVHeaderString &= "UDI " & DriverType & " - " & DriverProperty
                        Next
                    Next
                End If

                If TagUDIsCSVTypesList.Count > 1 Then
                    TagUDIsCSVTypesList.Sort() 'Sort alphabetically
                End If

                If TagUDIsCSVTypesList.Count > 0 Then
                    For Each DriverType As String In TagUDIsCSVTypesList
                        Dim DriverProperties As List(Of Object) = CType(TagUDIsCSVPropertyNamesHashtable(DriverType), List(Of Object))
                        For Each DriverProperty As String In DriverProperties
                            ' Same layout as the driver header, one delimiter-prefixed "UDI
                            ' <driver> - <tag property>" column per tag property.
                            TagUDIsCSVHeaderString &= CSVDelimiter
                            TagUDIsCSVHeaderString &= "UDI " & DriverType & " - " & DriverProperty
                        Next
                    Next
                End If

            End SyncLock
            ' Writes "OK" under error number 1 once, on the first rebuild without an exception
            ' after one that failed.
            If m_SDKError01 Then
                LogSystemErrorWithStack(0, True, "UDI", "SDK", "loadDriversInfo", 1, "OK",,,, New StackFrame(0, True))
                m_SDKError01 = False
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "UDI", "SDK", "loadDriversInfo", 1,
            "Main Exception " & ex.Message,,,, New StackFrame(0, True))
            ' This flag makes the next rebuild that completes write the "OK" entry above.
            m_SDKError01 = True
            UDILog.AppendLine(" *** Exception: " & ex.Message)
        End Try
        UDILog.AppendLine("")
        ' The log text is built on every rebuild, including the exception line, but it is written
        ' only when m_LogUDITransactions is set.
        If m_LogUDITransactions Then LogUDITransaction(UDILog.ToString())
    End Sub

    ''' <summary>
    ''' Returns the names, without "UDI ", of drivers that had at least one driver-level property at
    ''' the last rebuild, in the dictionary's enumeration order. It returns an empty array, never
    ''' Nothing, when there are none.
    ''' </summary>
    Friend Function GetAvailableNames() As String()
        If UDIsCSVPropertyNamesHashtable.Count > 0 Then
            Return UDIsCSVPropertyNamesHashtable.Keys.ToArray
        Else
            Return Array.Empty(Of String)
        End If
    End Function

    ''' <summary>
    ''' Returns the stored array itself, not a copy. It holds the "UDI "-prefixed names sorted at
    ''' the last rebuild that found any driver.
    ''' </summary>
    Public Function GetDriverTypes() As String()
        Return m_DriverNamesSorted
    End Function

End Class
