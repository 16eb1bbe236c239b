Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

'''<summary>
'''Backs the webconfig one-click flow (OPCDA node): enumerate OPC DA
'''servers, browse a server's branch/item namespace, and commit the user's
'''selection into the OAS tag table. These are plain synchronous
'''requests/responses from a stateless REST call.
'''</summary>
Namespace CalraRen
Public Class OneClickOPCDACore

	'One OPC browse / import per request, partitioned by caller identity.
	'A stateless REST handler has no real session to key off, so the
	'process-wide base key covers both anonymous and authenticated callers -
	'concurrent requests from different anonymous browsers still contend on
	'the same key.
	Private Shared ReadOnly PROCESS_KEY As String = "oas-webconfig-opcda-" + Guid.NewGuid().ToString("N")

	'Authenticated callers pass their connection name so concurrent browses
	'against different servers don't serialize. Falls back to the
	'process-wide key when no connection name is given.
	Private Shared Function AppKey(conn As String) As String
		If String.IsNullOrEmpty(conn) Then Return PROCESS_KEY
		Dim sb As New System.Text.StringBuilder()
		For Each ch As Char In conn
			' Only letters, digits and '-' survive, so "Plant A/1" becomes "PlantA1"; connection
			' names that differ only in dropped characters share one key.
			If Char.IsLetterOrDigit(ch) OrElse ch = "-"c Then sb.Append(ch)
		Next
		Return PROCESS_KEY + "-" + sb.ToString()
	End Function

	'Enumerate distinct OPC DA servers. 'spec' selects the URL scope:
	'da1 / da2 / da3, or all (default) for the union across all three.
	'Returns the server list.
	Public Shared Function Servers(session As WebRESTSession, node As String, spec As String, conn As String) As IActionResult
		Dim specs As Integer()
		' A null spec means "all", and any unrecognized value also queries all three scopes.
		Select Case (If(spec, "all")).ToLowerInvariant()
			Case "da1" : specs = {1}
			Case "da2" : specs = {2}
			Case "da3" : specs = {3}
			Case Else : specs = {1, 2, 3}
		End Select

		' Server names are de-duplicated case-insensitively across scopes, and the first casing
		' seen is the one kept.
		Dim unique As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		Dim result As New ZalreZo.CalraRen.Messages.OPCDAServerList With {.Servers = New List(Of String)}
		Dim lastError As String = Nothing
		For Each s In specs
			Dim res = OASOPCDA.SecureGetListOfOPCServers3(session.Username, session.CryptPassword, If(node, ""), AppKey(conn), s)
			Dim err = FirstError(res)
			If err IsNot Nothing Then
				' A failed scope does not stop the other scopes. Its error is reported only if no
				' scope returned any server.
				lastError = err
				Continue For
			End If
			'Skip the leading status entry; every other entry is a server
			'ProgID. A mid-list "Error" sentinel only matters if we end up
			'with no servers to report.
			Dim i As Integer = 1
			While i <= res.Length - 1
				If String.Equals(res(i), "Error", StringComparison.Ordinal) Then
					' The sentinel's following entry is its message, so both are skipped. An empty
					' message keeps the previous lastError.
					If i + 1 <= res.Length - 1 AndAlso Not String.IsNullOrEmpty(res(i + 1)) Then lastError = res(i + 1)
					i += 2
					Continue While
				End If
				If Not String.IsNullOrEmpty(res(i)) AndAlso unique.Add(res(i)) Then result.Servers.Add(res(i))
				i += 1
			End While
		Next

		' Once any server is found, collected errors are dropped. With no servers and no error, an
		' empty list is returned as a normal result.
		If result.Servers.Count = 0 AndAlso lastError IsNot Nothing Then Return ErrorResult(lastError)
		result.Servers.Sort(StringComparer.OrdinalIgnoreCase)
		Return New ObjectResult(result)
	End Function

	'Browse a server's branch/item namespace at 'path'. The raw op arrays
	'are parsed into structured branch / item lists; a path with no
	'children legitimately yields empty lists.
	Public Shared Function Browse(session As WebRESTSession, node As String, server As String, path As String, conn As String) As IActionResult
		Dim scope As String = If(path, "")

		' Branches are fetched first, and a branch failure returns before the item request is
		' made.
		Dim branchRes = OASOPCDA.SecureGetOPCBranches4(session.Username, session.CryptPassword, If(node, ""), AppKey(conn), server, scope)
		Dim branchErr = FirstError(branchRes)
		If branchErr IsNot Nothing Then Return ErrorResult(branchErr)
		Dim branchDataErr = DataError(branchRes)
		If branchDataErr IsNot Nothing Then Return ErrorResult(branchDataErr)

		Dim itemRes = OASOPCDA.SecureGetBrowseOPCItems3(session.Username, session.CryptPassword, If(node, ""), AppKey(conn), server, scope)
		Dim itemErr = FirstError(itemRes)
		If itemErr IsNot Nothing Then Return ErrorResult(itemErr)
		Dim itemDataErr = DataError(itemRes)
		If itemDataErr IsNot Nothing Then Return ErrorResult(itemDataErr)

		Dim result As New ZalreZo.CalraRen.Messages.OPCDABrowseResult With {
			.Branches = New List(Of CalraRen.Messages.OPCDABranchNode),
			.Items = New List(Of CalraRen.Messages.OPCDAItemNode)
		}
		'Branches arrive as [name, fullPath, name, fullPath, ...] after the
		'leading status entry.
		For i As Integer = 1 To branchRes.Length - 1 Step 2
			Dim bn = branchRes(i)
			' Stepping by 2 means a "Success" entry in a name slot also skips the entry after it.
			If String.Equals(bn, "Success", StringComparison.Ordinal) Then Continue For
			' A trailing name with no partner uses itself as the path. For example, [status, "a",
			' "pa", "b"] gives b the path "b".
			Dim bp = If(i + 1 <= branchRes.Length - 1, branchRes(i + 1), bn)
			If Not String.IsNullOrEmpty(bn) Then result.Branches.Add(New CalraRen.Messages.OPCDABranchNode With {.Name = bn, .Path = bp})
		Next
		'Items arrive as [name, itemID, name, itemID, ...].
		For i As Integer = 1 To itemRes.Length - 1 Step 2
			Dim nm = itemRes(i)
			' A trailing name with no ItemID uses the name as the ItemID.
			Dim id = If(i + 1 <= itemRes.Length - 1, itemRes(i + 1), nm)
			If Not String.IsNullOrEmpty(nm) Then result.Items.Add(New CalraRen.Messages.OPCDAItemNode With {.Name = nm, .ItemID = id})
		Next
		Return New ObjectResult(result)
	End Function

	'Commit the selected items into the tag table. Builds an
	'OASTags.SecureCSVImport payload directly - header plus one row per item.
	Public Shared Function AddTags(session As WebRESTSession, node As String, server As String, taggroup As String, updaterate As Double, dataType As String, autotype As Boolean, conn As String, items As List(Of ZalreZo.CalraRen.Messages.OPCDAItemNode)) As IActionResult
		If items Is Nothing OrElse items.Count = 0 Then Return ErrorResult("No items selected.")

		' A zero or negative rate becomes 1. Invariant formatting keeps up to 3 decimals: 0.5
		' gives "0.5" and 2.12345 gives "2.123".
		If updaterate <= 0 Then updaterate = 1
		Dim rateStr As String = updaterate.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
		Dim defaultType As String = If(String.IsNullOrEmpty(dataType), "Double Float", dataType)

		'autotype resolves each item's native VarType from the OPC server and
		'maps it to an OAS type.
		Dim resolvedTypes As String() = If(autotype, ResolveDataTypes(session, node, server, conn, items), Nothing)

		' The VB upper bound is items.Count, so there is one slot for the header plus one per
		' item.
		Dim csv(items.Count) As String
		csv(0) = "Tag,Value - Data Type,Value - Source,Value - OPC Item,Value - OPC Update Rate,Value - OPC Access Path,Last Column"
		Dim idx As Integer = 0
		For Each item In items
			idx += 1
			Dim itemID As String = If(item.ItemID, "")
			' An item with no name takes its ItemID as the tag name.
			Dim tagName As String = If(String.IsNullOrEmpty(item.Name), itemID, item.Name)
			' In VB a Nothing taggroup equals "", so a null group adds no prefix.
			Dim fullTag As String = If(taggroup <> "", taggroup & "." & tagName, tagName)
			'Falls back to the default when the server couldn't resolve a
			'type (or autotype was off entirely).
			Dim itemType As String = defaultType
			' Resolved types line up with items by position. A short or empty entry keeps the
			' default.
			If resolvedTypes IsNot Nothing AndAlso (idx - 1) < resolvedTypes.Length AndAlso Not String.IsNullOrEmpty(resolvedTypes(idx - 1)) Then itemType = resolvedTypes(idx - 1)
			' The ItemID is always quoted with its quotes doubled, and the access-path column
			' stays empty. The fields must follow the header's column order.
			csv(idx) = CsvField(fullTag) & "," & CsvField(itemType) & "," & "OPCItem,""" & itemID.Replace("""", """""") & """," & rateStr & ",," & "Last Column"
		Next

		Dim resp() As String = OASTags.SecureCSVImport(session.Username, session.CryptPassword, csv)
		' A missing or empty import response is thrown as a network failure rather than returned
		' as an error result.
		If resp Is Nothing OrElse resp.Length < 1 Then Throw New RESTNetworkException
		Dim result As New ZalreZo.CalraRen.Messages.Response With {.status = If(resp(0) = "Success", "OK", "ERROR"), .messages = New List(Of String)}
		If resp(0) = "Success" Then
			'Any further detail follows the leading "Success".
			For i As Integer = 1 To resp.Length - 1
				result.messages.Add(resp(i))
			Next
		Else
			Dim em As String = If(resp.Length > 1, resp(1), "Import failed")
			' A security failure becomes a 401 instead of an error body.
			If em.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
			result.messages = New List(Of String)({em})
		End If
		Return New ObjectResult(result)
	End Function

	'Resolve each selected item's OAS data type from its native OPC VarType by
	'reading the item properties and mapping with VarTypeToOAS. Best-effort:
	'entries that couldn't be resolved stay empty (caller falls back to the
	'default type).
	Private Shared Function ResolveDataTypes(session As WebRESTSession, node As String, server As String, conn As String, items As List(Of ZalreZo.CalraRen.Messages.OPCDAItemNode)) As String()
		Dim count As Integer = items.Count
		' items is never empty here because AddTags returns early for that case. Unresolved slots
		' stay Nothing, and the caller reads Nothing as "use the default".
		Dim types(count - 1) As String
		Try
			'Properties are keyed by the item within the server; strip the
			'server-relative "Server\" prefix off the ItemID.
			Dim itemNames(count - 1) As String
			For i As Integer = 0 To count - 1
				itemNames(i) = ItemWithinServer(items(i).ItemID, server, node)
			Next
			Dim propList() As Boolean = {True, False, False, False, False, False}
			Dim props() As Object = OASOPCDA.SecureGetPropertiesForOPCItems(session.Username, session.CryptPassword, If(node, ""), AppKey(conn), server, itemNames, propList)
			' props(0) is the status and props(2) holds one property array per requested item.
			' Anything else yields all-empty types.
			If props Is Nothing OrElse props.Length < 3 OrElse Not "Success".Equals(TryCast(props(0), String), StringComparison.Ordinal) Then Return types
			Dim allProps = TryCast(props(2), Object())
			If allProps Is Nothing Then Return types
			For i As Integer = 0 To Math.Min(allProps.Length, count) - 1
				Dim itemProps = TryCast(allProps(i), Object())
				If itemProps Is Nothing OrElse itemProps.Length < 3 Then Continue For
				' itemProps(1) is read as a flag and itemProps(2) as the VarType, and only a true
				' flag assigns a type.
				If ToBool(itemProps(1)) Then types(i) = VarTypeToOAS(ToInt(itemProps(2)))
			Next
		Catch
			Return types
		End Try
		Return types
	End Function

	'Strip a server-relative "Server\" prefix (or "\\node\Server\" for a
	'remote node) off an absolute OPC item id.
	Private Shared Function ItemWithinServer(itemId As String, server As String, node As String) As String
		Dim id As String = If(itemId, "")
		Dim serverPart As String
		' An empty node and "localhost" are both local. Node "PC2" with server "S" strips the
		' prefix "\\PC2\S\".
		If String.IsNullOrEmpty(node) OrElse String.Equals(node, "localhost", StringComparison.OrdinalIgnoreCase) Then
			serverPart = server & "\"
		Else
			serverPart = "\\" & node & "\" & server & "\"
		End If
		If id.StartsWith(serverPart, StringComparison.OrdinalIgnoreCase) Then Return id.Substring(serverPart.Length)
		Return id
	End Function

	'Map an OPC VarType (low 12 bits) to an OAS data type.
	Private Shared Function VarTypeToOAS(vt As Integer) As String
		' Masking drops the high flag bits, so &H2005 maps as 5 to "Double Float". An unmapped
		' VarType returns "", which the caller replaces with the default type.
		Select Case (vt And &HFFF)
			Case 11 : Return "Boolean"
			Case 2 : Return "Short Integer"
			Case 3 : Return "Integer"
			Case 20 : Return "Long Integer"
			Case 4 : Return "Single Float"
			Case 5 : Return "Double Float"
			Case 8 : Return "String"
			Case 16, 17 : Return "Byte"
			Case 18, 19, 21 : Return "Unsigned Integer"
			Case Else : Return ""
		End Select
	End Function

	'Property values arrive boxed as objects, so normalize defensively.
	Private Shared Function ToBool(o As Object) As Boolean
		If TypeOf o Is Boolean Then Return CBool(o)
		' A non-Boolean is parsed from its text, so "true" and "True" pass and anything else is
		' False.
		Dim b As Boolean : Return (o IsNot Nothing AndAlso Boolean.TryParse(o.ToString(), b) AndAlso b)
	End Function

	Private Shared Function ToInt(o As Object) As Integer
		If o Is Nothing Then Return 0
		Dim i As Integer
		' Non-numeric text gives 0, which maps to no type.
		Return If(Integer.TryParse(o.ToString(), i), i, 0)
	End Function

	'A response of the form [status, "Error", message...] carries an error
	'in its data; return the first line of the message.
	Private Shared Function DataError(res As String()) As String
		If res Is Nothing OrElse res.Length < 3 Then Return Nothing
		If String.Equals(res(1), "Error", StringComparison.Ordinal) AndAlso Not String.IsNullOrEmpty(res(2)) Then
			Dim msg As String = res(2)
			Dim nl As Integer = msg.IndexOfAny({ChrW(13), ChrW(10)})
			' nl > 0 means a message that starts with a line break is returned whole.
			If nl > 0 Then msg = msg.Substring(0, nl)
			Return msg
		End If
		Return Nothing
	End Function

	'A missing response or a leading "Error" is a failure. Empty results
	'are valid (no branches at a leaf path).
	Private Shared Function FirstError(res As String()) As String
		If res Is Nothing OrElse res.Length < 1 Then Return "No response from the OPC service"
		' Only an exact "Error" first entry fails. One with no message gets a generic text.
		If res(0) = "Error" Then Return If(res.Length > 1, res(1), "OPC browse failed")
		Return Nothing
	End Function

	'Quote a CSV field when it holds a delimiter, quote or line break,
	'doubling any embedded quotes.
	Private Shared Function CsvField(value As String) As String
		Dim v As String = If(value, "")
		' For example, a,b becomes "a,b", and He said "x" becomes "He said ""x""".
		If v.IndexOfAny({","c, """"c, ChrW(13), ChrW(10)}) < 0 Then Return v
		Return """" & v.Replace("""", """""") & """"
	End Function

	Private Shared Function ErrorResult(message As String) As IActionResult
		' The Contains match is case-sensitive. Only this exact text turns an error into a 401.
		If message IsNot Nothing AndAlso message.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
		Return New ObjectResult(New ZalreZo.CalraRen.Messages.Response With {.status = "ERROR", .messages = New List(Of String)({message})})
	End Function
End Class
End Namespace
