' Maps each driver type to the DriverSettings keys that hold its certificates, building a list of
' CertFieldSpec records. Each record names the path key, the companion password or private-key
' key, the role the certificate must play, a display label, and whether it belongs to the failover
' connection. Callers can iterate the list instead of hard-coding field names for each driver.
Imports System.Collections.Generic

''' <summary>
''' Knows, per <see cref="DriverTypes"/>, which <c>DriverSettings</c> fields carry certificates
''' (and what sits next to them): a Path field, a Password field, whether the password is
''' PFX-only, and the certificate ROLE each field is configured as.
''' </summary>
Friend Module CertFieldCatalog

    ''' <summary>
    ''' Describes one certificate field. Keys are DriverSettings field names, and an empty PwdKey or
    ''' KeyPathKey means the field has no such companion.
    ''' </summary>
    Friend Structure CertFieldSpec
        Public PathKey As String
        Public PwdKey As String
        ''' <summary>
        ''' True when the path points to a PFX bundle whose password is read from PwdKey. The
        ''' PEM-style entries are False and leave PwdKey empty.
        ''' </summary>
        Public IsPfx As Boolean
        Public Role As CertExpectedRole
        Public Label As String
        Public RequiresSsl As Boolean
        ''' <summary>
        ''' True for entries read from the Failover_-prefixed fields of the failover connection.
        ''' </summary>
        Public IsFailover As Boolean
        ''' <summary>
        ''' Set only on the PEM client-certificate entries, naming the field that holds their
        ''' separate private key file.
        ''' </summary>
        Public KeyPathKey As String

        ''' <summary>
        ''' keyPathKey is optional, so the PFX, CA and database entries can omit it and keep an
        ''' empty string.
        ''' </summary>
        Public Sub New(pathKey As String, pwdKey As String, isPfx As Boolean,
                       role As CertExpectedRole, label As String, requiresSsl As Boolean, isFailover As Boolean,
                       Optional keyPathKey As String = "")
            Me.PathKey = pathKey : Me.PwdKey = pwdKey : Me.IsPfx = isPfx : Me.Role = role
            Me.Label = label : Me.RequiresSsl = requiresSsl : Me.IsFailover = isFailover
            Me.KeyPathKey = keyPathKey
        End Sub
    End Structure

    ''' <summary>The <c>DriverSettings</c> cert fields used by the Driver (incl. its failover pair) on the given driver type.</summary>
    Friend Function DriverCertFields(drv As DriverTypes) As List(Of CertFieldSpec)
        ' A new list is built on each call, so a caller may change the result without affecting
        ' later calls.
        Dim o As New List(Of CertFieldSpec)
        Select Case drv
            ' Eight entries. The primary and failover connections each get a client certificate,
            ' as PFX or as PEM plus key, and a broker/CA anchor, as PEM or PFX. Each PFX/PEM pair
            ' shares a label, so Label alone does not identify a field.
            Case DriverTypes.MQTT, DriverTypes.SparkplugB
                o.Add(New CertFieldSpec("PFXCertificateFilePath", "PFXCertificatePassword", True, CertExpectedRole.OwnClientIdentity, "Client certificate", True, False))
                o.Add(New CertFieldCatalog.CertFieldSpec("CertificateFilePath", "", False, CertExpectedRole.OwnClientIdentity, "Client certificate", True, False, "PrivateKeyFilePath"))
                o.Add(New CertFieldSpec("ServerCertificateFilePath", "", False, CertExpectedRole.PeerCaAnchor, "Broker / CA certificate", True, False))
                o.Add(New CertFieldSpec("ServerPFXCertificateFilePath", "ServerPFXCertificatePassword", True, CertExpectedRole.PeerCaAnchor, "Broker / CA certificate", True, False))
                o.Add(New CertFieldSpec("Failover_PFXCertificateFilePath", "Failover_PFXCertificatePassword", True, CertExpectedRole.OwnClientIdentity, "Failover client certificate", True, True))
                o.Add(New CertFieldCatalog.CertFieldSpec("Failover_CertificateFilePath", "", False, CertExpectedRole.OwnClientIdentity, "Failover client certificate", True, True, "Failover_PrivateKeyFilePath"))
                o.Add(New CertFieldSpec("Failover_ServerCertificateFilePath", "", False, CertExpectedRole.PeerCaAnchor, "Failover broker / CA certificate", True, True))
                o.Add(New CertFieldSpec("Failover_ServerPFXCertificateFilePath", "Failover_ServerPFXCertificatePassword", True, CertExpectedRole.PeerCaAnchor, "Failover broker / CA certificate", True, True))
            ' Same eight-field layout as MQTT with AWS labels, but RequiresSsl is False on every
            ' entry.
            Case DriverTypes.AWSIoTGateway
                o.Add(New CertFieldSpec("PFXCertificateFilePath", "PFXCertificatePassword", True, CertExpectedRole.OwnClientIdentity, "Device certificate", False, False))
                o.Add(New CertFieldCatalog.CertFieldSpec("CertificateFilePath", "", False, CertExpectedRole.OwnClientIdentity, "Device certificate", False, False, "PrivateKeyFilePath"))
                o.Add(New CertFieldSpec("ServerCertificateFilePath", "", False, CertExpectedRole.PeerCaAnchor, "Amazon Root CA certificate", False, False))
                o.Add(New CertFieldSpec("ServerPFXCertificateFilePath", "ServerPFXCertificatePassword", True, CertExpectedRole.PeerCaAnchor, "Amazon Root CA certificate", False, False))
                o.Add(New CertFieldSpec("Failover_PFXCertificateFilePath", "Failover_PFXCertificatePassword", True, CertExpectedRole.OwnClientIdentity, "Failover device certificate", False, True))
                o.Add(New CertFieldCatalog.CertFieldSpec("Failover_CertificateFilePath", "", False, CertExpectedRole.OwnClientIdentity, "Failover device certificate", False, True, "Failover_PrivateKeyFilePath"))
                o.Add(New CertFieldSpec("Failover_ServerCertificateFilePath", "", False, CertExpectedRole.PeerCaAnchor, "Failover Amazon Root CA certificate", False, True))
                o.Add(New CertFieldSpec("Failover_ServerPFXCertificateFilePath", "Failover_ServerPFXCertificatePassword", True, CertExpectedRole.PeerCaAnchor, "Failover Amazon Root CA certificate", False, True))
            ' Only PFX client identities, primary and failover, with no CA anchor field.
            Case DriverTypes.OPCUA
                o.Add(New CertFieldSpec("OPCUAPFXCertificateFilePath", "OPCUAPFXCertificatePassword", True, CertExpectedRole.OwnClientIdentity, "OPC UA user certificate", False, False))
                o.Add(New CertFieldSpec("Failover_OPCUAPFXCertificateFilePath", "Failover_OPCUAPFXCertificatePassword", True, CertExpectedRole.OwnClientIdentity, "Failover OPC UA user certificate", False, True))
            ' A single path with no password, key file or failover counterpart.
            Case DriverTypes.Database
                o.Add(New CertFieldSpec("DBSSLCertificate", "", False, CertExpectedRole.OwnClientIdentity, "Database SSL certificate", False, False))
        End Select
        ' Driver types without a case fall through and yield an empty list, not Nothing.
        Return o
    End Function

End Module
