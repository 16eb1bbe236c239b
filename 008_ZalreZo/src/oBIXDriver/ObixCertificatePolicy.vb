Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Namespace oBIXDriver

    ' The validation policy a client plugs into its connection's handshake:
    ' a certificate is trusted when it is byte identical to the configured
    ' server certificate, or when it chains to that one certificate.
    Friend NotInheritable Class ObixCertificatePolicy

        ' Friend Constructors ***************************************************

        Friend Sub New(settings As ObixSessionSettings, log As ObixSessionLog)

            m_Settings = settings
            m_Log = log

        End Sub

        ' Friend Properties *****************************************************

        ' The reason the last handshake was refused - empty when none was
        ' refused since the last clearing.
        Friend ReadOnly Property LastRefusal As String
            Get
                ' Volatile reads and writes publish a refusal made on a handshake thread without
                ' taking m_Lock.
                Return Volatile.Read(m_LastRefusal)
            End Get
        End Property

        ' Friend Subroutines ****************************************************

        ' Empties the last refusal.
        Friend Sub ClearRefusal()

            Volatile.Write(m_LastRefusal, "")

        End Sub 'ClearRefusal

        ' Validates a handshake - accepted, or refused telling why.
        Friend Function Validate(certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean

            ' When no error was found, all is as it should be.
            If errors = SslPolicyErrors.None Then Return True

            ' When no certificate came over the air, the handshake is refused.
            If certificate Is Nothing OrElse (errors And SslPolicyErrors.RemoteCertificateNotAvailable) <> 0 Then
                ' Refused even when AllowInvalidCertificate is on: with no certificate there is
                ' nothing to compare or warn about.
                Volatile.Write(m_LastRefusal, "the server sent no certificate")

                Return False
            End If

            Dim given As X509Certificate2 = TryCast(certificate, X509Certificate2)

            ' A plain X509Certificate is turned into an X509Certificate2 so RawData, Subject and
            ' Thumbprint can be used.
            If given Is Nothing Then given = New X509Certificate2(certificate)

            ' When this is the certificate we expect, or one that chains to
            ' it, the handshake is accepted.
            Dim trusted As X509Certificate2 = TrustedCertificate()

            ' Without a configured or loadable certificate, every error falls through to the
            ' AllowInvalidCertificate check.
            If trusted IsNot Nothing AndAlso IsTrusted(given, chain, errors, trusted) Then Return True

            ' When invalid certificates are allowed, a mismatched or
            ' unverifiable certificate is a handshake warned about and
            ' accepted; else it is a handshake refused.
            If m_Settings.AllowInvalidCertificate Then
                Dim firstSeen As Boolean

                SyncLock m_Lock
                    ' Add returns False for a thumbprint already seen, so each certificate is
                    ' warned about once per policy. The set is never emptied.
                    firstSeen = m_Warned.Add(given.Thumbprint)
                End SyncLock

                If firstSeen Then
                    ' Written through the error log so the warning appears whether tracing is on
                    ' or not.
                    m_Log.Error("oBIX driver interface " & m_Settings.InterfaceName & ": warning, the server certificate " & Describe(given) & " is not trusted (" & errors.ToString() & ") and was accepted because AllowInvalidCertificate is on.")
                End If

                Return True
            End If

            ' Only refusals write this. An acceptance leaves an older reason in place until
            ' ClearRefusal.
            Volatile.Write(m_LastRefusal, "the server certificate " & Describe(given) & " was refused (" & errors.ToString() & ")")

            Return False
        End Function

        ' Fields ************************************************************************************************************************

        Private ReadOnly m_Settings As ObixSessionSettings
        Private ReadOnly m_Log As ObixSessionLog
        Private ReadOnly m_Lock As New Object
        Private ReadOnly m_Warned As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private m_TrustedLoaded As Boolean
        Private m_Trusted As X509Certificate2
        Private m_LastRefusal As String = ""

        ' Private Shared Functions **********************************************

        Private Shared Function IsTrusted(leaf As X509Certificate2, chain As X509Chain, errors As SslPolicyErrors, trusted As X509Certificate2) As Boolean

            ' The server is sending exactly the certificate we expect.
            If leaf.RawData.SequenceEqual(trusted.RawData) Then Return True

            ' A certificate not carrying the server's name is refused.
            If (errors And SslPolicyErrors.RemoteCertificateNameMismatch) <> 0 Then Return False

            ' Build a chain that uses the configured certificate as its only
            ' root, without a revocation check.
            Using candidate As New X509Chain

                ' CustomRootTrust ignores the machine's root stores. Only the configured
                ' certificate can anchor the chain.
                candidate.ChainPolicy.TrustMode = X509ChainTrustMode.CustomRootTrust

                candidate.ChainPolicy.CustomTrustStore.Add(trusted)

                ' No revocation lookup is made, so a private root without revocation data still
                ' builds.
                candidate.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck

                ' The intermediate certificates the server presented are
                ' offered to the chain builder.
                If chain IsNot Nothing Then

                    For Each element In chain.ChainElements

                        ' These are only candidates for the builder. The chain must still end at
                        ' the configured root.
                        candidate.ChainPolicy.ExtraStore.Add(element.Certificate)

                    Next

                End If

                ' Name mismatches were refused above, so here only the chain to the configured
                ' root decides.
                Return candidate.Build(leaf)

            End Using

        End Function 'IsTrusted

        Private Shared Function Describe(certificate As X509Certificate2) As String

            Return certificate.Subject & " (thumbprint " & certificate.Thumbprint & ")"

        End Function 'Describe

        ' Private Functions *****************************************************

        ' The configured server certificate, as a certificate - loaded once
        ' and remembered.
        Private Function TrustedCertificate() As X509Certificate2

            ' Concurrent handshakes share one load and see the same certificate.
            SyncLock m_Lock

                If Not m_TrustedLoaded Then

                    ' Set before loading, so an unreadable file is tried and logged once. Later
                    ' calls return Nothing until a new policy is made.
                    m_TrustedLoaded = True

                    Dim path As String = m_Settings.ServerCertificateFilePath

                    If Not String.IsNullOrWhiteSpace(path) Then

                        Try
                            m_Trusted = New X509Certificate2(path)
                        Catch firstEx As Exception
                            m_Log.Error("oBIX driver interface " & m_Settings.InterfaceName & ": the server certificate file " & path & " could not be read, " & firstEx.Message)
                        End Try

                    End If

                End If

                Return m_Trusted

            End SyncLock

        End Function

    End Class

End Namespace
