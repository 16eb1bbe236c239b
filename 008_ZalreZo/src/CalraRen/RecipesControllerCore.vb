' Implements the recipe-group REST operations: create, update, delete, database connection test,
' table verification and property reads. Each operation calls OASRecipes in-process when both
' networknode and ldc are blank. Otherwise it forwards the same operation by name through
' RESTServiceModule.GetLDCData, with a positional argument array. Most replies are arrays holding
' a status at index 0 and a message at index 1. "Success" counts as success; failures become 401
' or 404 by substring matching, and a Nothing reply raises RESTNetworkException. Creating a group
' takes two ordered calls, first adding the recipe and then setting its parameter values; reads
' turn positional field arrays back into Messages.Recipes objects.
Imports Microsoft.AspNetCore.Mvc
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions

Namespace CalraRen


	''' <summary>
	''' Contains only Shared functions and no fields, so nothing is kept between calls; everything
	''' needed arrives through the session and parameters.
	''' </summary>
	Public Class RecipesControllerCore

		''' <summary>
		''' Processes the groups in list order and collects failures as "name message" strings
		''' instead of stopping at the first one. A Nothing reply throws at once, so groups earlier
		''' in the list stay created while later ones are never attempted. For example, if A
		''' succeeds and B fails with "x", the body is ERROR with messages {"B x"}.
		''' </summary>
		Public Shared Function CreateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of Messages.Recipes), Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
			Dim errs As New List(Of String)
			' An empty list returns an ERROR body without touching any recipe; a Nothing list
			' would fail on .Count before this check can help.
			If groups.Count < 1 Then
				Dim response As Messages.Response = New Messages.Response() With {.status = "ERROR", .messages = New List(Of String)() From {"NO GROUPS DEFINED"}}
				Return New ObjectResult(response)
			End If
			Dim result As String()
			For Each g As Messages.Recipes In groups
				' GetNamesAndValues returns a two-element array with tag names at index 0 and
				' matching values at index 1. Both are computed before the name check, so unnamed
				' groups are still converted and then discarded.
				Dim data = g.GetNamesAndValues()
				Dim tags = CType(data(0), String())
				Dim values = CType(data(1), Object())
				If g.Name IsNot Nothing Then
					Dim name = g.Name
					' Plain And is harmless here because both operands are side-effect-free
					' checks. Routing is local only when both targets are blank, so networknode ""
					' with ldc "X" is forwarded.
					If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
						result = OASRecipes.SecureAddRecipe(session.Username, session.CryptPassword, name, False, False)
					Else
						' The forwarded argument list sends 1 and an empty string ahead of the
						' encrypted password where the local call takes session.Username, and it
						' omits the two trailing False flags.
						result = CType(RESTServiceModule.GetLDCData("SecureAddRecipe", {1, "", session.CryptPassword, name}, networknode, ldc), String())
					End If
					If result Is Nothing Then
						Throw New RESTNetworkException()
					Else
						' Parameter values are written only after the add succeeds, so a failed
						' add skips the second call for that group. Any non-success reply is read
						' as having a message at index 1.
						If result(0) <> "Success" Then
							errs.Add(name & " " & result(1))
						Else
							If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
								' Passes the same tags and values arrays produced by
								' GetNamesAndValues, keeping names and values aligned by index.
								result = OASRecipes.SecureSetRecipe_Parameter_Values(session.Username, session.CryptPassword, tags, values, name, 2, False, False)
							Else
								result = CType(RESTServiceModule.GetLDCData("SecureSetRecipe_Parameter_Values", {1, "", session.CryptPassword, tags, values, name}, networknode, ldc), String())
							End If
							If result Is Nothing Then
								Throw New RESTNetworkException()
							Else
								If result(0) <> "Success" Then
									errs.Add(name & " " & result(1))
								End If
							End If
						End If
					End If
				Else
					errs.Add("Create group failed, name was not specified.")
				End If
			Next
			' Starts as OK and is changed to ERROR only if any failure string was collected.
			Dim response1 As New Messages.Response() With {.status = "OK", .messages = New List(Of String)() From {"CREATE COMPLETE"}}
			If errs.Count > 0 Then
				For Each e As String In errs
					' One authorization failure anywhere in the batch turns the whole response
					' into a bodiless 401, even when other groups were created. The other
					' collected messages are then lost.
					If e.Contains("Invalid Security Access") Then
						Return New UnauthorizedResult()
					End If
				Next
				response1.status = "ERROR"
				response1.messages = errs
			End If
			Return New ObjectResult(response1)
		End Function

		''' <summary>
		''' Creates one recipe using the same add-then-set order as CreateGroups, but stops at the
		''' first failure and reports a single message.
		''' </summary>
		Public Shared Function CreateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As Messages.Recipes, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
			If group Is Nothing Then
				Dim response As Messages.Response = New Messages.Response() With {.status = "ERROR", .messages = New List(Of String)() From {"GROUP NOT DEFINED"}}
				Return New ObjectResult(response)
			End If
			Dim result As String()
			Dim rname As String
			' A non-Nothing name parameter overrides group.Name and is written back into the group
			' before GetNamesAndValues runs, so both calls use one name.
			If name Is Nothing Then
				rname = group.Name
			Else
				rname = name
				group.Name = name
			End If
			If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
				result = OASRecipes.SecureAddRecipe(session.Username, session.CryptPassword, rname, False, False)
			Else
				result = CType(RESTServiceModule.GetLDCData("SecureAddRecipe", {1, "", session.CryptPassword, rname}, networknode, ldc), String())
			End If
			' A Nothing reply from the add step throws at once. A failed add skips the value step,
			' and its reply falls through to the error mapping below.
			If result Is Nothing Then
				Throw New RESTNetworkException()
			End If
			If result(0) = "Success" Then
				Dim data = group.GetNamesAndValues()
				Dim tags = CType(data(0), String())
				Dim values = CType(data(1), Object())
				If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
					result = OASRecipes.SecureSetRecipe_Parameter_Values(session.Username, session.CryptPassword, tags, values, rname, 2, False, False)
				Else
					result = CType(RESTServiceModule.GetLDCData("SecureSetRecipe_Parameter_Values", {1, "", session.CryptPassword, tags, values, rname}, networknode, ldc), String())
				End If
			End If

			Dim response1 As New Messages.Response() With {.status = "OK", .messages = New List(Of String)() From {"CREATE COMPLETE"}}
			' At this point result holds either the failed add reply or the value-setting reply.
			' Only authorization failures are mapped to a status code here; there is no 404
			' mapping for creation.
			If result Is Nothing Then
				Throw New RESTNetworkException()
			Else
				If result(0) <> "Success" Then
					Dim errmsg As String = result(1)
					If errmsg.Contains("Invalid Security Access") Then
						Return New UnauthorizedResult()
					End If
					response1.status = "ERROR"
					response1.messages = New List(Of String)() From {errmsg}
				End If
			End If
			Return New ObjectResult(response1)
		End Function

		''' <summary>
		''' Only writes parameter values and never adds, so updating a recipe that does not exist
		''' produces a failure whose text the final mapping turns into 404.
		''' </summary>
		Public Shared Function UpdateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of Messages.Recipes), Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
			Dim errs As New List(Of String)
			' An empty list returns an ERROR body without any engine call.
			If groups.Count < 1 Then
				Dim response As Messages.Response = New Messages.Response() With {.status = "ERROR", .messages = New List(Of String)() From {"NO GROUPS DEFINED"}}
				Return New ObjectResult(response)
			End If
			Dim result As String()
			For Each g As Messages.Recipes In groups
				If g.Name IsNot Nothing Then
					Dim data = g.GetNamesAndValues()
					Dim tags = CType(data(0), String())
					Dim values = CType(data(1), Object())
					Dim name = g.Name
					If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
						result = OASRecipes.SecureSetRecipe_Parameter_Values(session.Username, session.CryptPassword, tags, values, name, 2, False, False)
					Else
						result = CType(RESTServiceModule.GetLDCData("SecureSetRecipe_Parameter_Values", {1, "", session.CryptPassword, tags, values, name}, networknode, ldc), String())
					End If
					If result Is Nothing Then
						' As in CreateGroups, a Nothing reply aborts the batch, and groups already
						' updated stay changed.
						Throw New RESTNetworkException()
					Else
						If result(0) <> "Success" Then
							errs.Add(name & " " & result(1))
						End If
					End If
				Else
					errs.Add("Update group failed, name was not specified.")
				End If
			Next
			Dim response1 As New Messages.Response() With {.status = "OK", .messages = New List(Of String)() From {"UPDATE COMPLETE"}}
			If errs.Count > 0 Then
				' Errors are checked in collection order and the first match decides the status.
				' For example, errs {"A does not exist", "B Invalid Security Access"} returns 404,
				' not 401.
				For Each e As String In errs
					If e.Contains("Invalid Security Access") Then
						Return New UnauthorizedResult()
					ElseIf e.Contains("does not exist") Then
						Return New NotFoundResult()
					End If
				Next
				response1.status = "ERROR"
				response1.messages = errs
			End If
			Return New ObjectResult(response1)
		End Function

		''' <summary>
		''' Single-recipe form of UpdateGroups; a non-Nothing name overrides and is written into
		''' group.Name before conversion, as in CreateGroup.
		''' </summary>
		Public Shared Function UpdateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As Messages.Recipes, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
			If group Is Nothing Then
				Dim response As Messages.Response = New Messages.Response() With {.status = "ERROR", .messages = New List(Of String)() From {"GROUP NOT DEFINED"}}
				Return New ObjectResult(response)
			End If
			Dim result As String()
			Dim rname As String
			If name Is Nothing Then
				rname = group.Name
			Else
				rname = name
				group.Name = name
			End If
			Dim data = group.GetNamesAndValues()
			Dim tags = CType(data(0), String())
			Dim values = CType(data(1), Object())
			' Only the value-setting call is made, so the recipe must already exist.
			If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
				result = OASRecipes.SecureSetRecipe_Parameter_Values(session.Username, session.CryptPassword, tags, values, rname, 2, False, False)
			Else
				result = CType(RESTServiceModule.GetLDCData("SecureSetRecipe_Parameter_Values", {1, "", session.CryptPassword, tags, values, rname}, networknode, ldc), String())
			End If
			Dim response1 As New Messages.Response() With {.status = "OK", .messages = New List(Of String)() From {"UPDATE COMPLETE"}}
			If result Is Nothing Then
				Throw New RESTNetworkException()
			Else
				' Authorization text maps to 401, "does not exist" maps to 404, and any other
				' failure becomes an ERROR body carrying the engine's message.
				If result(0) <> "Success" Then
					Dim errmsg As String = result(1)
					If errmsg.Contains("Invalid Security Access") Then
						Return New UnauthorizedResult()
					ElseIf errmsg.Contains("does not exist") Then
						Return New NotFoundResult()
					End If
					response1.status = "ERROR"
					response1.messages = New List(Of String)() From {errmsg}
				End If
			End If
			Return New ObjectResult(response1)
		End Function

		''' <summary>
		''' Removes one recipe by name; the name is passed through unchanged, and there is no check
		''' for Nothing or blank.
		''' </summary>
		Public Shared Function DeleteGroup(ByVal session As WebRESTSession, ByVal name As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
			Dim result As String()
			Dim rname As String = name
			If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
				result = OASRecipes.SecureRemoveRecipe(session.Username, session.CryptPassword, rname, False)
			Else
				result = CType(RESTServiceModule.GetLDCData("SecureRemoveRecipe", {1, "", session.CryptPassword, name}, networknode, ldc), String())
			End If
			Dim response1 As New Messages.Response() With {.status = "OK", .messages = New List(Of String)() From {"DELETE COMPLETE"}}
			If result Is Nothing Then
				Throw New RESTNetworkException()
			Else
				' Here the not-found case is recognized by the text "Cannot Delete Recipe" rather
				' than "does not exist" as in the update methods.
				If result(0) <> "Success" Then
					Dim errmsg As String = result(1)
					If errmsg.Contains("Invalid Security Access") Then
						Return New UnauthorizedResult()
					ElseIf errmsg.Contains("Cannot Delete Recipe") Then
						Return New NotFoundResult()
					End If
					response1.status = "ERROR"
					response1.messages = New List(Of String)() From {errmsg}
				End If
			End If
			Return New ObjectResult(response1)
		End Function

		''' <summary>
		''' Reports the connection test as 200 with an anonymous {status, message} object whether or
		''' not the test succeeded. Only authorization failures become 401.
		''' </summary>
		Public Shared Function TestConnection(ByVal session As WebRESTSession, ByVal name As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
			Dim result As String()
			If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
				result = OASRecipes.SecureTestDBConnection(session.Username, session.CryptPassword, name)
			Else
				result = CType(RESTServiceModule.GetLDCData("SecureTestDBConnection", {1, "", session.CryptPassword, name}, networknode, ldc), String())
			End If
			' An empty array is treated the same as a missing reply because there is no status to
			' read.
			If result Is Nothing OrElse result.Length = 0 Then
				Throw New RESTNetworkException()
			Else
				' A Nothing status becomes "", and a one-element reply gets an empty message. That
				' keeps the Contains check below from failing.
				Dim good As String = If(result(0), "")
				Dim errmsg As String = If(result.Length > 1, result(1), "")
				If errmsg.Contains("Invalid Security Access") Then
					Return New UnauthorizedResult()
				Else
					Return New OkObjectResult(New With {.status = good, .message = errmsg})
				End If
			End If
		End Function

		''' <summary>
		''' Returns the engine's reply unchanged as 200 without reading any status from it. The
		''' result is typed Object, so the forwarded reply needs no cast.
		''' </summary>
		Public Shared Function VerifyTable(ByVal session As WebRESTSession, ByVal name As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
			Dim result As Object
			If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
				result = OASRecipes.SecureVerifyRecipeTable(session.Username, session.CryptPassword, name)
			Else
				result = RESTServiceModule.GetLDCData("SecureVerifyRecipeTable", {1, "", session.CryptPassword, name}, networknode, ldc)
			End If
			If result Is Nothing Then
				Throw New RESTNetworkException()
			End If
			Return New OkObjectResult(result)
		End Function


#Region "global calls"

		''' <summary>
		''' Reads recipe properties for one named recipe, or for all recipes when GetAllGroups is
		''' set. It maps each positional reply into a Messages.Recipes object using a field-name
		''' index built from the reply's own header.
		''' </summary>
		Public Shared Function GetGroupProperties(un As String, cryptpassword As String, GetAllGroups As Boolean, name As String, networknode As String, ldc As String) As IActionResult

			' In Visual Basic a Nothing string compares equal to "", so a missing username also
			' returns 401 before any engine call.
			If un = "" Then
				Return New UnauthorizedResult()
			End If

			Dim data As Object()
			If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
				data = OASRecipes.SecureGetRecipeProperties(un, cryptpassword, name, 1, False, 1, GetAllGroups)
			Else
				' The forwarded form sends 1 and an empty string in place of the username and
				' passes fewer arguments than the local call; GetAllGroups is still sent.
				data = CType(RESTServiceModule.GetLDCData("SecureGetRecipeProperties", {1, "", cryptpassword, name, 1, GetAllGroups}, networknode, ldc), Object())
			End If
			' A usable reply needs at least a status and a second element; anything shorter is
			' treated as a transport failure.
			If data Is Nothing OrElse data.Length < 2 Then
				Throw New RESTNetworkException()
			Else
				' On success the layout is status at index 0, field names at index 1 and the
				' payload at index 2. The payload is an array of per-group replies for all groups,
				' or a single reply otherwise.
				If CType(data(0), String) = "Success" Then
					Dim results As New List(Of Messages.Recipes)
					Dim fnames() As String = CType(data(1), String())
					Dim items() As Object
					If GetAllGroups Then
						items = CType(data(2), Object())
					Else
						' Wraps the single reply in a one-element array so the same loop handles
						' both modes.
						items = New Object(0) {}
						items(0) = data(2)
					End If
					Dim grp() As Object, fdata() As Object
					Dim findex As New Dictionary(Of String, Object)
					Dim i As Integer
					' Builds a name-to-position index. Blank names are skipped and duplicates keep
					' their first position, so {"Name","","RecipeActive","Name"} gives Name→0 and
					' RecipeActive→2.
					For i = 0 To fnames.GetLength(0) - 1
						If fnames(i) <> "" Then
							If Not findex.ContainsKey(fnames(i)) Then findex.Add(fnames(i), i)
						End If
					Next
					Dim ti As Integer
					For Each grp In items
						' Each per-group reply has its own status at index 0 and a value array
						' aligned with fnames at index 1. Replies whose status is not "Success"
						' are skipped, so in all-groups mode they simply do not appear.
						If CType(grp(0), String) = "Success" Then
							fdata = CType(grp(1), Object())
							Dim g As New Messages.Recipes
							'Assign values to the new Recipe object based on available data
							'Note an older REST API may not include the new fields but newer REST API adds the new parameters on at the end
							If findex.ContainsKey("Name") Then
								' The index values were stored boxed as Object, so each lookup
								' converts back to Integer before indexing fdata.
								ti = CType(findex("Name"), Integer)
								If fdata(ti) IsNot Nothing Then g.Name = CType(fdata(ti), String)
							End If
							If findex.ContainsKey("RecipeActive") Then
								ti = CType(findex("RecipeActive"), Integer)
								If fdata(ti) IsNot Nothing Then g.RecipeActive = fdata(ti)
							End If
							If findex.ContainsKey("UseTagValueToActivateRecipe") Then
								ti = CType(findex("UseTagValueToActivateRecipe"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseTagValueToActivateRecipe = fdata(ti)
							End If
							If findex.ContainsKey("TagForActivateRecipe") Then
								ti = CType(findex("TagForActivateRecipe"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagForActivateRecipe = fdata(ti)
							End If
							If findex.ContainsKey("RecipeType") Then
								ti = CType(findex("RecipeType"), Integer)
								If fdata(ti) IsNot Nothing Then g.RecipeType = fdata(ti)
							End If
							If findex.ContainsKey("TagForExecute") Then
								ti = CType(findex("TagForExecute"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagForExecute = fdata(ti)
							End If
							If findex.ContainsKey("ExecutionType") Then
								ti = CType(findex("ExecutionType"), Integer)
								If fdata(ti) IsNot Nothing Then g.ExecutionType = fdata(ti)
							End If
							If findex.ContainsKey("ExecutionRate") Then
								ti = CType(findex("ExecutionRate"), Integer)
								If fdata(ti) IsNot Nothing Then g.ExecutionRate = fdata(ti)
							End If
							If findex.ContainsKey("TimeOfDayToExecute") Then
								ti = CType(findex("TimeOfDayToExecute"), Integer)
								If fdata(ti) IsNot Nothing Then
									Dim ts As TimeSpan
									' Only a real TimeSpan is kept; any other non-Nothing type
									' becomes zero hours. For example, 1.5 hours becomes
									' "01:30:00", and a string value becomes "00:00:00".
									If fdata(ti).GetType Is GetType(TimeSpan) Then ts = CType(fdata(ti), TimeSpan) Else ts = TimeSpan.FromHours(0)
									g.TimeOfDayToExecute = ts.ToString
								End If
							End If
							If findex.ContainsKey("UseTagValueForConfirmation") Then
								ti = CType(findex("UseTagValueForConfirmation"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseTagValueForConfirmation = fdata(ti)
							End If
							If findex.ContainsKey("TagForConfirmation") Then
								ti = CType(findex("TagForConfirmation"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagForConfirmation = fdata(ti)
							End If
							If findex.ContainsKey("UseTagValueForErrors") Then
								ti = CType(findex("UseTagValueForErrors"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseTagValueForErrors = fdata(ti)
							End If
							If findex.ContainsKey("TagForErrors") Then
								ti = CType(findex("TagForErrors"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagForErrors = fdata(ti)
							End If
							If findex.ContainsKey("Timeout") Then
								ti = CType(findex("Timeout"), Integer)
								If fdata(ti) IsNot Nothing Then g.Timeout = fdata(ti)
							End If
							If findex.ContainsKey("FloatDeadband") Then
								ti = CType(findex("FloatDeadband"), Integer)
								If fdata(ti) IsNot Nothing Then g.FloatDeadband = fdata(ti)
							End If
							If findex.ContainsKey("WriteAlwaysWithNoCheck") Then
								ti = CType(findex("WriteAlwaysWithNoCheck"), Integer)
								If fdata(ti) IsNot Nothing Then g.WriteAlwaysWithNoCheck = fdata(ti)
							End If
							If findex.ContainsKey("SkipNullDBValues") Then
								ti = CType(findex("SkipNullDBValues"), Integer)
								If fdata(ti) IsNot Nothing Then g.SkipNullDBValues = fdata(ti)
							End If
							If findex.ContainsKey("KeepDBConnectionOpen") Then
								ti = CType(findex("KeepDBConnectionOpen"), Integer)
								If fdata(ti) IsNot Nothing Then g.KeepDBConnectionOpen = fdata(ti)
							End If
							If findex.ContainsKey("UseStoredProcedure") Then
								ti = CType(findex("UseStoredProcedure"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseStoredProcedure = fdata(ti)
							End If
							If findex.ContainsKey("TagNameField") Then
								ti = CType(findex("TagNameField"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagNameField = fdata(ti)
							End If
							If findex.ContainsKey("TagValueField") Then
								ti = CType(findex("TagValueField"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagValueField = fdata(ti)
							End If
							If findex.ContainsKey("DBProvider") Then
								ti = CType(findex("DBProvider"), Integer)
								If fdata(ti) IsNot Nothing Then g.DBProvider = fdata(ti)
							End If
							If findex.ContainsKey("DBServerName") Then
								ti = CType(findex("DBServerName"), Integer)
								If fdata(ti) IsNot Nothing Then g.DBServerName = fdata(ti)
							End If
							If findex.ContainsKey("UseTagValueForDBServerName") Then
								ti = CType(findex("UseTagValueForDBServerName"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseTagValueForDBServerName = fdata(ti)
							End If
							If findex.ContainsKey("TagForDBServerName") Then
								ti = CType(findex("TagForDBServerName"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagForDBServerName = fdata(ti)
							End If
							If findex.ContainsKey("Url") Then
								ti = CType(findex("Url"), Integer)
								If fdata(ti) IsNot Nothing Then g.Url = fdata(ti)
							End If
							If findex.ContainsKey("AmazonRegion") Then
								ti = CType(findex("AmazonRegion"), Integer)
								If fdata(ti) IsNot Nothing Then g.AmazonRegion = fdata(ti)
							End If
							If findex.ContainsKey("MongoDBSrv") Then
								ti = CType(findex("MongoDBSrv"), Integer)
								If fdata(ti) IsNot Nothing Then g.MongoDBSrv = fdata(ti)
							End If
							If findex.ContainsKey("Cluster") Then
								ti = CType(findex("Cluster"), Integer)
								If fdata(ti) IsNot Nothing Then g.Cluster = fdata(ti)
							End If
							If findex.ContainsKey("AccessKey") Then
								ti = CType(findex("AccessKey"), Integer)
								If fdata(ti) IsNot Nothing Then g.AccessKey = fdata(ti)
							End If
							If findex.ContainsKey("SecretKey") Then
								ti = CType(findex("SecretKey"), Integer)
								If fdata(ti) IsNot Nothing Then g.SecretKey = fdata(ti)
							End If
							If findex.ContainsKey("EnableSSL") Then
								ti = CType(findex("EnableSSL"), Integer)
								If fdata(ti) IsNot Nothing Then g.EnableSSL = fdata(ti)
							End If
							If findex.ContainsKey("SSLCertificate") Then
								ti = CType(findex("SSLCertificate"), Integer)
								If fdata(ti) IsNot Nothing Then g.SSLCertificate = fdata(ti)
							End If
							If findex.ContainsKey("SSLKey") Then
								ti = CType(findex("SSLKey"), Integer)
								If fdata(ti) IsNot Nothing Then g.SSLKey = fdata(ti)
							End If
							If findex.ContainsKey("MySQLSSLMode") Then
								ti = CType(findex("MySQLSSLMode"), Integer)
								If fdata(ti) IsNot Nothing Then g.MySQLSSLMode = fdata(ti)
							End If
							If findex.ContainsKey("MongoDBPort") Then
								ti = CType(findex("MongoDBPort"), Integer)
								If fdata(ti) IsNot Nothing Then g.MongoDBPort = fdata(ti)
							End If
							If findex.ContainsKey("CassandraPort") Then
								ti = CType(findex("CassandraPort"), Integer)
								If fdata(ti) IsNot Nothing Then g.CassandraPort = fdata(ti)
							End If
							If findex.ContainsKey("PostgreSQLPort") Then
								ti = CType(findex("PostgreSQLPort"), Integer)
								If fdata(ti) IsNot Nothing Then g.PostgreSQLPort = fdata(ti)
							End If
							If findex.ContainsKey("SQLServerPort") Then
								ti = CType(findex("SQLServerPort"), Integer)
								If fdata(ti) IsNot Nothing Then g.SQLServerPort = fdata(ti)
							End If
							If findex.ContainsKey("OraclePort") Then
								ti = CType(findex("OraclePort"), Integer)
								If fdata(ti) IsNot Nothing Then g.OraclePort = fdata(ti)
							End If
							If findex.ContainsKey("mySQLPort") Then
								ti = CType(findex("mySQLPort"), Integer)
								If fdata(ti) IsNot Nothing Then g.mySQLPort = fdata(ti)
							End If
							If findex.ContainsKey("MariaDBPort") Then
								ti = CType(findex("MariaDBPort"), Integer)
								If fdata(ti) IsNot Nothing Then g.MariaDBPort = fdata(ti)
							End If
							If findex.ContainsKey("InfluxDBPort") Then
								ti = CType(findex("InfluxDBPort"), Integer)
								If fdata(ti) IsNot Nothing Then g.InfluxDBPort = fdata(ti)
							End If
							If findex.ContainsKey("RedshiftPort") Then
								ti = CType(findex("RedshiftPort"), Integer)
								If fdata(ti) IsNot Nothing Then g.RedshiftPort = fdata(ti)
							End If
							If findex.ContainsKey("OracleUseTNSNamesFile") Then
								ti = CType(findex("OracleUseTNSNamesFile"), Integer)
								If fdata(ti) IsNot Nothing Then g.OracleUseTNSNamesFile = fdata(ti)
							End If
							If findex.ContainsKey("OracleTNSNamesFolder") Then
								ti = CType(findex("OracleTNSNamesFolder"), Integer)
								If fdata(ti) IsNot Nothing Then g.OracleTNSNamesFolder = fdata(ti)
							End If
							If findex.ContainsKey("DatabaseName") Then
								ti = CType(findex("DatabaseName"), Integer)
								If fdata(ti) IsNot Nothing Then g.DatabaseName = fdata(ti)
							End If
							If findex.ContainsKey("UseTagValueForDatabaseName") Then
								ti = CType(findex("UseTagValueForDatabaseName"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseTagValueForDatabaseName = fdata(ti)
							End If
							If findex.ContainsKey("TagForDatabaseName") Then
								ti = CType(findex("TagForDatabaseName"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagForDatabaseName = fdata(ti)
							End If
							If findex.ContainsKey("TableName") Then
								ti = CType(findex("TableName"), Integer)
								If fdata(ti) IsNot Nothing Then g.TableName = fdata(ti)
							End If
							If findex.ContainsKey("UseTagValueForTableName") Then
								ti = CType(findex("UseTagValueForTableName"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseTagValueForTableName = fdata(ti)
							End If
							If findex.ContainsKey("TagForTableName") Then
								ti = CType(findex("TagForTableName"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagForTableName = fdata(ti)
							End If
							If findex.ContainsKey("UseWinNTAuthentication") Then
								ti = CType(findex("UseWinNTAuthentication"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseWinNTAuthentication = fdata(ti)
							End If
							If findex.ContainsKey("DBUserName") Then
								ti = CType(findex("DBUserName"), Integer)
								If fdata(ti) IsNot Nothing Then g.DBUserName = fdata(ti)
							End If
							' DBPassword is copied only for the "return_defaults" request; for
							' every other name it is left unset in the reply.
							If name = "return_defaults" Then
								If findex.ContainsKey("DBPassword") Then
									ti = CType(findex("DBPassword"), Integer)
									If fdata(ti) IsNot Nothing Then g.DBPassword = fdata(ti)
								End If
							End If
							If findex.ContainsKey("TrustServerCertificate") Then
								ti = CType(findex("TrustServerCertificate"), Integer)
								If fdata(ti) IsNot Nothing Then g.TrustServerCertificate = fdata(ti)
							End If
							If findex.ContainsKey("ConnectTimeout") Then
								ti = CType(findex("ConnectTimeout"), Integer)
								If fdata(ti) IsNot Nothing Then g.ConnectTimeout = fdata(ti)
							End If
							If findex.ContainsKey("CommandTimeout") Then
								ti = CType(findex("CommandTimeout"), Integer)
								If fdata(ti) IsNot Nothing Then g.CommandTimeout = fdata(ti)
							End If
							If findex.ContainsKey("InfluxDBVersion") Then
								ti = CType(findex("InfluxDBVersion"), Integer)
								If fdata(ti) IsNot Nothing Then g.InfluxDBVersion = fdata(ti)
							End If
							If findex.ContainsKey("InfluxDBUrl") Then
								ti = CType(findex("InfluxDBUrl"), Integer)
								If fdata(ti) IsNot Nothing Then g.InfluxDBUrl = fdata(ti)
							End If
							If findex.ContainsKey("InfluxDBBucket") Then
								ti = CType(findex("InfluxDBBucket"), Integer)
								If fdata(ti) IsNot Nothing Then g.InfluxDBBucket = fdata(ti)
							End If
							If findex.ContainsKey("InfluxDBOrg") Then
								ti = CType(findex("InfluxDBOrg"), Integer)
								If fdata(ti) IsNot Nothing Then g.InfluxDBOrg = fdata(ti)
							End If
							If findex.ContainsKey("InfluxDBToken") Then
								ti = CType(findex("InfluxDBToken"), Integer)
								If fdata(ti) IsNot Nothing Then g.InfluxDBToken = fdata(ti)
							End If
							If findex.ContainsKey("QueryString") Then
								ti = CType(findex("QueryString"), Integer)
								If fdata(ti) IsNot Nothing Then g.QueryString = fdata(ti)
							End If
							If findex.ContainsKey("UseTagValueForQueryString") Then
								ti = CType(findex("UseTagValueForQueryString"), Integer)
								If fdata(ti) IsNot Nothing Then g.UseTagValueForQueryString = fdata(ti)
							End If
							If findex.ContainsKey("TagForQueryString") Then
								ti = CType(findex("TagForQueryString"), Integer)
								If fdata(ti) IsNot Nothing Then g.TagForQueryString = fdata(ti)
							End If
							If findex.ContainsKey("AllowDeleteWithoutOrderBy") Then
								ti = CType(findex("AllowDeleteWithoutOrderBy"), Integer)
								If fdata(ti) IsNot Nothing Then g.AllowDeleteWithoutOrderBy = fdata(ti)
							End If
							If findex.ContainsKey("OEMCode") Then
								ti = CType(findex("OEMCode"), Integer)
								If fdata(ti) IsNot Nothing Then g.OEMCode = fdata(ti)
							End If
							' Layout: x(0) is read but not used, and x(1) = cnt2 is the number of
							' fields produced. It is followed by four blocks of cnt2 entries each:
							' field names, tag-name arrays, data types and text lengths. For cnt2
							' = 2, the names are x(2),x(3), the tags x(4),x(5), the types
							' x(6),x(7) and the lengths x(8),x(9).
							If findex.ContainsKey("DBFields") Then
								ti = CType(findex("DBFields"), Integer)
								If fdata(ti) IsNot Nothing Then
									Dim x() As Object = CType(fdata(ti), Object())
									Dim cnt1 As Integer = CType(x(0), Integer) 'number of fields defined in this array of properties
									Dim cnt2 As Integer = CType(x(1), Integer) 'number of fields for each field
									Dim props As New List(Of Messages.RecipeField)
									Dim i1 As Integer
									Dim data1() As String
									For i1 = 0 To cnt2 - 1
										Dim rf As New Messages.RecipeField
										rf.FieldName = CType(x(i1 + 2), String)
										data1 = CType(x(i1 + cnt2 + 2), String())
										' A missing tag array becomes an empty array, so callers
										' see no tags rather than Nothing.
										If data1 Is Nothing Then
											rf.TagNames = {}
										Else
											rf.TagNames = data1
										End If
										rf.DataType = x(i1 + cnt2 * 2 + 2)
										rf.TextLength = x(i1 + cnt2 * 3 + 2)
										props.Add(rf)
									Next
									g.DBFields = props
								Else
									' With no stored field list, only the "return_defaults"
									' request gets a single placeholder field as a template. Other
									' names leave DBFields unset.
									If name = "return_defaults" Then
										Dim props As New List(Of Messages.RecipeField)
										Dim rf As New Messages.RecipeField
										rf.FieldName = "Example_FieldName"
										rf.TagNames = New String() {"Example_TagName.Value"}
										rf.DataType = "Double"
										rf.TextLength = 100
										props.Add(rf)
										g.DBFields = props
									End If
								End If
							End If
							' Same four-block layout as DBFields, with cnt2 from x(1) giving the
							' number of parameters.
							If findex.ContainsKey("SPInputParameters") Then
								ti = CType(findex("SPInputParameters"), Integer)
								If fdata(ti) IsNot Nothing Then
									Dim x() As Object = CType(fdata(ti), Object())
									Dim cnt1 As Integer = CType(x(0), Integer) 'number of fields defined in this array of properties
									Dim cnt2 As Integer = CType(x(1), Integer) 'number of fields for each field
									Dim props As New List(Of Messages.RecipeField)
									Dim i1 As Integer
									Dim data2() As String
									For i1 = 0 To cnt2 - 1
										Dim rf As New Messages.RecipeField
										rf.FieldName = CType(x(i1 + 2), String)
										data2 = CType(x(i1 + cnt2 + 2), String())
										If data2 Is Nothing Then
											rf.TagNames = {}
										Else
											rf.TagNames = data2
										End If
										rf.DataType = x(i1 + cnt2 * 2 + 2)
										rf.TextLength = x(i1 + cnt2 * 3 + 2)
										props.Add(rf)
									Next
									g.SPInputParameters = props
								Else
									' Placeholder template parameter returned only for
									' "return_defaults" when no stored parameters exist.
									If name = "return_defaults" Then
										Dim props As New List(Of Messages.RecipeField)
										Dim rf As New Messages.RecipeField
										rf.FieldName = "Exampe_SP_Parameter"
										rf.TagNames = New String() {"Example_TagName.Value"}
										rf.DataType = "Double"
										rf.TextLength = 100
										props.Add(rf)
										g.SPInputParameters = props
									End If
								End If
							End If

							' Only replies that passed the per-group status check reach the result
							' list.
							results.Add(g)
						End If
					Next
					' In all-groups mode the list is returned even when it is empty, so individual
					' per-group failures are not reported.
					If GetAllGroups Then
						Return New ObjectResult(results)
					ElseIf results.Count < 1 Then
						' The item's own reply is {status, message}; its message maps like the
						' outer error below.
						Dim itemreply() As Object = CType(items(0), Object())
						Dim itemmsg As String = CType(If(itemreply.Length > 1, itemreply(1), itemreply(0)), String)
						Dim res2 As IActionResult = RESTServiceModule.MapEngineError(itemmsg, True)
						' A Nothing mapping means no specific status code applies, so the message
						' is returned in an ERROR body instead.
						If res2 IsNot Nothing Then Return res2
						Dim response As Messages.Response = New Messages.Response() With {.status = "ERROR", .messages = New List(Of String)() From {itemmsg}}
						Return New ObjectResult(response)
					Else
						' Single mode returns the Recipes object itself rather than a one-element
						' list.
						Return New ObjectResult(results(0))
					End If
				Else
					' On an outer failure, index 1 carries the error text instead of field names.
					' Errors that MapEngineError does not map are raised as a general Exception
					' carrying that text.
					Dim errmsg As String = CType(data(1), String)
					Dim res1 As IActionResult = RESTServiceModule.MapEngineError(errmsg, True)
					If res1 IsNot Nothing Then
						Return res1
					Else
						Throw New Exception(errmsg)
					End If

				End If
			End If

		End Function

#End Region

	End Class

End Namespace
