Option Strict On
Option Explicit On

Namespace CalraRen

    ''' <summary>
    ''' Body of dbtrust/capture and dbtlstest: the database host, its provider (which decides how
    ''' the TLS handshake is reached) and the port, 0 for the provider's usual port.
    ''' </summary>
    Public Class DbTrustCaptureRequest
        Public Property host As String
        Public Property provider As String
        Public Property port As Integer
    End Class

End Namespace
