Option Strict On
Option Explicit On

Namespace CalraRen

    ''' <summary>
    ''' Body of cert/trustbroker: the broker's host and port, the name sent as SNI (the host when
    ''' blank) and the driver whose pinned certificate file (mqtt-trusted/&lt;driverName&gt;.pem) is written.
    ''' </summary>
    Public Class CertTrustBrokerRequest
        Public Property host As String
        Public Property port As Integer
        Public Property serverName As String
        Public Property driverName As String
    End Class

End Namespace
