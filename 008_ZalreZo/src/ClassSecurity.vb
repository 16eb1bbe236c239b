' Holds the permissions of one security group and answers whether that group may read, write,
' browse, trend or acknowledge a given tag, driver or alarm group, and whether it may use a named
' option. Each area pairs a DisableAll flag with include and disable tables; some areas have
' exact-name tables, some have prefix tables, and read and write have both. When the flag is True
' only included entries pass; otherwise everything passes except disabled entries. m_EnableAll
' skips all of this once Securities.Ready is True. The read-side list setters also queue tags in
' TagsToRefreshFromTrendHashTable and queue the group in KillClientsWithUserHashTable before
' calling OASSecurity.ReadAccessChanged, while the Check* methods filter whole batches under
' nested SyncLocks taken in a fixed order. GetObjectData persists the group under keys suffixed
' with intIndex, and the matching constructor reads them back gated by version number, deferring
' option upgrades to SetupOptionFromPreviousVersion.
Imports System.Runtime.Serialization


''' <summary>
''' The class implements no serialization interface, and its GetObjectData and deserializing
''' constructor both take an extra intIndex. A containing object therefore has to call them
''' directly, giving each group a distinct index so that the keys of several groups can share one
''' SerializationInfo without colliding.
''' </summary>
<Serializable()> _
Public Class ClassSecurity
#Region "Declarations"
    ''' <summary>
    ''' The exact, case-sensitive name "Default" changes behaviour throughout the class. It makes
    ''' the GroupName and DashboardAccessLevel setters ignore assignments, blocks security and user
    ''' options in CheckIfEnabled, and ties EnableAll to SecurityEnableAll. It also forces the
    ''' dashboard level to No_x_Access after loading.
    ''' </summary>
    Private m_GroupName As String = ""
    ''' <summary>
    ''' When this is True and Securities.Ready is True, every IsOK* check and every Check* filter
    ''' returns early with full access. The three dashboard options in CheckIfEnabled are the only
    ''' checks evaluated before this flag, so they still apply to an EnableAll group.
    ''' </summary>
    Private m_EnableAll As Boolean = True '2 states for the next 2 if variables: (True, other); (False, either)
    ''' <summary>
    ''' Selects the read mode. True means a read is denied unless the tag is in
    ''' ReadTagsIncludeHashtable or starts with a prefix in ReadTagsThatStartWithIncludeHashtable.
    ''' False means a read is allowed unless the tag is in ReadTagsDisableHashtable or starts with a
    ''' prefix in ReadTagsThatStartWithDisableHashtable. The tables for the mode not selected are
    ''' kept but never consulted.
    ''' </summary>
    Private m_ReadTagsDisableAll As Boolean = False

    ''' <summary>
    ''' Exact lookups ignore case because the key is upper-cased. CheckReadTags also looks up the
    ''' requested name with ".VALUE" appended, so a stored entry "Tank1.Value" admits a request for
    ''' plain "Tank1".
    ''' </summary>
    Private ReadTagsIncludeHashtable As New Dictionary(Of String, String) 'Uppercase and the actual tag path to keep the response quick
    ''' <summary>
    ''' Consulted only while m_ReadTagsDisableAll is False. An exact hit here refuses the read
    ''' before any prefix in the prefix deny table is tried.
    ''' </summary>
    Private ReadTagsDisableHashtable As New Dictionary(Of String, String) 'Uppercase and the actual tag path to keep the response quick
    'If the tag path starts with one of these then we will include or disable it depending up on the m_ReadTagsDisableAll variable
    'Uppercase and the actual value with case
    Private ReadTagsThatStartWithIncludeHashtable As New Dictionary(Of String, String)
    'Uppercase and the actual value with case
    Private ReadTagsThatStartWithDisableHashtable As New Dictionary(Of String, String)

    ''' <summary>
    ''' Write counterpart of m_ReadTagsDisableAll, read by IsOKToWrite and by every CheckWriteTags*
    ''' variant. Unlike the read flag, its setter queues no clients and calls no ReadAccessChanged.
    ''' </summary>
    Private m_WriteTagsDisableAll As Boolean = False

    ''' <summary>
    ''' Exact-name write allow list, used only when m_WriteTagsDisableAll is True. The write checks
    ''' never try the ".VALUE" variant that CheckReadTags uses, so the stored path must match the
    ''' requested path apart from case.
    ''' </summary>
    Private WriteTagsIncludeHashtable As New Dictionary(Of String, String) 'Uppercase and the actual tag path to keep the response quick
    ''' <summary>
    ''' Exact-name write deny list, used only when m_WriteTagsDisableAll is False.
    ''' WriteTagsDisableListCount counts it together with the prefix deny list.
    ''' </summary>
    Private WriteTagsDisableHashtable As New Dictionary(Of String, String) 'Uppercase and the actual tag path to keep the response quick
    'If the tag path starts with one of these then we will include or disable it depending up on the m_WriteTagsDisableAll variable
    'Uppercase and the actual value with case
    Private WriteTagsThatStartWithIncludeHashtable As New Dictionary(Of String, String)
    'Uppercase and the actual value with case
    Private WriteTagsThatStartWithDisableHashtable As New Dictionary(Of String, String)

    ''' <summary>
    ''' Trend real-time mode flag. CheckTrendRealTimeTags applies these trend tables first and then
    ''' applies the read rules as well, so a tag must pass both stages to be trended in that batch.
    ''' </summary>
    Private m_TrendRealTimeDisableAll As Boolean = False
    ''' <summary>
    ''' Declared Friend rather than Private, so other code in the assembly can reach the trend and
    ''' alarm tables directly. These areas hold exact names only and have no prefix tables.
    ''' </summary>
    Friend TrendRealTimeIncludeHashtable As New Dictionary(Of String, String) 'Uppercase and the actual tag path to keep the response quick
    ''' <summary>
    ''' Exact-name deny list for real-time trending. TrendRealTimeDisableListCount reports its size.
    ''' </summary>
    Friend TrendRealTimeDisableHashtable As New Dictionary(Of String, String) 'Uppercase and the actual tag path to keep the response quick

    ''' <summary>
    ''' Trend history mode flag, read by IsOKToTrendHistory and CheckTrendHistoryTags. Unlike
    ''' real-time trending, the history checks never apply the read rules as well.
    ''' </summary>
    Private m_TrendHistoryDisableAll As Boolean = False
    ''' <summary>
    ''' History allow list, matched by the upper-cased name of the history tag, never by prefix.
    ''' </summary>
    Friend TrendHistoryIncludeHashtable As New Dictionary(Of String, String) 'Uppercase and the actual tag path to keep the response quick
    ''' <summary>
    ''' History deny list, used only while m_TrendHistoryDisableAll is False.
    ''' TrendHistoryDisableListCount reports its size.
    ''' </summary>
    Friend TrendHistoryDisableHashtable As New Dictionary(Of String, String) 'Uppercase and the actual tag path to keep the response quick

    ''' <summary>
    ''' Acknowledge mode for alarm groups. IsOKToAck tests the priority window first, so an alarm
    ''' whose priority is out of range is refused even when its group is included here.
    ''' </summary>
    Private m_AlarmAckGroupsDisableAll As Boolean = False
    ''' <summary>
    ''' Group names allowed to be acknowledged while m_AlarmAckGroupsDisableAll is True, matched
    ''' case-insensitively through the upper-case key.
    ''' </summary>
    Friend AlarmAckGroupsIncludeHashtable As New Dictionary(Of String, String) 'Uppercase and the actual alarm group to keep the response quick
    ''' <summary>
    ''' Group names refused for acknowledgement while m_AlarmAckGroupsDisableAll is False.
    ''' </summary>
    Friend AlarmAckGroupsDisableHashtable As New Dictionary(Of String, String) 'Uppercase and the actual alarm group to keep the response quick
    ''' <summary>
    ''' Lower bound of an inclusive priority window. With the defaults 0 and 1000000, every priority
    ''' from 0 through 1000000 passes and negative priorities are refused.
    ''' </summary>
    Private m_AlarmAckMinPriority As Integer = 0
    ''' <summary>
    ''' Upper bound of the acknowledge window. The setters never compare it with the minimum, so a
    ''' maximum below the minimum leaves no priority that can pass.
    ''' </summary>
    Private m_AlarmAckMaxPriority As Integer = 1000000

    ''' <summary>
    ''' Real-time alarm mode. Besides IsOKToReadAlarmRealTime, it decides how
    ''' CheckRefreshAlarmDataWithFilter rewrites a client's group filter, and when True it makes
    ''' CheckGetAllAlarms return False.
    ''' </summary>
    Private m_AlarmRealTimeGroupsDisableAll As Boolean = False
    ''' <summary>
    ''' Real-time allow list. In include mode CheckRefreshAlarmDataWithFilter replaces the client's
    ''' group list with entries drawn from this table.
    ''' </summary>
    Friend AlarmRealTimeGroupsIncludeHashtable As New Dictionary(Of String, String) 'Uppercase and the actual alarm group to keep the response quick
    ''' <summary>
    ''' Real-time deny list. A non-empty table is what makes CheckRefreshAlarmDataWithFilter rewrite
    ''' the group list in disable mode.
    ''' </summary>
    Friend AlarmRealTimeGroupsDisableHashtable As New Dictionary(Of String, String) 'Uppercase and the actual alarm group to keep the response quick
    ''' <summary>
    ''' Real-time priority window. CheckRefreshAlarmDataWithFilter narrows a client's requested
    ''' priority range so that it lies inside this window.
    ''' </summary>
    Private m_AlarmRealTimeMinPriority As Integer = 0
    ''' <summary>
    ''' Upper bound of the real-time window; the default 1000000 lets the requested maximum through
    ''' unchanged whenever that maximum does not exceed it.
    ''' </summary>
    Private m_AlarmRealTimeMaxPriority As Integer = 1000000

    ''' <summary>
    ''' Alarm history mode flag, read only by IsOKToReadAlarmHistory.
    ''' </summary>
    Private m_AlarmHistoryGroupsDisableAll As Boolean = False
    ''' <summary>
    ''' Groups whose history may be read while m_AlarmHistoryGroupsDisableAll is True.
    ''' </summary>
    Friend AlarmHistoryGroupsIncludeHashtable As New Dictionary(Of String, String) 'Uppercase and the actual alarm group to keep the response quick
    ''' <summary>
    ''' Groups whose history is refused while m_AlarmHistoryGroupsDisableAll is False.
    ''' </summary>
    Friend AlarmHistoryGroupsDisableHashtable As New Dictionary(Of String, String) 'Uppercase and the actual alarm group to keep the response quick
    ''' <summary>
    ''' Inclusive history priority window, checked before the group tables in
    ''' IsOKToReadAlarmHistory.
    ''' </summary>
    Private m_AlarmHistoryMinPriority As Integer = 0
    ''' <summary>
    ''' Upper bound of the history window, with the same 1000000 default as the other two alarm
    ''' areas.
    ''' </summary>
    Private m_AlarmHistoryMaxPriority As Integer = 1000000

    ''' <summary>
    ''' Browse mode. Browse has only prefix tables. IsOKToBrowse matches include prefixes on whole
    ''' dot-separated branches, and matches disable prefixes as plain prefixes with no branch
    ''' boundary.
    ''' </summary>
    Private m_BrowseTagsDisableAll As Boolean = False
    'If the browse tag path starts with one of these then we will include or disable it depending up on the m_BrowseTagsDisableAll variable
    'Uppercase and the actual value with case
    Private BrowseTagsThatStartWithIncludeHashtable As New Dictionary(Of String, String)
    'Uppercase and the actual value with case
    Private BrowseTagsThatStartWithDisableHashtable As New Dictionary(Of String, String)

    ''' <summary>
    ''' Driver mode. A new Default group starts with this True and both driver tables empty, so once
    ''' security is ready DriverIsOKToUpdate refuses every driver for that group.
    ''' </summary>
    Private m_DriversDisableAll As Boolean = False
    'If the driver path starts with one of these then we will include or disable it depending up on the m_DriversDisableAll variable
    'Uppercase and the actual value with case
    Private DriversThatStartWithIncludeHashtable As New Dictionary(Of String, String)
    'Uppercase and the actual value with case
    Private DriversThatStartWithDisableHashtable As New Dictionary(Of String, String)

    ''' <summary>
    ''' Maps an option name to its permission. Values are Booleans stored as Object and read back
    ''' with CBool. Any option missing from the table counts as refused in CheckIfEnabled and
    ''' GetEnableFeature.
    ''' </summary>
    Private m_Options As New Dictionary(Of String, Object) 'options hash table
    ''' <summary>
    ''' Version read by the deserializing constructor. It stays 0 for a group built with
    ''' New(GroupName), which makes SetupOptionFromPreviousVersion return at once.
    ''' </summary>
    Private m_PreviousVersion As Integer
    ''' <summary>
    ''' Set True when a group stored below version 14 is loaded. The first later call to
    ''' CheckIfEnabled, SetEnableFeature or GetEnableFeature then runs the option migration, once.
    ''' </summary>
    Private m_NeedOptionSet As Boolean = False

    ''' <summary>
    ''' Highest dashboard right for the group. CheckIfEnabled checks it for the three dashboard
    ''' options even when m_EnableAll is True.
    ''' </summary>
    Private m_DashboardAccessLevel As ClassOASProperties.DashboardAccessTypes = ClassOASProperties.DashboardAccessTypes.Admin

#End Region 'Declarations

#Region "New"
    ''' <summary>
    ''' Builds a group that has the full option table. Any name other than "Default" gets
    ''' m_EnableAll True and every option True, except the two export-password options. "Default"
    ''' gets m_EnableAll False, drivers disabled and every option False.
    ''' </summary>
    Public Sub New(GroupName As String)
        m_GroupName = GroupName
        Dim isNewDefault As Boolean = False
        ' The comparison is exact and case-sensitive, so a group named "default" or "DEFAULT" is
        ' built as an ordinary full-access group.
        If GroupName = "Default" Then  'We are using a security group that is not loaded yet
            isNewDefault = True
            m_DriversDisableAll = True
            m_EnableAll = False
        End If
        ' InitOptions adds every key with Dictionary.Add. It can therefore run only against an
        ' empty m_Options; a second call would throw on the first duplicate key.
        InitOptions(isNewDefault)
    End Sub
#End Region 'New

#Region "General Security Functions"
    ''' <summary>
    ''' Group Name
    ''' </summary>
    Friend Property GroupName As String
        Get
            Return m_GroupName
        End Get
        Set(value As String)
            ' Only the current name is tested. A group already called "Default" keeps that name,
            ' while any other group can still be renamed to "Default" through this setter.
            If m_GroupName = "Default" Then Exit Property
            m_GroupName = value
        End Set
    End Property

    ''' <summary>
    ''' Enable all tags to be read and written to
    ''' </summary>
    Friend Property EnableAll As Boolean
        Get
            Return m_EnableAll
        End Get
        Set(value As Boolean)
            ' On the Default group, turning EnableAll off is refused unless
            ' OASSecurity.Securities.CheckForUserAndGroup returns True for the arguments given.
            ' Turning it on, or any change on another group, always proceeds.
            If m_GroupName = "Default" AndAlso value = False AndAlso Not OASSecurity.Securities.CheckForUserAndGroup("", "") Then Exit Property
            Dim KillClients As Boolean = False
            ' Only a real change of value marks clients. Assigning the current value again leaves
            ' KillClientsWithUserHashTable alone and skips ReadAccessChanged.
            If value <> m_EnableAll Then
                KillClients = True
            End If
            m_EnableAll = value
            ' Only the Default group keeps SecurityEnableAll in step; for every other group that
            ' value is never touched here.
            If m_GroupName = "Default" Then
                SecurityEnableAll = value
            End If
            If KillClients Then
                ' The group name is stored as both key and value. The ContainsKey test avoids a
                ' duplicate-key exception when the group is already queued from an earlier change.
                SyncLock KillClientsWithUserHashTable
                    If KillClientsWithUserHashTable.ContainsKey(m_GroupName) = False Then KillClientsWithUserHashTable.Add(m_GroupName, m_GroupName)
                End SyncLock
                OASSecurity.ReadAccessChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Max dashboard access rights
    ''' </summary>
    Friend Property DashboardAccessLevel As ClassOASProperties.DashboardAccessTypes
        Get
            Return m_DashboardAccessLevel
        End Get
        Set(value As ClassOASProperties.DashboardAccessTypes)
            ' Reads the same field as m_GroupName, through the property. After construction, the
            ' dashboard level of a Default group changes only inside the deserializing
            ' constructor, which writes the field directly.
            If GroupName = "Default" Then
                Exit Property
            End If
            m_DashboardAccessLevel = value
        End Set
    End Property

#End Region 'General Security Functions

#Region "Read Tag Security"
    ''' <summary>
    ''' Disable all tags and pop the hashtable and/or checklist box(ReadTags)
    ''' </summary>
    Friend Property ReadTagsDisableAll As Boolean
        Get
            Return m_ReadTagsDisableAll
        End Get
        Set(value As Boolean)
            ' Uses the same pattern as the EnableAll setter: only a change of value queues this
            ' group in KillClientsWithUserHashTable and calls OASSecurity.ReadAccessChanged.
            Dim KillClients As Boolean = False
            If value <> m_ReadTagsDisableAll Then KillClients = True
            m_ReadTagsDisableAll = value
            If KillClients Then
                SyncLock KillClientsWithUserHashTable
                    If KillClientsWithUserHashTable.ContainsKey(m_GroupName) = False Then KillClientsWithUserHashTable.Add(m_GroupName, m_GroupName)
                End SyncLock
                OASSecurity.ReadAccessChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain store: switching browse mode queues no clients and calls no ReadAccessChanged, so the
    ''' new mode applies from the next IsOKToBrowse call.
    ''' </summary>
    Friend Property BrowseTagsDisableAll As Boolean
        Get
            Return m_BrowseTagsDisableAll
        End Get
        Set(value As Boolean)
            m_BrowseTagsDisableAll = value
        End Set
    End Property

    ''' <summary>
    ''' Plain store, like browse mode. It also does not touch the driver prefix tables, so switching
    ''' modes reuses whichever list was filled for the new mode.
    ''' </summary>
    Friend Property DriversDisableAll As Boolean
        Get
            Return m_DriversDisableAll
        End Get
        Set(value As Boolean)
            m_DriversDisableAll = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set read tag names that appear in the tags include hash table(ReadTags)
    ''' </summary>
    Friend Property ReadTagsIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim ReadTagsIncludeListAL As New List(Of String)
            ' Collects the original-case values rather than the upper-case keys, so the list shows
            ' names as they were entered, sorted with the default string comparer. An empty table
            ' yields an empty array, never Nothing.
            SyncLock ReadTagsIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In ReadTagsIncludeHashtable.Values
                    ReadTagsIncludeListAL.Add(TagName)
                Next
            End SyncLock
            If ReadTagsIncludeListAL.Count > 0 Then ReadTagsIncludeListAL.Sort()
            Return ReadTagsIncludeListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            Dim TagNameNoParameter As String
            Dim NeedToUpdateClients As Boolean = False
            ' The table's lock is held for the whole setter, so the change test and the rebuild
            ' see one consistent table while CheckReadTags and the getter wait.
            SyncLock ReadTagsIncludeHashtable
                If value IsNot Nothing Then
                    ' Change test: a different element count, or any element not found among the
                    ' stored keys, counts as a change. For example, stored {"A","B"} and incoming
                    ' {"A","B"} is not a change, so nothing is rebuilt and no clients are queued;
                    ' incoming {"A"} differs in count and triggers the rebuild.
                    If value.GetLength(0) = ReadTagsIncludeHashtable.Count Then
                        For Each TagName In value
                            If ReadTagsIncludeHashtable.ContainsKey(TagName) = False Then
                                NeedToUpdateClients = True
                                Exit For
                            End If
                        Next
                    Else
                        NeedToUpdateClients = True
                    End If
                Else
                    ' A Nothing array counts as a change only while the table still holds entries,
                    ' so assigning Nothing twice does nothing the second time.
                    If ReadTagsIncludeHashtable.Count > 0 Then NeedToUpdateClients = True
                End If
                If NeedToUpdateClients Then
                    'We just added a tag to this group then refresh trig data with that tag.
                    SyncLock TagsToRefreshFromTrendHashTable
                        ' The rebuild runs while also holding TagsToRefreshFromTrendHashTable, so
                        ' the table and the refresh queue change together. That lock is nested
                        ' inside this table's lock, and any other code that takes both must take
                        ' them in this order.
                        ReadTagsIncludeHashtable.Clear()
                        If value IsNot Nothing Then
                            For Each TagName In value
                                ' Names that differ only in case collapse to the first one. For
                                ' example, {"Tank.Level","TANK.LEVEL"} stores a single entry under
                                ' "TANK.LEVEL" whose value is "Tank.Level".
                                If ReadTagsIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then
                                    ReadTagsIncludeHashtable.Add(TagName.ToUpper, TagName)
                                    ' Each newly stored name is queued with the value False, in
                                    ' the form GetFullTagNameWithoutParameter returns. Entries
                                    ' already in the refresh queue are left untouched.
                                    TagNameNoParameter = GetFullTagNameWithoutParameter(TagName)
                                    If TagsToRefreshFromTrendHashTable.ContainsKey(TagNameNoParameter) = False Then TagsToRefreshFromTrendHashTable.Add(TagNameNoParameter, False)
                                End If
                            Next
                        End If
                    End SyncLock
                    ' The group is queued and ReadAccessChanged is called only after the table has
                    ' been rebuilt, and only when the change test found a difference.
                    SyncLock KillClientsWithUserHashTable
                        If KillClientsWithUserHashTable.ContainsKey(m_GroupName) = False Then KillClientsWithUserHashTable.Add(m_GroupName, m_GroupName)
                    End SyncLock
                    OASSecurity.ReadAccessChanged()
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set read tag names that start with these appear in the tags include hash table(ReadTags)
    ''' </summary>
    Friend Property ReadTagsThatStartWithIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim ReadTagsThatStartWithIncludeListAL As New List(Of String)
            SyncLock ReadTagsThatStartWithIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In ReadTagsThatStartWithIncludeHashtable.Values
                    ReadTagsThatStartWithIncludeListAL.Add(TagName)
                Next
            End SyncLock
            If ReadTagsThatStartWithIncludeListAL.Count > 0 Then ReadTagsThatStartWithIncludeListAL.Sort()
            Return ReadTagsThatStartWithIncludeListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            Dim NeedToUpdateClients As Boolean = False
            ' Uses the same change test and rebuild as ReadTagsIncludeList. The difference is that
            ' each stored prefix is expanded into concrete tag names for the refresh queue.
            SyncLock ReadTagsThatStartWithIncludeHashtable
                If value IsNot Nothing Then
                    If value.GetLength(0) = ReadTagsThatStartWithIncludeHashtable.Count Then
                        For Each TagName In value
                            If ReadTagsThatStartWithIncludeHashtable.ContainsKey(TagName) = False Then
                                NeedToUpdateClients = True
                                Exit For
                            End If
                        Next
                    Else
                        NeedToUpdateClients = True
                    End If
                Else
                    If ReadTagsThatStartWithIncludeHashtable.Count > 0 Then NeedToUpdateClients = True
                End If
                If NeedToUpdateClients Then
                    SyncLock TagsToRefreshFromTrendHashTable
                        ReadTagsThatStartWithIncludeHashtable.Clear()
                        If value IsNot Nothing Then
                            For Each TagName In value
                                If ReadTagsThatStartWithIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then
                                    ReadTagsThatStartWithIncludeHashtable.Add(TagName.ToUpper, TagName)
                                    ' For prefix "Pumps", if GetTagNamesFromGroupThatStartWith
                                    ' returns {"Pumps.P1","Pumps.P2"}, then "Pumps.P1.Value" and
                                    ' "Pumps.P2.Value" are queued for refresh. A Nothing result
                                    ' queues nothing, and the prefix is still stored.
                                    Dim TagNames() As String = GetTagNamesFromGroupThatStartWith(TagName)
                                    If TagNames IsNot Nothing Then
                                        For Each SubTagName As String In TagNames
                                            If TagsToRefreshFromTrendHashTable.ContainsKey(SubTagName & ".Value") = False Then TagsToRefreshFromTrendHashTable.Add(SubTagName & ".Value", False)
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End SyncLock
                    SyncLock KillClientsWithUserHashTable
                        If KillClientsWithUserHashTable.ContainsKey(m_GroupName) = False Then KillClientsWithUserHashTable.Add(m_GroupName, m_GroupName)
                    End SyncLock
                    OASSecurity.ReadAccessChanged()
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set browse tag names that start with these appear in the tags include hash table(BrowseTags)
    ''' </summary>
    Friend Property BrowseTagsThatStartWithIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim BrowseTagsThatStartWithIncludeListAL As New List(Of String)
            SyncLock BrowseTagsThatStartWithIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In BrowseTagsThatStartWithIncludeHashtable.Values
                    BrowseTagsThatStartWithIncludeListAL.Add(TagName)
                Next
            End SyncLock
            If BrowseTagsThatStartWithIncludeListAL.Count > 0 Then BrowseTagsThatStartWithIncludeListAL.Sort()
            Return BrowseTagsThatStartWithIncludeListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            ' The browse and driver list setters skip the change test. Every assignment clears and
            ' refills the table, and nothing is queued or notified.
            SyncLock BrowseTagsThatStartWithIncludeHashtable
                BrowseTagsThatStartWithIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If BrowseTagsThatStartWithIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then BrowseTagsThatStartWithIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set browse tag names that start with these appear in the tags disable hash table(BrowseTags)
    ''' </summary>
    Friend Property BrowseTagsThatStartWithDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim BrowseTagsThatStartWithDisableListAL As New List(Of String)
            SyncLock BrowseTagsThatStartWithDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In BrowseTagsThatStartWithDisableHashtable.Values
                    BrowseTagsThatStartWithDisableListAL.Add(TagName)
                Next
            End SyncLock
            If BrowseTagsThatStartWithDisableListAL.Count > 0 Then BrowseTagsThatStartWithDisableListAL.Sort()
            Return BrowseTagsThatStartWithDisableListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            ' Same rebuild as the include list. A Nothing array simply leaves the deny table
            ' empty, which in disable mode lets every path be browsed.
            SyncLock BrowseTagsThatStartWithDisableHashtable
                BrowseTagsThatStartWithDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If BrowseTagsThatStartWithDisableHashtable.ContainsKey(TagName.ToUpper) = False Then BrowseTagsThatStartWithDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set drivers that start with these appear in the drivers include hash table(Drivers)
    ''' </summary>
    Friend Property DriversThatStartWithIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TagName As String
            Dim TagList As New List(Of String)
            ' The lock is held only while copying, so sorting and array building happen outside
            ' it.
            SyncLock DriversThatStartWithIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each DriverName As String In DriversThatStartWithIncludeHashtable.Values
                    TagList.Add(DriverName)
                Next
            End SyncLock
            ' Sizing the array with Count - 1 gives a zero-length array when the table is empty,
            ' since the upper bound is -1. Callers therefore always receive an array.
            Dim TagArray(TagList.Count - 1) As String
            If TagList.Count > 0 Then
                TagList.Sort()
                TagList.CopyTo(TagArray, 0)
            End If
            Return TagArray
        End Get
        Set(value As String())
            Dim TagName As String
            ' Same clear-and-refill rebuild as the browse lists: original spelling as value,
            ' upper-case key, and the first spelling kept when names differ only in case.
            SyncLock DriversThatStartWithIncludeHashtable
                DriversThatStartWithIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If DriversThatStartWithIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then DriversThatStartWithIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set driver names that start with these appear in the drivers disable hash table(Drivers)
    ''' </summary>
    Friend Property DriversThatStartWithDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TagName As String
            Dim TagList As New List(Of String)
            SyncLock DriversThatStartWithDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each DriverName As String In DriversThatStartWithDisableHashtable.Values
                    TagList.Add(DriverName)
                Next
            End SyncLock
            Dim TagArray(TagList.Count - 1) As String
            If TagList.Count > 0 Then
                TagList.Sort()
                TagList.CopyTo(TagArray, 0)
            End If
            Return TagArray
        End Get
        Set(value As String())
            Dim TagName As String
            ' Driver deny prefixes. An empty table in disable mode lets DriverIsOKToUpdate pass
            ' every driver once security is ready.
            SyncLock DriversThatStartWithDisableHashtable
                DriversThatStartWithDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If DriversThatStartWithDisableHashtable.ContainsKey(TagName.ToUpper) = False Then DriversThatStartWithDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set read tag group paths that appear in the tag group disable hash table(ReadTags)
    ''' </summary>
    Friend Property ReadTagsDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim ReadTagsDisableListAL As New List(Of String)
            SyncLock ReadTagsDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In ReadTagsDisableHashtable.Values
                    ReadTagsDisableListAL.Add(TagName)
                Next
            End SyncLock
            If ReadTagsDisableListAL.Count > 0 Then ReadTagsDisableListAL.Sort()
            Return ReadTagsDisableListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            Dim TagNameNoParameter As String
            Dim NeedToUpdateClients As Boolean = False
            ' Mirrors the ReadTagsIncludeList setter for the exact-name deny list. Unchanged input
            ' leaves clients alone; otherwise the table is rebuilt and each name is queued for
            ' refresh without its parameter.
            SyncLock ReadTagsDisableHashtable
                If value IsNot Nothing Then
                    ' An equal count alone is not enough: the same count with one replaced name
                    ' still fails the lookup and counts as a change.
                    If value.GetLength(0) = ReadTagsDisableHashtable.Count Then
                        For Each TagName In value
                            If ReadTagsDisableHashtable.ContainsKey(TagName) = False Then
                                NeedToUpdateClients = True
                                Exit For
                            End If
                        Next
                    Else
                        NeedToUpdateClients = True
                    End If
                Else
                    If ReadTagsDisableHashtable.Count > 0 Then NeedToUpdateClients = True
                End If
                If NeedToUpdateClients Then
                    SyncLock TagsToRefreshFromTrendHashTable
                        ReadTagsDisableHashtable.Clear()
                        If value IsNot Nothing Then
                            For Each TagName In value
                                If ReadTagsDisableHashtable.ContainsKey(TagName.ToUpper) = False Then
                                    ReadTagsDisableHashtable.Add(TagName.ToUpper, TagName)
                                    ' The refresh queue holds disabled tags as well as included
                                    ' ones, so both kinds of list change are passed on the same
                                    ' way.
                                    TagNameNoParameter = GetFullTagNameWithoutParameter(TagName)
                                    If TagsToRefreshFromTrendHashTable.ContainsKey(TagNameNoParameter) = False Then TagsToRefreshFromTrendHashTable.Add(TagNameNoParameter, False)
                                End If
                            Next
                        End If
                    End SyncLock
                    SyncLock KillClientsWithUserHashTable
                        If KillClientsWithUserHashTable.ContainsKey(m_GroupName) = False Then KillClientsWithUserHashTable.Add(m_GroupName, m_GroupName)
                    End SyncLock
                    OASSecurity.ReadAccessChanged()
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set read tag group paths that start with these appear in the tag group disable hash table(ReadTags)
    ''' </summary>
    Friend Property ReadTagsThatStartWithDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim ReadTagsThatStartWithDisableListAL As New List(Of String)
            SyncLock ReadTagsThatStartWithDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In ReadTagsThatStartWithDisableHashtable.Values
                    ReadTagsThatStartWithDisableListAL.Add(TagName)
                Next
            End SyncLock
            If ReadTagsThatStartWithDisableListAL.Count > 0 Then ReadTagsThatStartWithDisableListAL.Sort()
            Return ReadTagsThatStartWithDisableListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            Dim NeedToUpdateClients As Boolean = False
            ' This lock is held across the nested TagsToRefreshFromTrendHashTable and
            ' KillClientsWithUserHashTable locks, in the same order as the other read list
            ' setters.
            SyncLock ReadTagsThatStartWithDisableHashtable
                If value IsNot Nothing Then
                    If value.GetLength(0) = ReadTagsThatStartWithDisableHashtable.Count Then
                        For Each TagName In value
                            If ReadTagsThatStartWithDisableHashtable.ContainsKey(TagName) = False Then
                                NeedToUpdateClients = True
                                Exit For
                            End If
                        Next
                    Else
                        NeedToUpdateClients = True
                    End If
                Else
                    If ReadTagsThatStartWithDisableHashtable.Count > 0 Then NeedToUpdateClients = True
                End If
                'Even if we don't need to update the clients we need to update the TagsToRefreshFromTrendHashTable
                SyncLock TagsToRefreshFromTrendHashTable
                    ' The table is rebuilt on every assignment, and each prefix is expanded
                    ' through GetTagNamesFromGroupThatStartWith so the matching tags are queued
                    ' with ".Value" appended.
                    ReadTagsThatStartWithDisableHashtable.Clear()
                    If value IsNot Nothing Then
                        For Each TagName In value
                            If ReadTagsThatStartWithDisableHashtable.ContainsKey(TagName.ToUpper) = False Then
                                ReadTagsThatStartWithDisableHashtable.Add(TagName.ToUpper, TagName)
                                Dim TagNames() As String = GetTagNamesFromGroupThatStartWith(TagName)
                                If TagNames IsNot Nothing Then
                                    For Each SubTagName As String In TagNames
                                        If TagsToRefreshFromTrendHashTable.ContainsKey(SubTagName & ".Value") = False Then TagsToRefreshFromTrendHashTable.Add(SubTagName & ".Value", False)
                                    Next
                                End If
                            End If
                        Next
                    End If
                End SyncLock
                ' Unlike the other read list setters, this one queues the group and calls
                ' ReadAccessChanged on every assignment, even when the new prefixes equal the old
                ' ones.
                SyncLock KillClientsWithUserHashTable
                    If KillClientsWithUserHashTable.ContainsKey(m_GroupName) = False Then KillClientsWithUserHashTable.Add(m_GroupName, m_GroupName)
                End SyncLock
                OASSecurity.ReadAccessChanged()
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Check if this tag path is allowed to be read
    ''' </summary>
    Friend Function IsOKToRead(TagName As String) As Boolean
        ' Single-tag read check with the same rules as CheckReadTags, but without the ".VALUE"
        ' variant and without the local-tag bypass. Exact matches ignore case because the lookup
        ' key is upper-cased. Prefix matches use StartsWith against the stored original-case
        ' prefix, so prefix "Pumps" admits "Pumps.P1" but not "PUMPS.P1". When security is not
        ' ready every tag is refused, even for an EnableAll group.
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        If m_ReadTagsDisableAll Then
            If ReadTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                Return True
            End If
            'we did not find the tag path now lets see if this tag path starts with or equals
            'any of the tag paths in the hash table.
            For Each EachTagPath As String In ReadTagsThatStartWithIncludeHashtable.Values
                ' Prefixes are not tied to dot boundaries here. For example, include prefix
                ' "Tank1" also admits "Tank10.Value".
                If TagName.StartsWith(EachTagPath) Then Return True 'Yes it starts with the tag path
            Next
            Return False
        Else
            If ReadTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                Return False
            End If
            'we did not find the tag path now lets see if this tag path starts with or equals
            'any of the tag paths in the hash table.
            For Each EachTagPath As String In ReadTagsThatStartWithDisableHashtable.Values
                ' The first matching deny prefix refuses the read. As with the include side,
                ' prefix "Tank1" also blocks "Tank10".
                If TagName.StartsWith(EachTagPath) Then Return False 'Yes it starts with the tag path
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Decides whether a tag path, or an intermediate branch of one, may appear while browsing. In
    ''' include mode a path passes when an include prefix ends on one of its dot boundaries. It also
    ''' passes when the path is itself a whole leading branch of an include prefix, so that the
    ''' ancestors of permitted tags stay browsable. In disable mode any plain prefix match refuses
    ''' it.
    ''' </summary>
    Friend Function IsOKToBrowse(TagName As String) As Boolean
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        Dim EachTagPath As String
        If m_BrowseTagsDisableAll Then
            For Each EachTagPath In BrowseTagsThatStartWithIncludeHashtable.Values
                ' Path at least as long as the prefix: it passes only if the prefix ends exactly
                ' on a branch boundary. With prefix "Pumps.Pump1", the path "Pumps.Pump1.Value"
                ' rebuilds "Pumps" (too short) and then "Pumps.Pump1", which is equal, so it
                ' passes. The path "Pumps.Pump10" rebuilds "Pumps.Pump10", which is longer and
                ' unequal, so this prefix does not admit it.
                If TagName.Length >= EachTagPath.Length Then
                    'The tag name must start with the whole branches of the tag path
                    If TagName.StartsWith(EachTagPath) Then
                        Dim TagNames() As String = TagName.Split(".")
                        If TagNames IsNot Nothing Then
                            Dim CombinedTagName As String = ""
                            For i As Integer = 0 To TagNames.GetLength(0) - 1
                                If i > 0 Then CombinedTagName &= "."
                                CombinedTagName &= TagNames(i)
                                ' The rebuild stops at the first joined prefix that reaches the
                                ' include path's length, because any longer join can never equal
                                ' it.
                                If CombinedTagName.Length >= EachTagPath.Length Then
                                    If CombinedTagName = EachTagPath Then Return True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Else
                    'If the tag name is a whole branch of the EachTagPath then allow the browsing
                    If EachTagPath.StartsWith(TagName) Then
                        ' Path shorter than the prefix: it passes only when the path is a whole
                        ' leading branch of the prefix. With prefix "Pumps.Pump1", browsing
                        ' "Pumps" passes because the first segment equals it. Browsing "Pum" fails
                        ' because "Pumps" is already longer and unequal.
                        Dim PathNames() As String = EachTagPath.Split(".")
                        If PathNames IsNot Nothing Then
                            Dim CombinedPathName As String = ""
                            For i As Integer = 0 To PathNames.GetLength(0) - 1
                                If i > 0 Then CombinedPathName &= "."
                                CombinedPathName &= PathNames(i)
                                If CombinedPathName.Length >= TagName.Length Then
                                    If CombinedPathName = TagName Then Return True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            ' No include prefix matched on a branch boundary, so in include mode the path is
            ' hidden. An empty include table hides every path.
            Return False
        Else
            ' Disable mode ignores branch boundaries. For example, deny prefix "Pumps.Pump1" also
            ' hides "Pumps.Pump10" and anything beneath it.
            For Each EachTagPath In BrowseTagsThatStartWithDisableHashtable.Values
                If TagName.Length >= EachTagPath.Length Then
                    If TagName.StartsWith(EachTagPath) Then Return False 'Yes it starts with the tag path
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Determine if we can get this driver information
    ''' </summary>
    Friend Function DriverIsOKToUpdate(DriverName As String) As Boolean
        ' Applies plain prefix rules to driver names in both modes. For example, prefix "Mod"
        ' matches both "Modbus1" and "Modem". When security is not ready every driver is refused.
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        Dim EachTagPath As String
        If m_DriversDisableAll Then
            For Each EachTagPath In DriversThatStartWithIncludeHashtable.Values
                If DriverName.Length >= EachTagPath.Length Then
                    If DriverName.StartsWith(EachTagPath) Then Return True 'Yes it starts with the tag path
                End If
            Next
            Return False
        Else
            For Each EachTagPath In DriversThatStartWithDisableHashtable.Values
                If DriverName.Length >= EachTagPath.Length Then
                    If DriverName.StartsWith(EachTagPath) Then Return False 'Yes it starts with the tag path
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Get the number of tags that are in the read disable hashtable(ReadTags)
    ''' </summary>
    Friend Function ReadTagsDisableListCount() As Integer
        ' Counts the exact-name read denials only, leaving out prefix denials.
        ' WriteTagsDisableListCount, by contrast, adds both kinds.
        SyncLock ReadTagsDisableHashtable
            Return ReadTagsDisableHashtable.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Checks a list of tags that are about to be read then it disables all the tags that are not allowed to be read by setting those tag names to ""
    ''' and returns the array back to you.  It makes a change to DisableClientTags so you know what to do with the tags that cannot be read.
    ''' </summary>
    ''' <param name="Tags">This is an array of tags that the client wants to read</param>
    ''' <param name="DisableClientTags">This is an output array of tags that are not going to be read(disabled)</param>
    ''' <returns>Tags that are allowed to be read will remain the same.  Tags that are not allowed to be read will be set to ""</returns>
    ''' <remarks>Tag Builders use this in TransferClassGUIDRTValues.vb</remarks>
    Friend Function CheckReadTags(Tags() As String, ByRef DisableClientTags() As ClassClientTagDataSource, NetworkNode_OPCSystemsInstanceGUID As String, DisableOnlyLocalTags As Boolean, ByRef OneOrMoreIsBad As Boolean) As String()
        ' Blanks, in place, every element of Tags the group may not read, and returns that same
        ' array, so the caller's array changes too. Refused names are collected once each in
        ' DisableRead. When a network node GUID is given, they become ClassClientTagDataSource
        ' entries in DisableClientTags. OneOrMoreIsBad is only ever set to True here, so the
        ' caller has to reset it before each call.
        Try
            If Tags Is Nothing Then Return Nothing
            Dim SecuritySet As Boolean = Securities.Ready
            ' The early return needs both EnableAll and a ready security state. When security is
            ' not ready, the loop below still runs and refuses every tag that is not bypassed as
            ' non-local.
            If m_EnableAll And SecuritySet Then Return Tags
            Dim i As Integer
            Dim TagName As String
            Dim AllowRead As Boolean
            Dim DisableRead As New Dictionary(Of String, String)
            ' Lock order is exact include, exact disable, prefix include, prefix disable.
            ' CheckTrendRealTimeTags takes these four in the same order after its own two tables,
            ' so the two methods never wait on each other in opposite orders.
            SyncLock ReadTagsIncludeHashtable
                SyncLock ReadTagsDisableHashtable
                    SyncLock ReadTagsThatStartWithIncludeHashtable
                        SyncLock ReadTagsThatStartWithDisableHashtable
                            For i = 0 To Tags.GetLength(0) - 1
                                AllowRead = False 'default
                                If Tags(i) IsNot Nothing Then
                                    TagName = Tags(i)
                                    ' With DisableOnlyLocalTags set, names starting with \\ or
                                    ' "RemoteSCADAHosting" pass untouched, even before security is
                                    ' ready. All other names go through the group's rules.
                                    If DisableOnlyLocalTags Then
                                        If TagName.StartsWith("\\") Then
                                            AllowRead = True
                                        ElseIf TagName.StartsWith("RemoteSCADAHosting") Then
                                            AllowRead = True
                                        End If
                                    End If
                                    If AllowRead = False Then
                                        If m_ReadTagsDisableAll Then
                                            ' The exact include match also tries the name with
                                            ' ".VALUE" appended. For example, an entry stored as
                                            ' "Tank1.Value" admits a request for "Tank1", while an
                                            ' entry "Tank1" does not admit "Tank1.Value".
                                            If ReadTagsIncludeHashtable.ContainsKey(TagName.ToUpper) OrElse
                                                                        ReadTagsIncludeHashtable.ContainsKey(TagName.ToUpper & ".VALUE") Then
                                                ' A match still needs security to be ready;
                                                ' otherwise AllowRead stays False and the tag is
                                                ' blanked.
                                                If SecuritySet Then AllowRead = True
                                            Else
                                                For Each IncludeTagPath As String In ReadTagsThatStartWithIncludeHashtable.Values
                                                    If TagName.StartsWith(IncludeTagPath) Then
                                                        ' When security is not ready, the first matching
                                                        ' prefix ends the search without allowing, since no
                                                        ' later prefix could allow the tag either.
                                                        If SecuritySet = False Then Exit For
                                                        AllowRead = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        Else
                                            ' The deny lookup uses the same ".VALUE" variant, so
                                            ' an entry "Tank1.Value" in the deny table also blocks
                                            ' a request for "Tank1".
                                            If ReadTagsDisableHashtable.ContainsKey(TagName.ToUpper) OrElse
                                                                        ReadTagsDisableHashtable.ContainsKey(TagName.ToUpper & ".VALUE") Then
                                                AllowRead = False
                                            Else
                                                Dim StartsWithDisabledTagPath As Boolean = False
                                                For Each DisableTagPath As String In ReadTagsThatStartWithDisableHashtable.Values
                                                    If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                        StartsWithDisabledTagPath = True
                                                        Exit For
                                                    End If
                                                Next
                                                ' Passing every deny test is not enough on its own:
                                                ' the tag is allowed only once security is ready.
                                                If StartsWithDisabledTagPath Then
                                                    AllowRead = False
                                                ElseIf SecuritySet Then
                                                    AllowRead = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Each refused name is blanked, and it is recorded only once.
                                    ' A name repeated in Tags is blanked at every position but
                                    ' appears a single time in DisableRead.
                                    If AllowRead = False Then
                                        OneOrMoreIsBad = True
                                        If DisableRead.ContainsKey(TagName) = False Then DisableRead.Add(TagName, TagName)
                                        Tags(i) = "" 'Tag is bad
                                    End If
                                Else
                                    ' A Nothing element is turned into an empty string but is not
                                    ' counted as refused. It neither sets OneOrMoreIsBad nor
                                    ' appears in DisableClientTags.
                                    Tags(i) = ""
                                End If
                            Next
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            ' DisableClientTags is rebuilt only when something was refused and
            ' NetworkNode_OPCSystemsInstanceGUID is non-empty. Otherwise the caller's
            ' DisableClientTags is left as it was.
            If DisableRead.Count > 0 Then
                Dim TimeStamp As DateTime
                ' One timestamp is shared by all refused entries. It is UTC or local time
                ' according to TimeStampIsUTC.
                If TimeStampIsUTC Then
                    TimeStamp = DateTime.UtcNow
                Else
                    TimeStamp = DateTime.Now
                End If
                If NetworkNode_OPCSystemsInstanceGUID <> "" Then
                    ' The array is sized to the number of distinct refused names. For example,
                    ' with 3 refused names, elements 0 to 2 each get a ClassClientTagDataSource
                    ' built from the name, Nothing, False, the shared timestamp and 0.
                    ReDim DisableClientTags(DisableRead.Count - 1)
                    i = 0
                    For Each TagName In DisableRead.Values
                        DisableClientTags(i) = New ClassClientTagDataSource(TagName, Nothing, False, TimeStamp, 0)
                        i += 1
                    Next
                End If
            End If
            Return Tags
        Catch ex As Exception
            ' On any exception the caller gets Nothing instead of the array, and some elements of
            ' Tags may already have been blanked.
            If m_LogErrors Then LogError("ClassSecurity: CheckReadTags: Main Exception: " & ex.Message) 'Check Read tag
            Return Nothing
        End Try
    End Function

#End Region 'Read Tag Security

#Region "Write Security"
    ''' <summary>
    ''' Disable all tags and pop the hashtable and/or checklist box(WriteTags)
    ''' </summary>
    Friend Property WriteTagsDisableAll As Boolean
        Get
            Return m_WriteTagsDisableAll
        End Get
        Set(value As Boolean)
            ' Plain store: switching write mode notifies no clients. The next CheckWriteTags* call
            ' or IsOKToWrite call simply reads the new value.
            m_WriteTagsDisableAll = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set write tag names that appear in the tags include hash table(WriteTags)
    ''' </summary>
    Friend Property WriteTagsIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim WriteTagsIncludeListAL As New List(Of String)
            SyncLock WriteTagsIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In WriteTagsIncludeHashtable.Values
                    WriteTagsIncludeListAL.Add(TagName)
                Next
            End SyncLock
            If WriteTagsIncludeListAL.Count > 0 Then WriteTagsIncludeListAL.Sort()
            Return WriteTagsIncludeListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock WriteTagsIncludeHashtable
                ' Clears and refills without a change test, keeping the original spelling as value
                ' under the upper-case key. The first spelling wins when names differ only in
                ' case.
                WriteTagsIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then WriteTagsIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set write tag names that start with these appear in the tags include hash table(WriteTags)
    ''' </summary>
    Friend Property WriteTagsThatStartWithIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim WriteTagsThatStartWithIncludeListAL As New List(Of String)
            SyncLock WriteTagsThatStartWithIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In WriteTagsThatStartWithIncludeHashtable.Values
                    WriteTagsThatStartWithIncludeListAL.Add(TagName)
                Next
            End SyncLock
            If WriteTagsThatStartWithIncludeListAL.Count > 0 Then WriteTagsThatStartWithIncludeListAL.Sort()
            Return WriteTagsThatStartWithIncludeListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock WriteTagsThatStartWithIncludeHashtable
                ' Prefixes are stored here with their original case, and the write checks compare
                ' against that stored case with StartsWith.
                WriteTagsThatStartWithIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If WriteTagsThatStartWithIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then WriteTagsThatStartWithIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set write tag group paths that appear in the tag group disable hash table(WriteTags)
    ''' </summary>
    Friend Property WriteTagsDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim WriteTagsDisableListAL As New List(Of String)
            SyncLock WriteTagsDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In WriteTagsDisableHashtable.Values
                    WriteTagsDisableListAL.Add(TagName)
                Next
            End SyncLock
            If WriteTagsDisableListAL.Count > 0 Then WriteTagsDisableListAL.Sort()
            Return WriteTagsDisableListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock WriteTagsDisableHashtable
                ' Clear-and-refill like the other write lists. A Nothing array leaves the exact
                ' deny table empty.
                WriteTagsDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) = False Then WriteTagsDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set write tag group paths that start with these appear in the tag group disable hash table(WriteTags)
    ''' </summary>
    Friend Property WriteTagsThatStartWithDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim WriteTagsThatStartWithDisableListAL As New List(Of String)
            SyncLock WriteTagsThatStartWithDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In WriteTagsThatStartWithDisableHashtable.Values
                    WriteTagsThatStartWithDisableListAL.Add(TagName)
                Next
            End SyncLock
            If WriteTagsThatStartWithDisableListAL.Count > 0 Then WriteTagsThatStartWithDisableListAL.Sort()
            Return WriteTagsThatStartWithDisableListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock WriteTagsThatStartWithDisableHashtable
                ' Prefix deny table for writes. An empty table, together with an empty exact deny
                ' table, lets every tag be written in disable mode once security is ready.
                WriteTagsThatStartWithDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If WriteTagsThatStartWithDisableHashtable.ContainsKey(TagName.ToUpper) = False Then WriteTagsThatStartWithDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Check if this tag path is allowed to be written to(WriteTags)
    ''' </summary>
    Friend Function IsOKToWrite(TagName As String) As Boolean
        ' Single-tag write check with exactly the include/disable rules that the CheckWriteTags*
        ' methods apply in their loops. It does no logging and does no
        ' SystemErrorsSecurityWriteTags bookkeeping.
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        If m_WriteTagsDisableAll Then
            If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                Return True
            End If
            'we did not find the tag path now lets see if this tag path starts with or equals
            'any of the tag paths in the hashtable.
            For Each EachTagPath As String In WriteTagsThatStartWithIncludeHashtable.Values
                ' Prefix admission is case-sensitive and ignores dot boundaries. For example,
                ' include prefix "Line1" also admits "Line10.Speed".
                If TagName.StartsWith(EachTagPath) Then Return True 'Yes it starts with the tag path
            Next
            Return False
        Else
            If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                Return False
            End If
            'we did not find the tag path now lets see if this tag path starts with or equals
            'any of the tag paths in the hashtable.
            For Each EachTagPath As String In WriteTagsThatStartWithDisableHashtable.Values
                If TagName.StartsWith(EachTagPath) Then Return False 'Yes it starts with the tag path
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Get the number of tags that are in the write disable hashtable(WriteTags)
    ''' </summary>
    Friend Function WriteTagsDisableListCount() As Integer
        ' Adds the exact and prefix denials together, so one exact entry plus two prefixes gives
        ' 3. Both locks are taken in the same order the write checks use.
        SyncLock WriteTagsDisableHashtable
            SyncLock WriteTagsThatStartWithDisableHashtable
                Return WriteTagsDisableHashtable.Count + WriteTagsThatStartWithDisableHashtable.Count
            End SyncLock
        End SyncLock
    End Function

    ''' <summary>
    ''' Takes a tag and value then checks the security against the tag
    ''' </summary>
    ''' <param name="Tags"></param>
    ''' <param name="Values"></param>
    ''' <remarks>Tag Builders use this in TransferClassGUIDRTValues.vb</remarks>
    Friend Sub CheckWriteTags(SecUserName As String, localDefaultCause As String, RESTLogString As String, ByRef Tags As String(), ByRef Values As Object())
        ' Filters the parallel Tags and Values arrays down to the writable pairs and replaces both
        ' ByRef arguments with the shorter arrays. Refusals are logged once per run of refusals
        ' through SystemErrorsSecurityWriteTags. The first refusal adds the tag and logs it with a
        ' stack frame, later refusals log nothing, and the next allowed write removes the tag and
        ' logs "Write Allowed". Values must be at least as long as Tags.
        Try
            If Tags Is Nothing Then Exit Sub
            Dim SecuritySet As Boolean = Securities.Ready
            If m_EnableAll And SecuritySet Then
                ' RESTLogString is passed ByVal, so the header prepended here changes only the
                ' local copy sent to LogTransaction. In this EnableAll path it is logged whenever
                ' it is non-empty, without checking m_LogTransactionsRESTAPI.
                If RESTLogString <> "" Then
                    RESTLogString = "REST API taglists/set:" & vbCrLf & " All tags allowed to write with Enable All" & vbCrLf & RESTLogString
                    LogTransaction(RESTLogString)
                End If
                ' Even when every write is allowed, tags still marked as refused are removed from
                ' SystemErrorsSecurityWriteTags and logged as allowed. This closes their run of
                ' refusals.
                SyncLock SystemErrorsSecurityWriteTags
                    If SystemErrorsSecurityWriteTags.Count > 0 Then
                        For Each TagName As String In Tags
                            If TagName <> "" AndAlso SystemErrorsSecurityWriteTags.ContainsKey(TagName) Then
                                SystemErrorsSecurityWriteTags.Remove(TagName)
                                LogSystemError(0, False, "Security", "Write", TagName, 1, "Write Allowed", False, False, "")
                            End If
                        Next
                    End If
                End SyncLock
                Exit Sub
            End If
            Dim localTags As New List(Of String)
            Dim localValues As New List(Of Object)
            Dim AllowWrite As Boolean
            Dim strCause As String
            ' Five locks are taken in a fixed order: the four write tables, then
            ' SystemErrorsSecurityWriteTags. CheckWriteTagsWithGuids and CheckWriteTagsWithResults
            ' use the same order, and the other variants take only the first four in this order.
            SyncLock WriteTagsIncludeHashtable        'here is for enabled
                SyncLock WriteTagsDisableHashtable        'here is for disabled
                    SyncLock WriteTagsThatStartWithIncludeHashtable        'here is for enabled
                        SyncLock WriteTagsThatStartWithDisableHashtable        'here is for disabled
                            SyncLock SystemErrorsSecurityWriteTags
                                For i As Integer = 0 To Tags.GetLength(0) - 1
                                    'check security of tag
                                    AllowWrite = False 'default
                                    ' strCause starts as "Unknown" and is overwritten by whichever
                                    ' branch refuses, so the log names the rule that decided. In
                                    ' include mode it becomes "Disable All Tags" before any
                                    ' lookup, and that is the cause reported when nothing matches.
                                    strCause = "Unknown"
                                    ' A Nothing element makes TagName.ToUpper throw. That lands in
                                    ' the Catch, which leaves both arrays empty and drops the
                                    ' whole batch.
                                    Dim TagName As String = Tags(i)
                                    If m_WriteTagsDisableAll Then
                                        strCause = "Disable All Tags"
                                        If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then
                                            If SecuritySet Then
                                                AllowWrite = True
                                            Else
                                                strCause = "Security not setup"
                                            End If
                                        Else
                                            ' Every include prefix is tested, with no early exit.
                                            ' While security is not ready a match only changes
                                            ' strCause, so the tag stays refused.
                                            For Each IncludeTagPath As String In WriteTagsThatStartWithIncludeHashtable.Values
                                                If TagName.StartsWith(IncludeTagPath) Then 'Yes it starts with the tag path
                                                    If SecuritySet Then
                                                        AllowWrite = True
                                                    Else
                                                        strCause = "Security not setup"
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Else
                                        If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then
                                            strCause = "Tag Path Disabled"
                                            AllowWrite = False
                                        Else
                                            Dim StartsWithDisabledTagPath As Boolean = False
                                            ' The prefix deny scan stops at the first hit. The
                                            ' cause text records whether an exact entry or a
                                            ' prefix refused the tag.
                                            For Each DisableTagPath As String In WriteTagsThatStartWithDisableHashtable.Values
                                                If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                    StartsWithDisabledTagPath = True
                                                    Exit For
                                                End If
                                            Next
                                            If StartsWithDisabledTagPath Then
                                                strCause = "Tag Path Starts With Disabled"
                                                AllowWrite = False
                                            ElseIf SecuritySet Then
                                                AllowWrite = True
                                            Else
                                                strCause = "Security not setup"
                                                AllowWrite = False
                                            End If
                                        End If
                                    End If
                                    ' An allowed tag and its value are appended to the output
                                    ' lists at the same time, so the output pairs stay aligned
                                    ' with each other.
                                    If AllowWrite Then
                                        If SystemErrorsSecurityWriteTags.Count > 0 Then
                                            If Tags(i) <> "" AndAlso SystemErrorsSecurityWriteTags.ContainsKey(Tags(i)) Then
                                                SystemErrorsSecurityWriteTags.Remove(Tags(i))
                                                LogSystemError(0, False, "Security", "Write", Tags(i), 1, "Write Allowed", False, False, "")
                                            End If
                                        End If
                                        localTags.Add(Tags(i))
                                        localValues.Add(Values(i))
                                    Else
                                        ' Tags with empty names are dropped from the output
                                        ' silently: no log line and no refusal entry.
                                        If Tags(i) <> "" Then
                                            ' The REST transaction text gains one line per refused
                                            ' tag, but only when m_LogTransactionsRESTAPI is set
                                            ' and the caller supplied a non-empty log string.
                                            If m_LogTransactionsRESTAPI AndAlso RESTLogString <> "" Then
                                                RESTLogString &= vbCrLf & "  Write Denied to Tag " & Tags(i) & " from User " & SecUserName & " in Security Group " & m_GroupName & " caused by " & strCause & localDefaultCause
                                            End If
                                            ' Only the first refusal of a tag is logged; while the
                                            ' tag stays in SystemErrorsSecurityWriteTags, repeated
                                            ' refusals are silent. localDefaultCause is appended
                                            ' straight after strCause with no separator added.
                                            If Not SystemErrorsSecurityWriteTags.ContainsKey(Tags(i)) Then
                                                SystemErrorsSecurityWriteTags.Add(Tags(i), Tags(i))
                                                LogSystemErrorWithStack(0, True, "Security", "Write", Tags(i), 1, "Write Denied to User " & SecUserName & " in Security Group " & m_GroupName & " caused by " & strCause & localDefaultCause, False, False, "", New StackFrame(0, True))
                                            End If
                                        End If
                                    End If
                                Next
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            ' The ByRef arguments are replaced, not trimmed in place. The caller's variables now
            ' point at new arrays whose length is the number of allowed tags.
            Tags = localTags.ToArray()
            Values = localValues.ToArray
            If m_LogTransactionsRESTAPI AndAlso RESTLogString <> "" Then
                RESTLogString = "REST API taglists/set:" & vbCrLf & RESTLogString
                LogTransaction(RESTLogString)
            End If
        Catch ex As Exception
            ' On any exception both arrays become empty, so nothing from this batch gets written.
            If m_LogErrors Then LogError("ClassSecurity: CheckWriteTags: Main Exception: " & ex.Message) 'Check Write Tags
            Tags = New String() {}
            Values = New Object() {}
        End Try
    End Sub

    ''' <summary>
    ''' Takes a tag and value then checks the security against the tag
    ''' </summary>
    ''' <param name="Tags"></param>
    ''' <param name="Values"></param>
    ''' <remarks>REST Write Tag and Write Tag call this function, and uses the result to write the tag.</remarks>
    Friend Sub CheckWriteTagsWithGuids(SecUserName As String, localDefaultCause As String, ByRef Tags As String(), ByRef Values As Object(), ByRef OPCUAWriteDatas() As ClassOPCUAWriteData)
        ' Applies the same filtering and refusal logging as CheckWriteTags, with a third parallel
        ' array of ClassOPCUAWriteData. A refused tag that carries write data has its OPC UA write
        ' completed with BadSecurityChecksFailed when okToUse is set. Its result is also marked
        ' BadResultEnum.Security through SetWriteTagsResult. This variant builds no REST
        ' transaction text.
        Try
            If Tags Is Nothing Then Exit Sub
            Dim SecuritySet As Boolean = Securities.Ready
            ' In the EnableAll path all three arrays are left exactly as they were passed in.
            If m_EnableAll And SecuritySet Then
                SyncLock SystemErrorsSecurityWriteTags
                    If SystemErrorsSecurityWriteTags.Count > 0 Then
                        For Each TagName As String In Tags
                            If TagName <> "" AndAlso SystemErrorsSecurityWriteTags.ContainsKey(TagName) Then
                                SystemErrorsSecurityWriteTags.Remove(TagName)
                                LogSystemError(0, False, "Security", "Write", TagName, 1, "Write Allowed", False, False, "")
                            End If
                        Next
                    End If
                End SyncLock
                Exit Sub
            End If
            Dim localTags As New List(Of String)
            Dim localValues As New List(Of Object)
            Dim localOPCUAWriteDatas As New List(Of ClassOPCUAWriteData)
            Dim AllowWrite As Boolean
            Dim strCause As String
            SyncLock WriteTagsIncludeHashtable        'here is for enabled
                SyncLock WriteTagsDisableHashtable        'here is for disabled
                    SyncLock WriteTagsThatStartWithIncludeHashtable        'here is for enabled
                        SyncLock WriteTagsThatStartWithDisableHashtable        'here is for disabled
                            SyncLock SystemErrorsSecurityWriteTags
                                For i As Integer = 0 To Tags.GetLength(0) - 1
                                    'check security of tag
                                    AllowWrite = False 'default
                                    strCause = "Unknown"
                                    Dim TagName As String = Tags(i)
                                    ' The write rules are the same as in CheckWriteTags and
                                    ' IsOKToWrite. Any change to them has to be repeated in each
                                    ' copy for all write paths to keep agreeing.
                                    If m_WriteTagsDisableAll Then
                                        strCause = "Disable All Tags"
                                        If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then
                                            If SecuritySet Then
                                                AllowWrite = True
                                            Else
                                                strCause = "Security not setup"
                                            End If
                                        Else
                                            For Each IncludeTagPath As String In WriteTagsThatStartWithIncludeHashtable.Values
                                                If TagName.StartsWith(IncludeTagPath) Then 'Yes it starts with the tag path
                                                    If SecuritySet Then
                                                        AllowWrite = True
                                                    Else
                                                        strCause = "Security not setup"
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Else
                                        If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then
                                            strCause = "Tag Path Disabled"
                                            AllowWrite = False
                                        Else
                                            Dim StartsWithDisabledTagPath As Boolean = False
                                            For Each DisableTagPath As String In WriteTagsThatStartWithDisableHashtable.Values
                                                If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                    StartsWithDisabledTagPath = True
                                                    Exit For
                                                End If
                                            Next
                                            If StartsWithDisabledTagPath Then
                                                strCause = "Tag Path Starts With Disabled"
                                                AllowWrite = False
                                            ElseIf SecuritySet Then
                                                AllowWrite = True
                                            Else
                                                strCause = "Security not setup"
                                            End If
                                        End If
                                    End If
                                    If AllowWrite Then
                                        If SystemErrorsSecurityWriteTags.Count > 0 Then
                                            If Tags(i) <> "" AndAlso SystemErrorsSecurityWriteTags.ContainsKey(Tags(i)) Then
                                                SystemErrorsSecurityWriteTags.Remove(Tags(i))
                                                LogSystemError(0, False, "Security", "Write", Tags(i), 1, "Write Allowed", False, False, "")
                                            End If
                                        End If
                                        localTags.Add(Tags(i))
                                        localValues.Add(Values(i))
                                        ' OPCUAWriteDatas(i) is read for every allowed tag, so
                                        ' that array must be at least as long as Tags.
                                        localOPCUAWriteDatas.Add(OPCUAWriteDatas(i))
                                    Else
                                        ' A Nothing entry means there is no pending OPC UA
                                        ' operation for this tag, so neither the completion
                                        ' callback nor SetWriteTagsResult runs for it.
                                        If OPCUAWriteDatas(i) IsNot Nothing Then
                                            Dim writeDataI As ClassOPCUAWriteData = OPCUAWriteDatas(i)
                                            ' Exceptions from the completion callback are
                                            ' swallowed, so one failing handle cannot stop the
                                            ' batch, and SetWriteTagsResult still runs afterwards.
                                            Try
                                                If writeDataI.okToUse Then
                                                    ' Casts the stored transaction to TransactionHandle
                                                    ' and invokes its Callback as a
                                                    ' WriteCompleteEventHandler. The arguments are the
                                                    ' operation handle, the handle's CallbackData,
                                                    ' BadSecurityChecksFailed and False.
                                                    CType(CType(writeDataI.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(writeDataI.operationHandle, CType(writeDataI.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadSecurityChecksFailed, False)
                                                End If
                                            Catch
                                            End Try
                                            ' Records the refusal with the GUID and index carried
                                            ' inside the write data itself, passing its
                                            ' UseWriteTagsResult flag through.
                                            SetWriteTagsResult(writeDataI.UseWriteTagsResult, writeDataI.writeTagsGuid, writeDataI.writeTagsIndex, ClassWriteTagsResults.BadResultEnum.Security)
                                        End If
                                        If Tags(i) <> "" Then
                                            If Not SystemErrorsSecurityWriteTags.ContainsKey(Tags(i)) Then
                                                SystemErrorsSecurityWriteTags.Add(Tags(i), Tags(i))
                                                LogSystemErrorWithStack(0, True, "Security", "Write", Tags(i), 1, "Write Denied to User " & SecUserName & " in Security Group " & m_GroupName & " caused by " & strCause & localDefaultCause, False, False, "", New StackFrame(0, True))
                                            End If
                                        End If
                                    End If
                                Next
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            Tags = localTags.ToArray()
            Values = localValues.ToArray
            OPCUAWriteDatas = localOPCUAWriteDatas.ToArray
        Catch ex As Exception
            ' Only Tags is replaced on error. Values and OPCUAWriteDatas keep their earlier
            ' contents.
            If m_LogErrors Then LogError("ClassSecurity: CheckWriteTagsWithGuids: Main Exception: " & ex.Message) 'Check Write Tags
            Tags = New String() {}
        End Try
    End Sub

    ''' <summary>
    ''' Takes a tag and value then checks the security against the tag
    ''' </summary>
    ''' <param name="Tags"></param>
    ''' <param name="Values"></param>
    ''' <remarks>REST Write Tag and Write Tag call this function, and uses the result to write the tag.</remarks>
    Friend Sub CheckWriteTagsWithResults(SecUserName As String, localDefaultCause As String, ByRef Tags As String(), ByRef Values As Object(), ByRef IndexesToWrite() As Integer, writeTagsGuid As String)
        ' Applies the same filtering as CheckWriteTags to a request tracked by writeTagsGuid.
        ' IndexesToWrite receives the original positions of the allowed tags. Every refused
        ' position, including empty names, is marked BadResultEnum.Security. For example, Tags
        ' {"A","B","C"} with B refused gives Tags {"A","C"}, IndexesToWrite {0,2} and a Security
        ' result at index 1.
        Try
            If Tags Is Nothing Then Exit Sub
            Dim SecuritySet As Boolean = Securities.Ready
            ' In the EnableAll path IndexesToWrite is not assigned, so it keeps whatever the
            ' caller passed in.
            If m_EnableAll And SecuritySet Then
                SyncLock SystemErrorsSecurityWriteTags
                    If SystemErrorsSecurityWriteTags.Count > 0 Then
                        For Each TagName As String In Tags
                            If TagName <> "" AndAlso SystemErrorsSecurityWriteTags.ContainsKey(TagName) Then
                                SystemErrorsSecurityWriteTags.Remove(TagName)
                                LogSystemError(0, False, "Security", "Write", TagName, 1, "Write Allowed", False, False, "")
                            End If
                        Next
                    End If
                End SyncLock
                Exit Sub
            End If
            Dim localTags As New List(Of String)
            Dim localValues As New List(Of Object)
            Dim KeepIndexes As New List(Of Integer)
            Dim AllowWrite As Boolean
            Dim strCause As String
            SyncLock WriteTagsIncludeHashtable        'here is for enabled
                SyncLock WriteTagsDisableHashtable        'here is for disabled
                    SyncLock WriteTagsThatStartWithIncludeHashtable        'here is for enabled
                        SyncLock WriteTagsThatStartWithDisableHashtable        'here is for disabled
                            SyncLock SystemErrorsSecurityWriteTags
                                For i As Integer = 0 To Tags.GetLength(0) - 1
                                    'check security of tag
                                    AllowWrite = False 'default
                                    strCause = "Unknown"
                                    Dim TagName As String = Tags(i)
                                    If m_WriteTagsDisableAll Then
                                        strCause = "Disable All Tags"
                                        If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then
                                            If SecuritySet Then
                                                AllowWrite = True
                                            Else
                                                strCause = "Security not setup"
                                            End If
                                        Else
                                            For Each IncludeTagPath As String In WriteTagsThatStartWithIncludeHashtable.Values
                                                If TagName.StartsWith(IncludeTagPath) Then 'Yes it starts with the tag path
                                                    If SecuritySet Then
                                                        AllowWrite = True
                                                    Else
                                                        strCause = "Security not setup"
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Else
                                        If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then
                                            strCause = "Tag Path Disabled"
                                            AllowWrite = False
                                        Else
                                            Dim StartsWithDisabledTagPath As Boolean = False
                                            For Each DisableTagPath As String In WriteTagsThatStartWithDisableHashtable.Values
                                                If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                    StartsWithDisabledTagPath = True
                                                    Exit For
                                                End If
                                            Next
                                            If StartsWithDisabledTagPath Then
                                                strCause = "Tag Path Starts With Disabled"
                                                AllowWrite = False
                                            ElseIf SecuritySet Then
                                                AllowWrite = True
                                            Else
                                                strCause = "Security not setup"
                                            End If
                                        End If
                                    End If
                                    If AllowWrite Then
                                        If SystemErrorsSecurityWriteTags.Count > 0 Then
                                            If Tags(i) <> "" AndAlso SystemErrorsSecurityWriteTags.ContainsKey(Tags(i)) Then
                                                SystemErrorsSecurityWriteTags.Remove(Tags(i))
                                                LogSystemError(0, False, "Security", "Write", Tags(i), 1, "Write Allowed", False, False, "")
                                            End If
                                        End If
                                        localTags.Add(Tags(i))
                                        localValues.Add(Values(i))
                                        ' Recording i maps each element of the shortened arrays
                                        ' back to its original position in the caller's request.
                                        KeepIndexes.Add(i)
                                    Else
                                        ' A result is reported for every refused index. The
                                        ' system-error log below skips empty names and repeated
                                        ' refusals.
                                        SetWriteTagsResult(True, writeTagsGuid, i, ClassWriteTagsResults.BadResultEnum.Security)
                                        If Tags(i) <> "" Then
                                            If Not SystemErrorsSecurityWriteTags.ContainsKey(Tags(i)) Then
                                                SystemErrorsSecurityWriteTags.Add(Tags(i), Tags(i))
                                                LogSystemErrorWithStack(0, True, "Security", "Write", Tags(i), 1, "Write Denied to User " & SecUserName & " in Security Group " & m_GroupName & " caused by " & strCause & localDefaultCause, False, False, "", New StackFrame(0, True))
                                            End If
                                        End If
                                    End If
                                Next
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            Tags = localTags.ToArray()
            Values = localValues.ToArray
            IndexesToWrite = KeepIndexes.ToArray
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: CheckWriteTagsWithResults: Main Exception: " & ex.Message) 'Check Write Tags
            Tags = New String() {}
        End Try
    End Sub

    ''' <summary>
    ''' Filters Tags, Values and TimeStamps together for a request tracked by writeTagsGuid. It
    ''' returns the original positions of the kept tags in IndexesToWrite and marks each refused
    ''' index as a Security result. It applies the same allow rules as the other write checks but
    ''' records no causes and logs no refusals. Allowed tags still clear their refusal entries and
    ''' log "Write Allowed".
    ''' </summary>
    Friend Sub CheckWriteTagsWithResultsWithTimeStamps(ByRef Tags As String(), ByRef Values As Object(), ByRef TimeStamps() As DateTime, ByRef IndexesToWrite() As Integer, writeTagsGuid As String)
        Try
            If Tags Is Nothing Then Exit Sub
            Dim SecuritySet As Boolean = Securities.Ready
            ' As in CheckWriteTagsWithResults, the EnableAll path leaves all four ByRef arrays as
            ' they were passed in.
            If m_EnableAll And SecuritySet Then
                SyncLock SystemErrorsSecurityWriteTags
                    If SystemErrorsSecurityWriteTags.Count > 0 Then
                        For Each TagName As String In Tags
                            If TagName <> "" AndAlso SystemErrorsSecurityWriteTags.ContainsKey(TagName) Then
                                SystemErrorsSecurityWriteTags.Remove(TagName)
                                LogSystemError(0, False, "Security", "Write", TagName, 1, "Write Allowed", False, False, "")
                            End If
                        Next
                    End If
                End SyncLock
                Exit Sub
            End If
            Dim localTags As New List(Of String)
            Dim localValues As New List(Of Object)
            Dim localTimeStamps As New List(Of DateTime)
            Dim KeepIndexes As New List(Of Integer)
            Dim AllowWrite As Boolean
            SyncLock WriteTagsIncludeHashtable        'here is for enabled
                SyncLock WriteTagsDisableHashtable        'here is for disabled
                    SyncLock WriteTagsThatStartWithIncludeHashtable        'here is for enabled
                        SyncLock WriteTagsThatStartWithDisableHashtable        'here is for disabled
                            For i As Integer = 0 To Tags.GetLength(0) - 1
                                'check security of tag
                                AllowWrite = False 'default
                                Dim TagName As String = Tags(i)
                                If m_WriteTagsDisableAll Then
                                    If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then
                                        If SecuritySet Then AllowWrite = True
                                    Else
                                        For Each IncludeTagPath As String In WriteTagsThatStartWithIncludeHashtable.Values
                                            If TagName.StartsWith(IncludeTagPath) Then 'Yes it starts with the tag path
                                                If SecuritySet Then
                                                    AllowWrite = True
                                                End If
                                            End If
                                        Next
                                    End If
                                Else
                                    If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then
                                        AllowWrite = False
                                    Else
                                        Dim StartsWithDisabledTagPath As Boolean = False
                                        ' This prefix scan has no early exit and tests every deny
                                        ' prefix; the outcome is the same as stopping at the first
                                        ' match.
                                        For Each DisableTagPath As String In WriteTagsThatStartWithDisableHashtable.Values
                                            If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                StartsWithDisabledTagPath = True
                                            End If
                                        Next
                                        If StartsWithDisabledTagPath Then
                                            AllowWrite = False
                                        ElseIf SecuritySet Then
                                            AllowWrite = True
                                        End If
                                    End If
                                End If
                                If AllowWrite Then
                                    If SystemErrorsSecurityWriteTags.Count > 0 Then
                                        If Tags(i) <> "" AndAlso SystemErrorsSecurityWriteTags.ContainsKey(Tags(i)) Then
                                            SystemErrorsSecurityWriteTags.Remove(Tags(i))
                                            LogSystemError(0, False, "Security", "Write", Tags(i), 1, "Write Allowed", False, False, "")
                                        End If
                                    End If
                                    localTags.Add(Tags(i))
                                    localValues.Add(Values(i))
                                    ' TimeStamps(i) is read at the same index, so TimeStamps must
                                    ' be at least as long as Tags.
                                    localTimeStamps.Add(TimeStamps(i))
                                    KeepIndexes.Add(i)
                                Else
                                    SetWriteTagsResult(True, writeTagsGuid, i, ClassWriteTagsResults.BadResultEnum.Security)
                                End If
                            Next
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            Tags = localTags.ToArray()
            Values = localValues.ToArray
            TimeStamps = localTimeStamps.ToArray
            IndexesToWrite = KeepIndexes.ToArray
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: CheckWriteTagsWithTimeStamps: Main Exception: " & ex.Message) 'Check Write Tags
            ' Only Tags is reset on error. Values, TimeStamps and IndexesToWrite keep their
            ' earlier contents.
            Tags = New String() {}
        End Try
    End Sub

    ''' <summary>
    ''' The quietest write filter: same allow rules and three parallel arrays filtered together, but
    ''' no logging, no result reporting and no refusal bookkeeping.
    ''' </summary>
    Friend Sub CheckWriteTagsWithTimeStamps(ByRef Tags As String(), ByRef Values As Object(), ByRef TimeStamps() As DateTime)
        Try
            If Tags Is Nothing Then Exit Sub
            Dim SecuritySet As Boolean = Securities.Ready
            ' With EnableAll set and security ready, all three arrays are returned unchanged.
            If m_EnableAll And SecuritySet Then Exit Sub
            Dim localTags As New List(Of String)
            Dim localValues As New List(Of Object)
            Dim localTimeStamps As New List(Of DateTime)
            Dim AllowWrite As Boolean
            SyncLock WriteTagsIncludeHashtable        'here is for enabled
                SyncLock WriteTagsDisableHashtable        'here is for disabled
                    SyncLock WriteTagsThatStartWithIncludeHashtable        'here is for enabled
                        SyncLock WriteTagsThatStartWithDisableHashtable        'here is for disabled
                            For i As Integer = 0 To Tags.GetLength(0) - 1
                                'check security of tag
                                AllowWrite = False 'default
                                Dim TagName As String = Tags(i)
                                If m_WriteTagsDisableAll Then
                                    If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then
                                        If SecuritySet Then AllowWrite = True
                                    Else
                                        For Each IncludeTagPath As String In WriteTagsThatStartWithIncludeHashtable.Values
                                            If TagName.StartsWith(IncludeTagPath) Then 'Yes it starts with the tag path
                                                If SecuritySet Then
                                                    AllowWrite = True
                                                End If
                                            End If
                                        Next
                                    End If
                                Else
                                    If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then
                                        AllowWrite = False
                                    Else
                                        Dim StartsWithDisabledTagPath As Boolean = False
                                        For Each DisableTagPath As String In WriteTagsThatStartWithDisableHashtable.Values
                                            If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                StartsWithDisabledTagPath = True
                                            End If
                                        Next
                                        If StartsWithDisabledTagPath Then
                                            AllowWrite = False
                                        ElseIf SecuritySet Then
                                            AllowWrite = True
                                        End If
                                    End If
                                End If
                                ' A refused tag simply disappears from all three outputs, and
                                ' nothing tells the caller which positions were dropped.
                                If AllowWrite Then
                                    localTags.Add(Tags(i))
                                    localValues.Add(Values(i))
                                    localTimeStamps.Add(TimeStamps(i))
                                End If
                            Next
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            Tags = localTags.ToArray()
            Values = localValues.ToArray
            TimeStamps = localTimeStamps.ToArray
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: CheckWriteTagsWithTimeStamps: Main Exception: " & ex.Message) 'Check Write Tags
            Tags = New String() {}
        End Try
    End Sub

    ''' <summary>
    ''' Same as CheckWriteTagsWithTimeStamps, except that the timestamps arrive as strings;
    ''' TimeStampValues is filtered in step with Tags and Values.
    ''' </summary>
    Friend Sub CheckWriteTagsWithTimeStampValues(ByRef Tags As String(), ByRef Values As Object(), ByRef TimeStampValues() As String)
        Try
            If Tags Is Nothing Then Exit Sub
            Dim SecuritySet As Boolean = Securities.Ready
            If m_EnableAll And SecuritySet Then Exit Sub
            Dim localTags As New List(Of String)
            Dim localValues As New List(Of Object)
            Dim localTimeStampValues As New List(Of String)
            Dim AllowWrite As Boolean
            SyncLock WriteTagsIncludeHashtable        'here is for enabled
                SyncLock WriteTagsDisableHashtable        'here is for disabled
                    SyncLock WriteTagsThatStartWithIncludeHashtable        'here is for enabled
                        SyncLock WriteTagsThatStartWithDisableHashtable        'here is for disabled
                            For i As Integer = 0 To Tags.GetLength(0) - 1
                                'check security of tag
                                AllowWrite = False 'default
                                Dim TagName As String = Tags(i)
                                If m_WriteTagsDisableAll Then
                                    If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then
                                        If SecuritySet Then AllowWrite = True
                                    Else
                                        For Each IncludeTagPath As String In WriteTagsThatStartWithIncludeHashtable.Values
                                            If TagName.StartsWith(IncludeTagPath) Then 'Yes it starts with the tag path
                                                If SecuritySet Then
                                                    AllowWrite = True
                                                End If
                                            End If
                                        Next
                                    End If
                                Else
                                    If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then
                                        AllowWrite = False
                                    Else
                                        Dim StartsWithDisabledTagPath As Boolean = False
                                        For Each DisableTagPath As String In WriteTagsThatStartWithDisableHashtable.Values
                                            If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                StartsWithDisabledTagPath = True
                                            End If
                                        Next
                                        If StartsWithDisabledTagPath Then
                                            AllowWrite = False
                                        ElseIf SecuritySet Then
                                            AllowWrite = True
                                        End If
                                    End If
                                End If
                                If AllowWrite Then
                                    localTags.Add(Tags(i))
                                    localValues.Add(Values(i))
                                    ' TimeStampValues is indexed like Tags, so it must be at least
                                    ' as long as Tags even when some entries are empty.
                                    localTimeStampValues.Add(TimeStampValues(i))
                                End If
                            Next
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            Tags = localTags.ToArray()
            Values = localValues.ToArray
            TimeStampValues = localTimeStampValues.ToArray
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: CheckWriteTagsWithTimeStampValues: Main Exception: " & ex.Message) 'Check Write Tags
            Tags = New String() {}
        End Try
    End Sub

    ''' <summary>
    ''' Filters eight parallel arrays together under the usual write rules. Every array other than
    ''' Tags is read at the same index i, so each must be at least as long as Tags. After the call
    ''' all eight have the allowed count. There is no logging or result reporting.
    ''' </summary>
    Friend Sub CheckWriteTagsWithEventData(ByRef Tags As String(), ByRef Values As Object(), ByRef IncludeTimeStamps() As Boolean, ByRef TimeStampValues() As String, ByRef IncludeEventData() As Boolean, ByRef EventDescriptions() As String, ByRef EventPriorities() As Integer, ByRef EventGroups() As String)
        Try
            If Tags Is Nothing Then Exit Sub
            Dim SecuritySet As Boolean = Securities.Ready
            If m_EnableAll And SecuritySet Then Exit Sub
            Dim localTags As New List(Of String)
            Dim localValues As New List(Of Object)
            Dim localIncludeTimeStamps As New List(Of Boolean)
            Dim localTimeStampValues As New List(Of String)
            Dim localIncludeEventData As New List(Of Boolean)
            Dim localEventDescriptions As New List(Of String)
            Dim localEventPriorities As New List(Of Integer)
            Dim localEventGroups As New List(Of String)
            Dim AllowWrite As Boolean
            SyncLock WriteTagsIncludeHashtable        'here is for enabled
                SyncLock WriteTagsDisableHashtable        'here is for disabled
                    SyncLock WriteTagsThatStartWithIncludeHashtable        'here is for enabled
                        SyncLock WriteTagsThatStartWithDisableHashtable        'here is for disabled
                            For i As Integer = 0 To Tags.GetLength(0) - 1
                                'check security of tag
                                AllowWrite = False 'default
                                Dim TagName As String = Tags(i)
                                If m_WriteTagsDisableAll Then
                                    If WriteTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then
                                        If SecuritySet Then AllowWrite = True
                                    Else
                                        For Each IncludeTagPath As String In WriteTagsThatStartWithIncludeHashtable.Values
                                            If TagName.StartsWith(IncludeTagPath) Then 'Yes it starts with the tag path
                                                If SecuritySet Then
                                                    AllowWrite = True
                                                End If
                                            End If
                                        Next
                                    End If
                                Else
                                    If WriteTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then
                                        AllowWrite = False
                                    Else
                                        Dim StartsWithDisabledTagPath As Boolean = False
                                        For Each DisableTagPath As String In WriteTagsThatStartWithDisableHashtable.Values
                                            If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                StartsWithDisabledTagPath = True
                                            End If
                                        Next
                                        If StartsWithDisabledTagPath Then
                                            AllowWrite = False
                                        ElseIf SecuritySet Then
                                            AllowWrite = True
                                        End If
                                    End If
                                End If
                                ' One allowed index copies its entry from each of the eight
                                ' arrays, so every output array grows by one and they stay aligned
                                ' with each other.
                                If AllowWrite Then
                                    localTags.Add(Tags(i))
                                    localValues.Add(Values(i))
                                    localIncludeTimeStamps.Add(IncludeTimeStamps(i))
                                    localTimeStampValues.Add(TimeStampValues(i))
                                    localIncludeEventData.Add(IncludeEventData(i))
                                    localEventDescriptions.Add(EventDescriptions(i))
                                    localEventPriorities.Add(EventPriorities(i))
                                    localEventGroups.Add(EventGroups(i))
                                End If
                            Next
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            Tags = localTags.ToArray()
            Values = localValues.ToArray
            IncludeTimeStamps = localIncludeTimeStamps.ToArray
            TimeStampValues = localTimeStampValues.ToArray
            IncludeEventData = localIncludeEventData.ToArray
            EventDescriptions = localEventDescriptions.ToArray
            EventPriorities = localEventPriorities.ToArray
            EventGroups = localEventGroups.ToArray
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: CheckWriteTagsWithEventData: Main Exception: " & ex.Message) 'Check Write Tags
            ' Only Tags is emptied on error; the seven other arrays keep their previous contents.
            Tags = New String() {}
        End Try
    End Sub

#End Region 'Write Security

#Region "Tag Trend Real Time Security"
    ''' <summary>
    ''' Disable all tags and pop the hashtable and/or checklist box(TrendRealTime)
    ''' </summary>
    Friend Property TrendRealTimeDisableAll As Boolean
        Get
            Return m_TrendRealTimeDisableAll
        End Get
        Set(value As Boolean)
            Dim KillClients As Boolean = False
            If value <> m_TrendRealTimeDisableAll Then KillClients = True
            ' Plain store: no clients are queued and ReadAccessChanged is not called, so a change
            ' applies from the next trend check.
            m_TrendRealTimeDisableAll = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set trend tag names that appear in the tags include hash table(TrendRealTime)
    ''' </summary>
    Friend Property TrendRealTimeIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TrendRealTimeIncludeListAL As New List(Of String)
            SyncLock TrendRealTimeIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In TrendRealTimeIncludeHashtable.Values
                    TrendRealTimeIncludeListAL.Add(TagName)
                Next
            End SyncLock
            If TrendRealTimeIncludeListAL.Count > 0 Then TrendRealTimeIncludeListAL.Sort()
            Return TrendRealTimeIncludeListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock TrendRealTimeIncludeHashtable
                ' Clear-and-refill with upper-case keys. Names differing only in case keep the
                ' first spelling, and a Nothing array empties the table.
                TrendRealTimeIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If TrendRealTimeIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then TrendRealTimeIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set trend tag group paths that appear in the tag group disable hash table(TrendRealTime)
    ''' </summary>
    Friend Property TrendRealTimeDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TrendRealTimeDisableListAL As New List(Of String)
            SyncLock TrendRealTimeDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In TrendRealTimeDisableHashtable.Values
                    TrendRealTimeDisableListAL.Add(TagName)
                Next
            End SyncLock
            If TrendRealTimeDisableListAL.Count > 0 Then TrendRealTimeDisableListAL.Sort()
            Return TrendRealTimeDisableListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock TrendRealTimeDisableHashtable
                TrendRealTimeDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If TrendRealTimeDisableHashtable.ContainsKey(TagName.ToUpper) = False Then TrendRealTimeDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get the number of tags that are in the trend disable hashtable(TrendRealTime)
    ''' </summary>
    Friend Function TrendRealTimeDisableListCount() As Integer
        SyncLock TrendRealTimeDisableHashtable
            Return TrendRealTimeDisableHashtable.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Check if this tag path is allowed to be trend realtime
    ''' </summary>
    Friend Function IsOKToTrendRealTime(TagName As String) As Boolean
        ' Checks only the trend tables, by exact name. It does not apply the read rules that
        ' CheckTrendRealTimeTags adds, so a tag can pass here and still be blanked by the batch
        ' check.
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        If m_TrendRealTimeDisableAll Then
            SyncLock TrendRealTimeIncludeHashtable
                If TrendRealTimeIncludeHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                    Return True
                End If
            End SyncLock
            Return False
        Else
            SyncLock TrendRealTimeDisableHashtable
                If TrendRealTimeDisableHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                    Return False
                End If
            End SyncLock
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks a list of tags that are about to be Trended realtime then it disables all the tags that are not allowed to be read by setting those tag names to ""
    ''' and returns the array back to you.
    ''' </summary>
    ''' <param name="Tags">This is an array of tags that the client wants to Trend</param>
    ''' <returns>Tags that are allowed to be read will remain the same.  Tags that are not allowed to be trend realtime will be set to ""</returns>
    ''' <remarks>Tag Builders use this in TransferClassGUIDRTValues.vb</remarks>
    Friend Function CheckTrendRealTimeTags(Tags() As String) As String()
        ' Blanks, in place, each tag that fails either the real-time trend tables (exact names
        ' only) or the read rules, and returns the same array. For example, with trend mode open
        ' and read mode DisableAll with include prefix "Tank", "Tank1.Level" passes both stages.
        ' "Pump1.Speed" passes the trend stage but is blanked by the read stage. The method
        ' returns Nothing when Tags is Nothing or anything throws, including the ToUpper call on a
        ' Nothing element.
        Try
            If Tags Is Nothing Then Return Nothing
            Dim SecuritySet As Boolean = Securities.Ready
            If m_EnableAll And SecuritySet Then Return Tags
            Dim i As Integer
            Dim TagName As String
            Dim AllowTrendRealTime As Boolean
            'First lets see if we are including or disabling all the tags first
            SyncLock TrendRealTimeIncludeHashtable        'here is for enabled
                ' The trend tables are locked first, then the four read tables in CheckReadTags'
                ' order, so both methods take the shared read locks in one consistent sequence.
                SyncLock TrendRealTimeDisableHashtable        'here is for disabled
                    SyncLock ReadTagsIncludeHashtable        'here is for enabled
                        SyncLock ReadTagsDisableHashtable        'here is for disabled
                            SyncLock ReadTagsThatStartWithIncludeHashtable        'here is for enabled
                                SyncLock ReadTagsThatStartWithDisableHashtable        'here is for disabled
                                    For i = 0 To Tags.GetLength(0) - 1
                                        AllowTrendRealTime = False 'default
                                        TagName = Tags(i)
                                        ' Stage one is trend mode: exact names only, no prefix
                                        ' tables and no ".VALUE" variant.
                                        If m_TrendRealTimeDisableAll Then
                                            If TrendRealTimeIncludeHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                                                If SecuritySet Then AllowTrendRealTime = True
                                            Else
                                                'The tag was not included individually so return nothing
                                                AllowTrendRealTime = False
                                            End If
                                        Else
                                            If TrendRealTimeDisableHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                                                AllowTrendRealTime = False
                                            Else
                                                If SecuritySet Then AllowTrendRealTime = True
                                            End If
                                        End If
                                        'Now lets see if we are disabling all this tags second
                                        If AllowTrendRealTime Then
                                            ' Stage two repeats CheckReadTags' rules but without
                                            ' the ".VALUE" variant and without the local-tag
                                            ' bypass. A requested name must therefore match the
                                            ' read tables as requested, apart from case.
                                            If m_ReadTagsDisableAll Then
                                                If ReadTagsIncludeHashtable.ContainsKey(TagName.ToUpper) Then
                                                    'We found the tag path so continue
                                                    If SecuritySet Then AllowTrendRealTime = True
                                                Else
                                                    'the tag path was not individually included so let see if the tag path starts with the
                                                    'tag paths in the "tag path starts with include" list.
                                                    For Each IncludeTagPath As String In ReadTagsThatStartWithIncludeHashtable.Values
                                                        If TagName.StartsWith(IncludeTagPath) Then 'Yes it starts with the tag path
                                                            If SecuritySet = False Then
                                                                Exit For
                                                            End If
                                                            AllowTrendRealTime = True
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                            Else
                                                'Disable all is not used so lets see if we individually found the tag path disabled
                                                If ReadTagsDisableHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                                                    'yes the tag path was disabled so we need to stop
                                                    AllowTrendRealTime = False
                                                Else
                                                    'the tag path was not individually disabled so let see if the tag path starts with the
                                                    'tag paths in the "tag path starts with disable" list.
                                                    Dim StartsWithDisabledTagPath As Boolean = False
                                                    For Each DisableTagPath As String In ReadTagsThatStartWithDisableHashtable.Values
                                                        If TagName.StartsWith(DisableTagPath) Then 'Yes it starts with the tag path
                                                            StartsWithDisabledTagPath = True
                                                            Exit For
                                                        End If
                                                    Next
                                                    If StartsWithDisabledTagPath Then
                                                        AllowTrendRealTime = False
                                                    Else
                                                        If SecuritySet Then
                                                            'this tag path does not start with any of the disabled tag paths so allow it
                                                            AllowTrendRealTime = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        'Now lets remove the tag from the list
                                        If AllowTrendRealTime = False Then
                                            ' Blanked tags are not collected or reported; the
                                            ' caller sees only empty strings at their positions.
                                            Tags(i) = "" 'Tag is bad
                                        End If
                                    Next
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock
            Return Tags
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: CheckTrendRealTimeTags: Main Exception: " & ex.Message) 'Check Trend RealTime Tags
            ' On error the caller gets Nothing, and elements of Tags before the failing one may
            ' already be blanked.
            Return Nothing
        End Try
    End Function

#End Region 'Tag Trend Real Time Security

#Region "Tag Trend History Security"
    ''' <summary>
    ''' Disable all tags and pop the hashtable and/or checklist box(TrendHistory)
    ''' </summary>
    Friend Property TrendHistoryDisableAll As Boolean
        Get
            Return m_TrendHistoryDisableAll
        End Get
        Set(value As Boolean)
            ' Plain store. It changes the mode for IsOKToTrendHistory and CheckTrendHistoryTags
            ' without touching either history table.
            m_TrendHistoryDisableAll = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set trend tag names that appear in the tags include hash table(TrendHistory)
    ''' </summary>
    Friend Property TrendHistoryIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TrendHistoryIncludeListAL As New List(Of String)
            SyncLock TrendHistoryIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In TrendHistoryIncludeHashtable.Values
                    TrendHistoryIncludeListAL.Add(TagName)
                Next
            End SyncLock
            If TrendHistoryIncludeListAL.Count > 0 Then TrendHistoryIncludeListAL.Sort()
            Return TrendHistoryIncludeListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock TrendHistoryIncludeHashtable
                ' Clear-and-refill with upper-case keys and original-case values, as for the other
                ' trend and alarm lists.
                TrendHistoryIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If TrendHistoryIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then TrendHistoryIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set trend tag group paths that appear in the tag group disable hash table(TrendHistory)
    ''' </summary>
    Friend Property TrendHistoryDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TrendHistoryDisableListAL As New List(Of String)
            SyncLock TrendHistoryDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each TagName As String In TrendHistoryDisableHashtable.Values
                    TrendHistoryDisableListAL.Add(TagName)
                Next
            End SyncLock
            If TrendHistoryDisableListAL.Count > 0 Then TrendHistoryDisableListAL.Sort()
            Return TrendHistoryDisableListAL.ToArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock TrendHistoryDisableHashtable
                ' Deny list rebuild. The count used by TrendHistoryDisableListCount follows
                ' whatever this setter last stored.
                TrendHistoryDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If TrendHistoryDisableHashtable.ContainsKey(TagName.ToUpper) = False Then TrendHistoryDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get the number of tags that are in the trend disable hashtable(TrendHistory)
    ''' </summary>
    Friend Function TrendHistoryDisableListCount() As Integer
        SyncLock TrendHistoryDisableHashtable
            Return TrendHistoryDisableHashtable.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Check if this tag path is allowed to be trend history
    ''' </summary>
    Friend Function IsOKToTrendHistory(TagName As String) As Boolean
        ' Exact-name check on the history tables only. No read rules and no prefixes apply, so a
        ' tag refused for reading can still be trended from history unless it is listed here.
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        If m_TrendHistoryDisableAll Then
            If TrendHistoryIncludeHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                Return True
            Else
                Return False
            End If
        Else
            If TrendHistoryDisableHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' This takes an array of tags to be trend historied then removes tags from the list if the security user does not have access.
    ''' </summary>
    ''' <param name="HistoryTags"></param>
    ''' <param name="FullTagPaths"></param>
    ''' <param name="StatProcessing"></param>
    ''' <remarks>Tag Builders use this in TransferClassGUIDRTValues.vb</remarks>
    Friend Sub CheckTrendHistoryTags(ByRef HistoryTags() As String, ByRef FullTagPaths() As String, ByRef StatProcessing() As Integer)
        ' Filters HistoryTags, keeping FullTagPaths and StatProcessing in step, using only the
        ' history tables matched by the HistoryTags name. FullTagPaths and StatProcessing must be
        ' at least as long as HistoryTags. Dropped entries are not reported.
        Try
            If HistoryTags Is Nothing Then Exit Sub
            Dim SecuritySet As Boolean = Securities.Ready
            If m_EnableAll And SecuritySet Then Exit Sub
            Dim i As Integer
            Dim TagName As String
            Dim AllowTrendHistory As Boolean
            Dim HistoryTagsAL As New List(Of String)
            Dim FullTagPathsAL As New List(Of String)
            Dim StatProcessingAL As New List(Of Integer)
            SyncLock TrendHistoryIncludeHashtable        'here is for enabled
                SyncLock TrendHistoryDisableHashtable        'here is for disabled
                    For i = 0 To HistoryTags.GetLength(0) - 1
                        'check security of tag
                        AllowTrendHistory = False 'default
                        TagName = HistoryTags(i)
                        ' Include mode admits a tag only if its exact name is listed and security
                        ' is ready; everything else is dropped.
                        If m_TrendHistoryDisableAll Then
                            If TrendHistoryIncludeHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                                If SecuritySet Then AllowTrendHistory = True
                            Else
                                AllowTrendHistory = False
                            End If
                        Else
                            If TrendHistoryDisableHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                                AllowTrendHistory = False
                            Else
                                If SecuritySet Then AllowTrendHistory = True
                            End If
                        End If
                        If AllowTrendHistory Then
                            HistoryTagsAL.Add(HistoryTags(i))
                            FullTagPathsAL.Add(FullTagPaths(i))
                            StatProcessingAL.Add(StatProcessing(i))
                        End If
                    Next
                End SyncLock
            End SyncLock
            ' The three arrays are replaced only after the loop finishes, so an exception leaves
            ' them exactly as they were passed in.
            HistoryTags = HistoryTagsAL.ToArray
            FullTagPaths = FullTagPathsAL.ToArray
            StatProcessing = StatProcessingAL.ToArray
        Catch ex As Exception
            ' No array is reset here, unlike the write checks; the caller gets back its unfiltered
            ' input when an error occurs.
            If m_LogErrors Then LogError("ClassSecurity: CheckTrendHistoryTags: Main Exception: " & ex.Message) 'Check Trend History Tags
        End Try
    End Sub

#End Region 'Tag Trend History Security

#Region "Alarm Ack Security"
    ''' <summary>
    ''' Disable all alarm groups from being Acknowllaged
    ''' </summary>
    Friend Property AlarmAckGroupsDisableAll As Boolean
        Get
            Return m_AlarmAckGroupsDisableAll
        End Get
        Set(value As Boolean)
            ' Plain store: switching acknowledge mode does not touch either group table.
            m_AlarmAckGroupsDisableAll = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm group names that appear in the alarms for Ack include hash table
    ''' </summary>
    Friend Property AlarmAckGroupsIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TagName As String
            Dim TagList As New List(Of String)
            SyncLock AlarmAckGroupsIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each DriverName As String In AlarmAckGroupsIncludeHashtable.Values
                    TagList.Add(DriverName)
                Next
            End SyncLock
            Dim TagArray(TagList.Count - 1) As String
            If TagList.Count > 0 Then
                TagList.Sort()
                TagList.CopyTo(TagArray, 0)
            End If
            Return TagArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock AlarmAckGroupsIncludeHashtable
                ' Group names are matched case-insensitively through the upper-case keys, while
                ' the getter returns the spelling as entered.
                AlarmAckGroupsIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If AlarmAckGroupsIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then AlarmAckGroupsIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm group names that appear in the alarms for Ack disable hash table
    ''' </summary>
    Friend Property AlarmAckGroupsDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TagName As String
            Dim TagList As New List(Of String)
            SyncLock AlarmAckGroupsDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each DriverName As String In AlarmAckGroupsDisableHashtable.Values
                    TagList.Add(DriverName)
                Next
            End SyncLock
            Dim TagArray(TagList.Count - 1) As String
            If TagList.Count > 0 Then
                TagList.Sort()
                TagList.CopyTo(TagArray, 0)
            End If
            Return TagArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock AlarmAckGroupsDisableHashtable
                ' A Nothing array empties the deny table, so in disable mode every group may then
                ' be acknowledged, within the priority window.
                AlarmAckGroupsDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If AlarmAckGroupsDisableHashtable.ContainsKey(TagName.ToUpper) = False Then AlarmAckGroupsDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm ack allowed command Minimum Priority
    ''' </summary>
    Friend Property AlarmAckMinPriority As Integer
        Get
            Return m_AlarmAckMinPriority
        End Get
        Set(value As Integer)
            ' Minimum and maximum are stored independently. For example, with minimum 500 and
            ' maximum 100 no priority can pass IsOKToAck.
            m_AlarmAckMinPriority = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm ack allowed command Maximum Priority
    ''' </summary>
    Friend Property AlarmAckMaxPriority As Integer
        Get
            Return m_AlarmAckMaxPriority
        End Get
        Set(value As Integer)
            ' The maximum is inclusive, so with a maximum of 100 a priority of exactly 100 still
            ' passes.
            m_AlarmAckMaxPriority = value
        End Set
    End Property

    ''' <summary>
    ''' Check to see if we can acknowledge this alarm
    ''' </summary>
    Friend Function IsOKToAck(AlarmGroupName As String, AlarmPriority As Integer) As Boolean
        ' The tests run in this order: security ready, EnableAll, the inclusive priority window,
        ' then group mode. With the default window and the group in the deny table, priority 50
        ' passes the window and is then refused by the group. Priority -1 is refused by the window
        ' before the group is looked up.
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        ' Both bounds are inclusive, so a priority equal to either bound passes this test.
        If AlarmPriority < m_AlarmAckMinPriority Or AlarmPriority > m_AlarmAckMaxPriority Then Return False
        If m_AlarmAckGroupsDisableAll Then
            If AlarmAckGroupsIncludeHashtable.ContainsKey(AlarmGroupName.ToUpper) Then 'We found the tag path
                Return True
            Else
                Return False
            End If
        Else
            If AlarmAckGroupsDisableHashtable.ContainsKey(AlarmGroupName.ToUpper) Then 'We found the tag path
                Return False
            Else
                Return True
            End If
        End If
    End Function

#End Region 'Alarm Ack Security

#Region "Alarm RealTime Security"
    ''' <summary>
    ''' Disable all alarm groups from being read realtime
    ''' </summary>
    Friend Property AlarmRealTimeGroupsDisableAll As Boolean
        Get
            Return m_AlarmRealTimeGroupsDisableAll
        End Get
        Set(value As Boolean)
            Dim NeedToUpdateClients As Boolean = False
            If m_AlarmRealTimeGroupsDisableAll <> value Then NeedToUpdateClients = True
            ' Plain store: clients are not notified and the group tables are not touched.
            m_AlarmRealTimeGroupsDisableAll = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm group names that appear in the alarms for RealTime include hash table
    ''' </summary>
    Friend Property AlarmRealTimeGroupsIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TagName As String
            Dim TagList As New List(Of String)
            SyncLock AlarmRealTimeGroupsIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each DriverName As String In AlarmRealTimeGroupsIncludeHashtable.Values
                    TagList.Add(DriverName)
                Next
            End SyncLock
            Dim TagArray(TagList.Count - 1) As String
            If TagList.Count > 0 Then
                TagList.Sort()
                TagList.CopyTo(TagArray, 0)
            End If
            Return TagArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock AlarmRealTimeGroupsIncludeHashtable
                ' Names from this list are what CheckRefreshAlarmDataWithFilter hands back to a
                ' client in include mode when the client named no groups.
                AlarmRealTimeGroupsIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If AlarmRealTimeGroupsIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then AlarmRealTimeGroupsIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm group names that appear in the alarms for RealTime disable hash table
    ''' </summary>
    Friend Property AlarmRealTimeGroupsDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TagName As String
            Dim TagList As New List(Of String)
            SyncLock AlarmRealTimeGroupsDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each DriverName As String In AlarmRealTimeGroupsDisableHashtable.Values
                    TagList.Add(DriverName)
                Next
            End SyncLock
            Dim TagArray(TagList.Count - 1) As String
            If TagList.Count > 0 Then
                TagList.Sort()
                TagList.CopyTo(TagArray, 0)
            End If
            Return TagArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock AlarmRealTimeGroupsDisableHashtable
                AlarmRealTimeGroupsDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If AlarmRealTimeGroupsDisableHashtable.ContainsKey(TagName.ToUpper) = False Then AlarmRealTimeGroupsDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm RealTime allowed command Minimum Priority
    ''' </summary>
    Friend Property AlarmRealTimeMinPriority As Integer
        Get
            Return m_AlarmRealTimeMinPriority
        End Get
        Set(value As Integer)
            Dim NeedToUpdateClients As Boolean = False
            If m_AlarmRealTimeMinPriority <> value Then NeedToUpdateClients = True
            ' Plain store of the new minimum. CheckRefreshAlarmDataWithFilter applies it to the
            ' next request it rewrites.
            m_AlarmRealTimeMinPriority = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm RealTime allowed command Maximum Priority
    ''' </summary>
    Friend Property AlarmRealTimeMaxPriority As Integer
        Get
            Return m_AlarmRealTimeMaxPriority
        End Get
        Set(value As Integer)
            Dim NeedToUpdateClients As Boolean = False
            If m_AlarmRealTimeMaxPriority <> value Then NeedToUpdateClients = True
            m_AlarmRealTimeMaxPriority = value
        End Set
    End Property

    ''' <summary>
    ''' Check if this alarm is allowed to be read realtime
    ''' </summary>
    Friend Function IsOKToReadAlarmRealTime(AlarmGroupName As String, AlarmPriority As Integer) As Boolean
        ' Same test order as IsOKToAck, using the real-time priority window and the real-time
        ' group tables.
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        If AlarmPriority < m_AlarmRealTimeMinPriority Or AlarmPriority > m_AlarmRealTimeMaxPriority Then Return False
        If m_AlarmRealTimeGroupsDisableAll Then
            If AlarmRealTimeGroupsIncludeHashtable.ContainsKey(AlarmGroupName.ToUpper) Then 'We found the tag path
                Return True
            Else
                Return False
            End If
        Else
            If AlarmRealTimeGroupsDisableHashtable.ContainsKey(AlarmGroupName.ToUpper) Then 'We found the tag path
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Size of the real-time deny table. A non-zero count is what makes
    ''' CheckRefreshAlarmDataWithFilter rewrite the group list in disable mode and makes
    ''' CheckGetAllAlarms return False.
    ''' </summary>
    Friend Function AlarmRealTimeGroupsDisableListCount() As Integer
        SyncLock AlarmRealTimeGroupsDisableHashtable
            Return AlarmRealTimeGroupsDisableHashtable.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Rewrites a client's real-time alarm request so that it asks only for what the group may see.
    ''' The priority range is clipped to the group's window and the group list is replaced with
    ''' allowed groups. A rewritten list always starts with a fixed marker string, so it is never
    ''' empty even when no group passes; the code's own comment treats that marker as a name no
    ''' alarm group can have.
    ''' </summary>
    Friend Sub CheckRefreshAlarmDataWithFilter(ByRef AlarmGroups() As String, ByRef MinPriority As Integer, ByRef MaxPriority As Integer)
        Try
            Dim SecuritySet As Boolean = Securities.Ready
            If m_EnableAll And SecuritySet Then Exit Sub
            'We are going to tweek the filters so they pass security
            If m_AlarmRealTimeMinPriority > MinPriority Then MinPriority = m_AlarmRealTimeMinPriority
            ' Together with the line above, this intersects the two ranges. For example, window
            ' 100 to 500 and request 0 to 1000 give 100 to 500, while a request of 200 to 300
            ' stays 200 to 300. A request wholly outside the window, such as 600 to 700, becomes
            ' 600 to 500, an empty range.
            If m_AlarmRealTimeMaxPriority < MaxPriority Then MaxPriority = m_AlarmRealTimeMaxPriority
            ' A Nothing list becomes a zero-length array, so the GetLength calls below are safe. A
            ' zero-length list is then treated as a request for all groups.
            If AlarmGroups Is Nothing Then ReDim AlarmGroups(-1)
            Dim TagName As String
            Dim localTags As New List(Of String)
            If m_AlarmRealTimeGroupsDisableAll Then
                'Only the included alarm groups are added so the client won't see any other alarms.
                localTags.Add("cngeEth3812Nse47s")
                ' Requested groups survive only if they are included. When no group was requested,
                ' every included group is listed instead. If security is not ready, only the
                ' marker remains.
                SyncLock AlarmRealTimeGroupsIncludeHashtable
                    If AlarmGroups.GetLength(0) > 0 Then
                        For Each TagName In AlarmGroups
                            If AlarmRealTimeGroupsIncludeHashtable.ContainsKey(TagName.ToUpper) Then 'We found the tag path
                                ' Requested names keep the client's spelling, while matching
                                ' ignores case through the upper-case key.
                                If SecuritySet Then localTags.Add(TagName)
                            End If
                        Next
                    Else
                        ' The values hold the configured spelling, so in this branch the rewritten
                        ' list carries the names as they were entered in the include list.
                        For Each TagName In AlarmRealTimeGroupsIncludeHashtable.Values
                            If SecuritySet Then localTags.Add(TagName)
                        Next
                    End If
                End SyncLock
                AlarmGroups = localTags.ToArray
            Else
                'Filter out the groups that are disabled from the AlarmGroups array
                SyncLock AlarmRealTimeGroupsDisableHashtable
                    ' With an empty deny table the client's list is left exactly as sent,
                    ' including an empty list that asks for all groups.
                    If AlarmRealTimeGroupsDisableHashtable.Count > 0 Then ' these can never be alarm groups so let put this in here
                        localTags.Add("cngeEth3812Nse47s") 'we can never acually have all these in one name
                        If AlarmGroups.GetLength(0) > 0 Then
                            For Each TagName In AlarmGroups
                                If AlarmRealTimeGroupsDisableHashtable.ContainsKey(TagName.ToUpper) = False Then 'We found the tag path
                                    If SecuritySet Then localTags.Add(TagName)
                                End If
                            Next
                        Else
                            ' When no groups were requested, the full set comes from
                            ' colAlarmGroups under its own lock, nested inside the deny table's
                            ' lock.
                            SyncLock colAlarmGroups
                                For Each TagName In colAlarmGroups.Values
                                    If AlarmRealTimeGroupsDisableHashtable.ContainsKey(TagName.ToUpper) = False Then 'We found the tag path
                                        If SecuritySet Then localTags.Add(TagName)
                                    End If
                                Next
                            End SyncLock
                        End If
                        ' The list is replaced only inside this branch, so in disable mode with no
                        ' deny entries AlarmGroups keeps the caller's array or the empty array
                        ' made above.
                        AlarmGroups = localTags.ToArray
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: CheckRefreshAlarmDataWithFilter: Main Exception: " & ex.Message) 'Check refresh alarm data with filter
        End Try
    End Sub

    ''' <summary>
    ''' Answers whether the group may receive every real-time alarm without filtering. It returns
    ''' True only when security is ready and either EnableAll is set or the real-time mode is open
    ''' with an empty deny table. Priority limits are not considered.
    ''' </summary>
    Friend Function CheckGetAllAlarms() As Boolean
        Try
            Dim SecuritySet As Boolean = Securities.Ready
            If SecuritySet = False Then Return False
            If m_EnableAll Then Return True
            Dim localTags As New List(Of String)
            ' Include mode always needs filtering, even when every known group happens to be
            ' included.
            If m_AlarmRealTimeGroupsDisableAll Then Return False
            If AlarmRealTimeGroupsDisableHashtable.Count > 0 Then Return False
            Return True
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: CheckRefreshAlarmDataWithFilter: Main Exception: " & ex.Message) 'Check refresh alarm data with filter
            Return False
        End Try
    End Function

#End Region 'Alarm RealTime Security

#Region "Alarm History Security"
    ''' <summary>
    ''' Disable all alarm groups from being read realtime
    ''' </summary>
    Friend Property AlarmHistoryGroupsDisableAll As Boolean
        Get
            Return m_AlarmHistoryGroupsDisableAll
        End Get
        Set(value As Boolean)
            ' Plain store: the history mode is read only by IsOKToReadAlarmHistory.
            m_AlarmHistoryGroupsDisableAll = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm group names that appear in the alarms for History include hash table
    ''' </summary>
    Friend Property AlarmHistoryGroupsIncludeList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TagName As String
            Dim TagList As New List(Of String)
            SyncLock AlarmHistoryGroupsIncludeHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each DriverName As String In AlarmHistoryGroupsIncludeHashtable.Values
                    TagList.Add(DriverName)
                Next
            End SyncLock
            Dim TagArray(TagList.Count - 1) As String
            If TagList.Count > 0 Then
                TagList.Sort()
                TagList.CopyTo(TagArray, 0)
            End If
            Return TagArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock AlarmHistoryGroupsIncludeHashtable
                ' Clear-and-refill of the history allow list, matched case-insensitively by
                ' IsOKToReadAlarmHistory.
                AlarmHistoryGroupsIncludeHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If AlarmHistoryGroupsIncludeHashtable.ContainsKey(TagName.ToUpper) = False Then AlarmHistoryGroupsIncludeHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm group names that appear in the alarms for History disable hash table
    ''' </summary>
    Friend Property AlarmHistoryGroupsDisableList As String()
        Get
            'We have to sort and the hashtable does not sort
            Dim TagName As String
            Dim TagList As New List(Of String)
            SyncLock AlarmHistoryGroupsDisableHashtable 'Put this in a sync lock to prevent an error trying to use an enumerator over an object that is updating
                For Each DriverName As String In AlarmHistoryGroupsDisableHashtable.Values
                    TagList.Add(DriverName)
                Next
            End SyncLock
            Dim TagArray(TagList.Count - 1) As String
            If TagList.Count > 0 Then
                TagList.Sort()
                TagList.CopyTo(TagArray, 0)
            End If
            Return TagArray
        End Get
        Set(value As String())
            Dim TagName As String
            'No need to scan for changes the client just wants all the tags from the server because he cannot determine if one is deleted
            SyncLock AlarmHistoryGroupsDisableHashtable
                AlarmHistoryGroupsDisableHashtable.Clear()
                If value IsNot Nothing Then
                    For Each TagName In value
                        If AlarmHistoryGroupsDisableHashtable.ContainsKey(TagName.ToUpper) = False Then AlarmHistoryGroupsDisableHashtable.Add(TagName.ToUpper, TagName)
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm History allowed command Minimum Priority
    ''' </summary>
    Friend Property AlarmHistoryMinPriority As Integer
        Get
            Return m_AlarmHistoryMinPriority
        End Get
        Set(value As Integer)
            ' The history window is inclusive at both ends and is checked before the group tables.
            m_AlarmHistoryMinPriority = value
        End Set
    End Property

    ''' <summary>
    ''' Get or set Alarm History allowed command Maximum Priority
    ''' </summary>
    Friend Property AlarmHistoryMaxPriority As Integer
        Get
            Return m_AlarmHistoryMaxPriority
        End Get
        Set(value As Integer)
            m_AlarmHistoryMaxPriority = value
        End Set
    End Property

    ''' <summary>
    ''' Check if this group of alarms may be read from the history
    ''' </summary>
    Friend Function IsOKToReadAlarmHistory(AlarmGroupName As String, AlarmPriority As Integer) As Boolean
        ' Same test order as IsOKToAck, using the history priority window and the history group
        ' tables.
        If Not Securities.Ready Then Return False
        If m_EnableAll Then Return True
        If AlarmPriority < m_AlarmHistoryMinPriority Or AlarmPriority > m_AlarmHistoryMaxPriority Then Return False
        If m_AlarmHistoryGroupsDisableAll Then
            If AlarmHistoryGroupsIncludeHashtable.ContainsKey(AlarmGroupName.ToUpper) Then 'We found the tag path
                Return True
            Else
                Return False
            End If
        Else
            If AlarmHistoryGroupsDisableHashtable.ContainsKey(AlarmGroupName.ToUpper) Then 'We found the tag path
                Return False
            Else
                Return True
            End If
        End If
    End Function

#End Region 'Alarm History Security

#Region "Option Security"
    ''' <summary>
    ''' Check if this Option is enabled
    ''' </summary>
    Friend Function CheckIfEnabled(SecurityOption As String, ByRef errString As String) As Boolean
        ' When security is not ready, every option is refused, dashboard options included, and
        ' errString is left untouched.
        If Not Securities.Ready Then Return False
        ' Dashboard options are decided by m_DashboardAccessLevel alone, and before m_EnableAll,
        ' so even a full-access group can be denied them. Dashboard access and screen editing need
        ' any level other than No_x_Access; option editing also excludes Access.
        If SecurityOption = "DashboardAccess" Or SecurityOption = "DashboardEditOptions" Or SecurityOption = "DashboardEditScreens" Then
            Select Case SecurityOption
                Case "DashboardAccess"
                    If m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.No_x_Access Then
                        ' errString is filled only when it is empty, so across a series of checks
                        ' the first refusal message is the one kept.
                        If errString = "" Then errString = "Dashboard access is restricted."
                        Return False
                    Else
                        Return True
                    End If
                Case "DashboardEditScreens"
                    If m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.No_x_Access Then
                        If errString = "" Then errString = "Dashboard screen editting is restricted."
                        Return False
                    Else
                        Return True
                    End If
                Case "DashboardEditOptions"
                    If m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.No_x_Access Or m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.Access Then
                        If errString = "" Then errString = "Dashboard options editting is restricted."
                        Return False
                    Else
                        Return True
                    End If
            End Select
        End If
        ' Any other option is allowed for an EnableAll group. This happens before migration runs
        ' and before the Default-group rule is applied.
        If m_EnableAll Then Return True
        If m_NeedOptionSet Then SetupOptionFromPreviousVersion()
        ' The Default group cannot use an option whose name contains "Security" or "User" unless
        ' the name also contains "Save", whatever the table says. For example,
        ' "GetSecurityUserNames" and "AddUser" are refused, while "SaveSecurity" is looked up
        ' normally. Contains is case-sensitive here.
        If m_GroupName = "Default" AndAlso (SecurityOption.Contains("Security") Or SecurityOption.Contains("User")) AndAlso Not SecurityOption.Contains("Save") Then
            If errString = "" Then errString = "Security settings cannot be accessed without a user logged in."
            Return False
        Else
            ' Option names are matched exactly and case-sensitively; a name missing from the table
            ' is refused with the generic message.
            If m_Options.ContainsKey(SecurityOption) Then
                Return CBool(m_Options(SecurityOption))
            End If
            If errString = "" Then errString = "Access is restricted."
            Return False
        End If
    End Function

    ''' <summary>
    ''' Stores a permission, adding the key if it is new. Migration runs first, so an older group's
    ''' missing options are filled in before this value is written. Because the flag is then clear,
    ''' the migration never runs again over the stored value.
    ''' </summary>
    Friend Sub SetEnableFeature(SecurityFeatureName As String, Value As Boolean)
        If m_NeedOptionSet Then SetupOptionFromPreviousVersion()
        If m_Options Is Nothing Then m_Options = New Dictionary(Of String, Object)
        SyncLock m_Options
            If m_Options.ContainsKey(SecurityFeatureName) Then
                m_Options(SecurityFeatureName) = Value
            Else
                m_Options.Add(SecurityFeatureName, Value)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Raw table lookup. Unlike CheckIfEnabled, it ignores Securities.Ready, EnableAll, dashboard
    ''' levels and the Default-group rule, and it returns False for unknown names.
    ''' </summary>
    Friend Function GetEnableFeature(SecurityFeatureName As String) As Boolean
        If m_NeedOptionSet Then SetupOptionFromPreviousVersion()
        If m_Options Is Nothing Then m_Options = New Dictionary(Of String, Object)
        SyncLock m_Options
            If m_Options.ContainsKey(SecurityFeatureName) Then
                Return CBool(m_Options(SecurityFeatureName))
            End If
            Return False
        End SyncLock
    End Function
#End Region 'Option Security

#Region "InitOptions"
    ''' <summary>
    ''' Fills m_Options with every known option, each set to Not isNewDefault except the two
    ''' export-password options, which are always False. It uses Add, so it needs an empty table;
    ''' the deserializing constructor does not call it, so options absent from a stream stay unset.
    ''' </summary>
    Private Sub InitOptions(isNewDefault As Boolean)
        'If isNewDefault = True then all the options are set to false that means that we are are setting up the default security to block access to people that have not logged in.
        'If isNewDefault = False then all the options are set to TRUE that means that we are setting up a new security group that has full access to all Options.
        If isNewDefault Then DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.No_x_Access
        ' Field initialization already created the dictionary; this guard only matters if the
        ' field has been set to Nothing.
        If m_Options Is Nothing Then m_Options = New Dictionary(Of String, Object)
        SyncLock m_Options
            m_Options.Add("StartRuntime", Not isNewDefault)
            m_Options.Add("StopRuntime", Not isNewDefault)
            m_Options.Add("GetSystemStatus", Not isNewDefault)
            m_Options.Add("BrowseOPCServers", Not isNewDefault)
            m_Options.Add("GetNetworkNodeNames", Not isNewDefault)
            m_Options.Add("GetAlarmGroupNames", Not isNewDefault)
            m_Options.Add("AddAlarmsProgrammatically", Not isNewDefault)
            m_Options.Add("DeleteAlarms", Not isNewDefault)
            m_Options.Add("AddAlarmComments", Not isNewDefault)
            m_Options.Add("EditAlarmComments", Not isNewDefault)
            m_Options.Add("AddTagGroup", Not isNewDefault)
            m_Options.Add("AddTag", Not isNewDefault)
            m_Options.Add("DeleteTagGroup", Not isNewDefault)
            m_Options.Add("RenameTagGroup", Not isNewDefault)
            m_Options.Add("DeleteTag", Not isNewDefault)
            m_Options.Add("DeleteAllTags", Not isNewDefault)
            m_Options.Add("GetTagGroupNames", Not isNewDefault)
            m_Options.Add("GetTagNames", Not isNewDefault)
            m_Options.Add("SetTagParameter", Not isNewDefault)
            m_Options.Add("GetTagParameter", Not isNewDefault)
            m_Options.Add("SaveTagConfiguration", Not isNewDefault)
            m_Options.Add("LoadTagConfiguration", Not isNewDefault)

            m_Options.Add("GetTrendPointTagNames", Not isNewDefault)
            m_Options.Add("GetHistoryTagNames", Not isNewDefault)

            m_Options.Add("GetDataLoggingGroupNames", Not isNewDefault)
            m_Options.Add("AddDataLoggingGroup", Not isNewDefault)
            m_Options.Add("DeleteDataLoggingGroup", Not isNewDefault)
            m_Options.Add("SetDataLoggingParameter", Not isNewDefault)
            m_Options.Add("GetDataLoggingParameter", Not isNewDefault)
            m_Options.Add("SaveDataLoggingConfiguration", Not isNewDefault)
            m_Options.Add("LoadDataLoggingConfiguration", Not isNewDefault)
            ' Export-password options start False even for a new full-access group, so they have
            ' to be granted explicitly.
            m_Options.Add("ExportDataLoggingPassword", False)

            m_Options.Add("GetAlarmLoggingGroupNames", Not isNewDefault)
            m_Options.Add("AddAlarmLoggingGroup", Not isNewDefault)
            m_Options.Add("DeleteAlarmLoggingGroup", Not isNewDefault)
            m_Options.Add("SetAlarmLoggingParameter", Not isNewDefault)
            m_Options.Add("GetAlarmLoggingParameter", Not isNewDefault)
            m_Options.Add("SaveAlarmLoggingConfiguration", Not isNewDefault)
            m_Options.Add("LoadAlarmLoggingConfiguration", Not isNewDefault)
            m_Options.Add("ExportAlarmLoggingPassword", False)

            m_Options.Add("GetAlarmNotificationGroupNames", Not isNewDefault)
            m_Options.Add("AddAlarmNotificationGroup", Not isNewDefault)
            m_Options.Add("DeleteAlarmNotificationGroup", Not isNewDefault)
            m_Options.Add("SetAlarmNotificationParameter", Not isNewDefault)
            m_Options.Add("GetAlarmNotificationParameter", Not isNewDefault)
            m_Options.Add("SaveAlarmNotificationConfiguration", Not isNewDefault)
            m_Options.Add("LoadAlarmNotificationConfiguration", Not isNewDefault)

            m_Options.Add("GetReportNames", Not isNewDefault)
            m_Options.Add("AddReport", Not isNewDefault)
            m_Options.Add("DeleteReport", Not isNewDefault)
            m_Options.Add("SetReportParameter", Not isNewDefault)
            m_Options.Add("GetReportParameter", Not isNewDefault)
            m_Options.Add("SaveReportConfiguration", Not isNewDefault)
            m_Options.Add("LoadReportConfiguration", Not isNewDefault)

            m_Options.Add("GetRecipeNames", Not isNewDefault)
            m_Options.Add("AddRecipe", Not isNewDefault)
            m_Options.Add("DeleteRecipe", Not isNewDefault)
            m_Options.Add("SetRecipeParameter", Not isNewDefault)
            m_Options.Add("GetRecipeParameter", Not isNewDefault)
            m_Options.Add("SaveRecipeConfiguration", Not isNewDefault)
            m_Options.Add("LoadRecipeConfiguration", Not isNewDefault)

            m_Options.Add("GetDataRouteGroupNames", Not isNewDefault)
            m_Options.Add("AddDataRouteGroup", Not isNewDefault)
            m_Options.Add("DeleteDataRouteGroup", Not isNewDefault)
            m_Options.Add("SetDataRouteParameter", Not isNewDefault)
            m_Options.Add("GetDataRouteParameter", Not isNewDefault)
            m_Options.Add("SaveDataRouteConfiguration", Not isNewDefault)
            m_Options.Add("LoadDataRouteConfiguration", Not isNewDefault)

            m_Options.Add("GetSecurityGroupNames", Not isNewDefault)
            m_Options.Add("AddSecurityGroup", Not isNewDefault)
            m_Options.Add("RemoveSecurityGroup", Not isNewDefault)
            m_Options.Add("SetSecurityParameter", Not isNewDefault)
            m_Options.Add("GetSecurityParameter", Not isNewDefault)
            m_Options.Add("GetSecurityUserNames", Not isNewDefault)
            m_Options.Add("AddUser", Not isNewDefault)
            m_Options.Add("RemoveUser", Not isNewDefault)
            m_Options.Add("SetUserParameter", Not isNewDefault)
            m_Options.Add("GetUserParameter", Not isNewDefault)
            m_Options.Add("SaveSecurity", Not isNewDefault)
            m_Options.Add("LoadSecurity", Not isNewDefault)

            m_Options.Add("GetOptionsMaximumDataLoggingRecords", Not isNewDefault)
            m_Options.Add("GetOptionsMaximumAlarmLoggingRecords", Not isNewDefault)
            m_Options.Add("GetOptionsRetainAllRealtimeAlarms", Not isNewDefault)
            m_Options.Add("GetOptionsRemoveOldAlarmsHours", Not isNewDefault)
            m_Options.Add("GetOptionsDelayForAlarmLoggingAndNotification", Not isNewDefault)
            m_Options.Add("GetOptionsClearHiAndLoAlarms", Not isNewDefault)
            m_Options.Add("GetOptionsWriteWhenBad", Not isNewDefault)
            m_Options.Add("GetOptionsOEMCode", Not isNewDefault)
            m_Options.Add("GetOptionsLimitDiskBuffering", Not isNewDefault)
            m_Options.Add("GetOptionsLimitDiskBufferingTime", Not isNewDefault)
            m_Options.Add("GetOptionsClientPacketRate", Not isNewDefault)
            m_Options.Add("GetOptionsIncludeOPCErrorsInAlarms", Not isNewDefault)
            m_Options.Add("GetOptionsIncludeOPCErrorsInErrorLog", Not isNewDefault)
            m_Options.Add("GetOptionsIncludeTagErrorsInAlarms", Not isNewDefault)
            m_Options.Add("GetOptionsIncludeTagErrorsInErrorLog", Not isNewDefault)
            m_Options.Add("GetOptionsDeleteLogErrors", Not isNewDefault)
            m_Options.Add("GetOptionsDeleteLogErrorsDays", Not isNewDefault)
            m_Options.Add("GetOptionsEnableTimeOnAndCountFile", Not isNewDefault)
            m_Options.Add("GetOptionsTimeOnAndCountFilePath", Not isNewDefault)
            m_Options.Add("GetOptionsEnableRetainTrendsFile", Not isNewDefault)
            m_Options.Add("GetOptionsRetainTrendsFilePath", Not isNewDefault)
            m_Options.Add("GetOptionsEnableRetainAlarmsFile", Not isNewDefault)
            m_Options.Add("GetOptionsRetainAlarmsFilePath", Not isNewDefault)
            m_Options.Add("GetOptionsStoreDataLogBufferToDisk", Not isNewDefault)
            m_Options.Add("GetOptionsStoreDataLogBufferPath", Not isNewDefault)

            m_Options.Add("GetOptionLoadDefaultTagConfiguration", Not isNewDefault)
            m_Options.Add("GetOptionTagConfigurationFilePath", Not isNewDefault)
            m_Options.Add("GetOptionLoadDefaultDBConfiguration", Not isNewDefault)
            m_Options.Add("GetOptionDBConfigurationFilePath", Not isNewDefault)
            m_Options.Add("GetOptionLoadDefaultAlarmDBConfiguration", Not isNewDefault)
            m_Options.Add("GetOptionAlarmDBConfigurationFilePath", Not isNewDefault)
            m_Options.Add("GetOptionLoadDefaultAlarmNotificationConfiguration", Not isNewDefault)
            m_Options.Add("GetOptionAlarmNotificationConfigurationFilePath", Not isNewDefault)
            m_Options.Add("GetOptionLoadDefaultReportConfiguration", Not isNewDefault)
            m_Options.Add("GetOptionReportConfigurationFilePath", Not isNewDefault)
            m_Options.Add("GetOptionLoadDefaultRecipeConfiguration", Not isNewDefault)
            m_Options.Add("GetOptionRecipeConfigurationFilePath", Not isNewDefault)
            m_Options.Add("GetOptionAutoRuntime", Not isNewDefault)
            m_Options.Add("GetOptionStartRuntimeDelay", Not isNewDefault)
            m_Options.Add("GetOptionOPCServerWatchDogRate", Not isNewDefault)
            m_Options.Add("GetOptionTimeStampFromOPC", Not isNewDefault)
            m_Options.Add("GetOptionLogErrors", Not isNewDefault)
            m_Options.Add("GetOptionLogErrorsPath", Not isNewDefault)
            m_Options.Add("GetOptionLogTransactions", Not isNewDefault)
            m_Options.Add("GetOptionLogTransactionsPath", Not isNewDefault)
            m_Options.Add("GetOptionsServiceUserName", Not isNewDefault)
            m_Options.Add("GetOptionsEncryptedServicePassword", Not isNewDefault)

            m_Options.Add("SetOptionsMaximumDataLoggingRecords", Not isNewDefault)
            m_Options.Add("SetOptionsMaximumAlarmLoggingRecords", Not isNewDefault)
            m_Options.Add("SetOptionsRetainAllRealtimeAlarms", Not isNewDefault)
            m_Options.Add("SetOptionsRemoveOldAlarmsHours", Not isNewDefault)
            m_Options.Add("SetOptionsDelayForAlarmLoggingAndNotification", Not isNewDefault)
            m_Options.Add("SetOptionsClearHiAndLoAlarms", Not isNewDefault)
            m_Options.Add("SetOptionsWriteWhenBad", Not isNewDefault)
            m_Options.Add("SetOptionsOEMCode", Not isNewDefault)
            m_Options.Add("SetOptionsLimitDiskBuffering", Not isNewDefault)
            m_Options.Add("SetOptionsLimitDiskBufferingTime", Not isNewDefault)
            m_Options.Add("SetOptionsClientPacketRate", Not isNewDefault)
            m_Options.Add("SetOptionsIncludeOPCErrorsInAlarms", Not isNewDefault)
            m_Options.Add("SetOptionsIncludeOPCErrorsInErrorLog", Not isNewDefault)
            m_Options.Add("SetOptionsIncludeTagErrorsInAlarms", Not isNewDefault)
            m_Options.Add("SetOptionsIncludeTagErrorsInErrorLog", Not isNewDefault)
            m_Options.Add("SetOptionsDeleteLogErrors", Not isNewDefault)
            m_Options.Add("SetOptionsDeleteLogErrorsDays", Not isNewDefault)
            m_Options.Add("SetOptionsEnableTimeOnAndCountFile", Not isNewDefault)
            m_Options.Add("SetOptionsTimeOnAndCountFilePath", Not isNewDefault)
            m_Options.Add("SetOptionsEnableRetainTrendsFile", Not isNewDefault)
            m_Options.Add("SetOptionsRetainTrendsFilePath", Not isNewDefault)
            m_Options.Add("SetOptionsEnableRetainAlarmsFile", Not isNewDefault)
            m_Options.Add("SetOptionsRetainAlarmsFilePath", Not isNewDefault)
            m_Options.Add("SetOptionsStoreDataLogBufferToDisk", Not isNewDefault)
            m_Options.Add("SetOptionsStoreDataLogBufferPath", Not isNewDefault)

            m_Options.Add("SetOptionLoadDefaultTagConfiguration", Not isNewDefault)
            m_Options.Add("SetOptionTagConfigurationFilePath", Not isNewDefault)
            m_Options.Add("SetOptionLoadDefaultDBConfiguration", Not isNewDefault)
            m_Options.Add("SetOptionDBConfigurationFilePath", Not isNewDefault)
            m_Options.Add("SetOptionLoadDefaultAlarmDBConfiguration", Not isNewDefault)
            m_Options.Add("SetOptionAlarmDBConfigurationFilePath", Not isNewDefault)
            m_Options.Add("SetOptionLoadDefaultAlarmNotificationConfiguration", Not isNewDefault)
            m_Options.Add("SetOptionAlarmNotificationConfigurationFilePath", Not isNewDefault)
            m_Options.Add("SetOptionLoadDefaultReportConfiguration", Not isNewDefault)
            m_Options.Add("SetOptionReportConfigurationFilePath", Not isNewDefault)
            m_Options.Add("SetOptionLoadDefaultRecipeConfiguration", Not isNewDefault)
            m_Options.Add("SetOptionRecipeConfigurationFilePath", Not isNewDefault)
            m_Options.Add("SetOptionAutoRuntime", Not isNewDefault)
            m_Options.Add("SetOptionStartRuntimeDelay", Not isNewDefault)
            m_Options.Add("SetOptionOPCServerWatchDogRate", Not isNewDefault)
            m_Options.Add("SetOptionTimeStampFromOPC", Not isNewDefault)
            m_Options.Add("SetOptionLogErrors", Not isNewDefault)
            m_Options.Add("SetOptionLogErrorsPath", Not isNewDefault)
            m_Options.Add("SetOptionLogTransactions", Not isNewDefault)
            m_Options.Add("SetOptionLogTransactionsPath", Not isNewDefault)
            m_Options.Add("SetOptionsServiceUserName", Not isNewDefault)
            m_Options.Add("SetOptionsEncryptedServicePassword", Not isNewDefault)

            m_Options.Add("SaveOptions", Not isNewDefault)
            m_Options.Add("LoadOptions", Not isNewDefault)

            m_Options.Add("KillLicense", Not isNewDefault)

            m_Options.Add("GetAllowedTimeFrameSampleRates", Not isNewDefault)
            m_Options.Add("SetAllowedTimeFrameSampleRates", Not isNewDefault)

            m_Options.Add("GetOptionLoadDefaultUDPBroadcastConfiguration", Not isNewDefault)
            m_Options.Add("GetOptionUDPBroadcastConfigurationFilePath", Not isNewDefault)
            m_Options.Add("SetOptionLoadDefaultUDPBroadcastConfiguration", Not isNewDefault)
            m_Options.Add("SetOptionUDPBroadcastConfigurationFilePath", Not isNewDefault)

            m_Options.Add("SetUDPBroadcastParameters", Not isNewDefault)
            m_Options.Add("GetUDPBroadcastParameters", Not isNewDefault)
            m_Options.Add("AddUDPBroadcastIPAddress", Not isNewDefault)
            m_Options.Add("DeleteUDPBroadcastIPAddress", Not isNewDefault)
            m_Options.Add("GetUDPBroadcastIPAddresses", Not isNewDefault)
            m_Options.Add("LoadUDPBroadcast", Not isNewDefault)
            m_Options.Add("SaveUDPBroadcast", Not isNewDefault)

            m_Options.Add("GetRemoteSCADAHostServers", Not isNewDefault)
            m_Options.Add("SetRemoteSCADAHostServers", Not isNewDefault)
            m_Options.Add("SaveRemoteSCADAHostServers", Not isNewDefault)
            m_Options.Add("LoadRemoteSCADAHostServers", Not isNewDefault)
            m_Options.Add("AddRemoteSCADAHostServers", Not isNewDefault)
            m_Options.Add("DeleteRemoteSCADAHostServers", Not isNewDefault)

            m_Options.Add("GetOptionLoadDefaultRemoteSCADAHostServersConfiguration", Not isNewDefault)
            m_Options.Add("GetOptionRemoteSCADAHostServersConfigurationFilePath", Not isNewDefault)
            m_Options.Add("SetOptionLoadDefaultRemoteSCADAHostServersConfiguration", Not isNewDefault)
            m_Options.Add("SetOptionRemoteSCADAHostServersConfigurationFilePath", Not isNewDefault)

            ' SetOptions and GetOptions are the two umbrella options that the version 10 migration
            ' derives from the individual Set* and Get* option entries.
            m_Options.Add("SetOptions", Not isNewDefault)
            m_Options.Add("GetOptions", Not isNewDefault)
            m_Options.Add("GetCustomObjectNames", Not isNewDefault)
            m_Options.Add("SetCustomObject", Not isNewDefault)
            m_Options.Add("GetCustomObject", Not isNewDefault)
            m_Options.Add("DeleteCustomObject", Not isNewDefault)
            m_Options.Add("ClearCustomObjects", Not isNewDefault)
            m_Options.Add("BrowseFiles", Not isNewDefault)
            m_Options.Add("UpdateOASVersion", Not isNewDefault)
            'Security Restructure---------------------------------Begin--------------------------------
            m_Options.Add("AddDriver", Not isNewDefault)
            ' Groups stored before version 14 gain the driver options in
            ' SetupOptionFromPreviousVersion, copied from the matching tag options.
            m_Options.Add("DeleteDriver", Not isNewDefault)
            m_Options.Add("GetDriverNames", Not isNewDefault)
            m_Options.Add("SetDriverParameter", Not isNewDefault)
            m_Options.Add("GetDriverParameter", Not isNewDefault)
            ' The MCP options have no migration step, so a loaded group that lacks them is refused
            ' them unless EnableAll is set.
            m_Options.Add("MCPAccess", Not isNewDefault)
            m_Options.Add("MCPReadTags", Not isNewDefault)
            m_Options.Add("MCPBrowseTags", Not isNewDefault)
            m_Options.Add("MCPGetTagProperties", Not isNewDefault)
            m_Options.Add("MCPGetSystemStatus", Not isNewDefault)
            m_Options.Add("MCPGetAlarms", Not isNewDefault)
            m_Options.Add("MCPGetTrendData", Not isNewDefault)
        End SyncLock
    End Sub

#End Region

#Region "Gets and Sets"
    ''' <summary>
    ''' Reads one stored table, accepting either form a stream may hold. A Hashtable gets its
    ''' OnDeserialization call so its entries are restored before use. A Dictionary(Of String,
    ''' String) is copied into a new Hashtable. A missing key, any other type, or any error yields
    ''' Nothing, and callers then keep an empty table.
    ''' </summary>
    Private Shared Function GetHTFromInfo(info As SerializationInfo, key As String) As Hashtable
        'Create the Hashtable info.  If there was something wrong then we will just load it blank
        Try
            Dim o = info.GetValue(key, GetType(Object))
            If TypeOf o Is Hashtable Then
                Dim ht = CType(o, Hashtable)
                Try
                    ' Exceptions from the callback are ignored, and the Hashtable is returned as
                    ' it stands.
                    CType(ht, IDeserializationCallback).OnDeserialization(Nothing)
                Catch
                End Try
                Return ht
            ElseIf TypeOf o Is Dictionary(Of String, String) Then
                ' Wrapping the dictionary in a Hashtable gives callers one type to enumerate,
                ' whichever form was stored.
                Dim ht As New Hashtable(CType(o, System.Collections.IDictionary))
                Return ht
            End If
        Catch
        End Try
        Return Nothing
    End Function
#End Region 'Gets and Sets

#Region "Serialize"
    ''' <summary>
    ''' Rebuilds a group from the keys suffixed with intIndex that GetObjectData writes. Field
    ''' initializers have already run, so every table starts empty and m_Options has no entries;
    ''' InitOptions is not called. Each block is gated by the version that introduced its fields, so
    ''' older streams leave later fields at their defaults. Any exception is logged and swallowed,
    ''' which leaves a partly filled group and skips the client queueing at the end.
    ''' </summary>
    Public Sub New(info As SerializationInfo, context As StreamingContext, intIndex As Integer)
        Try
            Dim SecurityVersionNumber As Integer
            ' A stream without this key throws here, so nothing at all is loaded and the group
            ' keeps its initializer defaults.
            SecurityVersionNumber = info.GetInt32("SecurityVersionNumber" & intIndex)
            m_PreviousVersion = SecurityVersionNumber
            ' Version 1 fields are the name, EnableAll, and the exact-name tables for read, write,
            ' both trend kinds and the three alarm areas, with their priority windows.
            If SecurityVersionNumber >= 1 Then
                m_GroupName = info.GetString("GroupName" & intIndex)
                m_EnableAll = info.GetBoolean("EnableAll" & intIndex)
                ' Loading the Default group sets SecurityEnableAll just as the EnableAll setter
                ' would, but without the setter's checks and notifications.
                If m_GroupName = "Default" Then SecurityEnableAll = m_EnableAll

                m_ReadTagsDisableAll = info.GetBoolean("ReadTagsDisableAll" & intIndex)
                ' Entries are copied as stored: keys are not upper-cased again, and a Nothing
                ' value becomes an empty string.
                Dim ReadTagsIncludeHashtable As Hashtable = GetHTFromInfo(info, "ReadTagsIncludeHashtable" & intIndex)
                ' A fresh dictionary replaces the initialized one, so a missing or unreadable
                ' table loads as empty rather than failing.
                Me.ReadTagsIncludeHashtable = New Dictionary(Of String, String)
                If ReadTagsIncludeHashtable IsNot Nothing Then
                    For Each okey In ReadTagsIncludeHashtable.Keys
                        Me.ReadTagsIncludeHashtable(okey.ToString) = If(ReadTagsIncludeHashtable(okey) Is Nothing, "", ReadTagsIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim ReadTagsDisableHashtable As Hashtable = GetHTFromInfo(info, "ReadTagsDisableHashtable" & intIndex)
                Me.ReadTagsDisableHashtable = New Dictionary(Of String, String)
                If ReadTagsDisableHashtable IsNot Nothing Then
                    For Each okey In ReadTagsDisableHashtable.Keys
                        Me.ReadTagsDisableHashtable(okey.ToString) = If(ReadTagsDisableHashtable(okey) Is Nothing, "", ReadTagsDisableHashtable(okey).ToString)
                    Next
                End If
                m_WriteTagsDisableAll = info.GetBoolean("WriteTagsDisableAll" & intIndex)
                Dim WriteTagsIncludeHashtable As Hashtable = GetHTFromInfo(info, "WriteTagsIncludeHashtable" & intIndex)
                Me.WriteTagsIncludeHashtable = New Dictionary(Of String, String)
                If WriteTagsIncludeHashtable IsNot Nothing Then
                    For Each okey In WriteTagsIncludeHashtable.Keys
                        Me.WriteTagsIncludeHashtable(okey.ToString) = If(WriteTagsIncludeHashtable(okey) Is Nothing, "", WriteTagsIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim WriteTagsDisableHashtable As Hashtable = GetHTFromInfo(info, "WriteTagsDisableHashtable" & intIndex)
                Me.WriteTagsDisableHashtable = New Dictionary(Of String, String)
                If WriteTagsDisableHashtable IsNot Nothing Then
                    For Each okey In WriteTagsDisableHashtable.Keys
                        Me.WriteTagsDisableHashtable(okey.ToString) = If(WriteTagsDisableHashtable(okey) Is Nothing, "", WriteTagsDisableHashtable(okey).ToString)
                    Next
                End If
                m_TrendRealTimeDisableAll = info.GetBoolean("TrendRealTimeDisableAll" & intIndex)
                Dim TrendRealTimeIncludeHashtable As Hashtable = GetHTFromInfo(info, "TrendRealTimeIncludeHashtable" & intIndex)
                Me.TrendRealTimeIncludeHashtable = New Dictionary(Of String, String)
                If TrendRealTimeIncludeHashtable IsNot Nothing Then
                    For Each okey In TrendRealTimeIncludeHashtable.Keys
                        Me.TrendRealTimeIncludeHashtable(okey.ToString) = If(TrendRealTimeIncludeHashtable(okey) Is Nothing, "", TrendRealTimeIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim TrendRealTimeDisableHashtable As Hashtable = GetHTFromInfo(info, "TrendRealTimeDisableHashtable" & intIndex)
                Me.TrendRealTimeDisableHashtable = New Dictionary(Of String, String)
                If TrendRealTimeDisableHashtable IsNot Nothing Then
                    For Each okey In TrendRealTimeDisableHashtable.Keys
                        Me.TrendRealTimeDisableHashtable(okey.ToString) = If(TrendRealTimeDisableHashtable(okey) Is Nothing, "", TrendRealTimeDisableHashtable(okey).ToString)
                    Next
                End If
                m_TrendHistoryDisableAll = info.GetBoolean("TrendHistoryDisableAll" & intIndex)
                Dim TrendHistoryIncludeHashtable As Hashtable = GetHTFromInfo(info, "TrendHistoryIncludeHashtable" & intIndex)
                Me.TrendHistoryIncludeHashtable = New Dictionary(Of String, String)
                If TrendHistoryIncludeHashtable IsNot Nothing Then
                    For Each okey In TrendHistoryIncludeHashtable.Keys
                        Me.TrendHistoryIncludeHashtable(okey.ToString) = If(TrendHistoryIncludeHashtable(okey) Is Nothing, "", TrendHistoryIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim TrendHistoryDisableHashtable As Hashtable = GetHTFromInfo(info, "TrendHistoryDisableHashtable" & intIndex)
                Me.TrendHistoryDisableHashtable = New Dictionary(Of String, String)
                If TrendHistoryDisableHashtable IsNot Nothing Then
                    For Each okey In TrendHistoryDisableHashtable.Keys
                        Me.TrendHistoryDisableHashtable(okey.ToString) = If(TrendHistoryDisableHashtable(okey) Is Nothing, "", TrendHistoryDisableHashtable(okey).ToString)
                    Next
                End If
                m_AlarmAckGroupsDisableAll = info.GetBoolean("AlarmAckGroupsDisableAll" & intIndex)
                Dim AlarmAckGroupsIncludeHashtable As Hashtable = GetHTFromInfo(info, "AlarmAckGroupsIncludeHashtable" & intIndex)
                Me.AlarmAckGroupsIncludeHashtable = New Dictionary(Of String, String)
                If AlarmAckGroupsIncludeHashtable IsNot Nothing Then
                    For Each okey In AlarmAckGroupsIncludeHashtable.Keys
                        Me.AlarmAckGroupsIncludeHashtable(okey.ToString) = If(AlarmAckGroupsIncludeHashtable(okey) Is Nothing, "", AlarmAckGroupsIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim AlarmAckGroupsDisableHashtable As Hashtable = GetHTFromInfo(info, "AlarmAckGroupsDisableHashtable" & intIndex)
                Me.AlarmAckGroupsDisableHashtable = New Dictionary(Of String, String)
                If AlarmAckGroupsDisableHashtable IsNot Nothing Then
                    For Each okey In AlarmAckGroupsDisableHashtable.Keys
                        Me.AlarmAckGroupsDisableHashtable(okey.ToString) = If(AlarmAckGroupsDisableHashtable(okey) Is Nothing, "", AlarmAckGroupsDisableHashtable(okey).ToString)
                    Next
                End If
                m_AlarmAckMinPriority = info.GetInt32("AlarmAckMinPriority" & intIndex)
                m_AlarmAckMaxPriority = info.GetInt32("AlarmAckMaxPriority" & intIndex)

                m_AlarmRealTimeGroupsDisableAll = info.GetBoolean("AlarmRealTimeGroupsDisableAll" & intIndex)
                Dim AlarmRealTimeGroupsIncludeHashtable As Hashtable = GetHTFromInfo(info, "AlarmRealTimeGroupsIncludeHashtable" & intIndex)
                Me.AlarmRealTimeGroupsIncludeHashtable = New Dictionary(Of String, String)
                If AlarmRealTimeGroupsIncludeHashtable IsNot Nothing Then
                    For Each okey In AlarmRealTimeGroupsIncludeHashtable.Keys
                        Me.AlarmRealTimeGroupsIncludeHashtable(okey.ToString) = If(AlarmRealTimeGroupsIncludeHashtable(okey) Is Nothing, "", AlarmRealTimeGroupsIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim AlarmRealTimeGroupsDisableHashtable As Hashtable = GetHTFromInfo(info, "AlarmRealTimeGroupsDisableHashtable" & intIndex)
                Me.AlarmRealTimeGroupsDisableHashtable = New Dictionary(Of String, String)
                If AlarmRealTimeGroupsDisableHashtable IsNot Nothing Then
                    For Each okey In AlarmRealTimeGroupsDisableHashtable.Keys
                        Me.AlarmRealTimeGroupsDisableHashtable(okey.ToString) = If(AlarmRealTimeGroupsDisableHashtable(okey) Is Nothing, "", AlarmRealTimeGroupsDisableHashtable(okey).ToString)
                    Next
                End If
                m_AlarmRealTimeMinPriority = info.GetInt32("AlarmRealTimeMinPriority" & intIndex)
                m_AlarmRealTimeMaxPriority = info.GetInt32("AlarmRealTimeMaxPriority" & intIndex)

                m_AlarmHistoryGroupsDisableAll = info.GetBoolean("AlarmHistoryGroupsDisableAll" & intIndex)
                Dim AlarmHistoryGroupsIncludeHashtable As Hashtable = GetHTFromInfo(info, "AlarmHistoryGroupsIncludeHashtable" & intIndex)
                Me.AlarmHistoryGroupsIncludeHashtable = New Dictionary(Of String, String)
                If AlarmHistoryGroupsIncludeHashtable IsNot Nothing Then
                    For Each okey In AlarmHistoryGroupsIncludeHashtable.Keys
                        Me.AlarmHistoryGroupsIncludeHashtable(okey.ToString) = If(AlarmHistoryGroupsIncludeHashtable(okey) Is Nothing, "", AlarmHistoryGroupsIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim AlarmHistoryGroupsDisableHashtable As Hashtable = GetHTFromInfo(info, "AlarmHistoryGroupsDisableHashtable" & intIndex)
                Me.AlarmHistoryGroupsDisableHashtable = New Dictionary(Of String, String)
                If AlarmHistoryGroupsDisableHashtable IsNot Nothing Then
                    For Each okey In AlarmHistoryGroupsDisableHashtable.Keys
                        Me.AlarmHistoryGroupsDisableHashtable(okey.ToString) = If(AlarmHistoryGroupsDisableHashtable(okey) Is Nothing, "", AlarmHistoryGroupsDisableHashtable(okey).ToString)
                    Next
                End If
                m_AlarmHistoryMinPriority = info.GetInt32("AlarmHistoryMinPriority" & intIndex)
                m_AlarmHistoryMaxPriority = info.GetInt32("AlarmHistoryMaxPriority" & intIndex)
                'Begin Options--------------------------------------------------------------
                If SecurityVersionNumber < 10 Then
                    ' Before version 10 the options were stored as one Hashtable. Its values are
                    ' copied as objects, and a failure here is ignored so the rest of the group
                    ' still loads.
                    Try
                        Dim OptionsHash As Hashtable = GetHTFromInfo(info, "OptionsHashtable" & intIndex)
                        m_Options = New Dictionary(Of String, Object) 'options hash table
                        If OptionsHash IsNot Nothing Then
                            For Each okey In OptionsHash.Keys
                                m_Options(okey.ToString) = OptionsHash(okey)
                            Next
                        End If
                    Catch
                    End Try
                Else
                    ' From version 10 the options are a count plus numbered key/value pairs. For
                    ' example, with intIndex 2 and two items the reader takes Options2Key0 with
                    ' Options2Value0, then Options2Key1 with Options2Value1.
                    Dim NumberOfItems As Integer = info.GetInt32("NumberOfItems" & intIndex)
                    If m_Options Is Nothing Then m_Options = New Dictionary(Of String, Object)
                    SyncLock m_Options
                        Dim OptionsKey As String
                        Dim OptionsDictionaryValue As Boolean
                        For i As Integer = 0 To NumberOfItems - 1
                            OptionsKey = info.GetString("Options" & intIndex.ToString & "Key" & i.ToString)
                            OptionsDictionaryValue = info.GetBoolean("Options" & intIndex.ToString & "Value" & i.ToString)
                            ' A key stored twice keeps the later value instead of throwing.
                            If m_Options.ContainsKey(OptionsKey) Then
                                m_Options(OptionsKey) = OptionsDictionaryValue
                            Else
                                m_Options.Add(OptionsKey, OptionsDictionaryValue)
                            End If
                        Next
                    End SyncLock
                End If
            End If
            ' Version 5 added the read and write prefix tables; older groups keep them empty.
            If SecurityVersionNumber >= 5 Then
                Dim ReadTagsThatStartWithIncludeHashtable As Hashtable = GetHTFromInfo(info, "ReadTagsThatStartWithIncludeHashtable" & intIndex)
                Me.ReadTagsThatStartWithIncludeHashtable = New Dictionary(Of String, String)
                If ReadTagsThatStartWithIncludeHashtable IsNot Nothing Then
                    For Each okey In ReadTagsThatStartWithIncludeHashtable.Keys
                        Me.ReadTagsThatStartWithIncludeHashtable(okey.ToString) = If(ReadTagsThatStartWithIncludeHashtable(okey) Is Nothing, "", ReadTagsThatStartWithIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim ReadTagsThatStartWithDisableHashtable As Hashtable = GetHTFromInfo(info, "ReadTagsThatStartWithDisableHashtable" & intIndex)
                Me.ReadTagsThatStartWithDisableHashtable = New Dictionary(Of String, String)
                If ReadTagsThatStartWithDisableHashtable IsNot Nothing Then
                    For Each okey In ReadTagsThatStartWithDisableHashtable.Keys
                        Me.ReadTagsThatStartWithDisableHashtable(okey.ToString) = If(ReadTagsThatStartWithDisableHashtable(okey) Is Nothing, "", ReadTagsThatStartWithDisableHashtable(okey).ToString)
                    Next
                End If
                Dim WriteTagsThatStartWithIncludeHashtable As Hashtable = GetHTFromInfo(info, "WriteTagsThatStartWithIncludeHashtable" & intIndex)
                Me.WriteTagsThatStartWithIncludeHashtable = New Dictionary(Of String, String)
                If WriteTagsThatStartWithIncludeHashtable IsNot Nothing Then
                    For Each okey In WriteTagsThatStartWithIncludeHashtable.Keys
                        Me.WriteTagsThatStartWithIncludeHashtable(okey.ToString) = If(WriteTagsThatStartWithIncludeHashtable(okey) Is Nothing, "", WriteTagsThatStartWithIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim WriteTagsThatStartWithDisableHashtable As Hashtable = GetHTFromInfo(info, "WriteTagsThatStartWithDisableHashtable" & intIndex)
                Me.WriteTagsThatStartWithDisableHashtable = New Dictionary(Of String, String)
                If WriteTagsThatStartWithDisableHashtable IsNot Nothing Then
                    For Each okey In WriteTagsThatStartWithDisableHashtable.Keys
                        Me.WriteTagsThatStartWithDisableHashtable(okey.ToString) = If(WriteTagsThatStartWithDisableHashtable(okey) Is Nothing, "", WriteTagsThatStartWithDisableHashtable(okey).ToString)
                    Next
                End If
            End If
            ' Version 7 added browse mode and its prefix tables. Older groups keep browse mode off
            ' with empty tables, so browsing is open once security is ready.
            If SecurityVersionNumber >= 7 Then
                m_BrowseTagsDisableAll = info.GetBoolean("BrowseTagsDisableAll" & intIndex)
                Dim BrowseTagsThatStartWithIncludeHashtable As Hashtable = GetHTFromInfo(info, "BrowseTagsThatStartWithIncludeHashtable" & intIndex)
                Me.BrowseTagsThatStartWithIncludeHashtable = New Dictionary(Of String, String)
                If BrowseTagsThatStartWithIncludeHashtable IsNot Nothing Then
                    For Each okey In BrowseTagsThatStartWithIncludeHashtable.Keys
                        Me.BrowseTagsThatStartWithIncludeHashtable(okey.ToString) = If(BrowseTagsThatStartWithIncludeHashtable(okey) Is Nothing, "", BrowseTagsThatStartWithIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim BrowseTagsThatStartWithDisableHashtable As Hashtable = GetHTFromInfo(info, "BrowseTagsThatStartWithDisableHashtable" & intIndex)
                Me.BrowseTagsThatStartWithDisableHashtable = New Dictionary(Of String, String)
                If BrowseTagsThatStartWithDisableHashtable IsNot Nothing Then
                    For Each okey In BrowseTagsThatStartWithDisableHashtable.Keys
                        Me.BrowseTagsThatStartWithDisableHashtable(okey.ToString) = If(BrowseTagsThatStartWithDisableHashtable(okey) Is Nothing, "", BrowseTagsThatStartWithDisableHashtable(okey).ToString)
                    Next
                End If
            End If
            ' For versions below 14, option migration is deferred to the first option call instead
            ' of being done here.
            If SecurityVersionNumber < 14 Then
                m_NeedOptionSet = True
            End If
            ' Version 15 added driver mode and its prefix tables. Older groups keep the
            ' initializer default, driver mode off, with empty tables.
            If SecurityVersionNumber >= 15 Then
                m_DriversDisableAll = info.GetBoolean("DriversDisableAll" & intIndex)
                Dim DriversThatStartWithIncludeHashtable As Hashtable = GetHTFromInfo(info, "DriversThatStartWithIncludeHashtable" & intIndex)
                Me.DriversThatStartWithIncludeHashtable = New Dictionary(Of String, String)
                If DriversThatStartWithIncludeHashtable IsNot Nothing Then
                    For Each okey In DriversThatStartWithIncludeHashtable.Keys
                        Me.DriversThatStartWithIncludeHashtable(okey.ToString) = If(DriversThatStartWithIncludeHashtable(okey) Is Nothing, "", DriversThatStartWithIncludeHashtable(okey).ToString)
                    Next
                End If
                Dim DriversThatStartWithDisableHashtable As Hashtable = GetHTFromInfo(info, "DriversThatStartWithDisableHashtable" & intIndex)
                Me.DriversThatStartWithDisableHashtable = New Dictionary(Of String, String)
                If DriversThatStartWithDisableHashtable IsNot Nothing Then
                    For Each okey In DriversThatStartWithDisableHashtable.Keys
                        Me.DriversThatStartWithDisableHashtable(okey.ToString) = If(DriversThatStartWithDisableHashtable(okey) Is Nothing, "", DriversThatStartWithDisableHashtable(okey).ToString)
                    Next
                End If
            End If
            ' From version 16 the dashboard level is stored as an integer and assigned straight to
            ' the enum. In a version 16 stream, values above 2 are clamped to 2.
            If SecurityVersionNumber >= 16 Then
                Dim DashboardAccessLevelInt = info.GetInt32("DashboardAccessLevel" & intIndex.ToString)
                If SecurityVersionNumber < 17 AndAlso DashboardAccessLevelInt > 2 Then DashboardAccessLevelInt = 2 'This accounts for the removal of the ForceSettings Version 17
                m_DashboardAccessLevel = DashboardAccessLevelInt
            Else 'Set the level based on the options settings
                ' Older streams derive the level from the stored dashboard options. A missing
                ' DashboardEditOptions, or one set True, gives Admin. When it is False, an enabled
                ' DashboardEditScreens selects Access before the comparisons with 0 below are
                ' applied.
                m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.Admin
                If m_Options.ContainsKey("DashboardEditOptions") Then
                    If CBool(m_Options("DashboardEditOptions")) Then
                        m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.Admin
                    Else
                        If m_Options.ContainsKey("DashboardEditScreens") AndAlso CBool(m_Options("DashboardEditScreens")) Then
                            m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.Access
                        End If
                        If m_DashboardAccessLevel = 0 AndAlso m_Options.ContainsKey("DashboardAccess") AndAlso CBool(m_Options("DashboardAccess")) Then
                            m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.No_x_Access
                        End If
                        If m_DashboardAccessLevel = 0 Then
                            m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.No_x_Access
                        End If
                    End If
                Else
                    m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.Admin
                End If
            End If
            ' Whatever was stored, a Default group ends loading at No_x_Access.
            If GroupName = "Default" Then m_DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.No_x_Access
            ' For streams below version 18, the Default group is granted GetTagGroupNames and
            ' GetTagNames, overwriting any stored values.
            If SecurityVersionNumber < 18 AndAlso m_GroupName = "Default" Then
                If m_Options Is Nothing Then m_Options = New Dictionary(Of String, Object)
                SyncLock m_Options
                    If m_Options.ContainsKey("GetTagGroupNames") Then
                        m_Options("GetTagGroupNames") = True
                    Else
                        m_Options.Add("GetTagGroupNames", True)
                    End If
                    If m_Options.ContainsKey("GetTagNames") Then
                        m_Options("GetTagNames") = True
                    Else
                        m_Options.Add("GetTagNames", True)
                    End If
                End SyncLock
            End If
            ' Every loaded group is queued in KillClientsWithUserHashTable and then
            ' ReadAccessChanged is called, just as a changed read setter does.
            SyncLock KillClientsWithUserHashTable
                If KillClientsWithUserHashTable.ContainsKey(m_GroupName) = False Then KillClientsWithUserHashTable.Add(m_GroupName, m_GroupName)
            End SyncLock
            ReadAccessChanged()
        Catch ex As Exception
            ' The logging itself is wrapped in its own Try, so a failure while logging cannot
            ' escape the constructor.
            Try
                If m_LogErrors Then
                    Dim StackTrace As String = ""
                    If ex.StackTrace IsNot Nothing Then StackTrace = ex.StackTrace
                    LogError("ClassSecurity: New: Main Exception: " & ex.Message & " StackTrace: " & StackTrace)
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Upgrades m_Options from the stored version to the current option set, adding each option a
    ''' later version introduced and granting it by default. The flag is cleared first, so the
    ''' migration runs at most once even if it throws partway. Each step adds only missing keys, so
    ''' options already present keep their values; the version 10 step instead derives SetOptions
    ''' and GetOptions from the individual options.
    ''' </summary>
    Private Sub SetupOptionFromPreviousVersion()
        Try
            m_NeedOptionSet = False
            ' Version 0 means the group was not loaded from a versioned stream, so there is
            ' nothing to upgrade.
            If m_PreviousVersion < 1 Then Exit Sub
            If m_Options Is Nothing Then m_Options = New Dictionary(Of String, Object)
            SyncLock m_Options
                If m_PreviousVersion < 2 Then
                    ' Groups below version 2 gain the time-frame sample-rate options, both
                    ' granted.
                    If m_Options.ContainsKey("GetAllowedTimeFrameSampleRates") = False Then m_Options.Add("GetAllowedTimeFrameSampleRates", True)
                    If m_Options.ContainsKey("SetAllowedTimeFrameSampleRates") = False Then m_Options.Add("SetAllowedTimeFrameSampleRates", True)
                End If
                If m_PreviousVersion < 3 Then
                    If m_Options.ContainsKey("GetOptionLoadDefaultUDPBroadcastConfiguration") = False Then m_Options.Add("GetOptionLoadDefaultUDPBroadcastConfiguration", True)
                    If m_Options.ContainsKey("GetOptionUDPBroadcastConfigurationFilePath") = False Then m_Options.Add("GetOptionUDPBroadcastConfigurationFilePath", True)
                    If m_Options.ContainsKey("SetOptionLoadDefaultUDPBroadcastConfiguration") = False Then m_Options.Add("SetOptionLoadDefaultUDPBroadcastConfiguration", True)
                    If m_Options.ContainsKey("SetOptionUDPBroadcastConfigurationFilePath") = False Then m_Options.Add("SetOptionUDPBroadcastConfigurationFilePath", True)

                    If m_Options.ContainsKey("SetUDPBroadcastParameters") = False Then m_Options.Add("SetUDPBroadcastParameters", True)
                    If m_Options.ContainsKey("GetUDPBroadcastParameters") = False Then m_Options.Add("GetUDPBroadcastParameters", True)
                    If m_Options.ContainsKey("AddUDPBroadcastIPAddress") = False Then m_Options.Add("AddUDPBroadcastIPAddress", True)
                    If m_Options.ContainsKey("DeleteUDPBroadcastIPAddress") = False Then m_Options.Add("DeleteUDPBroadcastIPAddress", True)
                    If m_Options.ContainsKey("GetUDPBroadcastIPAddresses") = False Then m_Options.Add("GetUDPBroadcastIPAddresses", True)
                    If m_Options.ContainsKey("LoadUDPBroadcast") = False Then m_Options.Add("LoadUDPBroadcast", True)
                    If m_Options.ContainsKey("SaveUDPBroadcast") = False Then m_Options.Add("SaveUDPBroadcast", True)
                End If
                If m_PreviousVersion < 4 Then
                    If m_Options.ContainsKey("GetRemoteSCADAHostServers") = False Then m_Options.Add("GetRemoteSCADAHostServers", True)
                    If m_Options.ContainsKey("SetRemoteSCADAHostServers") = False Then m_Options.Add("SetRemoteSCADAHostServers", True)
                    If m_Options.ContainsKey("SaveRemoteSCADAHostServers") = False Then m_Options.Add("SaveRemoteSCADAHostServers", True)
                    If m_Options.ContainsKey("LoadRemoteSCADAHostServers") = False Then m_Options.Add("LoadRemoteSCADAHostServers", True)
                    If m_Options.ContainsKey("AddRemoteSCADAHostServers") = False Then m_Options.Add("AddRemoteSCADAHostServers", True)
                    If m_Options.ContainsKey("DeleteRemoteSCADAHostServers") = False Then m_Options.Add("DeleteRemoteSCADAHostServers", True)

                    If m_Options.ContainsKey("GetOptionLoadDefaultRemoteSCADAHostServersConfiguration") = False Then m_Options.Add("GetOptionLoadDefaultRemoteSCADAHostServersConfiguration", True)
                    If m_Options.ContainsKey("GetOptionRemoteSCADAHostServersConfigurationFilePath") = False Then m_Options.Add("GetOptionRemoteSCADAHostServersConfigurationFilePath", True)
                    If m_Options.ContainsKey("SetOptionLoadDefaultRemoteSCADAHostServersConfiguration") = False Then m_Options.Add("SetOptionLoadDefaultRemoteSCADAHostServersConfiguration", True)
                    If m_Options.ContainsKey("SetOptionRemoteSCADAHostServersConfigurationFilePath") = False Then m_Options.Add("SetOptionRemoteSCADAHostServersConfigurationFilePath", True)
                End If
                ' Groups below version 6 are granted the alarm comment options and DeleteAlarms.
                If m_PreviousVersion < 6 Then
                    If m_Options.ContainsKey("AddAlarmComments") = False Then m_Options.Add("AddAlarmComments", True)
                    If m_Options.ContainsKey("EditAlarmComments") = False Then m_Options.Add("EditAlarmComments", True)
                    If m_Options.ContainsKey("DeleteAlarms") = False Then m_Options.Add("DeleteAlarms", True)
                End If
                If m_PreviousVersion < 10 Then
                    Dim SetOptionsList As New List(Of String) 'Contains all the set Options
                    Dim GetOptionsList As New List(Of String) 'Contains all the Get Options
                    GetOptionsList.Add("GetOptionsMaximumDataLoggingRecords")
                    GetOptionsList.Add("GetOptionsMaximumAlarmLoggingRecords")
                    GetOptionsList.Add("GetOptionsRetainAllRealtimeAlarms")
                    GetOptionsList.Add("GetOptionsRemoveOldAlarmsHours")
                    GetOptionsList.Add("GetOptionsDelayForAlarmLoggingAndNotification")
                    GetOptionsList.Add("GetOptionsClearHiAndLoAlarms")
                    GetOptionsList.Add("GetOptionsWriteWhenBad")
                    GetOptionsList.Add("GetOptionsOEMCode")
                    GetOptionsList.Add("GetOptionsLimitDiskBuffering")
                    GetOptionsList.Add("GetOptionsLimitDiskBufferingTime")
                    GetOptionsList.Add("GetOptionsClientPacketRate")
                    GetOptionsList.Add("GetOptionsIncludeOPCErrorsInAlarms")
                    GetOptionsList.Add("GetOptionsIncludeOPCErrorsInErrorLog")
                    GetOptionsList.Add("GetOptionsIncludeTagErrorsInAlarms")
                    GetOptionsList.Add("GetOptionsIncludeTagErrorsInErrorLog")
                    GetOptionsList.Add("GetOptionsDeleteLogErrors")
                    GetOptionsList.Add("GetOptionsDeleteLogErrorsDays")
                    GetOptionsList.Add("GetOptionsEnableTimeOnAndCountFile")
                    GetOptionsList.Add("GetOptionsTimeOnAndCountFilePath")
                    GetOptionsList.Add("GetOptionsEnableRetainTrendsFile")
                    GetOptionsList.Add("GetOptionsRetainTrendsFilePath")
                    GetOptionsList.Add("GetOptionsEnableRetainAlarmsFile")
                    GetOptionsList.Add("GetOptionsRetainAlarmsFilePath")
                    GetOptionsList.Add("GetOptionsStoreDataLogBufferToDisk")
                    GetOptionsList.Add("GetOptionsStoreDataLogBufferPath")

                    GetOptionsList.Add("GetOptionLoadDefaultTagConfiguration")
                    GetOptionsList.Add("GetOptionTagConfigurationFilePath")
                    GetOptionsList.Add("GetOptionLoadDefaultDBConfiguration")
                    GetOptionsList.Add("GetOptionDBConfigurationFilePath")
                    GetOptionsList.Add("GetOptionLoadDefaultAlarmDBConfiguration")
                    GetOptionsList.Add("GetOptionAlarmDBConfigurationFilePath")
                    GetOptionsList.Add("GetOptionLoadDefaultAlarmNotificationConfiguration")
                    GetOptionsList.Add("GetOptionAlarmNotificationConfigurationFilePath")
                    GetOptionsList.Add("GetOptionLoadDefaultReportConfiguration")
                    GetOptionsList.Add("GetOptionReportConfigurationFilePath")
                    GetOptionsList.Add("GetOptionLoadDefaultRecipeConfiguration")
                    GetOptionsList.Add("GetOptionRecipeConfigurationFilePath")
                    GetOptionsList.Add("GetOptionAutoRuntime")
                    GetOptionsList.Add("GetOptionStartRuntimeDelay")
                    GetOptionsList.Add("GetOptionOPCServerWatchDogRate")
                    GetOptionsList.Add("GetOptionTimeStampFromOPC")
                    GetOptionsList.Add("GetOptionLogErrors")
                    GetOptionsList.Add("GetOptionLogErrorsPath")
                    GetOptionsList.Add("GetOptionLogTransactions")
                    GetOptionsList.Add("GetOptionLogTransactionsPath")
                    GetOptionsList.Add("GetOptionsServiceUserName")
                    GetOptionsList.Add("GetOptionsEncryptedServicePassword")

                    SetOptionsList.Add("SetOptionsMaximumDataLoggingRecords")
                    SetOptionsList.Add("SetOptionsMaximumAlarmLoggingRecords")
                    SetOptionsList.Add("SetOptionsRetainAllRealtimeAlarms")
                    SetOptionsList.Add("SetOptionsRemoveOldAlarmsHours")
                    SetOptionsList.Add("SetOptionsDelayForAlarmLoggingAndNotification")
                    SetOptionsList.Add("SetOptionsClearHiAndLoAlarms")
                    SetOptionsList.Add("SetOptionsWriteWhenBad")
                    SetOptionsList.Add("SetOptionsOEMCode")
                    SetOptionsList.Add("SetOptionsLimitDiskBuffering")
                    SetOptionsList.Add("SetOptionsLimitDiskBufferingTime")
                    SetOptionsList.Add("SetOptionsClientPacketRate")
                    SetOptionsList.Add("SetOptionsIncludeOPCErrorsInAlarms")
                    SetOptionsList.Add("SetOptionsIncludeOPCErrorsInErrorLog")
                    SetOptionsList.Add("SetOptionsIncludeTagErrorsInAlarms")
                    SetOptionsList.Add("SetOptionsIncludeTagErrorsInErrorLog")
                    SetOptionsList.Add("SetOptionsDeleteLogErrors")
                    SetOptionsList.Add("SetOptionsDeleteLogErrorsDays")
                    SetOptionsList.Add("SetOptionsEnableTimeOnAndCountFile")
                    SetOptionsList.Add("SetOptionsTimeOnAndCountFilePath")
                    SetOptionsList.Add("SetOptionsEnableRetainTrendsFile")
                    SetOptionsList.Add("SetOptionsRetainTrendsFilePath")
                    SetOptionsList.Add("SetOptionsEnableRetainAlarmsFile")
                    SetOptionsList.Add("SetOptionsRetainAlarmsFilePath")
                    SetOptionsList.Add("SetOptionsStoreDataLogBufferToDisk")
                    SetOptionsList.Add("SetOptionsStoreDataLogBufferPath")

                    SetOptionsList.Add("SetOptionLoadDefaultTagConfiguration")
                    SetOptionsList.Add("SetOptionTagConfigurationFilePath")
                    SetOptionsList.Add("SetOptionLoadDefaultDBConfiguration")
                    SetOptionsList.Add("SetOptionDBConfigurationFilePath")
                    SetOptionsList.Add("SetOptionLoadDefaultAlarmDBConfiguration")
                    SetOptionsList.Add("SetOptionAlarmDBConfigurationFilePath")
                    SetOptionsList.Add("SetOptionLoadDefaultAlarmNotificationConfiguration")
                    SetOptionsList.Add("SetOptionAlarmNotificationConfigurationFilePath")
                    SetOptionsList.Add("SetOptionLoadDefaultReportConfiguration")
                    SetOptionsList.Add("SetOptionReportConfigurationFilePath")
                    SetOptionsList.Add("SetOptionLoadDefaultRecipeConfiguration")
                    SetOptionsList.Add("SetOptionRecipeConfigurationFilePath")
                    SetOptionsList.Add("SetOptionAutoRuntime")
                    SetOptionsList.Add("SetOptionStartRuntimeDelay")
                    SetOptionsList.Add("SetOptionOPCServerWatchDogRate")
                    SetOptionsList.Add("SetOptionTimeStampFromOPC")
                    SetOptionsList.Add("SetOptionLogErrors")
                    SetOptionsList.Add("SetOptionLogErrorsPath")
                    SetOptionsList.Add("SetOptionLogTransactions")
                    SetOptionsList.Add("SetOptionLogTransactionsPath")
                    SetOptionsList.Add("SetOptionsServiceUserName")
                    SetOptionsList.Add("SetOptionsEncryptedServicePassword")

                    GetOptionsList.Add("GetOptionLoadDefaultUDPBroadcastConfiguration")
                    GetOptionsList.Add("GetOptionUDPBroadcastConfigurationFilePath")
                    SetOptionsList.Add("SetOptionLoadDefaultUDPBroadcastConfiguration")
                    SetOptionsList.Add("SetOptionUDPBroadcastConfigurationFilePath")

                    GetOptionsList.Add("GetOptionLoadDefaultRemoteSCADAHostServersConfiguration")
                    GetOptionsList.Add("GetOptionRemoteSCADAHostServersConfigurationFilePath")
                    SetOptionsList.Add("SetOptionLoadDefaultRemoteSCADAHostServersConfiguration")
                    SetOptionsList.Add("SetOptionRemoteSCADAHostServersConfigurationFilePath")

                    ' SetOptions becomes False as soon as one listed Set* option is present and
                    ' False, overwriting any stored SetOptions. For example, SetOptionsOEMCode
                    ' False yields SetOptions False. If none is False, an existing SetOptions
                    ' keeps its value and a missing one is added as True.
                    For Each SetOptionI As String In SetOptionsList
                        If m_Options.ContainsKey(SetOptionI) Then
                            'If the option existed then copy it to the SetOptions
                            If CBool(m_Options(SetOptionI)) = False Then
                                If m_Options.ContainsKey("SetOptions") Then
                                    m_Options("SetOptions") = False
                                Else
                                    m_Options.Add("SetOptions", False)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                    If m_Options.ContainsKey("SetOptions") = False Then m_Options.Add("SetOptions", True)
                    ' GetOptions is derived the same way from the Get* list, independently of
                    ' SetOptions.
                    For Each GetOptionI As String In GetOptionsList
                        If m_Options.ContainsKey(GetOptionI) Then
                            'If the option existed then copy it to the GetOptions
                            If CBool(m_Options(GetOptionI)) = False Then
                                If m_Options.ContainsKey("GetOptions") Then
                                    m_Options("GetOptions") = False
                                Else
                                    m_Options.Add("GetOptions", False)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                    If m_Options.ContainsKey("GetOptions") = False Then m_Options.Add("GetOptions", True)
                End If
                ' The custom object options are a separate version 10 addition, granted when
                ' missing.
                If m_PreviousVersion < 10 Then
                    If m_Options.ContainsKey("GetCustomObjectNames") = False Then m_Options.Add("GetCustomObjectNames", True)
                    If m_Options.ContainsKey("SetCustomObject") = False Then m_Options.Add("SetCustomObject", True)
                    If m_Options.ContainsKey("GetCustomObject") = False Then m_Options.Add("GetCustomObject", True)
                    If m_Options.ContainsKey("DeleteCustomObject") = False Then m_Options.Add("DeleteCustomObject", True)
                    If m_Options.ContainsKey("ClearCustomObjects") = False Then m_Options.Add("ClearCustomObjects", True)
                End If
                If m_PreviousVersion < 11 Then
                    If m_Options.ContainsKey("BrowseFiles") = False Then m_Options.Add("BrowseFiles", True)
                End If
                ' UpdateOASVersion inherits the KillLicense permission when that option exists.
                ' Otherwise it is added as False, unlike the earlier steps, which grant by
                ' default.
                If m_PreviousVersion < 12 Then
                    If m_Options.ContainsKey("UpdateOASVersion") = False Then
                        If m_Options.ContainsKey("KillLicense") Then
                            m_Options.Add("UpdateOASVersion", m_Options("KillLicense"))
                        Else
                            m_Options.Add("UpdateOASVersion", False)
                        End If
                    End If
                End If
                ' The driver options copy the matching tag options: AddTag to AddDriver, DeleteTag
                ' to DeleteDriver, GetTagNames to GetDriverNames, and the tag parameter options to
                ' the driver parameter options. A missing source option gives False.
                If m_PreviousVersion < 14 Then
                    If m_Options.ContainsKey("AddDriver") = False Then
                        If m_Options.ContainsKey("AddTag") Then
                            m_Options.Add("AddDriver", m_Options("AddTag"))
                        Else
                            m_Options.Add("AddDriver", False)
                        End If
                    End If
                    If m_Options.ContainsKey("DeleteDriver") = False Then
                        If m_Options.ContainsKey("DeleteTag") Then
                            m_Options.Add("DeleteDriver", m_Options("DeleteTag"))
                        Else
                            m_Options.Add("DeleteDriver", False)
                        End If
                    End If

                    If m_Options.ContainsKey("GetDriverNames") = False Then
                        If m_Options.ContainsKey("GetTagNames") Then
                            m_Options.Add("GetDriverNames", m_Options("GetTagNames"))
                        Else
                            m_Options.Add("GetDriverNames", False)
                        End If
                    End If
                    If m_Options.ContainsKey("SetDriverParameter") = False Then
                        If m_Options.ContainsKey("SetTagParameter") Then
                            m_Options.Add("SetDriverParameter", m_Options("SetTagParameter"))
                        Else
                            m_Options.Add("SetDriverParameter", False)
                        End If
                    End If
                    If m_Options.ContainsKey("GetDriverParameter") = False Then
                        If m_Options.ContainsKey("GetTagParameter") Then
                            m_Options.Add("GetDriverParameter", m_Options("GetTagParameter"))
                        Else
                            m_Options.Add("GetDriverParameter", False)
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassSecurity: SetupOptionFromPreviousVersion: Main Exception: " & ex.Message) 'Setup Option From Previous Version
        End Try
    End Sub

    ''' <summary>
    ''' Writes the group into a SerializationInfo shared with other groups by suffixing every key
    ''' with intIndex, always as version 18. Tables are written as Hashtable copies, which
    ''' GetHTFromInfo reads back. Options are written as a count plus numbered key/value pairs, each
    ''' value forced to Boolean by CBool. A new persisted field needs a key here, a version-gated
    ''' read in the constructor and a higher version number.
    ''' </summary>
    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext, intIndex As Integer)
        Try
            Dim SecurityVersionNumber As Integer = 18
            info.AddValue("SecurityVersionNumber" & intIndex, SecurityVersionNumber)
            info.AddValue("GroupName" & intIndex, m_GroupName)
            info.AddValue("EnableAll" & intIndex, m_EnableAll)
            info.AddValue("ReadTagsDisableAll" & intIndex, m_ReadTagsDisableAll)
            ' New Hashtable copies the dictionary's current entries, so the stored table is
            ' independent of later changes to the group.
            info.AddValue("ReadTagsIncludeHashtable" & intIndex, New Hashtable(ReadTagsIncludeHashtable))
            info.AddValue("ReadTagsDisableHashtable" & intIndex, New Hashtable(ReadTagsDisableHashtable))
            info.AddValue("WriteTagsDisableAll" & intIndex, m_WriteTagsDisableAll)
            info.AddValue("WriteTagsIncludeHashtable" & intIndex, New Hashtable(WriteTagsIncludeHashtable))
            info.AddValue("WriteTagsDisableHashtable" & intIndex, New Hashtable(WriteTagsDisableHashtable))
            info.AddValue("TrendRealTimeDisableAll" & intIndex, m_TrendRealTimeDisableAll)
            info.AddValue("TrendRealTimeIncludeHashtable" & intIndex, New Hashtable(TrendRealTimeIncludeHashtable))
            info.AddValue("TrendRealTimeDisableHashtable" & intIndex, New Hashtable(TrendRealTimeDisableHashtable))
            info.AddValue("TrendHistoryDisableAll" & intIndex, m_TrendHistoryDisableAll)
            info.AddValue("TrendHistoryIncludeHashtable" & intIndex, New Hashtable(TrendHistoryIncludeHashtable))
            info.AddValue("TrendHistoryDisableHashtable" & intIndex, New Hashtable(TrendHistoryDisableHashtable))
            info.AddValue("AlarmAckGroupsDisableAll" & intIndex, m_AlarmAckGroupsDisableAll)
            info.AddValue("AlarmAckGroupsIncludeHashtable" & intIndex, New Hashtable(AlarmAckGroupsIncludeHashtable))
            info.AddValue("AlarmAckGroupsDisableHashtable" & intIndex, New Hashtable(AlarmAckGroupsDisableHashtable))
            info.AddValue("AlarmAckMinPriority" & intIndex, m_AlarmAckMinPriority)
            info.AddValue("AlarmAckMaxPriority" & intIndex, m_AlarmAckMaxPriority)
            info.AddValue("AlarmRealTimeGroupsDisableAll" & intIndex, m_AlarmRealTimeGroupsDisableAll)
            info.AddValue("AlarmRealTimeGroupsIncludeHashtable" & intIndex, New Hashtable(AlarmRealTimeGroupsIncludeHashtable))
            info.AddValue("AlarmRealTimeGroupsDisableHashtable" & intIndex, New Hashtable(AlarmRealTimeGroupsDisableHashtable))
            info.AddValue("AlarmRealTimeMinPriority" & intIndex, m_AlarmRealTimeMinPriority)
            info.AddValue("AlarmRealTimeMaxPriority" & intIndex, m_AlarmRealTimeMaxPriority)
            info.AddValue("AlarmHistoryGroupsDisableAll" & intIndex, m_AlarmHistoryGroupsDisableAll)
            info.AddValue("AlarmHistoryGroupsIncludeHashtable" & intIndex, New Hashtable(AlarmHistoryGroupsIncludeHashtable))
            info.AddValue("AlarmHistoryGroupsDisableHashtable" & intIndex, New Hashtable(AlarmHistoryGroupsDisableHashtable))
            info.AddValue("AlarmHistoryMinPriority" & intIndex, m_AlarmHistoryMinPriority)
            info.AddValue("AlarmHistoryMaxPriority" & intIndex, m_AlarmHistoryMaxPriority)
            info.AddValue("ReadTagsThatStartWithIncludeHashtable" & intIndex, New Hashtable(ReadTagsThatStartWithIncludeHashtable))
            info.AddValue("ReadTagsThatStartWithDisableHashtable" & intIndex, New Hashtable(ReadTagsThatStartWithDisableHashtable))
            info.AddValue("WriteTagsThatStartWithIncludeHashtable" & intIndex, New Hashtable(WriteTagsThatStartWithIncludeHashtable))
            info.AddValue("WriteTagsThatStartWithDisableHashtable" & intIndex, New Hashtable(WriteTagsThatStartWithDisableHashtable))
            info.AddValue("BrowseTagsDisableAll" & intIndex, m_BrowseTagsDisableAll)
            info.AddValue("BrowseTagsThatStartWithIncludeHashtable" & intIndex, New Hashtable(BrowseTagsThatStartWithIncludeHashtable))
            info.AddValue("BrowseTagsThatStartWithDisableHashtable" & intIndex, New Hashtable(BrowseTagsThatStartWithDisableHashtable))
            info.AddValue("DriversDisableAll" & intIndex, m_DriversDisableAll)
            info.AddValue("DriversThatStartWithIncludeHashtable" & intIndex, New Hashtable(DriversThatStartWithIncludeHashtable))
            info.AddValue("DriversThatStartWithDisableHashtable" & intIndex, New Hashtable(DriversThatStartWithDisableHashtable))
            ' Keys are numbered in enumeration order from 0, and the count is written first, so
            ' the reader can loop from 0 to NumberOfItems - 1.
            If m_Options Is Nothing Then m_Options = New Dictionary(Of String, Object)
            SyncLock m_Options
                Dim NumberOfItems As Integer = m_Options.Count
                info.AddValue("NumberOfItems" & intIndex, NumberOfItems)
                Dim CurrentCount As Integer = 0
                Dim OptionsKey As String
                Dim OptionsDictionaryValue As Boolean
                For Each KeyValueI As KeyValuePair(Of String, Object) In m_Options
                    OptionsKey = KeyValueI.Key
                    ' A value that CBool cannot convert throws here, so the remaining options and
                    ' the dashboard level are not written.
                    OptionsDictionaryValue = CBool(KeyValueI.Value)
                    info.AddValue("Options" & intIndex.ToString & "Key" & CurrentCount.ToString, OptionsKey)
                    info.AddValue("Options" & intIndex.ToString & "Value" & CurrentCount.ToString, OptionsDictionaryValue)
                    CurrentCount += 1
                Next
            End SyncLock
            ' Stored as the enum's integer value; the constructor assigns it back directly and
            ' clamps it only for version 16 streams.
            Dim DashboardAccessLevelInt As Integer = m_DashboardAccessLevel
            info.AddValue("DashboardAccessLevel" & intIndex, DashboardAccessLevelInt)
        Catch ex As Exception
            ' Errors are only logged; the caller is not told that the info may be incomplete.
            If m_LogErrors Then LogError("ClassSecurity: GetObjectData: Main Exception: " & ex.Message) 'Get Object Data Security
        End Try
    End Sub
#End Region 'Serialize Class Stuff

End Class 'ClassSecurity
