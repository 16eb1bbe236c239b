' Endpoint handlers for the in-place configuration editor, plus helpers that check tag references.
' ValidateProposed pairs parallel name and value arrays into a lookup, picks a validator by
' req.type, and reshapes the validator's string rows into findings. GetRecentChanges filters
' recent audit entries down to one target name. The tag helpers strip a bracketed suffix from a
' reference and then match it, or the part before its last dot, against a set of known tag names.
' AddTagRefFindings uses them to turn blank or unresolved references into error findings.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
    Partial Public Class ConfigControllerCore

#Region "In-Place Editor Endpoints"

        Public Shared Function ValidateProposed(session As WebRESTSession, req As ValidateConfigRequest) As IActionResult
            If session.Username = "" Then Return New UnauthorizedResult
            Dim out As New List(Of Object)
            Try
                If req IsNot Nothing Then
                    ' Names match case-insensitively, and a later duplicate overwrites an earlier
                    ' one, so "Host" followed by "host" keeps only the second value.
                    Dim cp As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    Dim pn = req.propertyNames, vs = req.values
                    If pn IsNot Nothing AndAlso vs IsNot Nothing Then
                        ' Only the overlapping part of the arrays is used; with 3 names and 2
                        ' values, the third name is ignored.
                        For i As Integer = 0 To Math.Min(pn.Length, vs.Length) - 1
                            If Not String.IsNullOrEmpty(pn(i)) Then cp(pn(i)) = If(vs(i), "")
                        Next
                    End If
                    ' Missing names and null values both come back as "", so validators never
                    ' receive Nothing.
                    Dim GP As Func(Of String, String) =
                        Function(name As String) As String
                            If cp.ContainsKey(name) Then Return If(cp(name), "") Else Return ""
                        End Function
                    Dim rows As List(Of String()) = Nothing
                    Select Case If(req.type, "")
                        ' Drivers combine two validator results into one row list.
                        Case "Drivers" : rows = ClassDriverInterfaceRuntime.ValidateConnectionProps(GP)
                                         rows.AddRange(ClassDriverInterfaceRuntime.ValidateAzureProps(GP))
                        Case "Data Logging", "Alarm Logging" : rows = ConfigValidators.ValidateDBLoggingProps(GP)
                        Case "Alarm Notification" : rows = ConfigValidators.ValidateAlarmNotificationProps(GP)
                        Case "Recipe", "Recipes" : rows = ConfigValidators.ValidateRecipeProps(GP)
                        Case "Tags" : rows = ConfigValidators.ValidateTagsProps(GP)
                        Case "UDP Broadcast" : rows = ConfigValidators.ValidateUDPBroadcastProps(GP)
                        Case "Options" : rows = ConfigValidators.ValidateOptionsProps(GP)
                        Case "Alarm And Event OPC Servers" : rows = ConfigValidators.ValidateAEOPCProps(GP)
                    End Select
                    ' handled is True only when a recognized type produced a non-null row list; an
                    ' unknown type returns handled False with no findings.
                    Dim pass As Boolean = (rows IsNot Nothing)
                    If rows IsNot Nothing Then
                        For Each r In rows
                            ' Rows with fewer than 2 elements are dropped; the third element, the
                            ' field, is optional.
                            If r IsNot Nothing AndAlso r.Length >= 2 Then
                                out.Add(New With {.severity = r(0), .detail = r(1), .field = If(r.Length >= 3, r(2), "")})
                            End If
                        Next
                    End If
                    Return New OkObjectResult(New With {.handled = pass, .findings = out})
                End If
            Catch
            End Try
            ' Reached when req is Nothing or an exception was swallowed; any findings collected
            ' before the failure are still returned.
            Return New OkObjectResult(New With {.handled = False, .findings = out})
        End Function

        Public Shared Function GetRecentChanges(session As WebRESTSession, target As String, sinceHours As Integer) As IActionResult
            If session.Username = "" Then Return New UnauthorizedResult
            Dim out As New List(Of Object)
            Dim ae As Boolean = AuditOptions.Enabled
            Try
                If ae AndAlso Not String.IsNullOrWhiteSpace(target) Then
                    ' Values of 0 or less, or above 8760 (one year), fall back to 168 hours, so
                    ' sinceHours = 0 looks back one week.
                    If sinceHours <= 0 OrElse sinceHours > (24 * 365) Then sinceHours = 24 * 7
                    Dim sinceTicks As Long = DateTime.UtcNow.AddHours(-sinceHours).Ticks
                    Dim entries = AuditTrail.GetRecentEntries(sinceTicks, 3000)
                    For Each ae2 In entries
                        ' Returns at most 8 matching entries, in the order GetRecentEntries yields
                        ' them.
                        If out.Count >= 8 Then Exit For
                        If String.Equals(If(ae2.TargetName, ""), target, StringComparison.OrdinalIgnoreCase) Then
                            out.Add(New With {.whenUtcTicks = ae2.TimestampUtcTicks, .user = ae2.User, .operation = ae2.Operation.ToString(),
                                              .targetType = ae2.TargetType, .targetName = ae2.TargetName, .description = ae2.Description,
                                              .before = ae2.BeforeValue, .after = ae2.AfterValue})
                        End If
                    Next
                End If
            Catch
                Return New StatusCodeResult(500)
            End Try
            ' When auditing is off or target is blank, the response reports auditEnabled with an
            ' empty change list.
            Return New OkObjectResult(New With {.auditEnabled = ae, .changes = out})
        End Function

        ''' <summary>
        ''' Each ref is a label and a value. A blank value is reported as an unchosen tag; otherwise
        ''' the bracket-stripped value must resolve against existing. Exceptions are swallowed, so
        ''' findings added before a failure remain.
        ''' </summary>
        Private Shared Sub AddTagRefFindings(findings As List(Of Object), existing As HashSet(Of String), refs As List(Of String()), area As String, item As String, route As String, Optional enabled As Boolean = True)
            Try
                If refs Is Nothing Then Exit Sub
                For Each t In refs
                    If t Is Nothing OrElse t.Length < 2 Then Continue For
                    Dim label As String = t(0), v As String = If(t(1), "").Trim()
                    If v = "" Then
                        findings.Add(New With {.severity = "error", .area = area, .item = item, .detail = "The " & label & " is set to use a tag, but no tag is chosen.", .route = route, .enabled = enabled}) : Continue For
                    End If
                    Dim base = NormalizeTagRef(v)
                    If Not TagRefResolves(base, existing) Then
                        findings.Add(New With {.severity = "error", .area = area, .item = item, .detail = "The " & label & " references tag """ & base & """, which is not in the configuration (tag names are case-sensitive).", .route = route, .enabled = enabled})
                    End If
                Next
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Maps an integer column type code to a word used in messages; unlisted codes yield
        ''' "that".
        ''' </summary>
        Private Shared Function ColumnTypeLabel(t As Integer) As String
            Select Case t
                Case 0, 5 : Return "floating-point"
                Case 2, 6, 7, 8 : Return "whole-number"
                Case 4 : Return "date/time"
                Case 12 : Return "GUID"
                Case Else : Return "that"
            End Select
        End Function


        Private Shared Function NormalizeTagRef(r As String) As String
            If String.IsNullOrEmpty(r) Then Return ""
            ' Cuts at the first '[' only when it is not the first character: "Pump1[3]" becomes
            ' "Pump1", while "[x]" is returned unchanged.
            Dim idx As Integer = r.IndexOf("["c)
            If idx > 0 Then Return r.Substring(0, idx)
            Return r
        End Function

        Private Shared Function TagPathOf(r As String) As String
            Dim s As String = NormalizeTagRef(r)
            ' The length 6 is that of ".Value", so "Tank.Value[2]" becomes "Tank.Value" and then
            ' "Tank".
            If s.EndsWith(".Value", StringComparison.Ordinal) Then s = s.Substring(0, s.Length - 6)
            Return s
        End Function

        Private Shared Function TagRefResolves(baseRef As String, existing As HashSet(Of String)) As Boolean
            ' References starting with "\\" or "RemoteSCADAHosting" are accepted without any
            ' lookup.
            If baseRef.StartsWith("\\") OrElse baseRef.StartsWith("RemoteSCADAHosting") Then Return True
            If existing.Contains(baseRef) Then Return True
            ' Only one level is stripped: "Tank.Level" resolves when "Tank" exists, but "A.B.C"
            ' tries only "A.B".
            Dim dot As Integer = baseRef.LastIndexOf("."c)
            If dot > 0 Then Return existing.Contains(baseRef.Substring(0, dot))
            Return False
        End Function

        ''' <summary>
        ''' Mirrors the matching in TagRefResolves without the remote-prefix shortcut: true if any
        ''' reference's base, or its part before the last dot, equals tag.
        ''' </summary>
        Private Shared Function TagReferenced(refs As IEnumerable(Of String), tag As String) As Boolean
            If refs Is Nothing Then Return False
            For Each r As String In refs
                Dim baseRef As String = NormalizeTagRef(r)
                If baseRef = tag Then Return True
                Dim dot As Integer = baseRef.LastIndexOf("."c)
                If dot > 0 AndAlso baseRef.Substring(0, dot) = tag Then Return True
            Next
            Return False
        End Function

#End Region


    End Class
End Namespace
