' Holds a session and a configuration string, with a completion source that reports a Boolean
' result.
Namespace CalraRen.UIEngine

Public Class ConfigUpdater

    Public Property _session As WebRESTSession

    Public Property _configString As String

    Public Property CompletionSource As New TaskCompletionSource(Of Boolean)()
End Class

End Namespace
