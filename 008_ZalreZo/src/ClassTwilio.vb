' Sends SMS and places voice calls through the Twilio SDK as a ClassSMS implementation, and also
' defines a small e-mail record. Authenticate initialises the SDK's static client, so it must run
' before either send. A voice call is given an echo-service URL whose query carries TwiML that
' speaks the text. API exceptions return their own message, and other exceptions are turned into
' text by DescribeSendException.
Imports Twilio
Imports Twilio.Rest.Api.V2010.Account
Imports Twilio.Types
Imports System.Web

Public Class ClassTwilio
    Inherits ClassSMS

    'Custom Voice Call https://www.twilio.com/docs/voice/twiml
    'https://www.twilio.com/docs/voice/twiml/play
    'You can use URI Parameters:
    'https://twimlets.com/

    Public Event Result(ByVal Result As String)

    ''' <summary>
    ''' TwilioClient.Init is static, so the latest credentials apply to every ClassTwilio instance.
    ''' </summary>
    Public Overrides Sub Authenticate(ByVal UsernameOrSID As String, ByVal KeyOrToken As String)
        TwilioClient.Init(UsernameOrSID, KeyOrToken)

    End Sub

    Public Overrides Function SendSMSMessage(ByVal FromNum As String, ByVal ToNum As String, ByVal Message As String) As String

        Try
            ' Create sends at once and throws on failure; the returned resource is not kept.
            MessageResource.Create(
            body:=Message,
            from:=New Types.PhoneNumber(FromNum),
            [to]:=New Types.PhoneNumber(ToNum))
            Return "Success"
        Catch myApiEx As Twilio.Exceptions.ApiException
            ' Rejections reported by the service come back as the API's own message text.
            Return myApiEx.Message
        Catch ex As Exception

            Return DescribeSendException(ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the type name, the message and, if there is one, the inner message after " -&gt; ".
    ''' For example, an HttpRequestException "A" with inner "B" gives "HttpRequestException: A -&gt;
    ''' B". A NullReferenceException instead gets a fixed hint that ends with its type name in
    ''' brackets.
    ''' </summary>
    Private Shared Function DescribeSendException(ByVal e As Exception) As String
        Dim msg As String = e.Message
        If e.InnerException IsNot Nothing Then msg &= " -> " & e.InnerException.Message
        If TypeOf e Is NullReferenceException Then
            Return "Twilio rejected the request (the SDK returned no error detail). Verify the " & _
                   "Account SID and Auth Token, that the From number is a Twilio number you own in " & _
                   "E.164 format (e.g. +15551234567), and that the destination is permitted for your " & _
                   "account. [" & e.GetType().Name & "]"
        End If
        Return e.GetType().Name & ": " & msg
    End Function

    Public Overrides Function SendVoiceMessage(ByVal FromNum As String, ByVal ToNum As String, ByVal Message As String, ByVal Language As String) As String

        ' The text is XML-escaped and then percent-encoded before it is spliced into an already
        ' percent-encoded TwiML query.
        Dim NewMessage As String = Uri.EscapeDataString(System.Security.SecurityElement.Escape(Message))

        Try
            ' Only the exact string "DefaultVoice" picks the voice without a language attribute;
            ' any other value is inserted as that attribute.
            If Language = "DefaultVoice" Then
                ' CallResource.Create takes the destination before the caller ID, so ToNum comes
                ' first.
                Dim CallV As CallResource = CallResource.Create((New Types.PhoneNumber(ToNum)), (New Types.PhoneNumber(FromNum)), Url:=New Uri("http://twimlets.com/echo?Twiml=%3CResponse%3E%0A%20%20%20%20%3CSay%20voice%3D%22woman%22%3E" & NewMessage & "%3C%2FSay%3E%0A%3C%2FResponse%3E&"))
            Else
                Dim CallV As CallResource = CallResource.Create((New Types.PhoneNumber(ToNum)), (New Types.PhoneNumber(FromNum)), Url:=New Uri("http://twimlets.com/echo?Twiml=%3CResponse%3E%0A%20%20%20%20%3CSay%20voice%3D%22alice%22%20language%3D%22" & Language & "%22%3E" & NewMessage & "%3C%2FSay%3E%0A%3C%2FResponse%3E&"))
            End If

        Catch myEx As Twilio.Exceptions.ApiException
            Return myEx.Message
        Catch ex As Exception

            Return DescribeSendException(ex)
        End Try

        ' "Success" here means only that Create returned without throwing.
        Return "Success"

    End Function

End Class

''' <summary>
''' This class holds an EMail and its send state
''' </summary>
Public Class ClassEMail

    ''' <summary>
    ''' Friend fields are visible only inside the assembly.
    ''' </summary>
    Friend Subject As String
    Friend Body As String
    Friend OriginalSentTime As DateTime
    Friend Active As Boolean
    Friend Acked As Boolean
    ''' <summary>
    ''' The constructor sets every field from its arguments except this counter, which starts at 0.
    ''' </summary>
    Friend NumberOfTimesSent As Integer = 0
    Public Sub New(ByVal NewSubject As String, ByVal NewBody As String, ByVal NewOriginalSentTime As DateTime, ByVal NewActive As Boolean, ByVal NewAcked As Boolean)
        Subject = NewSubject
        Body = NewBody
        OriginalSentTime = NewOriginalSentTime
        Active = NewActive
        Acked = NewAcked
    End Sub

End Class
