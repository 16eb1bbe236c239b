' Issues, checks and ends REST sessions. Authenticate always registers a new session from the
' credential, then keeps it when valid. When both username and password are blank, it accepts the
' session with a warning; otherwise it removes the session and reports ERROR. Optional transaction
' logging records each outcome. LogOff removes a session, and ValidateToken looks a token up and
' returns its session.
Option Strict On
Option Explicit On


Imports Newtonsoft.Json

Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

#Region "Auth Controller Core"
Namespace CalraRen
''' <summary>
''' Auth Controller Core - handles business logic for authentication
''' </summary>
Public Class AuthControllerCore
    ''' <summary>
    ''' The session parameter is replaced by the one WebRESTSession.Add creates, so a session passed
    ''' in is never reused; a null credential throws instead of producing an ERROR response.
    ''' </summary>
    Public Overloads Shared Function Authenticate(session As WebRESTSession, credential As Credential, Optional fromConfigApp As Boolean = False) As Response
        ' Validate input
        If credential Is Nothing Then Throw New InvalidOperationException

        session = WebRESTSession.Add(credential)
        session.FromConfigApp = fromConfigApp

        ' Token and client id are placed in the response before validity is known, and they stay
        ' there in the ERROR case even though that session is then removed.
        Dim DataObject = New AuthData With {
            .token = session.Token,
            .clientid = session.ClientId
        }

        Dim Response As Response = New Response With {
            .status = "OK",
            .data = DataObject,
            .messages = New List(Of String)
        }

        If session.Valid = False Then
            ' Only when both fields are blank is the default credential accepted and marked valid;
            ' a single blank field falls through to "Invalid credential".
            If String.IsNullOrWhiteSpace(credential.username) AndAlso String.IsNullOrWhiteSpace(credential.password) Then
                Response.status = "OK"
                Response.messages.Add("Default credential provided - access to data and operations may be limited")
                session.Valid = True
                If m_LogTransactionsRESTAPI Then
                    If session IsNot Nothing Then
                        LogTransaction("REST API authenticate:" & vbNewLine &
                                       " User: " & session.Username & vbNewLine &
                                       " ClientId: " & session.ClientId)
                    End If
                End If
            Else
                Response.status = "ERROR"
                Response.messages.Add("Invalid credential")
                ' The session just added for the rejected credential is taken out again.
                WebRESTSession.Remove(session)
                If m_LogTransactionsRESTAPI Then
                    ' Only the submitted username is logged for a failed attempt, never the
                    ' password.
                    If credential IsNot Nothing Then
                        LogTransaction("REST API authenticate:" & vbNewLine &
                                       " User: " & credential.username & vbNewLine &
                                       " *** Invalid credential ***")
                    End If
                End If
            End If
        Else
            If m_LogTransactionsRESTAPI Then
                If session IsNot Nothing Then
                    LogTransaction("REST API authenticate:" & vbNewLine &
                                   " User: " & session.Username & vbNewLine &
                                   " ClientId: " & session.ClientId)
                End If
            End If
        End If

        Return Response

    End Function

    ''' <summary>
    ''' A null session returns status OK, since there is nothing to remove.
    ''' </summary>
    Public Shared Function LogOff(session As WebRESTSession) As Response

        Dim Response As Response = New Response With {
            .status = "OK",
            .data = Nothing,
            .messages = New List(Of String)
        }

        ' Validate input

        If session Is Nothing Then Return Response


        ' Delete the session
        Dim TokenToRemove = WebRESTSession.Remove(session)

        ' Return error status if token is invalid
        If (String.IsNullOrWhiteSpace(TokenToRemove)) Then
            ' An empty token coming back from Remove is treated as an unknown session.
            Response.status = "ERROR"
            Response.messages.Add("Invalid Session - cannot log off")
        End If

        Return Response

    End Function

    ''' <param name="token">The token value to verify.</param>
    ''' <returns>{Response} - 'status' parameter reports the result.</returns>
    Public Shared Function ValidateToken(token As String) As Response

        ' Return if the token is still valid
        Dim session As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.REST, False, False)

        ' Status is "OK" whether or not the token was found, so callers must test data for Nothing
        ' to learn the result.
        Return New Response With
        {
            .status = "OK",
            .data = IIf(session Is Nothing, Nothing, session)
        }

    End Function

End Class
End Namespace
#End Region
