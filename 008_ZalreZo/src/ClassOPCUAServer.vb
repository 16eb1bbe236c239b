' Builds, configures and starts the embedded OPC UA server, and hands later user changes to its
' node manager. The constructor makes a ClassOPCUAServerManager, wraps it in an application
' instance with a BouncyCastle security provider and an in-memory configuration, then starts it.
' Any startup exception is logged and swallowed, so the object can exist with no running server.
' The untrusted-certificate handler accepts a peer only when its URI and thumbprint match the
' engine's own client certificate. When the root node manager starts, ClassOPCUAServerManager
' registers the namespace, creates the large-array node manager and routes session impersonation
' to it.
Imports System.IO
Imports NormeTra.UaBase
Imports NormeTra.UaSchema
Imports NormeTra.UaServer

Public Class ClassOPCUAServer
    ''' <summary>
    ''' Latch for the certificate log: set when a rejection is logged and cleared when an acceptance
    ''' is logged, so a run of repeated rejections or acceptances writes only one entry.
    ''' </summary>
    Dim m_Error11 As Boolean = False
    Dim m_Error12 As Boolean = False
    ''' <summary>
    ''' Stays Nothing if the constructor fails before it is assigned, which is why UpdateUser checks
    ''' for Nothing and StopServer swallows exceptions.
    ''' </summary>
    Dim server As ClassOPCUAServerManager
    Friend m_opcua_application As ApplicationInstanceBase

#Disable Warning BC42105
#Disable Warning BC42106
    ''' <summary>
    ''' Forwards a user refresh through the manager to the node manager. It does nothing if startup
    ''' never created the manager.
    ''' </summary>
    Friend Sub UpdateUser()
        If server Is Nothing Then Return
        server.UpdateUser()
    End Sub
#Enable Warning BC42106
#Enable Warning BC42105

    Sub New()
        ' Crash-protect the constructor: if the OPC UA stack cannot start
        ' we log and continue instead of letting the whole service crash.
        Try
            If m_opcua_application Is Nothing Then
                server = New ClassOPCUAServerManager

                m_opcua_application = New ApplicationInstanceBase
                Dim bcsp As New BouncyCastleSecurityProvider
                m_opcua_application.SecurityProvider = bcsp
                ' Must run after m_opcua_application is assigned, because the configuration is
                ' applied to that instance by SetApplicationSettings.
                ConfigureOpcUaApplicationFromCode()
                m_opcua_application.AutoCreateCertificate = True
                AddHandler m_opcua_application.UntrustedCertificate, AddressOf Application_UntrustedCertificate
                m_opcua_application.Start(server, Nothing, server, False)
                ' If Start did not attach the application to the manager, the manager is started
                ' directly with the same instance.
                If server.Application Is Nothing Then
                    server.Start(m_opcua_application)
                End If
            End If
        Catch ex As Exception
            ' Surface the real exception (incl. the inner error and the
            ' full stack) to the service log and the console.
            Try
                ' Adds the inner exception's type and message to the one-line summary. It is an
                ' empty string when there is no inner exception.
                Dim m_Inner As String = If(ex.InnerException IsNot Nothing, " | Inner: " & ex.InnerException.GetType.Name & ": " & ex.InnerException.Message, "")
                Dim m_Full As String = ex.ToString
                ' The logging sits in its own Try with an empty Catch, so a failure while logging
                ' cannot escape the constructor either.
                FENREVELLogs.LogSystemErrorWithStack(0, True, "OPCUA", "FENREVEL_Server", "Startup", 1,
                   "ClassOPCUAServer.New() exception: " & ex.GetType.Name & ": " & ex.Message & m_Inner & System.Environment.NewLine & "FULL STACK:" & System.Environment.NewLine & m_Full, False, False, "", New StackFrame(0, True))
                Console.WriteLine("[OPCUA Server] Startup exception: " & ex.GetType.Name & ": " & ex.Message & m_Inner)
                Console.WriteLine("[OPCUA Server] Full stack:")
                Console.WriteLine(m_Full)
            Catch
            End Try
        End Try

    End Sub

    Friend Sub StopServer()
        Try
            server.Stop()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Application_UntrustedCertificate(sender As Object, e As UntrustedCertificateEventArgs)
        ' Only the engine's own client certificate is trusted by the shared application URI.
        If e.Certificate.ApplicationUri = m_opcua_application.ApplicationCertificate.ApplicationUri AndAlso OASOPCUA.opcua_application IsNot Nothing AndAlso OASOPCUA.opcua_application.ApplicationCertificate IsNot Nothing AndAlso e.Certificate.Thumbprint = OASOPCUA.opcua_application.ApplicationCertificate.Thumbprint Then
            e.Accept = True
            If m_Error11 = True Then
                m_Error11 = False
                FENREVELLogs.LogSystemError(0, False, "OPCUA", "FENREVEL_Server", "Security", 1,
                    "Certificate trusted with  Subject Name: " & e.Certificate.SubjectName, False, False, "")
            End If
        Else
            If m_Error11 = False Then
                m_Error11 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "OPCUA", "FENREVEL_Server", "Security", 1,
                "Unstrusted Certificate Subject Name: " & e.Certificate.SubjectName, False, False, "", New StackFrame(0, True))
            End If
        End If

    End Sub


    Private Sub ConfigureOpcUaApplicationFromCode()
        ' create an application configuration in memory
        Dim configuration As New ConfigurationInMemory
        configuration.ApplicationName = OEMSettings.OEM_OPC_UA_Application_Name
        configuration.ApplicationUri = OEMSettings.OEM_OPC_UA_Application_Uri
        configuration.ApplicationType = NormeTra.UaBase.ApplicationType.Server
        configuration.ProductName = "urn:SolbeTix"

        ' setup certificate stores
        Dim m_DataDirectory As String = ""
        ' On Windows the data root is CommonApplicationData plus the OEM folder. Elsewhere it is
        ' baseDir plus "OPCUA". Both end with a separator because "pki-server" is appended
        ' directly. ClassOPCUAServerTrust.PkiBase builds the same root and must stay in step with
        ' this.
        If FENREVELSystem.WinOS = True Then
            Dim appDirectory As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim sep As Char = Path.DirectorySeparatorChar
            m_DataDirectory = appDirectory + sep + OEMSettings.OEM_ProgramData_Folder + sep
        Else
            m_DataDirectory = FENREVELSystem.baseDir & "OPCUA" & Path.DirectorySeparatorChar
        End If


        configuration.ApplicationCertificate = New NormeTra.UaSchema.CertificateIdentifier() With {
            .StoreType = "Directory",
        .StorePath = m_DataDirectory & "pki-server" & Path.DirectorySeparatorChar & "own",
        .SubjectName = OEMSettings.OEM_OPC_UA_Certificate_Subject_Name
        }
        configuration.TrustedCertificateStore = New NormeTra.UaSchema.CertificateStoreIdentifier() With {
            .StoreType = "Directory",
            .StorePath = m_DataDirectory & "pki-server" & Path.DirectorySeparatorChar & "trusted"
        }
        ' The issuer store shares the trusted directory, so CA certificates dropped into trusted
        ' also serve as issuers.
        configuration.IssuerCertificateStore = New NormeTra.UaSchema.CertificateStoreIdentifier() With {
            .StoreType = "Directory",
            .StorePath = m_DataDirectory & "pki-server" & Path.DirectorySeparatorChar & "trusted"
            }
        configuration.RejectedCertificatesStore = New NormeTra.UaSchema.CertificateStoreIdentifier() With {
            .StoreType = "Directory",
            .StorePath = m_DataDirectory & "pki-server" & Path.DirectorySeparatorChar & "rejected"
        }

        ' setup base addresses
        configuration.BaseAddresses = New ListOfBaseAddresses
        ' The port is appended after a colon: a base address "X" with port 4840 becomes "X:4840".
        configuration.BaseAddresses.Add(OEMSettings.OEM_OPC_UA_Server_Base_Address & ":" & OPCUAServerPortNumber.ToString)


        ' setup security profiles
        configuration.SecurityProfiles = New ListOfSecurityProfiles
        ' Five policies are enabled, including None, so clients can also connect without message
        ' security.
        configuration.SecurityProfiles.Add(New SecurityProfile() With {
            .ProfileUri = "http://opcfoundation.org/UA/SecurityPolicy#Basic128Rsa15",
            .Enabled = True
        })
        configuration.SecurityProfiles.Add(New SecurityProfile() With {
            .ProfileUri = "http://opcfoundation.org/UA/SecurityPolicy#Basic256",
            .Enabled = True
        })
        configuration.SecurityProfiles.Add(New SecurityProfile() With {
           .ProfileUri = "http://opcfoundation.org/UA/SecurityPolicy#Basic256Sha256",
           .Enabled = True
       })
        configuration.SecurityProfiles.Add(New SecurityProfile() With {
            .ProfileUri = "http://opcfoundation.org/UA/SecurityPolicy#Aes128_Sha256_RsaOaep",
            .Enabled = True
        })
        configuration.SecurityProfiles.Add(New SecurityProfile() With {
            .ProfileUri = "http://opcfoundation.org/UA/SecurityPolicy#None",
            .Enabled = True
        })

        ' setup tracing
        Dim m_Trace As Boolean = False

        ' Tracing is switched on only when OPC UA transaction logging is enabled and a log path is
        ' set. The same two conditions decide below whether a trace file is assigned.
        If FENREVELLogs.m_LogTransactionsOPCUA = True And m_LogTransactionsPath <> "" Then
            m_Trace = True
        End If

        Dim fullTracing As New NormeTra.UaSchema.TraceSettings()
        fullTracing.DefaultTraceLevel = CType(5, NormeTra.UaSchema.TraceLevel)
        fullTracing.MasterTraceEnabled = m_Trace
        fullTracing.ModuleSettings = New NormeTra.UaSchema.ModuleTraceSettings() {
            New NormeTra.UaSchema.ModuleTraceSettings() With {
                .ModuleName = "SolbeTix.Stack",
                .TraceEnabled = True,
                .TraceLevel = CType(5, NormeTra.UaSchema.TraceLevel)
            },
            New NormeTra.UaSchema.ModuleTraceSettings() With {
                .ModuleName = "SolbeTix.Server",
                .TraceEnabled = True,
                .TraceLevel = CType(5, NormeTra.UaSchema.TraceLevel)
            }
        }
        configuration.TraceSettings = fullTracing
        If FENREVELLogs.m_LogTransactionsOPCUA = True And m_LogTransactionsPath <> "" Then
            ' A path with a single leading backslash, but not a UNC "\\" path, is taken as
            ' relative to baseDir. For example, "\logs\" becomes baseDir &
            ' "logs\server_opcua.txt". Any other path is used as-is, so it must already end with a
            ' separator.
            If m_LogTransactionsPath.StartsWith("\") And m_LogTransactionsPath.StartsWith("\\") = False Then
                configuration.TraceSettings.TraceFile = FENREVELSystem.baseDir & m_LogTransactionsPath.Remove(0, 1) & "server_opcua.txt"
            Else
                configuration.TraceSettings.TraceFile = m_LogTransactionsPath & "server_opcua.txt"
            End If
            configuration.TraceSettings.MaxLogFileBackups = 3
        End If
        ' setup installation settings
        Dim installationSettings As New NormeTra.UaSchema.InstallationSettings()
        installationSettings.GenerateCertificateIfNone = True
        installationSettings.DeleteCertificateOnUninstall = True
        ' Certificate generation is enabled here and also through AutoCreateCertificate in the
        ' constructor, so a missing own certificate is created in the own store.
        configuration.[Set](installationSettings, Nothing)

        ' setup server settings
        configuration.ServerSettings = New NormeTra.UaSchema.ServerSettings() With {
            .ProductName = "urn:SolbeTix",
            .DiscoveryRegistration = New DiscoveryRegistrationSettings() With {
                .Enabled = False
            }
        }


        ' setup depreciated policies
        configuration.ServerSettings.AllowDepreciatedPolicies = True

        'setup user identity settings
        configuration.ServerSettings.UserIdentity = New UserIdentitySettings() With {
            .EnableAnonymous = True,
            .EnableUserName = True
        }

        ' Setup Subscription Limits
        Dim m_max_pub_int As Integer = OPCUAMaxPublishingInterval * 1000
        ' The setting is multiplied by 1000 before use as MaxPublishingInterval: 30 becomes 30000.
        ' When the result is zero or negative, no maximum is set and only the notification and
        ' subscription limits apply.
        If m_max_pub_int > 0 Then
            configuration.SubscriptionSettings = New NormeTra.UaSchema.SubscriptionSettings() With {
                .MaxNotificationsPerPublish = 65535UI,
            .MaxSubscriptionCount = 1000,
            .MaxPublishingInterval = CUInt(m_max_pub_int)
        }
        Else
            configuration.SubscriptionSettings = New NormeTra.UaSchema.SubscriptionSettings() With {
              .MaxNotificationsPerPublish = 65535UI,
              .MaxSubscriptionCount = 1000
      }
        End If


        ' add configuration to application
        m_opcua_application.SetApplicationSettings(configuration)


    End Sub


    ''' <summary>
    ''' Writes the same identity flags as the configuration, but onto
    ''' ApplicationInstanceBase.Default rather than m_opcua_application.
    ''' </summary>
    Private Sub SetUserIdentityToServerSettings()
        ' setup user identity settings
        ApplicationInstanceBase.Default.ApplicationSettings.ServerSettings.UserIdentity = New UserIdentitySettings() With {
            .EnableAnonymous = True,
            .EnableUserName = True
        }

    End Sub

End Class

Public Class ClassOPCUAServerManager
    Inherits ServerManager
    ''' <summary>
    ''' Assigned only in OnRootNodeManagerStarted. Until then UpdateUser is a no-op, and
    ''' impersonation would throw inside its own Try.
    ''' </summary>
    Private m_NodeManager As LargeArrayNodeManager ' custom node manager for folders with large arrays with more than UInt16.MaxValue elements.

    Public Sub New()
        MyBase.New()
    End Sub

    Friend Sub UpdateUser()
        If m_NodeManager Is Nothing Then Return
        m_NodeManager.UpdateUser()
    End Sub

    ''' <summary>
    ''' Runs when the stack's root node manager is up. The namespace URI is registered before the
    ''' large-array node manager starts, and the per-call limits and impersonation handler are set
    ''' afterwards.
    ''' </summary>
    Protected Overrides Sub OnRootNodeManagerStarted(nodeManager As RootNodeManager)

        'add namespace
        Dim namespaceManager As New BaseNodeManager(Me)
        namespaceManager.AddNamespaceUri(OEMSettings.OEM_OPC_UA_Server_Node_Namespace)

        m_NodeManager = New LargeArrayNodeManager(Me)
        m_NodeManager.Startup()

        ' setup limits
        SessionManager.SessionLimits.MaxMonitoredItemsPerCall = 65535
        SessionManager.SessionLimits.MaxNodesPerRead = 65535

        AddHandler SessionManager.ImpersonateUser, AddressOf SessionManager_ImpersonateUser

    End Sub

    ''' <summary>
    ''' Anonymous sessions reset the node manager to the service's user, and username sessions pass
    ''' the name and decrypted password to SetUser. Other token types leave the user unchanged.
    ''' Every exception, including a Nothing node manager, is caught and not rethrown.
    ''' </summary>
    Private Sub SessionManager_ImpersonateUser(session As Session, args As ImpersonateEventArgs)

        Try
            ' anonymous login: the service's user, not the last user who logged in
            If TypeOf args.NewIdentity Is AnonymousIdentityToken Then
                m_NodeManager.UpdateUser()
                Exit Sub
            End If

            ' username/password
            Dim userToken As UserNameIdentityToken = TryCast(args.NewIdentity, UserNameIdentityToken)

            If userToken IsNot Nothing Then
                m_NodeManager.SetUser(userToken.UserName, userToken.DecryptedPassword)
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class

''' <summary>
''' Pairs a user key with a data array. The array reference is stored as given, so the caller and
''' this object share the same array.
''' </summary>
Public Class ClassUserKeyAndData
    Friend UserKey As String
    Friend DataArray As Object()
    Sub New(UserKey As String, DataArray() As Object)
        Me.UserKey = UserKey
        Me.DataArray = DataArray
    End Sub
End Class
