Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Module ModuleCertExpiry
    '----------------------------------------------------------------------
    ' ModuleCertExpiry - daily certificate-expiry alarm sweep, covering every
    ' certificate the Service consumes. Raises and clears alarms through
    ' OASAlarms.PostAlarm under "CertExpiry|<key>" alarm keys.
    '
    ' It re-collects inventory cert metadata via CertInventory.CollectLocalInternal
    ' on a periodic timer. It converts days-until-expiry to a severity band and
    ' raises or clears a per-cert alarm ONLY on band transitions, so it does not
    ' re-post the same finding every day. On entering a warning band it also
    ' writes one warning log per cert. It only alarms and logs; it never
    ' renews certificates.
    '----------------------------------------------------------------------

    ' Periodic schedule: first sweep after 120s, then daily.
    Private Const InitialDelayMs As Integer = 120000
    ''' <summary>
    ''' 86400000 ms is 24 hours.
    ''' </summary>
    Private Const PeriodMs As Integer = 86400000

    Private _timer As System.Threading.Timer
    Private _started As Boolean = False
    Private ReadOnly _startLock As New Object

    'Band latch: per-cert-slot -> last raised band. Absent = unknown
    '(new cert). Held in memory only, so after a Service restart each
    'cert in a warning band is recomputed and re-raised.
    Private ReadOnly _latch As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private ReadOnly _latchLock As New Object

    'Start the daily sweep. Singleton-guarded - safe to call more than once.
    Friend Sub StartSweep()
        SyncLock _startLock
            If _started Then Exit Sub
            _timer = New System.Threading.Timer(AddressOf Sweep, Nothing, InitialDelayMs, PeriodMs)
            _started = True
        End SyncLock
    End Sub

    'Run one sweep immediately (collect + band-transition detection).
    Friend Sub RunSweepNow()
        Sweep(Nothing)
    End Sub

    'Stop and release the timer. Safe to call when the timer was never started.
    Friend Sub StopSweep()
        SyncLock _startLock
            Try
                If _timer IsNot Nothing Then _timer.Dispose()
            Catch
            End Try
            ' Resetting _started lets a later StartSweep create a new timer.
            _timer = Nothing
            _started = False
        End SyncLock
    End Sub

    'Band: 0 expired / 1 critical (<=7d) / 2 warning (<=14d) /
    '3 expiry-warn window (<=warnDays) / 4 healthy.
    Private Function Band(present As Boolean, expired As Boolean, days As Integer, warnDays As Integer) As Integer
        ' A missing cert counts as healthy, so any earlier alarm is cleared.
        If Not present Then Return 4
        If expired Then Return 0
        If days <= 7 Then Return 1
        If days <= 14 Then Return 2
        If days <= warnDays Then Return 3
        Return 4
    End Function

    'Raise/clear the per-cert system alarm keyed under the
    '"CertExpiry|" prefix (severity rides the cert band).
    Private Sub PostCertAlarm(key As String, band As Integer, text As String, active As Boolean)
        Try
            Dim sev As Integer
            Select Case band
                Case 0 : sev = 800                       'expired
                Case 1 : sev = 600                       '<=7d
                Case 2 : sev = 400                       '<=14d
                Case Else : sev = 200                    'expiry-warn window / no-longer-present clear
            End Select
            'owner and sla are both "System".
            OASAlarms.PostAlarm("CertExpiry|" + key, "System", "System", sev, text, active, 0.0)
        Catch
        End Try
    End Sub

    Private Sub Sweep(state As Object)
        Try
            Dim warnDays As Integer = CertExpiryWarnDays
            ' With warnDays below 14, band 3 is never reached. Example: with warnDays 30, 20 days
            ' gives band 3 (severity 200) and 10 days gives band 2 (400).
            If warnDays < 7 Then warnDays = 7

            Dim cur As List(Of CertInventory.CertInventoryItem) = CertInventory.CollectLocalInternal()
            ' Exiting here leaves the latch and all alarms untouched. An empty list instead clears
            ' every latched alarm.
            If cur Is Nothing Then Exit Sub

            Dim present As New HashSet(Of String)(StringComparer.Ordinal)
            For Each it In cur
                Try
                    Dim r As CertReport = it.Report
                    ' Skipping here also skips present.Add, so an item without a report has any
                    ' latched alarm cleared as no longer configured.
                    If r Is Nothing Then Continue For

                    Dim d As Integer = r.DaysUntilExpiry
                    Dim newBand As Integer = Band(r.Present, r.Expired, d, warnDays)
                    ' The thumbprint is part of the key, so a renewed certificate gets a new key.
                    ' The old key then drops out of present and is cleared in the stale pass
                    ' below.
                    Dim k As String = it.Scope + "|" + it.Field + "|" + r.ThumbprintSha1
                    present.Add(k)

                    Dim oldBand As Integer
                    ' The lock covers each dictionary access, not the whole sweep. A timer sweep
                    ' and RunSweepNow can overlap.
                    SyncLock _latchLock
                        ' A key with no latch entry reads as 99, so a cert found already inside a
                        ' warning band is raised, and one found healthy is not cleared.
                        If Not _latch.TryGetValue(k, oldBand) Then oldBand = 99
                    End SyncLock

                    ' Any change between bands 0 to 3 re-raises and logs again. Example: band 3 to
                    ' 2 to 1 gives three posts and three logs.
                    If newBand <= 3 AndAlso newBand <> oldBand Then
                        'Entered / moved into a warning band: raise (re-posts at
                        'the new severity) and write one warning log.
                        Dim what As String = If(r.Subject <> "", r.Subject, it.Path)
                        Dim exp As String = If(r.NotAfter <> "", r.NotAfter, "unknown date")
                        Dim ctx As String
                        If newBand = 0 Then
                            ctx = "The " + it.Field + " (" + what + ") has EXPIRED (" + exp + "). The TLS connection will fail until it is renewed."
                            OASLogs.LogSystemError(OASLogs.LogType.SystemIssue, True, "Certificate", it.Scope, "Expiry", 1, ctx, False, False, "")
                        Else
                            ctx = "The " + it.Field + " (" + what + ") expires in " + d.ToString() + " day(s) (" + exp + "). Renew it before it drops the connection."
                            OASLogs.LogSystemError(OASLogs.LogType.SystemIssue, False, "Certificate", it.Scope, "Expiry", 1, ctx, True, False, "")
                        End If
                        PostCertAlarm(k, newBand, ctx, True)
                        SyncLock _latchLock
                            _latch(k) = newBand
                        End SyncLock
                    ElseIf newBand = 4 Then
                        'Left the warning window (renewed): clear (no log).
                        If oldBand <= 3 Then
                            ' Clearing uses the old band, so the clear goes out at the same
                            ' severity as the raise.
                            PostCertAlarm(k, oldBand, "The " + it.Field + " (" + If(r.Subject <> "", r.Subject, it.Path) + ") is no longer within the expiry warning window.", False)
                        End If
                        SyncLock _latchLock
                            _latch.Remove(k)
                        End SyncLock
                    End If
                Catch
                End Try
            Next

            'Cert no longer configured: clear its alarm and forget it (no log).
            Dim gone As New List(Of KeyValuePair(Of String, Integer))()
            ' Stale entries are gathered under the lock, but alarms are posted after it is
            ' released. PostAlarm is therefore never called while _latchLock is held.
            SyncLock _latchLock
                Dim stale = _latch.Keys.Where(Function(k) Not present.Contains(k)).ToList()
                For Each kk In stale
                    gone.Add(New KeyValuePair(Of String, Integer)(kk, _latch(kk)))
                    _latch.Remove(kk)
                Next
            End SyncLock
            For Each pr In gone
                ' Keys are Scope|Field|thumbprint, so parts(0) is the scope and parts(1) is the
                ' field.
                Dim parts() As String = pr.Key.Split("|"c)
                Dim ws As String = If(parts.Length >= 1, parts(0), "")
                Dim wf As String = If(parts.Length >= 2, parts(1), "certificate")
                PostCertAlarm(pr.Key, pr.Value, "The " + wf + If(ws <> "", " (" + ws + ")", "") + " is no longer configured.", False)
            Next
        Catch ex As System.Exception
            ' Nothing may escape the thread-pool timer callback, so failures while logging are
            ' swallowed too.
            Try
                OASLogs.LogSystemError(OASLogs.LogType.SystemIssue, True, "Certificate", "Sweep", "Error", 1, "Certificate-expiry sweep failed: " + ex.Message, False, False, "")
            Catch
            End Try
        End Try
    End Sub

End Module
