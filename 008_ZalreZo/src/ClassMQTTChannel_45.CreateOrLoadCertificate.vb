' Builds or loads the client and server X.509 certificates an MQTT channel uses, and hands queued
' Sparkplug B tags to a caller as a table of rows. CreateOrLoadCertificate first picks the
' create/load mode from either the primary or the failover settings. It then either converts
' certificate files to PFX bytes, or reads PFX files with optional passwords. The results go into
' m_clientCert and m_serverCert with their readiness flags, and m_CertificateReady is raised only
' when at least one certificate was produced. Error flags latch so each configuration error is
' logged once rather than on every call. GetTagsToAdd drains m_TagsToAdd under its lock and
' registers a fresh GUID in two confirmation dictionaries, which the caller receives through
' guidString.
Partial Public Class ClassMQTTChannel_45
    Implements IDriverChannel





    ''' <summary>
    ''' Leaves m_CertificateReady False on every early exit or exception, because it is cleared
    ''' first and only set at the end of a successful branch. Diagnostic lines are buffered in sb
    ''' and written as one custom log entry at the end.
    ''' </summary>
    Private Sub CreateOrLoadCertificate()
        m_CertificateReady = False
        Dim logThis As Boolean = False
        Dim sb As Text.StringBuilder
        ' sb is only created when MQTT transaction logging is on, so every later use of sb sits
        ' behind a logThis check.
        If OASLogs.m_LogTransactionsMQTT = True Then
            logThis = True
            sb = New Text.StringBuilder
            sb.AppendLine("CreateOrLoadCertificate")
        End If

        ' Only the create-or-load decision switches with failover here; the certificate-file
        ' branch below reads the same path fields either way.
        Dim CreateCertificate As Boolean = m_CreateCertificate
        If m_UseFailoverSettings = True Then CreateCertificate = m_Failover_CreateCertificate

        If CreateCertificate = True Then
            If m_PrivateKeyFilePath <> "" Then
                If logThis = True Then
                    sb.AppendLine("Creating certificate from private key and cert")
                End If
            End If
            ' A blank key after LoadPrivateKey is only noted in the log and does not stop the
            ' routine.
            Call LoadPrivateKey()
            If m_Key = "" And m_CertificateFilePath <> "" Then
                If logThis = True Then
                    sb.AppendLine("Private Key is blank")
                End If
            End If
            Call LoadCertificate()
            ' A configured certificate path that still yields an empty m_CertString aborts the
            ' routine with m_CertificateReady False. The Exit Sub also returns before the buffered
            ' log at the end is written.
            If m_CertString = "" AndAlso m_CertificateFilePath <> "" Then
                If logThis = True Then
                    sb.AppendLine("Certificate is blank")
                End If
                ' The 007 flag latches, so the error is logged once. It is cleared, with a
                ' recovery entry, the next time a check passes.
                If m_SystemErrorMQTTConfig07 = False Then
                    m_SystemErrorMQTTConfig07 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 007", 7, "MQTT: CreateCertificate: Certificate is blank", False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If

                Exit Sub
            Else
                If m_SystemErrorMQTTConfig07 = True Then
                    m_SystemErrorMQTTConfig07 = False
                    OASLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 007", 7, "MQTT: CreateCertificate: Certificate is specified", False, False, "")
                End If
            End If
            ' The server certificate check shares the same 007 latch as the client certificate
            ' check. A failure in either one holds the flag set.
            If m_ServerCertString = "" AndAlso m_ServerCertificateFilePath <> "" Then
                If logThis = True Then
                    sb.AppendLine("Server Certificate is blank")
                End If
                If m_SystemErrorMQTTConfig07 = False Then
                    m_SystemErrorMQTTConfig07 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 007", 7, "MQTT: CreateCertificate: Server Certificate is blank", False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If

                Exit Sub
            Else
                If m_SystemErrorMQTTConfig07 = True Then
                    m_SystemErrorMQTTConfig07 = False
                    OASLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 007", 7, "MQTT: CreateCertificate: Certificate is specified", False, False, "")
                End If
            End If


            ' step1 records how far the Try got so the 008 message can name the stage. For
            ' example, a missing server certificate file throws before any assignment, and the log
            ' reads "Error Step: 0".
            Dim step1 As Integer = 0
            Try

                Dim cert1Loaded As Boolean = False
                Dim cert2Loaded As Boolean = False

                Dim certificateData As Byte()
                If m_CertificateFilePath <> "" Then

                    ' A .pem file (matched case-insensitively through ToLower) together with a key
                    ' path is paired with its private key by CreateFromPemFile. Any other file, or
                    ' a .pem without a key path, is loaded by CreateFromCertFile as a certificate
                    ' only. Both results are exported to PFX bytes so they can be rebuilt as
                    ' X509Certificate2 below.
                    If m_CertificateFilePath.ToLower.EndsWith(".pem") = True And m_PrivateKeyFilePath <> "" Then
                        certificateData = System.Security.Cryptography.X509Certificates.X509Certificate2.CreateFromPemFile(m_CertificateFilePath, m_PrivateKeyFilePath).Export(System.Security.Cryptography.X509Certificates.X509ContentType.Pfx)
                        cert1Loaded = True
                    Else
                        certificateData = System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromCertFile(m_CertificateFilePath).Export(System.Security.Cryptography.X509Certificates.X509ContentType.Pfx)
                        cert1Loaded = True
                    End If
                End If

                Dim serverCertificateData As Byte()
                If m_ServerCertificateFilePath <> "" Then
                    If logThis = True Then
                        sb.AppendLine("Server certificate file path:" & m_ServerCertificateFilePath)
                    End If
                    ' The server certificate is always loaded through CreateFromCertFile, so it
                    ' carries no private key from this path.
                    serverCertificateData = System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromCertFile(m_ServerCertificateFilePath).Export(System.Security.Cryptography.X509Certificates.X509ContentType.Pfx)

                    cert2Loaded = True
                End If
                step1 = 1

                step1 = 2
                ' These checks only add log lines. A null or empty array is reported here but not
                ' rejected before construction below.
                If m_CertificateFilePath <> "" Then
                    If logThis = True Then
                        If certificateData Is Nothing Then
                            sb.AppendLine("certificateData is null")
                        ElseIf certificateData.Length < 1 Then
                            sb.AppendLine("certificateData length is 0")
                        Else
                            sb.AppendLine("certificateData is created")
                        End If
                    End If
                End If
                If m_ServerCertificateFilePath <> "" Then
                    If logThis = True Then
                        If serverCertificateData Is Nothing Then
                            sb.AppendLine("serverCertificateData is null")
                        ElseIf serverCertificateData.Length < 1 Then
                            sb.AppendLine("serverCertificateData length is 0")
                        Else
                            sb.AppendLine("serverCertificateData is created")
                        End If
                    End If
                End If

                ' m_clientCert is only replaced when a file was loaded. Otherwise the previous
                ' object is left in place and only m_clientCertReady says it is not current.
                If cert1Loaded = True Then
                    m_clientCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(certificateData)
                    m_clientCertReady = True
                Else
                    m_clientCertReady = False
                End If

                If cert2Loaded = True Then
                    m_serverCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(serverCertificateData)
                    m_serverCertReady = True
                Else
                    m_serverCertReady = False
                End If

                If m_CertificateFilePath <> "" Then
                    If logThis = True Then
                        If m_clientCert Is Nothing Then
                            sb.AppendLine("client certificate is null")
                        Else
                            sb.AppendLine("client certificate is created")
                            sb.AppendLine("client certificate authority: " & m_clientCert.Issuer)
                        End If
                    End If
                End If
                If m_ServerCertificateFilePath <> "" Then
                    If logThis = True Then
                        If m_serverCert Is Nothing Then
                            sb.AppendLine("server certificate is null")
                        Else
                            sb.AppendLine("server certificate is created")
                            sb.AppendLine("server certificate authority: " & m_serverCert.Issuer)
                        End If
                    End If
                End If
                step1 = 3
                ' Readiness needs just one of the two paths. For example, with only a server path
                ' set, m_CertificateReady becomes True while m_clientCertReady stays False.
                If m_CertificateFilePath = "" And m_ServerCertificateFilePath = "" Then
                Else
                    m_CertificateReady = True
                End If
            Catch ex As Exception
                If logThis = True Then
                    sb.AppendLine("Exception: " & ex.Message)
                End If
                ' The 008 flag latches like 007, but nothing in this file clears it, so only the
                ' first failure of this kind is logged.
                If m_SystemErrorMQTTConfig08 = False Then
                    m_SystemErrorMQTTConfig08 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 008", 8, "MQTT: CreateCertificate: Error Step: " & step1.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If

                m_CertString = ""
                m_Key = ""
                m_CertificateReady = False
            End Try
        Else
            ' PFX mode: the files already hold certificate and key together, so no PEM conversion
            ' is done.
            If logThis = True Then
                sb.AppendLine("Loading certificate from pfx file")
            End If
            Dim step1 As Integer = 0
            Try

                Dim cert1Loaded As Boolean = False
                Dim cert2Loaded As Boolean = False

                Dim pfxCertificateData As Byte()
                Dim pfxServerCertificateData As Byte()
                ' Failover chooses both which PFX paths and which passwords are used. step1 is 1
                ' for failover and 2 for primary, so a missing or unreadable file is reported with
                ' the setting set that was active.
                If m_UseFailoverSettings = True Then
                    step1 = 1
                    If m_Failover_PFXCertificateFilePath <> "" Then
                        pfxCertificateData = System.IO.File.ReadAllBytes(m_Failover_PFXCertificateFilePath)
                        cert1Loaded = True
                    End If
                    If m_Failover_ServerPFXCertificateFilePath <> "" Then
                        pfxServerCertificateData = System.IO.File.ReadAllBytes(m_Failover_ServerPFXCertificateFilePath)
                        cert2Loaded = True
                    End If
                Else
                    step1 = 2
                    If m_PFXCertificateFilePath <> "" Then
                        pfxCertificateData = System.IO.File.ReadAllBytes(m_PFXCertificateFilePath)
                        cert1Loaded = True
                    End If
                    If m_ServerPFXCertificateFilePath <> "" Then
                        pfxServerCertificateData = System.IO.File.ReadAllBytes(m_ServerPFXCertificateFilePath)
                        cert2Loaded = True
                    End If
                End If
                ' These log checks test the primary path fields even when failover paths were the
                ' ones read.
                If m_PFXCertificateFilePath <> "" Then
                    If logThis = True Then
                        If pfxCertificateData Is Nothing Then
                            sb.AppendLine("certificateData is null")
                        ElseIf pfxCertificateData.Length < 1 Then
                            sb.AppendLine("certificateData length is 0")
                        Else
                            sb.AppendLine("certificateData is created")
                        End If
                    End If
                End If
                If m_ServerPFXCertificateFilePath <> "" Then
                    If logThis = True Then
                        If pfxServerCertificateData Is Nothing Then
                            sb.AppendLine("servercertificateData is null")
                        ElseIf pfxServerCertificateData.Length < 1 Then
                            sb.AppendLine("servercertificateData length is 0")
                        Else
                            sb.AppendLine("servercertificateData is created")
                        End If
                    End If
                End If


                step1 = 3
                ' A SecureString is only filled when a password is set. An empty password selects
                ' the constructor without a password below, rather than passing an empty
                ' SecureString.
                Dim hasPFXCertificatePassword As Boolean = False
                Dim secureClientString As New System.Security.SecureString
                Dim hasPFXServerCertificatePassword As Boolean = False
                Dim secureServerClientString As New System.Security.SecureString
                If m_UseFailoverSettings = True Then
                    If m_Failover_PFXCertificatePassword <> "" Then

                        hasPFXCertificatePassword = True

                        ' The password is copied one character at a time because SecureString only
                        ' accepts characters through AppendChar.
                        Dim buf() As Char = m_Failover_PFXCertificatePassword.ToCharArray
                        For Each c As Char In buf
                            secureClientString.AppendChar(c)

                        Next


                    End If
                    If m_Failover_ServerPFXCertificatePassword <> "" Then

                        hasPFXServerCertificatePassword = True

                        Dim buf() As Char = m_Failover_ServerPFXCertificatePassword.ToCharArray
                        For Each c As Char In buf
                            secureServerClientString.AppendChar(c)
                        Next


                    End If
                Else
                    If m_PFXCertificatePassword <> "" Then

                        hasPFXCertificatePassword = True

                        Dim buf() As Char = m_PFXCertificatePassword.ToCharArray
                        For Each c As Char In buf
                            secureClientString.AppendChar(c)
                        Next


                    End If
                    If m_ServerPFXCertificatePassword <> "" Then

                        hasPFXServerCertificatePassword = True

                        Dim buf() As Char = m_ServerPFXCertificatePassword.ToCharArray
                        For Each c As Char In buf
                            secureServerClientString.AppendChar(c)
                        Next


                    End If
                End If

                ' A wrong password or a corrupt PFX makes the X509Certificate2 constructor throw.
                ' The catch then reports it as step 3.
                If cert1Loaded = True Then
                    If hasPFXCertificatePassword = True Then
                        m_clientCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(pfxCertificateData, secureClientString)
                    Else
                        m_clientCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(pfxCertificateData)
                    End If
                    m_clientCertReady = True
                Else
                    m_clientCertReady = False
                End If

                ' As on the client side, m_serverCert is only replaced when a server PFX was read.
                If cert2Loaded = True Then
                    If hasPFXServerCertificatePassword = True Then
                        m_serverCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(pfxServerCertificateData, secureServerClientString)
                    Else
                        m_serverCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(pfxServerCertificateData)
                    End If

                    m_serverCertReady = True
                Else
                    m_serverCertReady = False
                End If

                If logThis = True Then
                    If m_PFXCertificateFilePath <> "" Then
                        If m_clientCert Is Nothing Then
                            sb.AppendLine("client certificate is null")
                        Else
                            sb.AppendLine("client certificate is created")
                            sb.AppendLine("client certificate authority: " & m_clientCert.Issuer)
                        End If
                    End If
                    If m_ServerPFXCertificateFilePath <> "" Then
                        If m_serverCert Is Nothing Then
                            sb.AppendLine("server certificate is null")
                        Else
                            sb.AppendLine("server certificate is created")
                            sb.AppendLine("server certificate authority: " & m_serverCert.Issuer)
                        End If
                    End If
                End If

                step1 = 4
                ' Readiness is set if either PFX file was read. For example, a client PFX alone
                ' gives m_CertificateReady True with m_serverCertReady False.
                If cert1Loaded = False And cert2Loaded = False Then
                Else
                    m_CertificateReady = True
                End If
            Catch ex As Exception
                If logThis = True Then
                    sb.AppendLine("Exception: " & ex.Message)
                End If
                If m_SystemErrorMQTTConfig08 = False Then
                    m_SystemErrorMQTTConfig08 = True
                    ' "LoadCertificate" in this message tells PFX-mode failures apart from the
                    ' "CreateCertificate" failures of the other branch.
                    OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 008", 8, "MQTT: LoadCertificate: Error Step: " & step1.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If

                m_CertString = ""
                m_Key = ""
                m_CertificateReady = False
            End Try
        End If

        ' The buffered diagnostics are flushed here only on paths that reach the end of the
        ' routine.
        If logThis = True Then
            If sb.Length > 0 Then
                OASLogs.LogCustomString("Driver-" & m_Name, sb.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns an array of rows, each an Object() of eleven values. Row 0 is always the header, so
    ''' with two queued tags the result holds three rows, and with none it holds just the header. On
    ''' an exception it returns Nothing and leaves guidString unchanged.
    ''' </summary>
    Public Function GetTagsToAdd(ByVal localCurrentTime As DateTime, ByRef guidString As String) As Object()
        Try
            Dim results As New List(Of Object)
            Dim item As New List(Of Object)
            item.Add("Tag")
            item.Add("Value - Data Type")
            item.Add("Value - Source")
            item.Add("Value - Driver Interface")
            item.Add("Value - SpB Client Group ID")
            item.Add("Value - SpB Client Edge Node ID")
            item.Add("Value - SpB Client Device ID")
            item.Add("Value - SpB Client Metric Name")
            item.Add("Value - SpB Host Edge Node ID")
            item.Add("Value - SpB Host Device ID")
            item.Add("Value - SpB Host Metric Name")

            results.Add(item.ToArray)

            ' Reading and clearing happen under one lock, so a tag queued by another thread either
            ' appears in this result or stays queued for the next call.
            SyncLock m_TagsToAdd
                For Each tag As ClassMQTTSparkplugTag In m_TagsToAdd
                    Dim item1 As New List(Of Object)

                    ' Value order must match the header row above, column for column.
                    item1.Add(tag.TagName)
                    item1.Add(tag.DataType)
                    item1.Add("SparkplugB")
                    item1.Add(m_Name)
                    item1.Add(tag.SpBClientGroupID)
                    item1.Add(tag.SpBClientEdgeNodeID)
                    item1.Add(tag.SpBClientDeviceID)
                    item1.Add(tag.SpBClientMetricName)
                    ' A tag learnt from a remote birth has no host values of its own.
                    item1.Add("")
                    item1.Add("")
                    item1.Add("")
                    results.Add(item1.ToArray)
                Next

                m_TagsToAdd.Clear()
            End SyncLock

            ' A previous failure latched the 005 flag; the first successful pass logs the recovery
            ' once and clears it.
            If m_SystemErrorConfig05 = True Then
                m_SystemErrorConfig05 = False
                OASLogs.LogSystemError(0, False, "Sparkplug B", m_Name, "Configuration - 005", 5, "GetTagsToAdd OK", False, False, "")
            End If
            ' results always holds at least the header row here, so every successful call issues a
            ' new GUID and sets guidString.
            If results.Count > 0 Then
                guidString = Guid.NewGuid().ToString
                ' Both dictionaries are locked in this order. Code elsewhere that takes both locks
                ' in the reverse order could deadlock with this block.
                SyncLock m_LocalAddTagsConfirmations
                    SyncLock AddTagsConfirmations
                        ' The local dictionary keeps the caller's time against the GUID, while the
                        ' shared one maps the GUID to itself. Both use Add, so a repeated key
                        ' would throw into the catch.
                        m_LocalAddTagsConfirmations.Add(guidString, localCurrentTime)
                        AddTagsConfirmations.Add(guidString, guidString)
                    End SyncLock
                End SyncLock
            End If
            Return results.ToArray
        Catch ex As Exception
            ' The flag is set before logging, so the next successful call writes the matching
            ' "GetTagsToAdd OK" entry.
            m_SystemErrorConfig05 = True
            OASLogs.LogSystemErrorWithStack(0, True, "Sparkplug B", m_Name, "Configuration - 005", 5, "GetTagsToAdd Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            If OASLogs.m_LogTransactionsMTConnect = True Then
                OASLogs.LogTransaction("Driver Interface: " & m_Name & " GetTagsToAdd Exception: " & ex.Message)
            End If

            Return Nothing
        End Try
    End Function
End Class
