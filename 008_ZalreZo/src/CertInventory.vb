''' <summary>
''' Builds a flat list of certificate rows, each pairing a location label with an inspection report.
''' Collect reads the driver property grid either locally or from a remote node, and
''' CollectLocalInternal reads it directly. Both hand the grid to CollectFromGrid, which keeps only
''' certificate fields the catalogue lists for each driver type. For local grids it also adds the
''' MQTT broker and REST certificates and every file in the MQTT and OPC UA trust directories. Every
''' inspection goes through InspectCached with one dictionary per collection call, so rows naming
''' the same kind and path hold the same report object.
''' </summary>
Friend Module CertInventory
    ' ─────────────────────────────────────────────────────────────
    '  Certificate inventory. Enumerates every certificate FENREVEL
    '  references (driver properties across all drivers, local or
    '  remote, plus local-store options and trust directories) and
    '  runs CertInspector.Inspect on each. Failures are swallowed;
    '  this never throws.
    ' ─────────────────────────────────────────────────────────────

    Friend Class CertInventoryItem
        ''' <summary>
        ''' Driver name from column 0 of the grid row, or a fixed label for broker, REST and
        ''' trust-directory rows.
        ''' </summary>
        Public Property Scope As String = ""
        Public Property ScopeKind As String = ""   ' "Driver" | "Broker" | "TrustStore" | "REST"
        Public Property [Field] As String = ""
        ''' <summary>
        ''' A file path, or a Windows store thumbprint for the REST store row.
        ''' </summary>
        Public Property Path As String = ""
        ''' <summary>
        ''' May be the same instance as in other rows with the same kind and path, so changes to it
        ''' show in all of them.
        ''' </summary>
        Public Property Report As CertReport = Nothing
    End Class

    ''' <summary>
    ''' Collect every certificate FENREVEL references. With networknode/ldc
    ''' set, driver properties are read from that remote node; otherwise
    ''' locally. Returns one item per referenced certificate path
    ''' (inspected once, shared across items); trust directories give
    ''' one item per file.
    ''' </summary>
    Friend Function Collect(un As String, cryptpassword As String,
                            networknode As String, ldc As String) As List(Of CertInventoryItem)
        ' Remote reading is chosen when either the node or the ldc argument is non-blank.
        Dim isLocal As Boolean = String.IsNullOrWhiteSpace(networknode) AndAlso String.IsNullOrWhiteSpace(ldc)

        Dim allDrivers As Object()
        Try
            If isLocal Then
                allDrivers = FENREVELDrivers.SecureGetDriverInterfaceProperties(un, cryptpassword, "", 1, False, 1, True, False)
            Else
                allDrivers = RESTServiceModule.GetLDCData("SecureGetDriverInterfaceProperties", New Object() {1, "", cryptpassword, "", 1, True}, networknode, ldc)
            End If
        Catch
            ' A Nothing grid makes CollectFromGrid skip the driver section, while local options
            ' are still added when isLocal is True.
            allDrivers = Nothing
        End Try
        ' Local-store options and trust directories describe this machine, so they are included
        ' only for local reads.
        Return CollectFromGrid(allDrivers, isLocal)
    End Function

    ''' <summary>
    ''' Collect the certificates of this instance only: local driver
    ''' instances, the local-store options and the local trust dirs.
    ''' (Scope strings match Collect().)
    ''' </summary>
    Friend Function CollectLocalInternal() As List(Of CertInventoryItem)
        Dim allDrivers As Object()
        Try
            allDrivers = FENREVELDrivers.GetAllDriverInterfacePropertiesInternal()
        Catch
            allDrivers = Nothing
        End Try
        ' Always passes True, so local options and trust directories are always added here.
        Return CollectFromGrid(allDrivers, True)
    End Function

    ' Walk the driver properties grid and gather every certificate
    ' path a driver references, using the certificate fields the
    ' catalogue lists for each driver type.
    Private Function CollectFromGrid(allDrivers As Object(),
                                     includeLocalOptions As Boolean) As List(Of CertInventoryItem)
        Dim items As New List(Of CertInventoryItem)
        ' Two driver rows can share one file; inspect each path once and
        ' share the report across rows. Same-path findings can differ
        ' (expected role), accepted for dedup's sake.
        Dim inspected As New Dictionary(Of String, CertReport)(StringComparer.OrdinalIgnoreCase)
        Try
            ' Expected shape: [0] a status string, [1] the header names as a String array, and [2]
            ' the rows as an Object array.
            If allDrivers IsNot Nothing AndAlso allDrivers.Length >= 3 AndAlso CStr(allDrivers(0)) = "Success" Then
                ' Field-key → column index via the header row.
                Dim cols = CType(allDrivers(1), String())
                Dim csd As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
                For c As Integer = 0 To cols.Length - 1
                    ' Blank headers are skipped, and for a repeated header the first column wins.
                    If cols(c) <> "" AndAlso Not csd.ContainsKey(cols(c)) Then csd(cols(c)) = c
                Next
                For Each oDriverProperties In CType(allDrivers(2), Object())
                    ' A per-row Try means a malformed row, such as one that fails the cast, drops
                    ' only that row.
                    Try
                        Dim driverprops = CType(oDriverProperties, Object())
                        Dim fld = Function(k As String) As String
                                      Dim ci As Integer
                                      ' Returns "" for an unknown key, for a row shorter than the
                                      ' header, or for a Nothing cell, so callers never see
                                      ' Nothing.
                                      If csd.TryGetValue(k, ci) AndAlso ci < driverprops.Length AndAlso driverprops(ci) IsNot Nothing Then
                                          Return CStr(driverprops(ci))
                                      End If
                                      Return ""
                                  End Function

                        Dim drvName As String = CStr(driverprops(0))
                        Dim drvEnum As DriverTypes
                        ' Spaces are removed and case is ignored, so "Some Type" is parsed as
                        ' "SomeType". Rows whose type does not parse produce no items.
                        If Not [Enum].TryParse(fld("Driver").Replace(" ", ""), True, drvEnum) Then Continue For

                        Dim ssl As Boolean = IsTrue(fld("SSL"))
                        Dim failover As Boolean = IsTrue(fld("EnableFailover"))

                        ' Schema-driven: the catalogue owns the driver→field map.
                        For Each spec In CertFieldCatalog.DriverCertFields(drvEnum)
                            ' Failover certificate fields count only when EnableFailover is on,
                            ' and SSL-only fields only when SSL is on.
                            If spec.IsFailover AndAlso Not failover Then Continue For
                            If spec.RequiresSsl AndAlso Not ssl Then Continue For
                            Dim pth = fld(spec.PathKey).Trim()
                            ' An empty path field means the driver does not use that certificate,
                            ' so no row is added.
                            If pth = "" Then Continue For
                            Dim pwd As String = If(spec.PwdKey <> "", fld(spec.PwdKey), "")
                            ' The catalogue's PFX flag picks the source kind, and the password is
                            ' passed along. InspectCached uses it only for PFX sources.
                            items.Add(New CertInventoryItem() With {
                                .Scope = drvName, .ScopeKind = "Driver",
                                .Field = spec.Label, .Path = pth,
                                .Report = InspectCached(inspected, pth,
                                    If(spec.IsPfx, CertSourceKind.Pfx, CertSourceKind.PublicCert), pwd, spec.Role)})
                        Next
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

        If includeLocalOptions Then
            ' ─── Local-store cert options (MQTT broker + REST web host) ──
            Try
                ' The broker certificate is listed only when broker SSL is enabled and a file is
                ' set. It is inspected as a PFX with the broker's private-key password.
                If ModuleCommon.OASMQTTBrokerEnableSSL AndAlso Not String.IsNullOrWhiteSpace(ModuleCommon.MQTTCertFile) Then
                    items.Add(New CertInventoryItem() With {
                        .Scope = "MQTT Broker", .ScopeKind = "Broker",
                        .Field = "Broker certificate", .Path = ModuleCommon.MQTTCertFile,
                        .Report = InspectCached(inspected, ModuleCommon.MQTTCertFile, CertSourceKind.Pfx, ModuleCommon.MQTTPrivateKeyPassword, CertExpectedRole.OwnServerIdentity)})
                End If
            Catch
            End Try
            Try
                ' A store thumbprint takes precedence over a certificate file, so at most one REST
                ' row is produced.
                If Not String.IsNullOrWhiteSpace(ModuleCommon.RESTWebCertWin) Then
                    items.Add(New CertInventoryItem() With {
                        .Scope = "REST API", .ScopeKind = "REST",
                        .Field = "REST certificate (Windows store)", .Path = ModuleCommon.RESTWebCertWin,
                        .Report = InspectCached(inspected, ModuleCommon.RESTWebCertWin, CertSourceKind.Thumbprint, "", CertExpectedRole.OwnServerIdentity)})
                ElseIf Not String.IsNullOrWhiteSpace(ModuleCommon.RESTWebCertFile) Then
                    items.Add(New CertInventoryItem() With {
                        .Scope = "REST API", .ScopeKind = "REST",
                        .Field = "REST certificate file", .Path = ModuleCommon.RESTWebCertFile,
                        .Report = InspectCached(inspected, ModuleCommon.RESTWebCertFile, CertSourceKind.PublicCert, "", CertExpectedRole.OwnServerIdentity)})
                End If
            Catch
            End Try

            ' ─── Filesystem trust directories (one row per file) ────────
            Dim sep As Char = IO.Path.DirectorySeparatorChar
            ' Each trust-store block has its own Try, so a failure in one does not stop the
            ' others.
            Try
                ScanCertDir(items, inspected, IO.Path.Combine(FENREVELSystem.configFilesDir, "pki", "mqtt-clients-trusted"),
                            "MQTT Broker — trusted clients", "TrustStore", "Trusted client", CertExpectedRole.PeerCaAnchor)
            Catch
            End Try
            Try
                Dim clientPki As String = OpcUaPkiBase("pki")
                ' OpcUaPkiBase ends with a separator, so this yields
                ' <base>pki<sep>trusted<sep>certs.
                ScanCertDir(items, inspected, clientPki & "trusted" & sep & "certs",
                            "OPC UA client — trusted servers", "TrustStore", "Trusted server", CertExpectedRole.PeerCaAnchor)
                ScanCertDir(items, inspected, clientPki & "own" & sep & "certs",
                            "OPC UA client — own certificate", "TrustStore", "FENREVEL client certificate", CertExpectedRole.OwnClientIdentity)
            Catch
            End Try
            Try
                Dim srvPki As String = OpcUaPkiBase("pki-server")
                ScanCertDir(items, inspected, srvPki & "trusted" & sep & "certs",
                            "OPC UA server — trusted clients", "TrustStore", "Trusted client", CertExpectedRole.PeerCaAnchor)
                ScanCertDir(items, inspected, srvPki & "own" & sep & "certs",
                            "OPC UA server — own certificate", "TrustStore", "FENREVEL server certificate", CertExpectedRole.OwnServerIdentity)
            Catch
            End Try
        End If

        Return items
    End Function

    ' PKI tree base dir ("pki" client / "pki-server" server).
    Private Function OpcUaPkiBase(treeName As String) As String
        Dim sep As Char = IO.Path.DirectorySeparatorChar
        If FENREVELSystem.WinOS Then
            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & sep & OEMSettings.OEM_ProgramData_Folder & sep & treeName & sep
        End If
        ' Off Windows, baseDir is concatenated directly and is therefore expected to end with a
        ' separator.
        Return FENREVELSystem.baseDir & "OPCUA" & sep & treeName & sep
    End Function

    Private Sub ScanCertDir(items As List(Of CertInventoryItem), inspected As Dictionary(Of String, CertReport),
                            dir As String, scope As String, scopeKind As String,
                            [field] As String, role As CertExpectedRole)
        Try
            ' A missing directory produces no rows rather than an error.
            If Not IO.Directory.Exists(dir) Then Return
            Dim files As New List(Of String)
            ' Files are gathered one extension pattern at a time, in this order, and rows follow
            ' that order.
            For Each patt In {"*.der", "*.cer", "*.pem", "*.crt"}
                files.AddRange(IO.Directory.GetFiles(dir, patt))
            Next
            For Each fil In files
                Try
                    Dim rep As CertReport = InspectCached(inspected, fil, CertSourceKind.PublicCert, "", role)
                    ' Only reports that found no key in the certificate file are checked against
                    ' the private directory.
                    If rep IsNot Nothing AndAlso Not rep.KeyPresent Then
                        ' Own-identity stores (client and server `own/`
                        ' dirs) keep the private key as a same-basename
                        ' file in the sibling private/ directory.
                        If (role = CertExpectedRole.OwnClientIdentity OrElse role = CertExpectedRole.OwnServerIdentity) AndAlso
                           OwnPrivateKeyExists(dir, fil) Then
                            rep.KeyPresent = True
                            ' The missing-key finding is dropped. RoleOk is then recomputed from
                            ' whether a WRONG_EKU finding remains. Because the report comes from
                            ' the cache, every row and any later lookup of this path sees the
                            ' change.
                            rep.Findings.RemoveAll(Function(x) x.Code = CertFindingCode.NO_PRIVATE_KEY)
                            rep.RoleOk = Not rep.Findings.Exists(Function(x) x.Code = CertFindingCode.WRONG_EKU)
                        End If
                    End If
                    ' The row is still added when rep is Nothing, which keeps the file visible in
                    ' the list.
                    items.Add(New CertInventoryItem() With {
                        .Scope = scope, .ScopeKind = scopeKind,
                        .[Field] = [field], .Path = fil, .Report = rep})
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ' True when the private directory next to a trust store's `certs`
    ' dir holds <basename>.pfx/.p12/.pem/.key for this certificate.
    Private Function OwnPrivateKeyExists(certsDir As String, certFile As String) As Boolean
        Try
            ' For certsDir …/own/certs, GetDirectoryName gives …/own, so the key is looked for in
            ' …/own/private.
            Dim privDir = IO.Path.Combine(IO.Path.GetDirectoryName(certsDir), "private")
            If Not IO.Directory.Exists(privDir) Then Return False
            ' For server.der, the names server.pfx, server.p12, server.pem and server.key are
            ' tried, in that order.
            Dim baseName = IO.Path.GetFileNameWithoutExtension(certFile)
            For Each ext In {".pfx", ".p12", ".pem", ".key"}
                If IO.File.Exists(IO.Path.Combine(privDir, baseName & ext)) Then Return True
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    ' One inspection per distinct (kind, path); returns the shared report.
    Private Function InspectCached(cache As Dictionary(Of String, CertReport),
                                   path As String, kind As CertSourceKind,
                                   password As String, role As CertExpectedRole) As CertReport
        ' The key includes the source kind, so "Pfx|C:\a.pfx" and "PublicCert|C:\a.pfx" are
        ' inspected separately. The dictionary ignores case, so C:\A.PFX hits the same entry.
        Dim key As String = kind.ToString() & "|" & path
        Dim found As CertReport = Nothing
        ' A hit returns the stored object itself, and the role and password of the later call are
        ' ignored.
        If cache.TryGetValue(key, found) Then Return found
        Dim rep As CertReport
        Try
            Dim spec As New CertInspectSpec()
            spec.CertPath = path
            spec.SourceKind = kind
            spec.ExpectedRole = role
            ' The password is set only for PFX sources and only when non-empty. Otherwise the spec
            ' keeps its default.
            If kind = CertSourceKind.Pfx AndAlso password <> "" Then spec.Password = password
            rep = CertInspector.Inspect(spec)
        Catch ex As Exception
            ' A failed inspection becomes a report with Ok = False. It is cached too, so the same
            ' path is not retried in this collection.
            rep = New CertReport() With {.Ok = False}
        End Try
        cache(key) = rep
        Return rep
    End Function

    Private Function IsTrue(v As String) As Boolean
        ' Nothing is treated as "". For example, " Yes " becomes "yes" and returns True, while
        ' "on" returns False.
        Dim t = (If(v, "")).Trim().ToLowerInvariant()
        Return t = "true" OrElse t = "1" OrElse t = "yes"
    End Function

End Module
