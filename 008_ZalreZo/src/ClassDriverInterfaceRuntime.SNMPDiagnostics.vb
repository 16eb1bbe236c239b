Imports System.Net.Mail
Imports System.Net.Sockets
Imports AutomatedSolutions.ASCommStd
Imports System.Text.Json

Partial Public Class ClassDriverInterfaceRuntime

    ' ── SNMP diagnostics helpers ───────────

    Friend Function GetSNMPTagDiagnostic(oid As String, dataType As ClassParameter.DataTypeTypes) As String
        ' Read the field once so the null check and the call use the same channel.
        Dim ch = m_SNMPChannel
        ' No channel yields an empty diagnostic rather than an error.
        If ch Is Nothing Then Return ""
        Return ch.GetTagDiagnostic(oid, dataType)
    End Function

    Private Shared Function SNMPSecretSentinel(value As String, isCommunity As Boolean) As String
        Dim v As String = If(value, "") '' Use if to avoid error if the value is null
        If v = "" Then Return ""
        '' Well-known community strings are shown verbatim – they carry no secret weight.
        '' Any other community or auth/priv password is fully redacted.
        If isCommunity Then Return If(v = "public" OrElse v = "private", v, "***")
        ' Non-community secrets show only whether they are under eight characters: a 5-character
        ' password becomes "*", a 12-character one "********".
        Return If(v.Length < 8, "*", "********")
    End Function

    Private Shared Function IsoBIXLobbyUrl(Text As String) As Boolean
        Dim parsed As Uri = Nothing
        If Not Uri.TryCreate(Text, UriKind.Absolute, parsed) Then Return False
        If parsed.Scheme <> Uri.UriSchemeHttp AndAlso parsed.Scheme <> Uri.UriSchemeHttps Then Return False
        ' Scheme alone isn't enough; an empty host is rejected.
        Return parsed.Host <> ""
    End Function

End Class
