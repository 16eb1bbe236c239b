' Plain property-only classes that carry the inputs and outcomes of certificate work: format
' conversion, CSR creation, self-signed certificate creation, host name lookup, adding and
' removing client trust, broker trust, TLS probing and database trust import. No class validates
' or fills in its values, except that CertProbeResult starts with an empty issues list. Each
' result pairs an ok flag and a message with its own payload fields.
Option Strict On
Option Explicit On

Namespace CalraRen

    ''' <summary>
    ''' Carries certificate and key material as text (PEM strings and base64 PFX) rather than as
    ''' certificate objects.
    ''' </summary>
    Public Class CertConvertResult
        Public Property ok As Boolean
        Public Property target As String
        Public Property certPem As String
        Public Property keyPem As String
        Public Property pfxBase64 As String
        Public Property hadPrivateKey As Boolean
        Public Property filename As String
        Public Property message As String
    End Class

    Public Class CertCsrRequest
        Public Property commonName As String
        Public Property organization As String
        Public Property orgUnit As String
        Public Property locality As String
        Public Property state As String
        Public Property country As String
        ''' <summary>
        ''' Left as Nothing unless the caller sets it, so readers must handle a missing SAN list.
        ''' </summary>
        Public Property sans As String()
        ''' <summary>
        ''' Defaults to 0 when unset, and no range is enforced here.
        ''' </summary>
        Public Property keySize As Integer
    End Class

    Public Class CertCsrResult
        Public Property ok As Boolean
        Public Property csrPem As String
        Public Property keyPem As String
        Public Property filename As String
        Public Property message As String
    End Class

    Public Class CertSelfSignRequest
        Public Property commonName As String
        Public Property sans As String()
        Public Property kind As String
        Public Property basename As String
        Public Property keySize As Integer
        ''' <summary>
        ''' Also defaults to 0 when unset, with no check that it is positive.
        ''' </summary>
        Public Property validityYears As Integer
    End Class

    Public Class CertSelfSignResult
        Public Property ok As Boolean
        Public Property pfxPath As String
        ''' <summary>
        ''' Holds the PFX password as plain text in the result object.
        ''' </summary>
        Public Property pfxPassword As String
        Public Property publicCertPath As String
        Public Property publicCertPem As String
        Public Property subject As String
        Public Property sans As String()
        ''' <summary>
        ''' Validity dates are stored as strings, not Date values, so their format is whatever the
        ''' code that fills them writes.
        ''' </summary>
        Public Property notBefore As String
        Public Property notAfter As String
        Public Property thumbprint As String
        Public Property sha256 As String
        Public Property keySize As Integer
        Public Property message As String
    End Class

    Public Class CertHostNamesResult
        Public Property names As String()
        Public Property ips As String()
    End Class

    Public Class CertTrustClientRequest
        Public Property name As String
        Public Property pem As String
    End Class

    Public Class CertTrustClientResult
        Public Property ok As Boolean
        Public Property path As String
        Public Property trustedCount As Integer
        Public Property requiresRestart As Boolean
        Public Property message As String
    End Class

    Public Class CertTrustBrokerResult
        Public Property ok As Boolean
        Public Property filePath As String
        Public Property subject As String
        Public Property issuer As String
        Public Property notAfter As String
        Public Property selfSigned As Boolean
        Public Property message As String
    End Class

    Public Class CertProbeResult
        Public Property ok As Boolean
        Public Property host As String
        Public Property port As Integer
        Public Property serverName As String
        Public Property connected As Boolean
        Public Property tlsCompleted As Boolean
        Public Property tlsProtocol As String
        Public Property cipher As String
        Public Property trustedByThisMachine As Boolean
        Public Property nameMatches As Boolean
        ''' <summary>
        ''' Chain status is kept as text entries and stays Nothing until assigned.
        ''' </summary>
        Public Property chainStatus As String()
        Public Property issues As List(Of String)
        Public Property report As CertReport
        Public Property certPem As String
        Public Property message As String

        ''' <summary>
        ''' Creating issues here lets callers Add entries without a null check, while report,
        ''' chainStatus and the other reference properties remain Nothing until set.
        ''' </summary>
        Public Sub New()
            issues = New List(Of String)()
        End Sub
    End Class

    Public Class CertUntrustClientRequest
        Public Property id As String
    End Class

    Public Class CertUntrustClientResult
        Public Property ok As Boolean
        ''' <summary>
        ''' Reports how many trusted entries remain after the removal, alongside emptied.
        ''' </summary>
        Public Property trustedCount As Integer
        Public Property emptied As Boolean
        Public Property message As String
    End Class

    Public Class DbTrustImportRequest
        Public Property host As String
        Public Property pem As String
    End Class

End Namespace
