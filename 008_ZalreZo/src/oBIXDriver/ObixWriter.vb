Imports System.Threading
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ' What one delivery came to: a result from ObixWriteResults, and the reason when the result
    ' is not a success.
    Friend NotInheritable Class ObixWriteOutcome
        Public Property Result As Integer
        Public Property Reason As String = ""
    End Class

    ''' <summary>
    ''' Carries one write from a tag to the server: refused before preparation, or prepared by the
    ''' write targets and then sent over the session.
    ''' </summary>
    Friend NotInheritable Class ObixWriter

        Private ReadOnly m_Session As IObixTransport
        Private ReadOnly m_Targets As ObixWriteTargets

        Friend Sub New(session As IObixTransport, targets As ObixWriteTargets)
            m_Session = session
            m_Targets = targets
        End Sub

        'A write that can be refused before anything is prepared: a tag with no href, a field
        'that is not the Value, and a negative override duration.
        Friend Shared Function Refusal(write As ObixWriteRequest) As ObixWriteAction
            ' Checks run in this order, so a tag with no href and a non-Value field reports
            ' BadHref.
            If String.IsNullOrEmpty(write.Href) Then Return ObixWriteAction.Failed(ObixWriteResults.BadHref, "the tag has no oBIX href")
            If write.Field <> ClassOASProperties.oBIXTagFields.Value Then
                Return ObixWriteAction.Failed(ObixWriteResults.NotWritable, "only the Value field is written, not " & write.Field.ToString)
            End If
            ' StatusOf maps result 12 to BadOutOfRange.
            If write.DurationSeconds < 0 Then Return ObixWriteAction.Failed(12, "the override duration " & write.DurationSeconds & " is negative")
            ' Nothing means the write passes on to preparation.
            Return Nothing
        End Function

        Friend Shared Function OutcomeOf(action As ObixWriteAction) As ObixWriteOutcome
            Return New ObixWriteOutcome() With {.Result = action.Result, .Reason = action.Reason}
        End Function

        'One write, end to end: refused here, or prepared through the write targets and sent.
        Friend Async Function WriteAsync(write As ObixWriteRequest, ct As CancellationToken) As Task(Of ObixWriteOutcome)

            Dim refused = Refusal(write)
            If refused IsNot Nothing Then Return OutcomeOf(refused)

            ' One write is prepared as a batch of one, and its action is the first element.
            Dim prepared() = Await m_Targets.PrepareAsync({write}, ct).ConfigureAwait(False)
            Return Await SendAsync(write, prepared(0), ct).ConfigureAwait(False)

        End Function

        'A prepared write is invoked by POST when it is an op, by PUT otherwise.
        Friend Async Function SendAsync(write As ObixWriteRequest, action As ObixWriteAction, ct As CancellationToken) As Task(Of ObixWriteOutcome)

            ' A non-zero result from preparation is returned as it stands, and no request is sent.
            If action.Result <> 0 Then Return OutcomeOf(action)

            Dim method = If(action.IsOp, Net.Http.HttpMethod.Post, Net.Http.HttpMethod.Put)
            Dim reply = Await m_Session.WriteAsync(method, action.Uri.AbsoluteUri, action.Body, ct).ConfigureAwait(False)
            'Drop the cached target when the server answered with an obix:err or a 404.
            If reply.Failure = ObixFailure.Err OrElse (reply.Failure = ObixFailure.HttpStatus AndAlso reply.StatusCode = Net.HttpStatusCode.NotFound) Then m_Targets.Drop(write.Href)
            ' On success the Reason is empty, so the transaction line adds no reason after the
            ' result.
            Return New ObixWriteOutcome() With {.Result = ObixWriteResults.ResultOf(reply), .Reason = If(reply.Succeeded, "", ObixReplies.Describe(reply))}

        End Function

    End Class

    '------------------------------------------------------------------
    ' The log discipline for write activity.  A write reports itself as a transaction when the
    ' session log's transactions are on, and a failure goes to the error log.  Each repeated
    ' condition is written once, then held back for the rest of a minute, and the count held back
    ' is reported on its next line; no more than MostLines lines are written in one window.
    Friend NotInheritable Class ObixWriteLog

        ''' <summary>
        ''' Both the time a condition is held back after its line and the length of the shared line
        ''' window.
        ''' </summary>
        Friend Const RepeatMs As Long = 60000
        ''' <summary>
        ''' A cap across all conditions together, so one busy minute writes at most 100 error lines.
        ''' </summary>
        Friend Const MostLines As Integer = 100

        ''' <summary>
        ''' Caps on pieces of a line, applied before the whole line is cut to LineLimit.
        ''' </summary>
        Private Const ValueLimit As Integer = 100
        Private Const HrefLimit As Integer = 300
        Private Const LineLimit As Integer = 1000
        'A userinfo in a URL that is about to be logged, and the line breaks a text can carry
        'into a line.
        Private Shared ReadOnly s_UserInfo As New Text.RegularExpressions.Regex("(?<=//)\S*@", Text.RegularExpressions.RegexOptions.Compiled)
        ''' <summary>
        ''' Control characters and Unicode line or paragraph separators become spaces, so one entry
        ''' stays one line.
        ''' </summary>
        Private Shared ReadOnly s_LineBreaks As New Text.RegularExpressions.Regex("[\p{Cc}\p{Zl}\p{Zp}]", Text.RegularExpressions.RegexOptions.Compiled)

        Private ReadOnly m_Log As ObixSessionLog
        Private ReadOnly m_Clock As Func(Of Long)
        Private ReadOnly m_Lock As New Object
        Private ReadOnly m_Repeats As New Dictionary(Of String, Repeat)(StringComparer.Ordinal)
        Private m_WindowStart As Long
        Private m_LinesInWindow As Integer

        Friend Sub New(log As ObixSessionLog, clock As Func(Of Long))
            m_Log = log
            m_Clock = clock
            ' The clock counts in milliseconds, the unit of RepeatMs. The first window starts when
            ' the log is made.
            m_WindowStart = clock.Invoke
        End Sub

        'One delivery is reported here, whatever its outcome: a transaction line when the track
        'is on, and an entry in the error log when it failed.
        Friend Sub Ended(interfaceName As String, tag As String, request As ObixWriteRequest, outcome As ObixWriteOutcome)

            Dim result = outcome.Result

            If m_Log.TransactionsOn Then m_Log.Transaction(Clean("oBIX driver interface " & interfaceName & ": write to " & tag &
                                                                 " at " & Clean(request?.Href, HrefLimit) &
                                                                 " by " & MethodOf(request) & ", value " & ValueOf(request) &
                                                                 ": result " & result & If(String.IsNullOrEmpty(outcome.Reason), "", ", " & outcome.Reason), LineLimit))
            Select Case result
                ' Neither success reaches the error log.
                Case ObixWriteResults.Accepted, ObixWriteResults.Replaced
                    'Accepted and replaced are both successful outcomes.
                Case Else
                    ToErrorLog(KeyOf(tag, result), "oBIX driver interface " & interfaceName & ": a write to " & tag & " by " & MethodOf(request) & " failed, result " & result & ": " & outcome.Reason)
            End Select

        End Sub

        Friend ReadOnly Property TransactionsOn As Boolean
            Get
                Return m_Log.TransactionsOn
            End Get
        End Property

        Friend Sub Transaction(interfaceName As String, text As String)
            If m_Log.TransactionsOn Then m_Log.Transaction(Clean("oBIX driver interface " & interfaceName & ": " & text, LineLimit))
        End Sub

        Friend Sub Warn(interfaceName As String, key As String, text As String)
            ToErrorLog(key, "oBIX driver interface " & interfaceName & ": warning, " & text)
        End Sub

        Friend Function Report(key As String, line As String) As Boolean
            Return ToErrorLog(key, line)
        End Function

        Friend Shared Function CleanLine(text As String) As String
            Return Clean(text, LineLimit)
        End Function

        'Writes the line when its condition is due, with the count held back since its last line.
        Private Function ToErrorLog(key As String, line As String) As Boolean

            ' Nothing means the line is held back. Report returns False then, so callers can tell
            ' it was not written.
            Dim held = Turn(key)
            If Not held.HasValue Then Return False

            Dim suffix = If(held.Value > 0, " (" & held.Value & " more held back)", "")
            ' The suffix is left out of the cut, so the full line stays within LineLimit. With 3
            ' held back, the suffix " (3 more held back)" is 19 characters, and the line is cut to
            ' 981.
            m_Log.Error(Clean(line, LineLimit - suffix.Length) & suffix)
            Return True

        End Function

        'The count of repeats held back since the last entry when the entry for this condition is
        'to be written, Nothing when it is held back.
        Private Function Turn(key As String) As Long?

            Dim now = m_Clock.Invoke
            SyncLock m_Lock

                ' The window is fixed, not sliding: it restarts once a minute has passed since it
                ' began, and its count goes back to zero.
                If now - m_WindowStart >= RepeatMs Then
                    m_WindowStart = now
                    m_LinesInWindow = 0
                End If

                Dim entry As Repeat = Nothing
                If Not m_Repeats.TryGetValue(key, entry) Then
                    ' A condition seen for the first time has no LastLine, so it is written at
                    ' once if the window has room.
                    entry = New Repeat()
                    m_Repeats(key) = entry
                End If

                'Written when this condition has not been written for a minute, and the window
                'is not yet full.
                If (entry.LastLine.HasValue AndAlso now - entry.LastLine.Value < RepeatMs) OrElse m_LinesInWindow >= MostLines Then
                    ' A line held back because the window is full also counts here, and it is
                    ' reported on this condition's next written line.
                    entry.Held += 1 : Return Nothing
                End If

                entry.LastLine = now
                m_LinesInWindow += 1
                Dim held = entry.Held
                ' The count starts again once it has been reported.
                entry.Held = 0
                Return held

            End SyncLock

        End Function

        'Grouped by result alone where the condition is not the tag's, by tag and result otherwise.
        Private Shared Function KeyOf(tag As String, result As Integer) As String

            ' An outage or a missing licence hits every tag alike. Keying by the result alone
            ' ("23") gives one line a minute instead of one per tag ("Tag1|23").
            If result = ObixWriteResults.NoConnection OrElse result = ObixWriteResults.NoLicense Then Return result.ToString(Globalization.CultureInfo.InvariantCulture)
            Return tag & "|" & result

        End Function

        Private Shared Function MethodOf(request As ObixWriteRequest) As String

            If request Is Nothing Then Return "no method"
            ' Only an op write names its operation, capped at ValueLimit.
            If request.Method = ClassOASProperties.oBIXWriteMethods.Operation Then Return request.Method.ToString & " " & Clean(request.Operation, ValueLimit)
            Return request.Method.ToString

        End Function

        Private Shared Function ValueOf(request As ObixWriteRequest) As String

            ' A missing request and a missing value both log as "null".
            If request?.Value Is Nothing Then Return "null"
            Return Clean(Convert.ToString(request.Value, Globalization.CultureInfo.InvariantCulture), ValueLimit)

        End Function

        Private Shared Function Clean(text As String, limit As Integer) As String

            If String.IsNullOrEmpty(text) Then Return ""
            ' Userinfo is removed before the line breaks are replaced, and the length limit counts
            ' the text as it will be logged.
            Dim value = s_LineBreaks.Replace(s_UserInfo.Replace(text, ""), " ")
            Return If(value.Length > limit, value.Substring(0, limit), value)

        End Function

        Private NotInheritable Class Repeat
            ''' <summary>
            ''' Nothing until the condition's first line is written.
            ''' </summary>
            Public LastLine As Long?
            Public Held As Long
        End Class

    End Class


End Namespace
