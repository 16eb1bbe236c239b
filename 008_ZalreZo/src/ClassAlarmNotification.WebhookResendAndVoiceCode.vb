' Resends stored webhook alarm payloads on a timer-driven pass and provides helpers for voice
' language codes and webhook acknowledgement links. CheckForWebhookResend gets the endpoint list
' from ParseWebhookEndpoints, then walks m_HashTableWebhookResend while holding a lock on that
' table. Each due entry is sent to every enabled endpoint, then either removed or restamped with
' the pass time. getVoiceCode and BuildWebhookAckUrl are lookups that touch no shared state.
Imports Newtonsoft.Json


Partial Public Class ClassAlarmNotification
    Implements System.Runtime.Serialization.ISerializable


    Private Sub CheckForWebhookResend()
        Try
            ' Or does not short-circuit, but both operands are plain flags. If resend or webhook
            ' alarms are off, pending entries are discarded, so they cannot fire later when the
            ' options are switched back on.
            If Not m_WebhookResend Or Not m_WebhookAlarms Then
                If m_HashTableWebhookResend.Count > 0 Then
                    SyncLock m_HashTableWebhookResend
                        m_HashTableWebhookResend.Clear()
                    End SyncLock
                End If
                Return
            End If
            ' A single UTC snapshot is taken so that every entry in this pass is judged against
            ' the same instant and restamped with it.
            Dim dateTimeNow As DateTime = DateTime.UtcNow
            Dim endpoints As List(Of ClassWebhook.Endpoint) = ParseWebhookEndpoints()
            ' With no usable endpoints the table is left as it is, so entries wait for a later
            ' pass rather than being dropped.
            If endpoints Is Nothing OrElse endpoints.Count = 0 Then Return
            SyncLock m_HashTableWebhookResend
                If m_HashTableWebhookResend.Count > 0 Then
                    ' Keys are removed only after the loop, because removing them from the table
                    ' while enumerating it would invalidate the enumerator.
                    Dim delete As New List(Of Object)
                    For Each kvp As KeyValuePair(Of String, Object) In m_HashTableWebhookResend
                        Dim info As ClassWebhook.ResendItem = CType(kvp.Value, ClassWebhook.ResendItem)
                        Dim lastSent As DateTime = info.LastSent
                        ' An entry is due when its last send is older than the delay or lies in
                        ' the future, for example after the clock moved back. With a delay of 5
                        ' and now at 12:00, a last send of 11:54 is due, 11:57 is not, and 12:03
                        ' is due.
                        If lastSent > dateTimeNow Or lastSent < dateTimeNow.AddMinutes(-m_WebhookResendTimeDelay) Then
                            ' An exception from one endpoint does not stop the others; the entry
                            ' is then kept and tried again one full delay after this pass.
                            Dim failed As Boolean = False
                            For Each ep As ClassWebhook.Endpoint In endpoints
                                ' The deserialized list can hold null elements, which are skipped
                                ' along with disabled endpoints.
                                If ep Is Nothing OrElse Not ep.Enabled Then Continue For
                                Try
                                    ClassWebhook.Send(ep, info.Info, m_Name)
                                Catch
                                    failed = True
                                End Try
                            Next
                            If failed Then
                                info.LastSent = dateTimeNow
                                Continue For
                            End If
                            info.TimesSent += 1
                            ' TimesSent is at least 1 after the increment. Without continuous mode
                            ' an entry is therefore dropped after its first fully successful pass;
                            ' otherwise it is resent every delay period.
                            If Not m_WebhookResendContinuously AndAlso (info.TimesSent >= 1) Then
                                delete.Add(kvp.Key)
                            Else
                                info.LastSent = dateTimeNow
                            End If
                        End If
                    Next
                    For Each obj As Object In delete
                        m_HashTableWebhookResend.Remove(CType(obj, String))
                    Next
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Maps m_VoiceLanguage to a language-region tag. DefaultVoice and any value not listed both
    ''' return "DefaultVoice".
    ''' </summary>
    Private Function getVoiceCode() As String
        Select Case m_VoiceLanguage

            Case VoiceLanguages.DefaultVoice
                Return "DefaultVoice"

            Case VoiceLanguages.Catalan_Spain
                Return "ca-ES"

            Case VoiceLanguages.Chinese_Mandarin
                Return "zh-CN"

            Case VoiceLanguages.Chinese_Cantonese
                Return "zh-HK"

            Case VoiceLanguages.Chinese_Taiwanese_Mandarin
                Return "zh-TW"

            Case VoiceLanguages.Danish_Denmark
                Return "da-DK"

            Case VoiceLanguages.Dutch_Netherlands
                Return "nl-NL"

            Case VoiceLanguages.English_Australia
                Return "en-AU"

            Case VoiceLanguages.English_Canada
                Return "en-CA"

            Case VoiceLanguages.English_India
                Return "en-IN"

            Case VoiceLanguages.English_UK
                Return "en-GB"

            Case VoiceLanguages.English_US
                Return "en-US"

            Case VoiceLanguages.Finnish_Finland
                Return "fi-FI"

            Case VoiceLanguages.French_Canada
                Return "fr-CA"

            Case VoiceLanguages.French_France
                Return "fr-FR"

            Case VoiceLanguages.German_Germany
                Return "de-DE"

            Case VoiceLanguages.Italian_Italy
                Return "it-IT"

            Case VoiceLanguages.Japanese_Japan
                Return "ja-JP"

            Case VoiceLanguages.Korean_Korea
                Return "ko-KR"

            Case VoiceLanguages.Norwegian_Norway
                Return "nb-NO"

            Case VoiceLanguages.Polish_Poland
                Return "pl-PL"

            Case VoiceLanguages.Portuguese_Brazil
                Return "pt-BR"

            Case VoiceLanguages.Portuguese_Portugal
                Return "pt-PT"

            Case VoiceLanguages.Russian_Russia
                Return "ru-RU"

            Case VoiceLanguages.Spanish_Mexico
                Return "es-MX"

            Case VoiceLanguages.Spanish_Spain
                Return "es-ES"

            Case VoiceLanguages.Swedish_Sweden
                Return "sv-SE"

            Case Else
                Return "DefaultVoice"

        End Select
    End Function

    Private Shared Function BuildWebhookAckUrl(baseUrl As String, alarmId As String, group As String) As String
        Try
            ' Surrounding whitespace and all trailing slashes are stripped so the fixed path is
            ' joined with exactly one slash. For example, " base// " with id "a b" and group "g"
            ' gives "base/app/config/alarm?id=a%20b&node=localhost&grp=g".
            Dim root As String = baseUrl.Trim().TrimEnd("/"c)
            Return root & "/app/config/alarm?id=" & Uri.EscapeDataString(alarmId) & "&node=localhost&grp=" & Uri.EscapeDataString(group)
        Catch
            ' A null baseUrl, alarmId or group throws inside the Try, and the caller gets an empty
            ' string instead.
            Return ""
        End Try
    End Function

    Private Function ParseWebhookEndpoints() As List(Of ClassWebhook.Endpoint)
        ' Blank settings, malformed JSON and a JSON null all produce an empty list, so callers
        ' never receive Nothing.
        If String.IsNullOrWhiteSpace(m_WebhookEndpoints) Then
            Return New List(Of ClassWebhook.Endpoint)()
        End If
        Try
            Dim list As List(Of ClassWebhook.Endpoint) = JsonConvert.DeserializeObject(Of List(Of ClassWebhook.Endpoint))(m_WebhookEndpoints)
            Return If(list, New List(Of ClassWebhook.Endpoint)())
        Catch
            Return New List(Of ClassWebhook.Endpoint)()
        End Try
    End Function

End Class
