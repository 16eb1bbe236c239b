' Reports every permission setting of one security group, after first checking that the calling
' user may use the GetSecurityParameter feature. The steps run in a fixed order: validate the
' caller, look up the group through Securities.GetSecurity, then read every setting once into a
' fixed-position Object array and into a parallel name list and value list. The Version argument
' picks which of the two shapes goes back, so both are always built even though only one is
' returned. Only the named shape passes through ClassOASProperties.ConvertPropertiesToArray. The
' shared flag m_LogErrors decides whether lookup failures and unexpected exceptions are also
' written to the log through LogError.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports ZalreZo.OASLogs
Partial Friend Class OASSecurity

#Region "Functions and Subs"
    ''' <summary>
    ''' Returns every permission setting of the security group named by GroupName, after validating
    ''' the caller. The reply is always an Object array whose first element is "Success" or "Error".
    ''' With Version below 2 it is the fixed-position array built below. Otherwise it is the named
    ''' property list converted by ConvertPropertiesToArray. Failures are reported through the
    ''' returned array rather than by throwing to the caller.
    ''' </summary>
    Friend Shared Function SecureGetSecurity_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, GroupName As String, Version As Integer, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        ' This outer Try covers validation, lookup and every property read. Any exception not
        ' caught by the inner lookup Try ends here, which is why no partial reply can escape to
        ' the caller.
        Try

            ' Starts empty and is handed to ValidUserID. Whatever text it holds after that call
            ' follows the blank line in the failure reply. If it is still empty, the message ends
            ' with the blank line.
            Dim Error_Message As String = ""
            ' The caller is checked under the "GetSecurityParameter" name, the same feature name
            ' that is read into position 89 below. On failure the reply is a two-element array,
            ' and its message appends the Error_Message text after a blank line.
            If (OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityParameter", Error_Message, True) = False) Then
                ' This rejection is returned without calling LogError, unlike the missing-group
                ' replies below, so failed validations leave no entry in the error log from this
                ' method.
                Return {"Error", "Invalid Security Access for Getting Security Parameters" & vbCrLf & vbCrLf & Error_Message}
            End If

            ' Starts as Nothing and is only replaced by the lookup result. The explicit Nothing
            ' check further down depends on that starting value when GetSecurity returns without a
            ' group.
            Dim objGroup As ClassSecurity = Nothing

            ' A lookup that throws and a lookup that returns Nothing are both reported as a
            ' missing group with the same message, so callers cannot tell the two cases apart.
            Try
                ' The GroupName argument is passed to the lookup exactly as received. No trimming
                ' or other change happens here, so any normalisation is up to the caller or to
                ' GetSecurity itself.
                objGroup = Securities.GetSecurity(GroupName)
            Catch ex As Exception
                ' The caught exception's own message is not included in this log line, only the
                ' requested group name. Its details are therefore lost.
                If m_LogErrors Then LogError("SecureGetSecurity_Parameter_Values: Security Group does not exist GroupName: " & GroupName)
                ' Same two-element shape as the validation failure, so a caller can treat every
                ' error reply alike: element 0 is "Error" and element 1 is the text.
                Return {"Error", "Security Group does not exist GroupName: " & GroupName}
            End Try

            ' Covers a lookup that completes but finds nothing. Without this check, the first
            ' property read below would throw and produce the generic error reply instead of the
            ' clearer missing-group message.
            If (objGroup Is Nothing) Then
                ' Logged only when m_LogErrors is true, with the same text as the exception branch
                ' above, so the log cannot tell the two cases apart either.
                If m_LogErrors Then LogError("SecureGetSecurity_Parameter_Values: Security Group does not exist GroupName: " & GroupName)
                Return {"Error", "Security Group does not exist GroupName: " & GroupName}
            End If

            ' The positional array takes its length from the first dimension of
            ' SecurityParameterTypesArray, but the code below writes up to index 257. That
            ' dimension must therefore be at least 258. For example, a 258-row table gives indices
            ' 0 to 257 with none left empty. A shorter table throws IndexOutOfRangeException,
            ' which the outer Catch turns into the generic error reply. A longer one leaves the
            ' extra slots as Nothing.
            Dim values((SecurityParameterTypesArray.GetLength(0) - 1)) As Object
            ' Names for the Version 2 reply, in the exact order they are added below. The reply
            ' preserves this order because the loop near the end walks the list by index.
            Dim PNames As New List(Of String)
            ' Values for the Version 2 reply. Each entry lines up with the PNames entry at the
            ' same index, and items are boxed as Object so Booleans, lists and the dashboard enum
            ' can share one list.
            Dim PValues As New List(Of Object)

            ' Index 0 carries the status and index 1 the group name. This gives the positional
            ' reply the same leading marker as the two-element error replies, so callers can test
            ' the first element alone.
            values(0) = "Success"
            ' Taken from the group object rather than the GroupName argument, so the reply carries
            ' the name as the stored group holds it.
            values(1) = objGroup.GroupName
            ' "Name" is always the first named entry. It mirrors positional slot 1 under a
            ' readable key.
            PNames.Add("Name")
            PValues.Add(objGroup.GroupName)

            ' IsDefault depends only on the name and is true only when GroupName equals "Default".
            ' MakeVisible is always False. Neither has a positional slot.
            PNames.Add("IsDefault")
            ' Example: a group whose stored name is "Default" reports True here, and one named
            ' "Operators" reports False. Positional callers get no slot for this and must compare
            ' values(1) themselves.
            If objGroup.GroupName = "Default" Then PValues.Add(True) Else PValues.Add(False)

            ' MakeVisible is added to the named list with a fixed value and never reads anything
            ' from objGroup.
            PNames.Add("MakeVisible")
            PValues.Add(False)

            ' Slot 2 is the group-wide EnableAll switch. It is copied as stored, and this method
            ' does not combine it with any of the narrower settings that follow.
            values(2) = objGroup.EnableAll
            PNames.Add("EnableAll")
            PValues.Add(objGroup.EnableAll)

            ' Each tag area uses a triplet in the order DisableAll, IncludeList, DisableList.
            ' Reading takes slots 3 to 5, writing 6 to 8, real-time trends 9 to 11 and trend
            ' history 12 to 14. A new area inserted here would shift every later index.
            values(3) = objGroup.ReadTagsDisableAll
            PNames.Add("ReadTagsDisableAll")
            PValues.Add(objGroup.ReadTagsDisableAll)

            ' The include and disable lists are copied as objects, not as text. Whatever
            ' collection type the group exposes goes into both outputs unchanged.
            values(4) = objGroup.ReadTagsIncludeList
            PNames.Add("ReadTagsIncludeList")
            PValues.Add(objGroup.ReadTagsIncludeList)

            values(5) = objGroup.ReadTagsDisableList
            PNames.Add("ReadTagsDisableList")
            PValues.Add(objGroup.ReadTagsDisableList)

            values(6) = objGroup.WriteTagsDisableAll
            PNames.Add("WriteTagsDisableAll")
            PValues.Add(objGroup.WriteTagsDisableAll)

            values(7) = objGroup.WriteTagsIncludeList
            PNames.Add("WriteTagsIncludeList")
            PValues.Add(objGroup.WriteTagsIncludeList)

            values(8) = objGroup.WriteTagsDisableList
            PNames.Add("WriteTagsDisableList")
            PValues.Add(objGroup.WriteTagsDisableList)

            ' Real-time trend access starts the same triplet again at slot 9, so for example its
            ' DisableList lands at 9 + 2 = 11.
            values(9) = objGroup.TrendRealTimeDisableAll
            PNames.Add("TrendRealTimeDisableAll")
            PValues.Add(objGroup.TrendRealTimeDisableAll)

            values(10) = objGroup.TrendRealTimeIncludeList
            PNames.Add("TrendRealTimeIncludeList")
            PValues.Add(objGroup.TrendRealTimeIncludeList)

            values(11) = objGroup.TrendRealTimeDisableList
            PNames.Add("TrendRealTimeDisableList")
            PValues.Add(objGroup.TrendRealTimeDisableList)

            ' Trend history repeats the triplet at 12 to 14. This is the last three-slot area
            ' before the alarm areas switch to five slots each.
            values(12) = objGroup.TrendHistoryDisableAll
            PNames.Add("TrendHistoryDisableAll")
            PValues.Add(objGroup.TrendHistoryDisableAll)

            values(13) = objGroup.TrendHistoryIncludeList
            PNames.Add("TrendHistoryIncludeList")
            PValues.Add(objGroup.TrendHistoryIncludeList)

            values(14) = objGroup.TrendHistoryDisableList
            PNames.Add("TrendHistoryDisableList")
            PValues.Add(objGroup.TrendHistoryDisableList)

            ' Alarm areas use five slots instead of three: DisableAll, IncludeList, DisableList,
            ' then minimum and maximum priority. Acknowledge takes 15 to 19, real-time 20 to 24
            ' and history 25 to 29.
            values(15) = objGroup.AlarmAckGroupsDisableAll
            PNames.Add("AlarmAckGroupsDisableAll")
            PValues.Add(objGroup.AlarmAckGroupsDisableAll)

            values(16) = objGroup.AlarmAckGroupsIncludeList
            PNames.Add("AlarmAckGroupsIncludeList")
            PValues.Add(objGroup.AlarmAckGroupsIncludeList)

            values(17) = objGroup.AlarmAckGroupsDisableList
            PNames.Add("AlarmAckGroupsDisableList")
            PValues.Add(objGroup.AlarmAckGroupsDisableList)

            ' The priority bounds are copied as stored. This method does not check that the
            ' minimum is at most the maximum or that either lies in any range.
            values(18) = objGroup.AlarmAckMinPriority
            PNames.Add("AlarmAckMinPriority")
            PValues.Add(objGroup.AlarmAckMinPriority)

            values(19) = objGroup.AlarmAckMaxPriority
            PNames.Add("AlarmAckMaxPriority")
            PValues.Add(objGroup.AlarmAckMaxPriority)

            values(20) = objGroup.AlarmRealTimeGroupsDisableAll
            PNames.Add("AlarmRealTimeGroupsDisableAll")
            PValues.Add(objGroup.AlarmRealTimeGroupsDisableAll)

            values(21) = objGroup.AlarmRealTimeGroupsIncludeList
            PNames.Add("AlarmRealTimeGroupsIncludeList")
            PValues.Add(objGroup.AlarmRealTimeGroupsIncludeList)

            values(22) = objGroup.AlarmRealTimeGroupsDisableList
            PNames.Add("AlarmRealTimeGroupsDisableList")
            PValues.Add(objGroup.AlarmRealTimeGroupsDisableList)

            ' Real-time alarm priorities sit at 23 and 24, exactly five slots after the
            ' acknowledge priorities at 18 and 19, following the five-slot pattern.
            values(23) = objGroup.AlarmRealTimeMinPriority
            PNames.Add("AlarmRealTimeMinPriority")
            PValues.Add(objGroup.AlarmRealTimeMinPriority)

            values(24) = objGroup.AlarmRealTimeMaxPriority
            PNames.Add("AlarmRealTimeMaxPriority")
            PValues.Add(objGroup.AlarmRealTimeMaxPriority)

            values(25) = objGroup.AlarmHistoryGroupsDisableAll
            PNames.Add("AlarmHistoryGroupsDisableAll")
            PValues.Add(objGroup.AlarmHistoryGroupsDisableAll)

            values(26) = objGroup.AlarmHistoryGroupsIncludeList
            PNames.Add("AlarmHistoryGroupsIncludeList")
            PValues.Add(objGroup.AlarmHistoryGroupsIncludeList)

            values(27) = objGroup.AlarmHistoryGroupsDisableList
            PNames.Add("AlarmHistoryGroupsDisableList")
            PValues.Add(objGroup.AlarmHistoryGroupsDisableList)

            ' History alarm priorities sit at 28 and 29. Slot 29 is the last slot filled from a
            ' plain property before the feature-flag section begins.
            values(28) = objGroup.AlarmHistoryMinPriority
            PNames.Add("AlarmHistoryMinPriority")
            PValues.Add(objGroup.AlarmHistoryMinPriority)

            values(29) = objGroup.AlarmHistoryMaxPriority
            PNames.Add("AlarmHistoryMaxPriority")
            PValues.Add(objGroup.AlarmHistoryMaxPriority)

            ' From position 30 most values come from GetEnableFeature, keyed by the same string
            ' that is added to PNames. When editing a pair, change the key in all three places
            ' together so the name and the value stay in step.
            values(30) = objGroup.GetEnableFeature("StartRuntime")
            PNames.Add("StartRuntime")
            PValues.Add(objGroup.GetEnableFeature("StartRuntime"))

            values(31) = objGroup.GetEnableFeature("StopRuntime")
            PNames.Add("StopRuntime")
            PValues.Add(objGroup.GetEnableFeature("StopRuntime"))

            ' Runtime and system entries fill slots 30 to 35: start, stop, system status, OPC
            ' server browsing, network node names and alarm group names.
            values(32) = objGroup.GetEnableFeature("GetSystemStatus")
            PNames.Add("GetSystemStatus")
            PValues.Add(objGroup.GetEnableFeature("GetSystemStatus"))

            values(33) = objGroup.GetEnableFeature("BrowseOPCServers")
            PNames.Add("BrowseOPCServers")
            PValues.Add(objGroup.GetEnableFeature("BrowseOPCServers"))

            values(34) = objGroup.GetEnableFeature("GetNetworkNodeNames")
            PNames.Add("GetNetworkNodeNames")
            PValues.Add(objGroup.GetEnableFeature("GetNetworkNodeNames"))

            values(35) = objGroup.GetEnableFeature("GetAlarmGroupNames")
            PNames.Add("GetAlarmGroupNames")
            PValues.Add(objGroup.GetEnableFeature("GetAlarmGroupNames"))

            ' Tag management runs from 36 to 47. It starts with add, delete and rename of tag
            ' groups and ends with saving and loading the tag configuration at 46 and 47.
            values(36) = objGroup.GetEnableFeature("AddTagGroup")
            PNames.Add("AddTagGroup")
            PValues.Add(objGroup.GetEnableFeature("AddTagGroup"))

            values(37) = objGroup.GetEnableFeature("AddTag")
            PNames.Add("AddTag")
            PValues.Add(objGroup.GetEnableFeature("AddTag"))

            values(38) = objGroup.GetEnableFeature("DeleteTagGroup")
            PNames.Add("DeleteTagGroup")
            PValues.Add(objGroup.GetEnableFeature("DeleteTagGroup"))

            values(39) = objGroup.GetEnableFeature("RenameTagGroup")
            PNames.Add("RenameTagGroup")
            PValues.Add(objGroup.GetEnableFeature("RenameTagGroup"))

            values(40) = objGroup.GetEnableFeature("DeleteTag")
            PNames.Add("DeleteTag")
            PValues.Add(objGroup.GetEnableFeature("DeleteTag"))

            values(41) = objGroup.GetEnableFeature("DeleteAllTags")
            PNames.Add("DeleteAllTags")
            PValues.Add(objGroup.GetEnableFeature("DeleteAllTags"))

            values(42) = objGroup.GetEnableFeature("GetTagGroupNames")
            PNames.Add("GetTagGroupNames")
            PValues.Add(objGroup.GetEnableFeature("GetTagGroupNames"))

            values(43) = objGroup.GetEnableFeature("GetTagNames")
            PNames.Add("GetTagNames")
            PValues.Add(objGroup.GetEnableFeature("GetTagNames"))

            values(44) = objGroup.GetEnableFeature("SetTagParameter")
            PNames.Add("SetTagParameter")
            PValues.Add(objGroup.GetEnableFeature("SetTagParameter"))

            values(45) = objGroup.GetEnableFeature("GetTagParameter")
            PNames.Add("GetTagParameter")
            PValues.Add(objGroup.GetEnableFeature("GetTagParameter"))

            values(46) = objGroup.GetEnableFeature("SaveTagConfiguration")
            PNames.Add("SaveTagConfiguration")
            PValues.Add(objGroup.GetEnableFeature("SaveTagConfiguration"))

            values(47) = objGroup.GetEnableFeature("LoadTagConfiguration")
            PNames.Add("LoadTagConfiguration")
            PValues.Add(objGroup.GetEnableFeature("LoadTagConfiguration"))

            ' Slots 48 and 49 cover trend point and history tag names. They sit between the tag
            ' block and the data logging block that follows.
            values(48) = objGroup.GetEnableFeature("GetTrendPointTagNames")
            PNames.Add("GetTrendPointTagNames")
            PValues.Add(objGroup.GetEnableFeature("GetTrendPointTagNames"))

            values(49) = objGroup.GetEnableFeature("GetHistoryTagNames")
            PNames.Add("GetHistoryTagNames")
            PValues.Add(objGroup.GetEnableFeature("GetHistoryTagNames"))

            ' Data logging takes 50 to 56 in the order names, add, delete, set parameter, get
            ' parameter, save, load. Alarm logging (57 to 63), alarm notification (64 to 70),
            ' reports (71 to 77) and recipes (78 to 84) repeat that seven-slot order.
            values(50) = objGroup.GetEnableFeature("GetDataLoggingGroupNames")
            PNames.Add("GetDataLoggingGroupNames")
            PValues.Add(objGroup.GetEnableFeature("GetDataLoggingGroupNames"))

            values(51) = objGroup.GetEnableFeature("AddDataLoggingGroup")
            PNames.Add("AddDataLoggingGroup")
            PValues.Add(objGroup.GetEnableFeature("AddDataLoggingGroup"))

            values(52) = objGroup.GetEnableFeature("DeleteDataLoggingGroup")
            PNames.Add("DeleteDataLoggingGroup")
            PValues.Add(objGroup.GetEnableFeature("DeleteDataLoggingGroup"))

            values(53) = objGroup.GetEnableFeature("SetDataLoggingParameter")
            PNames.Add("SetDataLoggingParameter")
            PValues.Add(objGroup.GetEnableFeature("SetDataLoggingParameter"))

            values(54) = objGroup.GetEnableFeature("GetDataLoggingParameter")
            PNames.Add("GetDataLoggingParameter")
            PValues.Add(objGroup.GetEnableFeature("GetDataLoggingParameter"))

            values(55) = objGroup.GetEnableFeature("SaveDataLoggingConfiguration")
            PNames.Add("SaveDataLoggingConfiguration")
            PValues.Add(objGroup.GetEnableFeature("SaveDataLoggingConfiguration"))

            values(56) = objGroup.GetEnableFeature("LoadDataLoggingConfiguration")
            PNames.Add("LoadDataLoggingConfiguration")
            PValues.Add(objGroup.GetEnableFeature("LoadDataLoggingConfiguration"))

            ' Alarm logging begins at 57, seven slots after data logging. For example, its save
            ' flag sits at 57 + 5 = 62, matching the save position of every other seven-slot
            ' block.
            values(57) = objGroup.GetEnableFeature("GetAlarmLoggingGroupNames")
            PNames.Add("GetAlarmLoggingGroupNames")
            PValues.Add(objGroup.GetEnableFeature("GetAlarmLoggingGroupNames"))

            values(58) = objGroup.GetEnableFeature("AddAlarmLoggingGroup")
            PNames.Add("AddAlarmLoggingGroup")
            PValues.Add(objGroup.GetEnableFeature("AddAlarmLoggingGroup"))

            values(59) = objGroup.GetEnableFeature("DeleteAlarmLoggingGroup")
            PNames.Add("DeleteAlarmLoggingGroup")
            PValues.Add(objGroup.GetEnableFeature("DeleteAlarmLoggingGroup"))

            values(60) = objGroup.GetEnableFeature("SetAlarmLoggingParameter")
            PNames.Add("SetAlarmLoggingParameter")
            PValues.Add(objGroup.GetEnableFeature("SetAlarmLoggingParameter"))

            values(61) = objGroup.GetEnableFeature("GetAlarmLoggingParameter")
            PNames.Add("GetAlarmLoggingParameter")
            PValues.Add(objGroup.GetEnableFeature("GetAlarmLoggingParameter"))

            values(62) = objGroup.GetEnableFeature("SaveAlarmLoggingConfiguration")
            PNames.Add("SaveAlarmLoggingConfiguration")
            PValues.Add(objGroup.GetEnableFeature("SaveAlarmLoggingConfiguration"))

            values(63) = objGroup.GetEnableFeature("LoadAlarmLoggingConfiguration")
            PNames.Add("LoadAlarmLoggingConfiguration")
            PValues.Add(objGroup.GetEnableFeature("LoadAlarmLoggingConfiguration"))

            values(64) = objGroup.GetEnableFeature("GetAlarmNotificationGroupNames")
            PNames.Add("GetAlarmNotificationGroupNames")
            PValues.Add(objGroup.GetEnableFeature("GetAlarmNotificationGroupNames"))

            values(65) = objGroup.GetEnableFeature("AddAlarmNotificationGroup")
            PNames.Add("AddAlarmNotificationGroup")
            PValues.Add(objGroup.GetEnableFeature("AddAlarmNotificationGroup"))

            values(66) = objGroup.GetEnableFeature("DeleteAlarmNotificationGroup")
            PNames.Add("DeleteAlarmNotificationGroup")
            PValues.Add(objGroup.GetEnableFeature("DeleteAlarmNotificationGroup"))

            values(67) = objGroup.GetEnableFeature("SetAlarmNotificationParameter")
            PNames.Add("SetAlarmNotificationParameter")
            PValues.Add(objGroup.GetEnableFeature("SetAlarmNotificationParameter"))

            values(68) = objGroup.GetEnableFeature("GetAlarmNotificationParameter")
            PNames.Add("GetAlarmNotificationParameter")
            PValues.Add(objGroup.GetEnableFeature("GetAlarmNotificationParameter"))

            values(69) = objGroup.GetEnableFeature("SaveAlarmNotificationConfiguration")
            PNames.Add("SaveAlarmNotificationConfiguration")
            PValues.Add(objGroup.GetEnableFeature("SaveAlarmNotificationConfiguration"))

            values(70) = objGroup.GetEnableFeature("LoadAlarmNotificationConfiguration")
            PNames.Add("LoadAlarmNotificationConfiguration")
            PValues.Add(objGroup.GetEnableFeature("LoadAlarmNotificationConfiguration"))

            ' Reports start at 71 and recipes at 78, each seven slots after the previous block.
            ' Their load flags end up at 77 and 84.
            values(71) = objGroup.GetEnableFeature("GetReportNames")
            PNames.Add("GetReportNames")
            PValues.Add(objGroup.GetEnableFeature("GetReportNames"))

            values(72) = objGroup.GetEnableFeature("AddReport")
            PNames.Add("AddReport")
            PValues.Add(objGroup.GetEnableFeature("AddReport"))

            values(73) = objGroup.GetEnableFeature("DeleteReport")
            PNames.Add("DeleteReport")
            PValues.Add(objGroup.GetEnableFeature("DeleteReport"))

            values(74) = objGroup.GetEnableFeature("SetReportParameter")
            PNames.Add("SetReportParameter")
            PValues.Add(objGroup.GetEnableFeature("SetReportParameter"))

            values(75) = objGroup.GetEnableFeature("GetReportParameter")
            PNames.Add("GetReportParameter")
            PValues.Add(objGroup.GetEnableFeature("GetReportParameter"))

            values(76) = objGroup.GetEnableFeature("SaveReportConfiguration")
            PNames.Add("SaveReportConfiguration")
            PValues.Add(objGroup.GetEnableFeature("SaveReportConfiguration"))

            values(77) = objGroup.GetEnableFeature("LoadReportConfiguration")
            PNames.Add("LoadReportConfiguration")
            PValues.Add(objGroup.GetEnableFeature("LoadReportConfiguration"))

            values(78) = objGroup.GetEnableFeature("GetRecipeNames")
            PNames.Add("GetRecipeNames")
            PValues.Add(objGroup.GetEnableFeature("GetRecipeNames"))

            values(79) = objGroup.GetEnableFeature("AddRecipe")
            PNames.Add("AddRecipe")
            PValues.Add(objGroup.GetEnableFeature("AddRecipe"))

            values(80) = objGroup.GetEnableFeature("DeleteRecipe")
            PNames.Add("DeleteRecipe")
            PValues.Add(objGroup.GetEnableFeature("DeleteRecipe"))

            values(81) = objGroup.GetEnableFeature("SetRecipeParameter")
            PNames.Add("SetRecipeParameter")
            PValues.Add(objGroup.GetEnableFeature("SetRecipeParameter"))

            values(82) = objGroup.GetEnableFeature("GetRecipeParameter")
            PNames.Add("GetRecipeParameter")
            PValues.Add(objGroup.GetEnableFeature("GetRecipeParameter"))

            values(83) = objGroup.GetEnableFeature("SaveRecipeConfiguration")
            PNames.Add("SaveRecipeConfiguration")
            PValues.Add(objGroup.GetEnableFeature("SaveRecipeConfiguration"))

            values(84) = objGroup.GetEnableFeature("LoadRecipeConfiguration")
            PNames.Add("LoadRecipeConfiguration")
            PValues.Add(objGroup.GetEnableFeature("LoadRecipeConfiguration"))

            ' Security administration runs from 85 to 96. Group entries come first, then user
            ' entries from 90, then save and load of the whole security setup at 95 and 96.
            values(85) = objGroup.GetEnableFeature("GetSecurityGroupNames")
            PNames.Add("GetSecurityGroupNames")
            PValues.Add(objGroup.GetEnableFeature("GetSecurityGroupNames"))

            values(86) = objGroup.GetEnableFeature("AddSecurityGroup")
            PNames.Add("AddSecurityGroup")
            PValues.Add(objGroup.GetEnableFeature("AddSecurityGroup"))

            values(87) = objGroup.GetEnableFeature("RemoveSecurityGroup")
            PNames.Add("RemoveSecurityGroup")
            PValues.Add(objGroup.GetEnableFeature("RemoveSecurityGroup"))

            values(88) = objGroup.GetEnableFeature("SetSecurityParameter")
            PNames.Add("SetSecurityParameter")
            PValues.Add(objGroup.GetEnableFeature("SetSecurityParameter"))

            ' This is the requested group's flag, copied like any other. It is not a record of the
            ' check made on the calling user, whose own group can be a different one.
            values(89) = objGroup.GetEnableFeature("GetSecurityParameter")
            PNames.Add("GetSecurityParameter")
            PValues.Add(objGroup.GetEnableFeature("GetSecurityParameter"))

            values(90) = objGroup.GetEnableFeature("GetSecurityUserNames")
            PNames.Add("GetSecurityUserNames")
            PValues.Add(objGroup.GetEnableFeature("GetSecurityUserNames"))

            values(91) = objGroup.GetEnableFeature("AddUser")
            PNames.Add("AddUser")
            PValues.Add(objGroup.GetEnableFeature("AddUser"))

            values(92) = objGroup.GetEnableFeature("RemoveUser")
            PNames.Add("RemoveUser")
            PValues.Add(objGroup.GetEnableFeature("RemoveUser"))

            values(93) = objGroup.GetEnableFeature("SetUserParameter")
            PNames.Add("SetUserParameter")
            PValues.Add(objGroup.GetEnableFeature("SetUserParameter"))

            values(94) = objGroup.GetEnableFeature("GetUserParameter")
            PNames.Add("GetUserParameter")
            PValues.Add(objGroup.GetEnableFeature("GetUserParameter"))

            ' Saving and loading the security setup close this block at 95 and 96. The
            ' positional-only option permissions begin right after at 97.
            values(95) = objGroup.GetEnableFeature("SaveSecurity")
            PNames.Add("SaveSecurity")
            PValues.Add(objGroup.GetEnableFeature("SaveSecurity"))

            values(96) = objGroup.GetEnableFeature("LoadSecurity")
            PNames.Add("LoadSecurity")
            PValues.Add(objGroup.GetEnableFeature("LoadSecurity"))

            ' Positions 97 to 194 are the per-option Get and Set permissions. They go into the
            ' positional array only, so a Version 2 caller never receives them by name. Adding a
            ' PNames entry for one of them changes only the named list and moves no positional
            ' index.
            values(97) = objGroup.GetEnableFeature("GetOptionsMaximumDataLoggingRecords")
            values(98) = objGroup.GetEnableFeature("GetOptionsMaximumAlarmLoggingRecords")
            values(99) = objGroup.GetEnableFeature("GetOptionsRetainAllRealtimeAlarms")
            values(100) = objGroup.GetEnableFeature("GetOptionsRemoveOldAlarmsHours")
            values(101) = objGroup.GetEnableFeature("GetOptionsDelayForAlarmLoggingAndNotification")
            values(102) = objGroup.GetEnableFeature("GetOptionsClearHiAndLoAlarms")
            values(103) = objGroup.GetEnableFeature("GetOptionsWriteWhenBad")
            values(104) = objGroup.GetEnableFeature("GetOptionsOEMCode")
            values(105) = objGroup.GetEnableFeature("GetOptionsLimitDiskBuffering")
            values(106) = objGroup.GetEnableFeature("GetOptionsLimitDiskBufferingTime")
            values(107) = objGroup.GetEnableFeature("GetOptionsClientPacketRate")
            values(108) = objGroup.GetEnableFeature("GetOptionsIncludeOPCErrorsInAlarms")
            values(109) = objGroup.GetEnableFeature("GetOptionsIncludeOPCErrorsInErrorLog")
            values(110) = objGroup.GetEnableFeature("GetOptionsIncludeTagErrorsInAlarms")
            values(111) = objGroup.GetEnableFeature("GetOptionsIncludeTagErrorsInErrorLog")
            values(112) = objGroup.GetEnableFeature("GetOptionsDeleteLogErrors")
            values(113) = objGroup.GetEnableFeature("GetOptionsDeleteLogErrorsDays")
            values(114) = objGroup.GetEnableFeature("GetOptionsEnableTimeOnAndCountFile")
            values(115) = objGroup.GetEnableFeature("GetOptionsTimeOnAndCountFilePath")
            values(116) = objGroup.GetEnableFeature("GetOptionsEnableRetainTrendsFile")
            values(117) = objGroup.GetEnableFeature("GetOptionsRetainTrendsFilePath")
            values(118) = objGroup.GetEnableFeature("GetOptionsEnableRetainAlarmsFile")
            values(119) = objGroup.GetEnableFeature("GetOptionsRetainAlarmsFilePath")
            values(120) = objGroup.GetEnableFeature("GetOptionsStoreDataLogBufferToDisk")
            values(121) = objGroup.GetEnableFeature("GetOptionsStoreDataLogBufferPath")
            ' From here the keys switch to the singular GetOption prefix. The slots still continue
            ' one after another with no gap.
            values(122) = objGroup.GetEnableFeature("GetOptionLoadDefaultTagConfiguration")
            values(123) = objGroup.GetEnableFeature("GetOptionTagConfigurationFilePath")
            values(124) = objGroup.GetEnableFeature("GetOptionLoadDefaultDBConfiguration")
            values(125) = objGroup.GetEnableFeature("GetOptionDBConfigurationFilePath")
            values(126) = objGroup.GetEnableFeature("GetOptionLoadDefaultAlarmDBConfiguration")
            values(127) = objGroup.GetEnableFeature("GetOptionAlarmDBConfigurationFilePath")
            values(128) = objGroup.GetEnableFeature("GetOptionLoadDefaultAlarmNotificationConfiguration")
            values(129) = objGroup.GetEnableFeature("GetOptionAlarmNotificationConfigurationFilePath")
            values(130) = objGroup.GetEnableFeature("GetOptionLoadDefaultReportConfiguration")
            values(131) = objGroup.GetEnableFeature("GetOptionReportConfigurationFilePath")
            values(132) = objGroup.GetEnableFeature("GetOptionLoadDefaultRecipeConfiguration")
            values(133) = objGroup.GetEnableFeature("GetOptionRecipeConfigurationFilePath")
            values(134) = objGroup.GetEnableFeature("GetOptionLoadDefaultSecurityConfiguration")
            values(135) = objGroup.GetEnableFeature("GetOptionSecurityConfigurationFilePath")
            values(136) = objGroup.GetEnableFeature("GetOptionAutoRuntime")
            values(137) = objGroup.GetEnableFeature("GetOptionStartRuntimeDelay")
            values(138) = objGroup.GetEnableFeature("GetOptionOPCServerWatchDogRate")
            values(139) = objGroup.GetEnableFeature("GetOptionTimeStampFromOPC")
            values(140) = objGroup.GetEnableFeature("GetOptionLogErrors")
            values(141) = objGroup.GetEnableFeature("GetOptionLogErrorsPath")
            values(142) = objGroup.GetEnableFeature("GetOptionLogTransactions")
            values(143) = objGroup.GetEnableFeature("GetOptionLogTransactionsPath")
            values(144) = objGroup.GetEnableFeature("GetOptionsServiceUserName")
            values(145) = objGroup.GetEnableFeature("GetOptionsEncryptedServicePassword")
            ' The Set block begins here and mirrors the Get block entry for entry. Adding an
            ' option means adding one line to each block at matching offsets, or the plus-49
            ' pairing breaks for every later option.
            values(146) = objGroup.GetEnableFeature("SetOptionsMaximumDataLoggingRecords")
            values(147) = objGroup.GetEnableFeature("SetOptionsMaximumAlarmLoggingRecords")
            values(148) = objGroup.GetEnableFeature("SetOptionsRetainAllRealtimeAlarms")
            values(149) = objGroup.GetEnableFeature("SetOptionsRemoveOldAlarmsHours")
            values(150) = objGroup.GetEnableFeature("SetOptionsDelayForAlarmLoggingAndNotification")
            values(151) = objGroup.GetEnableFeature("SetOptionsClearHiAndLoAlarms")
            values(152) = objGroup.GetEnableFeature("SetOptionsWriteWhenBad")
            values(153) = objGroup.GetEnableFeature("SetOptionsOEMCode")
            values(154) = objGroup.GetEnableFeature("SetOptionsLimitDiskBuffering")
            values(155) = objGroup.GetEnableFeature("SetOptionsLimitDiskBufferingTime")
            values(156) = objGroup.GetEnableFeature("SetOptionsClientPacketRate")
            values(157) = objGroup.GetEnableFeature("SetOptionsIncludeOPCErrorsInAlarms")
            values(158) = objGroup.GetEnableFeature("SetOptionsIncludeOPCErrorsInErrorLog")
            values(159) = objGroup.GetEnableFeature("SetOptionsIncludeTagErrorsInAlarms")
            values(160) = objGroup.GetEnableFeature("SetOptionsIncludeTagErrorsInErrorLog")
            values(161) = objGroup.GetEnableFeature("SetOptionsDeleteLogErrors")
            values(162) = objGroup.GetEnableFeature("SetOptionsDeleteLogErrorsDays")
            values(163) = objGroup.GetEnableFeature("SetOptionsEnableTimeOnAndCountFile")
            values(164) = objGroup.GetEnableFeature("SetOptionsTimeOnAndCountFilePath")
            values(165) = objGroup.GetEnableFeature("SetOptionsEnableRetainTrendsFile")
            values(166) = objGroup.GetEnableFeature("SetOptionsRetainTrendsFilePath")
            values(167) = objGroup.GetEnableFeature("SetOptionsEnableRetainAlarmsFile")
            values(168) = objGroup.GetEnableFeature("SetOptionsRetainAlarmsFilePath")
            values(169) = objGroup.GetEnableFeature("SetOptionsStoreDataLogBufferToDisk")
            values(170) = objGroup.GetEnableFeature("SetOptionsStoreDataLogBufferPath")
            values(171) = objGroup.GetEnableFeature("SetOptionLoadDefaultTagConfiguration")
            values(172) = objGroup.GetEnableFeature("SetOptionTagConfigurationFilePath")
            values(173) = objGroup.GetEnableFeature("SetOptionLoadDefaultDBConfiguration")
            values(174) = objGroup.GetEnableFeature("SetOptionDBConfigurationFilePath")
            values(175) = objGroup.GetEnableFeature("SetOptionLoadDefaultAlarmDBConfiguration")
            values(176) = objGroup.GetEnableFeature("SetOptionAlarmDBConfigurationFilePath")
            values(177) = objGroup.GetEnableFeature("SetOptionLoadDefaultAlarmNotificationConfiguration")
            values(178) = objGroup.GetEnableFeature("SetOptionAlarmNotificationConfigurationFilePath")
            values(179) = objGroup.GetEnableFeature("SetOptionLoadDefaultReportConfiguration")
            values(180) = objGroup.GetEnableFeature("SetOptionReportConfigurationFilePath")
            values(181) = objGroup.GetEnableFeature("SetOptionLoadDefaultRecipeConfiguration")
            values(182) = objGroup.GetEnableFeature("SetOptionRecipeConfigurationFilePath")
            values(183) = objGroup.GetEnableFeature("SetOptionLoadDefaultSecurityConfiguration")
            values(184) = objGroup.GetEnableFeature("SetOptionSecurityConfigurationFilePath")
            values(185) = objGroup.GetEnableFeature("SetOptionAutoRuntime")
            values(186) = objGroup.GetEnableFeature("SetOptionStartRuntimeDelay")
            values(187) = objGroup.GetEnableFeature("SetOptionOPCServerWatchDogRate")
            values(188) = objGroup.GetEnableFeature("SetOptionTimeStampFromOPC")
            values(189) = objGroup.GetEnableFeature("SetOptionLogErrors")
            values(190) = objGroup.GetEnableFeature("SetOptionLogErrorsPath")
            values(191) = objGroup.GetEnableFeature("SetOptionLogTransactions")
            values(192) = objGroup.GetEnableFeature("SetOptionLogTransactionsPath")
            values(193) = objGroup.GetEnableFeature("SetOptionsServiceUserName")
            values(194) = objGroup.GetEnableFeature("SetOptionsEncryptedServicePassword")

            ' Save and load of options return to dual entries at 195 and 196, right after the Set
            ' block ends at 194.
            values(195) = objGroup.GetEnableFeature("SaveOptions")
            PNames.Add("SaveOptions")
            PValues.Add(objGroup.GetEnableFeature("SaveOptions"))

            values(196) = objGroup.GetEnableFeature("LoadOptions")
            PNames.Add("LoadOptions")
            PValues.Add(objGroup.GetEnableFeature("LoadOptions"))

            ' KillLicense at 197 is the last dual entry before another positional-only run.
            values(197) = objGroup.GetEnableFeature("KillLicense")
            PNames.Add("KillLicense")
            PValues.Add(objGroup.GetEnableFeature("KillLicense"))

            ' Positions 198 to 203 are positional only, like the option block above. From 204 the
            ' entries again get both a slot and a name.
            values(198) = objGroup.GetEnableFeature("GetAllowedTimeFrameSampleRates")
            values(199) = objGroup.GetEnableFeature("SetAllowedTimeFrameSampleRates")

            ' The UDP broadcast configuration options are stored Get, Get, Set, Set across 200 to
            ' 203. A Get entry is paired with the Set entry two slots later, such as 200 with 202.
            values(200) = objGroup.GetEnableFeature("GetOptionLoadDefaultUDPBroadcastConfiguration")
            values(201) = objGroup.GetEnableFeature("GetOptionUDPBroadcastConfigurationFilePath")

            values(202) = objGroup.GetEnableFeature("SetOptionLoadDefaultUDPBroadcastConfiguration")
            values(203) = objGroup.GetEnableFeature("SetOptionUDPBroadcastConfigurationFilePath")

            ' UDP broadcast operations take 204 to 210. They cover parameters, IP address add,
            ' delete and list, then load at 209 and save at 210.
            values(204) = objGroup.GetEnableFeature("SetUDPBroadcastParameters")
            PNames.Add("SetUDPBroadcastParameters")
            PValues.Add(objGroup.GetEnableFeature("SetUDPBroadcastParameters"))

            values(205) = objGroup.GetEnableFeature("GetUDPBroadcastParameters")
            PNames.Add("GetUDPBroadcastParameters")
            PValues.Add(objGroup.GetEnableFeature("GetUDPBroadcastParameters"))

            values(206) = objGroup.GetEnableFeature("AddUDPBroadcastIPAddress")
            PNames.Add("AddUDPBroadcastIPAddress")
            PValues.Add(objGroup.GetEnableFeature("AddUDPBroadcastIPAddress"))

            values(207) = objGroup.GetEnableFeature("DeleteUDPBroadcastIPAddress")
            PNames.Add("DeleteUDPBroadcastIPAddress")
            PValues.Add(objGroup.GetEnableFeature("DeleteUDPBroadcastIPAddress"))

            values(208) = objGroup.GetEnableFeature("GetUDPBroadcastIPAddresses")
            PNames.Add("GetUDPBroadcastIPAddresses")
            PValues.Add(objGroup.GetEnableFeature("GetUDPBroadcastIPAddresses"))

            values(209) = objGroup.GetEnableFeature("LoadUDPBroadcast")
            PNames.Add("LoadUDPBroadcast")
            PValues.Add(objGroup.GetEnableFeature("LoadUDPBroadcast"))

            values(210) = objGroup.GetEnableFeature("SaveUDPBroadcast")
            PNames.Add("SaveUDPBroadcast")
            PValues.Add(objGroup.GetEnableFeature("SaveUDPBroadcast"))

            ' Remote host server entries take 211 to 216 as get, set, save, load, add and delete.
            ' This order differs from the UDP block above, so slot positions cannot be inferred
            ' from that block.
            values(211) = objGroup.GetEnableFeature("GetRemoteSCADAHostServers")
            PNames.Add("GetRemoteSCADAHostServers")
            PValues.Add(objGroup.GetEnableFeature("GetRemoteSCADAHostServers"))

            values(212) = objGroup.GetEnableFeature("SetRemoteSCADAHostServers")
            PNames.Add("SetRemoteSCADAHostServers")
            PValues.Add(objGroup.GetEnableFeature("SetRemoteSCADAHostServers"))

            values(213) = objGroup.GetEnableFeature("SaveRemoteSCADAHostServers")
            PNames.Add("SaveRemoteSCADAHostServers")
            PValues.Add(objGroup.GetEnableFeature("SaveRemoteSCADAHostServers"))

            values(214) = objGroup.GetEnableFeature("LoadRemoteSCADAHostServers")
            PNames.Add("LoadRemoteSCADAHostServers")
            PValues.Add(objGroup.GetEnableFeature("LoadRemoteSCADAHostServers"))

            values(215) = objGroup.GetEnableFeature("AddRemoteSCADAHostServers")
            PNames.Add("AddRemoteSCADAHostServers")
            PValues.Add(objGroup.GetEnableFeature("AddRemoteSCADAHostServers"))

            values(216) = objGroup.GetEnableFeature("DeleteRemoteSCADAHostServers")
            PNames.Add("DeleteRemoteSCADAHostServers")
            PValues.Add(objGroup.GetEnableFeature("DeleteRemoteSCADAHostServers"))

            ' Positions 217 to 220 are positional only. The named list goes straight from
            ' DeleteRemoteSCADAHostServers to AddAlarmsProgrammatically.
            values(217) = objGroup.GetEnableFeature("GetOptionLoadDefaultRemoteSCADAHostServersConfiguration")
            values(218) = objGroup.GetEnableFeature("GetOptionRemoteSCADAHostServersConfigurationFilePath")
            values(219) = objGroup.GetEnableFeature("SetOptionLoadDefaultRemoteSCADAHostServersConfiguration")
            values(220) = objGroup.GetEnableFeature("SetOptionRemoteSCADAHostServersConfigurationFilePath")

            ' Slot 221 is the only alarm-adding flag. The other alarm editing flags come after the
            ' prefix lists, at 226 to 228.
            values(221) = objGroup.GetEnableFeature("AddAlarmsProgrammatically")
            PNames.Add("AddAlarmsProgrammatically")
            PValues.Add(objGroup.GetEnableFeature("AddAlarmsProgrammatically"))

            ' Positions 222 to 225 hold the prefix-based tag lists. They sit after the feature
            ' flags rather than beside positions 3 to 8, so placement in this array follows append
            ' order, not topic. New positional entries belong after the last index used.
            values(222) = objGroup.ReadTagsThatStartWithIncludeList
            ' These prefix lists are copied as objects like the earlier include and disable lists.
            ' Read takes 222 and 223, write 224 and 225.
            PNames.Add("ReadTagsThatStartWithIncludeList")
            PValues.Add(objGroup.ReadTagsThatStartWithIncludeList)

            values(223) = objGroup.ReadTagsThatStartWithDisableList
            PNames.Add("ReadTagsThatStartWithDisableList")
            PValues.Add(objGroup.ReadTagsThatStartWithDisableList)

            values(224) = objGroup.WriteTagsThatStartWithIncludeList
            PNames.Add("WriteTagsThatStartWithIncludeList")
            PValues.Add(objGroup.WriteTagsThatStartWithIncludeList)

            values(225) = objGroup.WriteTagsThatStartWithDisableList
            PNames.Add("WriteTagsThatStartWithDisableList")
            PValues.Add(objGroup.WriteTagsThatStartWithDisableList)

            ' Deleting alarms and adding or editing alarm comments fill 226 to 228 as dual
            ' entries.
            values(226) = objGroup.GetEnableFeature("DeleteAlarms")
            PNames.Add("DeleteAlarms")
            PValues.Add(objGroup.GetEnableFeature("DeleteAlarms"))

            values(227) = objGroup.GetEnableFeature("AddAlarmComments")
            PNames.Add("AddAlarmComments")
            PValues.Add(objGroup.GetEnableFeature("AddAlarmComments"))

            values(228) = objGroup.GetEnableFeature("EditAlarmComments")
            PNames.Add("EditAlarmComments")
            PValues.Add(objGroup.GetEnableFeature("EditAlarmComments"))

            ' Browsing uses a triplet at 229 to 231 with DisableAll followed by prefix-based
            ' include and disable lists only. Unlike reading and writing, it has no plain
            ' IncludeList or DisableList.
            values(229) = objGroup.BrowseTagsDisableAll
            PNames.Add("BrowseTagsDisableAll")
            PValues.Add(objGroup.BrowseTagsDisableAll)

            values(230) = objGroup.BrowseTagsThatStartWithIncludeList
            PNames.Add("BrowseTagsThatStartWithIncludeList")
            PValues.Add(objGroup.BrowseTagsThatStartWithIncludeList)

            values(231) = objGroup.BrowseTagsThatStartWithDisableList
            PNames.Add("BrowseTagsThatStartWithDisableList")
            PValues.Add(objGroup.BrowseTagsThatStartWithDisableList)

            ' These are the broad option flags at 232 and 233, separate from the per-option
            ' permissions at 97 to 194. Here Set comes before Get, the reverse of the per-option
            ' blocks.
            values(232) = objGroup.GetEnableFeature("SetOptions")
            PNames.Add("SetOptions")
            PValues.Add(objGroup.GetEnableFeature("SetOptions"))

            values(233) = objGroup.GetEnableFeature("GetOptions")
            PNames.Add("GetOptions")
            PValues.Add(objGroup.GetEnableFeature("GetOptions"))

            ' Custom object entries fill 234 to 238 as names, set, get, delete and clear.
            values(234) = objGroup.GetEnableFeature("GetCustomObjectNames")
            PNames.Add("GetCustomObjectNames")
            PValues.Add(objGroup.GetEnableFeature("GetCustomObjectNames"))

            values(235) = objGroup.GetEnableFeature("SetCustomObject")
            PNames.Add("SetCustomObject")
            PValues.Add(objGroup.GetEnableFeature("SetCustomObject"))

            values(236) = objGroup.GetEnableFeature("GetCustomObject")
            PNames.Add("GetCustomObject")
            PValues.Add(objGroup.GetEnableFeature("GetCustomObject"))

            values(237) = objGroup.GetEnableFeature("DeleteCustomObject")
            PNames.Add("DeleteCustomObject")
            PValues.Add(objGroup.GetEnableFeature("DeleteCustomObject"))

            values(238) = objGroup.GetEnableFeature("ClearCustomObjects")
            PNames.Add("ClearCustomObjects")
            PValues.Add(objGroup.GetEnableFeature("ClearCustomObjects"))

            ' File browsing at 239 and the update flag at 240 are the last dual entries before the
            ' constant slot at 241.
            values(239) = objGroup.GetEnableFeature("BrowseFiles")
            PNames.Add("BrowseFiles")
            PValues.Add(objGroup.GetEnableFeature("BrowseFiles"))

            values(240) = objGroup.GetEnableFeature("UpdateOASVersion")
            PNames.Add("UpdateOASVersion")
            PValues.Add(objGroup.GetEnableFeature("UpdateOASVersion"))

            ' Position 241 holds a constant False and has no named counterpart. Keeping the slot
            ' stops every later index from shifting down by one, which would make positional
            ' callers read positions 242 onward as the wrong settings.
            values(241) = False


            ' Driver operations take 242 to 246, followed by a driver triplet at 247 to 249. That
            ' triplet uses the same DisableAll and prefix-list layout as browsing.
            values(242) = objGroup.GetEnableFeature("AddDriver")
            PNames.Add("AddDriver")
            PValues.Add(objGroup.GetEnableFeature("AddDriver"))

            values(243) = objGroup.GetEnableFeature("DeleteDriver")
            PNames.Add("DeleteDriver")
            PValues.Add(objGroup.GetEnableFeature("DeleteDriver"))

            values(244) = objGroup.GetEnableFeature("GetDriverNames")
            PNames.Add("GetDriverNames")
            PValues.Add(objGroup.GetEnableFeature("GetDriverNames"))

            values(245) = objGroup.GetEnableFeature("SetDriverParameter")
            PNames.Add("SetDriverParameter")
            PValues.Add(objGroup.GetEnableFeature("SetDriverParameter"))

            values(246) = objGroup.GetEnableFeature("GetDriverParameter")
            PNames.Add("GetDriverParameter")
            PValues.Add(objGroup.GetEnableFeature("GetDriverParameter"))

            ' The driver triplet is read from plain properties, not from GetEnableFeature, like
            ' the other tag and browse lists.
            values(247) = objGroup.DriversDisableAll
            PNames.Add("DriversDisableAll")
            PValues.Add(objGroup.DriversDisableAll)

            values(248) = objGroup.DriversThatStartWithIncludeList
            PNames.Add("DriversThatStartWithIncludeList")
            PValues.Add(objGroup.DriversThatStartWithIncludeList)

            values(249) = objGroup.DriversThatStartWithDisableList
            PNames.Add("DriversThatStartWithDisableList")
            PValues.Add(objGroup.DriversThatStartWithDisableList)

            ' The positional slot holds a display string: No_x_Access becomes "No Access", and any
            ' value outside the three listed cases falls back to its ToString text. The named list
            ' below stores the enum value itself, so the two formats carry different types for
            ' this one setting.
            Select Case objGroup.DashboardAccessLevel
                ' Example: an Admin group puts "Admin" in slot 250. A value not named in the cases
                ' below, if the enum has one, goes through ToString, so its text is the enum
                ' member name.
                Case ClassOASProperties.DashboardAccessTypes.Admin
                    values(250) = "Admin"
                Case ClassOASProperties.DashboardAccessTypes.Access
                    values(250) = "Access"
                Case ClassOASProperties.DashboardAccessTypes.No_x_Access
                    values(250) = "No Access"
                Case Else
                    values(250) = objGroup.DashboardAccessLevel.ToString
            End Select
            ' The named entry is added after the Select Case, so PNames and PValues stay paired
            ' whichever branch ran.
            PNames.Add("DashboardAccessLevel")
            PValues.Add(objGroup.DashboardAccessLevel)

            ' Data route entries at 251 to 257 follow the seven-slot order used by data logging
            ' and the other blocks: names, add, delete, set, get, save, load.
            values(251) = objGroup.GetEnableFeature("GetDataRouteGroupNames")
            PNames.Add("GetDataRouteGroupNames")
            PValues.Add(objGroup.GetEnableFeature("GetDataRouteGroupNames"))

            values(252) = objGroup.GetEnableFeature("AddDataRouteGroup")
            PNames.Add("AddDataRouteGroup")
            PValues.Add(objGroup.GetEnableFeature("AddDataRouteGroup"))

            values(253) = objGroup.GetEnableFeature("DeleteDataRouteGroup")
            PNames.Add("DeleteDataRouteGroup")
            PValues.Add(objGroup.GetEnableFeature("DeleteDataRouteGroup"))

            values(254) = objGroup.GetEnableFeature("SetDataRouteParameter")
            PNames.Add("SetDataRouteParameter")
            PValues.Add(objGroup.GetEnableFeature("SetDataRouteParameter"))

            values(255) = objGroup.GetEnableFeature("GetDataRouteParameter")
            PNames.Add("GetDataRouteParameter")
            PValues.Add(objGroup.GetEnableFeature("GetDataRouteParameter"))

            values(256) = objGroup.GetEnableFeature("SaveDataRouteConfiguration")
            PNames.Add("SaveDataRouteConfiguration")
            PValues.Add(objGroup.GetEnableFeature("SaveDataRouteConfiguration"))

            ' Slot 257 is the highest index written. A longer SecurityParameterTypesArray leaves
            ' its extra slots unfilled.
            values(257) = objGroup.GetEnableFeature("LoadDataRouteConfiguration")
            PNames.Add("LoadDataRouteConfiguration")
            PValues.Add(objGroup.GetEnableFeature("LoadDataRouteConfiguration"))

            ' From here on the entries are named only and have no positional slot, so callers
            ' asking for Version below 2 cannot see them. New settings can be added in this
            ' section without disturbing the positional layout.
            PNames.Add("ExportDataLoggingPassword")
            ' Both export password flags come from GetEnableFeature, like the other feature
            ' entries, and exist only in the named list.
            PValues.Add(objGroup.GetEnableFeature("ExportDataLoggingPassword"))

            PNames.Add("ExportAlarmLoggingPassword")
            PValues.Add(objGroup.GetEnableFeature("ExportAlarmLoggingPassword"))

            ' The MCP entries are each read once and added once, so here name and value are side
            ' by side on consecutive lines with no positional slot.
            PNames.Add("MCPAccess")
            PValues.Add(objGroup.GetEnableFeature("MCPAccess"))
            PNames.Add("MCPReadTags")
            PValues.Add(objGroup.GetEnableFeature("MCPReadTags"))
            PNames.Add("MCPBrowseTags")
            PValues.Add(objGroup.GetEnableFeature("MCPBrowseTags"))
            PNames.Add("MCPGetTagProperties")
            PValues.Add(objGroup.GetEnableFeature("MCPGetTagProperties"))
            PNames.Add("MCPGetSystemStatus")
            PValues.Add(objGroup.GetEnableFeature("MCPGetSystemStatus"))
            PNames.Add("MCPGetAlarms")
            PValues.Add(objGroup.GetEnableFeature("MCPGetAlarms"))
            PNames.Add("MCPGetTrendData")
            ' MCPGetTrendData is the last named entry. A setting added after it only lengthens the
            ' named list and leaves every earlier name in place.
            PValues.Add(objGroup.GetEnableFeature("MCPGetTrendData"))

            ' Any Version below 2, including 0 and negative values, gets the positional array.
            ' Versions 2 and above get the named list.
            If Version >= 2 Then
                ' A fresh ClassOASProperties instance is created only to call
                ' ConvertPropertiesToArray. It carries no state from this method other than what
                ' is passed in.
                Dim Prop As New ClassOASProperties
                ' Holds one ClassProperty per named entry, in PNames order, and is the only input
                ' given to the conversion.
                Dim lstProperties As New List(Of BrateRa.ClassProperty)

                ' PNames and PValues are paired by index. Every Add to one needs a matching Add to
                ' the other, in the same order. A missed pair shifts every later value onto the
                ' wrong name without raising an error.
                For I = 0 To PNames.Count - 1
                    ' A new object is created on every pass, so each list entry is a separate
                    ' ClassProperty rather than one object reused and overwritten.
                    Dim objProperty As New BrateRa.ClassProperty
                    objProperty.PropName = PNames(I)
                    ' The value goes in as the same boxed object held in PValues. For example,
                    ' DashboardAccessLevel arrives here as the enum value and not as the display
                    ' text used in slot 250.
                    objProperty.PropValue = PValues(I)
                    lstProperties.Add(objProperty)
                Next

                ' The named reply is a two-element array: "Success" followed by whatever
                ' ConvertPropertiesToArray produces. ConvertPropertiesVersion and UseProtobuf are
                ' passed straight through and have no effect on the positional path.
                Return {"Success", Prop.ConvertPropertiesToArray(lstProperties, ConvertPropertiesVersion, UseProtobuf)}

            Else
                ' The positional reply is the whole values array, with length equal to the first
                ' dimension of SecurityParameterTypesArray. Callers can tell it from an error
                ' reply by its first element and by having far more than two elements.
                Return values
            End If
        Catch ex As Exception
            ' Only ex.Message is logged, and the caller gets a fixed message without it. An
            ' exception part-way through building either list discards everything gathered so far,
            ' so a partly filled array is never returned.
            If m_LogErrors Then LogError("ModuleCommon: SecureGetSecurity_Parameter_Values: Main Exception: " & ex.Message)
            ' Same two-element error shape as the other failures, so a positional caller reading
            ' index 2 or beyond must first check element 0.
            Return {"Error", "Error Getting Security Parameters"}
        End Try
    End Function


#End Region



End Class
