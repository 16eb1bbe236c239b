' Holds the data for a certificate inspection. CertInspectSpec carries one run's inputs, and
' CertReport collects the measured certificate properties with a list of CertFinding entries, one
' for each problem. The properties ending in Name expose enum values as their names.
Imports System.Collections.Generic

''' <summary>One structured inspect finding.</summary>
Public NotInheritable Class CertFinding
    Public Property Code As CertFindingCode
    Public Property CodeName As String = ""
    Public Property Severity As CertSeverity
    Public Property What As String = ""
    Public Property FirstFix As String = ""
    Public Property Detail As String = ""
    ''' <summary>
    ''' Computed from Severity on each read, so it never goes stale.
    ''' </summary>
    Public ReadOnly Property SeverityName As String
        Get
            Return Severity.ToString()
        End Get
    End Property
End Class

''' <summary>One inspect run's parameters.</summary>
Public NotInheritable Class CertInspectSpec
    Public Property SourceKind As CertSourceKind
    Public Property CertPath As String = ""
    Public Property CertInline As String = ""
    Public Property KeyPath As String = ""
    Public Property KeyInline As String = ""
    Public Property Password As String = ""
    Public Property Thumbprint As String = ""
    ''' <summary>
    ''' Defaults to True, like CheckChain below, so a spec created without settings selects the
    ''' machine store, checks the chain and uses a 30-day expiry warning window.
    ''' </summary>
    Public Property StoreLocationMachine As Boolean = True
    Public Property ExpectedRole As CertExpectedRole = CertExpectedRole.Unknown
    Public Property ExpectedHost As String = ""
    Public Property CheckChain As Boolean = True
    Public Property ExpiryWarnDays As Integer = 30
End Class

''' <summary>
''' Result of one inspection. Ok and Present start False, RoleOk starts True and ChainStatus starts
''' Unknown, so each keeps that value unless it is set.
''' </summary>
Public NotInheritable Class CertReport
    Public Property Ok As Boolean
    Public Property Present As Boolean
    Public Property Subject As String = ""
    Public Property Issuer As String = ""
    Public Property ThumbprintSha1 As String = ""
    Public Property Sha256 As String = ""
    Public Property NotBefore As String = ""
    Public Property NotAfter As String = ""
    Public Property Expired As Boolean
    Public Property NotYetValid As Boolean
    Public Property DaysUntilExpiry As Integer
    Public Property SelfSigned As Boolean
    Public Property KeyPresent As Boolean
    Public Property KeyMatches As Boolean
    Public Property PasswordStatus As CertPasswordStatus = CertPasswordStatus.NA
    Public Property Sans As New List(Of String)
    ''' <summary>
    ''' Nullable, leaving a third state, Nothing, apart from True and False until a value is
    ''' assigned.
    ''' </summary>
    Public Property SanCoversHost As Boolean?
    Public Property EkuOids As New List(Of String)
    Public Property HasServerAuth As Boolean
    Public Property HasClientAuth As Boolean
    Public Property SigAlg As String = ""
    Public Property KeyAlg As String = ""
    Public Property KeySize As Integer
    Public Property ChainStatus As CertChainStatus = CertChainStatus.Unknown
    Public Property ChainElements As New List(Of String)
    Public Property WeakAlgo As Boolean
    Public Property RoleOk As Boolean = True
    ''' <summary>
    ''' Each report gets its own list here and in the other list properties, so they start empty
    ''' rather than Nothing.
    ''' </summary>
    Public Property Findings As New List(Of CertFinding)
    Public ReadOnly Property PasswordStatusName As String
        Get
            Return PasswordStatus.ToString()
        End Get
    End Property
    Public ReadOnly Property ChainStatusName As String
        Get
            Return ChainStatus.ToString()
        End Get
    End Property
End Class
