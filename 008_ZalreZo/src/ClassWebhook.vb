' Turns an alarm snapshot into a JSON body in one of several webhook formats and posts it through
' one shared HttpClient. Send checks the endpoint and builds the payload on the caller's thread.
' It then posts on a background task and passes the outcome to ReportDeliveryResult. Test does the
' same post but blocks and returns an empty string on success or a diagnostic text otherwise.
' BuildPayload picks one of four builders by format; each builder adds an action link only when
' AckUrl is set. The only shared mutable state is the per-endpoint error flag dictionary, which
' concurrent send tasks read and write.
Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Public Class ClassWebhook

    ''' <summary>
    ''' Reusable HttpClient (avoids socket exhaustion).
    ''' </summary>
    Private Shared ReadOnly s_client As New HttpClient()

    ''' <summary>
    ''' Per-endpoint transition flag for delivery-error/recovery audit logs.
    ''' Key = notification group & "|" & url. Lets us log once on the failure
    ''' transition and once on recovery, instead of on every failed send.
    ''' In-memory only: re-warns once after a service restart, which is the
    ''' desired self-healing nudge.
    ''' </summary>
    Private Shared ReadOnly s_endpointErrored As New ConcurrentDictionary(Of String, Boolean)()

    ''' <summary>
    ''' Transition-aware delivery audit. Logs a failure once when an endpoint starts
    ''' failing, and a matching INFO on recovery (not every failure).
    ''' stateKey includes the notification group and the url, so each destination
    ''' keeps its own state and a changed URL is tracked as a new endpoint.
    ''' </summary>
    Private Shared Sub ReportDeliveryResult(notificationGroup As String, label As String, url As String, ok As Boolean, reason As String)
        ' The outer Try swallows everything, including failures inside the logging call, so a
        ' delivery report can never throw back into the background task started by Send.
        Try
            ' For example, group "Ops" with URL U gives the key "Ops|U", so the same URL used by
            ' two groups keeps two independent flags.
            Dim stateKey As String = notificationGroup & "|" & url
            Dim operation As String = "Webhook: " & label
            ' host starts as the full URL, so a string that Uri cannot parse still appears in the
            ' log line.
            Dim host As String = url

            'Pull the hostname out of the URL for an operator-friendly log line
            Try
                ' The Uri constructor throws on malformed or relative strings; the empty Catch
                ' then leaves host as the raw URL.
                host = New Uri(url).Host
            Catch
            End Try

            Dim wasErrored As Boolean = False
            ' A missing key leaves wasErrored False, so the first failure for an endpoint counts
            ' as a transition and the first success logs nothing.
            s_endpointErrored.TryGetValue(stateKey, wasErrored)

            If ok Then
                If wasErrored Then
                    ' Only a True-to-False change reaches this line, so a run of successes
                    ' produces a single recovery entry.
                    s_endpointErrored(stateKey) = False
                    FENREVELLogs.LogSystemError(0, False, "AlarmNotification", notificationGroup, operation, 30,
                        "Webhook delivery to '" & label & "' (" & host & ") recovered.", False, False, "")
                End If
            Else
                If Not wasErrored Then
                    ' The flag is set before logging, so later failures for the same key skip this
                    ' branch until a success clears it. reason is whatever Send built, such as
                    ' "404 Not Found" or an exception message.
                    s_endpointErrored(stateKey) = True
                    FENREVELLogs.LogSystemError(0, True, "AlarmNotification", notificationGroup, operation, 30,
                        "Webhook delivery to '" & label & "' (" & host & ") failed: " & reason & _
                        ". Verify the URL and that the engine host can reach " & host & _
                        " on outbound HTTPS (443). If the destination channel was deleted " & _
                        "or recreated, the webhook URL likely needs to be regenerated. " & _
                        "Use the Test Webhook button to confirm.", False, False, "")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Snapshot of a configured webhook target.
    ''' </summary>
    Public Class Endpoint
        ''' <summary>
        ''' An empty Label makes Send log the name "webhook"; an empty or whitespace-only Url makes
        ''' both Send and Test return early.
        ''' </summary>
        Public Property Label As String = ""
        Public Property Url As String = ""
        ''' <summary>
        ''' Format selects the builder in BuildPayload; any value other than the three named cases
        ''' gets the generic JSON body.
        ''' </summary>
        Public Property Format As ClassFENREVELProperties.NotificationWebhookFormats = ClassFENREVELProperties.NotificationWebhookFormats.Slack
        ''' <summary>
        ''' Only Send checks Enabled; Test posts even to a disabled endpoint.
        ''' </summary>
        Public Property Enabled As Boolean = True
    End Class

    ''' <summary>
    ''' Snapshot of an alarm transition.
    ''' </summary>
    Public Class AlarmInfo
        ''' <summary>
        ''' Title becomes the Slack text, the MessageCard summary and title, the Adaptive Card
        ''' heading, and the generic "title".
        ''' </summary>
        Public Property Title As String = "FENREVEL Alarm"
        Public Property Active As Boolean = True          'True = on / alarm occurring; False = off (drives color)
        Public Property AlarmName As String = ""
        Public Property State As String = ""
        Public Property Priority As String = ""
        Public Property Value As String = ""
        Public Property Limit As String = ""
        Public Property GroupName As String = ""
        Public Property TimeText As String = ""
        ''' <summary>
        ''' AlarmText becomes the Slack attachment title, the MessageCard activityTitle, and the
        ''' second Adaptive Card TextBlock.
        ''' </summary>
        Public Property AlarmText As String = ""         'Full alarm text
        Public Property AckUrl As String = ""            'Deep link into FENREVEL; empty omits the open/acknowledge action
    End Class

    ''' <summary>
    ''' One queued webhook delivery retry.
    ''' </summary>
    Public Class ResendItem
        Public Property Info As AlarmInfo
        Public Property LastSent As DateTime
        Public Property TimesSent As Integer
    End Class

    ''' <summary>
    ''' Dispatch an alarm notification to a configured webhook. Runs on its own task so a
    ''' slow/hung endpoint can never block the alarm engine or the email/SMS notification
    ''' path. Disabled / empty URLs are skipped.
    ''' </summary>
    Public Shared Sub Send(ep As Endpoint, info As AlarmInfo, notificationGroup As String)
        ' The Nothing check comes first so the later checks never dereference a null endpoint.
        If ep Is Nothing OrElse Not ep.Enabled OrElse String.IsNullOrWhiteSpace(ep.Url) Then Return
        ' The URL and label are read into locals before the task starts, so the post uses the
        ' values from this call even if ep changes afterwards.
        Dim url As String = ep.Url
        Dim label As String = If(String.IsNullOrEmpty(ep.Label), "webhook", ep.Label)
        Dim payload As String
        Try
            ' A null info makes the builders throw, and so does any serialization error; the Catch
            ' then returns before a task exists, so no delivery report is made.
            payload = BuildPayload(ep.Format, info)
        Catch
            Return
        End Try

        Dim groupCapture As String = notificationGroup
        ' The task is not awaited, so Send returns at once; every exception in the lambda is
        ' caught inside it.
        Task.Run(Async Function()
                     Dim ok As Boolean = False
                     Dim reason As String = ""
                     Try
                         Using content As New StringContent(payload, Encoding.UTF8, "application/json")
                             Dim resp As HttpResponseMessage = Await s_client.PostAsync(url, content)
                             ' IsSuccessStatusCode covers 200 to 299; a 404 response, for example,
                             ' yields the reason "404 Not Found".
                             If resp.IsSuccessStatusCode Then
                                 ok = True
                             Else
                                 reason = CInt(resp.StatusCode).ToString() & " " & resp.ReasonPhrase
                             End If
                         End Using
                     Catch ex As Exception
                         ' Connection, DNS and HttpClient timeout errors land here, and their
                         ' message becomes the logged reason.
                         reason = ex.Message
                     End Try
                     'Log failure / recovery transitions only
                     ReportDeliveryResult(groupCapture, label, url, ok, reason)
                 End Function)
    End Sub

    ''' <summary>
    ''' Synchronous test send for the config UI (returns a diagnostic message).
    ''' </summary>
    Public Shared Function Test(ep As Endpoint, info As AlarmInfo) As String
        ' Unlike Send, this ignores Enabled and returns a message instead of staying silent when
        ' no URL is set.
        If ep Is Nothing OrElse String.IsNullOrWhiteSpace(ep.Url) Then
            Return "No webhook URL configured."
        End If
        Try
            Dim payload As String = BuildPayload(ep.Format, info)
            ' Running the async lambda on the thread pool and blocking on GetResult keeps the
            ' awaits from needing the caller's synchronization context, so a UI thread waits
            ' instead of deadlocking.
            Return Task.Run(Async Function()
                                Using content As New StringContent(payload, Encoding.UTF8, "application/json")
                                    Dim resp As HttpResponseMessage = Await s_client.PostAsync(ep.Url, content)
                                    ' The body is read before the status check so that an error
                                    ' response can carry the server's own explanation.
                                    Dim body As String = Await resp.Content.ReadAsStringAsync()
                                    If resp.IsSuccessStatusCode Then
                                        Return ""
                                    Else
                                        ' For example, a 400 response with body "invalid_payload"
                                        ' returns "400 Bad Request — invalid_payload".
                                        Return ((CInt(resp.StatusCode)).ToString() & " " & resp.ReasonPhrase & If(String.IsNullOrEmpty(body), "", " — " & body))
                                    End If
                                End Using
                            End Function).GetAwaiter().GetResult()
        Catch ex As Exception
            ' GetResult rethrows the underlying exception rather than an AggregateException, so
            ' this is the real error text. Test never calls ReportDeliveryResult, so it leaves the
            ' error flags alone.
            Return ex.Message
        End Try
    End Function

    Private Shared Function BuildPayload(fmt As ClassFENREVELProperties.NotificationWebhookFormats, a As AlarmInfo) As String
        ' Each builder returns plain dictionaries and lists, so keys such as "@type" and "$schema"
        ' serialize exactly as written.
        Select Case fmt
            Case ClassFENREVELProperties.NotificationWebhookFormats.Slack
                Return JsonConvert.SerializeObject(SlackPayload(a))
            Case ClassFENREVELProperties.NotificationWebhookFormats.TeamsConnector
                Return JsonConvert.SerializeObject(TeamsConnectorPayload(a))
            Case ClassFENREVELProperties.NotificationWebhookFormats.TeamsWorkflow
                Return JsonConvert.SerializeObject(TeamsWorkflowPayload(a))
            Case Else
                Return JsonConvert.SerializeObject(GenericPayload(a))
        End Select
    End Function

    '-------------------------------------------------------------------
    ' SLACK — attachment (color = severity bar) + details fields + optional button
    '-------------------------------------------------------------------
    Private Shared Function SlackPayload(a As AlarmInfo) As Object
        ' Fields are added in a fixed order, and empty values are dropped, so an alarm with only a
        ' name gives a one-item list.
        Dim fields As New List(Of Object)
        AddSlackField(fields, "Alarm", a.AlarmName)
        AddSlackField(fields, "State", a.State)
        AddSlackField(fields, "Priority", a.Priority)
        AddSlackField(fields, "Value", a.Value)
        AddSlackField(fields, "Limit", a.Limit)
        AddSlackField(fields, "Group", a.GroupName)
        AddSlackField(fields, "Time", a.TimeText)
        ' Active chooses between two hex colors; the same pair appears, without the "#", in the
        ' MessageCard themeColor.
        Dim att As New Dictionary(Of String, Object) From {
            {"color", If(a.Active, "#D64545", "#2E9E5B")},
            {"title", a.AlarmText},
            {"fields", fields}
        }
        If Not String.IsNullOrEmpty(a.AckUrl) Then
            att("actions") = New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"type", "button"}, {"text", "Open / Acknowledge in FENREVEL"}, {"url", a.AckUrl}
                }
            }
        End If
        ' The top-level text carries Title, and the attachments list always holds exactly one
        ' attachment.
        Return New Dictionary(Of String, Object) From {
            {"text", a.Title},
            {"attachments", New List(Of Object) From {att}}
        }
    End Function

    Private Shared Sub AddSlackField(list As List(Of Object), title As String, value As String)
        ' Null and empty values are skipped, but whitespace-only values are still added.
        If Not String.IsNullOrEmpty(value) Then
            list.Add(New Dictionary(Of String, Object) From {{"title", title}, {"value", value}, {"short", True}})
        End If
    End Sub

    '-------------------------------------------------------------------
    ' MS TEAMS — Office 365 / Power Automate connector MessageCard (legacy)
    '-------------------------------------------------------------------
    Private Shared Function TeamsConnectorPayload(a As AlarmInfo) As Object
        ' Same order and skipping rule as the Slack fields, but with the "name"/"value" keys that
        ' MessageCard facts use.
        Dim facts As New List(Of Object)
        AddNameValue(facts, "Alarm", a.AlarmName)
        AddNameValue(facts, "State", a.State)
        AddNameValue(facts, "Priority", a.Priority)
        AddNameValue(facts, "Value", a.Value)
        AddNameValue(facts, "Limit", a.Limit)
        AddNameValue(facts, "Group", a.GroupName)
        AddNameValue(facts, "Time", a.TimeText)
        Dim card As New Dictionary(Of String, Object) From {
            {"@type", "MessageCard"},
            {"@context", "https://schema.org/extensions"},
            {"summary", a.Title},
            {"themeColor", If(a.Active, "D64545", "2E9E5B")},
            {"title", a.Title},
            {"sections", New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"activityTitle", a.AlarmText},
                    {"facts", facts}
                }
            }}
        }
        ' The OpenUri action nests the link in a targets list with os "default"; without AckUrl
        ' the card has no potentialAction key at all.
        If Not String.IsNullOrEmpty(a.AckUrl) Then
            card("potentialAction") = New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"@type", "OpenUri"},
                    {"name", "Open / Acknowledge in FENREVEL"},
                    {"targets", New List(Of Object) From {
                        New Dictionary(Of String, Object) From {{"os", "default"}, {"uri", a.AckUrl}}
                    }}
                }
            }
        End If
        Return card
    End Function

    Private Shared Sub AddNameValue(list As List(Of Object), name As String, value As String)
        If Not String.IsNullOrEmpty(value) Then
            list.Add(New Dictionary(Of String, Object) From {{"name", name}, {"value", value}})
        End If
    End Sub

    '-------------------------------------------------------------------
    ' MS TEAMS — Workflows (Power Automate "post to channel") Adaptive Card
    '-------------------------------------------------------------------
    Private Shared Function TeamsWorkflowPayload(a As AlarmInfo) As Object
        ' Identical filtering to the other formats, with the "title"/"value" keys that an Adaptive
        ' Card FactSet expects.
        Dim facts As New List(Of Object)
        AddTitleValue(facts, "Alarm", a.AlarmName)
        AddTitleValue(facts, "State", a.State)
        AddTitleValue(facts, "Priority", a.Priority)
        AddTitleValue(facts, "Value", a.Value)
        AddTitleValue(facts, "Limit", a.Limit)
        AddTitleValue(facts, "Group", a.GroupName)
        AddTitleValue(facts, "Time", a.TimeText)
        ' The heading color switches between "Attention" and "Good" by Active, and wrap is set so
        ' long titles and alarm text are not cut off.
        Dim card As New Dictionary(Of String, Object) From {
            {"type", "AdaptiveCard"},
            {"$schema", "http://adaptivecards.io/schemas/adaptive-card.json"},
            {"version", "1.4"},
            {"body", New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"type", "TextBlock"}, {"size", "Medium"}, {"weight", "Bolder"},
                    {"text", a.Title}, {"color", If(a.Active, "Attention", "Good")}, {"wrap", True}
                },
                New Dictionary(Of String, Object) From {
                    {"type", "TextBlock"}, {"text", a.AlarmText}, {"wrap", True}, {"spacing", "None"}
                },
                New Dictionary(Of String, Object) From {{"type", "FactSet"}, {"facts", facts}}
            }}
        }
        ' Actions sit on the card itself, not on the envelope built below.
        If Not String.IsNullOrEmpty(a.AckUrl) Then
            card("actions") = New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"type", "Action.OpenUrl"}, {"title", "Open / Acknowledge in FENREVEL"}, {"url", a.AckUrl}
                }
            }
        End If
        'Workflows/webhook envelope (message wrapping an attachments[] array)
        Return New Dictionary(Of String, Object) From {
            {"type", "message"},
            {"attachments", New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"contentType", "application/vnd.microsoft.card.adaptive"},
                    {"content", card}
                }
            }}
        }
    End Function

    Private Shared Sub AddTitleValue(list As List(Of Object), title As String, value As String)
        ' Differs from AddNameValue only in the key name; it has the same null, empty and
        ' whitespace rules.
        If Not String.IsNullOrEmpty(value) Then
            list.Add(New Dictionary(Of String, Object) From {{"title", title}, {"value", value}})
        End If
    End Sub

    '-------------------------------------------------------------------
    ' GENERIC — raw JSON for the user's own webhook / automations
    '-------------------------------------------------------------------
    Private Shared Function GenericPayload(a As AlarmInfo) As Object
        ' Unlike the other builders, every alarm field is always present, even when empty, so
        ' receiving automations see a fixed shape; Active is emitted as a JSON boolean.
        Dim body As New Dictionary(Of String, Object) From {
            {"title", a.Title},
            {"active", a.Active},
            {"alarm", New Dictionary(Of String, Object) From {
                {"name", a.AlarmName}, {"state", a.State}, {"priority", a.Priority},
                {"value", a.Value}, {"limit", a.Limit}, {"group", a.GroupName},
                {"time", a.TimeText}, {"text", a.AlarmText}
            }}
        }
        ' When AckUrl is empty, the "ackUrl" key is left out entirely rather than sent as an empty
        ' string.
        If Not String.IsNullOrEmpty(a.AckUrl) Then
            body("ackUrl") = a.AckUrl
        End If
        Return body
    End Function

End Class
