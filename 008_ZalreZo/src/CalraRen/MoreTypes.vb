' Service-error data is turned into ASP.NET Core action results by SystemErrorsControllerCore.
' Each method first rejects an empty username with 401. It then fetches an object array, either
' locally through OASLogs or from a given network node and LDC through
' RESTServiceModule.GetLDCData. Slot 0 of the array must be "Success". Otherwise slot 1 holds a
' message, which becomes 401 when it contains "Invalid Security Access" and is thrown as a plain
' Exception in other cases. A Nothing or empty reply raises RESTNetworkException. The remaining
' classes are property bags for system export, import, pull, transfer, restore and backup
' listings.
Namespace CalraRen
Public Class SystemErrorsControllerCore
    Public Shared Function GetAllSystemErrors(session As WebRESTSession) As Microsoft.AspNetCore.Mvc.IActionResult

        ' VB string equality treats Nothing as "", so a missing username also returns 401 here,
        ' before any backend call is made.
        If session.Username = "" Then
            Return New Microsoft.AspNetCore.Mvc.UnauthorizedResult
        End If

        Dim ReturnValues As Object()

        ' On success, index 1 of the local reply is cast to a List(Of Object()) with one row per
        ' error.
        ReturnValues = OASLogs.GetAllServiceErrors(session.Username, session.CryptPassword)
        If ReturnValues Is Nothing OrElse ReturnValues.Length = 0 Then
            Throw New RESTNetworkException
        End If
        ' The message is read only when a second slot exists. A bare failure status therefore
        ' throws an Exception with an empty message.
        If CType(ReturnValues(0), String) <> "Success" Then
            Dim ErrMsg = ""
            If ReturnValues.Length > 1 Then ErrMsg = CType(ReturnValues(1), String)
            If ErrMsg.Contains("Invalid Security Access") Then
                Return New Microsoft.AspNetCore.Mvc.UnauthorizedResult
            End If
            Throw New Exception(ErrMsg)
        End If

        ' Each row is read by position: 0 type, 1 group, 2 category, 3 in-error flag, 4 timestamp,
        ' 5 message. A row of a different shape fails at the CType casts.
        Dim AllErrors = CType(ReturnValues(1), List(Of Object()))
        Dim Result As New List(Of Object)
        For Each ErrorData In AllErrors
            ' Time joins the culture's short date with a 24-hour time to milliseconds. For
            ' example, 13:05:09.042 renders its time part as "13:05:09.042".
            Dim TimeStamp = CDate(ErrorData(4))

            Result.Add(New With {
                Key .[Type] = CType(ErrorData(0), String),
                Key .Group = CType(ErrorData(1), String),
                Key .Category = CType(ErrorData(2), String),
                Key .In_Error = CType(ErrorData(3), Boolean),
                Key .Time = TimeStamp.ToShortDateString & " " & TimeStamp.ToString("HH:mm:ss.fff"),
                Key .Message = CType(ErrorData(5), String)
            })

        Next

        Return New Microsoft.AspNetCore.Mvc.ObjectResult(Result)

    End Function

    ''' <summary>
    ''' When node and LDC are both blank, the local error list is summarised with a count and the
    ''' newest time. Otherwise only a count is taken from the remote flat reply.
    ''' </summary>
    Public Shared Function GetSystemErrorsSummary(session As WebRESTSession, networknode As String, ldc As String) As Microsoft.AspNetCore.Mvc.IActionResult

        If session.Username = "" Then
            Return New Microsoft.AspNetCore.Mvc.UnauthorizedResult
        End If

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then

            Dim ReturnValues As Object()

            ReturnValues = OASLogs.GetAllServiceErrors(session.Username, session.CryptPassword)
            If ReturnValues Is Nothing OrElse ReturnValues.Length = 0 Then
                Throw New RESTNetworkException
            End If

            If CType(ReturnValues(0), String) <> "Success" Then
                Dim ErrMsg = ""
                If ReturnValues.Length > 1 Then ErrMsg = CType(ReturnValues(1), String)
                If ErrMsg.Contains("Invalid Security Access") Then
                    Return New Microsoft.AspNetCore.Mvc.UnauthorizedResult
                End If
                Throw New Exception(ErrMsg)
            End If

            Dim AllErrors = CType(ReturnValues(1), List(Of Object()))
            Dim ErrorCount = 0
            ' Nothing for a Date is Date.MinValue, so the first flagged timestamp always replaces
            ' it.
            Dim MostRecent As Date = Nothing
            For Each ErrorData In AllErrors
                ' Only rows whose flag is True are counted. For example, flags True at 08:00,
                ' False, and True at 09:30 give Count 2 and LatestTime from 09:30.
                If CType(ErrorData(3), Boolean) = True Then
                    ErrorCount += 1
                    Dim TimeStamp = CDate(ErrorData(4))
                    If TimeStamp > MostRecent Then
                        MostRecent = TimeStamp
                    End If
                End If
            Next

            ' Without this guard, the MinValue start date would be formatted as the latest time.
            Dim Stamp = If(ErrorCount > 0, MostRecent.ToShortDateString & " " & MostRecent.ToString("HH:mm:ss.fff"), "")

            Return New Microsoft.AspNetCore.Mvc.ObjectResult(New With {.Exists = ErrorCount > 0, .Count = ErrorCount, .LatestTime = Stamp})

        Else

            ' The remote request sends the password but not the username. It has the same argument
            ' shape GetSystemErrors uses, with empty type, group and category.
            Dim ReturnValues = RESTServiceModule.GetLDCData("SecureGetServiceErrors", New Object() {CType(1, Integer), "", session.CryptPassword, "", "", "", CType(1, Integer)}, networknode, ldc)
            If ReturnValues Is Nothing OrElse ReturnValues.Length < 1 Then
                Throw New RESTNetworkException
            End If
            If CType(ReturnValues(0), String) <> "Success" Then
                Dim ErrMsg = ""
                If ReturnValues.Length > 1 Then ErrMsg = CType(ReturnValues(1), String)
                If ErrMsg.Contains("Invalid Security Access") Then
                    Return New Microsoft.AspNetCore.Mvc.UnauthorizedResult
                End If
                Throw New Exception(ErrMsg)
            Else
                Dim ErrorCount = 0
                ' Index 1 holds the entry count, and entries follow as name/flag pairs from index
                ' 2, so entry i's flag sits at i*2+3. A count of 2 reads flags at 3 and 5. No
                ' timestamps come back, so LatestTime stays empty.
                For i = 0 To CType(ReturnValues(1), Integer) - 1
                    If CType(ReturnValues(i * 2 + 3), Boolean) = True Then
                        ErrorCount += 1
                    End If
                Next
                Return New Microsoft.AspNetCore.Mvc.ObjectResult(New With {.Exists = ErrorCount > 0, .Count = ErrorCount, .LatestTime = ""})
            End If

        End If

    End Function

    ''' <summary>
    ''' Each filled parameter drills one level deeper. An empty SystemType lists types, an empty
    ''' Group lists groups, and an empty Category lists categories. With all three set, the single
    ''' latest error of that category is returned.
    ''' </summary>
    Public Shared Function GetSystemErrors(un As String, cryptpassword As String, SystemType As String, Group As String, Category As String, networknode As String, ldc As String) As Microsoft.AspNetCore.Mvc.IActionResult

        If un = "" Then
            Return New Microsoft.AspNetCore.Mvc.UnauthorizedResult
        End If

        Dim ReturnValues As Object()

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ReturnValues = CType(OASLogs.GetServiceErrors(un, cryptpassword, SystemType, Group, Category, CType(1, Integer), False), Object())
        Else
            ReturnValues = RESTServiceModule.GetLDCData("SecureGetServiceErrors", New Object() {CType(1, Integer), "", cryptpassword, SystemType, Group, Category, CType(1, Integer)}, networknode, ldc)
        End If

        If ReturnValues Is Nothing OrElse ReturnValues.Length < 1 Then
            Throw New RESTNetworkException
        End If

        ' Every listing below reads its entry count from index 1 and starts its entries at index
        ' 2.
        If CType(ReturnValues(0), String) = "Success" Then
            If SystemType = "" Then
                Dim Response As New List(Of Messages.SystemErrorType)
                For i = 0 To CType(ReturnValues(1), Integer) - 1
                    Dim ThisMsg As New Messages.SystemErrorType
                    ThisMsg.SystemType = CType(ReturnValues(i * 2 + 2), String)
                    ThisMsg.InError = ReturnValues(i * 2 + 3)
                    Response.Add(ThisMsg)
                Next
                Return New Microsoft.AspNetCore.Mvc.ObjectResult(Response)
            ElseIf Group = "" Then
                ' Groups use a stride of 2. With a count of 3, names come from 2, 4 and 6 and
                ' flags from 3, 5 and 7.
                Dim playback = 1, G = 2, GI = 2
                Dim Response As New List(Of Messages.SystemErrorGroup)
                For i = 0 To CType(ReturnValues(playback), Integer) - 1
                    Dim ThisGroup = CType(ReturnValues(i * G + GI), String)
                    Dim Inerror = CType(ReturnValues(i * G + GI + 1), Boolean)
                    Dim ThisMsg As New Messages.SystemErrorGroup
                    ThisMsg.Group = ThisGroup
                    ThisMsg.InError = Inerror
                    Response.Add(ThisMsg)
                Next
                Return New Microsoft.AspNetCore.Mvc.ObjectResult(Response)
            ElseIf Category = "" Then
                ' Categories use a stride of 3, but only the first two slots of each entry are
                ' read. Entry 1 takes its name from 5 and its flag from 6, and slot 7 is skipped.
                Dim playback = 1, G = 3, GI = 2
                Dim Response As New List(Of Messages.SystemErrorCategory)
                For i = 0 To CType(ReturnValues(playback), Integer) - 1
                    Dim ThisCategory = CType(ReturnValues(i * G + GI), String)
                    Dim Inerror = CType(ReturnValues(i * G + GI + 1), Boolean)
                    Dim ThisMsg As New Messages.SystemErrorCategory
                    ThisMsg.Category = ThisCategory
                    ThisMsg.InError = Inerror
                    Response.Add(ThisMsg)
                Next
                Return New Microsoft.AspNetCore.Mvc.ObjectResult(Response)
            Else
                ' At the leaf level, index 1 is the in-error flag rather than a count. Index 2
                ' holds a date and index 3 the message.
                Dim Inerror = CType(ReturnValues(1), Boolean)
                Dim G = 2, GI = 2
                Dim Response As New List(Of Messages.SystemError)
                Dim RL = 0
                ' RL is 1 only when the reply has at least four elements. At most one message is
                ' therefore returned, and a shorter reply yields an empty list.
                If ReturnValues.GetLength(0) >= 4 Then RL = 1
                For i = 0 To RL - 1
                    Dim ThisDate = CType(ReturnValues(i * G + GI), Date)
                    Dim ThisError = CType(ReturnValues(i * G + GI + 1), String)
                    ' The message is prefixed with its timestamp in the same
                    ' date-plus-milliseconds format used by the other methods.
                    ThisError = ThisDate.ToShortDateString() & " " & ThisDate.ToString("HH:mm:ss.fff") & " " & ThisError
                    Dim ThisMsg As New Messages.SystemError
                    ThisMsg.System_Error = ThisError
                    ThisMsg.InError = Inerror
                    Response.Add(ThisMsg)
                Next
                Return New Microsoft.AspNetCore.Mvc.ObjectResult(Response)
            End If
        Else
            Dim ErrMsg = ""
            If ReturnValues.Length > 1 Then ErrMsg = CType(ReturnValues(1), String)
            If ErrMsg.Contains("Invalid Security Access") Then
                Return New Microsoft.AspNetCore.Mvc.UnauthorizedResult
            ElseIf ErrMsg.Contains("Does Not Exist") Then
                Return New Microsoft.AspNetCore.Mvc.NotFoundResult
            End If
            Throw New Exception(ErrMsg)

        End If

    End Function

End Class

' ----------------------------
' System Export / Import DTOs
' ----------------------------
Public Class SystemExportRequest
    ''' <summary>
    ''' Certificates are included unless the request explicitly sets includeCerts to false.
    ''' </summary>
    Public Property includeCerts As Boolean = True
    Public Property passphrase As String = ""
End Class

Public Class SystemImportRequest
    Public Property dataB64 As String = ""
    Public Property passphrase As String = ""
End Class

''' <summary>
''' includeCerts and passphrase mirror SystemExportRequest, with sourceNode added.
''' </summary>
Public Class SystemPullRequest
    Public Property sourceNode As String = ""
    Public Property includeCerts As Boolean = True
    Public Property passphrase As String = ""
End Class

Public Class SystemTransferAllowRequest
    Public Property enabled As Boolean
End Class

''' <summary>
''' warnings starts as an empty list, so entries can be added without a null check. requiresRestart
''' defaults to True unless the producer clears it.
''' </summary>
Public Class SystemImportResult
    Public Property ok As Boolean
    Public Property imported As Integer
    Public Property backupPath As String = ""
    Public Property sourceMachine As String = ""
    Public Property warnings As New List(Of String)
    Public Property requiresRestart As Boolean = True
    Public Property message As String = ""
End Class

Public Class SystemRestoreRequest
    Public Property name As String = ""
End Class

Public Class BackupInfo
    Public Property name As String = ""
    ''' <summary>
    ''' whenLocal is held as text, so its format is whatever the producer writes.
    ''' </summary>
    Public Property whenLocal As String = ""
    Public Property fileCount As Integer
    Public Property sizeBytes As Long
End Class

End Namespace
