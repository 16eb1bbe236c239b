Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

'''<summary>
'''Backs the webconfig one-click flow (OPCUA node): browse an OPC UA
'''server's namespace and commit the user's variable selection into the
'''OAS tag table. The browse is a thin wrapper over the SecureOPCUABrowse
'''call.
'''</summary>
Namespace CalraRen
Public Class OneClickOPCUACore

	'Browse one level of an OPC UA server, rooted at 'node' (a NodeID
	'string, or an empty string for the root). Returns the direct
	'sub-folders and variables at that node; the caller walks the tree one
	'level at a time via repeated calls, passing the current node.
	Public Shared Function Browse(session As WebRESTSession, drivername As String, node As String) As IActionResult
		Dim objRequest As New BrilaRel.OPC_UA_Browse With {
			.Version = 6,
			.DomainNameSecurityOverride = "PrevBrowse_" + drivername,
			.StartingNodeID = If(node, ""),
			.GetOnlyVariables = False,
			.GetAllItems = False
		}

		' CType passes Nothing through to the check below. Any other result type throws here.
		Dim objResult = CType(OASOPCUA.SecureOPCUABrowse(session.Username, session.CryptPassword, Nothing, objRequest, True), BrilaRel.OPC_UA_Browse_Result)
		If objResult Is Nothing Then Throw New RESTNetworkException

		If Not objResult.Success Then
			' A failed browse with no ErrorString still returns a message.
			Dim em As String = If(objResult.ErrorString, "OPC UA browse failed")
			If em.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
			Return New ObjectResult(New ZalreZo.CalraRen.Messages.Response With {.status = "ERROR", .messages = New List(Of String)({em})})
		End If

		Dim result As New ZalreZo.CalraRen.Messages.OPCUABrowseResult With {
			.Folders = New List(Of CalraRen.Messages.OPCUAFolderNode),
			.Variables = New List(Of CalraRen.Messages.OPCUAVariableNode)
		}

		If objResult.FolderNames IsNot Nothing Then
			For i As Integer = 0 To objResult.FolderNames.Length - 1
				result.Folders.Add(New CalraRen.Messages.OPCUAFolderNode With { _
					.Name = objResult.FolderNames(i), _
					.NodeID = SafeIdx(objResult.FolderNodeIDs, i)})
			Next
		End If

		If objResult.VariableNames IsNot Nothing Then
			For i As Integer = 0 To objResult.VariableNames.Length - 1
				Dim dt As String = SafeIdx(objResult.VariableDataTypes, i)
				' "ReadProperties" is cleared so the variable reports no type, and AddTags then
				' imports it as "Double Float".
				If dt = "ReadProperties" Then dt = ""
				result.Variables.Add(New CalraRen.Messages.OPCUAVariableNode With { _
					.Name = objResult.VariableNames(i), _
					.NodeID = SafeIdx(objResult.VariableNodeIDs, i), _
					.NamespaceUri = SafeIdx(objResult.VariableNamespaces, i), _
					.DataType = dt})
			Next
		End If

		Return New ObjectResult(result)
	End Function

	'Commit the variables the user selected into the tag table. Builds an
	'OASTags.SecureCSVImport payload directly.
	Public Shared Function AddTags(session As WebRESTSession, drivername As String, taggroup As String, pollrate As Double, variables As List(Of ZalreZo.CalraRen.Messages.OPCUAVariableNode)) As IActionResult
		' An empty or null selection returns an ERROR body without calling the import.
		If variables Is Nothing OrElse variables.Count = 0 Then Return New ObjectResult(New ZalreZo.CalraRen.Messages.Response With {.status = "ERROR", .messages = New List(Of String)({"No variables selected."})})

		' A zero or negative poll rate becomes 1, formatted invariantly with up to 3 decimals.
		If pollrate <= 0 Then pollrate = 1
		Dim rateStr As String = pollrate.ToString("0.###", Globalization.CultureInfo.InvariantCulture)

		' The upper bound is variables.Count, which gives the header plus one row per variable.
		Dim csv(variables.Count) As String
		csv(0) = "Tag,Value - Data Type,Value - Source,Value - Driver Interface,Value - Driver Interface Polling Rate,Value - OPCUA NodeID,Value - OPCUA Namespace,Last Column"
		Dim idx As Integer = 0
		For Each variable In variables
			idx += 1
			' A Nothing taggroup equals "" in VB, so the name is used without a prefix.
			Dim fullTag As String = If(taggroup <> "", taggroup & "." & variable.Name, variable.Name)
			Dim itemType As String = If(String.IsNullOrEmpty(variable.DataType), "Double Float", variable.DataType)
			' The NodeID is always quoted with its quotes doubled, and the other fields are quoted
			' only when needed. The fields must match the header's column order.
			csv(idx) = CsvField(fullTag) & "," & CsvField(itemType) & "," & "OPCUA," & CsvField(drivername) & "," & rateStr & ",""" & If(variable.NodeID, "").Replace("""", """""") & """," & CsvField(variable.NamespaceUri) & "," & "Last Column"
		Next

		Dim resp() As String = OASTags.SecureCSVImport(session.Username, session.CryptPassword, csv)
		' A missing or empty import response is thrown as a network failure.
		If resp Is Nothing OrElse resp.Length < 1 Then Throw New RESTNetworkException
		Dim result As New ZalreZo.CalraRen.Messages.Response With {.status = If(resp(0) = "Success", "OK", "ERROR"), .messages = New List(Of String)}
		If resp(0) = "Success" Then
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

	'Quote a CSV field when it holds a delimiter, quote or line break,
	'doubling any embedded quotes.
	Private Shared Function CsvField(value As String) As String
		Dim v As String = If(value, "")
		If v.IndexOfAny({","c, """"c, ChrW(13), ChrW(10)}) < 0 Then Return v
		Return """" & v.Replace("""", """""") & """"
	End Function

	Private Shared Function SafeIdx(arr As String(), i As Integer) As String
		' A null array, or an index past its end, yields "" so the parallel arrays can differ in
		' length.
		If arr IsNot Nothing AndAlso i < arr.Length Then Return arr(i)
		Return ""
	End Function
End Class
End Namespace
