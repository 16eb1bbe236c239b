' Shared helpers for the rest of the program: reversible string scrambling, hex and type-name
' conversions, pipe-delimited packing of arrays, splitting tag paths into network node, remote
' host, group and parameter parts, and reading single values out of JSON. Several helpers also
' change shared state held elsewhere: the per-area transaction-log flags on OASLogs, the
' tag-to-driver map, the alarm refresh queue, pending write-result entries, the clean-name cache
' and the feature flags driven by the OEM code. Many string helpers catch their own exceptions,
' log them when OASLogs.m_LogErrors is set, and return an empty or sentinel value instead of
' throwing.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BrateRa

Module ModuleCommon_Utils
	' Scramble Code and Descramble Functions
	Friend Function ScrambleCode(ByVal stringValue As String) As String
		Dim localString As String

		Try
			If stringValue = "" Then
				Return stringValue
			End If
			localString = ""
			Do While stringValue.Length > 0
				localString = localString & stringValue.Substring(stringValue.Length - 1, 1)
				stringValue = stringValue.Substring(0, stringValue.Length - 1)
				If stringValue.Length > 0 Then
					localString = localString & stringValue.Substring(0, 1)
					stringValue = stringValue.Substring(1, stringValue.Length - 1)
				End If
			Loop
			Return localString
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ScrambleCode: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Undoes ScrambleCode. Characters at even positions (0, 2, 4) were taken from the end, so they
	''' are prepended to secondHalf to rebuild the tail in order. Odd positions were taken from the
	''' front and are appended to firstHalf. For "EADBC", E, D and C rebuild "CDE", and A and B
	''' rebuild "AB", giving "ABCDE".
	''' </summary>
	Friend Function DescrambleCode(ByVal stringValue As String) As String
		Dim firstHalf As String
		Dim secondHalf As String

		Try
			If stringValue = "" Then
				Return stringValue
			End If
			firstHalf = ""
			secondHalf = ""
			Do While stringValue.Length > 0
				secondHalf = stringValue.Substring(0, 1) & secondHalf
				stringValue = stringValue.Substring(1, stringValue.Length - 1)
				If stringValue.Length > 0 Then
					firstHalf = firstHalf & stringValue.Substring(0, 1)
					stringValue = stringValue.Substring(1, stringValue.Length - 1)
				End If
			Loop
			Return firstHalf & secondHalf
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: DescrambleCode: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function
	' Numeric Conversions
	Friend Function ConvertHexToInt32(ByVal hexValue As String) As Integer
		Dim returnValue As Integer

		Try
			returnValue = Integer.Parse(hexValue, System.Globalization.NumberStyles.HexNumber)
		Catch Ex As System.Exception
			returnValue = -1
		End Try
		Return returnValue
	End Function
	''' <summary>
	''' Failure returns Nothing, which for UInt32 is 0, so a bad string and "0" give the same
	''' result. "FFFFFFFF" gives 4294967295 here.
	''' </summary>
	Friend Function ConvertHexToUInt32(ByVal hexValue As String) As UInt32
		Dim returnValue As UInt32

		Try
			returnValue = UInt32.Parse(hexValue, System.Globalization.NumberStyles.HexNumber)
		Catch Ex As System.Exception
			returnValue = Nothing
		End Try
		Return returnValue
	End Function
	''' <summary>
	''' Works like ConvertHexToInt32 with 64 bits: failure gives -1, and so do sixteen F digits.
	''' </summary>
	Friend Function ConvertHexToInt64(ByVal hexValue As String) As Long
		Dim returnValue As Long

		Try
			returnValue = Long.Parse(hexValue, System.Globalization.NumberStyles.HexNumber)
		Catch Ex As System.Exception
			returnValue = -1
		End Try
		Return returnValue
	End Function
	Friend Function ConvertInt32ToHex1(ByVal Value As Integer) As String
		Return Value.ToString("X")
	End Function
	''' <summary>
	''' Pads to at least two digits. 5 gives "05", 255 gives "FF", 4096 stays "1000", and -1 gives
	''' "FFFFFFFF" because negative values print as two's complement.
	''' </summary>
	Friend Function ConvertInt32ToHex2(ByVal Value As Integer) As String
		Dim hexString As String
		hexString = Value.ToString("X")
		If hexString.Length < 2 Then hexString = "0" & hexString
		Return hexString
	End Function
	Friend Function ConvertUInt32ToHex(ByVal Value As UInt32) As String
		Return Value.ToString("X")
	End Function

	Friend Function ConvertInt64ToHex(ByVal Value As Long) As String
		Return Value.ToString("X")
	End Function

	'	Create a String with Numbers Only
	Private Function CleanNumbersOnly(ByVal stringValue As String) As String
		Dim cleanString As String
		Dim noSpaceChar As Char
		Dim noSpaceCharString As String
		Dim noSpaceCharValue As Integer

		Try
			cleanString = ""
			For Each noSpaceChar In stringValue.ToCharArray
				noSpaceCharString = noSpaceChar
				noSpaceCharValue = Convert.ToInt32(noSpaceChar)
				If (noSpaceCharValue >= 48 And noSpaceCharValue <= 57) Then
					cleanString = cleanString & noSpaceCharString
				End If
			Next
			Return cleanString
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: CleanNumbersOnly: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>
	''' A UNC-style tag such as "\\Srv1\Area.Tag" splits on backslashes into "", "", "Srv1" and
	''' "Area.Tag", and element 2 is the node name. A tag that does not start with two backslashes,
	''' or splits into too few parts, counts as local and gives "localhost". An empty tag gives an
	''' empty string.
	''' </summary>
	Friend Function GetNetworkNodeFromTag(ByVal TagName As String) As String
		Dim localString As String
		Dim localArray() As String

		If TagName = "" Then Return ""
		localString = TagName
		If localString.StartsWith("\\") Then
			localArray = localString.Split("\", StringSplitOptions.None)
			If localArray.GetLength(0) > 2 Then
				localString = localArray(2)
			Else
				localString = "localhost"
			End If
		Else
			localString = "localhost"
		End If
		Return localString
	End Function

	Friend Function CountCharacter(ByVal value As String, ByVal ch As Char) As Integer
		Dim cnt = 0
		For Each c As Char In value
			If c = ch Then
				cnt += 1
			End If
		Next c
		Return cnt
	End Function

	''' <summary>
	''' Joins the values with "|", so {1, 2, 3} becomes "1|2|3", which GetIntArrayFromString splits
	''' back. Nothing and an empty array both give an empty string, and that string converts back to
	''' Nothing, not to an empty array.
	''' </summary>
	Friend Function GetStringFromArrayOfInts(ByVal ArrayOfInts() As Integer) As String
		Dim localString As String
		Dim localCount As Integer

		If ArrayOfInts Is Nothing Then Return ""
		If ArrayOfInts.GetLength(0) < 1 Then Return ""
		localString = ""
		For localCount = 0 To ArrayOfInts.GetLength(0) - 1
			If localCount > 0 Then localString = localString & "|"
			localString = localString & ArrayOfInts(localCount).ToString
		Next localCount
		Return localString
	End Function

	''' <summary>
	''' Flattens each property into an eight-slot Object array in a fixed order: 0 name, 1
	''' description, 2 help, 3 type, 4 value, 5 input type, 6 binding, 7 units. When ConvertType is
	''' set, slot 3 holds the type name from ConvertTypeToString in place of the System.Type. An
	''' empty list gives an empty array.
	''' </summary>
	Friend Function ConvertPropertyListToArray(ByVal PropList As List(Of ClassProperty), ByVal ConvertType As Boolean) As Object()
		Dim PropItem As ClassProperty
		Dim ReturnValue As Object()
		Dim Index As Integer

		ReDim ReturnValue(0 To PropList.Count - 1)
		For Index = 0 To PropList.Count - 1
			Dim ReturnItem(7) As Object
			PropItem = PropList.Item(Index)
			ReturnItem(0) = PropItem.PropName
			ReturnItem(1) = PropItem.PropDescription
			ReturnItem(2) = PropItem.PropHelp
			If ConvertType Then
				ReturnItem(3) = ConvertTypeToString(PropItem.PropType)
			Else
				ReturnItem(3) = PropItem.PropType
			End If
			ReturnItem(4) = PropItem.PropValue
			' The input type is copied into an Integer first, so the slot receives a boxed Integer
			' rather than a value of the property's declared type.
			Dim PropInputTypeHold As Integer = PropItem.PropInputType
			ReturnItem(5) = PropInputTypeHold
			ReturnItem(6) = PropItem.PropBinding
			ReturnItem(7) = PropItem.PropUnits
			ReturnValue(Index) = ReturnItem
		Next Index
		Return ReturnValue
	End Function
	''' <summary>
	''' Fills the same fields into BrilaRel.UDI_Property objects. Here the type is always converted
	''' to a string, and the value is wrapped in a new BrilaRel.OAS_Value. The function declares no
	''' return type, so the array comes back typed as Object.
	''' </summary>
	Friend Function ConvertPropertyListToProtobuf(ByVal PropList As List(Of ClassProperty))
		Dim PropItem As ClassProperty
		Dim ReturnValue(PropList.Count - 1) As BrilaRel.UDI_Property
		Dim Index As Integer

		For Index = 0 To PropList.Count - 1
			Dim ReturnItem As New BrilaRel.UDI_Property
			PropItem = PropList.Item(Index)
			ReturnItem.Name = PropItem.PropName
			ReturnItem.Description = PropItem.PropDescription
			ReturnItem.Help = PropItem.PropHelp
			ReturnItem.PropertyType = ConvertTypeToString(PropItem.PropType)
			ReturnItem.OASValue = New BrilaRel.OAS_Value(PropItem.PropValue)
			Dim PropInputTypeHold As Integer = PropItem.PropInputType
			ReturnItem.InputType = PropInputTypeHold
			ReturnItem.Binding = PropItem.PropBinding
			ReturnItem.Units = PropItem.PropUnits
			ReturnValue(Index) = ReturnItem
		Next Index
		Return ReturnValue
	End Function

	''' <summary>
	''' Reverses ConvertTypeToString. "System.Linq.Enumerable" and "Enumerable" are the marker
	''' written for enum types, so they map to that type and not back to the original enum. Other
	''' names go through Type.GetType, which returns Nothing for a name it cannot resolve. A full
	''' name such as "System.Int32" resolves without an assembly qualifier.
	''' </summary>
	Friend Function ConvertStringToType(ByVal t As String) As System.Type
		If t = "System.Linq.Enumerable" OrElse t = "Enumerable" Then
			Return GetType(System.Linq.Enumerable)
		End If
		Return System.Type.GetType(t)
	End Function
	''' <summary>
	''' Enum types are written as the Enumerable type's name instead of their own, so any enum comes
	''' back from ConvertStringToType as System.Linq.Enumerable. Other types give their full name,
	''' for example "System.Double".
	''' </summary>
	Friend Function ConvertTypeToString(ByVal t As System.Type) As String
		If t.IsEnum Then t = GetType(System.Linq.Enumerable)
		Return t.ToString
	End Function
	''' <summary>
	''' Converts item by item, so index i of the result matches index i of the input.
	''' ConvertStringToTypeArray works the same way and puts Nothing at the index of a name it
	''' cannot resolve.
	''' </summary>
	Friend Function ConvertTypeToStringArray(ByVal obj() As System.Type) As String()
		Dim objString(obj.Length - 1) As String
		Dim index As Integer = 0
		For Each t As System.Type In obj
			objString(index) = ConvertTypeToString(t)
			index += 1
		Next t
		Return objString
	End Function
	Friend Function ConvertStringToTypeArray(ByVal obj() As String) As System.Type()
		Dim objType(obj.Length - 1) As System.Type
		Dim index As Integer = 0
		For Each t As String In obj
			objType(index) = ConvertStringToType(t)
			index += 1
		Next t
		Return objType
	End Function
	''' <summary>
	''' Uses Or rather than OrElse, so every flag is read, and returns True when any one area is
	''' enabled. This list includes Calcs, DataLog and Networking, which SetLegacyLogTransactions
	''' does not change.
	''' </summary>
	Friend Function OneOrMoreTransactionLogsEnabled() As Boolean
		Return OASLogs.m_LogTransactionsDriverInterface Or OASLogs.m_LogTransactionsOPC Or _
		 OASLogs.m_LogTransactionsOPCUA Or OASLogs.m_LogTransactionsOPCUABrowse Or OASLogs.m_LogTransactionsOPCUAE Or
		 OASLogs.m_LogTransactionsABandSiemens Or OASLogs.m_LogTransactionsDatabase Or OASLogs.m_LogTransactionsCalcs Or
		 OASLogs.m_LogTransactionsCANBus Or OASLogs.m_LogTransactionsDataRoute Or OASLogs.m_LogTransactionsAWS Or
		 OASLogs.m_LogTransactionsAzureIoT Or
		 OASLogs.m_LogTransactionsMTConnect Or OASLogs.m_LogTransactionsBACnet Or OASLogs.m_LogTransactionsGPIO Or
		 OASLogs.m_LogTransactionsRESTAPI Or
		 OASLogs.m_LogTransactionsConfig Or OASLogs.m_LogTransactionsDataLog Or OASLogs.m_LogTransactionsAlarmLog Or
		 OASLogs.m_LogTransactionsReports Or OASLogs.m_LogTransactionsAlarmNotification Or OASLogs.m_LogTransactionsAlarming Or
		 OASLogs.m_LogTransactionsTrending Or OASLogs.m_LogTransactionsTagConfig Or OASLogs.m_LogTransactionsOptionsConfig Or
		 OASLogs.m_LogTransactionsSystemStartup Or OASLogs.m_LogTransactionsSystemRuntime Or OASLogs.m_LogTransactionsNetworking Or
		 OASLogs.m_LogTransactionsUDP Or OASLogs.m_LogTransactionsMQTT Or OASLogs.m_LogTransactionsKafka Or
		 OASLogs.m_LogTransactionsSnowflake Or OASLogs.m_LogTransactionsNorbeTecGateway Or
		 OASLogs.m_LogTransactionsoBIX Or OASLogs.m_LogTransactionsoBIXServer Or OASLogs.m_LogTransactionsReadDB Or
		 OASLogs.m_LogTransactionsModbus
	End Function

	''' <summary>
	''' Sets the transaction-log flags of most areas to one value. Calcs, DataLog and Networking
	''' keep their current values, so after SetLegacyLogTransactions(False),
	''' OneOrMoreTransactionLogsEnabled still returns True if one of those three is on. DataLog is
	''' driven by the DBLOG keyword in UpdateOEMCode.
	''' </summary>
	Friend Sub SetLegacyLogTransactions(ByVal localBool As Boolean)
		OASLogs.m_LogTransactionsDriverInterface = localBool
		OASLogs.m_LogTransactionsOPC = localBool
		OASLogs.m_LogTransactionsOPCUA = localBool
		OASLogs.m_LogTransactionsOPCUABrowse = localBool
		OASLogs.m_LogTransactionsOPCUAE = localBool
		OASLogs.m_LogTransactionsABandSiemens = localBool
		OASLogs.m_LogTransactionsDatabase = localBool
		OASLogs.m_LogTransactionsCANBus = localBool
		OASLogs.m_LogTransactionsDataRoute = localBool
		OASLogs.m_LogTransactionsAWS = localBool
		OASLogs.m_LogTransactionsAzureIoT = localBool
		OASLogs.m_LogTransactionsMTConnect = localBool
		OASLogs.m_LogTransactionsBACnet = localBool
		OASLogs.m_LogTransactionsGPIO = localBool
		OASLogs.m_LogTransactionsRESTAPI = localBool
		OASLogs.m_LogTransactionsAlarmLog = localBool
		OASLogs.m_LogTransactionsReports = localBool
		OASLogs.m_LogTransactionsAlarmNotification = localBool
		OASLogs.m_LogTransactionsAlarming = localBool
		OASLogs.m_LogTransactionsTrending = localBool
		OASLogs.m_LogTransactionsTagConfig = localBool
		OASLogs.m_LogTransactionsOptionsConfig = localBool
		OASLogs.m_LogTransactionsSystemStartup = localBool
		OASLogs.m_LogTransactionsSystemRuntime = localBool
		OASLogs.m_LogTransactionsUDP = localBool
		OASLogs.m_LogTransactionsMQTT = localBool
		OASLogs.m_LogTransactionsKafka = localBool
		OASLogs.m_LogTransactionsSnowflake = localBool
		OASLogs.m_LogTransactionsNorbeTecGateway = localBool
		OASLogs.m_LogTransactionsoBIX = localBool
		OASLogs.m_LogTransactionsoBIXServer = localBool
		OASLogs.m_LogTransactionsConfig = localBool
		OASLogs.m_LogTransactionsReadDB = localBool
		OASLogs.m_LogTransactionsModbus = localBool
	End Sub

	''' <summary>
	''' Records, for each tag name, the set of drivers that monitor it in ListOfTagsForDrivers,
	''' creating a new set the first time a tag is seen. Registering tags A and B for driver D1,
	''' then A for D2, leaves A with {D1, D2} and B with {D1}. Repeating a registration changes
	''' nothing. The lock is held for the whole batch, so other code that locks the map sees either
	''' none of the batch or all of it.
	''' </summary>
	Friend Sub AddDriverTagsToMonitor(ByVal DriverName As String, ByVal TagNames() As String)

		If TagNames Is Nothing Then Exit Sub
		SyncLock ListOfTagsForDrivers
			Dim ListOfDrivers As HashSet(Of String)
			For Each TagName In TagNames
				If ListOfTagsForDrivers.ContainsKey(TagName) Then
					ListOfDrivers = ListOfTagsForDrivers.Item(TagName)
				Else
					ListOfDrivers = New HashSet(Of String)
					ListOfTagsForDrivers.Add(TagName, ListOfDrivers)
				End If
				If Not ListOfDrivers.Contains(DriverName) Then
					ListOfDrivers.Add(DriverName)
				End If
			Next TagName
		End SyncLock
	End Sub

	''' <summary>
	''' Builds a key from both values rounded to whole numbers by the "0" format: rate 1 and time
	''' frame 60 give "UpdateRate1TimeFrame60". Rates of 1.2 and 1.4 both round to 1, so they share
	''' a name.
	''' </summary>
	Friend Function ChartDataName(ByVal UpdateRate As Double, ByVal TimeFrame As Double) As String
		Dim returnName As String

		returnName = "UpdateRate" & UpdateRate.ToString("0") & "TimeFrame"
		returnName = returnName & TimeFrame.ToString("0")
		Return returnName
	End Function

	''' <summary>
	''' Queues an alarm instance for refresh by adding its GUID to colAlarmGUIDsRefresh, as both key
	''' and value. A GUID that is already queued is not added again, so repeated calls leave a
	''' single entry.
	''' </summary>
	Friend Sub RefreshAlarmData(ByVal AlarmInstanceGUID As String, ByVal AlarmNotificationName As String)
		Try
			SyncLock colAlarmGUIDsRefresh
				Try
					If (Not colAlarmGUIDsRefresh.ContainsKey(AlarmInstanceGUID)) Then
						colAlarmGUIDsRefresh.Add(AlarmInstanceGUID, AlarmInstanceGUID)
					End If
				Catch ex As System.Exception
					If OASLogs.m_LogErrors Then OASLogs.LogError("RefreshAlarmData: AlarmInstanceGUID: " & AlarmInstanceGUID & "Exception: " & ex.Message)
				End Try
			End SyncLock
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: RefreshAlarmData: Main Exception: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Sets one bit by OR-ing in 2 raised to BitNumber: SetBit(5, 1) gives 7, and SetBit(5, 0)
	''' leaves 5. A BitNumber of 31 or more makes Math.Pow exceed the Integer range, so CInt throws.
	''' </summary>
	Private Function SetBit(ByVal intValue As Integer, ByVal BitNumber As Integer) As Integer
		Dim tempValue As Integer

		tempValue = CInt(Math.Pow(2, BitNumber))
		intValue = intValue Or tempValue
		Return intValue
	End Function

	''' <summary>
	''' Tests each character on its own against the hex-digit class and keeps the matches in order,
	''' with their case, so "0x1F-zz" gives "01F". In .NET, \d also matches non-ASCII Unicode
	''' digits, so those are kept too.
	''' </summary>
	Friend Function ExtractHexDigits(ByVal input As String) As String
		Dim hexDigitChecker As Regex = New Regex("[abcdefABCDEF\d]+", RegexOptions.Compiled)
		Dim sb As StringBuilder = New StringBuilder()
		For Each c In input
			If (hexDigitChecker.IsMatch(c.ToString())) Then
				sb.Append(c.ToString())
			End If
		Next
		Return sb.ToString()
	End Function

	''' <summary>
	''' Keeps ASCII letters and digits, plus any Unicode digit that \d matches, then upper-cases the
	''' result, so "ab-1 c" gives "AB1C".
	''' </summary>
	Friend Function ExtractCharsAndDigits(ByVal input As String) As String
		Dim CharAndDigitChecker As Regex = New Regex("[abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ\d]+", RegexOptions.Compiled)
		Dim sb As StringBuilder = New StringBuilder()
		For Each c In input
			If (CharAndDigitChecker.IsMatch(c.ToString())) Then
				sb.Append(c.ToString())
			End If
		Next

		Dim returnValue As String = sb.ToString
		returnValue = returnValue.ToUpper
		Return returnValue
	End Function

	''' <summary>
	''' Removes the last dot-separated segment, the parameter, from a tag path: "Area.Pump1.Value"
	''' gives "Area.Pump1". A path with no dot comes back unchanged. Nothing input is logged and
	''' gives an empty string.
	''' </summary>
	Friend Function GetFullTagNameWithoutParameter(ByVal FullTagPath As String) As String
		Dim StringBuild As StringBuilder
		Dim StringArray() As String

		Try
			If FullTagPath.StartsWith("DirectOPC:", StringComparison.OrdinalIgnoreCase) Then
				' DirectOPC tags can contain paths in the parameter names
				Return FullTagPath
			End If

			' A JSON sub-path is cut at its last ".JSON-" marker instead of its last dot, so
			' "Tank.Value.JSON-a.b" gives "Tank.Value" even though the JSON part contains dots.
			' The match is case-sensitive.
			If FullTagPath.Contains(".JSON-") Then
				Dim lastIndex = FullTagPath.LastIndexOf(".JSON-")
				Return FullTagPath.Remove(lastIndex)
			End If

			StringBuild = New StringBuilder
			StringArray = FullTagPath.Split(".", StringSplitOptions.None)
			If StringArray.GetLength(0) < 2 Then Return FullTagPath
			For Index As Integer = 0 To StringArray.GetLength(0) - 2
				If Index > 0 Then StringBuild.Append(".")
				StringBuild.Append(StringArray(Index))
			Next Index
			Return StringBuild.ToString
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: GetFullTagNameWithoutParameter: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Counterpart of GetFullTagNameWithoutParameter. "Area.Pump1.Value" gives "Value", and a JSON
	''' path gives everything after the dot that starts the marker, so "Tank.Value.JSON-a.b" gives
	''' "JSON-a.b". A tag with no dot, or whose last dot is its first character, gives an empty
	''' string. There is no DirectOPC branch, so those tags are also split at their last dot.
	''' </summary>
	Friend Function GetParameterNameFromTag(ByVal FullTagPath As String) As String
		Dim localIndex As Integer

		If FullTagPath.Contains(".JSON-") Then
			Dim lastIndex = FullTagPath.LastIndexOf(".JSON-")
			Return FullTagPath.Remove(0, lastIndex + 1)
		Else
			localIndex = FullTagPath.LastIndexOf(".")
			If localIndex > 0 Then
				Return FullTagPath.Remove(0, localIndex + 1)
			Else
				Return ""
			End If
		End If
	End Function

	''' <summary>
	''' Splits like GetFullTagNameWithoutParameter but has no DirectOPC or JSON cases. A name with
	''' no dot gives an empty string rather than the name itself: "A.B.C" gives "A.B", and "A" gives
	''' "".
	''' </summary>
	Friend Function GetReferenceGroupFromTag(ByVal FullTagName As String) As String
		Dim StringBuild As StringBuilder
		Dim StringArray() As String

		Try
			If FullTagName = "" Then Return ""
			StringBuild = New StringBuilder
			StringArray = FullTagName.Split(".", StringSplitOptions.None)
			If StringArray.GetLength(0) < 2 Then Return ""
			For Index As Integer = 0 To StringArray.GetLength(0) - 2
				If Index > 0 Then StringBuild.Append(".")
				StringBuild.Append(StringArray(Index))
			Next Index
			Return StringBuild.ToString
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: GetReferenceGroupFromTag: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Records the result of one item of a multi-tag write under the write's GUID. The entry is
	''' fetched under the ColWriteTagsWithResults lock, then its Results dictionary is updated under
	''' its own lock. When the number of distinct indexes reaches ExpectedCount, the entry's MRE is
	''' set, which releases threads waiting on it. A repeated index overwrites its earlier result
	''' without raising the count. An unknown GUID, or UseWriteTagsResult set to False, does
	''' nothing.
	''' </summary>
	Friend Sub SetWriteTagsResult(ByVal UseWriteTagsResult As Boolean, ByVal writeTagsGuid As String, ByVal writeTagsIndex As Integer, ByVal result As Integer)
		If UseWriteTagsResult Then
			Dim entry As ClassWriteTagsResultEntry = Nothing
			SyncLock ColWriteTagsWithResults
				ColWriteTagsWithResults.TryGetValue(writeTagsGuid, entry)
			End SyncLock
			If entry IsNot Nothing Then
				Dim done As Boolean = False
				SyncLock entry.Results
					If Not entry.Results.ContainsKey(writeTagsIndex) Then
						entry.Results.Add(writeTagsIndex, result)
					Else
						entry.Results.Item(writeTagsIndex) = result
					End If
					done = (entry.Results.Count >= entry.ExpectedCount)
				End SyncLock
				If done Then entry.MRE.Set()
			End If
		End If
	End Sub

	''' <summary>
	''' Joins the strings with "|". An element that itself contains "|" splits into extra elements
	''' when passed back through GetStringArrayFromString, and a Nothing element joins as empty
	''' text.
	''' </summary>
	Friend Function GetStringFromArrayOfStrings(ByVal ArrayOfStrings() As String) As String
		Dim localString As String
		Dim localCount As Integer

		Try
			If ArrayOfStrings Is Nothing Then Return ""
			If ArrayOfStrings.GetLength(0) < 1 Then Return ""
			localString = ""
			For localCount = 0 To ArrayOfStrings.GetLength(0) - 1
				If localCount > 0 Then localString = localString & "|"
				localString = localString & ArrayOfStrings(localCount)
			Next localCount
			Return localString
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: GetStringFromArrayOfStrings: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Gives the same output as GetStringFromArrayOfInts ("1|2|3" for {1, 2, 3}), but exceptions
	''' are logged and turned into an empty string.
	''' </summary>
	Friend Function GetStringFromArrayOfInt32(ByVal ArrayOfInts() As Integer) As String
		Dim localString As String
		Dim localCount As Integer

		Try
			If ArrayOfInts Is Nothing Then Return ""
			If ArrayOfInts.GetLength(0) < 1 Then Return ""
			localString = ""
			For localCount = 0 To ArrayOfInts.GetLength(0) - 1
				If localCount > 0 Then localString = localString & "|"
				localString = localString & ArrayOfInts(localCount).ToString
			Next localCount
			Return localString
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: GetStringFromArrayOfInt32: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>
	''' VB string comparison treats Nothing and "" as equal, so both give Nothing. Empty fields are
	''' kept, so "a||b" gives {"a", "", "b"}.
	''' </summary>
	Friend Function GetStringArrayFromString(ByVal localString As String) As String()
		Try
			If localString = "" Then Return Nothing
			Return localString.Split("|", StringSplitOptions.None)
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: GetStringArrayFromString: Main Exception: " & ex.Message)
			Return Array.Empty(Of String)
		End Try
	End Function

	Friend Function GetIntArrayFromString(ByVal localString As String) As Integer()
		Dim returnArray() As Integer

		Try
			' Empty or Nothing input returns Nothing, not an empty array. A failure returns an
			' empty array.
			If localString = "" Then Return Nothing
			Dim tempSplit() As String = localString.Split("|", StringSplitOptions.None)
			' A bad element stops conversion, is logged, and an empty array is returned.
			' "1|x|3" gives an empty array, and "1||3" gives the same.
			If tempSplit IsNot Nothing Then
				ReDim returnArray(tempSplit.GetLength(0) - 1)
				For index As Integer = 0 To tempSplit.GetLength(0) - 1
					' Convert.ToInt32 reads each field as a signed decimal, so "1|-2|30" gives {1,
					' -2, 30}.
					returnArray(index) = Convert.ToInt32(tempSplit(index))
				Next index
			End If
			Return returnArray
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: GetIntArrayFromString: Main Exception: " & ex.Message)
			Return Array.Empty(Of Integer)
		End Try
	End Function

	''' <summary>
	''' Builds the key "&lt;node&gt;.RemoteSCADAHost.&lt;host&gt;" from a tag path. For
	''' "\\Srv1\RemoteSCADAHosting.Plant2.Tank.Value" the node is "Srv1", so 3 + 4 = 7 characters
	''' ("\\Srv1\") are removed. Next, everything up to and including "RemoteSCADAHosting." (19
	''' characters) is dropped, and the segment before the next dot, "Plant2", becomes the host. The
	''' result is "Srv1.RemoteSCADAHost.Plant2". A local tag without the marker gives
	''' "localhost.RemoteSCADAHost." with an empty host.
	''' </summary>
	Friend Function GetNetworkNodeAndRemoteSCADAHostFromTag(ByVal TagName As String) As String
		Dim tempName As String
		Dim tempString As String
		Dim tempArray() As String
		Dim tempCount As Integer
		Dim tempCount2 As Integer
		Dim NetworkNodeName As String
		Dim RemoteSCADAHostingName As String

		Try
			tempName = TagName
			tempCount = 0
			If tempName.StartsWith("\\") Then
				tempArray = tempName.Split("\", StringSplitOptions.None)
				If tempArray.GetLength(0) > 2 Then
					NetworkNodeName = tempArray(2)
					tempCount = 3 + NetworkNodeName.Length
				Else
					tempCount = 0
					NetworkNodeName = "localhost"
				End If
			Else
				tempCount = 0
				NetworkNodeName = "localhost"
			End If
			' "\\Srv1" with no backslash after it still yields node "Srv1", but removing 7
			' characters from a 6-character string throws, so the catch logs the error and returns
			' an empty string.
			tempName = tempName.Remove(0, tempCount)
			' The marker may appear anywhere in the remaining text. Any text before it is
			' discarded along with the marker.
			tempCount2 = tempName.IndexOf("RemoteSCADAHosting.")
			If tempCount2 > -1 Then
				tempName = tempName.Remove(0, tempCount2 + 19)
				tempArray = tempName.Split(".", StringSplitOptions.None)
				' A host segment with no dot after it, as in "RemoteSCADAHosting.Plant2", has no
				' tag name, so the whole result is empty.
				If tempArray.GetLength(0) > 1 Then
					RemoteSCADAHostingName = tempArray(0)
				Else
					RemoteSCADAHostingName = ""
					NetworkNodeName = ""
					tempString = ""
					Return tempString
				End If
			Else
				RemoteSCADAHostingName = ""
			End If

			tempString = NetworkNodeName & ".RemoteSCADAHost." & RemoteSCADAHostingName
			Return tempString
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBs: GetNetworkNodeAndRemoteSCADAHostFromTag: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Parses like GetNetworkNodeAndRemoteSCADAHostFromTag and also returns node, host and
	''' remaining tag through the ByRef arguments. "\\Srv1\RemoteSCADAHosting.Plant2.Tank.Value"
	''' sets "Srv1", "Plant2" and "Tank.Value". Each invalid form clears all three and returns an
	''' empty string. The catch also returns an empty string but may leave the arguments partly set.
	''' </summary>
	Friend Function GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(ByVal TagName As String, ByRef NetworkNodeName As String, ByRef RemoteSCADAHostingName As String, ByRef ShortTagName As String) As String
		Dim tempName As String
		Dim tempString As String
		Dim tempArray() As String
		Dim tempCount As Integer
		Dim tempCount2 As Integer

		Try
			tempName = TagName
			tempCount = 0
			If tempName.StartsWith("\\") Then
				tempArray = tempName.Split("\", StringSplitOptions.None)
				If tempArray.GetLength(0) > 2 Then
					NetworkNodeName = tempArray(2)
					tempCount = 3 + NetworkNodeName.Length
				Else
					tempCount = 0
					NetworkNodeName = "localhost"
				End If
			Else
				tempCount = 0
				NetworkNodeName = "localhost"
			End If
			tempName = tempName.Remove(0, tempCount)
			tempCount2 = tempName.IndexOf("RemoteSCADAHosting.")
			If tempCount2 > -1 Then
				tempName = tempName.Remove(0, tempCount2 + 19)
				tempArray = tempName.Split(".", StringSplitOptions.None)
				If tempArray.GetLength(0) > 1 Then
					RemoteSCADAHostingName = tempArray(0)
					ShortTagName = tempName.Remove(0, RemoteSCADAHostingName.Length + 1)
				Else
					RemoteSCADAHostingName = ""
					NetworkNodeName = ""
					ShortTagName = ""
					tempString = ""
					Return tempString
				End If
			Else
				RemoteSCADAHostingName = ""
				' Without the marker, the whole tag minus any node prefix becomes the short name,
				' and the host stays empty.
				ShortTagName = tempName
			End If

			' A marker followed by a host and a dot but nothing else, such as
			' "RemoteSCADAHosting.Plant2.", leaves an empty short name and is rejected like the
			' other invalid forms.
			If ShortTagName = "" Then
				RemoteSCADAHostingName = ""
				NetworkNodeName = ""
				ShortTagName = ""
				tempString = ""
				Return tempString
			End If

			tempString = NetworkNodeName & ".RemoteSCADAHost." & RemoteSCADAHostingName
			Return tempString
		Catch ex As System.Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("Common: GetNetworkNodeAndRemoteSCADAHostAndTagFromTag: Main Exception: " & ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Makes a tag-safe name by replacing each listed punctuation character and space with "_" and
	''' upper-casing the result, so "Pump 1.Flow(%)" gives "PUMP_1_FLOW___". Different inputs can
	''' map to the same name: "A-B" and "A B" both give "A_B". Results are cached in
	''' colCleanTagNames, keyed by the original text.
	''' </summary>
	Friend Function CleanTagName(ByVal SourceFieldName As String) As String
		Dim localName As String

		If SourceFieldName = "" Then Return ""

		If colCleanTagNames.ContainsKey(SourceFieldName) Then
			Return colCleanTagNames(SourceFieldName)
		End If

		localName = SourceFieldName
		localName = localName.Replace("+", "_")
		localName = localName.Replace("-", "_")
		localName = localName.Replace(" ", "_")
		localName = localName.Replace(".", "_")
		localName = localName.Replace("/", "_")
		localName = localName.Replace("\", "_")
		localName = localName.Replace("!", "_")
		localName = localName.Replace("#", "_")
		localName = localName.Replace("$", "_")
		localName = localName.Replace("*", "_")
		localName = localName.Replace("(", "_")
		localName = localName.Replace(")", "_")
		localName = localName.Replace("[", "_")
		localName = localName.Replace("]", "_")
		localName = localName.Replace("|", "_") ' OPC Server has trouble with this
		localName = localName.Replace("%", "_")
		localName = localName.Replace("^", "_") ' OPC Server has trouble with this
		localName = localName.Replace("!", "_")
		localName = localName.Replace("""", "_")
		localName = localName.Replace("&", "_")
		localName = localName.ToUpper
		' If the same key was added between the lookup above and this point, Add throws and the
		' empty Catch ignores it. The value already stored stays, and the computed name is
		' returned either way.
		Try
			colCleanTagNames.Add(SourceFieldName, localName)
		Catch

		End Try
		Return localName
	End Function
	''' <summary>
	''' Uses integer parsing in the current culture, so "-42" gives True, and "1,000" and "1.5" give
	''' False.
	''' </summary>
	Friend Function CheckIfLong(ByVal checkString As String) As Boolean
		Dim longValue As Long = 0
		Return Long.TryParse(checkString, longValue)
	End Function
	''' <summary>
	''' Double.TryParse without a style allows thousands separators and exponents in the current
	''' culture, so under en-US both "1,000" and "1e3" give True.
	''' </summary>
	Friend Function CheckIfDouble(ByVal checkString As String) As Boolean
		Dim doubleValue As Double = 0
		Return Double.TryParse(checkString, doubleValue)
	End Function
	''' <summary>
	''' Negative offsets are skipped for dates in year 1, such as the default Date value, because
	''' subtracting there can go below Date.MinValue and throw. Those dates come back unchanged.
	''' Positive offsets are applied as given and can still throw past Date.MaxValue.
	''' </summary>
	Friend Function AddHoursToDate(ByVal DateToAdd As Date, ByVal HoursToAdd As Double) As Date
		If HoursToAdd = 0 Then
			Return DateToAdd
		ElseIf HoursToAdd > 0 Then
			Return DateToAdd.AddHours(HoursToAdd)
		Else
			If DateToAdd.Year < 2 Then
				Return DateToAdd
			Else
				Return DateToAdd.AddHours(HoursToAdd)
			End If
		End If
	End Function

	''' <summary>
	''' Reads one value from a JSON object by Json.NET path, for example "a.b" in {"a":{"b":5}}, and
	''' returns it as a Boolean, Double or String. Empty input, text that is not a JSON object, a
	''' path that matches nothing, or any other exception gives Nothing.
	''' </summary>
	Friend Function ExtractJSONValue(ByVal JSONString As String, ByVal KeyName As String)
		Dim JSONObject As JObject
		Dim ReturnValueA As JToken
		Dim ReturnValueB As Object
		Dim ReturnValueC As String
		Dim ReturnValueR As Double
		Dim ArrayTokens As IEnumerable(Of JToken)
		Dim ArrayReturnList As JArray
		Dim ArrayIndex As Integer
		Dim ArrayToken As JToken

		Try
			If JSONString = "" Then Return Nothing
			JSONObject = JObject.Parse(JSONString)
			' SelectToken throws when a path such as "items[*].id" matches more than one token.
			' The catch then collects every match into a JArray, so the value returned for such a
			' path is the JSON text of all the matches.
			Try
				ReturnValueA = JSONObject.SelectToken(KeyName)
			Catch ex As System.Exception
				ArrayTokens = JSONObject.SelectTokens(KeyName)
				ArrayReturnList = New JArray
				ArrayIndex = 0
				For Each ArrayToken In ArrayTokens
					ArrayReturnList.Add(ArrayToken)
					ArrayIndex = ArrayIndex + 1
				Next ArrayToken
				ReturnValueA = ArrayReturnList
			End Try
			' The token's text decides the type. "true" or "false", in any case, becomes a
			' Boolean, even when the JSON value was the string "True". Text that Double.TryParse
			' accepts becomes a Double, so 5 gives 5.0 and the string "42" gives 42.0. Anything
			' else, including objects and arrays, is returned as the token's text.
			If Not ReturnValueA Is Nothing Then
				ReturnValueC = ReturnValueA.ToString
				If ReturnValueC.ToLower = "true" Then
					ReturnValueB = True
					Return ReturnValueB
				End If
				If ReturnValueC.ToLower = "false" Then
					ReturnValueB = False
					Return ReturnValueB
				End If
				If Double.TryParse(ReturnValueC, ReturnValueR) Then
					ReturnValueB = ReturnValueR
				Else
					ReturnValueB = ReturnValueC
				End If
				Return ReturnValueB
			End If
		Catch ex As System.Exception
		End Try
		Return Nothing
	End Function
	' OEM Code
	' ------------------------------------------------------
	Friend Sub UpdateOEMCode(ByVal NewValue As String)
		' Records whether the previous code contained DBLOG before OEMCode is replaced, because
		' the DBLOG branch below needs to know whether that keyword was just removed.
		Dim oldOEMDBLOG As Boolean = OEMCode.ToUpper.Contains("DBLOG")
		Dim oldOEMNetwork As Boolean = OEMCode.ToUpper.Contains("NETWORK")
		OEMCode = NewValue
		Dim localString As String = OEMCode.ToUpper
		If localString.Contains("OPCUATRACKING") Then
			OASLogs.OPCUATracking = True
		Else
			OASLogs.OPCUATracking = False
		End If
		If localString.Contains("DBLOG") Then
			' Everything after "DBLOG-" becomes the custom logging name, cut from
			' ModuleCommon.OEMCode so its case is kept: "DBLOG-MyLog" gives "MyLog". Keywords
			' written after it become part of the name, so "DBLOG-MyLog WEBLOG" gives "MyLog
			' WEBLOG", and WEBLOG is still enabled.
			If localString.Contains("DBLOG-") Then ' User is naming custom DBLOG
				Dim value = ModuleCommon.OEMCode
				Dim valueIndex As Integer = localString.IndexOf("DBLOG-")
				Dim newCustomLoggingName As String = ModuleCommon.OEMCode.Remove(0, valueIndex + 6)
				EnableCustomLoggingWithName = True
				CustomLoggingName = newCustomLoggingName
			Else
				EnableCustomLoggingWithName = False
				CustomLoggingName = ""
			End If
			OASLogs.m_LogTransactionsDataLog = True
		Else
			' Data logging is turned off only if the previous code had DBLOG, so a DataLog flag
			' set some other way is left alone. CustomLoggingName is not cleared on this path.
			If oldOEMDBLOG Then
				EnableCustomLoggingWithName = False
				OASLogs.m_LogTransactionsDataLog = False
			End If
		End If
		If localString.Contains("THREADS") Then
			OASProcess.ThreadLogging = True
		Else
			OASProcess.ThreadLogging = False
		End If
		If localString.Contains("WEBLOG") Then
			WebLogging = True
		Else
			WebLogging = False
		End If
		If localString.Contains("IGNORECSVERRORS") Or localString.Contains("IGNORE CSV ERRORS") Then
			OASTags.IgnoreTagCSVImportErrors = True
		Else
			OASTags.IgnoreTagCSVImportErrors = False
		End If
		If localString.Contains("ALARMLOGCLEAREDDATETIMEUPDATESALARMDATETIME") Then
			AlarmLogClearedDateTimeUpdatesAlarmDateTime = True
		Else
			AlarmLogClearedDateTimeUpdatesAlarmDateTime = False
		End If
		If localString.Contains("BULKINSERTTIMING") Then
			DBLogBulkInsertTimimg = True
		Else
			DBLogBulkInsertTimimg = False
		End If
		If localString.Contains("MOVBADQUALITY") Then
			OEMCodeIsMOVBADQUALITY = True
		Else
			OEMCodeIsMOVBADQUALITY = False
		End If
		' OASTrends.LogTrendCache is called only when this flag goes from off to on, so applying
		' the same code again does not call it again.
		If localString.Contains("LOGTRENDCACHE") Then
			If Not TrendCacheLogging Then
				OASTrends.LogTrendCache()
			End If
			TrendCacheLogging = True
		Else
			TrendCacheLogging = False
		End If
		If localString.Contains("FMCAIRPORTSERVICES") Or localString.Contains("JBTAEROTECH") Then
			OEM_ZALDETOR = True
		Else
			OEM_ZALDETOR = False
		End If
		If localString.Contains("DISABLETAGCLIENTNETWORKALARM") Then
			OEM_DisableTagClientNetworkAlarm = True
		Else
			OEM_DisableTagClientNetworkAlarm = False
		End If
		If localString.Contains("SETNANTOZERO") Then
			OEM_SetNaNToZero = True
		Else
			OEM_SetNaNToZero = False
		End If
		If localString.Contains("FAKEABBROWSE") Or localString.Contains("FAKE AB BROWSE") Then
			OEM_FakeABBrowse = True
		Else
			OEM_FakeABBrowse = False
		End If
		If localString.Contains("FAKEABBROWSE") Or localString.Contains("FAKE AB BROWSE") Then
			OEM_FakeABBrowse = True
		Else
			OEM_FakeABBrowse = False
		End If
		' Contains("SPBSTATE") already matches "SPBSTATESEND", so either spelling turns the flag
		' on.
		If localString.Contains("SPBSTATESEND") Or localString.Contains("SPBSTATE") Then
			SpBStateSend = True
		Else
			SpBStateSend = False
		End If
		If localString.Contains("WEB TREND HISTORY RETURN ALL VALUES") Then
			WEBTrendHistoryReturnAllValues = True
		Else
			WEBTrendHistoryReturnAllValues = False
		End If
	End Sub

	''' <summary>
	''' These callback signatures are declared here for other code to implement and invoke; nothing
	''' in this module calls them.
	''' </summary>
	Public Delegate Sub DelegateDriverInterfaceUpdateValues(ByVal RawValueReturned() As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean, ByVal UpdateTimestampOnly As Boolean)
	Public Delegate Sub DelegateOPCUpdateValues(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Integer)
	Public Delegate Sub DelegateUDIDriverRawValuesUpdate(ByVal DriverType As String, ByVal MachineName As String, ByVal Values() As Object)
End Module
