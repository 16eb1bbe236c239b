' Holds the shared security state and the helpers that act on it: the current ClassSecurities with
' a version counter, a one-time administrator setup from a file, identifier validation, tag read
' and write filtering, the table of security parameter type names, and listing and adding security
' groups. Most results go back as string arrays whose first element is "Success" or "Error"; after
' "Error" the second element carries the message. Securities must be assigned before the tag
' checks, the group listing or the group add are given real input, since each of them dereferences
' it. loadAdminSetFile creates Securities when it is missing. SetParameterStrings must run before
' the parameter name table is read. Successful admin setup and group adds are persisted through
' localSaveSecurityConfiguration.
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text

Partial Friend Class OASSecurity
	Friend Shared m_SecurityConfigurationFilePath As String = ""
	Friend Shared SystemErrorsSecurityWriteTags As New Dictionary(Of String, String)

	''' <summary>
	''' Backing field for Securities. Assign it through the property rather than directly, so that
	''' the read-access version is bumped.
	''' </summary>
	Private Shared m_Securities As ClassSecurities
	''' <summary>
	''' Counter of read-access changes. It is written only through Interlocked and read only through
	''' Volatile, so updates from several threads are not lost and readers see the latest value.
	''' </summary>
	Private Shared m_ReadAccessVersion As Integer
	Friend Shared Property Securities() As ClassSecurities
		Get
			Return m_Securities
		End Get
		Set(ByVal Value As ClassSecurities)
			' The version is bumped on every assignment, even when the same instance is assigned
			' again. A reader that stored the previous value can compare it to notice that the
			' securities may differ.
			m_Securities = Value
			ReadAccessChanged()
		End Set
	End Property

	Friend Shared ReadOnly Property ReadAccessVersion() As Integer
		Get
			Return System.Threading.Volatile.Read(m_ReadAccessVersion)
		End Get
	End Property

	''' <summary>
	''' Can be called on its own when the contents of Securities change in place, so that readers
	''' comparing ReadAccessVersion still see a change.
	''' </summary>
	Friend Shared Sub ReadAccessChanged()
		Threading.Interlocked.Increment(m_ReadAccessVersion)
	End Sub

	''' <summary>
	''' Sets the administrator from the one-time FENREVEL.AdminSet file in configFilesDir, then
	''' deletes the file. Every failure is swallowed, so a missing, unreadable or invalid file
	''' leaves the current security untouched.
	''' </summary>
	Friend Shared Sub loadAdminSetFile()
		Try

			' The file is decoded as UTF-16 (Encoding.Unicode), so it must be written in that
			' encoding for the separator search below to match.
			Dim fileBytes() As Byte = System.IO.File.ReadAllBytes(FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & "FENREVEL.AdminSet")
			Dim s As String = System.Text.Encoding.Unicode.GetString(fileBytes)

			' The text is split at the first "_|_". For "admin_|_pw1", place is 5, which gives the
			' name "admin" and the password "pw1".
			Dim place As Integer = s.IndexOf("_|_")


			' A result of 0 means the text starts with the separator, and -1 means there is no
			' separator. In both cases nothing is set, so the name must be at least one character.
			If place > 0 Then
				Dim nameStr As String = ""
				Dim passStr As String = ""
				nameStr = s.Remove(place)
				passStr = s.Substring(place + 3)

				' ValidateID rejects "_" and "|", so a password that itself contains "_|_" fails
				' here. Both checks must return exactly "Success"; any message text means failure.
				If ValidateID(nameStr, "Username") = "Success" And ValidateID(passStr, "Password") = "Success" Then
					If Securities Is Nothing Then
						Securities = New ClassSecurities
					End If

					Securities.CheckIfSet()

					' The administrator is saved to the configuration only after both values pass
					' validation.
					Securities.SetAdminUser(nameStr, passStr)
					localSaveSecurityConfiguration()
				End If
			End If
		Catch ex As Exception

		End Try

		' Deletion runs in its own Try, after the first one. The file is therefore removed even
		' when reading, parsing or validation failed, and it never applies twice.
		Try
			IO.File.Delete(FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & "FENREVEL.AdminSet")
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Returns "Success" or a message naming paramName. A paramName starting with "Field" allows a
	''' blank value, which passes as "Success". Any other paramName returns "&lt;paramName&gt;
	''' cannot be blank" for an empty value. Values longer than 60 characters fail before the
	''' character scan runs.
	''' </summary>
	Friend Shared Function ValidateID(ByVal value As String, ByVal paramName As String) As String
		Dim chars() As Char
		Dim Pass As Boolean

		If Not paramName.StartsWith("Field") Then
			If value.Length < 1 Then
				Return paramName & " cannot be blank"
			End If
		End If

		If value.Length < 1 Then
			Return "Success"
		End If

		If value.Length > 60 Then
			Return value & " length must be less than or equal to 60 characters"
		End If

		chars = value.ToCharArray


		' Pass becomes True as soon as a character falls in a rejected range, which is the failure
		' case. The scan stops at the first bad character.
		Pass = False
		For Each c As Char In chars
			' Rejects control characters below the space character. The space itself passes.
			If c < " "c Then
				Pass = True
				Exit For
			ElseIf c = """"c Then
				Pass = True
				Exit For
			ElseIf c > Chr(41) AndAlso c < "0"c Then
				Pass = True
				Exit For
			ElseIf c > "9"c AndAlso c < "A"c Then
				Pass = True
				Exit For
			ElseIf c > "Z"c AndAlso c < "a"c Then
				Pass = True
				Exit For
			ElseIf c > "z"c Then
				Pass = True
				Exit For
			End If
		Next
		If Pass Then
			Return paramName & " can only contain letters upper case or lower case, numbers, spaces, and the following characters ! # $ % & ' ( )"
		Else
			Return "Success"
		End If

	End Function
	''' <summary>
	''' Returns "Success" followed by the non-empty tag names left after Securities.CheckReadTags
	''' runs with the given user and encrypted password. A null Tags array returns just {"Success"}
	''' without touching Securities. localMasterOverride is passed through to that check.
	''' </summary>
	Friend Shared Function localCheckTagAccessRead(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal UserNameToCheck As String, ByVal EncryptedPasswordToCheck As String, ByVal Tags() As String, ByVal localMasterOverride As Boolean) As String()
		Dim Returnvalue(0) As String
		Dim Tag As String
		Dim Tagsource() As ClassClientTagDataSource
		Dim noAccess As Boolean

		If Tags Is Nothing Then
			Returnvalue(0) = "Success"
			Return Returnvalue
		End If

		Tags = Securities.CheckReadTags(UserNameToCheck, EncryptedPasswordToCheck, Tags, Tagsource, "", True, localMasterOverride, noAccess)

		' CheckReadTags can return Nothing, which is reported as plain {"Success"} with no tags.
		If Tags Is Nothing Then
			Returnvalue(0) = "Success"
			Return Returnvalue
		End If

		Dim TagList As New List(Of String)

		TagList.Add("Success")
		' Blank entries are dropped rather than returned. For example, {"A","","B"} from
		' CheckReadTags becomes {"Success","A","B"}.
		For Each Tag In Tags
			If Tag <> "" Then
				TagList.Add(Tag)
			End If
		Next

		Return TagList.ToArray()

	End Function

	''' <summary>
	''' Unlike the read check, this one builds its result from the same Tags array after
	''' CheckWriteTags has run, not from a returned array. Whatever the call leaves in Tags decides
	''' the outcome. When ModuleCommon.SecurityEnableAll is set, no check is made and every
	''' non-empty input tag comes back.
	''' </summary>
	Friend Shared Function localCheckTagAccessWrite(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal UserNameToCheck As String, ByVal EncryptedPasswordToCheck As String, ByVal Tags() As String) As String()
		Dim Returnvalue(0) As String
		Dim Tag As String

		If Tags Is Nothing Then
			Returnvalue(0) = "Success"
			Return Returnvalue
		End If

		If Not ModuleCommon.SecurityEnableAll Then
			' Values(Tags.GetLength(0)) declares an upper bound, so it has one more slot than
			' Tags. For 3 tags it has 4 elements. The array is only passed to satisfy
			' CheckWriteTags.
			Dim Values(Tags.GetLength(0)) As Object
			Securities.CheckWriteTags(UserNameToCheck, EncryptedPasswordToCheck, "", Tags, Values, False)
		End If

		If Tags Is Nothing Then
			Returnvalue(0) = "Success"
			Return Returnvalue
		End If

		Dim TagList As New List(Of String)

		' The layout matches the read check: "Success" first, then the remaining non-empty tag
		' names.
		TagList.Add("Success")
		For Each Tag In Tags
			If Tag <> "" Then
				TagList.Add(Tag)
			End If
		Next

		Return TagList.ToArray()
	End Function


	''' <summary>
	''' Table of security parameter type names, filled by SetParameterStrings. It stays Nothing
	''' until that runs.
	''' </summary>
	Friend Shared SecurityParameterTypesArray() As String
	Friend Shared HasLegacyFilePath As Boolean

	''' <summary>
	''' ReDim with an upper bound of 257 creates 258 slots, indexes 0 through 257, and discards any
	''' earlier contents. Each index is assigned exactly once. Adding a name means raising the bound
	''' and appending at the next index, so the existing names keep their positions.
	''' </summary>
	Friend Shared Sub SetParameterStrings()
		ReDim SecurityParameterTypesArray(257)
		SecurityParameterTypesArray(0) = "ReturnSuccess"
		SecurityParameterTypesArray(1) = "GroupName"
		SecurityParameterTypesArray(2) = "EnableAll"

		' Tag, trend and alarm-group rights come in sets of DisableAll, IncludeList and
		' DisableList. The alarm sets add minimum and maximum priority entries.
		SecurityParameterTypesArray(3) = "ReadTagsDisableAll"
		SecurityParameterTypesArray(4) = "ReadTagsIncludeList"
		SecurityParameterTypesArray(5) = "ReadTagsDisableList"

		SecurityParameterTypesArray(6) = "WriteTagsDisableAll"
		SecurityParameterTypesArray(7) = "WriteTagsIncludeList"
		SecurityParameterTypesArray(8) = "WriteTagsDisableList"

		SecurityParameterTypesArray(9) = "TrendRealTimeDisableAll"
		SecurityParameterTypesArray(10) = "TrendRealTimeIncludeList"
		SecurityParameterTypesArray(11) = "TrendRealTimeDisableList"

		SecurityParameterTypesArray(12) = "TrendHistoryDisableAll"
		SecurityParameterTypesArray(13) = "TrendHistoryIncludeList"
		SecurityParameterTypesArray(14) = "TrendHistoryDisableList"

		SecurityParameterTypesArray(15) = "AlarmAckGroupsDisableAll"
		SecurityParameterTypesArray(16) = "AlarmAckGroupsIncludeList"
		SecurityParameterTypesArray(17) = "AlarmAckGroupsDisableList"
		SecurityParameterTypesArray(18) = "AlarmAckMinPriority"
		SecurityParameterTypesArray(19) = "AlarmAckMaxPriority"

		SecurityParameterTypesArray(20) = "AlarmRealTimeGroupsDisableAll"
		SecurityParameterTypesArray(21) = "AlarmRealTimeGroupsIncludeList"
		SecurityParameterTypesArray(22) = "AlarmRealTimeGroupsDisableList"
		' The "ThatStartWith" entries sit after the operation names rather than beside their plain
		' read and write counterparts, so the index alone does not group related rights.
		SecurityParameterTypesArray(23) = "AlarmRealTimeMinPriority"
		SecurityParameterTypesArray(24) = "AlarmRealTimeMaxPriority"

		SecurityParameterTypesArray(25) = "AlarmHistoryGroupsDisableAll"
		SecurityParameterTypesArray(26) = "AlarmHistoryGroupsIncludeList"
		SecurityParameterTypesArray(27) = "AlarmHistoryGroupsDisableList"
		SecurityParameterTypesArray(28) = "AlarmHistoryMinPriority"
		SecurityParameterTypesArray(29) = "AlarmHistoryMaxPriority"


		SecurityParameterTypesArray(30) = "StartRuntime"
		SecurityParameterTypesArray(31) = "StopRuntime"
		SecurityParameterTypesArray(32) = "GetSystemStatus"
		SecurityParameterTypesArray(33) = "BrowseOPCServers"
		SecurityParameterTypesArray(34) = "GetNetworkNodeNames"
		SecurityParameterTypesArray(35) = "GetAlarmGroupNames"

		SecurityParameterTypesArray(36) = "AddTagGroup"
		SecurityParameterTypesArray(37) = "AddTag"
		SecurityParameterTypesArray(38) = "DeleteTagGroup"
		SecurityParameterTypesArray(39) = "RenameTagGroup"
		SecurityParameterTypesArray(40) = "DeleteTag"
		SecurityParameterTypesArray(41) = "DeleteAllTags"
		SecurityParameterTypesArray(42) = "GetTagGroupNames"
		SecurityParameterTypesArray(43) = "GetTagNames"
		SecurityParameterTypesArray(44) = "SetTagParameter"
		SecurityParameterTypesArray(45) = "GetTagParameter"
		SecurityParameterTypesArray(46) = "SaveTagConfiguration"
		SecurityParameterTypesArray(47) = "LoadTagConfiguration"
		SecurityParameterTypesArray(48) = "GetTrendPointTagNames"
		SecurityParameterTypesArray(49) = "GetHistoryTagNames"

		SecurityParameterTypesArray(50) = "GetDataLoggingGroupNames"
		SecurityParameterTypesArray(51) = "AddDataLoggingGroup"
		SecurityParameterTypesArray(52) = "DeleteDataLoggingGroup"
		SecurityParameterTypesArray(53) = "SetDataLoggingParameter"
		SecurityParameterTypesArray(54) = "GetDataLoggingParameter"
		SecurityParameterTypesArray(55) = "SaveDataLoggingConfiguration"
		SecurityParameterTypesArray(56) = "LoadDataLoggingConfiguration"

		SecurityParameterTypesArray(57) = "GetAlarmLoggingGroupNames"
		SecurityParameterTypesArray(58) = "AddAlarmLoggingGroup"
		SecurityParameterTypesArray(59) = "DeleteAlarmLoggingGroup"
		SecurityParameterTypesArray(60) = "SetAlarmLoggingParameter"
		SecurityParameterTypesArray(61) = "GetAlarmLoggingParameter"
		SecurityParameterTypesArray(62) = "SaveAlarmLoggingConfiguration"
		SecurityParameterTypesArray(63) = "LoadAlarmLoggingConfiguration"

		SecurityParameterTypesArray(64) = "GetAlarmNotificationGroupNames"
		SecurityParameterTypesArray(65) = "AddAlarmNotificationGroup"
		SecurityParameterTypesArray(66) = "DeleteAlarmNotificationGroup"
		SecurityParameterTypesArray(67) = "SetAlarmNotificationParameter"
		SecurityParameterTypesArray(68) = "GetAlarmNotificationParameter"
		SecurityParameterTypesArray(69) = "SaveAlarmNotificationConfiguration"
		SecurityParameterTypesArray(70) = "LoadAlarmNotificationConfiguration"

		SecurityParameterTypesArray(71) = "GetReportNames"
		SecurityParameterTypesArray(72) = "AddReport"
		SecurityParameterTypesArray(73) = "DeleteReport"
		SecurityParameterTypesArray(74) = "SetReportParameter"
		SecurityParameterTypesArray(75) = "GetReportParameter"
		SecurityParameterTypesArray(76) = "SaveReportConfiguration"
		SecurityParameterTypesArray(77) = "LoadReportConfiguration"

		SecurityParameterTypesArray(78) = "GetRecipeNames"
		SecurityParameterTypesArray(79) = "AddRecipe"
		SecurityParameterTypesArray(80) = "DeleteRecipe"
		SecurityParameterTypesArray(81) = "SetRecipeParameter"
		SecurityParameterTypesArray(82) = "GetRecipeParameter"
		SecurityParameterTypesArray(83) = "SaveRecipeConfiguration"
		SecurityParameterTypesArray(84) = "LoadRecipeConfiguration"

		SecurityParameterTypesArray(85) = "GetSecurityGroupNames"
		SecurityParameterTypesArray(86) = "AddSecurityGroup"
		SecurityParameterTypesArray(87) = "RemoveSecurityGroup"
		SecurityParameterTypesArray(88) = "SetSecurityParameter"
		SecurityParameterTypesArray(89) = "GetSecurityParameter"
		SecurityParameterTypesArray(90) = "GetSecurityUserNames"
		SecurityParameterTypesArray(91) = "AddUser"
		SecurityParameterTypesArray(92) = "RemoveUser"
		SecurityParameterTypesArray(93) = "SetUserParameter"
		SecurityParameterTypesArray(94) = "GetUserParameter"
		SecurityParameterTypesArray(95) = "SaveSecurity"
		SecurityParameterTypesArray(96) = "LoadSecurity"

		SecurityParameterTypesArray(97) = "GetOptionsMaximumDataLoggingRecords"
		SecurityParameterTypesArray(98) = "GetOptionsMaximumAlarmLoggingRecords"
		SecurityParameterTypesArray(99) = "GetOptionsRetainAllRealtimeAlarms"
		SecurityParameterTypesArray(100) = "GetOptionsRemoveOldAlarmsHours"
		SecurityParameterTypesArray(101) = "GetOptionsDelayForAlarmLoggingAndNotification"
		SecurityParameterTypesArray(102) = "GetOptionsClearHiAndLoAlarms"
		SecurityParameterTypesArray(103) = "GetOptionsWriteWhenBad"
		SecurityParameterTypesArray(104) = "GetOptionsOEMCode"
		SecurityParameterTypesArray(105) = "GetOptionsLimitDiskBuffering"
		SecurityParameterTypesArray(106) = "GetOptionsLimitDiskBufferingTime"
		SecurityParameterTypesArray(107) = "GetOptionsClientPacketRate"

		SecurityParameterTypesArray(108) = "GetOptionsIncludeOPCErrorsInAlarms"
		SecurityParameterTypesArray(109) = "GetOptionsIncludeOPCErrorsInErrorLog"
		SecurityParameterTypesArray(110) = "GetOptionsIncludeTagErrorsInAlarms"
		SecurityParameterTypesArray(111) = "GetOptionsIncludeTagErrorsInErrorLog"
		SecurityParameterTypesArray(112) = "GetOptionsDeleteLogErrors"
		SecurityParameterTypesArray(113) = "GetOptionsDeleteLogErrorsDays"
		SecurityParameterTypesArray(114) = "GetOptionsEnableTimeOnAndCountFile"
		SecurityParameterTypesArray(115) = "GetOptionsTimeOnAndCountFilePath"
		SecurityParameterTypesArray(116) = "GetOptionsEnableRetainTrendsFile"
		SecurityParameterTypesArray(117) = "GetOptionsRetainTrendsFilePath"
		SecurityParameterTypesArray(118) = "GetOptionsEnableRetainAlarmsFile"
		SecurityParameterTypesArray(119) = "GetOptionsRetainAlarmsFilePath"
		SecurityParameterTypesArray(120) = "GetOptionsStoreDataLogBufferToDisk"
		SecurityParameterTypesArray(121) = "GetOptionsStoreDataLogBufferPath"
		SecurityParameterTypesArray(122) = "GetOptionLoadDefaultTagConfiguration"
		SecurityParameterTypesArray(123) = "GetOptionTagConfigurationFilePath"
		SecurityParameterTypesArray(124) = "GetOptionLoadDefaultDBConfiguration"
		SecurityParameterTypesArray(125) = "GetOptionDBConfigurationFilePath"
		SecurityParameterTypesArray(126) = "GetOptionLoadDefaultAlarmDBConfiguration"
		SecurityParameterTypesArray(127) = "GetOptionAlarmDBConfigurationFilePath"
		SecurityParameterTypesArray(128) = "GetOptionLoadDefaultAlarmNotificationConfiguration"
		SecurityParameterTypesArray(129) = "GetOptionAlarmNotificationConfigurationFilePath"
		SecurityParameterTypesArray(130) = "GetOptionLoadDefaultReportConfiguration"
		SecurityParameterTypesArray(131) = "GetOptionReportConfigurationFilePath"
		SecurityParameterTypesArray(132) = "GetOptionLoadDefaultRecipeConfiguration"
		SecurityParameterTypesArray(133) = "GetOptionRecipeConfigurationFilePath"
		SecurityParameterTypesArray(134) = "GetOptionLoadDefaultSecurityConfiguration"
		SecurityParameterTypesArray(135) = "GetOptionSecurityConfigurationFilePath"
		SecurityParameterTypesArray(136) = "GetOptionAutoRuntime"
		SecurityParameterTypesArray(137) = "GetOptionStartRuntimeDelay"
		SecurityParameterTypesArray(138) = "GetOptionOPCServerWatchDogRate"
		SecurityParameterTypesArray(139) = "GetOptionTimeStampFromOPC"
		SecurityParameterTypesArray(140) = "GetOptionLogErrors"
		SecurityParameterTypesArray(141) = "GetOptionLogErrorsPath"
		SecurityParameterTypesArray(142) = "GetOptionLogTransactions"
		SecurityParameterTypesArray(143) = "GetOptionLogTransactionsPath"
		SecurityParameterTypesArray(144) = "GetOptionsServiceUserName"
		SecurityParameterTypesArray(145) = "GetOptionsEncryptedServicePassword"

		SecurityParameterTypesArray(146) = "SetOptionsMaximumDataLoggingRecords"
		SecurityParameterTypesArray(147) = "SetOptionsMaximumAlarmLoggingRecords"
		SecurityParameterTypesArray(148) = "SetOptionsRetainAllRealtimeAlarms"
		SecurityParameterTypesArray(149) = "SetOptionsRemoveOldAlarmsHours"
		SecurityParameterTypesArray(150) = "SetOptionsDelayForAlarmLoggingAndNotification"
		SecurityParameterTypesArray(151) = "SetOptionsClearHiAndLoAlarms"
		SecurityParameterTypesArray(152) = "SetOptionsWriteWhenBad"
		SecurityParameterTypesArray(153) = "SetOptionsOEMCode"
		SecurityParameterTypesArray(154) = "SetOptionsLimitDiskBuffering"
		SecurityParameterTypesArray(155) = "SetOptionsLimitDiskBufferingTime"
		SecurityParameterTypesArray(156) = "SetOptionsClientPacketRate"
		SecurityParameterTypesArray(157) = "SetOptionsIncludeOPCErrorsInAlarms"
		SecurityParameterTypesArray(158) = "SetOptionsIncludeOPCErrorsInErrorLog"
		SecurityParameterTypesArray(159) = "SetOptionsIncludeTagErrorsInAlarms"
		SecurityParameterTypesArray(160) = "SetOptionsIncludeTagErrorsInErrorLog"
		SecurityParameterTypesArray(161) = "SetOptionsDeleteLogErrors"
		SecurityParameterTypesArray(162) = "SetOptionsDeleteLogErrorsDays"
		SecurityParameterTypesArray(163) = "SetOptionsEnableTimeOnAndCountFile"
		SecurityParameterTypesArray(164) = "SetOptionsTimeOnAndCountFilePath"
		SecurityParameterTypesArray(165) = "SetOptionsEnableRetainTrendsFile"
		SecurityParameterTypesArray(166) = "SetOptionsRetainTrendsFilePath"
		SecurityParameterTypesArray(167) = "SetOptionsEnableRetainAlarmsFile"
		SecurityParameterTypesArray(168) = "SetOptionsRetainAlarmsFilePath"
		SecurityParameterTypesArray(169) = "SetOptionsStoreDataLogBufferToDisk"
		SecurityParameterTypesArray(170) = "SetOptionsStoreDataLogBufferPath"
		SecurityParameterTypesArray(171) = "SetOptionLoadDefaultTagConfiguration"
		SecurityParameterTypesArray(172) = "SetOptionTagConfigurationFilePath"
		SecurityParameterTypesArray(173) = "SetOptionLoadDefaultDBConfiguration"
		SecurityParameterTypesArray(174) = "SetOptionDBConfigurationFilePath"
		SecurityParameterTypesArray(175) = "SetOptionLoadDefaultAlarmDBConfiguration"
		SecurityParameterTypesArray(176) = "SetOptionAlarmDBConfigurationFilePath"
		SecurityParameterTypesArray(177) = "SetOptionLoadDefaultAlarmNotificationConfiguration"
		SecurityParameterTypesArray(178) = "SetOptionAlarmNotificationConfigurationFilePath"
		SecurityParameterTypesArray(179) = "SetOptionLoadDefaultReportConfiguration"
		SecurityParameterTypesArray(180) = "SetOptionReportConfigurationFilePath"
		SecurityParameterTypesArray(181) = "SetOptionLoadDefaultRecipeConfiguration"
		SecurityParameterTypesArray(182) = "SetOptionRecipeConfigurationFilePath"
		SecurityParameterTypesArray(183) = "SetOptionLoadDefaultSecurityConfiguration"
		SecurityParameterTypesArray(184) = "SetOptionSecurityConfigurationFilePath"
		SecurityParameterTypesArray(185) = "SetOptionAutoRuntime"
		SecurityParameterTypesArray(186) = "SetOptionStartRuntimeDelay"
		SecurityParameterTypesArray(187) = "SetOptionOPCServerWatchDogRate"
		SecurityParameterTypesArray(188) = "SetOptionTimeStampFromOPC"
		SecurityParameterTypesArray(189) = "SetOptionLogErrors"
		SecurityParameterTypesArray(190) = "SetOptionLogErrorsPath"
		SecurityParameterTypesArray(191) = "SetOptionLogTransactions"
		SecurityParameterTypesArray(192) = "SetOptionLogTransactionsPath"
		SecurityParameterTypesArray(193) = "SetOptionsServiceUserName"
		SecurityParameterTypesArray(194) = "SetOptionsEncryptedServicePassword"
		SecurityParameterTypesArray(195) = "SaveOptions"
		SecurityParameterTypesArray(196) = "LoadOptions"
		SecurityParameterTypesArray(197) = "KillLicense"
		SecurityParameterTypesArray(198) = "GetAllowedTimeFrameSampleRates"
		SecurityParameterTypesArray(199) = "SetAllowedTimeFrameSampleRates"
		SecurityParameterTypesArray(200) = "GetOptionLoadDefaultUDPBroadcastConfiguration"
		SecurityParameterTypesArray(201) = "GetOptionUDPBroadcastConfigurationFilePath"
		SecurityParameterTypesArray(202) = "SetOptionLoadDefaultUDPBroadcastConfiguration"
		SecurityParameterTypesArray(203) = "SetOptionUDPBroadcastConfigurationFilePath"
		SecurityParameterTypesArray(204) = "SetUDPBroadcastParameters"
		SecurityParameterTypesArray(205) = "GetUDPBroadcastParameters"
		SecurityParameterTypesArray(206) = "AddUDPBroadcastIPAddress"
		SecurityParameterTypesArray(207) = "DeleteUDPBroadcastIPAddress"
		SecurityParameterTypesArray(208) = "GetUDPBroadcastIPAddresses"
		SecurityParameterTypesArray(209) = "LoadUDPBroadcast"
		SecurityParameterTypesArray(210) = "SaveUDPBroadcast"


		SecurityParameterTypesArray(211) = "GetRemoteSCADAHostServers"
		SecurityParameterTypesArray(212) = "SetRemoteSCADAHostServers"
		SecurityParameterTypesArray(213) = "SaveRemoteSCADAHostServers"
		SecurityParameterTypesArray(214) = "LoadRemoteSCADAHostServers"
		SecurityParameterTypesArray(215) = "AddRemoteSCADAHostServers"
		SecurityParameterTypesArray(216) = "DeleteRemoteSCADAHostServers"
		SecurityParameterTypesArray(217) = "GetOptionLoadDefaultRemoteSCADAHostServersConfiguration"
		SecurityParameterTypesArray(218) = "GetOptionRemoteSCADAHostServersConfigurationFilePath"
		SecurityParameterTypesArray(219) = "SetOptionLoadDefaultRemoteSCADAHostServersConfiguration"
		SecurityParameterTypesArray(220) = "SetOptionRemoteSCADAHostServersConfigurationFilePath"

		SecurityParameterTypesArray(221) = "AddAlarmsProgrammatically"
		SecurityParameterTypesArray(222) = "ReadTagsThatStartWithIncludeList"
		SecurityParameterTypesArray(223) = "ReadTagsThatStartWithDisableList"
		SecurityParameterTypesArray(224) = "WriteTagsThatStartWithIncludeList"
		SecurityParameterTypesArray(225) = "WriteTagsThatStartWithDisableList"
		SecurityParameterTypesArray(226) = "DeleteAlarms"
		SecurityParameterTypesArray(227) = "AddAlarmComments"
		SecurityParameterTypesArray(228) = "EditAlarmComments"

		SecurityParameterTypesArray(229) = "BrowseTagsDisableAll"
		SecurityParameterTypesArray(230) = "BrowseTagsThatStartWithIncludeList"
		SecurityParameterTypesArray(231) = "BrowseTagsThatStartWithDisableList"


		SecurityParameterTypesArray(232) = "SetOptions"
		SecurityParameterTypesArray(233) = "GetOptions"
		SecurityParameterTypesArray(234) = "GetCustomObjectNames"
		SecurityParameterTypesArray(235) = "SetCustomObject"
		SecurityParameterTypesArray(236) = "GetCustomObject"
		SecurityParameterTypesArray(237) = "DeleteCustomObject"
		SecurityParameterTypesArray(238) = "ClearCustomObjects"
		SecurityParameterTypesArray(239) = "BrowseFiles"
		SecurityParameterTypesArray(240) = "UpdateFENREVELVersion"
		SecurityParameterTypesArray(241) = "TransferFiles"

		SecurityParameterTypesArray(242) = "AddDriver"
		SecurityParameterTypesArray(243) = "DeleteDriver"
		SecurityParameterTypesArray(244) = "GetDriverNames"
		SecurityParameterTypesArray(245) = "SetDriverParameter"
		SecurityParameterTypesArray(246) = "GetDriverParameter"

		SecurityParameterTypesArray(247) = "DriversDisableAll"
		SecurityParameterTypesArray(248) = "DriversThatStartWithIncludeList"
		SecurityParameterTypesArray(249) = "DriversThatStartWithDisableList"
		SecurityParameterTypesArray(250) = "DashboardAccessLevel"

		SecurityParameterTypesArray(251) = "GetDataRouteGroupNames"
		SecurityParameterTypesArray(252) = "AddDataRouteGroup"
		SecurityParameterTypesArray(253) = "DeleteDataRouteGroup"
		SecurityParameterTypesArray(254) = "SetDataRouteParameter"
		SecurityParameterTypesArray(255) = "GetDataRouteParameter"
		SecurityParameterTypesArray(256) = "SaveDataRouteConfiguration"
		SecurityParameterTypesArray(257) = "LoadDataRouteConfiguration"


	End Sub

	''' <summary>
	''' Returns {"Success", name1, name2, ...} from Securities.GetSecurityGroupNames. When
	''' localMasterOverride is False, the caller must first pass ValidUserID for the
	''' "GetSecurityGroupNames" right. Every failure, including exceptions, comes back as a
	''' two-element "Error" array.
	''' </summary>
	Friend Shared Function SecureGetSecurityNames(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal localMasterOverride As Boolean) As String()

		Dim ErrorMessage As String
		Dim GroupNames As String()

		Try
			ErrorMessage = ""

			If Not localMasterOverride Then
				' ErrorMessage is filled by ValidUserID and appended after a blank line, so the
				' caller sees why access was refused.
				If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityGroupNames", ErrorMessage, True) Then
					Return {"Error", "Invalid Security Access for Obtaining Security Names" & vbCrLf & vbCrLf & ErrorMessage}
				End If
			End If

			GroupNames = Securities.GetSecurityGroupNames
			If GroupNames Is Nothing Then
				Return {"Error", "Error retrieving Security Group Names"}
			End If
			Dim returnValue As String()

			' ReDim takes an upper bound, so for two names this creates three slots. CopyTo at
			' index 1 then gives {"Success","Admin","Ops"}, and an empty name list gives
			' {"Success"}.
			ReDim returnValue(GroupNames.GetLength(0))
			returnValue(0) = "Success"

			GroupNames.CopyTo(returnValue, 1)

			Return returnValue
		Catch ex As Exception
			If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureGetSecurityNames: Main Exception: " & ex.Message)
			Return {"Error", "Error Obtaining Security Names"}
		End Try
	End Function

	''' <summary>
	''' Returns the shared table itself, not a copy, so changes a caller makes to the array affect
	''' every later caller. It is Nothing before SetParameterStrings has run.
	''' </summary>
	Friend Shared Function GetSecurity_ParameterType_Strings() As String()

		Return SecurityParameterTypesArray
	End Function

	''' <summary>
	''' Checks run in a fixed order: caller rights for "AddSecurityGroup", then a blank name, then
	''' ValidateID, and only then Securities.AddSecurity. An early failure leaves Securities and the
	''' saved configuration unchanged.
	''' </summary>
	Friend Shared Function SecureAddSecurity(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal GroupName As String) As String()
		Dim ReturnString(1) As String
		Dim ErrorMessage As String
		Dim newSecurity As ClassSecurity
		Dim ReturnValue As String()

		Try

			ErrorMessage = ""
			If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddSecurityGroup", ErrorMessage, True) Then
				ReturnString(0) = "Error"
				ReturnString(1) = "Invalid Security Access for Adding Security Group" & vbCrLf & vbCrLf & ErrorMessage
				Return ReturnString
			End If

			' This explicit check gives its own "Group Name is Blank" message before ValidateID
			' would report "Group Name cannot be blank".
			If GroupName = "" Then
				ReturnString(0) = "Error"
				ReturnString(1) = "Group Name is Blank"
				Return ReturnString
			End If

			Dim value As String = ValidateID(GroupName, "Group Name")

			If value <> "Success" Then
				ReturnString(0) = "Error"
				ReturnString(1) = value
				Return ReturnString
			End If

			newSecurity = New ClassSecurity(GroupName)
			ReturnValue = Securities.AddSecurity(newSecurity)

			' Only a "Success" result from AddSecurity is saved to the configuration file. Any
			' other result is passed back to the caller as it is.
			If ReturnValue(0) = "Success" Then

				localSaveSecurityConfiguration()
			End If

			Return ReturnValue

		Catch ex As Exception
			' Exceptions, including one raised while saving, are logged when error logging is on.
			' They are turned into a generic "Error" array, so the caller never sees the exception
			' itself.
			If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureAddSecurity: Main Exception: " & ex.Message)
			ReturnString(0) = "Error"
			ReturnString(1) = "Error Adding Security Group"
			Return ReturnString
		End Try
	End Function

End Class
