Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
    ''' <summary>
    ''' Backing logic for the anonymous first-admin bootstrap on a fresh install.
    '''
    '''   * GET status reports whether any account exists and whether the request is local.
    '''   * POST create is allowed only when the request is made from the server itself (localhost)
    '''     and no account exists yet. A remote caller is rejected with 403. Creating when an
    '''     account already exists is rejected with 409.
    ''' </summary>
    Public Class AdminBootstrapControllerCore

        ''' <summary>
        ''' True if at least one user exists. Once true, the anonymous bootstrap refuses to create an account.
        ''' </summary>
        Private Shared Function AnyAccountExists() As Boolean
            Try
                ' A Nothing security store counts as no account, as on a fresh install.
                Return OASSecurity.Securities IsNot Nothing AndAlso OASSecurity.Securities.NumberOfUsers() > 0
            Catch
                Return False
            End Try
        End Function

        ''' <summary>GET bootstrap status.</summary>
        ''' <param name="isLocal">True if the request came from the server itself (so the UI can hint).</param>
        Public Shared Function BootstrapStatus(ByVal isLocal As Boolean) As IActionResult
            Return New OkObjectResult(New With {.ok = True, .anyAccountExists = AnyAccountExists(), .isLocal = isLocal})
        End Function

        ''' <summary>POST create admin. Only permitted when no account exists AND the request is local.</summary>
        ''' <param name="isLocal">True if the request came from the server itself.</param>
        Public Shared Function CreateAdmin(ByVal isLocal As Boolean, ByVal cred As Credential) As IActionResult
            ' The local check comes before the account check, so a remote caller always gets 403
            ' whether or not an account exists.
            If Not isLocal Then
                Return Denied("The admin account can only be created from a browser on the OAS server (localhost). Open the web config app at http://localhost on the server itself.")
            End If
            If AnyAccountExists() Then
                Return Conflict("An account already exists. First-admin setup is only available on a fresh install.")
            End If

            Return SetAdmin(cred, "created")
        End Function


        Private Shared Function SetAdmin(ByVal cred As Credential, ByVal verb As String) As IActionResult
            ' A missing body or an empty name or password is rejected before any validation or
            ' store access.
            If cred Is Nothing OrElse String.IsNullOrEmpty(cred.username) OrElse String.IsNullOrEmpty(cred.password) Then
                Return BadReq("A user name and password are required.")
            End If

            ' The same validator checks both fields. The second argument names the field, and any
            ' result other than "Success" goes back verbatim as the 400 message.
            Dim idCheck = OASSecurity.ValidateID(cred.username, "Username")
            If idCheck <> "Success" Then
                Return BadReq(idCheck)
            End If
            Dim pwCheck = OASSecurity.ValidateID(cred.password, "Password")
            If pwCheck <> "Success" Then
                Return BadReq(pwCheck)
            End If

            Try
                ' The store may not exist yet on a fresh install, so it is created before the
                ' admin is added.
                If OASSecurity.Securities Is Nothing Then
                    OASSecurity.Securities = New ClassSecurities
                End If
                OASSecurity.Securities.SetAdminUser(cred.username, cred.password)
                ' Saving comes after setting. If either step throws, the caller gets 500 with the
                ' exception text and no event is logged.
                OASSecurity.localSaveSecurityConfiguration()
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("AdminBootstrap: SetAdmin (" & verb & ") failed: " & ex.Message)
                Return ServerError("Could not " & verb & " the admin account: " & ex.Message)
            End Try

            ' record the event in the log
            Try
                ' This is reached only after the save succeeded.
                OASLogs.LogSystemError(0,
                    False,
                    "Security", "Admin", verb, 1,
                    "Admin account '" & cred.username & "' was " & verb & " from a local web configuration session.",
                    False, False, "")
            Catch
                ' logging is informational only; never fail the response over it
            End Try

            ' With verb "created" and user "op", the message reads "Admin account 'op' created."
            Return New OkObjectResult(New With {.status = "OK", .message = "Admin account '" & cred.username & "' " & verb & "."})
        End Function

        Private Shared Function Denied(ByVal msg As String) As IActionResult
            Return New ObjectResult(New With {.status = "Error", .message = msg}) With {
                .StatusCode = 403
            }
        End Function

        Private Shared Function Conflict(ByVal msg As String) As IActionResult
            Return New ObjectResult(New With {.status = "Error", .message = msg}) With {
                .StatusCode = 409
            }
        End Function

        Private Shared Function BadReq(ByVal msg As String) As IActionResult
            Return New BadRequestObjectResult(New With {.status = "Error", .message = msg})
        End Function

        Private Shared Function ServerError(ByVal msg As String) As IActionResult
            Return New ObjectResult(New With {.status = "Error", .message = msg}) With {
                .StatusCode = 500
            }
        End Function


    End Class
End Namespace
