' Sets up a single shared OPC UA client application (configuration, certificate stores, trace and
' transport limits) and answers server discovery, endpoint and address-space browse requests
' against it. CreateFENREVEL_OPCUA_Application builds the configuration through
' CreateConfiguration, registers Application_UntrustedCertificate and starts the instance once;
' later calls find it already set. Each request method first checks the caller for the
' BrowseOPCServers right with FENREVELUsers.ValidUserID, then hands off to a lazily created
' discovery object or to localOPCUABrowse, which keeps one browser object per distinct set of
' connection settings. Results come back either as a protobuf result object carrying ErrorString
' or as a two-element array whose first item is "Error".
Imports NormeTra.UaBase
Imports NormeTra.UaSchema

Public Class OASOPCUA
#Region "Internal Member Variables - Connect"
	' Handles creating Certificate and other application settings
	Friend Shared opcua_application As ApplicationInstanceBase
	''' <summary>
	''' Created on first use by the three discovery request methods and then reused for every later
	''' request.
	''' </summary>
	Private Shared m_OPCUADiscovery As ClassDriverInterfaceOPCUDiscovery
	''' <summary>
	''' Maps a connection key built in localOPCUABrowse to the ClassOPCUABrowse created for it;
	''' entries are only added here, and access goes through SyncLock on this dictionary.
	''' </summary>
	Private Shared m_OPCUABrowseHashtable As New Dictionary(Of String, Object)()
	Friend Shared ReadOnly ConnectCertLock As New Object()
	''' <summary>
	''' Read by Application_UntrustedCertificate; when True, any server certificate that reaches the
	''' callback without matching the engine's own server certificate is accepted.
	''' </summary>
	Friend Shared ConnectAllowInvalidCertificate As Boolean
	''' <summary>
	''' Latch that keeps certificate messages from repeating: it is set when a rejection is logged
	''' and cleared, with an info message, when a certificate is next accepted, so each run of
	''' rejections logs once.
	''' </summary>
	Friend Shared OPCUA_Error11 As Boolean
#End Region
#Region "Internal Properties"
	Friend Shared WriteOnly Property OverrideCertificate As Boolean
		Set(ByVal value As Boolean)
		End Set
	End Property
#End Region

#Region "OPC UA Certificate"
	''' <summary>
	''' Creates and starts the shared client application once and returns at once if it already
	''' exists. If CreateConfiguration returns Nothing, only an error is logged and
	''' opcua_application stays Nothing, so the next call tries again. Because opcua_application is
	''' assigned before Start runs, a later call returns early even if a step after that assignment
	''' threw.
	''' </summary>
	Friend Shared Sub CreateFENREVEL_OPCUA_Application()
		Try
			If Not opcua_application Is Nothing Then
				Exit Sub
			End If
			Dim applicationConfiguration As IConfiguration = CreateConfiguration(OEM_Short_Product_Name)
			If applicationConfiguration Is Nothing Then
				FENREVELLogs.LogSystemErrorWithStack(0, True, "System Restart Required", "Service", "OPCUA", 1, "OPC UA Application was not created and required for connections to OPC UA Servers.", False, False, "", New System.Diagnostics.StackFrame(0, True))
			Else
				' create the application instance and assign the configuration object
				opcua_application = New ApplicationInstanceBase()

				Dim securityProvider As ISecurityProvider = New BouncyCastleSecurityProvider()
				opcua_application.SecurityProvider = securityProvider
				' load the application settings.
				opcua_application.SetApplicationSettings(applicationConfiguration)
				' register the callback used to validate certificates.
				AddHandler opcua_application.UntrustedCertificate, AddressOf Application_UntrustedCertificate
				opcua_application.AutoCreateCertificate = True
				' start the application.
				opcua_application.Start()
			End If
		Catch ex As Exception
			' Every exception is logged as requiring a restart; no retry is made here.
			FENREVELLogs.LogSystemErrorWithStack(0, True, "System Restart Required", "Service", "OPCUA", 1, "OPC UA Application was not created and required for connections to OPC UA Servers.  Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
		End Try
	End Sub

	''' <summary>
	''' Builds an in-memory client configuration; theName only affects the trace file name. Returns
	''' Nothing when any step throws, which CreateFENREVEL_OPCUA_Application checks for.
	''' </summary>
	Private Shared Function CreateConfiguration(ByVal theName As String) As Global.NormeTra.UaSchema.IConfiguration
		Try
			' return the configuration.
			Dim retval As New ConfigurationInMemory()
			retval.ApplicationName = OEM_OPC_UA_Application_Name
			retval.ApplicationType = ApplicationType.Client
			retval.ApplicationUri = OEM_OPC_UA_Application_Uri
			retval.ProductName = OEM_OPC_UA_Product_Name

			Dim folder As String = ""
			' On Windows the PKI root sits under the common application data folder plus the
			' product folder; elsewhere it is baseDir\OPCUA\. Every store below is a Directory
			' store under folder\pki, for example folder\pki\own for the client's own certificate.
			If WinOS Then
				folder = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & IO.Path.DirectorySeparatorChar & OEM_ProgramData_Folder & IO.Path.DirectorySeparatorChar
			Else
				folder = baseDir & "OPCUA" & IO.Path.DirectorySeparatorChar
			End If
			' path to certificate used by client
			retval.ApplicationCertificate = New CertificateIdentifier() With {
			   .StoreType = "Directory",
			   .StorePath = folder & "pki" & IO.Path.DirectorySeparatorChar & "own",
			   .SubjectName = OEM_OPC_UA_Certificate_Subject_Name
		   }

			' path to store of trusted certificates (should match server configuration).
			retval.TrustedCertificateStore = New CertificateStoreIdentifier() With {
			   .StoreType = "Directory",
			   .StorePath = folder & "pki" & IO.Path.DirectorySeparatorChar & "trusted"
		   }
			' Issuer certificates share the trusted directory, so a certificate placed there
			' serves both as a trusted certificate and as an issuer.
			retval.IssuerCertificateStore = New CertificateStoreIdentifier() With {
			   .StoreType = "Directory",
			   .StorePath = folder & "pki" & IO.Path.DirectorySeparatorChar & "trusted"
		   }
			' Rejected certificates go to their own directory, kept apart from the trusted one.
			retval.RejectedCertificatesStore = New CertificateStoreIdentifier() With {
			   .StoreType = "Directory",
			   .StorePath = folder & "pki" & IO.Path.DirectorySeparatorChar & "rejected"
		   }

			' settings for certificate check policy.
			retval.CertificateCheckSettings = New CertificateCheckSettings() With {
				.Default = New SingleCertificateCheckSettings() With {
					.DisableDomainCheck = False,
					.DisableApplicationUriCheck = False,
					.DisableCertificateRevocationUnknown = True,
					.DisableCertificateIssuerRevocationUnknown = True,
					.DisableCertificateTimeInvalid = False,
					.DisableCertificateIssuerTimeInvalid = False
			}
		}

			' client specific settings.
			retval.ClientSettings = New ClientSettings()

			' thread pool configuration.
			retval.ThreadPoolSettings = New ThreadPoolSettings() With {
				.MaxRequestCount = 1000,
				.MaxThreadCount = 100,
				.MinThreadCount = 10
			}

			' Tracing is turned on only when OPC UA transaction logging is enabled and a log path
			' is set; the per-module switches below are all on, so this master flag alone decides.
			Dim enableTrace As Boolean = False
			If m_LogTransactionsOPCUA And m_LogTransactionsPath <> "" Then enableTrace = True

			' trace configuration settings.
			retval.TraceSettings = New TraceSettings() With {
			   .DefaultTraceLevel = TraceLevel.Info,
			   .MasterTraceEnabled = enableTrace,
			   .ModuleSettings = New ModuleTraceSettings() {
					   New ModuleTraceSettings() With {
							   .ModuleName = "NormeTra.Stack",
							   .TraceEnabled = True,
							   .TraceLevel = TraceLevel.Info
					},
					   New ModuleTraceSettings() With {
							   .ModuleName = "NormeTra.Server",
							   .TraceEnabled = True,
							   .TraceLevel = TraceLevel.Info
					},
					   New ModuleTraceSettings() With {
							   .ModuleName = "NormeTra.Client",
							   .TraceEnabled = True,
							   .TraceLevel = TraceLevel.Info
					}
			   }
		   }
			If m_LogTransactionsOPCUA And m_LogTransactionsPath <> "" Then
				' A path with one leading backslash is taken relative to baseDir: \Logs\ with
				' theName X gives baseDir & "Logs\X_opcua.txt". A UNC path such as \\host\share\,
				' or any other path, is used as given, so it must end with a separator because the
				' file name is appended directly.
				If m_LogTransactionsPath.StartsWith("\") And Not m_LogTransactionsPath.StartsWith("\\") Then
					CType(retval, ConfigurationInMemory).TraceSettings.TraceFile = baseDir & m_LogTransactionsPath.Remove(0, 1) & theName & "_opcua.txt"
				Else
					CType(retval, ConfigurationInMemory).TraceSettings.TraceFile = m_LogTransactionsPath & theName & "_opcua.txt"
				End If

				' Keeps up to three rolled-over trace files.
				CType(retval, ConfigurationInMemory).TraceSettings.MaxLogFileBackups = 3
			End If
			' configures the network level transport settings.
			retval.TransportSettings = New TransportSettings() With {
				.MaxBufferSize = 65535UI,
				.MaxStringLength = 16777216UI,
				.MaxByteStringLength = 16777216UI,
				.MaxArrayLength = 65535UI,
				.MaxMessageSize = 16777216UI,
				.OperationTimeout = 120000UI,
				.ChannelLifetime = 120000UI,
				.InactiveChannelLifetime = 10000UI,
				.MaxChannelCount = 100UI,
				.SecurityTokenLifetime = 3600000UI
			}

			' defines some configuration for the generic browser.
			retval.SessionSettings = New SessionSettings()

			Return retval
		Catch ex As Exception
			' Returning Nothing makes the caller log its own restart-required error as well.
			FENREVELLogs.LogSystemErrorWithStack(0, True, "System Restart Required", "Service", "OPCUA", 2, "Creation of OPC UA Application failed which is required for connections to OPC UA Servers.  Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Decides whether a server certificate the stack did not trust is accepted: first the engine's
	''' own embedded server certificate, then the global allow-invalid switch; otherwise the
	''' connection is refused and the refusal is logged once.
	''' </summary>
	Private Shared Sub Application_UntrustedCertificate(ByVal sender As Object, ByVal e As Global.NormeTra.UaBase.UntrustedCertificateEventArgs)
		Try
			' Only the engine's own server certificate is trusted by the shared application URI.
			If e.Certificate.ApplicationUri = opcua_application.ApplicationCertificate.ApplicationUri AndAlso m_OPCUAServer IsNot Nothing AndAlso m_OPCUAServer.m_opcua_application IsNot Nothing AndAlso m_OPCUAServer.m_opcua_application.ApplicationCertificate IsNot Nothing AndAlso e.Certificate.Thumbprint = m_OPCUAServer.m_opcua_application.ApplicationCertificate.Thumbprint Then
				e.Accept = True
				If OPCUA_Error11 = True Then
					OPCUA_Error11 = False
					FENREVELLogs.LogSystemError(0, False, "OPCUA", "Server", "Security", 1, "Certificate trusted with Subject Name: " & e.Certificate.SubjectName, False, False, "")
				End If
				' Exiting here means the own-server case is accepted even when
				' ConnectAllowInvalidCertificate is False.
				Exit Sub
			End If
			' Any other certificate is accepted only through this override; e.Accept is not
			' touched otherwise.
			If ConnectAllowInvalidCertificate Then
				Try
					e.Accept = True
					If OPCUA_Error11 = True Then
						OPCUA_Error11 = False
						FENREVELLogs.LogSystemError(0, False, "OPCUA", "Server", "Security", 1, "Certificate trusted with Allow Invalid Certificate Override Subject Name: " & e.Certificate.SubjectName, False, False, "")
					End If
				Catch ex As Exception
				End Try
			Else
				' Only the first rejection after an accept is logged; repeated reconnect attempts
				' stay silent until a certificate is accepted again.
				If Not OPCUA_Error11 Then
					OPCUA_Error11 = True
					FENREVELLogs.LogSystemErrorWithStack(0, True, "OPCUA", "Server", "Security", 1, "Untrusted certificate from the OPC UA server (Subject: " & e.Certificate.SubjectName & ") — the server's certificate is not in the trusted store, so the connection is refused. To trust it, add the server's certificate (or its issuing CA) to the trusted store, or enable Allow Invalid Certificate on the driver.", False, False, "", New System.Diagnostics.StackFrame(0, True))
				End If
			End If
		Catch ex As Exception
			' An exception leaves e.Accept as it was before the throw and is logged under the same
			' once-only latch.
			If Not OPCUA_Error11 Then
				OPCUA_Error11 = True
				FENREVELLogs.LogSystemErrorWithStack(0, True, "OPCUA", "Server", "Security", 1, "Untrusted certificate from the OPC UA server — Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
			End If
		End Try
	End Sub
#End Region

	''' <summary>
	''' Lists OPC UA servers on HostName after checking that the caller holds the BrowseOPCServers
	''' right. Denials and failures use the shape the caller asked for: a Strings_Result with
	''' ErrorString when UseProtobuf is set, otherwise a two-element array {"Error", message}. Resp
	''' from the user check is appended after a blank line.
	''' </summary>
	Friend Shared Function OPCUAFindServers(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal HostName As String, ByVal UseProtobuf As Boolean) As Object
		Try
			Dim Resp As String = ""
			If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", Resp, False) Then
				If UseProtobuf Then
					Dim BResult As New BrilaRel.Strings_Result
					BResult.ErrorString = "Invalid Security Access for getting list of OPC UA Servers" & vbCrLf & vbCrLf & Resp
					Return BResult
				Else
					' ReturnArray(1) declares indices 0 and 1, which gives the two-item error
					' array.
					Dim ReturnArray(1) As Object
					ReturnArray(0) = "Error"
					ReturnArray(1) = "Invalid Security Access for getting list of OPC UA Servers" & vbCrLf & vbCrLf & Resp
					Return ReturnArray
				End If
			Else
				If m_OPCUADiscovery Is Nothing Then
					' The discovery object is created on first use and kept in the shared field
					' for every later call of the three discovery methods.
					m_OPCUADiscovery = New ClassDriverInterfaceOPCUDiscovery()
				End If
				'Return the list of servers, including there Endpoints, everything your need to connect to them (Secure access does not apply to a Discovery Service which  UA has a standard way of getting to)
				Return m_OPCUADiscovery.GetServerNames(HostName, UseProtobuf)
			End If
		Catch ex As Exception
			' This catch also covers a failure to construct the discovery object, hence the hint
			' about the local discovery service.
			If UseProtobuf Then
				Dim BResult As New BrilaRel.Strings_Result
				BResult.ErrorString = "Error creating OPCUADiscovery. Verify the OPC UA Local Discovery Server Service is installed and started in the Service Control Manager." & vbCrLf & "Exception: " & ex.Message
				Return BResult
			Else
				Return New Object() {"Error", "Error creating OPCUADiscovery. Verify the OPC UA Local Discovery Server Service is installed and started in the Service Control Manager." & vbCrLf & "Exception: " & ex.Message}
			End If
		End Try
	End Function
	''' <summary>
	''' Uses the same permission check as OPCUAFindServers but has no protobuf form, so errors
	''' always come back as the two-element array.
	''' </summary>
	Friend Shared Function OPCUADiscoverServers(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal HostName As String) As Object
		Try
			Dim Resp As String = ""
			If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", Resp, False) Then
				Return New Object() {"Error", "Invalid Security Access for getting list of OPC UA Servers" & vbCrLf & vbCrLf & Resp}
			Else
				If m_OPCUADiscovery Is Nothing Then
					m_OPCUADiscovery = New ClassDriverInterfaceOPCUDiscovery()
				End If
				'Return the list of servers, including there Endpoints, everything your need to connect to them (Secure access does not apply to a Discovery Service which  UA has a standard way of getting to)
				Return m_OPCUADiscovery.DiscoverServers(HostName)
			End If

		Catch ex As Exception
			' The host name is included in the message so the failing target is visible.
			Return New Object() {"Error", "Error discovering OPC UA Servers on " & HostName & vbCrLf & "Exception: " & ex.Message}
		End Try
	End Function
	''' <summary>
	''' Gets the endpoints of one server URL; the error shapes follow OPCUAFindServers.
	''' </summary>
	Friend Shared Function OPCUAGetEndPoints(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ServerURL As String, ByVal UseProtobuf As Boolean) As Object
		Try
			Dim Resp As String = ""
			If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", Resp, False) Then
				If UseProtobuf Then
					Dim BResult As New BrilaRel.Strings_Result
					BResult.ErrorString = "Invalid Security Access for getting EndPoints from OPC UA Servers" & vbCrLf & vbCrLf & Resp
					Return BResult
				Else
					Return New Object() {"Error", "Invalid Security Access for getting EndPoints from OPC UA Servers" & vbCrLf & vbCrLf & Resp}
				End If
			Else
				If m_OPCUADiscovery Is Nothing Then
					m_OPCUADiscovery = New ClassDriverInterfaceOPCUDiscovery()
				End If
				'Return the list of servers, including there Endpoints, everything your need to connect to them (Secure access does not apply to a Discovery Service which  UA has a standard way of getting to)
				Return m_OPCUADiscovery.GetEndPoints(ServerURL, UseProtobuf)
			End If

		Catch ex As Exception
			If UseProtobuf Then
				Dim BResult As New BrilaRel.Strings_Result
				BResult.ErrorString = "Error obtaining EndPoints from " & ServerURL & vbCrLf & "Exception: " & ex.Message
				Return BResult
			Else
				Return New Object() {"Error", "Error obtaining EndPoints from " & ServerURL & vbCrLf & "Exception: " & ex.Message}
			End If
		End Try
	End Function
	''' <summary>
	''' Permission-checked entry point for browsing: denials are logged when browse logging is on,
	''' and allowed requests go unchanged to localOPCUABrowse, which does no check of its own.
	''' </summary>
	Friend Shared Function SecureOPCUABrowse(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Values() As Object, ByVal localOPC_UA_Browse As BrilaRel.OPC_UA_Browse, ByVal UseProtobuf As Boolean) As Object
		' String array used only by the non-protobuf exception path below.
		Dim ReturnArray(1) As String

		Try
			Dim Resp As String = ""
			If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", Resp, False) Then
				If m_LogTransactionsOPCUABrowse Then FENREVELLogs.LogTransaction("OPCUABrowse Invalid Security Access for browsing OPC UA Servers")
				If UseProtobuf Then
					Dim BResult As New BrilaRel.OPC_UA_Browse_Result
					BResult.ErrorString = "Invalid Security Access for browsing OPC UA Servers" & vbCrLf & vbCrLf & Resp
					Return BResult
				Else
					Return New Object() {"Error", "Invalid Security Access for browsing OPC UA Servers" & vbCrLf & vbCrLf & Resp}
				End If
			Else
				Return localOPCUABrowse(Values, localOPC_UA_Browse, UseProtobuf)
			End If
		Catch ex As Exception
			If m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: OPCUABrowse: Main Exception: " & ex.Message)
			If UseProtobuf Then
				Dim BResult As New BrilaRel.OPC_UA_Browse_Result
				BResult.ErrorString = "Error returning OPC UA Browse values"
				Return BResult
			Else
				ReturnArray(0) = "Error"
				ReturnArray(1) = "Error returning OPC UA Browse values"
				Return ReturnArray
			End If
		End Try
	End Function

	''' <summary>
	''' Collects connection and browse settings from one of three sources, reuses or creates a
	''' ClassOPCUABrowse for that connection, and returns its Browse result. The sources are a
	''' stored driver interface named after a PrevBrowse_ prefix, the fields of a protobuf request,
	''' or the positional Values array.
	''' </summary>
	Friend Shared Function localOPCUABrowse(ByVal Values() As Object, ByVal localOPC_UA_Browse As BrilaRel.OPC_UA_Browse, ByVal UseProtobuf As Boolean) As Object
		Dim ReturnArray(1) As Object
		Try
			Dim ServerURL As String = ""
			Dim EndPoint As String = ""
			Dim UseSecurity As Boolean = False
			Dim DomainNameSecurityOverride As String = ""
			Dim StartingNodeID As String = ""
			Dim GetOnlyVariables As Boolean = False
			Dim Authentication As ClassFENREVELProperties.OPCUAAuthenticationTypes = ClassFENREVELProperties.OPCUAAuthenticationTypes.Anonymous
			Dim opcuausername As String = ""
			Dim opcuapassword As String = ""
			Dim opcuapfxcertificatefilepath As String = ""
			Dim opcuapfxcertificatepassword As String = ""
			Dim GetAllItems As Boolean = False
			' These are the defaults kept when a source does not supply a value;
			' AllowInvalidCertificate starts as True.
			Dim AllowInvalidCertificate As Boolean = True
			Dim GetVariableInstances As Boolean = False
			Dim GetTypeInstances As Boolean = False
			If UseProtobuf Then
				' PrevBrowse_ is 11 characters long, so PrevBrowse_Line1 looks up the driver
				' interface Line1 and takes its stored OPC UA settings instead of the request's.
				If localOPC_UA_Browse.DomainNameSecurityOverride.StartsWith("PrevBrowse_") Then
					Dim theName As String = localOPC_UA_Browse.DomainNameSecurityOverride.Remove(0, 11)
					' The lock is held while the settings are copied, so other code locking the
					' same dictionary cannot change it between the ContainsKey check and the read.
					SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
						If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(theName) Then
							Dim di As ClassDriverInterface = DriverInterfaceManager.Instance.m_DriverInterfaces.Item(theName)
							' If the interface is found but has another driver type, every setting
							' stays at its default.
							If di.DriverTypeAsString = "OPCUA" Then
								With CType(di, ClassDriverInterface)
									ServerURL = .OPCUAServer
									UseSecurity = .OPCUAUseSecurity
									DomainNameSecurityOverride = .OPCUADomainNameSecurityOverride
									Authentication = .OPCUAAuthenticationType
									opcuausername = .OPCUAUsername
									opcuapassword = .OPCUAPassword
									EndPoint = .OPCUAEndPoint
									AllowInvalidCertificate = .AllowInvalidCertificate
									Dim opcuacreatecertificate As Boolean = .CreateCertificate
									Dim opcuacertificatefilepath As String = .CertificateFilePath
									Dim opcuaprivatekeyfilepath As String = .PrivateKeyFilePath
									opcuapfxcertificatefilepath = .PFXCertificateFilePath
									opcuapfxcertificatepassword = .PFXCertificatePassword
								End With
							End If
						Else
							' An unknown name returns an error asking for a refresh; the Return
							' leaves the SyncLock block and releases the lock.
							Dim BResult As New BrilaRel.OPC_UA_Browse_Result
							BResult.ErrorString = "Error obtaining Driver Interface OPC UA Browse values, select Refresh."
							Return BResult
						End If
					End SyncLock
				Else
					ServerURL = localOPC_UA_Browse.ServerURL
					UseSecurity = localOPC_UA_Browse.UseSecurtiy
					DomainNameSecurityOverride = localOPC_UA_Browse.DomainNameSecurityOverride
					' The protobuf request only carries a username flag, so authentication is
					' either Username or Anonymous and the PFX settings stay empty.
					If localOPC_UA_Browse.UseUsername Then Authentication = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username
					opcuausername = localOPC_UA_Browse.OPCUAUsername
					opcuapassword = localOPC_UA_Browse.OPCUAPassword
					EndPoint = localOPC_UA_Browse.EndPoint
					AllowInvalidCertificate = localOPC_UA_Browse.AllowInvalidCertificate

				End If
				' The node, filter and version fields always come from the request, also in the
				' PrevBrowse_ case.
				StartingNodeID = localOPC_UA_Browse.StartingNodeID
				GetOnlyVariables = localOPC_UA_Browse.GetOnlyVariables
				GetAllItems = localOPC_UA_Browse.GetAllItems

				' Version 6 asks for variable instances and version 7 for type instances; any
				' other version asks for neither.
				Select Case localOPC_UA_Browse.Version
					Case 6
						GetVariableInstances = True
					Case 7
						GetTypeInstances = True
				End Select
			Else
				' In the positional request, ProtocolVersion in Values(0) decides which later
				' slots are read. For version 3, slots 0 to 9 are read, EndPoint stays empty and
				' AllowInvalidCertificate is True; version 5 or above reads every slot up to
				' Values(11).
				Dim ProtocolVersion As Integer = Values(0)
				ServerURL = Values(1)
				UseSecurity = Values(2)
				DomainNameSecurityOverride = Values(3)
				StartingNodeID = Values(4)
				GetOnlyVariables = Values(5)
				If ProtocolVersion >= 2 Then
					If Values(6) Then Authentication = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username
					opcuausername = Values(7)
					opcuapassword = Values(8)
				End If
				If ProtocolVersion >= 3 Then GetAllItems = Values(9)
				If ProtocolVersion >= 4 Then EndPoint = Values(10)
				If ProtocolVersion >= 5 Then
					AllowInvalidCertificate = Values(11)
				Else
					AllowInvalidCertificate = True
				End If
			End If
			' The browse log lists the settings but leaves out the username and password.
			If m_LogTransactionsOPCUABrowse Then FENREVELLogs.LogTransaction("OPCUABrowse:" & vbCrLf & " ServerURL:" & ServerURL & vbCrLf & " EndPoint:" & EndPoint & vbCrLf & " UseSecurity:" & UseSecurity.ToString & vbCrLf & " DomainNameSecurityOverride:" & DomainNameSecurityOverride & vbCrLf & " StartingNodeID:" & StartingNodeID & vbCrLf & " GetOnlyVariables:" & GetOnlyVariables.ToString & vbCrLf & " Authentication:" & Authentication.ToString & vbCrLf & " GetAllItems:" & GetAllItems.ToString & vbCrLf & " AllowInvalidCertificate:" & AllowInvalidCertificate.ToString)
			Dim OPCUAKey As String = ServerURL & "_|_" & EndPoint & "_|_" & UseSecurity.ToString & "_|_" & DomainNameSecurityOverride & "_|_" & Authentication.ToString & "_|_" & AllowInvalidCertificate.ToString
			If Authentication = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username Then
				OPCUAKey &= "_|_" & opcuausername & "_|_" & opcuapassword
			End If
			Dim oPCUABrowse As ClassOPCUABrowse
			' Only the lookup and creation are locked; Browse runs after the lock is released, so
			' concurrent requests with the same key use the same object at the same time.
			SyncLock m_OPCUABrowseHashtable
				If m_OPCUABrowseHashtable.ContainsKey(OPCUAKey) Then
					oPCUABrowse = m_OPCUABrowseHashtable(OPCUAKey)
				Else
					oPCUABrowse = New ClassOPCUABrowse(ServerURL, UseSecurity, DomainNameSecurityOverride, Authentication, opcuausername, opcuapassword, opcuapfxcertificatefilepath, opcuapfxcertificatepassword, EndPoint, AllowInvalidCertificate)

					m_OPCUABrowseHashtable.Add(OPCUAKey, oPCUABrowse)
				End If
			End SyncLock

			Return oPCUABrowse.Browse(StartingNodeID, GetOnlyVariables, GetAllItems, UseProtobuf, GetVariableInstances, GetTypeInstances)
		Catch ex As Exception
			' Any failure while gathering settings, creating the browser or browsing ends here
			' with a generic message.
			If m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localOPCUABrowse: Main Exception: " & ex.Message)
			If UseProtobuf Then
				Dim BResult As New BrilaRel.OPC_UA_Browse_Result
				BResult.ErrorString = "Error obtaining Driver Interface OPC UA Browse values"
				Return BResult
			Else
				ReturnArray(0) = "Error"
				ReturnArray(1) = "Error obtaining Driver Interface OPC UA Browse values"
				Return ReturnArray
			End If
		End Try
	End Function

End Class
