' Imports security groups from delimited text, creating each group not found by name and applying
' every recognised column through one parameter call per row. After two access checks, the first
' line is read as the header: the character after Group Name becomes the delimiter, each known
' heading gets its CSV position, and each present heading gets a slot in two aligned lists of
' parameter names and values. Each later line is split by a quote-aware scanner, checked against
' the header's field count, copied slot by slot and applied. Version 2 then replaces lists on
' existing groups, and one save follows when any group was added or updated.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Management

Partial Class OASSecurity
    ''' <summary>
    ''' In version 1, SecurityStrings holds the CSV lines. In version 2 or later it holds one label
    ''' per element of CSVArrays, and CSVArrays is read only in that case. The user name and
    ''' encrypted password are never examined here. They are handed on unchanged to both access
    ''' checks, to SecureAddSecurity for each group that is not found, and to
    ''' SecureSetSecurity_Parameter_Values for each accepted row.
    ''' </summary>
    Friend Shared Function SecureCSVImportSecurities(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal SecurityStrings() As String, ByVal Version As Integer, ByVal CSVArrays() As Object) As String()
        ' The result always has two elements. Element 0 is "Success" or "Error", and element 1 is
        ' the message.
        Dim ReturnValues(1) As String
        ' Holds the status pair that SecureAddSecurity returns for the current row. Only element 0
        ' is read, and only the exact text Success lets the row go on to the follow-up lookup. A
        ' Nothing result or any other first element leaves the row without a group.
        Dim AddGroupReturnValues() As String

        ' The same variable is passed to both access checks. Whatever text it holds after a
        ' failing check is appended under the fixed refusal text. Because it starts empty, a check
        ' that leaves it untouched produces only the fixed text followed by two blank line breaks.
        Dim ErrorMessage As String = ""
        ' Both the add-group right and the set-parameter right are required. Either failing
        ' returns before any line is read, and the two messages tell the caller which right was
        ' refused.
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddSecurityGroup", ErrorMessage, True) = False Then
            ReturnValues(0) = "Error"
            ' The message is built as the fixed text, two line breaks, then ErrorMessage. A caller
            ' showing it gets the refused right on the first line and the reason from the check
            ' below it.
            ReturnValues(1) = "Invalid Security Access for Adding Security Group" & vbCrLf & vbCrLf & ErrorMessage
            Return ReturnValues
        End If

        ' This check runs even when the first one passed, because the import both creates groups
        ' and sets their parameters.
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetSecurityParameter", ErrorMessage, True) = False Then
            ReturnValues(0) = "Error"
            ' Reaching this refusal means the add-group check already passed, so the text names
            ' only the parameter-setting right and does not repeat the first one.
            ReturnValues(1) = "Invalid Security Access for Importing Security Parameters" & vbCrLf & vbCrLf & ErrorMessage
            Return ReturnValues
        End If

        Const SuccessMessage As String = "? Security Groups Imported Successfully"
        ' Starting empty is what makes the first pass of the line loop treat its line as the
        ' header. Any other starting value would send the header line down the data-row path,
        ' where it would fail the field count or be applied as a group.
        Dim SuccessString As String = ""
        ' Collects the numbers of failed data rows as text. At the end, an empty value is the only
        ' way to get a Success result, so any row that never reaches the parameter call turns the
        ' whole result into Error.
        Dim ErrorString As String = ""
        ' Despite its name, this is the loop variable over SecurityStrings. It holds the header on
        ' the first pass and one data row on each later pass, and both the header branch and the
        ' data branch read it.
        Dim ColumnHeadingString As String = ""

        ' Set once from the header split and never changed afterwards. For a header of Group
        ' Name,Enable All,Add Tag it is 3, so a row must yield exactly three values, even when one
        ' of those values is an empty field between two delimiters.
        Dim NumberOfEntries As Integer = 0

        ' Holds the header fields only. Data rows are split into their own ValueStrings array by
        ' the character scanner and never touch this array.
        Dim Entries() As String
        ' The added and updated counters are independent. A row adds to at most one of them.
        Dim NumberOfGroupsAdded As Integer = 0
        Dim AddUser As Boolean
        ' Raised only for rows whose group was found by the first lookup, after that row's
        ' parameter call has been made. Rows that created their group raise only the added
        ' counter.
        Dim NumberOfGroupsUpdated As Integer = 0
        ' RowCount counts data rows only. It numbers the rows listed in ErrorString.
        Dim RowCount As Integer = 0
        ' Used twice within the header pass. First it holds where the text Group Name starts
        ' inside the header line, then it is reset and becomes the running zero-based column
        ' position while headings are matched.
        Dim Counter As Integer
        ' Despite its name, this holds the length of the current data line. Both the outer
        ' character scan and the quoted scan use it as their bound, so for a line of 14 characters
        ' the last index visited is 13.
        Dim CommaLocation As Integer
        ' The outer scan position over the data line. The quoted scan moves it forward past a
        ' quoted field, so the outer loop does not read those characters a second time once the
        ' field has been pushed.
        Dim CharNumber As Integer
        ' Holds the one character being added to the current field on the unquoted path.
        Dim OneChar As String
        ' Collects the characters of the field being scanned. It is emptied after every push, so
        ' any text still in it when the line ends belongs to the last field.
        Dim EntryString As String
        ' Holds the group for the current row, whether it was found by name or created by the add
        ' path. It is reused later in the version 2 pass for the group named by each label.
        Dim Security As ClassSecurity
        ' Set from the Group Name column for table rows. In the version 2 pass it is set from the
        ' text that follows a marker in each label.
        Dim SecurityName As String
        ' QuoteCount and LastCharacterQuote carry the quote state for one quoted field while a
        ' data row is parsed.
        Dim QuoteCount As Integer
        ' True only when the character just added was the first quote of a doubled pair. The next
        ' character, which is the second quote, is then skipped instead of added.
        Dim LastCharacterQuote As Boolean
        Dim CharacterCounter As Integer
        ' Comma is the default delimiter. It is replaced only when a character follows Group Name
        ' in the header.
        Dim Delimiter As String = ","
        ' Each Group variable holds the zero-based CSV column position of its heading, or -1 when
        ' the header lacks that heading.
        Dim GroupName As Integer = -1
        ' Enable All and the Disable All columns that follow each map to one parameter. A value
        ' left at -1 means the heading was absent. Both the slot block and the copy block for that
        ' column are then skipped, so its parameter name never appears in ColumnHeadings for any
        ' row.
        Dim GroupEnableAll As Integer = -1
        Dim GroupDisableAllTagReads As Integer = -1
        Dim GroupDisableAllTagWrites As Integer = -1
        Dim GroupDisableAllTrendRealTime As Integer = -1
        Dim GroupDisableAllTrendHistory As Integer = -1
        Dim GroupDisableAllTagBrowseAccesses As Integer = -1
        Dim GroupDisableAllDrivers As Integer = -1
        Dim GroupDisableAllAlarmAckGroups As Integer = -1
        ' The acknowledge, real-time and history priority columns come in min and max pairs. Each
        ' value is copied as the trimmed text of its cell. This method does no conversion and does
        ' not compare a min with its max.
        Dim GroupAlarmAckMinPriority As Integer = -1
        Dim GroupAlarmAckMaxPriority As Integer = -1
        Dim GroupDisableAllAlarmRealTimeGroups As Integer = -1
        Dim GroupAlarmRealTimeMinPriority As Integer = -1
        Dim GroupAlarmRealTimeMaxPriority As Integer = -1
        Dim GroupDisableAllAlarmHistoryGroups As Integer = -1
        Dim GroupAlarmHistoryMinPriority As Integer = -1
        Dim GroupAlarmHistoryMaxPriority As Integer = -1
        ' These are the runtime control and status columns. Like every other column they start at
        ' -1, and only an exact heading match in the header gives them a CSV position.
        Dim GroupStartRuntime As Integer = -1
        Dim GroupStopRuntime As Integer = -1
        Dim GroupGetSystemStatus As Integer = -1
        Dim GroupBrowseOPCServers As Integer = -1
        Dim GroupGetNetworkNodeNames As Integer = -1
        Dim GroupGetAlarmGroupNames As Integer = -1

        ' When present, these four columns take their slots right after Add Alarms
        ' Programmatically, in the order declared here, whatever order they have in the CSV.
        Dim GroupAddAlarmsProgrammatically As Integer = -1
        Dim GroupDeleteAlarms As Integer = -1
        Dim GroupAddAlarmComments As Integer = -1
        Dim GroupEditAlarmComments As Integer = -1

        ' These are the tag structure columns. If only Group Name and these eight headings are
        ' present, they take slots 1 to 8 in the order declared here: AddTagGroup 1, AddTag 2, up
        ' to GetTagNames 8. This holds even if the CSV lists them in reverse.
        Dim GroupAddTagGroup As Integer = -1
        Dim GroupAddTag As Integer = -1
        Dim GroupDeleteTagGroup As Integer = -1
        Dim GroupRenameTagGroup As Integer = -1

        Dim GroupDeleteTag As Integer = -1
        Dim GroupDeleteAllTags As Integer = -1
        Dim GroupGetTagGroupNames As Integer = -1
        Dim GroupGetTagNames As Integer = -1

        Dim GroupSetTagParameter As Integer = -1
        Dim GroupGetTagParameter As Integer = -1

        ' The driver columns get their slots after the tag parameter slots and before the
        ' Dashboard Access Level slot. Each one is optional on its own.
        Dim GroupAddDriver As Integer = -1
        Dim GroupDeleteDriver As Integer = -1
        Dim GroupGetDriverNames As Integer = -1
        Dim GroupSetDriverParameter As Integer = -1
        Dim GroupGetDriverParameter As Integer = -1

        ' Of the columns declared in this group, only Dashboard Access Level has its cell text
        ' converted before storage. Every other column here is copied into its slot as plain text.
        Dim GroupDashboardAccessLevel As Integer = -1
        Dim GroupSaveTagConfiguration As Integer = -1
        Dim GroupLoadTagConfiguration As Integer = -1
        Dim GroupGetTrendPointTagNames As Integer = -1
        Dim GroupGetHistoryTagNames As Integer = -1
        Dim GroupGetDataLoggingGroupNames As Integer = -1

        ' The data logging columns come as add, delete, set, get, save and load. In slot order
        ' this family is preceded by its get-names column, and the alarm logging family declared
        ' after it follows the same shape.
        Dim GroupAddDataLoggingGroup As Integer = -1
        Dim GroupDeleteDataLoggingGroup As Integer = -1
        Dim GroupSetDataLoggingParameter As Integer = -1
        Dim GroupGetDataLoggingParameter As Integer = -1
        Dim GroupSaveDataLoggingConfiguration As Integer = -1
        Dim GroupLoadDataLoggingConfiguration As Integer = -1
        Dim GroupGetAlarmLoggingGroupNames As Integer = -1
        Dim GroupAddAlarmLoggingGroup As Integer = -1
        Dim GroupDeleteAlarmLoggingGroup As Integer = -1
        Dim GroupSetAlarmLoggingParameter As Integer = -1
        Dim GroupGetAlarmLoggingParameter As Integer = -1
        Dim GroupSaveAlarmLoggingConfiguration As Integer = -1
        Dim GroupLoadAlarmLoggingConfiguration As Integer = -1
        Dim GroupGetAlarmNotificationGroupNames As Integer = -1

        ' The alarm notification columns follow the same six-verb shape. Each column is
        ' independent, so a file can carry Add Alarm Notification Group without Delete Alarm
        ' Notification Group and the row is still accepted.
        Dim GroupAddAlarmNotificationGroup As Integer = -1
        Dim GroupDeleteAlarmNotificationGroup As Integer = -1
        Dim GroupSetAlarmNotificationParameter As Integer = -1
        Dim GroupGetAlarmNotificationParameter As Integer = -1
        Dim GroupSaveAlarmNotificationConfiguration As Integer = -1
        Dim GroupLoadAlarmNotificationConfiguration As Integer = -1
        Dim GroupGetReportNames As Integer = -1

        ' The report and recipe columns follow the same six-verb pattern. Each family's get-names
        ' column sits just before its add column in both the heading map and the slot order.
        Dim GroupAddReport As Integer = -1
        Dim GroupDeleteReport As Integer = -1
        Dim GroupSetReportParameter As Integer = -1
        Dim GroupGetReportParameter As Integer = -1
        Dim GroupSaveReportConfiguration As Integer = -1
        Dim GroupLoadReportConfiguration As Integer = -1
        Dim GroupGetRecipeNames As Integer = -1

        Dim GroupAddRecipe As Integer = -1
        Dim GroupDeleteRecipe As Integer = -1
        Dim GroupSetRecipeParameter As Integer = -1
        Dim GroupGetRecipeParameter As Integer = -1
        Dim GroupSaveRecipeConfiguration As Integer = -1
        Dim GroupLoadRecipeConfiguration As Integer = -1
        Dim GroupGetDataRouteGroupNames As Integer = -1

        ' The data route columns use the same six-verb shape. They are followed by the
        ' security-group and user columns, whose values are copied into their slots like any other
        ' text.
        Dim GroupAddDataRouteGroup As Integer = -1
        Dim GroupDeleteDataRouteGroup As Integer = -1
        Dim GroupSetDataRouteParameter As Integer = -1
        Dim GroupGetDataRouteParameter As Integer = -1
        Dim GroupSaveDataRouteConfiguration As Integer = -1
        Dim GroupLoadDataRouteConfiguration As Integer = -1
        Dim GroupGetSecurityGroupNames As Integer = -1

        ' These column positions hold values for the imported group. The caller's own rights were
        ' checked once at the start by ValidUserID and are not read from these columns.
        Dim GroupAddSecurityGroup As Integer = -1
        Dim GroupRemoveSecurityGroup As Integer = -1
        Dim GroupSetSecurityParameter As Integer = -1
        Dim GroupGetSecurityParameter As Integer = -1
        Dim GroupGetSecurityUserNames As Integer = -1

        ' GroupAddUser holds a column position. The Boolean AddUser declared earlier is a separate
        ' per-row flag and has no tie to this column.
        Dim GroupAddUser As Integer = -1
        Dim GroupRemoveUser As Integer = -1
        Dim GroupSetUserParameter As Integer = -1
        Dim GroupGetUserParameter As Integer = -1

        ' Save Security and Load Security come before the long run of Get Options columns, both in
        ' the heading map and in the slot order.
        Dim GroupSaveSecurity As Integer = -1
        Dim GroupLoadSecurity As Integer = -1
        ' Each Get Options column that begins here has a Set Options twin further down with the
        ' same suffix. The two are mapped, slotted and copied independently, so a file may carry
        ' either one alone.
        Dim GroupGetOptionsMaximumDataLoggingRecords As Integer = -1
        Dim GroupGetOptionsMaximumAlarmLoggingRecords As Integer = -1
        Dim GroupGetOptionsRetainAllRealtimeAlarms As Integer = -1
        Dim GroupGetOptionsRemoveOldAlarmsHours As Integer = -1
        Dim GroupGetOptionsDelayForAlarmLoggingAndNotification As Integer = -1
        Dim GroupGetOptionsClearHiAndLoAlarms As Integer = -1
        Dim GroupGetOptionsWriteWhenBad As Integer = -1
        Dim GroupGetOptionsOEMCode As Integer = -1
        Dim GroupGetOptionsLimitDiskBuffering As Integer = -1
        Dim GroupGetOptionsLimitDiskBufferingTime As Integer = -1
        Dim GroupGetOptionsClientPacketRate As Integer = -1
        Dim GroupGetOptionsIncludeOPCErrorsInAlarms As Integer = -1
        Dim GroupGetOptionsIncludeOPCErrorsInErrorLog As Integer = -1
        Dim GroupGetOptionsIncludeTagErrorsInAlarms As Integer = -1
        Dim GroupGetOptionsIncludeTagErrorsInErrorLog As Integer = -1
        Dim GroupGetOptionsDeleteLogErrors As Integer = -1

        Dim GroupGetOptionsDeleteLogErrorsDays As Integer = -1
        Dim GroupGetOptionsEnableTimeOnAndCountFile As Integer = -1
        Dim GroupGetOptionsTimeOnAndCountFilePath As Integer = -1
        Dim GroupGetOptionsEnableRetainTrendsFile As Integer = -1
        Dim GroupGetOptionsRetainTrendsFilePath As Integer = -1
        Dim GroupGetOptionsEnableRetainAlarmsFile As Integer = -1
        Dim GroupGetOptionsRetainAlarmsFilePath As Integer = -1
        Dim GroupGetOptionsStoreDataLogBufferToDisk As Integer = -1
        Dim GroupGetOptionsStoreDataLogBufferPath As Integer = -1
        ' From here the headings use the singular Option instead of Options, and the Select Case
        ' text must match that exactly. The heading Get Options Load Default Tag Configuration
        ' would match no case and would be ignored.
        Dim GroupGetOptionLoadDefaultTagConfiguration As Integer = -1
        Dim GroupGetOptionTagConfigurationFilePath As Integer = -1
        Dim GroupGetOptionLoadDefaultDBConfiguration As Integer = -1
        Dim GroupGetOptionDBConfigurationFilePath As Integer = -1
        Dim GroupGetOptionLoadDefaultAlarmDBConfiguration As Integer = -1
        Dim GroupGetOptionAlarmDBConfigurationFilePath As Integer = -1
        Dim GroupGetOptionLoadDefaultAlarmNotificationConfiguration As Integer = -1
        Dim GroupGetOptionAlarmNotificationConfigurationFilePath As Integer = -1
        Dim GroupGetOptionLoadDefaultReportConfiguration As Integer = -1

        Dim GroupGetOptionReportConfigurationFilePath As Integer = -1
        Dim GroupGetOptionLoadDefaultRecipeConfiguration As Integer = -1
        Dim GroupGetOptionRecipeConfigurationFilePath As Integer = -1
        Dim GroupGetOptionAutoRuntime As Integer = -1
        Dim GroupGetOptionStartRuntimeDelay As Integer = -1
        Dim GroupGetOptionOPCServerWatchDogRate As Integer = -1
        Dim GroupGetOptionTimeStampFromOPC As Integer = -1
        Dim GroupGetOptionLogErrors As Integer = -1
        Dim GroupGetOptionLogErrorsPath As Integer = -1
        Dim GroupGetOptionLogTransactions As Integer = -1
        Dim GroupGetOptionLogTransactionsPath As Integer = -1
        ' The service user name and password columns close the Get group. The password column's
        ' CSV heading differs from this variable's wording, as noted at its case in the heading
        ' map.
        Dim GroupGetOptionsServiceUserName As Integer = -1
        Dim GroupGetOptionsEncryptedServicePassword As Integer = -1

        ' These are the Set Options twins of the Get Options columns above, declared, mapped and
        ' slotted in the same order.
        Dim GroupSetOptionsMaximumDataLoggingRecords As Integer = -1
        Dim GroupSetOptionsMaximumAlarmLoggingRecords As Integer = -1
        Dim GroupSetOptionsRetainAllRealtimeAlarms As Integer = -1
        Dim GroupSetOptionsRemoveOldAlarmsHours As Integer = -1
        Dim GroupSetOptionsDelayForAlarmLoggingAndNotification As Integer = -1
        Dim GroupSetOptionsClearHiAndLoAlarms As Integer = -1
        Dim GroupSetOptionsWriteWhenBad As Integer = -1
        Dim GroupSetOptionsOEMCode As Integer = -1
        Dim GroupSetOptionsLimitDiskBuffering As Integer = -1
        Dim GroupSetOptionsLimitDiskBufferingTime As Integer = -1
        Dim GroupSetOptionsClientPacketRate As Integer = -1
        Dim GroupSetOptionsIncludeOPCErrorsInAlarms As Integer = -1
        Dim GroupSetOptionsIncludeOPCErrorsInErrorLog As Integer = -1
        Dim GroupSetOptionsIncludeTagErrorsInAlarms As Integer = -1
        Dim GroupSetOptionsIncludeTagErrorsInErrorLog As Integer = -1
        Dim GroupSetOptionsDeleteLogErrors As Integer = -1

        Dim GroupSetOptionsDeleteLogErrorsDays As Integer = -1
        Dim GroupSetOptionsEnableTimeOnAndCountFile As Integer = -1
        Dim GroupSetOptionsTimeOnAndCountFilePath As Integer = -1
        Dim GroupSetOptionsEnableRetainTrendsFile As Integer = -1
        Dim GroupSetOptionsRetainTrendsFilePath As Integer = -1
        Dim GroupSetOptionsEnableRetainAlarmsFile As Integer = -1
        Dim GroupSetOptionsRetainAlarmsFilePath As Integer = -1
        Dim GroupSetOptionsStoreDataLogBufferToDisk As Integer = -1
        Dim GroupSetOptionsStoreDataLogBufferPath As Integer = -1
        ' As in the Get group, the Set headings switch to the singular Option from Load Default
        ' Tag Configuration onward. The two service headings go back to the plural.
        Dim GroupSetOptionLoadDefaultTagConfiguration As Integer = -1
        Dim GroupSetOptionTagConfigurationFilePath As Integer = -1
        Dim GroupSetOptionLoadDefaultDBConfiguration As Integer = -1
        Dim GroupSetOptionDBConfigurationFilePath As Integer = -1
        Dim GroupSetOptionLoadDefaultAlarmDBConfiguration As Integer = -1
        Dim GroupSetOptionAlarmDBConfigurationFilePath As Integer = -1
        Dim GroupSetOptionLoadDefaultAlarmNotificationConfiguration As Integer = -1
        Dim GroupSetOptionAlarmNotificationConfigurationFilePath As Integer = -1
        Dim GroupSetOptionLoadDefaultReportConfiguration As Integer = -1

        Dim GroupSetOptionReportConfigurationFilePath As Integer = -1
        Dim GroupSetOptionLoadDefaultRecipeConfiguration As Integer = -1
        Dim GroupSetOptionRecipeConfigurationFilePath As Integer = -1
        Dim GroupSetOptionAutoRuntime As Integer = -1
        Dim GroupSetOptionStartRuntimeDelay As Integer = -1
        Dim GroupSetOptionOPCServerWatchDogRate As Integer = -1
        Dim GroupSetOptionTimeStampFromOPC As Integer = -1
        Dim GroupSetOptionLogErrors As Integer = -1
        Dim GroupSetOptionLogErrorsPath As Integer = -1
        Dim GroupSetOptionLogTransactions As Integer = -1
        Dim GroupSetOptionLogTransactionsPath As Integer = -1
        Dim GroupSetOptionsServiceUserName As Integer = -1
        Dim GroupSetOptionsEncryptedServicePassword As Integer = -1

        ' These are the whole-options save, load, set and get columns. In the slot order they come
        ' right after the Set Options service password slot, followed by the Kill License slot.
        Dim GroupSaveOptions As Integer = -1
        Dim GroupLoadOptions As Integer = -1
        Dim GroupSetOptions As Integer = -1
        Dim GroupGetOptions As Integer = -1
        Dim GroupKillLicense As Integer = -1
        ' Both sample-rate columns are declared among the options, and their cases sit after Kill
        ' License in the heading map. Their slots are still given out right after Get History Tag
        ' Names, because slot order comes from the order of the slot blocks alone.
        Dim GroupGetAllowedTimeFrameSampleRates As Integer = -1
        Dim GroupSetAllowedTimeFrameSampleRates As Integer = -1
        ' These UDP broadcast columns, then the remote SCADA host columns and their option pairs,
        ' then the custom-object and browse-files columns, take slots in this declared order after
        ' Kill License.
        Dim GroupGetOptionLoadDefaultUDPBroadcastConfiguration As Integer = -1
        Dim GroupGetOptionUDPBroadcastConfigurationFilePath As Integer = -1
        Dim GroupSetOptionLoadDefaultUDPBroadcastConfiguration As Integer = -1
        Dim GroupSetOptionUDPBroadcastConfigurationFilePath As Integer = -1
        Dim GroupSetUDPBroadcastParameters As Integer = -1
        Dim GroupGetUDPBroadcastParameters As Integer = -1
        Dim GroupAddUDPBroadcastIPAddress As Integer = -1
        Dim GroupDeleteUDPBroadcastIPAddress As Integer = -1
        Dim GroupGetUDPBroadcastIPAddresses As Integer = -1
        Dim GroupLoadUDPBroadcast As Integer = -1
        Dim GroupSaveUDPBroadcast As Integer = -1

        ' The remote SCADA host columns cover six actions. The four Option columns for their
        ' default configuration and file path are declared after them and slotted after them too.
        Dim GroupGetRemoteSCADAHostServers As Integer = -1
        Dim GroupSetRemoteSCADAHostServers As Integer = -1
        Dim GroupSaveRemoteSCADAHostServers As Integer = -1
        Dim GroupLoadRemoteSCADAHostServers As Integer = -1
        Dim GroupAddRemoteSCADAHostServers As Integer = -1
        Dim GroupDeleteRemoteSCADAHostServers As Integer = -1
        Dim GroupGetOptionLoadDefaultRemoteSCADAHostServersConfiguration As Integer = -1
        Dim GroupGetOptionRemoteSCADAHostServersConfigurationFilePath As Integer = -1
        Dim GroupSetOptionLoadDefaultRemoteSCADAHostServersConfiguration As Integer = -1
        Dim GroupSetOptionRemoteSCADAHostServersConfigurationFilePath As Integer = -1

        ' The custom-object columns and Browse Files are the last columns before Update OAS
        ' Version, both in slot order and in the heading map.
        Dim GroupGetCustomObjectNames As Integer = -1
        Dim GroupSetCustomObject As Integer = -1
        Dim GroupGetCustomObject As Integer = -1
        Dim GroupDeleteCustomObject As Integer = -1
        Dim GroupClearCustomObjects As Integer = -1
        Dim GroupBrowseFiles As Integer = -1

        ' This is the last recognised column. When its heading is present, its slot is the last
        ' element of ValuesArray and its name is the last entry of ColumnHeadings.
        Dim GroupUpdateOASVersion As Integer = -1

        ' Each Index variable holds the slot in ValuesArray and ColumnHeadings for the matching
        ' column. This is a separate numbering from the CSV position, because slots are given out
        ' only to headings that are present and in a fixed order.
        Dim GroupNameIndex As Integer = -1
        ' Each Index variable below pairs with the Group variable of the same stem. It is read
        ' only inside a block guarded by that Group variable being above -1, so its starting value
        ' of -1 is never used to index ValuesArray.
        Dim GroupEnableAllIndex As Integer = -1
        Dim GroupDisableAllTagReadsIndex As Integer = -1
        Dim GroupDisableAllTagWritesIndex As Integer = -1
        Dim GroupDisableAllTrendRealTimeIndex As Integer = -1
        Dim GroupDisableAllTrendHistoryIndex As Integer = -1
        Dim GroupDisableAllTagBrowseAccessesIndex As Integer = -1
        Dim GroupDisableAllDriversIndex As Integer = -1
        Dim GroupDisableAllAlarmAckGroupsIndex As Integer = -1
        Dim GroupAlarmAckMinPriorityIndex As Integer = -1
        Dim GroupAlarmAckMaxPriorityIndex As Integer = -1
        Dim GroupDisableAllAlarmRealTimeGroupsIndex As Integer = -1
        Dim GroupAlarmRealTimeMinPriorityIndex As Integer = -1
        Dim GroupAlarmRealTimeMaxPriorityIndex As Integer = -1
        Dim GroupDisableAllAlarmHistoryGroupsIndex As Integer = -1
        Dim GroupAlarmHistoryMinPriorityIndex As Integer = -1
        Dim GroupAlarmHistoryMaxPriorityIndex As Integer = -1
        Dim GroupStartRuntimeIndex As Integer = -1
        Dim GroupStopRuntimeIndex As Integer = -1
        Dim GroupGetSystemStatusIndex As Integer = -1
        Dim GroupBrowseOPCServersIndex As Integer = -1
        Dim GroupGetNetworkNodeNamesIndex As Integer = -1
        Dim GroupGetAlarmGroupNamesIndex As Integer = -1
        ' For example, if Group Name, Add Alarms Programmatically and Edit Alarm Comments are the
        ' only recognised headings, they get slots 0, 1 and 2. The indexes for Delete Alarms and
        ' Add Alarm Comments then keep their starting value and are never read.
        Dim GroupAddAlarmsProgrammaticallyIndex As Integer = -1
        ' GroupDeleteAlarmsIndex, GroupAddAlarmCommentsIndex and GroupEditAlarmCommentsIndex start
        ' at 0 rather than -1. Each is read only when its CSV column is present, and the header
        ' mapping sets it in that case.
        Dim GroupDeleteAlarmsIndex As Integer
        Dim GroupAddAlarmCommentsIndex As Integer
        Dim GroupEditAlarmCommentsIndex As Integer
        ' The tag and driver slot indexes follow. Each receives the value GroupCount had when its
        ' slot block ran.
        Dim GroupAddTagGroupIndex As Integer = -1
        Dim GroupAddTagIndex As Integer = -1
        Dim GroupDeleteTagGroupIndex As Integer = -1
        Dim GroupRenameTagGroupIndex As Integer = -1
        Dim GroupDeleteTagIndex As Integer = -1
        Dim GroupDeleteAllTagsIndex As Integer = -1
        Dim GroupGetTagGroupNamesIndex As Integer = -1
        Dim GroupGetTagNamesIndex As Integer = -1
        Dim GroupSetTagParameterIndex As Integer = -1
        Dim GroupAddDriverIndex As Integer = -1
        Dim GroupDeleteDriverIndex As Integer = -1
        Dim GroupGetDriverNamesIndex As Integer = -1
        Dim GroupSetDriverParameterIndex As Integer = -1
        Dim GroupGetDriverParameterIndex As Integer = -1
        ' This is the slot that receives the converted dashboard access enum value on each
        ' accepted row, instead of the raw cell text.
        Dim GroupDashboardAccessLevelIndex As Integer = -1
        Dim GroupSaveTagConfigurationIndex As Integer = -1
        Dim GroupLoadTagConfigurationIndex As Integer = -1
        Dim GroupGetTrendPointTagNamesIndex As Integer = -1
        Dim GroupGetHistoryTagNamesIndex As Integer = -1
        Dim GroupGetDataLoggingGroupNamesIndex As Integer = -1
        Dim GroupAddDataLoggingGroupIndex As Integer = -1
        Dim GroupDeleteDataLoggingGroupIndex As Integer = -1
        Dim GroupSetDataLoggingParameterIndex As Integer = -1
        Dim GroupGetDataLoggingParameterIndex As Integer = -1
        Dim GroupSaveDataLoggingConfigurationIndex As Integer = -1
        Dim GroupLoadDataLoggingConfigurationIndex As Integer = -1
        Dim GroupGetAlarmLoggingGroupNamesIndex As Integer = -1
        Dim GroupAddAlarmLoggingGroupIndex As Integer = -1
        Dim GroupDeleteAlarmLoggingGroupIndex As Integer = -1
        Dim GroupSetAlarmLoggingParameterIndex As Integer = -1
        Dim GroupGetAlarmLoggingParameterIndex As Integer = -1
        Dim GroupSaveAlarmLoggingConfigurationIndex As Integer = -1
        Dim GroupLoadAlarmLoggingConfigurationIndex As Integer = -1
        Dim GroupGetAlarmNotificationGroupNamesIndex As Integer = -1
        Dim GroupAddAlarmNotificationGroupIndex As Integer = -1
        Dim GroupDeleteAlarmNotificationGroupIndex As Integer = -1
        Dim GroupSetAlarmNotificationParameterIndex As Integer = -1
        Dim GroupGetAlarmNotificationParameterIndex As Integer = -1
        Dim GroupSaveAlarmNotificationConfigurationIndex As Integer = -1
        Dim GroupLoadAlarmNotificationConfigurationIndex As Integer = -1
        Dim GroupGetReportNamesIndex As Integer = -1
        Dim GroupAddReportIndex As Integer = -1
        Dim GroupDeleteReportIndex As Integer = -1
        Dim GroupSetReportParameterIndex As Integer = -1
        Dim GroupGetReportParameterIndex As Integer = -1
        Dim GroupSaveReportConfigurationIndex As Integer = -1
        Dim GroupLoadReportConfigurationIndex As Integer = -1
        Dim GroupGetRecipeNamesIndex As Integer = -1
        Dim GroupAddRecipeIndex As Integer = -1
        Dim GroupDeleteRecipeIndex As Integer = -1
        Dim GroupSetRecipeParameterIndex As Integer = -1
        Dim GroupGetRecipeParameterIndex As Integer = -1
        Dim GroupSaveRecipeConfigurationIndex As Integer = -1
        Dim GroupLoadRecipeConfigurationIndex As Integer = -1
        Dim GroupGetDataRouteGroupNamesIndex As Integer = -1
        Dim GroupAddDataRouteGroupIndex As Integer = -1
        Dim GroupDeleteDataRouteGroupIndex As Integer = -1
        Dim GroupSetDataRouteParameterIndex As Integer = -1
        Dim GroupGetDataRouteParameterIndex As Integer = -1
        Dim GroupSaveDataRouteConfigurationIndex As Integer = -1
        Dim GroupLoadDataRouteConfigurationIndex As Integer = -1
        Dim GroupGetSecurityGroupNamesIndex As Integer = -1
        Dim GroupAddSecurityGroupIndex As Integer = -1
        Dim GroupRemoveSecurityGroupIndex As Integer = -1
        Dim GroupSetSecurityParameterIndex As Integer = -1
        Dim GroupGetSecurityParameterIndex As Integer = -1
        Dim GroupGetSecurityUserNamesIndex As Integer = -1
        Dim GroupAddUserIndex As Integer = -1
        Dim GroupRemoveUserIndex As Integer = -1
        Dim GroupSetUserParameterIndex As Integer = -1
        Dim GroupGetUserParameterIndex As Integer = -1
        Dim GroupSaveSecurityIndex As Integer = -1
        Dim GroupLoadSecurityIndex As Integer = -1
        ' These are the Get Options slot indexes. Each one is assigned only in its slot block and
        ' read only in its copy block, and both blocks test the same Group variable.
        Dim GroupGetOptionsMaximumDataLoggingRecordsIndex As Integer = -1
        Dim GroupGetOptionsMaximumAlarmLoggingRecordsIndex As Integer = -1
        Dim GroupGetOptionsRetainAllRealtimeAlarmsIndex As Integer = -1
        Dim GroupGetOptionsRemoveOldAlarmsHoursIndex As Integer = -1
        Dim GroupGetOptionsDelayForAlarmLoggingAndNotificationIndex As Integer = -1
        Dim GroupGetOptionsClearHiAndLoAlarmsIndex As Integer = -1
        Dim GroupGetOptionsWriteWhenBadIndex As Integer = -1
        Dim GroupGetOptionsOEMCodeIndex As Integer = -1
        Dim GroupGetOptionsLimitDiskBufferingIndex As Integer = -1
        Dim GroupGetOptionsLimitDiskBufferingTimeIndex As Integer = -1
        Dim GroupGetOptionsClientPacketRateIndex As Integer = -1
        Dim GroupGetOptionsIncludeOPCErrorsInAlarmsIndex As Integer = -1
        Dim GroupGetOptionsIncludeOPCErrorsInErrorLogIndex As Integer = -1
        Dim GroupGetOptionsIncludeTagErrorsInAlarmsIndex As Integer = -1
        Dim GroupGetOptionsIncludeTagErrorsInErrorLogIndex As Integer = -1
        Dim GroupGetOptionsDeleteLogErrorsIndex As Integer = -1
        Dim GroupGetOptionsDeleteLogErrorsDaysIndex As Integer = -1
        Dim GroupGetOptionsEnableTimeOnAndCountFileIndex As Integer = -1
        Dim GroupGetOptionsTimeOnAndCountFilePathIndex As Integer = -1
        Dim GroupGetOptionsEnableRetainTrendsFileIndex As Integer = -1
        Dim GroupGetOptionsRetainTrendsFilePathIndex As Integer = -1
        Dim GroupGetOptionsEnableRetainAlarmsFileIndex As Integer = -1
        Dim GroupGetOptionsRetainAlarmsFilePathIndex As Integer = -1
        Dim GroupGetOptionsStoreDataLogBufferToDiskIndex As Integer = -1
        Dim GroupGetOptionsStoreDataLogBufferPathIndex As Integer = -1
        Dim GroupGetOptionLoadDefaultTagConfigurationIndex As Integer = -1
        Dim GroupGetOptionTagConfigurationFilePathIndex As Integer = -1
        Dim GroupGetOptionLoadDefaultDBConfigurationIndex As Integer = -1
        Dim GroupGetOptionDBConfigurationFilePathIndex As Integer = -1
        Dim GroupGetOptionLoadDefaultAlarmDBConfigurationIndex As Integer = -1
        Dim GroupGetOptionAlarmDBConfigurationFilePathIndex As Integer = -1
        Dim GroupGetOptionLoadDefaultAlarmNotificationConfigurationIndex As Integer = -1
        Dim GroupGetOptionAlarmNotificationConfigurationFilePathIndex As Integer = -1
        Dim GroupGetOptionLoadDefaultReportConfigurationIndex As Integer = -1
        Dim GroupGetOptionReportConfigurationFilePathIndex As Integer = -1
        Dim GroupGetOptionLoadDefaultRecipeConfigurationIndex As Integer = -1
        Dim GroupGetOptionRecipeConfigurationFilePathIndex As Integer = -1
        Dim GroupGetOptionAutoRuntimeIndex As Integer = -1
        Dim GroupGetOptionStartRuntimeDelayIndex As Integer = -1
        Dim GroupGetOptionOPCServerWatchDogRateIndex As Integer = -1
        Dim GroupGetOptionTimeStampFromOPCIndex As Integer = -1
        Dim GroupGetOptionLogErrorsIndex As Integer = -1
        Dim GroupGetOptionLogErrorsPathIndex As Integer = -1
        Dim GroupGetOptionLogTransactionsIndex As Integer = -1
        Dim GroupGetOptionLogTransactionsPathIndex As Integer = -1
        Dim GroupGetOptionsServiceUserNameIndex As Integer = -1
        Dim GroupGetOptionsEncryptedServicePasswordIndex As Integer = -1
        ' These are the Set Options slot indexes. Because every Set slot block runs after every
        ' Get slot block, a present Set column's index is always greater than any present Get
        ' column's index.
        Dim GroupSetOptionsMaximumDataLoggingRecordsIndex As Integer = -1
        Dim GroupSetOptionsMaximumAlarmLoggingRecordsIndex As Integer = -1
        Dim GroupSetOptionsRetainAllRealtimeAlarmsIndex As Integer = -1
        Dim GroupSetOptionsRemoveOldAlarmsHoursIndex As Integer = -1
        Dim GroupSetOptionsDelayForAlarmLoggingAndNotificationIndex As Integer = -1
        Dim GroupSetOptionsClearHiAndLoAlarmsIndex As Integer = -1
        Dim GroupSetOptionsWriteWhenBadIndex As Integer = -1
        Dim GroupSetOptionsOEMCodeIndex As Integer = -1
        Dim GroupSetOptionsLimitDiskBufferingIndex As Integer = -1
        Dim GroupSetOptionsLimitDiskBufferingTimeIndex As Integer = -1
        Dim GroupSetOptionsClientPacketRateIndex As Integer = -1
        Dim GroupSetOptionsIncludeOPCErrorsInAlarmsIndex As Integer = -1
        Dim GroupSetOptionsIncludeOPCErrorsInErrorLogIndex As Integer = -1
        Dim GroupSetOptionsIncludeTagErrorsInAlarmsIndex As Integer = -1
        Dim GroupSetOptionsIncludeTagErrorsInErrorLogIndex As Integer = -1
        Dim GroupSetOptionsDeleteLogErrorsIndex As Integer = -1
        Dim GroupSetOptionsDeleteLogErrorsDaysIndex As Integer = -1
        Dim GroupSetOptionsEnableTimeOnAndCountFileIndex As Integer = -1
        Dim GroupSetOptionsTimeOnAndCountFilePathIndex As Integer = -1
        Dim GroupSetOptionsEnableRetainTrendsFileIndex As Integer = -1
        Dim GroupSetOptionsRetainTrendsFilePathIndex As Integer = -1
        Dim GroupSetOptionsEnableRetainAlarmsFileIndex As Integer = -1
        Dim GroupSetOptionsRetainAlarmsFilePathIndex As Integer = -1
        Dim GroupSetOptionsStoreDataLogBufferToDiskIndex As Integer = -1
        Dim GroupSetOptionsStoreDataLogBufferPathIndex As Integer = -1
        Dim GroupSetOptionLoadDefaultTagConfigurationIndex As Integer = -1
        Dim GroupSetOptionTagConfigurationFilePathIndex As Integer = -1
        Dim GroupSetOptionLoadDefaultDBConfigurationIndex As Integer = -1
        Dim GroupSetOptionDBConfigurationFilePathIndex As Integer = -1
        Dim GroupSetOptionLoadDefaultAlarmDBConfigurationIndex As Integer = -1
        Dim GroupSetOptionAlarmDBConfigurationFilePathIndex As Integer = -1
        Dim GroupSetOptionLoadDefaultAlarmNotificationConfigurationIndex As Integer = -1
        Dim GroupSetOptionAlarmNotificationConfigurationFilePathIndex As Integer = -1
        Dim GroupSetOptionLoadDefaultReportConfigurationIndex As Integer = -1
        Dim GroupSetOptionReportConfigurationFilePathIndex As Integer = -1
        Dim GroupSetOptionLoadDefaultRecipeConfigurationIndex As Integer = -1
        Dim GroupSetOptionRecipeConfigurationFilePathIndex As Integer = -1
        Dim GroupSetOptionAutoRuntimeIndex As Integer = -1
        Dim GroupSetOptionStartRuntimeDelayIndex As Integer = -1
        Dim GroupSetOptionOPCServerWatchDogRateIndex As Integer = -1
        Dim GroupSetOptionTimeStampFromOPCIndex As Integer = -1
        Dim GroupSetOptionLogErrorsIndex As Integer = -1
        Dim GroupSetOptionLogErrorsPathIndex As Integer = -1
        Dim GroupSetOptionLogTransactionsIndex As Integer = -1
        Dim GroupSetOptionLogTransactionsPathIndex As Integer = -1
        Dim GroupSetOptionsServiceUserNameIndex As Integer = -1
        Dim GroupSetOptionsEncryptedServicePasswordIndex As Integer = -1
        ' These are the slot indexes for the whole-options, license, UDP broadcast, remote SCADA
        ' host, custom-object, browse-files and version columns, assigned in that order.
        Dim GroupSaveOptionsIndex As Integer = -1
        Dim GroupLoadOptionsIndex As Integer = -1
        Dim GroupSetOptionsIndex As Integer = -1
        Dim GroupGetOptionsIndex As Integer = -1
        Dim GroupKillLicenseIndex As Integer = -1
        Dim GroupGetAllowedTimeFrameSampleRatesIndex As Integer = -1
        Dim GroupSetAllowedTimeFrameSampleRatesIndex As Integer = -1
        Dim GroupGetOptionLoadDefaultUDPBroadcastConfigurationIndex As Integer = -1
        Dim GroupGetOptionUDPBroadcastConfigurationFilePathIndex As Integer = -1
        Dim GroupSetOptionLoadDefaultUDPBroadcastConfigurationIndex As Integer = -1
        Dim GroupSetOptionUDPBroadcastConfigurationFilePathIndex As Integer = -1
        Dim GroupSetUDPBroadcastParametersIndex As Integer = -1
        Dim GroupGetUDPBroadcastParametersIndex As Integer = -1
        Dim GroupAddUDPBroadcastIPAddressIndex As Integer = -1
        Dim GroupDeleteUDPBroadcastIPAddressIndex As Integer = -1
        Dim GroupGetUDPBroadcastIPAddressesIndex As Integer = -1
        Dim GroupLoadUDPBroadcastIndex As Integer = -1
        Dim GroupSaveUDPBroadcastIndex As Integer = -1
        Dim GroupGetRemoteSCADAHostServersIndex As Integer = -1
        Dim GroupSetRemoteSCADAHostServersIndex As Integer = -1
        Dim GroupSaveRemoteSCADAHostServersIndex As Integer = -1
        Dim GroupLoadRemoteSCADAHostServersIndex As Integer = -1
        Dim GroupAddRemoteSCADAHostServersIndex As Integer = -1
        Dim GroupDeleteRemoteSCADAHostServersIndex As Integer = -1
        Dim GroupGetOptionLoadDefaultRemoteSCADAHostServersConfigurationIndex As Integer = -1
        Dim GroupGetOptionRemoteSCADAHostServersConfigurationFilePathIndex As Integer = -1
        Dim GroupSetOptionLoadDefaultRemoteSCADAHostServersConfigurationIndex As Integer = -1
        Dim GroupSetOptionRemoteSCADAHostServersConfigurationFilePathIndex As Integer = -1
        Dim GroupGetCustomObjectNamesIndex As Integer = -1
        Dim GroupSetCustomObjectIndex As Integer = -1
        Dim GroupGetCustomObjectIndex As Integer = -1
        Dim GroupDeleteCustomObjectIndex As Integer = -1
        Dim GroupClearCustomObjectsIndex As Integer = -1
        Dim GroupBrowseFilesIndex As Integer = -1
        Dim GroupUpdateOASVersionIndex As Integer = -1

        ' ColumnHeadings holds parameter names, not the CSV heading text. The heading Group Name,
        ' for example, is listed as GroupName. It is converted to an array for every parameter
        ' call and paired by index with ValuesArray.
        Dim ColumnHeadings As New List(Of String)
        ' ValuesArray is built once from the header and reused for every row. Each row overwrites
        ' the slots for the columns present before the parameters are applied.
        Dim ValuesArray As Object() = {}
        ' GroupCount is the next free slot in ValuesArray and ColumnHeadings while the header is
        ' mapped.
        Dim GroupCount As Integer = 0

        ' This is assigned and read only when Version is 2 or higher.
        Dim CSVMultipleValueArrays As String()
        ' In version 2 and later, the SecurityStrings argument holds one label per entry of
        ' CSVArrays. The group table itself moves to CSVArrays(0), and the later entries carry
        ' include and exclude lists.
        If Version >= 2 Then
            ' The labels are set aside here for the list pass that runs after the group table,
            ' where each label is paired with CSVArrays at the same index.
            CSVMultipleValueArrays = SecurityStrings
            ' CSVArrays(0) is typed as Object and is converted to a string array here. It must
            ' hold the table lines as strings for the conversion to succeed, and this assignment
            ' sits outside any Try.
            SecurityStrings = CSVArrays(0)
        End If

        ' Work happens only with at least two lines, a header plus at least one data row.
        If SecurityStrings.GetLength(0) - 1 > 0 Then
            'new method to parse the groups faster.
            For Each ColumnHeadingString In SecurityStrings
                ' An empty SuccessString marks that the header has not been read yet. The first
                ' line is copied into it and so becomes the header. After the loop the same
                ' variable is reused for the summary text.
                If SuccessString = "" Then
                    SuccessString = ColumnHeadingString
                    ' The delimiter is whatever single character immediately follows the first
                    ' occurrence of the text Group Name in the header line. For example, Group
                    ' Name;Enable All gives ;. When Group Name ends the line, nothing follows it
                    ' and the default comma is kept.
                    Counter = SuccessString.IndexOf("Group Name")
                    ' The character after Group Name is taken whatever it is. A header written as
                    ' Group Name ;Enable All therefore makes a space the delimiter for the header
                    ' and for every data row.
                    If Counter >= 0 Then
                        If SuccessString.Length > Counter + ("Group Name").Length Then
                            ' The character position is Counter plus the 10 characters of Group
                            ' Name. For Group Name;Enable All that is 0 + 10 = 10, which is the
                            ' semicolon.
                            Delimiter = SuccessString.Substring(Counter + ("Group Name").Length, 1)
                        End If
                    End If
                    ' The header is split with no quote handling, while data rows go through the
                    ' quote-aware parser below. Both must produce the same number of fields for a
                    ' row to be accepted.
                    Entries = ColumnHeadingString.Split(Delimiter, StringSplitOptions.None)
                    ' Split always returns at least one element, so NumberOfEntries is at least 1.
                    ' It is the exact value count every data row must match.
                    NumberOfEntries = Entries.GetLength(0)
                    ' Counter starts at -1 so that the first heading receives CSV position 0.
                    Counter = -1
                    ' Counter is raised for every header field, recognised or not. An unknown
                    ' heading is ignored but still occupies a CSV position, so every recognised
                    ' heading after it keeps its true position in the data rows.
                    For Each Entry As String In Entries
                        Counter = Counter + 1

                        ' Headings are trimmed before matching, so spaces around the delimiter are
                        ' ignored. A heading that matches no case is ignored. If a heading
                        ' repeats, the last column with that heading wins because Counter
                        ' overwrites the earlier position.
                        Select Case Entry.Trim
                            ' Group Name is the only required heading. Its position gives the
                            ' group name for each row.
                            Case "Group Name"
                                GroupName = Counter
                            ' Example for the cases below: for the header Group Name,Trend History
                            ' Disable All,Enable All, Counter gives 0 to GroupName, 1 to
                            ' GroupDisableAllTrendHistory and 2 to GroupEnableAll.
                            Case "Enable All"
                                GroupEnableAll = Counter
                            ' The heading text puts the action first, as in Read Tags Disable All,
                            ' while the variable name puts Disable All first. The CSV must use the
                            ' heading wording shown in each case.
                            Case "Read Tags Disable All"
                                GroupDisableAllTagReads = Counter
                            Case "Write Tags Disable All"
                                GroupDisableAllTagWrites = Counter
                            Case "Trend RealTime Disable All"
                                GroupDisableAllTrendRealTime = Counter
                            Case "Trend History Disable All"
                                GroupDisableAllTrendHistory = Counter
                            Case "Browse Tags Disable All"
                                GroupDisableAllTagBrowseAccesses = Counter
                            Case "Drivers Disable All"
                                GroupDisableAllDrivers = Counter
                            ' Each of the acknowledge, real-time and history alarm families has
                            ' one Disable All heading and two priority headings. All nine are
                            ' optional and independent of each other.
                            Case "Alarm Ack Groups Disable All"
                                GroupDisableAllAlarmAckGroups = Counter
                            Case "Alarm Ack Min Priority"
                                GroupAlarmAckMinPriority = Counter
                            Case "Alarm Ack Max Priority"
                                GroupAlarmAckMaxPriority = Counter
                            Case "Alarm RealTime Groups Disable All"
                                GroupDisableAllAlarmRealTimeGroups = Counter
                            Case "Alarm RealTime Min Priority"
                                GroupAlarmRealTimeMinPriority = Counter
                            Case "Alarm RealTime Max Priority"
                                GroupAlarmRealTimeMaxPriority = Counter
                            Case "Alarm History Groups Disable All"
                                GroupDisableAllAlarmHistoryGroups = Counter
                            Case "Alarm History Min Priority"
                                GroupAlarmHistoryMinPriority = Counter
                            Case "Alarm History Max Priority"
                                GroupAlarmHistoryMaxPriority = Counter

                            ' The runtime, status, OPC browsing, network node and alarm group name
                            ' headings each map one to one onto a variable built from the same
                            ' words.
                            Case "Start Runtime"
                                GroupStartRuntime = Counter
                            Case "Stop Runtime"
                                GroupStopRuntime = Counter
                            Case "Get System Status"
                                GroupGetSystemStatus = Counter
                            Case "Browse OPC Servers"
                                GroupBrowseOPCServers = Counter
                            Case "Get Network Node Names"
                                GroupGetNetworkNodeNames = Counter
                            Case "Get Alarm Group Names"
                                GroupGetAlarmGroupNames = Counter

                            ' The positions found here feed the four alarm-edit slots, which are
                            ' given out in this same case order.
                            Case "Add Alarms Programmatically"
                                GroupAddAlarmsProgrammatically = Counter
                            Case "Delete Alarms"
                                GroupDeleteAlarms = Counter
                            Case "Add Alarm Comments"
                                GroupAddAlarmComments = Counter
                            Case "Edit Alarm Comments"
                                GroupEditAlarmComments = Counter

                            ' Add Tag Group and Add Tag are separate cases. Each case compares the
                            ' whole trimmed heading, so neither heading is captured by the other
                            ' even though one text begins with the other.
                            Case "Add Tag Group"
                                GroupAddTagGroup = Counter
                            Case "Add Tag"
                                GroupAddTag = Counter
                            Case "Delete Tag Group"
                                GroupDeleteTagGroup = Counter
                            Case "Rename Tag Group"
                                GroupRenameTagGroup = Counter
                            ' Delete Tag and Delete All Tags are likewise kept apart by whole-text
                            ' matching.
                            Case "Delete Tag"
                                GroupDeleteTag = Counter
                            Case "Delete All Tags"
                                GroupDeleteAllTags = Counter
                            Case "Get Tag Group Names"
                                GroupGetTagGroupNames = Counter
                            Case "Get Tag Names"
                                GroupGetTagNames = Counter

                            Case "Set Tag Parameter"
                                GroupSetTagParameter = Counter
                            Case "Get Tag Parameter"
                                GroupGetTagParameter = Counter

                            ' Each driver heading maps to one position. The slot blocks later take
                            ' them as add, delete, get names, set and get, which matches this case
                            ' order.
                            Case "Add Driver"
                                GroupAddDriver = Counter
                            Case "Delete Driver"
                                GroupDeleteDriver = Counter
                            Case "Get Driver Names"
                                GroupGetDriverNames = Counter
                            Case "Set Driver Parameter"
                                GroupSetDriverParameter = Counter
                            Case "Get Driver Parameter"
                                GroupGetDriverParameter = Counter

                            ' The value in this column is text such as Admin or Editor. It is
                            ' turned into a dashboard access enum when each row is copied, not
                            ' passed through as it is.
                            Case "Dashboard Access Level"
                                GroupDashboardAccessLevel = Counter
                            ' This group covers tag configuration save and load, trend point and
                            ' history tag names, and data logging group names. The sample-rate
                            ' slots are inserted right after the history tag names slot.
                            Case "Save Tag Configuration"
                                GroupSaveTagConfiguration = Counter
                            Case "Load Tag Configuration"
                                GroupLoadTagConfiguration = Counter
                            Case "Get Trend Point Tag Names"
                                GroupGetTrendPointTagNames = Counter
                            Case "Get History Tag Names"
                                GroupGetHistoryTagNames = Counter
                            Case "Get Data Logging Group Names"
                                GroupGetDataLoggingGroupNames = Counter

                            ' The data logging headings begin with the verb, as in Add, Delete,
                            ' Set, Get, Save or Load, followed by Data Logging and then Group,
                            ' Parameter or Configuration. Any other word order, such as Data
                            ' Logging Group Add, falls through every case and is ignored.
                            Case "Add Data Logging Group"
                                GroupAddDataLoggingGroup = Counter
                            Case "Delete Data Logging Group"
                                GroupDeleteDataLoggingGroup = Counter
                            Case "Set Data Logging Parameter"
                                GroupSetDataLoggingParameter = Counter
                            Case "Get Data Logging Parameter"
                                GroupGetDataLoggingParameter = Counter
                            Case "Save Data Logging Configuration"
                                GroupSaveDataLoggingConfiguration = Counter
                            Case "Load Data Logging Configuration"
                                GroupLoadDataLoggingConfiguration = Counter
                            Case "Get Alarm Logging Group Names"
                                GroupGetAlarmLoggingGroupNames = Counter

                            ' The alarm logging headings mirror the data logging ones, with Alarm
                            ' Logging in place of Data Logging.
                            Case "Add Alarm Logging Group"
                                GroupAddAlarmLoggingGroup = Counter
                            Case "Delete Alarm Logging Group"
                                GroupDeleteAlarmLoggingGroup = Counter
                            Case "Set Alarm Logging Parameter"
                                GroupSetAlarmLoggingParameter = Counter
                            Case "Get Alarm Logging Parameter"
                                GroupGetAlarmLoggingParameter = Counter
                            Case "Save Alarm Logging Configuration"
                                GroupSaveAlarmLoggingConfiguration = Counter
                            Case "Load Alarm Logging Configuration"
                                GroupLoadAlarmLoggingConfiguration = Counter
                            Case "Get Alarm Notification Group Names"
                                GroupGetAlarmNotificationGroupNames = Counter

                            ' The alarm notification headings follow the same verb-first pattern,
                            ' using Group for add, delete and names, Parameter for set and get,
                            ' and Configuration for save and load.
                            Case "Add Alarm Notification Group"
                                GroupAddAlarmNotificationGroup = Counter
                            Case "Delete Alarm Notification Group"
                                GroupDeleteAlarmNotificationGroup = Counter
                            Case "Set Alarm Notification Parameter"
                                GroupSetAlarmNotificationParameter = Counter
                            Case "Get Alarm Notification Parameter"
                                GroupGetAlarmNotificationParameter = Counter
                            Case "Save Alarm Notification Configuration"
                                GroupSaveAlarmNotificationConfiguration = Counter
                            Case "Load Alarm Notification Configuration"
                                GroupLoadAlarmNotificationConfiguration = Counter
                            Case "Get Report Names"
                                GroupGetReportNames = Counter

                            ' The report headings drop the word Group, as in Add Report and Delete
                            ' Report, while the set, get, save and load forms keep their Parameter
                            ' or Configuration ending.
                            Case "Add Report"
                                GroupAddReport = Counter
                            Case "Delete Report"
                                GroupDeleteReport = Counter
                            Case "Set Report Parameter"
                                GroupSetReportParameter = Counter
                            Case "Get Report Parameter"
                                GroupGetReportParameter = Counter
                            Case "Save Report Configuration"
                                GroupSaveReportConfiguration = Counter
                            Case "Load Report Configuration"
                                GroupLoadReportConfiguration = Counter
                            Case "Get Recipe Names"
                                GroupGetRecipeNames = Counter

                            ' The recipe headings follow the report pattern exactly, with Recipe
                            ' in place of Report.
                            Case "Add Recipe"
                                GroupAddRecipe = Counter
                            Case "Delete Recipe"
                                GroupDeleteRecipe = Counter
                            Case "Set Recipe Parameter"
                                GroupSetRecipeParameter = Counter
                            Case "Get Recipe Parameter"
                                GroupGetRecipeParameter = Counter
                            Case "Save Recipe Configuration"
                                GroupSaveRecipeConfiguration = Counter
                            Case "Load Recipe Configuration"
                                GroupLoadRecipeConfiguration = Counter
                            Case "Get Data Route Group Names"
                                GroupGetDataRouteGroupNames = Counter

                            ' The data route headings go back to the Group form, as in Add Data
                            ' Route Group.
                            Case "Add Data Route Group"
                                GroupAddDataRouteGroup = Counter
                            Case "Delete Data Route Group"
                                GroupDeleteDataRouteGroup = Counter
                            Case "Set Data Route Parameter"
                                GroupSetDataRouteParameter = Counter
                            Case "Get Data Route Parameter"
                                GroupGetDataRouteParameter = Counter
                            Case "Save Data Route Configuration"
                                GroupSaveDataRouteConfiguration = Counter
                            Case "Load Data Route Configuration"
                                GroupLoadDataRouteConfiguration = Counter
                            Case "Get Security Group Names"
                                GroupGetSecurityGroupNames = Counter

                            ' The security-group headings use Remove rather than Delete, as in
                            ' Remove Security Group. A heading Delete Security Group would match
                            ' nothing.
                            Case "Add Security Group"
                                GroupAddSecurityGroup = Counter
                            Case "Remove Security Group"
                                GroupRemoveSecurityGroup = Counter
                            Case "Set Security Parameter"
                                GroupSetSecurityParameter = Counter
                            Case "Get Security Parameter"
                                GroupGetSecurityParameter = Counter
                            Case "Get Security User Names"
                                GroupGetSecurityUserNames = Counter

                            ' The user headings also use Remove, as in Remove User. A heading
                            ' Delete User would be ignored.
                            Case "Add User"
                                GroupAddUser = Counter
                            Case "Remove User"
                                GroupRemoveUser = Counter
                            Case "Set User Parameter"
                                GroupSetUserParameter = Counter
                            Case "Get User Parameter"
                                GroupGetUserParameter = Counter

                            ' Every option heading that follows is matched as full text after
                            ' trimming the edges only, so a doubled space inside a heading makes
                            ' it match no case.
                            Case "Save Security"
                                GroupSaveSecurity = Counter
                            Case "Load Security"
                                GroupLoadSecurity = Counter
                            ' The Get Options headings use the plural Options up to Store Data Log
                            ' Buffer Path. From Load Default Tag Configuration on they use the
                            ' singular Option, except the two service headings, which go back to
                            ' Options.
                            Case "Get Options Maximum Data Logging Records"
                                GroupGetOptionsMaximumDataLoggingRecords = Counter
                            Case "Get Options Maximum Alarm Logging Records"
                                GroupGetOptionsMaximumAlarmLoggingRecords = Counter
                            Case "Get Options Retain All Realtime Alarms"
                                GroupGetOptionsRetainAllRealtimeAlarms = Counter
                            Case "Get Options Remove Old Alarms Hours"
                                GroupGetOptionsRemoveOldAlarmsHours = Counter
                            Case "Get Options Delay For Alarm Logging And Notification"
                                GroupGetOptionsDelayForAlarmLoggingAndNotification = Counter
                            Case "Get Options Clear Hi And Lo Alarms"
                                GroupGetOptionsClearHiAndLoAlarms = Counter
                            Case "Get Options Write When Bad"
                                GroupGetOptionsWriteWhenBad = Counter
                            Case "Get Options OEM Code"
                                GroupGetOptionsOEMCode = Counter
                            Case "Get Options Limit Disk Buffering"
                                GroupGetOptionsLimitDiskBuffering = Counter
                            Case "Get Options Limit Disk Buffering Time"
                                GroupGetOptionsLimitDiskBufferingTime = Counter
                            Case "Get Options Client Packet Rate"
                                GroupGetOptionsClientPacketRate = Counter
                            Case "Get Options Include OPC Errors In Alarms"
                                GroupGetOptionsIncludeOPCErrorsInAlarms = Counter
                            Case "Get Options Include OPC Errors In Error Log"
                                GroupGetOptionsIncludeOPCErrorsInErrorLog = Counter
                            Case "Get Options Include Tag Errors In Alarms"
                                GroupGetOptionsIncludeTagErrorsInAlarms = Counter
                            Case "Get Options Include Tag Errors In Error Log"
                                GroupGetOptionsIncludeTagErrorsInErrorLog = Counter
                            Case "Get Options Delete Log Errors"
                                GroupGetOptionsDeleteLogErrors = Counter

                            ' Delete Log Errors Days is a separate heading from Delete Log Errors,
                            ' and whole-text matching keeps the two apart.
                            Case "Get Options Delete Log Errors Days"
                                GroupGetOptionsDeleteLogErrorsDays = Counter
                            Case "Get Options Enable Time On And Count File"
                                GroupGetOptionsEnableTimeOnAndCountFile = Counter
                            Case "Get Options Time On And Count File Path"
                                GroupGetOptionsTimeOnAndCountFilePath = Counter
                            Case "Get Options Enable Retain Trends File"
                                GroupGetOptionsEnableRetainTrendsFile = Counter
                            Case "Get Options Retain Trends File Path"
                                GroupGetOptionsRetainTrendsFilePath = Counter
                            Case "Get Options Enable Retain Alarms File"
                                GroupGetOptionsEnableRetainAlarmsFile = Counter
                            Case "Get Options Retain Alarms File Path"
                                GroupGetOptionsRetainAlarmsFilePath = Counter
                            Case "Get Options Store Data Log Buffer To Disk"
                                GroupGetOptionsStoreDataLogBufferToDisk = Counter
                            Case "Get Options Store Data Log Buffer Path"
                                GroupGetOptionsStoreDataLogBufferPath = Counter
                            ' The load-default and file-path headings come in pairs for tag,
                            ' database, alarm database, alarm notification, report and recipe
                            ' configuration. Each heading of a pair is mapped on its own.
                            Case "Get Option Load Default Tag Configuration"
                                GroupGetOptionLoadDefaultTagConfiguration = Counter
                            Case "Get Option Tag Configuration File Path"
                                GroupGetOptionTagConfigurationFilePath = Counter
                            Case "Get Option Load Default DB Configuration"
                                GroupGetOptionLoadDefaultDBConfiguration = Counter
                            Case "Get Option DB Configuration File Path"
                                GroupGetOptionDBConfigurationFilePath = Counter
                            Case "Get Option Load Default Alarm DB Configuration"
                                GroupGetOptionLoadDefaultAlarmDBConfiguration = Counter
                            Case "Get Option Alarm DB Configuration File Path"
                                GroupGetOptionAlarmDBConfigurationFilePath = Counter
                            Case "Get Option Load Default Alarm Notification Configuration"
                                GroupGetOptionLoadDefaultAlarmNotificationConfiguration = Counter
                            Case "Get Option Alarm Notification Configuration File Path"
                                GroupGetOptionAlarmNotificationConfigurationFilePath = Counter
                            Case "Get Option Load Default Report Configuration"
                                GroupGetOptionLoadDefaultReportConfiguration = Counter

                            ' TimeStamp and WatchDog are written as single words in these
                            ' headings, as in Get Option TimeStamp From OPC, and the CSV must
                            ' spell them that way.
                            Case "Get Option Report Configuration File Path"
                                GroupGetOptionReportConfigurationFilePath = Counter
                            Case "Get Option Load Default Recipe Configuration"
                                GroupGetOptionLoadDefaultRecipeConfiguration = Counter
                            Case "Get Option Recipe Configuration File Path"
                                GroupGetOptionRecipeConfigurationFilePath = Counter
                            Case "Get Option Auto Runtime"
                                GroupGetOptionAutoRuntime = Counter
                            Case "Get Option Start Runtime Delay"
                                GroupGetOptionStartRuntimeDelay = Counter
                            Case "Get Option OPC Server WatchDog Rate"
                                GroupGetOptionOPCServerWatchDogRate = Counter
                            Case "Get Option TimeStamp From OPC"
                                GroupGetOptionTimeStampFromOPC = Counter
                            Case "Get Option Log Errors"
                                GroupGetOptionLogErrors = Counter
                            Case "Get Option Log Errors Path"
                                GroupGetOptionLogErrorsPath = Counter
                            Case "Get Option Log Transactions"
                                GroupGetOptionLogTransactions = Counter
                            Case "Get Option Log Transactions Path"
                                GroupGetOptionLogTransactionsPath = Counter
                            Case "Get Options Service User Name"
                                GroupGetOptionsServiceUserName = Counter
                            ' The CSV heading omits the word Encrypted, but the column is stored
                            ' under the Encrypted service password name.
                            Case "Get Options Service Password"
                                GroupGetOptionsEncryptedServicePassword = Counter

                            ' The Set headings repeat the Get list word for word with Set in place
                            ' of Get, including the switch between Options and Option.
                            Case "Set Options Maximum Data Logging Records"
                                GroupSetOptionsMaximumDataLoggingRecords = Counter
                            Case "Set Options Maximum Alarm Logging Records"
                                GroupSetOptionsMaximumAlarmLoggingRecords = Counter
                            Case "Set Options Retain All Realtime Alarms"
                                GroupSetOptionsRetainAllRealtimeAlarms = Counter
                            Case "Set Options Remove Old Alarms Hours"
                                GroupSetOptionsRemoveOldAlarmsHours = Counter
                            Case "Set Options Delay For Alarm Logging And Notification"
                                GroupSetOptionsDelayForAlarmLoggingAndNotification = Counter
                            Case "Set Options Clear Hi And Lo Alarms"
                                GroupSetOptionsClearHiAndLoAlarms = Counter
                            Case "Set Options Write When Bad"
                                GroupSetOptionsWriteWhenBad = Counter
                            Case "Set Options OEM Code"
                                GroupSetOptionsOEMCode = Counter
                            Case "Set Options Limit Disk Buffering"
                                GroupSetOptionsLimitDiskBuffering = Counter
                            Case "Set Options Limit Disk Buffering Time"
                                GroupSetOptionsLimitDiskBufferingTime = Counter
                            Case "Set Options Client Packet Rate"
                                GroupSetOptionsClientPacketRate = Counter
                            Case "Set Options Include OPC Errors In Alarms"
                                GroupSetOptionsIncludeOPCErrorsInAlarms = Counter
                            Case "Set Options Include OPC Errors In Error Log"
                                GroupSetOptionsIncludeOPCErrorsInErrorLog = Counter
                            Case "Set Options Include Tag Errors In Alarms"
                                GroupSetOptionsIncludeTagErrorsInAlarms = Counter
                            Case "Set Options Include Tag Errors In Error Log"
                                GroupSetOptionsIncludeTagErrorsInErrorLog = Counter
                            Case "Set Options Delete Log Errors"
                                GroupSetOptionsDeleteLogErrors = Counter

                            ' The file-path headings are paired with enable headings, but each is
                            ' mapped independently, so a path can be imported without its enable
                            ' column.
                            Case "Set Options Delete Log Errors Days"
                                GroupSetOptionsDeleteLogErrorsDays = Counter
                            Case "Set Options Enable Time On And Count File"
                                GroupSetOptionsEnableTimeOnAndCountFile = Counter
                            Case "Set Options Time On And Count File Path"
                                GroupSetOptionsTimeOnAndCountFilePath = Counter
                            Case "Set Options Enable Retain Trends File"
                                GroupSetOptionsEnableRetainTrendsFile = Counter
                            Case "Set Options Retain Trends File Path"
                                GroupSetOptionsRetainTrendsFilePath = Counter
                            Case "Set Options Enable Retain Alarms File"
                                GroupSetOptionsEnableRetainAlarmsFile = Counter
                            Case "Set Options Retain Alarms File Path"
                                GroupSetOptionsRetainAlarmsFilePath = Counter
                            Case "Set Options Store Data Log Buffer To Disk"
                                GroupSetOptionsStoreDataLogBufferToDisk = Counter
                            Case "Set Options Store Data Log Buffer Path"
                                GroupSetOptionsStoreDataLogBufferPath = Counter
                            ' The singular Option wording starts again here for the Set group, as
                            ' in Set Option Load Default Tag Configuration.
                            Case "Set Option Load Default Tag Configuration"
                                GroupSetOptionLoadDefaultTagConfiguration = Counter
                            Case "Set Option Tag Configuration File Path"
                                GroupSetOptionTagConfigurationFilePath = Counter
                            Case "Set Option Load Default DB Configuration"
                                GroupSetOptionLoadDefaultDBConfiguration = Counter
                            Case "Set Option DB Configuration File Path"
                                GroupSetOptionDBConfigurationFilePath = Counter
                            Case "Set Option Load Default Alarm DB Configuration"
                                GroupSetOptionLoadDefaultAlarmDBConfiguration = Counter
                            Case "Set Option Alarm DB Configuration File Path"
                                GroupSetOptionAlarmDBConfigurationFilePath = Counter
                            Case "Set Option Load Default Alarm Notification Configuration"
                                GroupSetOptionLoadDefaultAlarmNotificationConfiguration = Counter
                            Case "Set Option Alarm Notification Configuration File Path"
                                GroupSetOptionAlarmNotificationConfigurationFilePath = Counter
                            Case "Set Option Load Default Report Configuration"
                                GroupSetOptionLoadDefaultReportConfiguration = Counter


                            ' As in the Get group, TimeStamp and WatchDog are single words in
                            ' these Set headings.
                            Case "Set Option Report Configuration File Path"
                                GroupSetOptionReportConfigurationFilePath = Counter
                            Case "Set Option Load Default Recipe Configuration"
                                GroupSetOptionLoadDefaultRecipeConfiguration = Counter
                            Case "Set Option Recipe Configuration File Path"
                                GroupSetOptionRecipeConfigurationFilePath = Counter
                            Case "Set Option Auto Runtime"
                                GroupSetOptionAutoRuntime = Counter
                            Case "Set Option Start Runtime Delay"
                                GroupSetOptionStartRuntimeDelay = Counter
                            Case "Set Option OPC Server WatchDog Rate"
                                GroupSetOptionOPCServerWatchDogRate = Counter
                            Case "Set Option TimeStamp From OPC"
                                GroupSetOptionTimeStampFromOPC = Counter
                            Case "Set Option Log Errors"
                                GroupSetOptionLogErrors = Counter
                            Case "Set Option Log Errors Path"
                                GroupSetOptionLogErrorsPath = Counter
                            Case "Set Option Log Transactions"
                                GroupSetOptionLogTransactions = Counter
                            Case "Set Option Log Transactions Path"
                                GroupSetOptionLogTransactionsPath = Counter
                            Case "Set Options Service User Name"
                                GroupSetOptionsServiceUserName = Counter
                            ' The CSV heading omits the word Encrypted, but the column is stored
                            ' under the Encrypted service password name.
                            Case "Set Options Service Password"
                                GroupSetOptionsEncryptedServicePassword = Counter

                            ' Set Options alone matches only this case. Each case compares the
                            ' whole trimmed heading, so it never collides with the longer Set
                            ' Options headings above.
                            Case "Save Options"
                                GroupSaveOptions = Counter
                            Case "Load Options"
                                GroupLoadOptions = Counter
                            Case "Set Options"
                                GroupSetOptions = Counter
                            Case "Get Options"
                                GroupGetOptions = Counter

                            ' Kill License has its own column. Its slot comes right after the Get
                            ' Options slot.
                            Case "Kill License"
                                GroupKillLicense = Counter

                            ' TimeFrame and SampleRates are single words in these two headings.
                            Case "Get Allowed TimeFrame SampleRates"
                                GroupGetAllowedTimeFrameSampleRates = Counter
                            Case "Set Allowed TimeFrame SampleRates"
                                GroupSetAllowedTimeFrameSampleRates = Counter

                            ' In the add and delete headings IP Address is singular, while Get UDP
                            ' Broadcast IP Addresses is plural. Each spelling must match exactly.
                            Case "Get Option Load Default UDP Broadcast Configuration"
                                GroupGetOptionLoadDefaultUDPBroadcastConfiguration = Counter
                            Case "Get Option UDP Broadcast Configuration File Path"
                                GroupGetOptionUDPBroadcastConfigurationFilePath = Counter
                            Case "Set Option Load Default UDP Broadcast Configuration"
                                GroupSetOptionLoadDefaultUDPBroadcastConfiguration = Counter
                            Case "Set Option UDP Broadcast Configuration File Path"
                                GroupSetOptionUDPBroadcastConfigurationFilePath = Counter
                            Case "Set UDP Broadcast Parameters"
                                GroupSetUDPBroadcastParameters = Counter
                            Case "Get UDP Broadcast Parameters"
                                GroupGetUDPBroadcastParameters = Counter
                            Case "Add UDP Broadcast IP Address"
                                GroupAddUDPBroadcastIPAddress = Counter
                            Case "Delete UDP Broadcast IP Address"
                                GroupDeleteUDPBroadcastIPAddress = Counter
                            Case "Get UDP Broadcast IP Addresses"
                                GroupGetUDPBroadcastIPAddresses = Counter
                            Case "Load UDP Broadcast"
                                GroupLoadUDPBroadcast = Counter
                            Case "Save UDP Broadcast"
                                GroupSaveUDPBroadcast = Counter

                            ' Every remote SCADA host heading ends in the plural Servers,
                            ' including Add and Delete.
                            Case "Get Remote SCADA Host Servers"
                                GroupGetRemoteSCADAHostServers = Counter
                            Case "Set Remote SCADA Host Servers"
                                GroupSetRemoteSCADAHostServers = Counter
                            Case "Save Remote SCADA Host Servers"
                                GroupSaveRemoteSCADAHostServers = Counter
                            Case "Load Remote SCADA Host Servers"
                                GroupLoadRemoteSCADAHostServers = Counter
                            Case "Add Remote SCADA Host Servers"
                                GroupAddRemoteSCADAHostServers = Counter
                            Case "Delete Remote SCADA Host Servers"
                                GroupDeleteRemoteSCADAHostServers = Counter

                            ' The remote SCADA host option headings use the singular Option,
                            ' following the same Load Default and File Path pairing as the other
                            ' configuration options.
                            Case "Get Option Load Default Remote SCADA Host Servers Configuration"
                                GroupGetOptionLoadDefaultRemoteSCADAHostServersConfiguration = Counter
                            Case "Get Option Remote SCADA Host Servers Configuration File Path"
                                GroupGetOptionRemoteSCADAHostServersConfigurationFilePath = Counter
                            Case "Set Option Load Default Remote SCADA Host Servers Configuration"
                                GroupSetOptionLoadDefaultRemoteSCADAHostServersConfiguration = Counter
                            Case "Set Option Remote SCADA Host Servers Configuration File Path"
                                GroupSetOptionRemoteSCADAHostServersConfigurationFilePath = Counter

                            ' Get Custom Object Names and Clear Custom Objects are plural, while
                            ' Set, Get and Delete Custom Object are singular.
                            Case "Get Custom Object Names"
                                GroupGetCustomObjectNames = Counter
                            Case "Set Custom Object"
                                GroupSetCustomObject = Counter
                            Case "Get Custom Object"
                                GroupGetCustomObject = Counter
                            Case "Delete Custom Object"
                                GroupDeleteCustomObject = Counter
                            Case "Clear Custom Objects"
                                GroupClearCustomObjects = Counter

                            ' Browse Files is the last heading matched before Update OAS Version.
                            Case "Browse Files"
                                GroupBrowseFiles = Counter

                            ' This must stay the last case in the heading map. Nothing follows it
                            ' in the heading map, and a matching block closes the slot list below.
                            Case "Update OAS Version"
                                GroupUpdateOASVersion = Counter

                        End Select
                    Next
                    ' This check runs after the header is mapped and before any data row is read.
                    ' A header without Group Name rejects the whole import, and no group is
                    ' created or changed.
                    If GroupName < 0 Then
                        ReturnValues(0) = "Error"
                        ReturnValues(1) = "No Security Groups were imported.  Group Name column is required"
                        Return ReturnValues
                    End If

                    ' From here on, GroupName is always at least 0. This block always runs and
                    ' gives the name slot 0 in ValuesArray.
                    If GroupName > -1 Then
                        ColumnHeadings.Add("GroupName")
                        ' With GroupCount at 0, ReDim Preserve makes ValuesArray a one-element
                        ' array. Each later present column grows it by one in the same way.
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupNameIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' Every block below follows the same pattern. A heading found in the CSV gets
                    ' the next slot in ValuesArray and a parameter name at the same position in
                    ' ColumnHeadings, so the two arrays always have equal length and line up by
                    ' index. For example, a header of Add Tag,Group Name gives CSV positions 1 and
                    ' 0, but slots GroupName 0 and AddTag 1, because slot order comes from this
                    ' code and not from the CSV.
                    If GroupEnableAll > -1 Then
                        ColumnHeadings.Add("EnableAll")
                        ' ReDim takes an upper bound, not a length. ReDim Preserve
                        ' ValuesArray(GroupCount) therefore makes the length GroupCount plus one,
                        ' exactly enough for the new slot at index GroupCount, and Preserve keeps
                        ' the slots already given out.
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupEnableAllIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDisableAllTagReads > -1 Then
                        ' The parameter name is the heading with its spaces removed, Read Tags
                        ' Disable All becoming ReadTagsDisableAll. It does not follow the local
                        ' variable name GroupDisableAllTagReads.
                        ColumnHeadings.Add("ReadTagsDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllTagReadsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDisableAllTagWrites > -1 Then
                        ' The trend, browse and driver Disable All slots follow in the fixed order
                        ' below. With Group Name, Enable All and Write Tags Disable All present
                        ' but Read Tags Disable All absent, Write Tags Disable All gets slot 2.
                        ColumnHeadings.Add("WriteTagsDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllTagWritesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDisableAllTrendRealTime > -1 Then
                        ColumnHeadings.Add("TrendRealTimeDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllTrendRealTimeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDisableAllTrendHistory > -1 Then
                        ColumnHeadings.Add("TrendHistoryDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllTrendHistoryIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDisableAllTagBrowseAccesses > -1 Then
                        ColumnHeadings.Add("BrowseTagsDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllTagBrowseAccessesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' DriversDisableAll is the parameter name sent for the Drivers Disable All
                    ' heading, which is the heading text without its spaces.
                    If GroupDisableAllDrivers > -1 Then
                        ColumnHeadings.Add("DriversDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllDriversIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The alarm blocks below add names in the order acknowledge, real-time,
                    ' history, and within each family as Disable All, then min priority, then max
                    ' priority.
                    If GroupDisableAllAlarmAckGroups > -1 Then
                        ColumnHeadings.Add("AlarmAckGroupsDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllAlarmAckGroupsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAlarmAckMinPriority > -1 Then
                        ColumnHeadings.Add("AlarmAckMinPriority")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAlarmAckMinPriorityIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAlarmAckMaxPriority > -1 Then
                        ColumnHeadings.Add("AlarmAckMaxPriority")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAlarmAckMaxPriorityIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDisableAllAlarmRealTimeGroups > -1 Then
                        ColumnHeadings.Add("AlarmRealTimeGroupsDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllAlarmRealTimeGroupsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAlarmRealTimeMinPriority > -1 Then
                        ColumnHeadings.Add("AlarmRealTimeMinPriority")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAlarmRealTimeMinPriorityIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAlarmRealTimeMaxPriority > -1 Then
                        ColumnHeadings.Add("AlarmRealTimeMaxPriority")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAlarmRealTimeMaxPriorityIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDisableAllAlarmHistoryGroups > -1 Then
                        ColumnHeadings.Add("AlarmHistoryGroupsDisableAll")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDisableAllAlarmHistoryGroupsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAlarmHistoryMinPriority > -1 Then
                        ColumnHeadings.Add("AlarmHistoryMinPriority")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAlarmHistoryMinPriorityIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAlarmHistoryMaxPriority > -1 Then
                        ColumnHeadings.Add("AlarmHistoryMaxPriority")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAlarmHistoryMaxPriorityIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The runtime and status slots come next. Each parameter name added here is
                    ' the heading text with its spaces removed.
                    If GroupStartRuntime > -1 Then
                        ColumnHeadings.Add("StartRuntime")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupStartRuntimeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupStopRuntime > -1 Then
                        ColumnHeadings.Add("StopRuntime")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupStopRuntimeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetSystemStatus > -1 Then
                        ColumnHeadings.Add("GetSystemStatus")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetSystemStatusIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupBrowseOPCServers > -1 Then
                        ColumnHeadings.Add("BrowseOPCServers")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupBrowseOPCServersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetNetworkNodeNames > -1 Then
                        ColumnHeadings.Add("GetNetworkNodeNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetNetworkNodeNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetAlarmGroupNames > -1 Then
                        ColumnHeadings.Add("GetAlarmGroupNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetAlarmGroupNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' Example: with Group Name, Start Runtime and Delete Alarms present, the slots
                    ' are GroupName 0, StartRuntime 1 and DeleteAlarms 2, and ColumnHeadings holds
                    ' those three names in that order.
                    If GroupAddAlarmsProgrammatically > -1 Then
                        ColumnHeadings.Add("AddAlarmsProgrammatically")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddAlarmsProgrammaticallyIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteAlarms > -1 Then
                        ColumnHeadings.Add("DeleteAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddAlarmComments > -1 Then
                        ColumnHeadings.Add("AddAlarmComments")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddAlarmCommentsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupEditAlarmComments > -1 Then
                        ColumnHeadings.Add("EditAlarmComments")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupEditAlarmCommentsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The tag structure slots are given out in the order listed here. Each adds a
                    ' name equal to its heading with the spaces removed, such as AddTagGroup.
                    If GroupAddTagGroup > -1 Then
                        ColumnHeadings.Add("AddTagGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddTagGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddTag > -1 Then
                        ColumnHeadings.Add("AddTag")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddTagIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteTagGroup > -1 Then
                        ColumnHeadings.Add("DeleteTagGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteTagGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupRenameTagGroup > -1 Then
                        ColumnHeadings.Add("RenameTagGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupRenameTagGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteTag > -1 Then
                        ColumnHeadings.Add("DeleteTag")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteTagIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteAllTags > -1 Then
                        ColumnHeadings.Add("DeleteAllTags")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteAllTagsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetTagGroupNames > -1 Then
                        ColumnHeadings.Add("GetTagGroupNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetTagGroupNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetTagNames > -1 Then
                        ColumnHeadings.Add("GetTagNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetTagNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetTagParameter > -1 Then
                        ColumnHeadings.Add("SetTagParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetTagParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetTagParameter > -1 Then
                        ColumnHeadings.Add("GetTagParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupCount = GroupCount + 1
                    End If
                    ' The driver slots follow the tag parameter slots. With Group Name and Add
                    ' Driver as the only recognised headings, AddDriver gets slot 1.
                    If GroupAddDriver > -1 Then
                        ColumnHeadings.Add("AddDriver")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddDriverIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteDriver > -1 Then
                        ColumnHeadings.Add("DeleteDriver")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteDriverIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetDriverNames > -1 Then
                        ColumnHeadings.Add("GetDriverNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetDriverNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetDriverParameter > -1 Then
                        ColumnHeadings.Add("SetDriverParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetDriverParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetDriverParameter > -1 Then
                        ColumnHeadings.Add("GetDriverParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetDriverParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The parameter name is DashboardAccessLevel. The value placed in this slot
                    ' for each row is an enum, not the raw text.
                    If GroupDashboardAccessLevel > -1 Then
                        ColumnHeadings.Add("DashboardAccessLevel")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDashboardAccessLevelIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' These are the tag configuration and name-list slots. They are followed by
                    ' the two sample-rate slots and then the data logging slots.
                    If GroupSaveTagConfiguration > -1 Then
                        ColumnHeadings.Add("SaveTagConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveTagConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadTagConfiguration > -1 Then
                        ColumnHeadings.Add("LoadTagConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadTagConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetTrendPointTagNames > -1 Then
                        ColumnHeadings.Add("GetTrendPointTagNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetTrendPointTagNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetHistoryTagNames > -1 Then
                        ColumnHeadings.Add("GetHistoryTagNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetHistoryTagNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The allowed sample-rate slots are placed after the history tag names slot.
                    ' This is a different position from the one the headings have in the map
                    ' above. Only the shared slot order matters, so moving a block changes
                    ' positions for everything after it.
                    If GroupGetAllowedTimeFrameSampleRates > -1 Then
                        ColumnHeadings.Add("GetAllowedTimeFrameSampleRates")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetAllowedTimeFrameSampleRatesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetAllowedTimeFrameSampleRates > -1 Then
                        ColumnHeadings.Add("SetAllowedTimeFrameSampleRates")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetAllowedTimeFrameSampleRatesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The data logging slots resume after the two sample-rate slots. With Group
                    ' Name, Get History Tag Names, Set Allowed TimeFrame SampleRates and Add Data
                    ' Logging Group present, the slots are 0, 1, 2 and 3 in that order.
                    If GroupGetDataLoggingGroupNames > -1 Then
                        ColumnHeadings.Add("GetDataLoggingGroupNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetDataLoggingGroupNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddDataLoggingGroup > -1 Then
                        ColumnHeadings.Add("AddDataLoggingGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddDataLoggingGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteDataLoggingGroup > -1 Then
                        ColumnHeadings.Add("DeleteDataLoggingGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteDataLoggingGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetDataLoggingParameter > -1 Then
                        ColumnHeadings.Add("SetDataLoggingParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetDataLoggingParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetDataLoggingParameter > -1 Then
                        ColumnHeadings.Add("GetDataLoggingParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetDataLoggingParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSaveDataLoggingConfiguration > -1 Then
                        ColumnHeadings.Add("SaveDataLoggingConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveDataLoggingConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadDataLoggingConfiguration > -1 Then
                        ColumnHeadings.Add("LoadDataLoggingConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadDataLoggingConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' Every name added from here to the end of the header pass is the heading with
                    ' its spaces removed, except the two service password slots, whose names add
                    ' the word Encrypted.
                    If GroupGetAlarmLoggingGroupNames > -1 Then
                        ColumnHeadings.Add("GetAlarmLoggingGroupNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetAlarmLoggingGroupNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddAlarmLoggingGroup > -1 Then
                        ColumnHeadings.Add("AddAlarmLoggingGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddAlarmLoggingGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteAlarmLoggingGroup > -1 Then
                        ColumnHeadings.Add("DeleteAlarmLoggingGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteAlarmLoggingGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetAlarmLoggingParameter > -1 Then
                        ColumnHeadings.Add("SetAlarmLoggingParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetAlarmLoggingParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetAlarmLoggingParameter > -1 Then
                        ColumnHeadings.Add("GetAlarmLoggingParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetAlarmLoggingParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSaveAlarmLoggingConfiguration > -1 Then
                        ColumnHeadings.Add("SaveAlarmLoggingConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveAlarmLoggingConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadAlarmLoggingConfiguration > -1 Then
                        ColumnHeadings.Add("LoadAlarmLoggingConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadAlarmLoggingConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The alarm notification slots, then the report, recipe and data route slots,
                    ' are each given out in get-names, add, delete, set, get, save, load order.
                    If GroupGetAlarmNotificationGroupNames > -1 Then
                        ColumnHeadings.Add("GetAlarmNotificationGroupNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetAlarmNotificationGroupNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddAlarmNotificationGroup > -1 Then
                        ColumnHeadings.Add("AddAlarmNotificationGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddAlarmNotificationGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteAlarmNotificationGroup > -1 Then
                        ColumnHeadings.Add("DeleteAlarmNotificationGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteAlarmNotificationGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetAlarmNotificationParameter > -1 Then
                        ColumnHeadings.Add("SetAlarmNotificationParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetAlarmNotificationParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetAlarmNotificationParameter > -1 Then
                        ColumnHeadings.Add("GetAlarmNotificationParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetAlarmNotificationParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSaveAlarmNotificationConfiguration > -1 Then
                        ColumnHeadings.Add("SaveAlarmNotificationConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveAlarmNotificationConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadAlarmNotificationConfiguration > -1 Then
                        ColumnHeadings.Add("LoadAlarmNotificationConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadAlarmNotificationConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The report slots follow the alarm notification slots, in the same seven-step
                    ' order.
                    If GroupGetReportNames > -1 Then
                        ColumnHeadings.Add("GetReportNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetReportNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddReport > -1 Then
                        ColumnHeadings.Add("AddReport")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddReportIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteReport > -1 Then
                        ColumnHeadings.Add("DeleteReport")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteReportIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetReportParameter > -1 Then
                        ColumnHeadings.Add("SetReportParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetReportParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetReportParameter > -1 Then
                        ColumnHeadings.Add("GetReportParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetReportParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSaveReportConfiguration > -1 Then
                        ColumnHeadings.Add("SaveReportConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveReportConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadReportConfiguration > -1 Then
                        ColumnHeadings.Add("LoadReportConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadReportConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The recipe slots follow the report slots in the same order.
                    If GroupGetRecipeNames > -1 Then
                        ColumnHeadings.Add("GetRecipeNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetRecipeNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddRecipe > -1 Then
                        ColumnHeadings.Add("AddRecipe")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddRecipeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteRecipe > -1 Then
                        ColumnHeadings.Add("DeleteRecipe")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteRecipeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetRecipeParameter > -1 Then
                        ColumnHeadings.Add("SetRecipeParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetRecipeParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetRecipeParameter > -1 Then
                        ColumnHeadings.Add("GetRecipeParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetRecipeParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSaveRecipeConfiguration > -1 Then
                        ColumnHeadings.Add("SaveRecipeConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveRecipeConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadRecipeConfiguration > -1 Then
                        ColumnHeadings.Add("LoadRecipeConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadRecipeConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The data route slots follow the recipe slots and come before the
                    ' security-group slots.
                    If GroupGetDataRouteGroupNames > -1 Then
                        ColumnHeadings.Add("GetDataRouteGroupNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetDataRouteGroupNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddDataRouteGroup > -1 Then
                        ColumnHeadings.Add("AddDataRouteGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddDataRouteGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteDataRouteGroup > -1 Then
                        ColumnHeadings.Add("DeleteDataRouteGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteDataRouteGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetDataRouteParameter > -1 Then
                        ColumnHeadings.Add("SetDataRouteParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetDataRouteParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetDataRouteParameter > -1 Then
                        ColumnHeadings.Add("GetDataRouteParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetDataRouteParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSaveDataRouteConfiguration > -1 Then
                        ColumnHeadings.Add("SaveDataRouteConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveDataRouteConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadDataRouteConfiguration > -1 Then
                        ColumnHeadings.Add("LoadDataRouteConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadDataRouteConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The values in these slots are the row's settings for the imported group. The
                    ' caller's own rights were checked once at the start by ValidUserID and are
                    ' not taken from here.
                    If GroupGetSecurityGroupNames > -1 Then
                        ColumnHeadings.Add("GetSecurityGroupNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetSecurityGroupNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddSecurityGroup > -1 Then
                        ColumnHeadings.Add("AddSecurityGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddSecurityGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupRemoveSecurityGroup > -1 Then
                        ColumnHeadings.Add("RemoveSecurityGroup")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupRemoveSecurityGroupIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetSecurityParameter > -1 Then
                        ColumnHeadings.Add("SetSecurityParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetSecurityParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetSecurityParameter > -1 Then
                        ColumnHeadings.Add("GetSecurityParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetSecurityParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetSecurityUserNames > -1 Then
                        ColumnHeadings.Add("GetSecurityUserNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetSecurityUserNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The user slots come next. The AddUser name added here is a parameter name
                    ' and has no link to the AddUser flag variable.
                    If GroupAddUser > -1 Then
                        ColumnHeadings.Add("AddUser")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddUserIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupRemoveUser > -1 Then
                        ColumnHeadings.Add("RemoveUser")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupRemoveUserIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetUserParameter > -1 Then
                        ColumnHeadings.Add("SetUserParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetUserParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetUserParameter > -1 Then
                        ColumnHeadings.Add("GetUserParameter")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetUserParameterIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' Save Security and Load Security come before the Get Options slots.
                    If GroupSaveSecurity > -1 Then
                        ColumnHeadings.Add("SaveSecurity")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveSecurityIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadSecurity > -1 Then
                        ColumnHeadings.Add("LoadSecurity")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadSecurityIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The Get Options slots begin here and run in the same order as their
                    ' variables. With Group Name and only the first two Get Options columns
                    ' present, they take slots 1 and 2.
                    If GroupGetOptionsMaximumDataLoggingRecords > -1 Then
                        ColumnHeadings.Add("GetOptionsMaximumDataLoggingRecords")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsMaximumDataLoggingRecordsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsMaximumAlarmLoggingRecords > -1 Then
                        ColumnHeadings.Add("GetOptionsMaximumAlarmLoggingRecords")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsMaximumAlarmLoggingRecordsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsRetainAllRealtimeAlarms > -1 Then
                        ColumnHeadings.Add("GetOptionsRetainAllRealtimeAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsRetainAllRealtimeAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsRemoveOldAlarmsHours > -1 Then
                        ColumnHeadings.Add("GetOptionsRemoveOldAlarmsHours")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsRemoveOldAlarmsHoursIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsDelayForAlarmLoggingAndNotification > -1 Then
                        ColumnHeadings.Add("GetOptionsDelayForAlarmLoggingAndNotification")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsDelayForAlarmLoggingAndNotificationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsClearHiAndLoAlarms > -1 Then
                        ColumnHeadings.Add("GetOptionsClearHiAndLoAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsClearHiAndLoAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsWriteWhenBad > -1 Then
                        ColumnHeadings.Add("GetOptionsWriteWhenBad")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsWriteWhenBadIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsOEMCode > -1 Then
                        ColumnHeadings.Add("GetOptionsOEMCode")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsOEMCodeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsLimitDiskBuffering > -1 Then
                        ColumnHeadings.Add("GetOptionsLimitDiskBuffering")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsLimitDiskBufferingIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsLimitDiskBufferingTime > -1 Then
                        ColumnHeadings.Add("GetOptionsLimitDiskBufferingTime")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsLimitDiskBufferingTimeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsClientPacketRate > -1 Then
                        ColumnHeadings.Add("GetOptionsClientPacketRate")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsClientPacketRateIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsIncludeOPCErrorsInAlarms > -1 Then
                        ColumnHeadings.Add("GetOptionsIncludeOPCErrorsInAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsIncludeOPCErrorsInAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsIncludeOPCErrorsInErrorLog > -1 Then
                        ColumnHeadings.Add("GetOptionsIncludeOPCErrorsInErrorLog")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsIncludeOPCErrorsInErrorLogIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsIncludeTagErrorsInAlarms > -1 Then
                        ColumnHeadings.Add("GetOptionsIncludeTagErrorsInAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsIncludeTagErrorsInAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsIncludeTagErrorsInErrorLog > -1 Then
                        ColumnHeadings.Add("GetOptionsIncludeTagErrorsInErrorLog")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsIncludeTagErrorsInErrorLogIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsDeleteLogErrors > -1 Then
                        ColumnHeadings.Add("GetOptionsDeleteLogErrors")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsDeleteLogErrorsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsDeleteLogErrorsDays > -1 Then
                        ColumnHeadings.Add("GetOptionsDeleteLogErrorsDays")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsDeleteLogErrorsDaysIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsEnableTimeOnAndCountFile > -1 Then
                        ColumnHeadings.Add("GetOptionsEnableTimeOnAndCountFile")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsEnableTimeOnAndCountFileIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsTimeOnAndCountFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionsTimeOnAndCountFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsTimeOnAndCountFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsEnableRetainTrendsFile > -1 Then
                        ColumnHeadings.Add("GetOptionsEnableRetainTrendsFile")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsEnableRetainTrendsFileIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsRetainTrendsFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionsRetainTrendsFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsRetainTrendsFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsEnableRetainAlarmsFile > -1 Then
                        ColumnHeadings.Add("GetOptionsEnableRetainAlarmsFile")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsEnableRetainAlarmsFileIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsRetainAlarmsFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionsRetainAlarmsFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsRetainAlarmsFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsStoreDataLogBufferToDisk > -1 Then
                        ColumnHeadings.Add("GetOptionsStoreDataLogBufferToDisk")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsStoreDataLogBufferToDiskIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsStoreDataLogBufferPath > -1 Then
                        ColumnHeadings.Add("GetOptionsStoreDataLogBufferPath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsStoreDataLogBufferPathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The slots for the singular Option headings start here. Their parameter names
                    ' keep the singular form, such as GetOptionLoadDefaultTagConfiguration.
                    If GroupGetOptionLoadDefaultTagConfiguration > -1 Then
                        ColumnHeadings.Add("GetOptionLoadDefaultTagConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLoadDefaultTagConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionTagConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionTagConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionTagConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLoadDefaultDBConfiguration > -1 Then
                        ColumnHeadings.Add("GetOptionLoadDefaultDBConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLoadDefaultDBConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionDBConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionDBConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionDBConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLoadDefaultAlarmDBConfiguration > -1 Then
                        ColumnHeadings.Add("GetOptionLoadDefaultAlarmDBConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLoadDefaultAlarmDBConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionAlarmDBConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionAlarmDBConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionAlarmDBConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLoadDefaultAlarmNotificationConfiguration > -1 Then
                        ColumnHeadings.Add("GetOptionLoadDefaultAlarmNotificationConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLoadDefaultAlarmNotificationConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionAlarmNotificationConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionAlarmNotificationConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionAlarmNotificationConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLoadDefaultReportConfiguration > -1 Then
                        ColumnHeadings.Add("GetOptionLoadDefaultReportConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLoadDefaultReportConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionReportConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionReportConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionReportConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLoadDefaultRecipeConfiguration > -1 Then
                        ColumnHeadings.Add("GetOptionLoadDefaultRecipeConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLoadDefaultRecipeConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionRecipeConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionRecipeConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionRecipeConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionAutoRuntime > -1 Then
                        ColumnHeadings.Add("GetOptionAutoRuntime")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionAutoRuntimeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionStartRuntimeDelay > -1 Then
                        ColumnHeadings.Add("GetOptionStartRuntimeDelay")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionStartRuntimeDelayIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionOPCServerWatchDogRate > -1 Then
                        ColumnHeadings.Add("GetOptionOPCServerWatchDogRate")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionOPCServerWatchDogRateIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionTimeStampFromOPC > -1 Then
                        ColumnHeadings.Add("GetOptionTimeStampFromOPC")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionTimeStampFromOPCIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLogErrors > -1 Then
                        ColumnHeadings.Add("GetOptionLogErrors")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLogErrorsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLogErrorsPath > -1 Then
                        ColumnHeadings.Add("GetOptionLogErrorsPath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLogErrorsPathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLogTransactions > -1 Then
                        ColumnHeadings.Add("GetOptionLogTransactions")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLogTransactionsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionLogTransactionsPath > -1 Then
                        ColumnHeadings.Add("GetOptionLogTransactionsPath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLogTransactionsPathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionsServiceUserName > -1 Then
                        ColumnHeadings.Add("GetOptionsServiceUserName")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsServiceUserNameIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' This is the slot for the CSV heading Get Options Service Password.
                    If GroupGetOptionsEncryptedServicePassword > -1 Then
                        ColumnHeadings.Add("GetOptionsEncryptedServicePassword")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsEncryptedServicePasswordIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The Set Options slots begin here, after all Get Options slots. With Group
                    ' Name, Get Options OEM Code and Set Options OEM Code present, the slots are
                    ' 0, 1 and 2.
                    If GroupSetOptionsMaximumDataLoggingRecords > -1 Then
                        ColumnHeadings.Add("SetOptionsMaximumDataLoggingRecords")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsMaximumDataLoggingRecordsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsMaximumAlarmLoggingRecords > -1 Then
                        ColumnHeadings.Add("SetOptionsMaximumAlarmLoggingRecords")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsMaximumAlarmLoggingRecordsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsRetainAllRealtimeAlarms > -1 Then
                        ColumnHeadings.Add("SetOptionsRetainAllRealtimeAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsRetainAllRealtimeAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsRemoveOldAlarmsHours > -1 Then
                        ColumnHeadings.Add("SetOptionsRemoveOldAlarmsHours")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsRemoveOldAlarmsHoursIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsDelayForAlarmLoggingAndNotification > -1 Then
                        ColumnHeadings.Add("SetOptionsDelayForAlarmLoggingAndNotification")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsDelayForAlarmLoggingAndNotificationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsClearHiAndLoAlarms > -1 Then
                        ColumnHeadings.Add("SetOptionsClearHiAndLoAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsClearHiAndLoAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsWriteWhenBad > -1 Then
                        ColumnHeadings.Add("SetOptionsWriteWhenBad")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsWriteWhenBadIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsOEMCode > -1 Then
                        ColumnHeadings.Add("SetOptionsOEMCode")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsOEMCodeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsLimitDiskBuffering > -1 Then
                        ColumnHeadings.Add("SetOptionsLimitDiskBuffering")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsLimitDiskBufferingIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsLimitDiskBufferingTime > -1 Then
                        ColumnHeadings.Add("SetOptionsLimitDiskBufferingTime")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsLimitDiskBufferingTimeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsClientPacketRate > -1 Then
                        ColumnHeadings.Add("SetOptionsClientPacketRate")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsClientPacketRateIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsIncludeOPCErrorsInAlarms > -1 Then
                        ColumnHeadings.Add("SetOptionsIncludeOPCErrorsInAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsIncludeOPCErrorsInAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsIncludeOPCErrorsInErrorLog > -1 Then
                        ColumnHeadings.Add("SetOptionsIncludeOPCErrorsInErrorLog")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsIncludeOPCErrorsInErrorLogIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsIncludeTagErrorsInAlarms > -1 Then
                        ColumnHeadings.Add("SetOptionsIncludeTagErrorsInAlarms")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsIncludeTagErrorsInAlarmsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsIncludeTagErrorsInErrorLog > -1 Then
                        ColumnHeadings.Add("SetOptionsIncludeTagErrorsInErrorLog")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsIncludeTagErrorsInErrorLogIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsDeleteLogErrors > -1 Then
                        ColumnHeadings.Add("SetOptionsDeleteLogErrors")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsDeleteLogErrorsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsDeleteLogErrorsDays > -1 Then
                        ColumnHeadings.Add("SetOptionsDeleteLogErrorsDays")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsDeleteLogErrorsDaysIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsEnableTimeOnAndCountFile > -1 Then
                        ColumnHeadings.Add("SetOptionsEnableTimeOnAndCountFile")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsEnableTimeOnAndCountFileIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsTimeOnAndCountFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionsTimeOnAndCountFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsTimeOnAndCountFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsEnableRetainTrendsFile > -1 Then
                        ColumnHeadings.Add("SetOptionsEnableRetainTrendsFile")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsEnableRetainTrendsFileIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsRetainTrendsFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionsRetainTrendsFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsRetainTrendsFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsEnableRetainAlarmsFile > -1 Then
                        ColumnHeadings.Add("SetOptionsEnableRetainAlarmsFile")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsEnableRetainAlarmsFileIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsRetainAlarmsFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionsRetainAlarmsFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsRetainAlarmsFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsStoreDataLogBufferToDisk > -1 Then
                        ColumnHeadings.Add("SetOptionsStoreDataLogBufferToDisk")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsStoreDataLogBufferToDiskIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsStoreDataLogBufferPath > -1 Then
                        ColumnHeadings.Add("SetOptionsStoreDataLogBufferPath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsStoreDataLogBufferPathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' As on the Get side, the Set slot names for the singular headings keep
                    ' Option, such as SetOptionLoadDefaultTagConfiguration.
                    If GroupSetOptionLoadDefaultTagConfiguration > -1 Then
                        ColumnHeadings.Add("SetOptionLoadDefaultTagConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLoadDefaultTagConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionTagConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionTagConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionTagConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLoadDefaultDBConfiguration > -1 Then
                        ColumnHeadings.Add("SetOptionLoadDefaultDBConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLoadDefaultDBConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionDBConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionDBConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionDBConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLoadDefaultAlarmDBConfiguration > -1 Then
                        ColumnHeadings.Add("SetOptionLoadDefaultAlarmDBConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLoadDefaultAlarmDBConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionAlarmDBConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionAlarmDBConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionAlarmDBConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLoadDefaultAlarmNotificationConfiguration > -1 Then
                        ColumnHeadings.Add("SetOptionLoadDefaultAlarmNotificationConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLoadDefaultAlarmNotificationConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionAlarmNotificationConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionAlarmNotificationConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionAlarmNotificationConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLoadDefaultReportConfiguration > -1 Then
                        ColumnHeadings.Add("SetOptionLoadDefaultReportConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLoadDefaultReportConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionReportConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionReportConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionReportConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLoadDefaultRecipeConfiguration > -1 Then
                        ColumnHeadings.Add("SetOptionLoadDefaultRecipeConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLoadDefaultRecipeConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionRecipeConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionRecipeConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionRecipeConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionAutoRuntime > -1 Then
                        ColumnHeadings.Add("SetOptionAutoRuntime")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionAutoRuntimeIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionStartRuntimeDelay > -1 Then
                        ColumnHeadings.Add("SetOptionStartRuntimeDelay")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionStartRuntimeDelayIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionOPCServerWatchDogRate > -1 Then
                        ColumnHeadings.Add("SetOptionOPCServerWatchDogRate")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionOPCServerWatchDogRateIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionTimeStampFromOPC > -1 Then
                        ColumnHeadings.Add("SetOptionTimeStampFromOPC")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionTimeStampFromOPCIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLogErrors > -1 Then
                        ColumnHeadings.Add("SetOptionLogErrors")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLogErrorsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLogErrorsPath > -1 Then
                        ColumnHeadings.Add("SetOptionLogErrorsPath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLogErrorsPathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLogTransactions > -1 Then
                        ColumnHeadings.Add("SetOptionLogTransactions")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLogTransactionsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLogTransactionsPath > -1 Then
                        ColumnHeadings.Add("SetOptionLogTransactionsPath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLogTransactionsPathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionsServiceUserName > -1 Then
                        ColumnHeadings.Add("SetOptionsServiceUserName")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsServiceUserNameIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' This is the slot for the CSV heading Set Options Service Password.
                    If GroupSetOptionsEncryptedServicePassword > -1 Then
                        ColumnHeadings.Add("SetOptionsEncryptedServicePassword")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsEncryptedServicePasswordIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If


                    ' The whole-options slots follow the Set Options service password slot and
                    ' come before Kill License.
                    If GroupSaveOptions > -1 Then
                        ColumnHeadings.Add("SaveOptions")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveOptionsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadOptions > -1 Then
                        ColumnHeadings.Add("LoadOptions")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadOptionsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptions > -1 Then
                        ColumnHeadings.Add("SetOptions")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptions > -1 Then
                        ColumnHeadings.Add("GetOptions")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If

                    ' The Kill License slot sits between the whole-options slots and the UDP
                    ' broadcast slots.
                    If GroupKillLicense > -1 Then
                        ColumnHeadings.Add("KillLicense")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupKillLicenseIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The UDP broadcast option, parameter, address, load and save slots follow in
                    ' the order listed.
                    If GroupGetOptionLoadDefaultUDPBroadcastConfiguration > -1 Then
                        ColumnHeadings.Add("GetOptionLoadDefaultUDPBroadcastConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLoadDefaultUDPBroadcastConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionUDPBroadcastConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionUDPBroadcastConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionUDPBroadcastConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLoadDefaultUDPBroadcastConfiguration > -1 Then
                        ColumnHeadings.Add("SetOptionLoadDefaultUDPBroadcastConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLoadDefaultUDPBroadcastConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionUDPBroadcastConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionUDPBroadcastConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionUDPBroadcastConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetUDPBroadcastParameters > -1 Then
                        ColumnHeadings.Add("SetUDPBroadcastParameters")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetUDPBroadcastParametersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetUDPBroadcastParameters > -1 Then
                        ColumnHeadings.Add("GetUDPBroadcastParameters")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetUDPBroadcastParametersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddUDPBroadcastIPAddress > -1 Then
                        ColumnHeadings.Add("AddUDPBroadcastIPAddress")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddUDPBroadcastIPAddressIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteUDPBroadcastIPAddress > -1 Then
                        ColumnHeadings.Add("DeleteUDPBroadcastIPAddress")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteUDPBroadcastIPAddressIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetUDPBroadcastIPAddresses > -1 Then
                        ColumnHeadings.Add("GetUDPBroadcastIPAddresses")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetUDPBroadcastIPAddressesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadUDPBroadcast > -1 Then
                        ColumnHeadings.Add("LoadUDPBroadcast")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadUDPBroadcastIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSaveUDPBroadcast > -1 Then
                        ColumnHeadings.Add("SaveUDPBroadcast")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveUDPBroadcastIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If

                    ' The remote SCADA host action slots come next, followed by their four option
                    ' slots.
                    If GroupGetRemoteSCADAHostServers > -1 Then
                        ColumnHeadings.Add("GetRemoteSCADAHostServers")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetRemoteSCADAHostServersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetRemoteSCADAHostServers > -1 Then
                        ColumnHeadings.Add("SetRemoteSCADAHostServers")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetRemoteSCADAHostServersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSaveRemoteSCADAHostServers > -1 Then
                        ColumnHeadings.Add("SaveRemoteSCADAHostServers")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSaveRemoteSCADAHostServersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupLoadRemoteSCADAHostServers > -1 Then
                        ColumnHeadings.Add("LoadRemoteSCADAHostServers")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupLoadRemoteSCADAHostServersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupAddRemoteSCADAHostServers > -1 Then
                        ColumnHeadings.Add("AddRemoteSCADAHostServers")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupAddRemoteSCADAHostServersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteRemoteSCADAHostServers > -1 Then
                        ColumnHeadings.Add("DeleteRemoteSCADAHostServers")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteRemoteSCADAHostServersIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If

                    ' The remote SCADA host option slots keep the singular Option in their names.
                    If GroupGetOptionLoadDefaultRemoteSCADAHostServersConfiguration > -1 Then
                        ColumnHeadings.Add("GetOptionLoadDefaultRemoteSCADAHostServersConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionLoadDefaultRemoteSCADAHostServersConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetOptionRemoteSCADAHostServersConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("GetOptionRemoteSCADAHostServersConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetOptionRemoteSCADAHostServersConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionLoadDefaultRemoteSCADAHostServersConfiguration > -1 Then
                        ColumnHeadings.Add("SetOptionLoadDefaultRemoteSCADAHostServersConfiguration")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionLoadDefaultRemoteSCADAHostServersConfigurationIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetOptionRemoteSCADAHostServersConfigurationFilePath > -1 Then
                        ColumnHeadings.Add("SetOptionRemoteSCADAHostServersConfigurationFilePath")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetOptionRemoteSCADAHostServersConfigurationFilePathIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The custom-object slots come last but for Browse Files and Update OAS
                    ' Version.
                    If GroupGetCustomObjectNames > -1 Then
                        ColumnHeadings.Add("GetCustomObjectNames")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetCustomObjectNamesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupSetCustomObject > -1 Then
                        ColumnHeadings.Add("SetCustomObject")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupSetCustomObjectIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupGetCustomObject > -1 Then
                        ColumnHeadings.Add("GetCustomObject")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupGetCustomObjectIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupDeleteCustomObject > -1 Then
                        ColumnHeadings.Add("DeleteCustomObject")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupDeleteCustomObjectIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    If GroupClearCustomObjects > -1 Then
                        ColumnHeadings.Add("ClearCustomObjects")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupClearCustomObjectsIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If
                    ' The Browse Files slot comes just before the version slot.
                    If GroupBrowseFiles > -1 Then
                        ColumnHeadings.Add("BrowseFiles")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupBrowseFilesIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If

                    ' GroupCount ends as the number of recognised headings. ValuesArray has
                    ' exactly that many elements.
                    If GroupUpdateOASVersion > -1 Then
                        ColumnHeadings.Add("UpdateOASVersion")
                        ReDim Preserve ValuesArray(GroupCount)
                        GroupUpdateOASVersionIndex = GroupCount
                        GroupCount = GroupCount + 1
                    End If

                Else
                    ' Data rows are split by hand, not with Split, so that a field wrapped in
                    ' quotes can contain the delimiter. For example, A,"x,y",B gives three values:
                    ' A, x,y and B. Quote handling only starts at a quote that comes right after a
                    ' delimiter. The header row gets no such handling, so a heading must never
                    ' contain the delimiter.
                    Dim ValueStrings() As String = New String() {}
                    'Parse The String
                    CommaLocation = ColumnHeadingString.Length
                    ' EntryString is cleared for every line, so no text left from the previous row
                    ' can become the start of this row's first field.
                    EntryString = ""
                    ' A zero-length line skips the scan and leaves ValueStrings empty. Since
                    ' NumberOfEntries is at least 1, a blank line always fails the field count and
                    ' is listed as an error row.
                    If CommaLocation > 0 Then
                        ' Trace for the 14-character line Admins,1,"x,y" with a comma delimiter:
                        ' the delimiter at 6 pushes Admins, and the one at 8 pushes 1 and starts a
                        ' quoted scan at 10. That scan collects x,y and pushes it on the closing
                        ' quote at 13, the last character, giving three values.
                        For CharNumber = 0 To CommaLocation - 1
                            ' The current Char is compared with the one-character Delimiter
                            ' string. A tab or semicolon delimiter chosen from the header works
                            ' the same way as a comma.
                            If ColumnHeadingString(CharNumber) = Delimiter Then
                                ' Each push grows the array by one. The length read before the
                                ' ReDim is the index of the new slot.
                                ReDim Preserve ValueStrings(ValueStrings.GetLength(0))
                                ' Values are trimmed as they are pushed, so spaces around the
                                ' delimiter never reach a parameter. This includes spaces inside a
                                ' quoted field at its edges.
                                ValueStrings(ValueStrings.GetLength(0) - 1) = EntryString.Trim
                                EntryString = ""
                                ' A quoted scan starts only when the character after this
                                ' delimiter is a quote and at least one more character follows it.
                                ' A line ending in ," therefore never enters the scan.
                                If CharNumber + 2 < CommaLocation Then
                                    ' The quote must come immediately after the delimiter. In A,
                                    ' "x,y" a space comes first, so the quote is kept as text by
                                    ' the plain path and the field splits at its inner comma,
                                    ' giving A, "x and y.
                                    If ColumnHeadingString(CharNumber + 1) = ControlChars.Quote Then
                                        ' Changing the For counter inside a VB For loop does move
                                        ' the outer scan. This skips the delimiter and the opening
                                        ' quote, so the inner scan starts on the first character
                                        ' inside the quotes.
                                        CharNumber = CharNumber + 2
                                        ' The opening quote counts as one. The field can only end
                                        ' on a quote that brings the count to an even number. Any
                                        ' quote that leaves the count odd is treated as part of
                                        ' the field.
                                        QuoteCount = 1
                                        LastCharacterQuote = False
                                        ' CharacterCounter is declared at method level rather than
                                        ' in the For statement, so its value is still available
                                        ' after the inner loop ends.
                                        For CharacterCounter = CharNumber To CommaLocation - 1
                                            ' Every quote inside the field raises QuoteCount,
                                            ' whether it closes the field or belongs to an escaped
                                            ' pair, so the count alone decides when a following
                                            ' delimiter may end the field.
                                            If ColumnHeadingString(CharacterCounter) = ControlChars.Quote Then
                                                QuoteCount = QuoteCount + 1
                                                ' A quote that is the last character of the line
                                                ' closes the field whatever the count is. The
                                                ' collected text is pushed here, so the trailing
                                                ' push after the outer loop finds nothing left.
                                                If CharacterCounter = CommaLocation - 1 Then
                                                    ReDim Preserve ValueStrings(ValueStrings.GetLength(0))
                                                    ValueStrings(ValueStrings.GetLength(0) - 1) = EntryString.Trim
                                                    EntryString = ""
                                                    ' The outer position is moved to the last character,
                                                    ' so the outer loop ends after its Next instead of
                                                    ' rescanning the field's text.
                                                    CharNumber = CharacterCounter
                                                    Exit For
                                                ElseIf ColumnHeadingString(CharacterCounter + 1) = Delimiter And QuoteCount Mod 2 = 0 Then
                                                    ' This is reached when the quote is followed by the
                                                    ' delimiter and the count is even. The field ends
                                                    ' here, and the closing quote is not added to the
                                                    ' text.
                                                    ReDim Preserve ValueStrings(ValueStrings.GetLength(0))
                                                    ValueStrings(ValueStrings.GetLength(0) - 1) = EntryString.Trim
                                                    EntryString = ""
                                                    ' CharNumber is left on the delimiter that follows
                                                    ' the closing quote. The outer Next then steps past
                                                    ' that delimiter without pushing a second, empty
                                                    ' field.
                                                    CharNumber = CharacterCounter + 1
                                                    Exit For
                                                End If
                                            End If
                                            ' A doubled quote inside quotes is an escaped quote.
                                            ' The first quote of the pair is kept and the second
                                            ' is skipped, so "a""b" yields a"b. Both quotes of the
                                            ' pair are still counted, which keeps the count odd:
                                            ' opening 1, pair 3, closing 4. A pair placed just
                                            ' before a delimiter therefore does not end the field.
                                            If LastCharacterQuote Then
                                                ' The skipped character is the second quote of a
                                                ' pair. Clearing the flag makes sure the character
                                                ' after it is kept.
                                                LastCharacterQuote = False
                                            Else
                                                ' Every character inside the quotes is added,
                                                ' including the delimiter, unless it is the skipped
                                                ' second quote of a pair.
                                                EntryString = EntryString & ColumnHeadingString(CharacterCounter)
                                                ' The flag is set only when this quote is followed
                                                ' by another quote. A lone quote that does not end
                                                ' the field is kept as text and leaves the flag
                                                ' unset.
                                                If ColumnHeadingString(CharacterCounter) = ControlChars.Quote And ColumnHeadingString(CharacterCounter + 1) = ControlChars.Quote Then
                                                    LastCharacterQuote = True
                                                End If

                                            End If
                                        Next
                                        ' When the quoted scan stopped on the last character, the
                                        ' outer position is placed there as well, so the outer
                                        ' Next ends the line.
                                        If CharacterCounter = CommaLocation - 1 Then
                                            CharNumber = CharacterCounter
                                        End If
                                    End If
                                End If
                            Else
                                ' Outside a quoted scan, a quote that touches a delimiter is
                                ' dropped and every other character is kept as it is. For example,
                                ' "Admins",1 gives Admins, but Line"5 keeps its quote.
                                If CharNumber > 0 And CharNumber < CommaLocation - 1 Then
                                    ' Example: in Line"5,2 the quote at position 4 has e and 5 as
                                    ' neighbours, neither of them the delimiter, so it stays and
                                    ' the field is Line"5.
                                    If Not ((ColumnHeadingString(CharNumber - 1) = Delimiter Or ColumnHeadingString(CharNumber + 1) = Delimiter) And ColumnHeadingString(CharNumber) = ControlChars.Quote) Then
                                        OneChar = ColumnHeadingString(CharNumber)
                                        EntryString = EntryString & OneChar
                                    End If
                                ElseIf ColumnHeadingString(CharNumber) <> ControlChars.Quote Then
                                    ' This handles the first and last character of the line. There
                                    ' a quote is dropped and anything else is kept, so a leading
                                    ' or trailing quote never reaches a value.
                                    OneChar = ColumnHeadingString(CharNumber)
                                    EntryString = EntryString & OneChar
                                End If
                            End If
                        Next
                        ' Only a non-empty last field is pushed. A row ending in the delimiter,
                        ' such as A,1, under a three-column header, gives two values and fails the
                        ' count check below.
                        If EntryString.Length > 0 Then
                            ReDim Preserve ValueStrings(ValueStrings.GetLength(0))
                            ValueStrings(ValueStrings.GetLength(0) - 1) = EntryString.Trim
                            EntryString = ""
                        End If
                    End If

                    ' RowCount counts data rows from 1, and the header is not counted. An error
                    ' list of 2, 5 therefore means the second and fifth rows after the header.
                    RowCount = RowCount + 1
                    ' A row must produce exactly as many values as the header has headings.
                    ' Otherwise it is listed as an error and skipped before any group is looked up
                    ' or created, so a short row changes nothing.
                    If ValueStrings.GetLength(0) <> NumberOfEntries Then
                        ' The first failed row is written without a separator and later ones after
                        ' a comma and space. Failures on rows 2 and 5 build the text 2, 5 rather
                        ' than , 2, 5.
                        If ErrorString = "" Then
                            ErrorString = ErrorString & RowCount.ToString
                        Else
                            ErrorString = ErrorString & ", " & RowCount.ToString
                        End If
                    Else
                        ' The name is the trimmed value in the Group Name column.
                        SecurityName = ValueStrings(GroupName)
                        ' Security and AddUser are reset for each row so that state from the
                        ' previous row cannot carry over.
                        Security = Nothing
                        AddUser = False
                        ' The lookup uses the name exactly as parsed. The scanner already trimmed
                        ' it, and no other change such as case folding is made here.
                        Try 'a security already exist with that name
                            ' An exception from the lookup is treated the same as not found, so
                            ' the row goes on to the add path.
                            Security = Securities.GetSecurity(SecurityName)
                        Catch ex As Exception
                            Security = Nothing
                        End Try
                        ' Only a group that could not be found takes the add path. A group that
                        ' exists goes straight to the parameter copy with AddUser still False, so
                        ' it is counted as updated.
                        If Security Is Nothing Then 'security not found, check for deleted/disabled securities and add new security is possible
                            ' Reaching this point means no group with this name was found. A
                            ' Nothing result and any first element other than "Success" are both
                            ' recorded as a failed row.
                            AddGroupReturnValues = SecureAddSecurity(SecUserName, SecPasswordEncrypted, SecurityName)
                            ' Nothing is tested first so that reading element 0 in the next branch
                            ' cannot fail on a missing result.
                            If AddGroupReturnValues Is Nothing Then
                                If ErrorString = "" Then
                                    ErrorString = ErrorString & RowCount.ToString
                                Else
                                    ErrorString = ErrorString & ", " & RowCount.ToString
                                End If
                            Else
                                ' Only the exact text Success is accepted. The message in element
                                ' 1 is not read or kept, so the reason for a failed add does not
                                ' reach the caller.
                                If AddGroupReturnValues(0) = "Success" Then 'it says it updated if is wasn't deleted or disabled, but all it means is that it loaded
                                    ' The add call returns only status strings, so the new group
                                    ' is fetched again by name. The row counts as added only if
                                    ' that fetch finds it.
                                    Security = Securities.GetSecurity(SecurityName)
                                    ' When the fetch after a successful add finds nothing,
                                    ' Security stays Nothing, and the check that follows this
                                    ' block lists the row as an error.
                                    If Security IsNot Nothing Then
                                        NumberOfGroupsAdded = NumberOfGroupsAdded + 1
                                        ' AddUser marks that this row created the group, so the
                                        ' row is counted once, as added, and not again as updated.
                                        AddUser = True
                                    End If
                                Else
                                    If ErrorString = "" Then
                                        ErrorString = ErrorString & RowCount.ToString
                                    Else
                                        ErrorString = ErrorString & ", " & RowCount.ToString
                                    End If
                                End If
                            End If
                        End If
                        If Security Is Nothing Then 'second check to see if security was added or not
                            If ErrorString = "" Then
                                ErrorString = ErrorString & RowCount.ToString
                            Else
                                ErrorString = ErrorString & ", " & RowCount.ToString
                            End If
                        Else
                            ' GroupName is always at least 0 here because of the header check, so
                            ' the name slot is always filled.
                            If GroupName > -1 Then
                                ValuesArray(GroupNameIndex) = ValueStrings(GroupName)
                            End If

                            ' Each present column copies this row's value from its CSV position
                            ' into its slot. Because the column set is fixed by the header, every
                            ' present slot is rewritten for each row.
                            If GroupEnableAll > -1 Then
                                ValuesArray(GroupEnableAllIndex) = ValueStrings(GroupEnableAll)
                            End If

                            ' The Disable All columns are copied as the cell's trimmed text,
                            ' whatever it holds. The parameter call receives that text unchanged
                            ' in the matching slot.
                            If GroupDisableAllTagReads > -1 Then
                                ValuesArray(GroupDisableAllTagReadsIndex) = ValueStrings(GroupDisableAllTagReads)
                            End If
                            If GroupDisableAllTagWrites > -1 Then
                                ValuesArray(GroupDisableAllTagWritesIndex) = ValueStrings(GroupDisableAllTagWrites)
                            End If
                            If GroupDisableAllTrendRealTime > -1 Then
                                ValuesArray(GroupDisableAllTrendRealTimeIndex) = ValueStrings(GroupDisableAllTrendRealTime)
                            End If
                            If GroupDisableAllTrendHistory > -1 Then
                                ValuesArray(GroupDisableAllTrendHistoryIndex) = ValueStrings(GroupDisableAllTrendHistory)
                            End If
                            If GroupDisableAllTagBrowseAccesses > -1 Then
                                ValuesArray(GroupDisableAllTagBrowseAccessesIndex) = ValueStrings(GroupDisableAllTagBrowseAccesses)
                            End If
                            If GroupDisableAllDrivers > -1 Then
                                ValuesArray(GroupDisableAllDriversIndex) = ValueStrings(GroupDisableAllDrivers)
                            End If

                            ' The alarm family columns are copied in acknowledge, real-time and
                            ' history order. That order matches their slots but has no bearing on
                            ' the result, because each write goes to its own slot.
                            If GroupDisableAllAlarmAckGroups > -1 Then
                                ValuesArray(GroupDisableAllAlarmAckGroupsIndex) = ValueStrings(GroupDisableAllAlarmAckGroups)
                            End If
                            If GroupAlarmAckMinPriority > -1 Then
                                ValuesArray(GroupAlarmAckMinPriorityIndex) = ValueStrings(GroupAlarmAckMinPriority)
                            End If
                            If GroupAlarmAckMaxPriority > -1 Then
                                ValuesArray(GroupAlarmAckMaxPriorityIndex) = ValueStrings(GroupAlarmAckMaxPriority)
                            End If
                            If GroupDisableAllAlarmRealTimeGroups > -1 Then
                                ValuesArray(GroupDisableAllAlarmRealTimeGroupsIndex) = ValueStrings(GroupDisableAllAlarmRealTimeGroups)
                            End If
                            If GroupAlarmRealTimeMinPriority > -1 Then
                                ValuesArray(GroupAlarmRealTimeMinPriorityIndex) = ValueStrings(GroupAlarmRealTimeMinPriority)
                            End If
                            If GroupAlarmRealTimeMaxPriority > -1 Then
                                ValuesArray(GroupAlarmRealTimeMaxPriorityIndex) = ValueStrings(GroupAlarmRealTimeMaxPriority)
                            End If
                            If GroupDisableAllAlarmHistoryGroups > -1 Then
                                ValuesArray(GroupDisableAllAlarmHistoryGroupsIndex) = ValueStrings(GroupDisableAllAlarmHistoryGroups)
                            End If
                            If GroupAlarmHistoryMinPriority > -1 Then
                                ValuesArray(GroupAlarmHistoryMinPriorityIndex) = ValueStrings(GroupAlarmHistoryMinPriority)
                            End If
                            If GroupAlarmHistoryMaxPriority > -1 Then
                                ValuesArray(GroupAlarmHistoryMaxPriorityIndex) = ValueStrings(GroupAlarmHistoryMaxPriority)
                            End If

                            ' Trace: with the header Group Name,Stop Runtime and the row Ops,1,
                            ' the name slot 0 receives Ops and the StopRuntime slot 1 receives 1,
                            ' taken from CSV position 1.
                            If GroupStartRuntime > -1 Then
                                ValuesArray(GroupStartRuntimeIndex) = ValueStrings(GroupStartRuntime)
                            End If
                            If GroupStopRuntime > -1 Then
                                ValuesArray(GroupStopRuntimeIndex) = ValueStrings(GroupStopRuntime)
                            End If
                            If GroupGetSystemStatus > -1 Then
                                ValuesArray(GroupGetSystemStatusIndex) = ValueStrings(GroupGetSystemStatus)
                            End If
                            If GroupBrowseOPCServers > -1 Then
                                ValuesArray(GroupBrowseOPCServersIndex) = ValueStrings(GroupBrowseOPCServers)
                            End If
                            If GroupGetNetworkNodeNames > -1 Then
                                ValuesArray(GroupGetNetworkNodeNamesIndex) = ValueStrings(GroupGetNetworkNodeNames)
                            End If
                            If GroupGetAlarmGroupNames > -1 Then
                                ValuesArray(GroupGetAlarmGroupNamesIndex) = ValueStrings(GroupGetAlarmGroupNames)
                            End If

                            ' A present alarm-edit column always has its index set by the slot
                            ' pass, so each of these writes lands in that column's own slot.
                            If GroupAddAlarmsProgrammatically > -1 Then
                                ValuesArray(GroupAddAlarmsProgrammaticallyIndex) = ValueStrings(GroupAddAlarmsProgrammatically)
                            End If
                            If GroupDeleteAlarms > -1 Then
                                ValuesArray(GroupDeleteAlarmsIndex) = ValueStrings(GroupDeleteAlarms)
                            End If
                            If GroupAddAlarmComments > -1 Then
                                ValuesArray(GroupAddAlarmCommentsIndex) = ValueStrings(GroupAddAlarmComments)
                            End If
                            If GroupEditAlarmComments > -1 Then
                                ValuesArray(GroupEditAlarmCommentsIndex) = ValueStrings(GroupEditAlarmComments)
                            End If

                            ' The tag structure copies read each column's CSV position and write
                            ' to its slot. The two numbers often differ, as when Add Tag is the
                            ' first CSV column but gets slot 1 after GroupName.
                            If GroupAddTagGroup > -1 Then
                                ValuesArray(GroupAddTagGroupIndex) = ValueStrings(GroupAddTagGroup)
                            End If
                            If GroupAddTag > -1 Then
                                ValuesArray(GroupAddTagIndex) = ValueStrings(GroupAddTag)
                            End If
                            If GroupDeleteTagGroup > -1 Then
                                ValuesArray(GroupDeleteTagGroupIndex) = ValueStrings(GroupDeleteTagGroup)
                            End If
                            If GroupRenameTagGroup > -1 Then
                                ValuesArray(GroupRenameTagGroupIndex) = ValueStrings(GroupRenameTagGroup)
                            End If
                            If GroupDeleteTag > -1 Then
                                ValuesArray(GroupDeleteTagIndex) = ValueStrings(GroupDeleteTag)
                            End If
                            If GroupDeleteAllTags > -1 Then
                                ValuesArray(GroupDeleteAllTagsIndex) = ValueStrings(GroupDeleteAllTags)
                            End If
                            If GroupGetTagGroupNames > -1 Then
                                ValuesArray(GroupGetTagGroupNamesIndex) = ValueStrings(GroupGetTagGroupNames)
                            End If
                            If GroupGetTagNames > -1 Then
                                ValuesArray(GroupGetTagNamesIndex) = ValueStrings(GroupGetTagNames)
                            End If

                            If GroupSetTagParameter > -1 Then
                                ValuesArray(GroupSetTagParameterIndex) = ValueStrings(GroupSetTagParameter)
                            End If

                            ' The driver copies follow the same read-by-position, write-by-slot
                            ' rule.
                            If GroupAddDriver > -1 Then
                                ValuesArray(GroupAddDriverIndex) = ValueStrings(GroupAddDriver)
                            End If
                            If GroupDeleteDriver > -1 Then
                                ValuesArray(GroupDeleteDriverIndex) = ValueStrings(GroupDeleteDriver)
                            End If
                            If GroupGetDriverNames > -1 Then
                                ValuesArray(GroupGetDriverNamesIndex) = ValueStrings(GroupGetDriverNames)
                            End If
                            If GroupSetDriverParameter > -1 Then
                                ValuesArray(GroupSetDriverParameterIndex) = ValueStrings(GroupSetDriverParameter)
                            End If
                            If GroupGetDriverParameter > -1 Then
                                ValuesArray(GroupGetDriverParameterIndex) = ValueStrings(GroupGetDriverParameter)
                            End If

                            ' The match ignores case, and the value is already trimmed by the
                            ' parser. For example, Editor and ACCESS both give Access, admin gives
                            ' Admin, and No Access, an empty value or any other text gives
                            ' No_x_Access.
                            If GroupDashboardAccessLevel > -1 Then
                                Select Case ValueStrings(GroupDashboardAccessLevel).ToLower
                                    Case "admin"
                                        ' Storing the enum member rather than the text means this
                                        ' slot holds a DashboardAccessTypes value, while every
                                        ' other slot holds a String.
                                        ValuesArray(GroupDashboardAccessLevelIndex) = ClassOASProperties.DashboardAccessTypes.Admin
                                    Case "editor", "access"
                                        ValuesArray(GroupDashboardAccessLevelIndex) = ClassOASProperties.DashboardAccessTypes.Access
                                    Case "no access"
                                        ValuesArray(GroupDashboardAccessLevelIndex) = ClassOASProperties.DashboardAccessTypes.No_x_Access
                                    Case Else
                                        ValuesArray(GroupDashboardAccessLevelIndex) = ClassOASProperties.DashboardAccessTypes.No_x_Access
                                End Select
                            End If

                            ' The tag configuration and name-list values are copied as text.
                            If GroupSaveTagConfiguration > -1 Then
                                ValuesArray(GroupSaveTagConfigurationIndex) = ValueStrings(GroupSaveTagConfiguration)
                            End If
                            If GroupLoadTagConfiguration > -1 Then
                                ValuesArray(GroupLoadTagConfigurationIndex) = ValueStrings(GroupLoadTagConfiguration)
                            End If

                            If GroupGetTrendPointTagNames > -1 Then
                                ValuesArray(GroupGetTrendPointTagNamesIndex) = ValueStrings(GroupGetTrendPointTagNames)
                            End If

                            If GroupGetHistoryTagNames > -1 Then
                                ValuesArray(GroupGetHistoryTagNamesIndex) = ValueStrings(GroupGetHistoryTagNames)
                            End If

                            ' The sample-rate values go to the slots given out right after the
                            ' history tag names slot, matching the order of the slot pass.
                            If GroupGetAllowedTimeFrameSampleRates > -1 Then
                                ValuesArray(GroupGetAllowedTimeFrameSampleRatesIndex) = ValueStrings(GroupGetAllowedTimeFrameSampleRates)
                            End If

                            If GroupSetAllowedTimeFrameSampleRates > -1 Then
                                ValuesArray(GroupSetAllowedTimeFrameSampleRatesIndex) = ValueStrings(GroupSetAllowedTimeFrameSampleRates)
                            End If

                            ' The data logging names column is copied before the rest of its
                            ' family, matching its slot position.
                            If GroupGetDataLoggingGroupNames > -1 Then
                                ValuesArray(GroupGetDataLoggingGroupNamesIndex) = ValueStrings(GroupGetDataLoggingGroupNames)
                            End If

                            ' The data logging add, delete, set and get values are copied as text,
                            ' followed by save and load.
                            If GroupAddDataLoggingGroup > -1 Then
                                ValuesArray(GroupAddDataLoggingGroupIndex) = ValueStrings(GroupAddDataLoggingGroup)
                            End If
                            If GroupDeleteDataLoggingGroup > -1 Then
                                ValuesArray(GroupDeleteDataLoggingGroupIndex) = ValueStrings(GroupDeleteDataLoggingGroup)
                            End If
                            If GroupSetDataLoggingParameter > -1 Then
                                ValuesArray(GroupSetDataLoggingParameterIndex) = ValueStrings(GroupSetDataLoggingParameter)
                            End If
                            If GroupGetDataLoggingParameter > -1 Then
                                ValuesArray(GroupGetDataLoggingParameterIndex) = ValueStrings(GroupGetDataLoggingParameter)
                            End If

                            If GroupSaveDataLoggingConfiguration > -1 Then
                                ValuesArray(GroupSaveDataLoggingConfigurationIndex) = ValueStrings(GroupSaveDataLoggingConfiguration)
                            End If
                            If GroupLoadDataLoggingConfiguration > -1 Then
                                ValuesArray(GroupLoadDataLoggingConfigurationIndex) = ValueStrings(GroupLoadDataLoggingConfiguration)
                            End If

                            ' The alarm logging columns are copied in the same seven-step order as
                            ' their slots.
                            If GroupGetAlarmLoggingGroupNames > -1 Then
                                ValuesArray(GroupGetAlarmLoggingGroupNamesIndex) = ValueStrings(GroupGetAlarmLoggingGroupNames)
                            End If

                            If GroupAddAlarmLoggingGroup > -1 Then
                                ValuesArray(GroupAddAlarmLoggingGroupIndex) = ValueStrings(GroupAddAlarmLoggingGroup)
                            End If
                            If GroupDeleteAlarmLoggingGroup > -1 Then
                                ValuesArray(GroupDeleteAlarmLoggingGroupIndex) = ValueStrings(GroupDeleteAlarmLoggingGroup)
                            End If
                            If GroupSetAlarmLoggingParameter > -1 Then
                                ValuesArray(GroupSetAlarmLoggingParameterIndex) = ValueStrings(GroupSetAlarmLoggingParameter)
                            End If
                            If GroupGetAlarmLoggingParameter > -1 Then
                                ValuesArray(GroupGetAlarmLoggingParameterIndex) = ValueStrings(GroupGetAlarmLoggingParameter)
                            End If

                            If GroupSaveAlarmLoggingConfiguration > -1 Then
                                ValuesArray(GroupSaveAlarmLoggingConfigurationIndex) = ValueStrings(GroupSaveAlarmLoggingConfiguration)
                            End If
                            If GroupLoadAlarmLoggingConfiguration > -1 Then
                                ValuesArray(GroupLoadAlarmLoggingConfigurationIndex) = ValueStrings(GroupLoadAlarmLoggingConfiguration)
                            End If

                            If GroupGetAlarmNotificationGroupNames > -1 Then
                                ValuesArray(GroupGetAlarmNotificationGroupNamesIndex) = ValueStrings(GroupGetAlarmNotificationGroupNames)
                            End If

                            ' The alarm notification values are copied as text into their slots.
                            If GroupAddAlarmNotificationGroup > -1 Then
                                ValuesArray(GroupAddAlarmNotificationGroupIndex) = ValueStrings(GroupAddAlarmNotificationGroup)
                            End If
                            If GroupDeleteAlarmNotificationGroup > -1 Then
                                ValuesArray(GroupDeleteAlarmNotificationGroupIndex) = ValueStrings(GroupDeleteAlarmNotificationGroup)
                            End If
                            If GroupSetAlarmNotificationParameter > -1 Then
                                ValuesArray(GroupSetAlarmNotificationParameterIndex) = ValueStrings(GroupSetAlarmNotificationParameter)
                            End If
                            If GroupGetAlarmNotificationParameter > -1 Then
                                ValuesArray(GroupGetAlarmNotificationParameterIndex) = ValueStrings(GroupGetAlarmNotificationParameter)
                            End If

                            If GroupSaveAlarmNotificationConfiguration > -1 Then
                                ValuesArray(GroupSaveAlarmNotificationConfigurationIndex) = ValueStrings(GroupSaveAlarmNotificationConfiguration)
                            End If
                            If GroupLoadAlarmNotificationConfiguration > -1 Then
                                ValuesArray(GroupLoadAlarmNotificationConfigurationIndex) = ValueStrings(GroupLoadAlarmNotificationConfiguration)
                            End If

                            If GroupGetReportNames > -1 Then
                                ValuesArray(GroupGetReportNamesIndex) = ValueStrings(GroupGetReportNames)
                            End If

                            ' The report values are copied as text into their slots.
                            If GroupAddReport > -1 Then
                                ValuesArray(GroupAddReportIndex) = ValueStrings(GroupAddReport)
                            End If
                            If GroupDeleteReport > -1 Then
                                ValuesArray(GroupDeleteReportIndex) = ValueStrings(GroupDeleteReport)
                            End If
                            If GroupSetReportParameter > -1 Then
                                ValuesArray(GroupSetReportParameterIndex) = ValueStrings(GroupSetReportParameter)
                            End If
                            If GroupGetReportParameter > -1 Then
                                ValuesArray(GroupGetReportParameterIndex) = ValueStrings(GroupGetReportParameter)
                            End If

                            If GroupSaveReportConfiguration > -1 Then
                                ValuesArray(GroupSaveReportConfigurationIndex) = ValueStrings(GroupSaveReportConfiguration)
                            End If
                            If GroupLoadReportConfiguration > -1 Then
                                ValuesArray(GroupLoadReportConfigurationIndex) = ValueStrings(GroupLoadReportConfiguration)
                            End If

                            If GroupGetRecipeNames > -1 Then
                                ValuesArray(GroupGetRecipeNamesIndex) = ValueStrings(GroupGetRecipeNames)
                            End If

                            ' The recipe values are copied as text into their slots.
                            If GroupAddRecipe > -1 Then
                                ValuesArray(GroupAddRecipeIndex) = ValueStrings(GroupAddRecipe)
                            End If
                            If GroupDeleteRecipe > -1 Then
                                ValuesArray(GroupDeleteRecipeIndex) = ValueStrings(GroupDeleteRecipe)
                            End If
                            If GroupSetRecipeParameter > -1 Then
                                ValuesArray(GroupSetRecipeParameterIndex) = ValueStrings(GroupSetRecipeParameter)
                            End If
                            If GroupGetRecipeParameter > -1 Then
                                ValuesArray(GroupGetRecipeParameterIndex) = ValueStrings(GroupGetRecipeParameter)
                            End If

                            If GroupSaveRecipeConfiguration > -1 Then
                                ValuesArray(GroupSaveRecipeConfigurationIndex) = ValueStrings(GroupSaveRecipeConfiguration)
                            End If
                            If GroupLoadRecipeConfiguration > -1 Then
                                ValuesArray(GroupLoadRecipeConfigurationIndex) = ValueStrings(GroupLoadRecipeConfiguration)
                            End If

                            If GroupGetDataRouteGroupNames > -1 Then
                                ValuesArray(GroupGetDataRouteGroupNamesIndex) = ValueStrings(GroupGetDataRouteGroupNames)
                            End If

                            ' The data route values are copied as text into their slots.
                            If GroupAddDataRouteGroup > -1 Then
                                ValuesArray(GroupAddDataRouteGroupIndex) = ValueStrings(GroupAddDataRouteGroup)
                            End If
                            If GroupDeleteDataRouteGroup > -1 Then
                                ValuesArray(GroupDeleteDataRouteGroupIndex) = ValueStrings(GroupDeleteDataRouteGroup)
                            End If
                            If GroupSetDataRouteParameter > -1 Then
                                ValuesArray(GroupSetDataRouteParameterIndex) = ValueStrings(GroupSetDataRouteParameter)
                            End If
                            If GroupGetDataRouteParameter > -1 Then
                                ValuesArray(GroupGetDataRouteParameterIndex) = ValueStrings(GroupGetDataRouteParameter)
                            End If

                            If GroupSaveDataRouteConfiguration > -1 Then
                                ValuesArray(GroupSaveDataRouteConfigurationIndex) = ValueStrings(GroupSaveDataRouteConfiguration)
                            End If
                            If GroupLoadDataRouteConfiguration > -1 Then
                                ValuesArray(GroupLoadDataRouteConfigurationIndex) = ValueStrings(GroupLoadDataRouteConfiguration)
                            End If

                            If GroupGetSecurityGroupNames > -1 Then
                                ValuesArray(GroupGetSecurityGroupNamesIndex) = ValueStrings(GroupGetSecurityGroupNames)
                            End If

                            ' The security-group values are copied as text. They become settings
                            ' of the imported group, not rights of the caller.
                            If GroupAddSecurityGroup > -1 Then
                                ValuesArray(GroupAddSecurityGroupIndex) = ValueStrings(GroupAddSecurityGroup)
                            End If
                            If GroupRemoveSecurityGroup > -1 Then
                                ValuesArray(GroupRemoveSecurityGroupIndex) = ValueStrings(GroupRemoveSecurityGroup)
                            End If
                            If GroupSetSecurityParameter > -1 Then
                                ValuesArray(GroupSetSecurityParameterIndex) = ValueStrings(GroupSetSecurityParameter)
                            End If
                            If GroupGetSecurityParameter > -1 Then
                                ValuesArray(GroupGetSecurityParameterIndex) = ValueStrings(GroupGetSecurityParameter)
                            End If

                            If GroupGetSecurityUserNames > -1 Then
                                ValuesArray(GroupGetSecurityUserNamesIndex) = ValueStrings(GroupGetSecurityUserNames)
                            End If

                            ' The user columns copy the row's text into the four user slots. The
                            ' column position read here is GroupAddUser, not the AddUser flag.
                            If GroupAddUser > -1 Then
                                ValuesArray(GroupAddUserIndex) = ValueStrings(GroupAddUser)
                            End If
                            If GroupRemoveUser > -1 Then
                                ValuesArray(GroupRemoveUserIndex) = ValueStrings(GroupRemoveUser)
                            End If
                            If GroupSetUserParameter > -1 Then
                                ValuesArray(GroupSetUserParameterIndex) = ValueStrings(GroupSetUserParameter)
                            End If
                            If GroupGetUserParameter > -1 Then
                                ValuesArray(GroupGetUserParameterIndex) = ValueStrings(GroupGetUserParameter)
                            End If

                            ' The Save Security and Load Security values are copied as text.
                            If GroupSaveSecurity > -1 Then
                                ValuesArray(GroupSaveSecurityIndex) = ValueStrings(GroupSaveSecurity)
                            End If
                            If GroupLoadSecurity > -1 Then
                                ValuesArray(GroupLoadSecurityIndex) = ValueStrings(GroupLoadSecurity)
                            End If

                            ' The Get Options values are copied as text in slot order. A Get
                            ' column and its Set twin each receive their own cell from the same
                            ' row.
                            If GroupGetOptionsMaximumDataLoggingRecords > -1 Then
                                ValuesArray(GroupGetOptionsMaximumDataLoggingRecordsIndex) = ValueStrings(GroupGetOptionsMaximumDataLoggingRecords)
                            End If
                            If GroupGetOptionsMaximumAlarmLoggingRecords > -1 Then
                                ValuesArray(GroupGetOptionsMaximumAlarmLoggingRecordsIndex) = ValueStrings(GroupGetOptionsMaximumAlarmLoggingRecords)
                            End If
                            If GroupGetOptionsRetainAllRealtimeAlarms > -1 Then
                                ValuesArray(GroupGetOptionsRetainAllRealtimeAlarmsIndex) = ValueStrings(GroupGetOptionsRetainAllRealtimeAlarms)
                            End If
                            If GroupGetOptionsRemoveOldAlarmsHours > -1 Then
                                ValuesArray(GroupGetOptionsRemoveOldAlarmsHoursIndex) = ValueStrings(GroupGetOptionsRemoveOldAlarmsHours)
                            End If
                            If GroupGetOptionsDelayForAlarmLoggingAndNotification > -1 Then
                                ValuesArray(GroupGetOptionsDelayForAlarmLoggingAndNotificationIndex) = ValueStrings(GroupGetOptionsDelayForAlarmLoggingAndNotification)
                            End If
                            If GroupGetOptionsClearHiAndLoAlarms > -1 Then
                                ValuesArray(GroupGetOptionsClearHiAndLoAlarmsIndex) = ValueStrings(GroupGetOptionsClearHiAndLoAlarms)
                            End If
                            If GroupGetOptionsWriteWhenBad > -1 Then
                                ValuesArray(GroupGetOptionsWriteWhenBadIndex) = ValueStrings(GroupGetOptionsWriteWhenBad)
                            End If
                            If GroupGetOptionsOEMCode > -1 Then
                                ValuesArray(GroupGetOptionsOEMCodeIndex) = ValueStrings(GroupGetOptionsOEMCode)
                            End If
                            If GroupGetOptionsLimitDiskBuffering > -1 Then
                                ValuesArray(GroupGetOptionsLimitDiskBufferingIndex) = ValueStrings(GroupGetOptionsLimitDiskBuffering)
                            End If
                            If GroupGetOptionsLimitDiskBufferingTime > -1 Then
                                ValuesArray(GroupGetOptionsLimitDiskBufferingTimeIndex) = ValueStrings(GroupGetOptionsLimitDiskBufferingTime)
                            End If
                            If GroupGetOptionsClientPacketRate > -1 Then
                                ValuesArray(GroupGetOptionsClientPacketRateIndex) = ValueStrings(GroupGetOptionsClientPacketRate)
                            End If
                            If GroupGetOptionsIncludeOPCErrorsInAlarms > -1 Then
                                ValuesArray(GroupGetOptionsIncludeOPCErrorsInAlarmsIndex) = ValueStrings(GroupGetOptionsIncludeOPCErrorsInAlarms)
                            End If
                            If GroupGetOptionsIncludeOPCErrorsInErrorLog > -1 Then
                                ValuesArray(GroupGetOptionsIncludeOPCErrorsInErrorLogIndex) = ValueStrings(GroupGetOptionsIncludeOPCErrorsInErrorLog)
                            End If
                            If GroupGetOptionsIncludeTagErrorsInAlarms > -1 Then
                                ValuesArray(GroupGetOptionsIncludeTagErrorsInAlarmsIndex) = ValueStrings(GroupGetOptionsIncludeTagErrorsInAlarms)
                            End If
                            If GroupGetOptionsIncludeTagErrorsInErrorLog > -1 Then
                                ValuesArray(GroupGetOptionsIncludeTagErrorsInErrorLogIndex) = ValueStrings(GroupGetOptionsIncludeTagErrorsInErrorLog)
                            End If
                            If GroupGetOptionsDeleteLogErrors > -1 Then
                                ValuesArray(GroupGetOptionsDeleteLogErrorsIndex) = ValueStrings(GroupGetOptionsDeleteLogErrors)
                            End If
                            If GroupGetOptionsDeleteLogErrorsDays > -1 Then
                                ValuesArray(GroupGetOptionsDeleteLogErrorsDaysIndex) = ValueStrings(GroupGetOptionsDeleteLogErrorsDays)
                            End If
                            If GroupGetOptionsEnableTimeOnAndCountFile > -1 Then
                                ValuesArray(GroupGetOptionsEnableTimeOnAndCountFileIndex) = ValueStrings(GroupGetOptionsEnableTimeOnAndCountFile)
                            End If
                            If GroupGetOptionsTimeOnAndCountFilePath > -1 Then
                                ValuesArray(GroupGetOptionsTimeOnAndCountFilePathIndex) = ValueStrings(GroupGetOptionsTimeOnAndCountFilePath)
                            End If
                            If GroupGetOptionsEnableRetainTrendsFile > -1 Then
                                ValuesArray(GroupGetOptionsEnableRetainTrendsFileIndex) = ValueStrings(GroupGetOptionsEnableRetainTrendsFile)
                            End If
                            If GroupGetOptionsRetainTrendsFilePath > -1 Then
                                ValuesArray(GroupGetOptionsRetainTrendsFilePathIndex) = ValueStrings(GroupGetOptionsRetainTrendsFilePath)
                            End If
                            If GroupGetOptionsEnableRetainAlarmsFile > -1 Then
                                ValuesArray(GroupGetOptionsEnableRetainAlarmsFileIndex) = ValueStrings(GroupGetOptionsEnableRetainAlarmsFile)
                            End If
                            If GroupGetOptionsRetainAlarmsFilePath > -1 Then
                                ValuesArray(GroupGetOptionsRetainAlarmsFilePathIndex) = ValueStrings(GroupGetOptionsRetainAlarmsFilePath)
                            End If
                            If GroupGetOptionsStoreDataLogBufferToDisk > -1 Then
                                ValuesArray(GroupGetOptionsStoreDataLogBufferToDiskIndex) = ValueStrings(GroupGetOptionsStoreDataLogBufferToDisk)
                            End If
                            If GroupGetOptionsStoreDataLogBufferPath > -1 Then
                                ValuesArray(GroupGetOptionsStoreDataLogBufferPathIndex) = ValueStrings(GroupGetOptionsStoreDataLogBufferPath)
                            End If
                            ' The copies for the singular Option headings begin here, still one
                            ' cell per slot.
                            If GroupGetOptionLoadDefaultTagConfiguration > -1 Then
                                ValuesArray(GroupGetOptionLoadDefaultTagConfigurationIndex) = ValueStrings(GroupGetOptionLoadDefaultTagConfiguration)
                            End If
                            If GroupGetOptionTagConfigurationFilePath > -1 Then
                                ValuesArray(GroupGetOptionTagConfigurationFilePathIndex) = ValueStrings(GroupGetOptionTagConfigurationFilePath)
                            End If
                            If GroupGetOptionLoadDefaultDBConfiguration > -1 Then
                                ValuesArray(GroupGetOptionLoadDefaultDBConfigurationIndex) = ValueStrings(GroupGetOptionLoadDefaultDBConfiguration)
                            End If
                            If GroupGetOptionDBConfigurationFilePath > -1 Then
                                ValuesArray(GroupGetOptionDBConfigurationFilePathIndex) = ValueStrings(GroupGetOptionDBConfigurationFilePath)
                            End If
                            If GroupGetOptionLoadDefaultAlarmDBConfiguration > -1 Then
                                ValuesArray(GroupGetOptionLoadDefaultAlarmDBConfigurationIndex) = ValueStrings(GroupGetOptionLoadDefaultAlarmDBConfiguration)
                            End If
                            If GroupGetOptionAlarmDBConfigurationFilePath > -1 Then
                                ValuesArray(GroupGetOptionAlarmDBConfigurationFilePathIndex) = ValueStrings(GroupGetOptionAlarmDBConfigurationFilePath)
                            End If
                            If GroupGetOptionLoadDefaultAlarmNotificationConfiguration > -1 Then
                                ValuesArray(GroupGetOptionLoadDefaultAlarmNotificationConfigurationIndex) = ValueStrings(GroupGetOptionLoadDefaultAlarmNotificationConfiguration)
                            End If
                            If GroupGetOptionAlarmNotificationConfigurationFilePath > -1 Then
                                ValuesArray(GroupGetOptionAlarmNotificationConfigurationFilePathIndex) = ValueStrings(GroupGetOptionAlarmNotificationConfigurationFilePath)
                            End If
                            If GroupGetOptionLoadDefaultReportConfiguration > -1 Then
                                ValuesArray(GroupGetOptionLoadDefaultReportConfigurationIndex) = ValueStrings(GroupGetOptionLoadDefaultReportConfiguration)
                            End If
                            If GroupGetOptionReportConfigurationFilePath > -1 Then
                                ValuesArray(GroupGetOptionReportConfigurationFilePathIndex) = ValueStrings(GroupGetOptionReportConfigurationFilePath)
                            End If
                            If GroupGetOptionLoadDefaultRecipeConfiguration > -1 Then
                                ValuesArray(GroupGetOptionLoadDefaultRecipeConfigurationIndex) = ValueStrings(GroupGetOptionLoadDefaultRecipeConfiguration)
                            End If
                            If GroupGetOptionRecipeConfigurationFilePath > -1 Then
                                ValuesArray(GroupGetOptionRecipeConfigurationFilePathIndex) = ValueStrings(GroupGetOptionRecipeConfigurationFilePath)
                            End If
                            If GroupGetOptionAutoRuntime > -1 Then
                                ValuesArray(GroupGetOptionAutoRuntimeIndex) = ValueStrings(GroupGetOptionAutoRuntime)
                            End If
                            If GroupGetOptionStartRuntimeDelay > -1 Then
                                ValuesArray(GroupGetOptionStartRuntimeDelayIndex) = ValueStrings(GroupGetOptionStartRuntimeDelay)
                            End If
                            If GroupGetOptionOPCServerWatchDogRate > -1 Then
                                ValuesArray(GroupGetOptionOPCServerWatchDogRateIndex) = ValueStrings(GroupGetOptionOPCServerWatchDogRate)
                            End If
                            If GroupGetOptionTimeStampFromOPC > -1 Then
                                ValuesArray(GroupGetOptionTimeStampFromOPCIndex) = ValueStrings(GroupGetOptionTimeStampFromOPC)
                            End If
                            If GroupGetOptionLogErrors > -1 Then
                                ValuesArray(GroupGetOptionLogErrorsIndex) = ValueStrings(GroupGetOptionLogErrors)
                            End If
                            If GroupGetOptionLogErrorsPath > -1 Then
                                ValuesArray(GroupGetOptionLogErrorsPathIndex) = ValueStrings(GroupGetOptionLogErrorsPath)
                            End If
                            If GroupGetOptionLogTransactions > -1 Then
                                ValuesArray(GroupGetOptionLogTransactionsIndex) = ValueStrings(GroupGetOptionLogTransactions)
                            End If
                            If GroupGetOptionLogTransactionsPath > -1 Then
                                ValuesArray(GroupGetOptionLogTransactionsPathIndex) = ValueStrings(GroupGetOptionLogTransactionsPath)
                            End If
                            ' The service user name and the password column mapped from Get
                            ' Options Service Password are copied like any other text column.
                            ' Nothing here decodes or re-encodes the password value.
                            If GroupGetOptionsServiceUserName > -1 Then
                                ValuesArray(GroupGetOptionsServiceUserNameIndex) = ValueStrings(GroupGetOptionsServiceUserName)
                            End If
                            If GroupGetOptionsEncryptedServicePassword > -1 Then
                                ValuesArray(GroupGetOptionsEncryptedServicePasswordIndex) = ValueStrings(GroupGetOptionsEncryptedServicePassword)
                            End If

                            ' The Set Options values are copied as text into slots that all follow
                            ' the Get Options slots.
                            If GroupSetOptionsMaximumDataLoggingRecords > -1 Then
                                ValuesArray(GroupSetOptionsMaximumDataLoggingRecordsIndex) = ValueStrings(GroupSetOptionsMaximumDataLoggingRecords)
                            End If
                            If GroupSetOptionsMaximumAlarmLoggingRecords > -1 Then
                                ValuesArray(GroupSetOptionsMaximumAlarmLoggingRecordsIndex) = ValueStrings(GroupSetOptionsMaximumAlarmLoggingRecords)
                            End If
                            If GroupSetOptionsRetainAllRealtimeAlarms > -1 Then
                                ValuesArray(GroupSetOptionsRetainAllRealtimeAlarmsIndex) = ValueStrings(GroupSetOptionsRetainAllRealtimeAlarms)
                            End If
                            If GroupSetOptionsRemoveOldAlarmsHours > -1 Then
                                ValuesArray(GroupSetOptionsRemoveOldAlarmsHoursIndex) = ValueStrings(GroupSetOptionsRemoveOldAlarmsHours)
                            End If
                            If GroupSetOptionsDelayForAlarmLoggingAndNotification > -1 Then
                                ValuesArray(GroupSetOptionsDelayForAlarmLoggingAndNotificationIndex) = ValueStrings(GroupSetOptionsDelayForAlarmLoggingAndNotification)
                            End If
                            If GroupSetOptionsClearHiAndLoAlarms > -1 Then
                                ValuesArray(GroupSetOptionsClearHiAndLoAlarmsIndex) = ValueStrings(GroupSetOptionsClearHiAndLoAlarms)
                            End If
                            If GroupSetOptionsWriteWhenBad > -1 Then
                                ValuesArray(GroupSetOptionsWriteWhenBadIndex) = ValueStrings(GroupSetOptionsWriteWhenBad)
                            End If
                            If GroupSetOptionsOEMCode > -1 Then
                                ValuesArray(GroupSetOptionsOEMCodeIndex) = ValueStrings(GroupSetOptionsOEMCode)
                            End If
                            If GroupSetOptionsLimitDiskBuffering > -1 Then
                                ValuesArray(GroupSetOptionsLimitDiskBufferingIndex) = ValueStrings(GroupSetOptionsLimitDiskBuffering)
                            End If
                            If GroupSetOptionsLimitDiskBufferingTime > -1 Then
                                ValuesArray(GroupSetOptionsLimitDiskBufferingTimeIndex) = ValueStrings(GroupSetOptionsLimitDiskBufferingTime)
                            End If
                            If GroupSetOptionsClientPacketRate > -1 Then
                                ValuesArray(GroupSetOptionsClientPacketRateIndex) = ValueStrings(GroupSetOptionsClientPacketRate)
                            End If
                            If GroupSetOptionsIncludeOPCErrorsInAlarms > -1 Then
                                ValuesArray(GroupSetOptionsIncludeOPCErrorsInAlarmsIndex) = ValueStrings(GroupSetOptionsIncludeOPCErrorsInAlarms)
                            End If
                            If GroupSetOptionsIncludeOPCErrorsInErrorLog > -1 Then
                                ValuesArray(GroupSetOptionsIncludeOPCErrorsInErrorLogIndex) = ValueStrings(GroupSetOptionsIncludeOPCErrorsInErrorLog)
                            End If
                            If GroupSetOptionsIncludeTagErrorsInAlarms > -1 Then
                                ValuesArray(GroupSetOptionsIncludeTagErrorsInAlarmsIndex) = ValueStrings(GroupSetOptionsIncludeTagErrorsInAlarms)
                            End If
                            If GroupSetOptionsIncludeTagErrorsInErrorLog > -1 Then
                                ValuesArray(GroupSetOptionsIncludeTagErrorsInErrorLogIndex) = ValueStrings(GroupSetOptionsIncludeTagErrorsInErrorLog)
                            End If
                            If GroupSetOptionsDeleteLogErrors > -1 Then
                                ValuesArray(GroupSetOptionsDeleteLogErrorsIndex) = ValueStrings(GroupSetOptionsDeleteLogErrors)
                            End If
                            If GroupSetOptionsDeleteLogErrorsDays > -1 Then
                                ValuesArray(GroupSetOptionsDeleteLogErrorsDaysIndex) = ValueStrings(GroupSetOptionsDeleteLogErrorsDays)
                            End If
                            If GroupSetOptionsEnableTimeOnAndCountFile > -1 Then
                                ValuesArray(GroupSetOptionsEnableTimeOnAndCountFileIndex) = ValueStrings(GroupSetOptionsEnableTimeOnAndCountFile)
                            End If
                            If GroupSetOptionsTimeOnAndCountFilePath > -1 Then
                                ValuesArray(GroupSetOptionsTimeOnAndCountFilePathIndex) = ValueStrings(GroupSetOptionsTimeOnAndCountFilePath)
                            End If
                            If GroupSetOptionsEnableRetainTrendsFile > -1 Then
                                ValuesArray(GroupSetOptionsEnableRetainTrendsFileIndex) = ValueStrings(GroupSetOptionsEnableRetainTrendsFile)
                            End If
                            If GroupSetOptionsRetainTrendsFilePath > -1 Then
                                ValuesArray(GroupSetOptionsRetainTrendsFilePathIndex) = ValueStrings(GroupSetOptionsRetainTrendsFilePath)
                            End If
                            If GroupSetOptionsEnableRetainAlarmsFile > -1 Then
                                ValuesArray(GroupSetOptionsEnableRetainAlarmsFileIndex) = ValueStrings(GroupSetOptionsEnableRetainAlarmsFile)
                            End If
                            If GroupSetOptionsRetainAlarmsFilePath > -1 Then
                                ValuesArray(GroupSetOptionsRetainAlarmsFilePathIndex) = ValueStrings(GroupSetOptionsRetainAlarmsFilePath)
                            End If
                            If GroupSetOptionsStoreDataLogBufferToDisk > -1 Then
                                ValuesArray(GroupSetOptionsStoreDataLogBufferToDiskIndex) = ValueStrings(GroupSetOptionsStoreDataLogBufferToDisk)
                            End If
                            If GroupSetOptionsStoreDataLogBufferPath > -1 Then
                                ValuesArray(GroupSetOptionsStoreDataLogBufferPathIndex) = ValueStrings(GroupSetOptionsStoreDataLogBufferPath)
                            End If
                            ' The Set copies for the singular Option headings begin here.
                            If GroupSetOptionLoadDefaultTagConfiguration > -1 Then
                                ValuesArray(GroupSetOptionLoadDefaultTagConfigurationIndex) = ValueStrings(GroupSetOptionLoadDefaultTagConfiguration)
                            End If
                            If GroupSetOptionTagConfigurationFilePath > -1 Then
                                ValuesArray(GroupSetOptionTagConfigurationFilePathIndex) = ValueStrings(GroupSetOptionTagConfigurationFilePath)
                            End If
                            If GroupSetOptionLoadDefaultDBConfiguration > -1 Then
                                ValuesArray(GroupSetOptionLoadDefaultDBConfigurationIndex) = ValueStrings(GroupSetOptionLoadDefaultDBConfiguration)
                            End If
                            If GroupSetOptionDBConfigurationFilePath > -1 Then
                                ValuesArray(GroupSetOptionDBConfigurationFilePathIndex) = ValueStrings(GroupSetOptionDBConfigurationFilePath)
                            End If
                            If GroupSetOptionLoadDefaultAlarmDBConfiguration > -1 Then
                                ValuesArray(GroupSetOptionLoadDefaultAlarmDBConfigurationIndex) = ValueStrings(GroupSetOptionLoadDefaultAlarmDBConfiguration)
                            End If
                            If GroupSetOptionAlarmDBConfigurationFilePath > -1 Then
                                ValuesArray(GroupSetOptionAlarmDBConfigurationFilePathIndex) = ValueStrings(GroupSetOptionAlarmDBConfigurationFilePath)
                            End If
                            If GroupSetOptionLoadDefaultAlarmNotificationConfiguration > -1 Then
                                ValuesArray(GroupSetOptionLoadDefaultAlarmNotificationConfigurationIndex) = ValueStrings(GroupSetOptionLoadDefaultAlarmNotificationConfiguration)
                            End If
                            If GroupSetOptionAlarmNotificationConfigurationFilePath > -1 Then
                                ValuesArray(GroupSetOptionAlarmNotificationConfigurationFilePathIndex) = ValueStrings(GroupSetOptionAlarmNotificationConfigurationFilePath)
                            End If
                            If GroupSetOptionLoadDefaultReportConfiguration > -1 Then
                                ValuesArray(GroupSetOptionLoadDefaultReportConfigurationIndex) = ValueStrings(GroupSetOptionLoadDefaultReportConfiguration)
                            End If
                            If GroupSetOptionReportConfigurationFilePath > -1 Then
                                ValuesArray(GroupSetOptionReportConfigurationFilePathIndex) = ValueStrings(GroupSetOptionReportConfigurationFilePath)
                            End If
                            If GroupSetOptionLoadDefaultRecipeConfiguration > -1 Then
                                ValuesArray(GroupSetOptionLoadDefaultRecipeConfigurationIndex) = ValueStrings(GroupSetOptionLoadDefaultRecipeConfiguration)
                            End If
                            If GroupSetOptionRecipeConfigurationFilePath > -1 Then
                                ValuesArray(GroupSetOptionRecipeConfigurationFilePathIndex) = ValueStrings(GroupSetOptionRecipeConfigurationFilePath)
                            End If
                            If GroupSetOptionAutoRuntime > -1 Then
                                ValuesArray(GroupSetOptionAutoRuntimeIndex) = ValueStrings(GroupSetOptionAutoRuntime)
                            End If
                            If GroupSetOptionStartRuntimeDelay > -1 Then
                                ValuesArray(GroupSetOptionStartRuntimeDelayIndex) = ValueStrings(GroupSetOptionStartRuntimeDelay)
                            End If
                            If GroupSetOptionOPCServerWatchDogRate > -1 Then
                                ValuesArray(GroupSetOptionOPCServerWatchDogRateIndex) = ValueStrings(GroupSetOptionOPCServerWatchDogRate)
                            End If
                            If GroupSetOptionTimeStampFromOPC > -1 Then
                                ValuesArray(GroupSetOptionTimeStampFromOPCIndex) = ValueStrings(GroupSetOptionTimeStampFromOPC)
                            End If
                            If GroupSetOptionLogErrors > -1 Then
                                ValuesArray(GroupSetOptionLogErrorsIndex) = ValueStrings(GroupSetOptionLogErrors)
                            End If
                            If GroupSetOptionLogErrorsPath > -1 Then
                                ValuesArray(GroupSetOptionLogErrorsPathIndex) = ValueStrings(GroupSetOptionLogErrorsPath)
                            End If
                            If GroupSetOptionLogTransactions > -1 Then
                                ValuesArray(GroupSetOptionLogTransactionsIndex) = ValueStrings(GroupSetOptionLogTransactions)
                            End If
                            If GroupSetOptionLogTransactionsPath > -1 Then
                                ValuesArray(GroupSetOptionLogTransactionsPathIndex) = ValueStrings(GroupSetOptionLogTransactionsPath)
                            End If
                            If GroupSetOptionsServiceUserName > -1 Then
                                ValuesArray(GroupSetOptionsServiceUserNameIndex) = ValueStrings(GroupSetOptionsServiceUserName)
                            End If
                            If GroupSetOptionsEncryptedServicePassword > -1 Then
                                ValuesArray(GroupSetOptionsEncryptedServicePasswordIndex) = ValueStrings(GroupSetOptionsEncryptedServicePassword)
                            End If

                            ' The whole-options values are copied as text.
                            If GroupSaveOptions > -1 Then
                                ValuesArray(GroupSaveOptionsIndex) = ValueStrings(GroupSaveOptions)
                            End If
                            If GroupLoadOptions > -1 Then
                                ValuesArray(GroupLoadOptionsIndex) = ValueStrings(GroupLoadOptions)
                            End If
                            If GroupSetOptions > -1 Then
                                ValuesArray(GroupSetOptionsIndex) = ValueStrings(GroupSetOptions)
                            End If
                            If GroupGetOptions > -1 Then
                                ValuesArray(GroupGetOptionsIndex) = ValueStrings(GroupGetOptions)
                            End If
                            ' The Kill License value is copied as text into its own slot.
                            If GroupKillLicense > -1 Then
                                ValuesArray(GroupKillLicenseIndex) = ValueStrings(GroupKillLicense)
                            End If


                            ' The UDP broadcast values are copied as text into their slots.
                            If GroupGetOptionLoadDefaultUDPBroadcastConfiguration > -1 Then
                                ValuesArray(GroupGetOptionLoadDefaultUDPBroadcastConfigurationIndex) = ValueStrings(GroupGetOptionLoadDefaultUDPBroadcastConfiguration)
                            End If
                            If GroupGetOptionUDPBroadcastConfigurationFilePath > -1 Then
                                ValuesArray(GroupGetOptionUDPBroadcastConfigurationFilePathIndex) = ValueStrings(GroupGetOptionUDPBroadcastConfigurationFilePath)
                            End If
                            If GroupSetOptionLoadDefaultUDPBroadcastConfiguration > -1 Then
                                ValuesArray(GroupSetOptionLoadDefaultUDPBroadcastConfigurationIndex) = ValueStrings(GroupSetOptionLoadDefaultUDPBroadcastConfiguration)
                            End If
                            If GroupSetOptionUDPBroadcastConfigurationFilePath > -1 Then
                                ValuesArray(GroupSetOptionUDPBroadcastConfigurationFilePathIndex) = ValueStrings(GroupSetOptionUDPBroadcastConfigurationFilePath)
                            End If
                            If GroupSetUDPBroadcastParameters > -1 Then
                                ValuesArray(GroupSetUDPBroadcastParametersIndex) = ValueStrings(GroupSetUDPBroadcastParameters)
                            End If
                            If GroupGetUDPBroadcastParameters > -1 Then
                                ValuesArray(GroupGetUDPBroadcastParametersIndex) = ValueStrings(GroupGetUDPBroadcastParameters)
                            End If
                            If GroupAddUDPBroadcastIPAddress > -1 Then
                                ValuesArray(GroupAddUDPBroadcastIPAddressIndex) = ValueStrings(GroupAddUDPBroadcastIPAddress)
                            End If
                            If GroupDeleteUDPBroadcastIPAddress > -1 Then
                                ValuesArray(GroupDeleteUDPBroadcastIPAddressIndex) = ValueStrings(GroupDeleteUDPBroadcastIPAddress)
                            End If
                            If GroupGetUDPBroadcastIPAddresses > -1 Then
                                ValuesArray(GroupGetUDPBroadcastIPAddressesIndex) = ValueStrings(GroupGetUDPBroadcastIPAddresses)
                            End If
                            If GroupLoadUDPBroadcast > -1 Then
                                ValuesArray(GroupLoadUDPBroadcastIndex) = ValueStrings(GroupLoadUDPBroadcast)
                            End If
                            If GroupSaveUDPBroadcast > -1 Then
                                ValuesArray(GroupSaveUDPBroadcastIndex) = ValueStrings(GroupSaveUDPBroadcast)
                            End If

                            ' The remote SCADA host values are copied as text, followed by their
                            ' option columns.
                            If GroupGetRemoteSCADAHostServers > -1 Then
                                ValuesArray(GroupGetRemoteSCADAHostServersIndex) = ValueStrings(GroupGetRemoteSCADAHostServers)
                            End If
                            If GroupSetRemoteSCADAHostServers > -1 Then
                                ValuesArray(GroupSetRemoteSCADAHostServersIndex) = ValueStrings(GroupSetRemoteSCADAHostServers)
                            End If
                            If GroupSaveRemoteSCADAHostServers > -1 Then
                                ValuesArray(GroupSaveRemoteSCADAHostServersIndex) = ValueStrings(GroupSaveRemoteSCADAHostServers)
                            End If
                            If GroupLoadRemoteSCADAHostServers > -1 Then
                                ValuesArray(GroupLoadRemoteSCADAHostServersIndex) = ValueStrings(GroupLoadRemoteSCADAHostServers)
                            End If
                            If GroupAddRemoteSCADAHostServers > -1 Then
                                ValuesArray(GroupAddRemoteSCADAHostServersIndex) = ValueStrings(GroupAddRemoteSCADAHostServers)
                            End If
                            If GroupDeleteRemoteSCADAHostServers > -1 Then
                                ValuesArray(GroupDeleteRemoteSCADAHostServersIndex) = ValueStrings(GroupDeleteRemoteSCADAHostServers)
                            End If

                            ' The remote SCADA host option values are copied as text.
                            If GroupGetOptionLoadDefaultRemoteSCADAHostServersConfiguration > -1 Then
                                ValuesArray(GroupGetOptionLoadDefaultRemoteSCADAHostServersConfigurationIndex) = ValueStrings(GroupGetOptionLoadDefaultRemoteSCADAHostServersConfiguration)
                            End If
                            If GroupGetOptionRemoteSCADAHostServersConfigurationFilePath > -1 Then
                                ValuesArray(GroupGetOptionRemoteSCADAHostServersConfigurationFilePathIndex) = ValueStrings(GroupGetOptionRemoteSCADAHostServersConfigurationFilePath)
                            End If
                            If GroupSetOptionLoadDefaultRemoteSCADAHostServersConfiguration > -1 Then
                                ValuesArray(GroupSetOptionLoadDefaultRemoteSCADAHostServersConfigurationIndex) = ValueStrings(GroupSetOptionLoadDefaultRemoteSCADAHostServersConfiguration)
                            End If
                            If GroupSetOptionRemoteSCADAHostServersConfigurationFilePath > -1 Then
                                ValuesArray(GroupSetOptionRemoteSCADAHostServersConfigurationFilePathIndex) = ValueStrings(GroupSetOptionRemoteSCADAHostServersConfigurationFilePath)
                            End If

                            ' The custom-object and browse-files values are copied as text.
                            If GroupGetCustomObjectNames > -1 Then
                                ValuesArray(GroupGetCustomObjectNamesIndex) = ValueStrings(GroupGetCustomObjectNames)
                            End If
                            If GroupSetCustomObject > -1 Then
                                ValuesArray(GroupSetCustomObjectIndex) = ValueStrings(GroupSetCustomObject)
                            End If
                            If GroupGetCustomObject > -1 Then
                                ValuesArray(GroupGetCustomObjectIndex) = ValueStrings(GroupGetCustomObject)
                            End If
                            If GroupDeleteCustomObject > -1 Then
                                ValuesArray(GroupDeleteCustomObjectIndex) = ValueStrings(GroupDeleteCustomObject)
                            End If
                            If GroupClearCustomObjects > -1 Then
                                ValuesArray(GroupClearCustomObjectsIndex) = ValueStrings(GroupClearCustomObjects)
                            End If
                            If GroupBrowseFiles > -1 Then
                                ValuesArray(GroupBrowseFilesIndex) = ValueStrings(GroupBrowseFiles)
                            End If

                            ' After this copy every present slot holds this row's value, so the
                            ' arrays passed next describe only the current group.
                            If GroupUpdateOASVersion > -1 Then
                                ValuesArray(GroupUpdateOASVersionIndex) = ValueStrings(GroupUpdateOASVersion)
                            End If


                            ' All present columns are applied together, with names and values
                            ' paired by slot. The result of this call is not read. The counts that
                            ' follow depend only on reaching it.
                            SecureSetSecurity_Parameter_Values(SecUserName, SecPasswordEncrypted, ColumnHeadings.ToArray, ValuesArray, SecurityName, 1)
                            ' A group that already existed before this row is counted as updated,
                            ' and a group created by this row is counted only as added.
                            If AddUser = False Then
                                NumberOfGroupsUpdated = NumberOfGroupsUpdated + 1
                            End If
                        End If
                    End If
                End If
            Next

            ' The include and exclude lists are applied after every row of the group table. A
            ' group created earlier in this same call can therefore receive lists.
            If Version >= 2 Then
                ' These marker texts identify which list a label carries. The same texts select
                ' the property in the Select Case below, so a marker must be added to both places
                ' together.
                Dim ColumnHeadingNames As New List(Of String)
                ColumnHeadingNames.Add("_ReadTagsDisable_")
                ColumnHeadingNames.Add("_ReadTagsInclude_")
                ColumnHeadingNames.Add("_ReadTagsThatStartWithDisable_")
                ColumnHeadingNames.Add("_ReadTagsThatStartWithInclude_")
                ColumnHeadingNames.Add("_WriteTagsDisable_")
                ColumnHeadingNames.Add("_WriteTagsInclude_")
                ColumnHeadingNames.Add("_WriteTagsThatStartWithDisable_")
                ColumnHeadingNames.Add("_WriteTagsThatStartWithInclude_")
                ' There is no plain browse-tags list marker. Browse and driver lists exist only in
                ' their That Start With forms.
                ColumnHeadingNames.Add("_BrowseTagsThatStartWithDisable_")
                ColumnHeadingNames.Add("_BrowseTagsThatStartWithInclude_")
                ' The trend and alarm families have only plain Disable and Include markers, with
                ' no That Start With forms.
                ColumnHeadingNames.Add("_TrendRealTimeDisable_")
                ColumnHeadingNames.Add("_TrendRealTimeInclude_")
                ColumnHeadingNames.Add("_TrendHistoryDisable_")
                ColumnHeadingNames.Add("_TrendHistoryInclude_")
                ColumnHeadingNames.Add("_AlarmAckGroupsDisable_")
                ColumnHeadingNames.Add("_AlarmAckGroupsInclude_")
                ColumnHeadingNames.Add("_AlarmRealTimeGroupsDisable_")
                ColumnHeadingNames.Add("_AlarmRealTimeGroupsInclude_")
                ColumnHeadingNames.Add("_AlarmHistoryGroupsDisable_")
                ColumnHeadingNames.Add("_AlarmHistoryGroupsInclude_")
                ColumnHeadingNames.Add("_DriversThatStartWithDisable_")
                ColumnHeadingNames.Add("_DriversThatStartWithInclude_")

                ' Index 0 is the group table that was already processed. Each later label in
                ' CSVMultipleValueArrays pairs with the values array at the same index in
                ' CSVArrays.
                For x = 1 To CSVMultipleValueArrays.Length - 1
                    ' The label may be a file name. Only the marker and the text after its last
                    ' occurrence are used, and any text before the marker is ignored.
                    Dim CSVLine As String = CSVMultipleValueArrays(x)
                    Dim NameHead As String
                    ' Every marker is tested against the label. A label that contains two markers
                    ' sets both lists from the same values.
                    For CNHcount = 0 To ColumnHeadingNames.Count - 1
                        NameHead = ColumnHeadingNames(CNHcount)
                        ' Contains compares with case sensitivity, so a label containing
                        ' _readtagsinclude_ matches no marker and its values are skipped.
                        If CSVLine.Contains(NameHead) Then
                            ' Any exception for one marker, such as a failed conversion of
                            ' CSVArrays(x) to a string array, is caught below. Only that marker on
                            ' that line is skipped, and the loop goes on.
                            Try
                                Dim LastIndex As Integer = CSVLine.LastIndexOf(NameHead)
                                ' The group name is the text after the last occurrence of the
                                ' marker. For example, Plant_ReadTagsInclude_Operators.csv gives
                                ' Operators.csv, which is then trimmed to Operators.
                                SecurityName = CSVLine.Substring(LastIndex + NameHead.Length)
                                ' The extension check ignores case, so .CSV is removed too. The
                                ' last 4 characters are removed.
                                If SecurityName.ToLower.EndsWith(".csv") Then
                                    SecurityName = SecurityName.Remove(SecurityName.Length - 4)
                                End If
                                ' CSVArrays(x) is an Object converted to a string array here. An
                                ' element that cannot be converted raises an exception that the
                                ' Catch below takes, so only this marker on this label is lost.
                                Dim TheseValues() As String = CSVArrays(x)
                                ' A new list is built for each matching marker, so values never
                                ' carry over from one label to the next.
                                Dim TheseValuesList As New List(Of String)
                                ' The first element of each values array is not a list entry and
                                ' is skipped. For example, {"Heading","Tag1","Tag2"} gives Tag1
                                ' and Tag2. An array with one element or none leaves the list
                                ' empty, and the property is then set to an empty array.
                                If TheseValues.GetLength(0) > 1 Then
                                    For NumberOfDriverValues = 1 To TheseValues.GetLength(0) - 1
                                        TheseValuesList.Add(TheseValues(NumberOfDriverValues))
                                    Next
                                End If

                                ' When no group has this name, the label is passed over. It is not
                                ' added to the error rows and not counted.
                                Security = Securities.GetSecurity(SecurityName)
                                ' When the group is found, exactly one property is assigned for
                                ' this marker, chosen by comparing the marker text in the cases
                                ' below.
                                If Security IsNot Nothing Then
                                    ' Assigning replaces the whole list for this group rather than
                                    ' adding to it.
                                    Select Case NameHead
                                        ' Each case assigns a fresh array from ToArray, so later
                                        ' use of TheseValuesList would not change the array the
                                        ' group received.
                                        Case "_ReadTagsDisable_"
                                            Security.ReadTagsDisableList = TheseValuesList.ToArray
                                        Case "_ReadTagsInclude_"
                                            Security.ReadTagsIncludeList = TheseValuesList.ToArray
                                        Case "_ReadTagsThatStartWithDisable_"
                                            Security.ReadTagsThatStartWithDisableList = TheseValuesList.ToArray
                                        Case "_ReadTagsThatStartWithInclude_"
                                            Security.ReadTagsThatStartWithIncludeList = TheseValuesList.ToArray
                                        Case "_WriteTagsDisable_"
                                            Security.WriteTagsDisableList = TheseValuesList.ToArray
                                        Case "_WriteTagsInclude_"
                                            Security.WriteTagsIncludeList = TheseValuesList.ToArray
                                        Case "_WriteTagsThatStartWithDisable_"
                                            Security.WriteTagsThatStartWithDisableList = TheseValuesList.ToArray
                                        Case "_WriteTagsThatStartWithInclude_"
                                            Security.WriteTagsThatStartWithIncludeList = TheseValuesList.ToArray
                                        Case "_BrowseTagsThatStartWithDisable_"
                                            Security.BrowseTagsThatStartWithDisableList = TheseValuesList.ToArray
                                        Case "_BrowseTagsThatStartWithInclude_"
                                            Security.BrowseTagsThatStartWithIncludeList = TheseValuesList.ToArray
                                        ' The trend real-time and history lists take their values
                                        ' the same way as the tag lists.
                                        Case "_TrendRealTimeDisable_"
                                            Security.TrendRealTimeDisableList = TheseValuesList.ToArray
                                        Case "_TrendRealTimeInclude_"
                                            Security.TrendRealTimeIncludeList = TheseValuesList.ToArray
                                        Case "_TrendHistoryDisable_"
                                            Security.TrendHistoryDisableList = TheseValuesList.ToArray
                                        Case "_TrendHistoryInclude_"
                                            Security.TrendHistoryIncludeList = TheseValuesList.ToArray
                                        Case "_AlarmAckGroupsDisable_"
                                            Security.AlarmAckGroupsDisableList = TheseValuesList.ToArray
                                        Case "_AlarmAckGroupsInclude_"
                                            Security.AlarmAckGroupsIncludeList = TheseValuesList.ToArray
                                        Case "_AlarmRealTimeGroupsDisable_"
                                            Security.AlarmRealTimeGroupsDisableList = TheseValuesList.ToArray
                                        Case "_AlarmRealTimeGroupsInclude_"
                                            Security.AlarmRealTimeGroupsIncludeList = TheseValuesList.ToArray
                                        Case "_AlarmHistoryGroupsDisable_"
                                            Security.AlarmHistoryGroupsDisableList = TheseValuesList.ToArray
                                        Case "_AlarmHistoryGroupsInclude_"
                                            Security.AlarmHistoryGroupsIncludeList = TheseValuesList.ToArray
                                        ' The driver lists close the set of markers. A label
                                        ' matching none of the markers above changes nothing.
                                        Case "_DriversThatStartWithDisable_"
                                            Security.DriversThatStartWithDisableList = TheseValuesList.ToArray
                                        Case "_DriversThatStartWithInclude_"
                                            Security.DriversThatStartWithIncludeList = TheseValuesList.ToArray
                                    End Select
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Next

                Next
            End If
            ' SuccessString is reused here for the summary. It reports both counts even when some
            ' rows failed.
            SuccessString = NumberOfGroupsAdded.ToString & " Security Groups Added " & vbCrLf & NumberOfGroupsUpdated.ToString & " Security Groups Updated"
            ' One save covers all rows after the loop. It is skipped when no group was added or
            ' updated by the group table.
            If NumberOfGroupsAdded > 0 Or NumberOfGroupsUpdated > 0 Then
                ' This single save comes after the list pass, so it is the only save in this
                ' method that follows the list assignments.
                localSaveSecurityConfiguration()
            End If
            ' Any failed row makes the overall result "Error", even when other rows were applied.
            ' The counts are still included after the list of rows.
            If ErrorString = "" Then
                ' A Success result carries only the two count lines.
                ReturnValues(0) = "Success"
                ReturnValues(1) = SuccessString
                Return ReturnValues
            Else
                ReturnValues(0) = "Error"
                ' The row list follows the label directly, as in Errors in Rows:2, 5.
                ReturnValues(1) = "Errors in Rows:" & ErrorString & vbCrLf & SuccessString
                Return ReturnValues
            End If

        End If


    End Function

End Class
