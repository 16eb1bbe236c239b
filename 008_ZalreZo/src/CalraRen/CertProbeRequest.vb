Option Strict On
Option Explicit On

Namespace CalraRen

    ''' <summary>
    ''' Body of cert/probe: the host and port to reach, the name sent as SNI (the host when
    ''' blank) and the time budget in milliseconds (0 or above 20000 gives 7000).
    ''' </summary>
    Public Class CertProbeRequest
        Public Property host As String
        Public Property port As Integer
        Public Property serverName As String
        Public Property timeoutMs As Integer
    End Class

End Namespace
