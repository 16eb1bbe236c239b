' Sends SMS and voice messages through the ClickSend REST API as one implementation of ClassSMS.
' Authenticate only stores the credentials in instance fields. Each request builds its Basic
' authorization header from those fields, so Authenticate must run before any send. The
' synchronous overrides wrap one message in a list wrapper, run the matching async sender on the
' thread pool and block until it finishes. The async senders serialize the wrapper to JSON, post
' it with a shared HttpClient and return any failure as a string instead of throwing.
Imports System
Imports System.Net.Http
Imports Newtonsoft
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Public Class ClassClickSend
    Inherits ClassSMS

    ''' <summary>
    ''' Both credential fields belong to the instance and are read on every send; they stay empty
    ''' until Authenticate runs.
    ''' </summary>
    Dim Username As String = ""
    Dim Key As String = ""
    ''' <summary>
    ''' One client is shared by all instances so sends reuse connections; credentials go on each
    ''' request message rather than on the client, so instances with different credentials do not
    ''' mix.
    ''' </summary>
    Private Shared ReadOnly SharedHttpClient As New HttpClient()

    ''' <summary>
    ''' Only stores the values; nothing is checked with the service until a send is attempted.
    ''' </summary>
    Public Overrides Sub Authenticate(ByVal UsernameOrSID As String, ByVal KeyOrToken As String)
        Username = UsernameOrSID
        Key = KeyOrToken

    End Sub

    Public Overrides Function SendSMSMessage(ByVal FromNum As String, ByVal ToNum As String, ByVal Message As String) As String
        ' The TextMessages constructor takes the destination first, so ToNum is passed before
        ' FromNum.
        Dim MyTextMessage As TextMessages = New TextMessages(ToNum, FromNum, Message)

        Dim MyTextMessages As New TextMessageListVM()
        MyTextMessages.TextMessages.Add(MyTextMessage)


        ' Waits for the send, as the voice path does, so the caller gets "Success" or the error text.
        Dim SendAsyncTask = Task.Run(Function() SendSMSMessageAsync(MyTextMessages))

        ' Result blocks until the send ends; the async sender catches every exception, so this
        ' yields its string rather than throwing an AggregateException.
        Return SendAsyncTask.Result

    End Function


    Public Overrides Function SendVoiceMessage(ByVal FromNum As String, ByVal ToNum As String, ByVal Message As String, ByVal Language As String) As String

        ' The VoiceMessages constructor takes the source first; voice, language and both integer
        ' settings are fixed values here.
        Dim MyVoiceMessage As VoiceMessages = New VoiceMessages(FromNum, ToNum, Message, "female", "en-us", 1, 1)

        Dim MyVoiceMessages As New VoiceMessageListVM()
        MyVoiceMessages.VoiceMessages.Add(MyVoiceMessage)

        Dim SendAsyncTask = Task.Run(Function() SendVoiceMessageAsync(MyVoiceMessages))

        Return SendAsyncTask.Result
    End Function


    Public Async Function SendSMSMessageAsync(messages As TextMessageListVM) As Task(Of String)

        Try
            Dim output As String = ""
            Dim Result As String = ""

            Dim jsonData As String = JsonConvert.SerializeObject(messages)

            Dim httpClient As HttpClient = SharedHttpClient

            Using request As New HttpRequestMessage(HttpMethod.Post, "https://rest.clicksend.com/v3/sms/send")

            ' Basic authentication joins user and key with a colon, then ASCII-encodes and
            ' Base64-encodes them; for example "u:k" becomes "dTpr".
            Dim authToken As String = Username & ":" & Key
            Dim _AuthToken As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(authToken))
            request.Headers.Add("Authorization", $"Basic {_AuthToken}")

            ' The JsonProperty on the wrapper makes the body {"messages":[{...}]}, with entry
            ' properties named as declared.
            request.Content = New StringContent(JsonConvert.SerializeObject(messages), Nothing, "application/json")

            Using response = Await httpClient.SendAsync(request)

            ' Any non-success status throws here and goes to the Catch, so "Success" is returned
            ' only after a 2xx reply.
            response.EnsureSuccessStatusCode()
            Result = Await response.Content.ReadAsStringAsync()
            End Using
            End Using

            Return "Success"
        Catch ex As Exception
            ' Network, HTTP status and serialization failures all come back prefixed with
            ' "Unexpected Error:".
            Return $"Unexpected Error: {ex.Message}"
        End Try

    End Function

    Public Async Function SendVoiceMessageAsync(messages As VoiceMessageListVM) As Task(Of String)

        Try
            Dim output As String = ""
            Dim Result As String = ""

            Dim httpClient As HttpClient = SharedHttpClient


            Using request As New HttpRequestMessage(HttpMethod.Post, "https://rest.clicksend.com/v3/voice/send")


            Dim authToken As String = Username & ":" & Key
            Dim _AuthToken As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(authToken))
            request.Headers.Add("Authorization", $"Basic {_AuthToken}")

            ' Create JSON string object.

            Dim MyStringContentMessage As StringContent = New StringContent(JsonConvert.SerializeObject(messages), Nothing, "application/json")


            request.Content = MyStringContentMessage

            Using response = Await httpClient.SendAsync(request)

            response.EnsureSuccessStatusCode()
            Result = Await response.Content.ReadAsStringAsync()
            End Using
            End Using

        Catch ex As Exception
            ' Voice failures return only the bare exception message, with no prefix, unlike the
            ' SMS sender.
            Return ex.Message.ToString
        End Try


        ' Reached only when the whole Try block completed without an exception.
        Return "Success"
    End Function


End Class

''' <summary>
''' The constructor creates an empty list so callers can Add to it at once; the list serializes
''' under the "messages" key.
''' </summary>
Public Class TextMessageListVM


    Public Sub New()
        TextMessages = New List(Of TextMessages)()
    End Sub

    <JsonProperty("messages")>
    Public Property TextMessages As List(Of TextMessages)
End Class

''' <summary>
''' One SMS entry; the bracketed [to] escapes the keyword and still serializes as "to".
''' </summary>
Public Class TextMessages


    Public Sub New(ByVal [to] As String, ByVal from As String, ByVal body As String)
        Me.to = [to]
        Me.from = from
        Me.body = body
    End Sub
    Public Property body As String
    Public Property [to] As String
    Public Property from As String

End Class

Public Class VoiceMessageListVM


    Public Sub New()
        VoiceMessages = New List(Of VoiceMessages)()
    End Sub

    <JsonProperty("messages")>
    Public Property VoiceMessages As List(Of VoiceMessages)
End Class

''' <summary>
''' One voice entry; property names serialize exactly as written, including the snake-case
''' machine_detection and require_input.
''' </summary>
Public Class VoiceMessages


    Public Sub New(ByVal source As String, ByVal [to] As String, ByVal body As String, ByVal voice As String,
ByVal lang As String, ByVal machineDetection As Integer, ByVal requireInput As Integer)

        Me.to = [to]
        Me.body = body
        Me.voice = voice
        Me.lang = lang
        Me.source = source
        Me.machine_detection = machineDetection
        Me.require_input = requireInput

    End Sub
    Public Property source As String
    Public Property body As String
    Public Property [to] As String
    Public Property voice As String
    Public Property lang As String
    Public Property machine_detection As Integer
    Public Property require_input As Integer

End Class
