' Serves the audit trail and its settings to REST callers after checking the session's user. The
' two read paths check the user against "GetOptions" and return either the trail as raw JSON or a
' copy of the current AuditOptions values. The write path checks against "SetOptions" and
' validates retention. It then snapshots the options, applies each supplied field through
' ApplyField, saves, and emits one change notice carrying a summary of the differences. Finally it
' reuses GetAuditTrailOptions to echo the resulting state.
Option Strict On
Option Explicit On

Imports System.Text
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
''' <summary>
''' REST controller helpers for the Audit Trail (the trail itself + its policy).
'''  GET /auditevents       — return current buffer + rotated file, optionally filtered
'''  GET /auditevents/options — return current AuditOptions
'''  PUT /auditevents/options — replace AuditOptions (same semantics as the downstream
'''                              OpSvcAuditTrailOptionsSet from a configapp client)
''' </summary>
Friend Class AuditTrailControllerCore

    ''' <summary>GET /auditevents[?maxEntries=N&amp;fromUtcTicks=T&amp;toUtcTicks=T]</summary>
    Friend Shared Function GetAuditTrail(session As WebRESTSession,
                                          maxEntries As Integer,
                                          fromUtcTicks As Long,
                                          toUtcTicks As Long) As IActionResult

        Dim FailureReason As String = ""
        If OASUsers.ValidUserID(session.Username, session.CryptPassword, "GetOptions", FailureReason, False) = False Then
            Return New UnauthorizedResult()
        End If

        ' Out-of-range values fall back to 1000 rather than being rejected: 0 or 250000 becomes
        ' 1000, 5000 passes through unchanged, and 100000 is the largest value accepted.
        If maxEntries <= 0 OrElse maxEntries > 100000 Then maxEntries = 1000
        ' Negative tick bounds are clamped to zero, and BuildJsonForViewer decides what a zero
        ' bound means for the range filter.
        If fromUtcTicks < 0 Then fromUtcTicks = 0
        If toUtcTicks < 0 Then toUtcTicks = 0

        ' Trail contents are already JSON - hand back as the raw payload.
        Dim Payload = AuditTrail.BuildJsonForViewer(maxEntries, fromUtcTicks, toUtcTicks)
        ' ContentResult sends the string as it is, so the JSON already produced is not serialized
        ' a second time into a quoted string.
        Return New ContentResult With {
            .Content = Payload,
            .ContentType = "application/json",
            .StatusCode = 200
        }

    End Function

    ''' <summary>GET /auditevents/options</summary>
    Friend Shared Function GetAuditTrailOptions(session As WebRESTSession) As IActionResult
        Dim FailureReason As String = ""
        If OASUsers.ValidUserID(session.Username, session.CryptPassword, "GetOptions", FailureReason, False) = False Then
            Return New UnauthorizedResult()
        End If

        ' A fresh AuditTrailOptions is filled from each AuditOptions field, so the response holds
        ' the values as they stand at the moment of the call.
        Return New OkObjectResult(New AuditTrailOptions With {
            .Enabled = AuditOptions.Enabled,
            .TimestampUseUtc = AuditOptions.TimestampUseUtc,
            .RetentionDays = AuditOptions.RetentionDays,
            .AuditConfigCrud = AuditOptions.AuditConfigCrud,
            .AuditSaveLoad = AuditOptions.AuditSaveLoad,
            .AuditCsvImport = AuditOptions.AuditCsvImport,
            .AuditCsvExport = AuditOptions.AuditCsvExport,
            .AuditTagValueWrites = AuditOptions.AuditTagValueWrites,
            .AuditEngineLifecycle = AuditOptions.AuditEngineLifecycle
        })
    End Function

    ''' <summary>PUT /auditevents/options. Mirrors the downstream OpSvcAuditTrailOptionsSet:
    ''' validates retention range, emits AuditOptionsChanged with a changed-fields summary
    ''' after applying the patch and saving.</summary>
    Friend Shared Function PutAuditTrailOptions(session As WebRESTSession, body As AuditTrailOptions) As IActionResult
        ' The body check runs before authorization, so a missing body gives 400 even when the user
        ' would be refused.
        If body Is Nothing Then
            Return New BadRequestObjectResult("Body required.")
        End If

        Dim FailureReason As String = ""
        If OASUsers.ValidUserID(session.Username, session.CryptPassword, "SetOptions", FailureReason, False) = False Then
            Return New UnauthorizedResult()
        End If

        ' Range check retention
        If body.RetentionDays IsNot Nothing Then
            Dim RequestedDays As Integer = body.RetentionDays.Value
            ' Only a supplied RetentionDays is checked, and -1 or 366 returns 400 before any field
            ' is applied, so a rejected request changes no option.
            If RequestedDays < 0 OrElse RequestedDays > 365 Then
                Return New BadRequestObjectResult("RetentionDays must be 0..365 (0 = keep indefinitely).")
            End If
        End If

        ' Snapshot before + apply + compute changed-fields summary
        ' (one AuditOptionsChanged per options change)
        Dim Before = AuditOptions.Snapshot()
        ' Collects one "name: old → new" entry per changed field, with entries joined by "; ".
        Dim Summary As New StringBuilder()
        ' Fields left null in the body are skipped, so the PUT acts as a partial patch; the order
        ' of these calls fixes the order of the summary entries.
        ApplyField("Enabled", body.Enabled, Before, Summary)
        ApplyField("TimestampUseUtc", body.TimestampUseUtc, Before, Summary)
        ApplyField("RetentionDays", body.RetentionDays, Before, Summary)
        ApplyField("AuditConfigCrud", body.AuditConfigCrud, Before, Summary)
        ApplyField("AuditSaveLoad", body.AuditSaveLoad, Before, Summary)
        ApplyField("AuditCsvImport", body.AuditCsvImport, Before, Summary)
        ApplyField("AuditCsvExport", body.AuditCsvExport, Before, Summary)
        ApplyField("AuditTagValueWrites", body.AuditTagValueWrites, Before, Summary)
        ApplyField("AuditEngineLifecycle", body.AuditEngineLifecycle, Before, Summary)

        ' Saving and the change notice happen even when no field differed, in which case the
        ' summary passed on is an empty string.
        AuditOptions.Save()
        OASConfig.EmitAuditOptionsChanged(session.Username, Summary.ToString())

        ' Echo current state for the client
        Return GetAuditTrailOptions(session)
    End Function

    ''' <summary>
    ''' T is limited to value types so that Nullable(Of T) can express "not supplied", and both old
    ''' and new values are compared as boxed objects.
    ''' </summary>
    Private Shared Sub ApplyField(Of T As Structure)(name As String, newVal As Nullable(Of T),
                                                      before As Dictionary(Of String, Object),
                                                      summary As StringBuilder)
        If newVal Is Nothing Then Return
        Dim beforeVal As Object = Nothing
        ' A name missing from the snapshot leaves beforeVal as Nothing, which the summary shows as
        ' "NULL".
        before.TryGetValue(name, beforeVal)
        Dim fieldVal As Object = newVal.Value
        ' The value is applied as text whether or not it changed, so parsing it back to the
        ' field's type is left to ApplyOne.
        AuditOptions.ApplyOne(name, fieldVal.ToString())
        ' Object.Equals on boxed values matches only when type and value both agree; RetentionDays
        ' going from 30 to 90 appends "RetentionDays: 30 → 90", while 30 to 30 appends nothing.
        If Not Object.Equals(beforeVal, fieldVal) Then
            If summary.Length > 0 Then summary.Append("; ")
            summary.Append(name & ": " & If(beforeVal Is Nothing, "NULL", beforeVal.ToString()) & " → " & fieldVal.ToString())
        End If
    End Sub

End Class
End Namespace
