' Carries one security group's permission settings between JSON and .NET fields, then flattens
' whichever settings were given into a matched list of names and values. Newtonsoft.Json fills the
' public fields from the keys named in each JsonProperty attribute, and leaves a field at Nothing
' when its key is absent or null. GetNamesAndValues then checks the fields in a fixed order. For
' each field that is not Nothing, it appends the member's name and value to two local lists that
' stay in step. The only state is the fields themselves, so fields must be deserialized or
' assigned before the pairs are requested. Nothing links the field declarations to the If blocks,
' so the two must be edited together.
Imports System.Text.Json.Serialization
Imports Newtonsoft.Json
Namespace CalraRen.Messages
    ''' <summary>
    ''' One security group's REST permissions as read by Newtonsoft.Json. Every member is a public
    ''' field with an explicit PropertyName, so renaming a field does not change its JSON key, but
    ''' changing PropertyName does. JsonProperty and NullValueHandling are Newtonsoft types, so this
    ''' key mapping only applies when Newtonsoft serializes the class. Each key is optional:
    ''' Required.Default raises no error for a missing key and accepts null.
    ''' NullValueHandling.Ignore keeps a JSON null from overwriting the field, and it leaves Nothing
    ''' fields out when writing, so output carries only the keys that were set.
    ''' </summary>
    Public Class Security
        ''' <summary>
        ''' The JSON key here is lower-case "name", while every other key uses Upper_Snake form.
        ''' Newtonsoft falls back to a case-insensitive match when reading, so "Name" also binds on
        ''' input. Output always writes "name".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="name")>
        Public Name As String
        ''' <summary>
        ''' Typed as Object, so Newtonsoft keeps whatever JSON type arrives. A JSON boolean becomes
        ''' a boxed Boolean, an integer becomes a boxed Int64 (Long), a fraction becomes a Double,
        ''' and a string stays a String. A JSON object or array becomes a JObject or JArray. Nothing
        ''' here checks the type, so "true" as a string and true as a boolean both reach the value
        ''' list, as different types.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Enable_All")>
        Public EnableAll As Object

        ''' <summary>
        ''' Per-operation flags from here on follow the same rules as Enable_All: Object typed,
        ''' optional, and left at Nothing when the key is missing or null.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Start_Runtime")>
        Public StartRuntime As Object

        ''' <summary>
        ''' Stop_Runtime binds to StopRuntime. A JSON 1 arrives as a boxed Long, so later code that
        ''' uses DirectCast to Integer or Boolean fails on it. Check the runtime type first, or use
        ''' a converting cast.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Stop_Runtime")>
        Public StopRuntime As Object

        ''' <summary>
        ''' Get_System_Status takes any JSON type, like the other flags. If the key appears twice in
        ''' one object, the later value replaces the earlier one, unless the later one is null,
        ''' because Ignore skips nulls.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_System_Status")>
        Public GetSystemStatus As Object

        ''' <summary>
        ''' Browse_OPC_Servers keeps OPC as an upper-case run in both the key and the member. The
        ''' literal reported for it is "BrowseOPCServers", which copies the member's spelling
        ''' exactly.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Browse_OPC_Servers")>
        Public BrowseOPCServers As Object

        ''' <summary>
        ''' Because the field is Object, a string that looks like a date can come back as a boxed
        ''' DateTime under Newtonsoft's default date handling, rather than as a String.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Network_Node_Names")>
        Public GetNetworkNodeNames As Object

        ''' <summary>
        ''' Kill_License shows the naming pattern most fields follow: the member drops the key's
        ''' underscores, and GetNamesAndValues reports the member form "KillLicense".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Kill_License")>
        Public KillLicense As Object

        ''' <summary>
        ''' Update_OAS_Version keeps OAS in capitals in the member as well. Changing the member's
        ''' case changes nothing on the wire, because PropertyName fixes the key.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Update_OAS_Version")>
        Public UpdateOASVersion As Object

        ''' <summary>
        ''' The five custom-object keys from here to Clear_Custom_Objects are reported by
        ''' GetNamesAndValues in the same order they are declared.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Custom_Object_Names")>
        Public GetCustomObjectNames As Object

        ''' <summary>
        ''' When Set_Custom_Object holds a JSON object, the field keeps a JObject. GetNamesAndValues
        ''' returns that same instance, so changes made through the result are visible here.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Custom_Object")>
        Public SetCustomObject As Object

        ''' <summary>
        ''' Get_Custom_Object and Get_Custom_Object_Names are separate keys. Matching one name
        ''' against the other by prefix would confuse them.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Custom_Object")>
        Public GetCustomObject As Object

        ''' <summary>
        ''' An explicit "Delete_Custom_Object": null leaves this field at Nothing, so no pair is
        ''' produced for it.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Custom_Object")>
        Public DeleteCustomObject As Object

        ''' <summary>
        ''' Clear_Custom_Objects is plural, unlike the other custom-object keys. Its member and its
        ''' reported literal keep that plural form.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Clear_Custom_Objects")>
        Public ClearCustomObjects As Object

        ''' <summary>
        ''' The tag-group and tag keys from here to Load_Tag_Configuration are reported in exactly
        ''' this declared sequence.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Tag_Group")>
        Public AddTagGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Tag_Group")>
        Public DeleteTagGroup As Object

        ''' <summary>
        ''' A fractional JSON value such as 1.5 for Rename_Tag_Group is stored as a boxed Double and
        ''' passed on unchanged.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Rename_Tag_Group")>
        Public RenameTagGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Tag")>
        Public AddTag As Object

        ''' <summary>
        ''' Delete_Tag and Delete_All_Tags are separate fields. Setting one neither sets nor clears
        ''' the other here, and both pairs appear when both keys are sent.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Tag")>
        Public DeleteTag As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_All_Tags")>
        Public DeleteAllTags As Object

        ''' <summary>
        ''' Get_Tag_Group_Names and Get_Tag_Names are independent, so either can be present without
        ''' the other.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Tag_Group_Names")>
        Public GetTagGroupNames As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Tag_Names")>
        Public GetTagNames As Object

        ''' <summary>
        ''' Set_Tag_Parameter and Get_Tag_Parameter have separate keys. Nothing in this class pairs
        ''' them or requires both.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Tag_Parameter")>
        Public SetTagParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Tag_Parameter")>
        Public GetTagParameter As Object

        ''' <summary>
        ''' Save_Tag_Configuration and Load_Tag_Configuration end the tag set. The browse-tag keys
        ''' follow.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Tag_Configuration")>
        Public SaveTagConfiguration As Object

        ''' <summary>
        ''' When it is set, this field's pair comes just before BrowseTagsDisableAll's pair in the
        ''' output arrays.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Tag_Configuration")>
        Public LoadTagConfiguration As Object

        ''' <summary>
        ''' The disable-all flag and the two starts-with lists are separate keys. All three can be
        ''' present at once, and each is listed on its own. This class sets no rule of precedence
        ''' between them.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Browse_Tags_Disable_All")>
        Public BrowseTagsDisableAll As Object

        ''' <summary>
        ''' String() members take a JSON array of strings. [] gives a zero-length array, not
        ''' Nothing, so an empty list is still reported by GetNamesAndValues. A null item inside the
        ''' array, e.g. ["A", null], is kept as a Nothing element, because NullValueHandling governs
        ''' whole properties, not array items.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Browse_Tags_That_Start_With_Include_List")>
        Public BrowseTagsThatStartWithIncludeList As String()

        ''' <summary>
        ''' A JSON array ["Sys"] yields a one-element String() whose single item is "Sys". It is
        ''' reported under the name BrowseTagsThatStartWithDisableList.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Browse_Tags_That_Start_With_Disable_List")>
        Public BrowseTagsThatStartWithDisableList As String()

        ''' <summary>
        ''' The driver keys start here and run through Drivers_That_Start_With_Disable_List.
        ''' GetNamesAndValues reports them in the same order.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Driver")>
        Public AddDriver As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Driver")>
        Public DeleteDriver As Object

        ''' <summary>
        ''' Get_Driver_Names is an Object flag, not a list. A JSON array sent for it arrives as a
        ''' JArray, not a String().
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Driver_Names")>
        Public GetDriverNames As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Driver_Parameter")>
        Public SetDriverParameter As Object

        ''' <summary>
        ''' Get_Driver_Parameter has its own key, separate from Set_Driver_Parameter, and both are
        ''' listed when both are given.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Driver_Parameter")>
        Public GetDriverParameter As Object

        ''' <summary>
        ''' This key begins with "Drivers", while the operation keys above use "Driver". The member
        ''' and the reported literal copy that plural form.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Drivers_Disable_All")>
        Public DriversDisableAll As Object

        ''' <summary>
        ''' Same pattern as the browse-tag lists. Include and disable lists may both be given, and
        ''' an entry may appear in both. Duplicates are neither removed nor checked here.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Drivers_That_Start_With_Include_List")>
        Public DriversThatStartWithIncludeList As String()

        ''' <summary>
        ''' An item of "" inside this array is kept as an empty string. Items are neither trimmed
        ''' nor filtered here.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Drivers_That_Start_With_Disable_List")>
        Public DriversThatStartWithDisableList As String()

        ''' <summary>
        ''' Read permissions use five keys: a disable-all flag, exact-name include and disable
        ''' lists, and starts-with include and disable lists. Each is optional and independent. An
        ''' omitted list stays Nothing, which is different from an empty one.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Read_Tags_Disable_All")>
        Public ReadTagsDisableAll As Object

        ''' <summary>
        ''' Read_Tags_Include_List is the exact-name counterpart of
        ''' Read_Tags_That_Start_With_Include_List. Both are String(), and both can be set together.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Read_Tags_Include_List")>
        Public ReadTagsIncludeList As String()

        ''' <summary>
        ''' Items keep the order they were sent in, so ["B","A"] is reported as a String() with "B"
        ''' at index 0.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Read_Tags_Disable_List")>
        Public ReadTagsDisableList As String()

        ''' <summary>
        ''' Each prefix keeps the letter case it was sent with. No lower-casing or comparison of
        ''' entries happens in this class.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Read_Tags_That_Start_With_Include_List")>
        Public ReadTagsThatStartWithIncludeList As String()

        ''' <summary>
        ''' Read_Tags_That_Start_With_Disable_List closes the read set. The write set that follows
        ''' has the same five-key shape.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Read_Tags_That_Start_With_Disable_List")>
        Public ReadTagsThatStartWithDisableList As String()


        ''' <summary>
        ''' Write permissions mirror the read keys one for one. Keep the two sets aligned when
        ''' adding a key, together with the matching blocks in GetNamesAndValues.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Write_Tags_Disable_All")>
        Public WriteTagsDisableAll As Object

        ''' <summary>
        ''' Write_Tags_Include_List items stay strings, so ["10"] remains the String "10" and is not
        ''' turned into a number.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Write_Tags_Include_List")>
        Public WriteTagsIncludeList As String()

        ''' <summary>
        ''' Write_Tags_Disable_List holds the same position within the write set that
        ''' Read_Tags_Disable_List holds within the read set.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Write_Tags_Disable_List")>
        Public WriteTagsDisableList As String()

        ''' <summary>
        ''' The member drops the key's underscores like the rest, giving the reported name
        ''' WriteTagsThatStartWithIncludeList.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Write_Tags_That_Start_With_Include_List")>
        Public WriteTagsThatStartWithIncludeList As String()

        ''' <summary>
        ''' This is the last write key. The two tag-name flags that follow belong to neither the
        ''' read set nor the write set.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Write_Tags_That_Start_With_Disable_List")>
        Public WriteTagsThatStartWithDisableList As String()

        ''' <summary>
        ''' Get_Trend_Point_Tag_Names and Get_History_Tag_Names are Object flags. Their pairs come
        ''' just before the trend real-time pairs.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Trend_Point_Tag_Names")>
        Public GetTrendPointTagNames As Object

        ''' <summary>
        ''' Get_History_Tag_Names is separate from the Trend_History keys below, and setting it sets
        ''' none of them.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_History_Tag_Names")>
        Public GetHistoryTagNames As Object

        ''' <summary>
        ''' Trend access has only exact-name include and disable lists and a disable-all flag. There
        ''' are no starts-with lists, unlike read and write.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Trend_RealTime_Disable_All")>
        Public TrendRealTimeDisableAll As Object

        ''' <summary>
        ''' Trend_RealTime keys write RealTime as one word with a capital T. The members and
        ''' literals follow that spelling.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Trend_RealTime_Include_List")>
        Public TrendRealTimeIncludeList As String()

        ''' <summary>
        ''' An empty Trend_RealTime_Disable_List [] is still a non-Nothing zero-length array, so its
        ''' pair is emitted.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Trend_RealTime_Disable_List")>
        Public TrendRealTimeDisableList As String()

        ''' <summary>
        ''' Trend_History_Disable_All starts the history half, which has the same three keys as the
        ''' real-time half.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Trend_History_Disable_All")>
        Public TrendHistoryDisableAll As Object

        ''' <summary>
        ''' Trend_History_Include_List and Trend_History_Disable_List may name the same entry. Both
        ''' arrays are kept exactly as sent.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Trend_History_Include_List")>
        Public TrendHistoryIncludeList As String()

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Trend_History_Disable_List")>
        Public TrendHistoryDisableList As String()

        ''' <summary>
        ''' The data logging keys run from here to Load_Data_Logging_Configuration: a names key,
        ''' add, delete, set and get parameter, then save and load. That is seven keys.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Data_Logging_Group_Names")>
        Public GetDataLoggingGroupNames As Object

        ''' <summary>
        ''' Add_Data_Logging_Group holding a JSON object is kept as a JObject, in the same way as
        ''' the custom-object keys.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Data_Logging_Group")>
        Public AddDataLoggingGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Data_Logging_Group")>
        Public DeleteDataLoggingGroup As Object

        ''' <summary>
        ''' Set_Data_Logging_Parameter and Get_Data_Logging_Parameter use singular Parameter,
        ''' matching the tag and driver parameter keys.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Data_Logging_Parameter")>
        Public SetDataLoggingParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Data_Logging_Parameter")>
        Public GetDataLoggingParameter As Object

        ''' <summary>
        ''' Save and Load for data logging carry the Configuration suffix. Several later save and
        ''' load keys do not.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Data_Logging_Configuration")>
        Public SaveDataLoggingConfiguration As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Data_Logging_Configuration")>
        Public LoadDataLoggingConfiguration As Object

        ''' <summary>
        ''' The alarm operation keys from here to Edit_Alarm_Comments are Object flags. They are
        ''' reported before any alarm priority pair.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Alarm_Group_Names")>
        Public GetAlarmGroupNames As Object

        ''' <summary>
        ''' Add_Alarms_Programmatically uses plural Alarms, unlike Add_Alarm_Comments. Each literal
        ''' in GetNamesAndValues copies its own spelling.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Alarms_Programmatically")>
        Public AddAlarmsProgrammatically As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Alarms")>
        Public DeleteAlarms As Object

        ''' <summary>
        ''' Add_Alarm_Comments and Edit_Alarm_Comments are separate keys, and neither implies the
        ''' other here.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Alarm_Comments")>
        Public AddAlarmComments As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Edit_Alarm_Comments")>
        Public EditAlarmComments As Object

        ''' <summary>
        ''' Min and max priorities arrive as boxed Int64 when sent as JSON integers, e.g. 500
        ''' becomes CLng(500), not an Integer. Each is stored and listed on its own. Nothing in this
        ''' class compares min with max or limits their range, so a min above the max is passed on
        ''' unchanged.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_Ack_Min_Priority")>
        Public AlarmAckMinPriority As Object

        ''' <summary>
        ''' A JSON 2000 arrives as CLng(2000), but 99.5 arrives as a Double. Code reading either
        ''' priority cannot assume a single numeric type.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_Ack_Max_Priority")>
        Public AlarmAckMaxPriority As Object

        ''' <summary>
        ''' Acknowledge, real-time and history alarm access each use the same five keys: min
        ''' priority, max priority, a disable-all flag, and group include and disable lists.
        ''' Renaming one of these members means changing its literal in GetNamesAndValues too.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_Ack_Groups_Disable_All")>
        Public AlarmAckGroupsDisableAll As Object

        ''' <summary>
        ''' Group names are kept exactly as sent, and that includes repeats: ["G1","G1"] stays a
        ''' two-element array.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_Ack_Groups_Include_List")>
        Public AlarmAckGroupsIncludeList As String()

        ''' <summary>
        ''' Alarm_Ack_Groups_Disable_List is independent of the include list above, so both, either
        ''' or neither may be present.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_Ack_Groups_Disable_List")>
        Public AlarmAckGroupsDisableList As String()

        ''' <summary>
        ''' Alarm_RealTime_Min_Priority starts the real-time alarm set, which has the same five-key
        ''' shape as the acknowledge set above.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_RealTime_Min_Priority")>
        Public AlarmRealTimeMinPriority As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_RealTime_Max_Priority")>
        Public AlarmRealTimeMaxPriority As Object

        ''' <summary>
        ''' Alarm_RealTime_Groups_Disable_All takes any JSON type, so "Yes", 1 and true all pass
        ''' through as different boxed types.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_RealTime_Groups_Disable_All")>
        Public AlarmRealTimeGroupsDisableAll As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_RealTime_Groups_Include_List")>
        Public AlarmRealTimeGroupsIncludeList As String()

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_RealTime_Groups_Disable_List")>
        Public AlarmRealTimeGroupsDisableList As String()

        ''' <summary>
        ''' Alarm_History_Min_Priority starts the history set. A JSON integer too large for Int64
        ''' arrives as a BigInteger instead of a Long.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_History_Min_Priority")>
        Public AlarmHistoryMinPriority As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_History_Max_Priority")>
        Public AlarmHistoryMaxPriority As Object

        ''' <summary>
        ''' Alarm_History_Groups_Disable_All is the third disable-all flag in the alarm sets. Each
        ''' flag is stored and reported on its own.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_History_Groups_Disable_All")>
        Public AlarmHistoryGroupsDisableAll As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_History_Groups_Include_List")>
        Public AlarmHistoryGroupsIncludeList As String()

        ''' <summary>
        ''' Alarm_History_Groups_Disable_List is the last alarm access key. The alarm logging keys
        ''' follow.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Alarm_History_Groups_Disable_List")>
        Public AlarmHistoryGroupsDisableList As String()
        ''' <summary>
        ''' The alarm logging keys mirror the seven-key data logging set in shape and order, from
        ''' group names through Load_Alarm_Logging_Configuration.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Alarm_Logging_Group_Names")>
        Public GetAlarmLoggingGroupNames As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Alarm_Logging_Group")>
        Public AddAlarmLoggingGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Alarm_Logging_Group")>
        Public DeleteAlarmLoggingGroup As Object

        ''' <summary>
        ''' Set_Alarm_Logging_Parameter and its Get counterpart are singular Parameter, as in the
        ''' data logging set.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Alarm_Logging_Parameter")>
        Public SetAlarmLoggingParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Alarm_Logging_Parameter")>
        Public GetAlarmLoggingParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Alarm_Logging_Configuration")>
        Public SaveAlarmLoggingConfiguration As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Alarm_Logging_Configuration")>
        Public LoadAlarmLoggingConfiguration As Object

        ''' <summary>
        ''' The alarm notification keys repeat the same seven-key shape as alarm logging.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Alarm_Notification_Group_Names")>
        Public GetAlarmNotificationGroupNames As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Alarm_Notification_Group")>
        Public AddAlarmNotificationGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Alarm_Notification_Group")>
        Public DeleteAlarmNotificationGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Alarm_Notification_Parameter")>
        Public SetAlarmNotificationParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Alarm_Notification_Parameter")>
        Public GetAlarmNotificationParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Alarm_Notification_Configuration")>
        Public SaveAlarmNotificationConfiguration As Object

        ''' <summary>
        ''' Load_Alarm_Notification_Configuration ends the alarm notification set.
        ''' Dashboard_Access_Level stands alone after it.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Alarm_Notification_Configuration")>
        Public LoadAlarmNotificationConfiguration As Object

        ''' <summary>
        ''' Object-typed like the flags. A number arrives as Int64 and a string as String. No range
        ''' or allowed set is applied here.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Dashboard_Access_Level")>
        Public DashboardAccessLevel As Object

        ''' <summary>
        ''' The report keys follow the seven-key shape: names, add, delete, set and get parameter,
        ''' then save and load configuration.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Report_Names")>
        Public GetReportNames As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Report")>
        Public AddReport As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Report")>
        Public DeleteReport As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Report_Parameter")>
        Public SetReportParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Report_Parameter")>
        Public GetReportParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Report_Configuration")>
        Public SaveReportConfiguration As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Report_Configuration")>
        Public LoadReportConfiguration As Object

        ''' <summary>
        ''' Only five recipe keys are here. Recipe save and load are declared further down, after
        ''' the data route set.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Recipe_Names")>
        Public GetRecipeNames As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Recipe")>
        Public AddRecipe As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Recipe")>
        Public DeleteRecipe As Object

        ''' <summary>
        ''' Set_Recipe_Parameter and Get_Recipe_Parameter are the last recipe keys before the data
        ''' route declarations.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Recipe_Parameter")>
        Public SetRecipeParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Recipe_Parameter")>
        Public GetRecipeParameter As Object

        ''' <summary>
        ''' The data route keys follow the seven-key shape. Their pairs are reported after the
        ''' recipe save and load pair.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Data_Route_Group_Names")>
        Public GetDataRouteGroupNames As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Data_Route_Group")>
        Public AddDataRouteGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Data_Route_Group")>
        Public DeleteDataRouteGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Data_Route_Parameter")>
        Public SetDataRouteParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Data_Route_Parameter")>
        Public GetDataRouteParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Data_Route_Configuration")>
        Public SaveDataRouteConfiguration As Object

        ''' <summary>
        ''' Load_Data_Route_Configuration is the last data route key, both as declared and in the
        ''' output.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Data_Route_Configuration")>
        Public LoadDataRouteConfiguration As Object


        ''' <summary>
        ''' Declared after the data route members, but GetNamesAndValues reports this pair straight
        ''' after GetRecipeParameter. Output order follows the If blocks, not the declarations.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Recipe_Configuration")>
        Public SaveRecipeConfiguration As Object

        ''' <summary>
        ''' When the neighbouring fields are set, Load_Recipe_Configuration's pair sits after
        ''' SaveRecipeConfiguration's pair and before GetDataRouteGroupNames's pair.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Recipe_Configuration")>
        Public LoadRecipeConfiguration As Object

        ''' <summary>
        ''' The UDP keys mix plural Addresses for Get with singular Address for Add and Delete, and
        ''' use plural Parameters for Set and Get. The members copy each spelling.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_UDP_Broadcast_IP_Addresses")>
        Public GetUDPBroadcastIPAddresses As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_UDP_Broadcast_IP_Address")>
        Public AddUDPBroadcastIPAddress As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_UDP_Broadcast_IP_Address")>
        Public DeleteUDPBroadcastIPAddress As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_UDP_Broadcast_Parameters")>
        Public SetUDPBroadcastParameters As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_UDP_Broadcast_Parameters")>
        Public GetUDPBroadcastParameters As Object

        ''' <summary>
        ''' Save_UDP_Broadcast and Load_UDP_Broadcast have no Configuration suffix, unlike most
        ''' earlier save and load keys.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_UDP_Broadcast")>
        Public SaveUDPBroadcast As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_UDP_Broadcast")>
        Public LoadUDPBroadcast As Object

        ''' <summary>
        ''' There are six remote host keys: add, delete, set, get, save and load, all ending in
        ''' Host_Servers.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Remote_SCADA_Host_Servers")>
        Public AddRemoteSCADAHostServers As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Delete_Remote_SCADA_Host_Servers")>
        Public DeleteRemoteSCADAHostServers As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Remote_SCADA_Host_Servers")>
        Public SetRemoteSCADAHostServers As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Remote_SCADA_Host_Servers")>
        Public GetRemoteSCADAHostServers As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Remote_SCADA_Host_Servers")>
        Public SaveRemoteSCADAHostServers As Object

        ''' <summary>
        ''' Load_Remote_SCADA_Host_Servers closes the remote host set. The security keys follow.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Remote_SCADA_Host_Servers")>
        Public LoadRemoteSCADAHostServers As Object


        ''' <summary>
        ''' The security keys run to Load_Security. There are five group keys, then five user keys,
        ''' then save and load.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Security_Group_Names")>
        Public GetSecurityGroupNames As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_Security_Group")>
        Public AddSecurityGroup As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Remove_Security_Group")>
        Public RemoveSecurityGroup As Object

        ''' <summary>
        ''' Set_Security_Parameter and Get_Security_Parameter use singular Parameter, as do the two
        ''' user parameter keys.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Security_Parameter")>
        Public SetSecurityParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Security_Parameter")>
        Public GetSecurityParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Security_User_Names")>
        Public GetSecurityUserNames As Object

        ''' <summary>
        ''' Add_User has no Security word in its key or member, unlike the group keys and
        ''' Get_Security_User_Names.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Add_User")>
        Public AddUser As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Remove_User")>
        Public RemoveUser As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_User_Parameter")>
        Public SetUserParameter As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_User_Parameter")>
        Public GetUserParameter As Object

        ''' <summary>
        ''' Save_Security and Load_Security have no Configuration suffix, like the UDP and remote
        ''' host save and load keys.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Security")>
        Public SaveSecurity As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Security")>
        Public LoadSecurity As Object

        ''' <summary>
        ''' The four option keys are set, get, save and load, and they are the last fields declared.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Set_Options")>
        Public SetOptions As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Get_Options")>
        Public GetOptions As Object

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Save_Options")>
        Public SaveOptions As Object

        ''' <summary>
        ''' Load_Options is the last declared field, and its pair is the last one GetNamesAndValues
        ''' can emit.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, PropertyName:="Load_Options")>
        Public LoadOptions As Object


        ''' <summary>
        ''' Lists only the members that hold a value, as two matched arrays of names and values. A
        ''' member counts as given when it is not Nothing. A JSON false, 0, "" or empty array is
        ''' therefore listed, while a missing key or an explicit JSON null is skipped, because
        ''' NullValueHandling.Ignore leaves the field at Nothing. The names are the member names
        ''' written as literals here, such as "EnableAll", not the JSON keys such as "Enable_All".
        ''' Friend, so only code in this assembly can call it.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            ' Each block below adds to both lists together. That keeps Names(i) describing
            ' Values(i). Adding to one list without the other would shift every later pair out of
            ' step.
            Dim Names As New List(Of String), Values As New List(Of Object)
            ' Name is checked like any other member. A group with no name but some permissions
            ' still yields pairs, and Name is then simply missing from the arrays.
            If Name IsNot Nothing Then
                ' Name is tested first, so when it is set it always sits at index 0 of both
                ' arrays. Both lists are created on each call, so separate calls return separate
                ' outer arrays.
                Names.Add("Name")
                ' Values is a List(Of Object), so the String is stored as an Object reference.
                ' Callers get it back as Object and must cast it to String.
                Values.Add(Name)
            End If
            ' A JSON false is a boxed Boolean, not Nothing, so Enable_All:false is listed just
            ' like true. Only an absent or null key is left out.
            If EnableAll IsNot Nothing Then
                ' When Name is absent, this pair moves to index 0. Each index depends on which
                ' earlier fields were set, so no member has a fixed slot.
                Names.Add("EnableAll")
                Values.Add(EnableAll)
            End If
            ' Example: with only Enable_All:true and Start_Runtime:false set, the names are
            ' {"EnableAll","StartRuntime"} and the values are {True, False}, so StartRuntime is at
            ' index 1.
            If StartRuntime IsNot Nothing Then
                Names.Add("StartRuntime")
                Values.Add(StartRuntime)
            End If
            ' IsNot Nothing only compares the reference, so it works on whatever boxed type the
            ' Object field holds. The value is never converted or inspected.
            If StopRuntime IsNot Nothing Then
                Names.Add("StopRuntime")
                Values.Add(StopRuntime)
            End If
            If GetSystemStatus IsNot Nothing Then
                Names.Add("GetSystemStatus")
                Values.Add(GetSystemStatus)
            End If
            ' The name pushed here is a literal. Changing the JSON key in the attribute leaves the
            ' reported name "BrowseOPCServers" untouched.
            If BrowseOPCServers IsNot Nothing Then
                Names.Add("BrowseOPCServers")
                Values.Add(BrowseOPCServers)
            End If
            If GetNetworkNodeNames IsNot Nothing Then
                Names.Add("GetNetworkNodeNames")
                Values.Add(GetNetworkNodeNames)
            End If
            ' When KillLicense holds a JObject or JArray from nested JSON, that token itself is
            ' added. Nested values are not flattened.
            If KillLicense IsNot Nothing Then
                Names.Add("KillLicense")
                Values.Add(KillLicense)
            End If
            ' Both adds sit inside the same If, so a pair is always added as a unit and the two
            ' lists grow together.
            If UpdateOASVersion IsNot Nothing Then
                Names.Add("UpdateOASVersion")
                Values.Add(UpdateOASVersion)
            End If
            If GetCustomObjectNames IsNot Nothing Then
                Names.Add("GetCustomObjectNames")
                Values.Add(GetCustomObjectNames)
            End If
            If SetCustomObject IsNot Nothing Then
                Names.Add("SetCustomObject")
                Values.Add(SetCustomObject)
            End If
            ' GetCustomObject and GetCustomObjectNames report distinct literals. Only an exact
            ' comparison tells them apart in the names array.
            If GetCustomObject IsNot Nothing Then
                Names.Add("GetCustomObject")
                Values.Add(GetCustomObject)
            End If
            If DeleteCustomObject IsNot Nothing Then
                Names.Add("DeleteCustomObject")
                Values.Add(DeleteCustomObject)
            End If
            ' ClearCustomObjects is the last custom-object pair. The tag-group pairs follow from
            ' the next block.
            If ClearCustomObjects IsNot Nothing Then
                Names.Add("ClearCustomObjects")
                Values.Add(ClearCustomObjects)
            End If
            If AddTagGroup IsNot Nothing Then
                Names.Add("AddTagGroup")
                Values.Add(AddTagGroup)
            End If
            If DeleteTagGroup IsNot Nothing Then
                Names.Add("DeleteTagGroup")
                Values.Add(DeleteTagGroup)
            End If
            ' A RenameTagGroup value such as a boxed Double 1.5 is added as it is, with no
            ' rounding or type change.
            If RenameTagGroup IsNot Nothing Then
                Names.Add("RenameTagGroup")
                Values.Add(RenameTagGroup)
            End If
            If AddTag IsNot Nothing Then
                Names.Add("AddTag")
                Values.Add(AddTag)
            End If
            If DeleteTag IsNot Nothing Then
                Names.Add("DeleteTag")
                Values.Add(DeleteTag)
            End If
            ' DeleteTag and DeleteAllTags are tested separately, so both pairs appear when both
            ' keys were sent.
            If DeleteAllTags IsNot Nothing Then
                Names.Add("DeleteAllTags")
                Values.Add(DeleteAllTags)
            End If
            If GetTagGroupNames IsNot Nothing Then
                Names.Add("GetTagGroupNames")
                Values.Add(GetTagGroupNames)
            End If
            If GetTagNames IsNot Nothing Then
                Names.Add("GetTagNames")
                Values.Add(GetTagNames)
            End If
            ' Only presence is tested here. SetTagParameter is added even when GetTagParameter is
            ' absent, and the other way round.
            If SetTagParameter IsNot Nothing Then
                Names.Add("SetTagParameter")
                Values.Add(SetTagParameter)
            End If
            If GetTagParameter IsNot Nothing Then
                Names.Add("GetTagParameter")
                Values.Add(GetTagParameter)
            End If
            If SaveTagConfiguration IsNot Nothing Then
                Names.Add("SaveTagConfiguration")
                Values.Add(SaveTagConfiguration)
            End If
            If LoadTagConfiguration IsNot Nothing Then
                Names.Add("LoadTagConfiguration")
                Values.Add(LoadTagConfiguration)
            End If
            ' BrowseTagsDisableAll is an Object field. If a JSON array was sent for it, the value
            ' added is a JArray, not a String().
            If BrowseTagsDisableAll IsNot Nothing Then
                Names.Add("BrowseTagsDisableAll")
                Values.Add(BrowseTagsDisableAll)
            End If
            ' An empty String() still passes the IsNot Nothing test, so
            ' "Browse_Tags_That_Start_With_Include_List": [] is reported as a zero-length array.
            ' It is not dropped the way a missing key is.
            If BrowseTagsThatStartWithIncludeList IsNot Nothing Then
                Names.Add("BrowseTagsThatStartWithIncludeList")
                ' The array instance itself is added, not a copy. ToArray later copies the list,
                ' not the arrays inside it, so a caller changing an element of a returned String()
                ' also changes this field.
                Values.Add(BrowseTagsThatStartWithIncludeList)
            End If
            ' The disable list is checked on its own. An include list sent without a disable list
            ' yields only the include pair.
            If BrowseTagsThatStartWithDisableList IsNot Nothing Then
                Names.Add("BrowseTagsThatStartWithDisableList")
                Values.Add(BrowseTagsThatStartWithDisableList)
            End If
            ' The driver pairs begin here and keep the declaration order of the driver members.
            If AddDriver IsNot Nothing Then
                Names.Add("AddDriver")
                Values.Add(AddDriver)
            End If
            If DeleteDriver IsNot Nothing Then
                Names.Add("DeleteDriver")
                Values.Add(DeleteDriver)
            End If
            If GetDriverNames IsNot Nothing Then
                Names.Add("GetDriverNames")
                Values.Add(GetDriverNames)
            End If
            If SetDriverParameter IsNot Nothing Then
                Names.Add("SetDriverParameter")
                Values.Add(SetDriverParameter)
            End If
            If GetDriverParameter IsNot Nothing Then
                Names.Add("GetDriverParameter")
                Values.Add(GetDriverParameter)
            End If
            ' DriversDisableAll is reported before both driver starts-with lists, in the same way
            ' BrowseTagsDisableAll precedes the browse lists.
            If DriversDisableAll IsNot Nothing Then
                Names.Add("DriversDisableAll")
                Values.Add(DriversDisableAll)
            End If
            ' A JSON array ["Drv"] here is added as a one-element String() whose item is "Drv".
            ' The items are neither counted nor checked.
            If DriversThatStartWithIncludeList IsNot Nothing Then
                Names.Add("DriversThatStartWithIncludeList")
                Values.Add(DriversThatStartWithIncludeList)
            End If
            If DriversThatStartWithDisableList IsNot Nothing Then
                Names.Add("DriversThatStartWithDisableList")
                Values.Add(DriversThatStartWithDisableList)
            End If
            ' Read-tag entries are emitted in declaration order: disable-all, include, disable,
            ' then the starts-with include and disable lists.
            If ReadTagsDisableAll IsNot Nothing Then
                Names.Add("ReadTagsDisableAll")
                Values.Add(ReadTagsDisableAll)
            End If
            ' ReadTagsIncludeList given as ["T1","T2"] is added as a two-element String(). The
            ' method does not join, sort or validate the items.
            If ReadTagsIncludeList IsNot Nothing Then
                Names.Add("ReadTagsIncludeList")
                Values.Add(ReadTagsIncludeList)
            End If
            If ReadTagsDisableList IsNot Nothing Then
                Names.Add("ReadTagsDisableList")
                Values.Add(ReadTagsDisableList)
            End If
            ' The starts-with lists are tested after the exact-name lists, so their pairs always
            ' follow the exact-name pairs within the read set.
            If ReadTagsThatStartWithIncludeList IsNot Nothing Then
                Names.Add("ReadTagsThatStartWithIncludeList")
                Values.Add(ReadTagsThatStartWithIncludeList)
            End If
            If ReadTagsThatStartWithDisableList IsNot Nothing Then
                Names.Add("ReadTagsThatStartWithDisableList")
                Values.Add(ReadTagsThatStartWithDisableList)
            End If
            ' Write-tag entries keep the same order as the read-tag entries above. Code that walks
            ' both sets side by side can rely on matching positions within each set.
            If WriteTagsDisableAll IsNot Nothing Then
                ' Example: with only Read_Tags_Disable_All and Write_Tags_Disable_All set, those
                ' pairs sit at index 0 and index 1, read before write.
                Names.Add("WriteTagsDisableAll")
                Values.Add(WriteTagsDisableAll)
            End If
            If WriteTagsIncludeList IsNot Nothing Then
                Names.Add("WriteTagsIncludeList")
                Values.Add(WriteTagsIncludeList)
            End If
            If WriteTagsDisableList IsNot Nothing Then
                Names.Add("WriteTagsDisableList")
                Values.Add(WriteTagsDisableList)
            End If
            If WriteTagsThatStartWithIncludeList IsNot Nothing Then
                Names.Add("WriteTagsThatStartWithIncludeList")
                Values.Add(WriteTagsThatStartWithIncludeList)
            End If
            If WriteTagsThatStartWithDisableList IsNot Nothing Then
                Names.Add("WriteTagsThatStartWithDisableList")
                Values.Add(WriteTagsThatStartWithDisableList)
            End If
            ' The two tag-name flags sit between the write-tag pairs and the trend pairs in the
            ' output.
            If GetTrendPointTagNames IsNot Nothing Then
                Names.Add("GetTrendPointTagNames")
                Values.Add(GetTrendPointTagNames)
            End If
            If GetHistoryTagNames IsNot Nothing Then
                Names.Add("GetHistoryTagNames")
                Values.Add(GetHistoryTagNames)
            End If
            ' The trend real-time pairs precede the trend history pairs, matching the declaration
            ' order.
            If TrendRealTimeDisableAll IsNot Nothing Then
                Names.Add("TrendRealTimeDisableAll")
                Values.Add(TrendRealTimeDisableAll)
            End If
            If TrendRealTimeIncludeList IsNot Nothing Then
                Names.Add("TrendRealTimeIncludeList")
                Values.Add(TrendRealTimeIncludeList)
            End If
            If TrendRealTimeDisableList IsNot Nothing Then
                Names.Add("TrendRealTimeDisableList")
                Values.Add(TrendRealTimeDisableList)
            End If
            If TrendHistoryDisableAll IsNot Nothing Then
                Names.Add("TrendHistoryDisableAll")
                Values.Add(TrendHistoryDisableAll)
            End If
            If TrendHistoryIncludeList IsNot Nothing Then
                Names.Add("TrendHistoryIncludeList")
                Values.Add(TrendHistoryIncludeList)
            End If
            If TrendHistoryDisableList IsNot Nothing Then
                Names.Add("TrendHistoryDisableList")
                Values.Add(TrendHistoryDisableList)
            End If
            ' Up to seven data logging pairs follow, in declaration order.
            If GetDataLoggingGroupNames IsNot Nothing Then
                Names.Add("GetDataLoggingGroupNames")
                Values.Add(GetDataLoggingGroupNames)
            End If
            If AddDataLoggingGroup IsNot Nothing Then
                Names.Add("AddDataLoggingGroup")
                Values.Add(AddDataLoggingGroup)
            End If
            If DeleteDataLoggingGroup IsNot Nothing Then
                Names.Add("DeleteDataLoggingGroup")
                Values.Add(DeleteDataLoggingGroup)
            End If
            If SetDataLoggingParameter IsNot Nothing Then
                Names.Add("SetDataLoggingParameter")
                Values.Add(SetDataLoggingParameter)
            End If
            If GetDataLoggingParameter IsNot Nothing Then
                Names.Add("GetDataLoggingParameter")
                Values.Add(GetDataLoggingParameter)
            End If
            If SaveDataLoggingConfiguration IsNot Nothing Then
                Names.Add("SaveDataLoggingConfiguration")
                Values.Add(SaveDataLoggingConfiguration)
            End If
            If LoadDataLoggingConfiguration IsNot Nothing Then
                Names.Add("LoadDataLoggingConfiguration")
                Values.Add(LoadDataLoggingConfiguration)
            End If
            ' The alarm operation pairs start here and all come before the first priority pair.
            If GetAlarmGroupNames IsNot Nothing Then
                Names.Add("GetAlarmGroupNames")
                Values.Add(GetAlarmGroupNames)
            End If
            If AddAlarmsProgrammatically IsNot Nothing Then
                Names.Add("AddAlarmsProgrammatically")
                Values.Add(AddAlarmsProgrammatically)
            End If
            If DeleteAlarms IsNot Nothing Then
                Names.Add("DeleteAlarms")
                Values.Add(DeleteAlarms)
            End If
            If AddAlarmComments IsNot Nothing Then
                Names.Add("AddAlarmComments")
                Values.Add(AddAlarmComments)
            End If
            If EditAlarmComments IsNot Nothing Then
                Names.Add("EditAlarmComments")
                Values.Add(EditAlarmComments)
            End If
            ' Each alarm min and max pair is emitted before its group entries, so priorities
            ' always come first within the ack, real-time and history sets.
            If AlarmAckMinPriority IsNot Nothing Then
                ' Example: Alarm_Ack_Min_Priority:100 and Alarm_Ack_Max_Priority:900 give
                ' ("AlarmAckMinPriority", 100L) then ("AlarmAckMaxPriority", 900L). They are next
                ' to each other because their blocks are next to each other.
                Names.Add("AlarmAckMinPriority")
                Values.Add(AlarmAckMinPriority)
            End If
            If AlarmAckMaxPriority IsNot Nothing Then
                Names.Add("AlarmAckMaxPriority")
                Values.Add(AlarmAckMaxPriority)
            End If
            If AlarmAckGroupsDisableAll IsNot Nothing Then
                Names.Add("AlarmAckGroupsDisableAll")
                Values.Add(AlarmAckGroupsDisableAll)
            End If
            If AlarmAckGroupsIncludeList IsNot Nothing Then
                Names.Add("AlarmAckGroupsIncludeList")
                Values.Add(AlarmAckGroupsIncludeList)
            End If
            If AlarmAckGroupsDisableList IsNot Nothing Then
                Names.Add("AlarmAckGroupsDisableList")
                Values.Add(AlarmAckGroupsDisableList)
            End If
            ' The real-time set starts only after all five acknowledge blocks, so a real-time
            ' entry never falls between acknowledge entries.
            If AlarmRealTimeMinPriority IsNot Nothing Then
                Names.Add("AlarmRealTimeMinPriority")
                Values.Add(AlarmRealTimeMinPriority)
            End If
            If AlarmRealTimeMaxPriority IsNot Nothing Then
                Names.Add("AlarmRealTimeMaxPriority")
                Values.Add(AlarmRealTimeMaxPriority)
            End If
            If AlarmRealTimeGroupsDisableAll IsNot Nothing Then
                Names.Add("AlarmRealTimeGroupsDisableAll")
                Values.Add(AlarmRealTimeGroupsDisableAll)
            End If
            If AlarmRealTimeGroupsIncludeList IsNot Nothing Then
                Names.Add("AlarmRealTimeGroupsIncludeList")
                Values.Add(AlarmRealTimeGroupsIncludeList)
            End If
            If AlarmRealTimeGroupsDisableList IsNot Nothing Then
                Names.Add("AlarmRealTimeGroupsDisableList")
                Values.Add(AlarmRealTimeGroupsDisableList)
            End If
            ' An oversized JSON integer stored as a BigInteger is added as it is, like any other
            ' boxed number.
            If AlarmHistoryMinPriority IsNot Nothing Then
                Names.Add("AlarmHistoryMinPriority")
                Values.Add(AlarmHistoryMinPriority)
            End If
            If AlarmHistoryMaxPriority IsNot Nothing Then
                Names.Add("AlarmHistoryMaxPriority")
                Values.Add(AlarmHistoryMaxPriority)
            End If
            If AlarmHistoryGroupsDisableAll IsNot Nothing Then
                Names.Add("AlarmHistoryGroupsDisableAll")
                Values.Add(AlarmHistoryGroupsDisableAll)
            End If
            If AlarmHistoryGroupsIncludeList IsNot Nothing Then
                Names.Add("AlarmHistoryGroupsIncludeList")
                Values.Add(AlarmHistoryGroupsIncludeList)
            End If
            If AlarmHistoryGroupsDisableList IsNot Nothing Then
                Names.Add("AlarmHistoryGroupsDisableList")
                Values.Add(AlarmHistoryGroupsDisableList)
            End If
            ' The alarm logging pairs follow all three alarm access sets.
            If GetAlarmLoggingGroupNames IsNot Nothing Then
                Names.Add("GetAlarmLoggingGroupNames")
                Values.Add(GetAlarmLoggingGroupNames)
            End If
            If AddAlarmLoggingGroup IsNot Nothing Then
                Names.Add("AddAlarmLoggingGroup")
                Values.Add(AddAlarmLoggingGroup)
            End If
            If DeleteAlarmLoggingGroup IsNot Nothing Then
                Names.Add("DeleteAlarmLoggingGroup")
                Values.Add(DeleteAlarmLoggingGroup)
            End If
            If SetAlarmLoggingParameter IsNot Nothing Then
                Names.Add("SetAlarmLoggingParameter")
                Values.Add(SetAlarmLoggingParameter)
            End If
            If GetAlarmLoggingParameter IsNot Nothing Then
                Names.Add("GetAlarmLoggingParameter")
                Values.Add(GetAlarmLoggingParameter)
            End If
            If SaveAlarmLoggingConfiguration IsNot Nothing Then
                Names.Add("SaveAlarmLoggingConfiguration")
                Values.Add(SaveAlarmLoggingConfiguration)
            End If
            If LoadAlarmLoggingConfiguration IsNot Nothing Then
                Names.Add("LoadAlarmLoggingConfiguration")
                Values.Add(LoadAlarmLoggingConfiguration)
            End If
            ' The alarm notification pairs follow the alarm logging pairs in the same seven-step
            ' order.
            If GetAlarmNotificationGroupNames IsNot Nothing Then
                Names.Add("GetAlarmNotificationGroupNames")
                Values.Add(GetAlarmNotificationGroupNames)
            End If
            If AddAlarmNotificationGroup IsNot Nothing Then
                Names.Add("AddAlarmNotificationGroup")
                Values.Add(AddAlarmNotificationGroup)
            End If
            If DeleteAlarmNotificationGroup IsNot Nothing Then
                Names.Add("DeleteAlarmNotificationGroup")
                Values.Add(DeleteAlarmNotificationGroup)
            End If
            If SetAlarmNotificationParameter IsNot Nothing Then
                Names.Add("SetAlarmNotificationParameter")
                Values.Add(SetAlarmNotificationParameter)
            End If
            If GetAlarmNotificationParameter IsNot Nothing Then
                Names.Add("GetAlarmNotificationParameter")
                Values.Add(GetAlarmNotificationParameter)
            End If
            If SaveAlarmNotificationConfiguration IsNot Nothing Then
                Names.Add("SaveAlarmNotificationConfiguration")
                Values.Add(SaveAlarmNotificationConfiguration)
            End If
            If LoadAlarmNotificationConfiguration IsNot Nothing Then
                Names.Add("LoadAlarmNotificationConfiguration")
                Values.Add(LoadAlarmNotificationConfiguration)
            End If
            ' DashboardAccessLevel sits alone between the alarm notification pairs and the report
            ' pairs. A String or Long value is added without conversion.
            If DashboardAccessLevel IsNot Nothing Then
                Names.Add("DashboardAccessLevel")
                Values.Add(DashboardAccessLevel)
            End If
            ' Up to seven report pairs come next, in declaration order.
            If GetReportNames IsNot Nothing Then
                Names.Add("GetReportNames")
                Values.Add(GetReportNames)
            End If
            If AddReport IsNot Nothing Then
                Names.Add("AddReport")
                Values.Add(AddReport)
            End If
            If DeleteReport IsNot Nothing Then
                Names.Add("DeleteReport")
                Values.Add(DeleteReport)
            End If
            If SetReportParameter IsNot Nothing Then
                Names.Add("SetReportParameter")
                Values.Add(SetReportParameter)
            End If
            If GetReportParameter IsNot Nothing Then
                Names.Add("GetReportParameter")
                Values.Add(GetReportParameter)
            End If
            If SaveReportConfiguration IsNot Nothing Then
                Names.Add("SaveReportConfiguration")
                Values.Add(SaveReportConfiguration)
            End If
            If LoadReportConfiguration IsNot Nothing Then
                Names.Add("LoadReportConfiguration")
                Values.Add(LoadReportConfiguration)
            End If
            ' The recipe pairs start here. The five parameter-level entries come first, followed
            ' directly by save and load below.
            If GetRecipeNames IsNot Nothing Then
                Names.Add("GetRecipeNames")
                Values.Add(GetRecipeNames)
            End If
            If AddRecipe IsNot Nothing Then
                Names.Add("AddRecipe")
                Values.Add(AddRecipe)
            End If
            If DeleteRecipe IsNot Nothing Then
                Names.Add("DeleteRecipe")
                Values.Add(DeleteRecipe)
            End If
            If SetRecipeParameter IsNot Nothing Then
                Names.Add("SetRecipeParameter")
                Values.Add(SetRecipeParameter)
            End If
            If GetRecipeParameter IsNot Nothing Then
                Names.Add("GetRecipeParameter")
                Values.Add(GetRecipeParameter)
            End If
            ' Recipe save and load are listed here, next to the other recipe entries. That puts
            ' them before the data route entries, which differs from the declaration order.
            ' Callers that read the result should match by name, not by position against the field
            ' list.
            If SaveRecipeConfiguration IsNot Nothing Then
                ' Example: with Get_Recipe_Parameter, Save_Recipe_Configuration and
                ' Get_Data_Route_Group_Names set, the names come out as GetRecipeParameter,
                ' SaveRecipeConfiguration, GetDataRouteGroupNames.
                Names.Add("SaveRecipeConfiguration")
                Values.Add(SaveRecipeConfiguration)
            End If
            If LoadRecipeConfiguration IsNot Nothing Then
                Names.Add("LoadRecipeConfiguration")
                Values.Add(LoadRecipeConfiguration)
            End If

            ' The data route pairs follow the recipe save and load pair and keep their declaration
            ' order among themselves.
            If GetDataRouteGroupNames IsNot Nothing Then
                Names.Add("GetDataRouteGroupNames")
                Values.Add(GetDataRouteGroupNames)
            End If
            If AddDataRouteGroup IsNot Nothing Then
                Names.Add("AddDataRouteGroup")
                Values.Add(AddDataRouteGroup)
            End If
            If DeleteDataRouteGroup IsNot Nothing Then
                Names.Add("DeleteDataRouteGroup")
                Values.Add(DeleteDataRouteGroup)
            End If
            If SetDataRouteParameter IsNot Nothing Then
                Names.Add("SetDataRouteParameter")
                Values.Add(SetDataRouteParameter)
            End If
            If GetDataRouteParameter IsNot Nothing Then
                Names.Add("GetDataRouteParameter")
                Values.Add(GetDataRouteParameter)
            End If
            If SaveDataRouteConfiguration IsNot Nothing Then
                Names.Add("SaveDataRouteConfiguration")
                Values.Add(SaveDataRouteConfiguration)
            End If
            If LoadDataRouteConfiguration IsNot Nothing Then
                Names.Add("LoadDataRouteConfiguration")
                Values.Add(LoadDataRouteConfiguration)
            End If

            ' UDP broadcast entries are grouped in declaration order. The blank lines between
            ' groups carry no meaning.
            If GetUDPBroadcastIPAddresses IsNot Nothing Then
                ' GetUDPBroadcastIPAddresses is reported with the plural literal. The add and
                ' delete literals below are singular.
                Names.Add("GetUDPBroadcastIPAddresses")
                Values.Add(GetUDPBroadcastIPAddresses)
            End If
            If AddUDPBroadcastIPAddress IsNot Nothing Then
                Names.Add("AddUDPBroadcastIPAddress")
                Values.Add(AddUDPBroadcastIPAddress)
            End If
            If DeleteUDPBroadcastIPAddress IsNot Nothing Then
                Names.Add("DeleteUDPBroadcastIPAddress")
                Values.Add(DeleteUDPBroadcastIPAddress)
            End If
            If SetUDPBroadcastParameters IsNot Nothing Then
                Names.Add("SetUDPBroadcastParameters")
                Values.Add(SetUDPBroadcastParameters)
            End If
            If GetUDPBroadcastParameters IsNot Nothing Then
                Names.Add("GetUDPBroadcastParameters")
                Values.Add(GetUDPBroadcastParameters)
            End If
            ' SaveUDPBroadcast and LoadUDPBroadcast close the UDP set, and the remote host pairs
            ' come next.
            If SaveUDPBroadcast IsNot Nothing Then
                Names.Add("SaveUDPBroadcast")
                Values.Add(SaveUDPBroadcast)
            End If
            If LoadUDPBroadcast IsNot Nothing Then
                Names.Add("LoadUDPBroadcast")
                Values.Add(LoadUDPBroadcast)
            End If

            ' Remote SCADA entries use plural "Servers" in every name. The literals must match
            ' that spelling exactly.
            If AddRemoteSCADAHostServers IsNot Nothing Then
                ' Up to six remote host pairs follow, in this order: add, delete, set, get, save,
                ' load.
                Names.Add("AddRemoteSCADAHostServers")
                Values.Add(AddRemoteSCADAHostServers)
            End If
            If DeleteRemoteSCADAHostServers IsNot Nothing Then
                Names.Add("DeleteRemoteSCADAHostServers")
                Values.Add(DeleteRemoteSCADAHostServers)
            End If
            If SetRemoteSCADAHostServers IsNot Nothing Then
                Names.Add("SetRemoteSCADAHostServers")
                Values.Add(SetRemoteSCADAHostServers)
            End If
            If GetRemoteSCADAHostServers IsNot Nothing Then
                Names.Add("GetRemoteSCADAHostServers")
                Values.Add(GetRemoteSCADAHostServers)
            End If

            If SaveRemoteSCADAHostServers IsNot Nothing Then
                Names.Add("SaveRemoteSCADAHostServers")
                Values.Add(SaveRemoteSCADAHostServers)
            End If
            If LoadRemoteSCADAHostServers IsNot Nothing Then
                Names.Add("LoadRemoteSCADAHostServers")
                Values.Add(LoadRemoteSCADAHostServers)
            End If

            ' Security entries are listed under the same names as their fields.
            ' Remove_Security_Group and Remove_User keep the "Remove" wording of their keys, not
            ' "Delete".
            If GetSecurityGroupNames IsNot Nothing Then
                ' The security pairs come in this order: group entries, then user entries, then
                ' SaveSecurity and LoadSecurity.
                Names.Add("GetSecurityGroupNames")
                Values.Add(GetSecurityGroupNames)
            End If
            If AddSecurityGroup IsNot Nothing Then
                Names.Add("AddSecurityGroup")
                Values.Add(AddSecurityGroup)
            End If
            If RemoveSecurityGroup IsNot Nothing Then
                Names.Add("RemoveSecurityGroup")
                Values.Add(RemoveSecurityGroup)
            End If
            If SetSecurityParameter IsNot Nothing Then
                Names.Add("SetSecurityParameter")
                Values.Add(SetSecurityParameter)
            End If
            If GetSecurityParameter IsNot Nothing Then
                Names.Add("GetSecurityParameter")
                Values.Add(GetSecurityParameter)
            End If
            ' The user entries start with GetSecurityUserNames, the only user literal that
            ' contains the word Security.
            If GetSecurityUserNames IsNot Nothing Then
                Names.Add("GetSecurityUserNames")
                Values.Add(GetSecurityUserNames)
            End If
            If AddUser IsNot Nothing Then
                Names.Add("AddUser")
                Values.Add(AddUser)
            End If
            If RemoveUser IsNot Nothing Then
                Names.Add("RemoveUser")
                Values.Add(RemoveUser)
            End If
            If SetUserParameter IsNot Nothing Then
                Names.Add("SetUserParameter")
                Values.Add(SetUserParameter)
            End If
            If GetUserParameter IsNot Nothing Then
                Names.Add("GetUserParameter")
                Values.Add(GetUserParameter)
            End If
            ' SaveSecurity and LoadSecurity follow every group and user pair.
            If SaveSecurity IsNot Nothing Then
                Names.Add("SaveSecurity")
                Values.Add(SaveSecurity)
            End If
            If LoadSecurity IsNot Nothing Then
                Names.Add("LoadSecurity")
                Values.Add(LoadSecurity)
            End If

            ' The option entries are the last ones listed. A field added to the class is not
            ' reported until a matching If block is added before the Return. Its name literal must
            ' be kept in step by hand, because nothing ties the string to the field.
            If SetOptions IsNot Nothing Then
                ' Up to four option pairs close the lists.
                Names.Add("SetOptions")
                Values.Add(SetOptions)
            End If
            If GetOptions IsNot Nothing Then
                Names.Add("GetOptions")
                Values.Add(GetOptions)
            End If
            If SaveOptions IsNot Nothing Then
                Names.Add("SaveOptions")
                Values.Add(SaveOptions)
            End If
            ' After this block both lists have the same count. That count is zero when no field
            ' was set.
            If LoadOptions IsNot Nothing Then
                Names.Add("LoadOptions")
                Values.Add(LoadOptions)
            End If

            ' The result is always a two-element Object(): element 0 is a String() of names and
            ' element 1 is an Object() of values, both of the same length and matched by index.
            ' Callers must cast each element back to its array type. If nothing was given, both
            ' inner arrays are zero-length, but the outer array still has two elements. Example:
            ' with only "name":"Ops" and "Enable_All":true, the result is {{"Name","EnableAll"},
            ' {"Ops", True}}.
            Return {Names.ToArray, Values.ToArray}
        End Function

    End Class

End Namespace
