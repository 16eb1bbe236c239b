' Builds REST results for browsing and tagging an AB driver, either on the local engine or through
' a remote node. Both browse functions send the same four-element browse request and read back a
' reply whose first element is "Success" or an error, and whose second is a tag array or a
' message. AddTags turns chosen variables into CSV rows for SecureCSVImport. All three map
' "Invalid Security Access" replies to 401, other failures to an ERROR response, and a Nothing
' reply to RESTNetworkException.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen

Namespace CalraRen
Public Class OneClickABCore
    ''' <summary>
    ''' Returns the ProgramAndTag strings found by browsing the driver without a program, so the
    ''' caller can pick one to pass to GetABVariables.
    ''' </summary>
    Public Shared Function GetABPrograms(drivername As String, session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' Same shape as the request in GetABVariables, but with False and an empty program in the
        ' last two elements.
        Dim browsedevice As Object() = ({1, drivername, False, ""})
        Dim result As Object()
        ' The local engine is used only when both networknode and ldc are blank; if either is set,
        ' the request goes to that node as "ABBrowse", with 1 and the session credentials placed
        ' before the browse request.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
#If TARGET_OS_WINDOWS = 1 Then
            result = OASAB.SecureABBrowse(session.Username, session.CryptPassword, browsedevice, False, False)
#Else
            ' This pair takes the error branch below, so non-Windows builds send an ERROR response
            ' with this text instead of throwing.
            result = New Object() {"Error", "AB browsing is available on Windows only."}
#End If
        Else
            Dim params As Object() = {1, session.Username, session.CryptPassword, browsedevice}

            result = RESTServiceModule.GetLDCData("ABBrowse", params, networknode, ldc)
        End If
        ' A Nothing reply is treated as a failure to reach the engine, not as an empty browse.
        If result Is Nothing Then
            Throw New RESTNetworkException
        End If

        Dim programs As List(Of String) = New List(Of String)

        If CStr(result(0)) = "Success" Then
            Dim browseTagList As BrilaRel.AB_Browse_Tag() = result(1)

            For Each browseTag As BrilaRel.AB_Browse_Tag In browseTagList
                If browseTag IsNot Nothing Then
                    ' Null tags and tags with no ProgramAndTag are skipped, and the rest keep the
                    ' order of the browse reply.
                    If Not String.IsNullOrEmpty(browseTag.ProgramAndTag) Then

                        programs.Add(browseTag.ProgramAndTag)

                    End If
                End If
            Next
        Else
            Dim errormessage As String = result(1)

            ' A security failure becomes a bare 401 with no message body; any other text is passed
            ' on to the client unchanged.
            If errormessage.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult
            Else
                Dim response As New Messages.Response
                response.status = "ERROR"
                response.messages = New List(Of String)({errormessage})
                Return New ObjectResult(response)
            End If
        End If
        Return New ObjectResult(programs.ToArray)
    End Function

    ''' <summary>
    ''' Browses the given program and describes each tag it holds, keeping the tag name, Logix type
    ''' and full ProgramAndTag address.
    ''' </summary>
    Public Shared Function GetABVariables(drivername As String, program As String, session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim browsedevice As Object() = ({1, drivername, True, program})
        Dim result As Object()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
#If TARGET_OS_WINDOWS = 1 Then
            result = OASAB.SecureABBrowse(session.Username, session.CryptPassword, browsedevice, False, False)
#Else
            result = New Object() {"Error", "AB browsing is available on Windows only."}
#End If
        Else
            Dim params As Object() = {1, session.Username, session.CryptPassword, browsedevice}
            result = RESTServiceModule.GetLDCData("ABBrowse", params, networknode, ldc)
        End If
        If result Is Nothing Then
            Throw New RESTNetworkException
        End If

        Dim variables As List(Of Messages.ABVariable) = New List(Of Messages.ABVariable)

        If CStr(result(0)) = "Success" Then
            Dim browseTagList As BrilaRel.AB_Browse_Tag() = result(1)

            For Each browseTag As BrilaRel.AB_Browse_Tag In browseTagList
                If browseTag IsNot Nothing Then
                    ' Unlike GetABPrograms, tags with an empty ProgramAndTag are kept here; only
                    ' null entries are dropped.
                    Dim variable As Messages.ABVariable = New Messages.ABVariable With {.TagName = browseTag.Tag, .DataType = browseTag.LogixType, .Address = browseTag.ProgramAndTag}
                    variables.Add(variable)
                End If
            Next
        Else
            Dim errormessage As String = result(1)

            If errormessage.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult
            Else
                Dim response As New Messages.Response
                response.status = "ERROR"
                response.messages = New List(Of String)({errormessage})
                Return New ObjectResult(response)
            End If
        End If
        Return New ObjectResult(variables.ToArray)
    End Function

    Public Shared Function AddTags(drivername As String, drivertype As String, taggroup As String, pollrate As Double, abvariables As List(Of Messages.ABVariable),
                                       session As WebRESTSession, drivers As IO.Stream,
                                       Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' A VB array bound is its upper index, so this holds Count + 1 lines: the header at 0 and
        ' variable i at index i.
        Dim csvLines(abvariables.Count) As String
        Dim headerString As String = "Tag,Value - Data Type,Value - Source,Value - Driver Interface,Value - Driver Interface Polling Rate,Value - AB Address,Value - AB Logix Data Type,Last Column"
        csvLines(0) = headerString
        Dim polltimeString As String
        Dim count As Integer
        If pollrate <= 0 Then
            pollrate = 1.0
        End If
        ' A rate of 0 or less becomes 1. The format keeps at most three decimals with a dot: 2
        ' gives "2", and 1.23456 gives "1.235".
        polltimeString = pollrate.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
        For Each abtag As Messages.ABVariable In abvariables
            count += 1
            Dim tagname As String = abtag.TagName
            If taggroup <> "" Then
                ' With the group "Line1" and the tag "Motor", the tag is imported as
                ' "Line1.Motor".
                tagname = taggroup + "." + tagname
            End If
            ' Only the address is wrapped in double quotes, so it stays one CSV field even if it
            ' holds commas; the other fields are written as they are.
            Dim tagdatastring As String = tagname & "," & OASTags.GetOPCSystemsDataType(abtag.DataType) & "," & drivertype & "," & drivername & "," & polltimeString & ",""" & abtag.Address & """," & OASTags.GetLogixDataType(abtag.DataType) & ",Last Column"
            csvLines(count) = tagdatastring
        Next
        Dim result As String()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            result = OASTags.SecureCSVImport(session.Username, session.CryptPassword, csvLines)
        Else
            Dim params As Object() = {1, session.Username, session.CryptPassword, csvLines}
            result = RESTServiceModule.GetLDCData("SecureCSVImport", params, networknode, ldc)
        End If
        ' The reply must hold at least a status and one message, or it is treated as a network
        ' failure.
        If result Is Nothing OrElse result.Length < 2 Then
            Throw New RESTNetworkException
        End If
        Dim messageList As List(Of String) = New List(Of String)
        ' On success, every element after the status is passed on in order as a message from the
        ' import.
        Dim response As Messages.Response = New Messages.Response With {.status = If(result(0) = "Success", "OK", "ERROR"), .messages = messageList}
        If result(0) = "Success" Then
            If result.Length > 1 Then
                For count = 1 To result.Length - 1
                    messageList.Add(result(count))
                Next
                response.messages = messageList
            End If
        Else
            Dim errormessage As String = result(1)

            If errormessage.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult
            Else
                response.status = "ERROR"
                response.messages = New List(Of String)({errormessage})
            End If
        End If
        Return New ObjectResult(response)
    End Function
End Class
End Namespace
