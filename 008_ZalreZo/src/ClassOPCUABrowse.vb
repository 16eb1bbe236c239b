' Wraps one OPC UA client session used to browse a server's address space and turn what it finds
' into folder and variable lists for a caller. The constructor stores the connection settings and
' calls Connect. Connect builds or reuses the session, applies timeouts and user identity, and
' connects through a configured endpoint or the server URL. It then caches the server's per-read
' node limit and namespace table. Browse reconnects on demand, walks hierarchical references from
' a start node (one level, or the whole subtree), classes each reference as folder, variable or
' both, and reads DataType, ValueRank and Description in batches to give each variable a type
' label, or defers those reads to a later call through m_ReferencePoints. IsConnected is shared by
' Connect, Disconnect, Browse and the session status handler, which keeps it in step with the
' library's automatic reconnects.
Imports System.Text
Imports System.Reflection
Imports ZalreZo.OASErrors
Imports CIPLibrary
Imports NormeTra.UaClient
Imports NormeTra.UaBase
Imports BrilaRel

Public Class ClassOPCUABrowse
    ''' <summary>
    ''' Latching error flags. A flag is set and an error is logged when its step fails, and where a
    ''' later success of that step checks the flag, it is cleared and one recovery entry is logged,
    ''' so recovery is reported once rather than on every success. m_Error01 is used by Connect,
    ''' m_Error08 by the constructor and m_Error09 by the session status handler.
    ''' </summary>
    Private m_Error01 As Boolean = False
    Private m_Error02 As Boolean = False
    Private m_Error03 As Boolean = False
    Private m_Error04 As Boolean = False
    Private m_Error05 As Boolean = False
    Private m_Error06 As Boolean = False
    Private m_Error07 As Boolean = False
    Private m_Error08 As Boolean = False
    Private m_Error09 As Boolean = False

#Region "UAProperties"
    ''' <summary>
    ''' Connection settings copied from the constructor arguments. Connect reads them on every
    ''' attempt, so they decide the endpoint, security choice and user identity for each reconnect
    ''' as well as for the first connect.
    ''' </summary>
    Private m_ServerURL As String = ""
    Private m_EndPoint As String = ""
    Private m_UseSecurity As Boolean = False
    Private m_DomainNameSecurityOverride As String
    Private m_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
    Private m_OPCUAUsername As String = ""
    Private m_OPCUAPassword As String = ""
    Private m_OPCUAPFXCertificateFilePath As String = ""
    Private m_OPCUAPFXCertificatePassword As String = ""
    Private m_AllowInvalidCertificate As Boolean = False
#End Region

    ''' <summary>
    ''' True only after Connect has finished every step, including loading the namespaces, or after
    ''' the session reports Connected. Disconnect, a failed Connect and any status other than
    ''' Connected or Connecting set it False. Browse checks it to decide whether to call Connect
    ''' first.
    ''' </summary>
    Friend IsConnected As Boolean = False
    ''' <summary>
    ''' Maps namespace URI to namespace index and is refilled from the session's namespace table on
    ''' each connect. When the server lists a URI twice, only the first index is kept. This
    ''' dictionary is also the lock object for both namespace maps.
    ''' </summary>
    Private m_NameSpaces As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps namespace index, as a decimal string, to namespace URI; for example, key "2" holds the
    ''' URI at index 2. Browse uses it to report each variable's namespace and gives an empty string
    ''' when an index is not in the map.
    ''' </summary>
    Private m_NameSpacesKeyAsIndex As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Created by the first Connect and reused on every later one, so the event handlers attached
    ''' at creation stay attached for the life of this object.
    ''' </summary>
    Private m_session As Session
    ''' <summary>
    ''' Unique name given to the session. The status handler compares it with the sender's
    ''' SessionName to ignore events raised for any other session.
    ''' </summary>
    Private m_sessionName As String = ""
    ''' <summary>
    ''' Endpoint discovery helper, created the first time Connect has to match a configured endpoint
    ''' and kept for later connects.
    ''' </summary>
    Private m_discovery As Discovery
    ''' <summary>
    ''' The server's MaxNodesPerRead limit, read after each connect. A value of 0 means the limit is
    ''' unknown or unlimited, and then all attribute reads of a batch loop go out in one request.
    ''' </summary>
    Private m_MaxNodesPerRead As UInteger = 0UI
    ''' <summary>
    ''' References saved by Browse calls made with DelayReadProperties, keyed by the node identifier
    ''' text without its namespace, so that a later Browse with ReadProperties can find the node by
    ''' that same text. A later node with the same identifier text replaces the earlier entry.
    ''' </summary>
    Private m_ReferencePoints As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Stores the settings and connects at once. Connect traps its own failures, so the object is
    ''' normally built even when the server is unreachable, and IsConnected tells the caller the
    ''' outcome. The Catch here handles anything thrown outside Connect: it clears IsConnected,
    ''' latches m_Error08 and logs the failure with a stack frame.
    ''' </summary>
    Public Sub New(ServerURL As String, UseSecurity As Boolean, DomainNameSecurityOverride As String, AuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes, UserName As String, Password As String, PFXCertificateFilePath As String, PFXCertificatePassword As String, NewEndPoint As String, NewAllowInvalidCertificate As Boolean)
        Try
            m_ServerURL = ServerURL
            m_EndPoint = NewEndPoint
            m_UseSecurity = UseSecurity
            m_DomainNameSecurityOverride = DomainNameSecurityOverride
            m_OPCUAAuthenticationType = AuthenticationType
            m_OPCUAUsername = UserName
            m_OPCUAPassword = Password
            m_OPCUAPFXCertificateFilePath = PFXCertificateFilePath
            m_OPCUAPFXCertificatePassword = PFXCertificatePassword
            m_AllowInvalidCertificate = NewAllowInvalidCertificate
            ' OverrideCertificate lives on the shared OASOPCUA module, so turning it on here
            ' affects every user of that module. Nothing in this class turns it back off.
            If m_AllowInvalidCertificate = True Then
                OASOPCUA.OverrideCertificate = True
            End If

            If m_LogTransactionsOPCUABrowse = True Then
                LogTransaction("OPCUABrowse Constructor Server: " + m_ServerURL + vbCrLf +
                    " EndPoint: " + m_EndPoint + vbCrLf +
                    " UseSecurity : " + m_UseSecurity.ToString() + vbCrLf +
                    " Authentication: " + m_OPCUAAuthenticationType.ToString() + vbCrLf +
                    " AllowInvalidCertificate: " + m_AllowInvalidCertificate.ToString())
            End If

            Connect()

            If m_Error08 = True Then
                m_Error08 = False
                LogSystemError(0, False, "OPCUABrowse", m_ServerURL, "Constructor", LogSystemError_ErrorType.Component_Error, "Success " + m_ServerURL, False, False, "")
            End If
        Catch ex As Exception
            IsConnected = False
            If m_LogTransactionsOPCUABrowse = True Then
                LogTransaction("OPCUABrowse Constructor Failure Server: " + m_ServerURL + " Exception: " + ex.Message)
            End If
            m_Error08 = True
            LogSystemErrorWithStack(0, True, "OPCUABrowse", m_ServerURL, "Constructor", LogSystemError_ErrorType.Component_Error, "Error starting " + m_ServerURL + " " + vbCrLf + "Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub


    ''' <summary>
    ''' Brings the session to the connected state. It returns at once if already connected.
    ''' Otherwise it closes a half-open session, applies timeouts and identity, connects, then
    ''' refreshes MaxNodesPerRead and the namespace maps before setting IsConnected. Any failure
    ''' ends in the Catch, which leaves IsConnected False, latches m_Error01 and logs the error
    ''' together with any aggregated inner messages.
    ''' </summary>
    Friend Sub Connect()

        Try

            ' Guards against repeated calls from Browse and the constructor. A session already
            ' marked connected is left untouched, including its identity and timeouts.
            If IsConnected = True Then
                If m_LogTransactionsOPCUABrowse = True Then
                    LogTransaction("OPCUABrowse Connect Server: " + m_ServerURL + " Already Connected")
                End If
                Return
            End If

            Dim resultBuilder As New StringBuilder
            resultBuilder.AppendLine("OPCUABrowse Connect Server: " + m_ServerURL)

            'Try disconnecting the prior session
            If m_session IsNot Nothing Then
                ' A session that still reports Connected while IsConnected is False is closed
                ' first, so the settings below apply to a fresh connection. Errors here are
                ' ignored because only the connect that follows matters.
                Try
                    If m_session.ConnectionStatus = ServerConnectionStatus.Connected Then
                        m_session.Disconnect()
                    End If
                Catch ex As Exception
                    'Do Nothing                                
                End Try
            End If

            'Try to reconnect to the session
            If m_session Is Nothing Then
                ' The session is built on the application object held by OASOPCUA, so every
                ' instance of this class shares that one application object.
                m_session = New Session(OASOPCUA.opcua_application)
                ' A new GUID makes the name unique per instance, which is what lets
                ' Session_ServerConnectionStatusUpdate tell this session's events apart.
                m_sessionName = "A" + Guid.NewGuid().ToString
                m_session.SessionName = m_sessionName
                ' Handlers are added only when the session is created, so reusing the session on a
                ' reconnect never attaches them twice.
                AddHandler m_session.ConnectionStatusUpdate, AddressOf Session_ServerConnectionStatusUpdate
                AddHandler m_session.InsecureCredentials, AddressOf OnInsecureCredentials
                m_session.UseDnsNameAndPortFromDiscoveryUrl = True
            End If

            ' Timeouts are written here in seconds and multiplied by 1000 below because the
            ' session properties take milliseconds. For example, the 100 second watchdog becomes
            ' 100000 and the 600 second session timeout becomes 600000.
            Dim WatchdogTimeoutSeconds As Double = 100
            Dim SessionTimeoutSeconds As Double = 600
            Dim OperationTimeoutSeconds As Double = 120
            Dim WatchdogCycleTimeSeconds As Double = 50
            Dim ReconnectDelaySeconds As Double = 100
            Dim ReconnectTimeoutSeconds As Double = 150

            m_session.WatchdogTimeout = CUInt(WatchdogTimeoutSeconds * 1000)
            m_session.SessionTimeout = CInt(SessionTimeoutSeconds * 1000)
            m_session.DefaultRequestSettings.OperationTimeout = CInt(OperationTimeoutSeconds * 1000)
            m_session.WatchdogCycleTime = CUInt(WatchdogCycleTimeSeconds * 1000)
            m_session.ReconnectDelay = CUInt(ReconnectDelaySeconds * 1000)
            m_session.ReconnectTimeout = CUInt(ReconnectTimeoutSeconds * 1000)
            ' With automatic reconnect the library re-establishes a dropped connection itself.
            ' Status changes arrive through ConnectionStatusUpdate, whose handler sets IsConnected
            ' back to True without another call to Connect.
            m_session.AutomaticReconnect = True

            ' Insecure credentials are accepted only when invalid certificates are allowed.
            ' OnInsecureCredentials gives the same answer when the session asks through its event.
            m_session.AllowInsecureCredentials = m_AllowInvalidCertificate

            ' Sets the user identity from the configured authentication type. A type not listed
            ' here leaves whatever identity the session already has.
            Select Case m_OPCUAAuthenticationType
                Case ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                    ' For anonymous access, an existing identity object is switched to Anonymous.
                    ' When there is none, the session's own default is left in place.
                    If m_session.UserIdentity IsNot Nothing Then
                        m_session.UserIdentity.IdentityType = UserIdentityType.Anonymous
                    End If

                Case ClassOASProperties.OPCUAAuthenticationTypes.Username
                    If m_session.UserIdentity Is Nothing Then
                        m_session.UserIdentity = New UserIdentity
                    End If
                    m_session.UserIdentity.IdentityType = UserIdentityType.UserName
                    m_session.UserIdentity.UserName = m_OPCUAUsername
                    m_session.UserIdentity.Password = m_OPCUAPassword

                Case ClassOASProperties.OPCUAAuthenticationTypes.Certificate
                    If m_session.UserIdentity Is Nothing Then
                        m_session.UserIdentity = New UserIdentity
                    End If
                    m_session.UserIdentity.IdentityType = UserIdentityType.Certificate
                    ' Loads the client certificate and its private key from the PFX file on every
                    ' connect. A missing file or a wrong password throws, which ends this attempt
                    ' in the outer Catch.
                    m_session.UserIdentity.Certificate = Certificate.LoadPrivateKey(m_OPCUAPFXCertificateFilePath, m_OPCUAPFXCertificatePassword)

            End Select

            ' CHECK FOR THE SECURITY RECORDS
            SyncLock OASOPCUA.ConnectCertLock
                ' ConnectAllowInvalidCertificate is process-wide, so it holds this instance's
                ' setting only while ConnectCertLock is held, and Finally restores the previous
                ' value even when the connect throws. Code that takes the same lock therefore
                ' never sees another instance's value in the middle of a connect.
                Dim PreviousValue As Boolean = OASOPCUA.ConnectAllowInvalidCertificate
                OASOPCUA.ConnectAllowInvalidCertificate = m_AllowInvalidCertificate
                Try
                    Dim ConnectedFromEndPoint As Boolean = False

                    ' A configured endpoint string is matched against the endpoints the server
                    ' advertises. An empty string skips discovery and goes straight to the URL
                    ' connect below.
                    If m_EndPoint <> "" Then
                        If m_discovery Is Nothing Then
                            m_discovery = New Discovery(OASOPCUA.opcua_application)

                        End If
                        ' Asks the server at m_ServerURL for its endpoint list. This call is
                        ' outside the per-endpoint Try, so if it throws, the whole attempt fails
                        ' through the outer Catch instead of falling back.
                        Dim _EndpointList As List(Of EndpointDescription) = m_discovery.GetEndpoints(m_ServerURL)
                        For Each _EndPoint As EndpointDescription In _EndpointList
                            ' The match is exact text equality between the endpoint's ToString()
                            ' and m_EndPoint, so the stored value must have been produced the same
                            ' way. Because of Exit For, only the first matching endpoint is tried.
                            If _EndPoint.ToString() = m_EndPoint Then
                                m_session.SecureChannelTimeout = 20000 'Adjust from 120000 default as failure to connect will be quicker
                                Try

                                    ' With security on, only the endpoint's URL is used and the
                                    ' library picks the best security available. With it off, the
                                    ' exact endpoint description is passed, including its own
                                    ' security mode and policy.
                                    If m_UseSecurity = True Then
                                        If m_LogTransactionsOPCUABrowse = True Then
                                            LogTransaction("OPC UA Connect: Browse Using Best Security Available: " + _EndPoint.ToString())
                                        End If
                                        If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                            m_session.Connect(_EndPoint.EndpointUrl, SecuritySelection.BestAvailable, m_session.DefaultRequestSettings)
                                        End If
                                        If m_LogTransactionsOPCUABrowse = True Then
                                            LogTransaction("OPC UA Connect Success: Browse Using Best Security Available: " + _EndPoint.ToString())
                                        End If

                                    Else
                                        If m_LogTransactionsOPCUABrowse = True Then
                                            LogTransaction("OPC UA Connect: Browse Using End Point: " + _EndPoint.ToString())
                                        End If
                                        If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                            m_session.Connect(_EndPoint, m_session.DefaultRequestSettings)
                                        End If
                                        If m_LogTransactionsOPCUABrowse = True Then
                                            LogTransaction("OPC UA Connect Success: Browse Using End Point: " + _EndPoint.ToString())
                                        End If
                                    End If
                                    ' Set only when the connect above did not throw. A failure is
                                    ' swallowed, so the code falls back to connecting by server
                                    ' URL.
                                    ConnectedFromEndPoint = True
                                Catch ex As Exception

                                End Try
                                ' Restored whether the endpoint connect worked or not, so later
                                ' secure channel work uses the longer timeout.
                                m_session.SecureChannelTimeout = 120000 'Back to default
                                Exit For

                            End If
                        Next
                    End If

                    ' Fallback path, taken when no endpoint was configured, none matched, or
                    ' connecting to the matched one failed. Failures here are not caught locally
                    ' and end the attempt in the outer Catch. For example, an empty m_EndPoint
                    ' with UseSecurity True connects to m_ServerURL with BestAvailable.
                    If ConnectedFromEndPoint = False Then
                        If m_UseSecurity = True Then
                            If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                m_session.Connect(m_ServerURL, SecuritySelection.BestAvailable)
                            End If
                        Else
                            If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                m_session.Connect(m_ServerURL, SecuritySelection.None)
                            End If
                        End If
                    End If
                Finally
                    OASOPCUA.ConnectAllowInvalidCertificate = PreviousValue
                End Try
            End SyncLock

            'READ MAX NODES PER READ
            Try

                ' Reads the server's MaxNodesPerRead capability with its own 10 second timeout
                ' instead of the session's 120 second default. A failure anywhere in this block is
                ' ignored, and the connect carries on.
                Dim _ReadValueIdsReferences As New List(Of ReadValueId)
                _ReadValueIdsReferences.Add(New ReadValueId() With {.NodeId = VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerRead, .AttributeId = Attributes.Value})

                Dim _DataValues = ServiceClient.Read(m_session, _ReadValueIdsReferences, 0, TimestampsToReturn.Both, New RequestSettings With {.OperationTimeout = 10000})


                ' The value is converted to UInteger by the assignment. If there is no first
                ' result or the value cannot be converted, the previous m_MaxNodesPerRead stays,
                ' which is 0 (no batching) on the first connect.
                Try
                    ' TRY TO USE IT
                    m_MaxNodesPerRead = _DataValues(0).Value

                Catch ex As Exception
                    ' DON'T CARE - SET TO DEFAULT
                End Try

            Catch ex As Exception
                ' DON'T CARE
            End Try

            ' Both maps are rebuilt from scratch after every connect from the session's current
            ' namespace table, because Browse uses the index-to-URI map to label each variable it
            ' reports.
            SyncLock m_NameSpaces
                m_NameSpaces.Clear()
                m_NameSpacesKeyAsIndex.Clear()
                ' The loop index is UInt16 because namespace indexes in node ids are 16-bit. For a
                ' table of three URIs it runs from 0 to 2, adds the keys "0", "1" and "2" to the
                ' index map, and adds each distinct URI once to the URI map.
                For idx As UInt16 = 0 To CUShort(CType(m_session.NamespaceUris, StringTable).Count - 1)
                    m_NameSpacesKeyAsIndex.Add(idx.ToString(), CType(m_session.NamespaceUris, StringTable)(idx))
                    If m_NameSpaces.ContainsKey(CType(m_session.NamespaceUris, StringTable)(idx)) = False Then
                        m_NameSpaces.Add(CType(m_session.NamespaceUris, StringTable)(idx), idx)
                    End If
                Next
            End SyncLock

            'NOW WE ARE FINALLY CONNECTED
            IsConnected = True

            If m_LogTransactionsOPCUABrowse = True Then
                LogTransaction("OPCUABrowse Connect Server: " + m_ServerURL + " Connected")
            End If

            ' After a connect that follows a failed one, a single "Connected to" entry is logged
            ' and the latch is cleared.
            If m_Error01 = True Then
                m_Error01 = False
                LogSystemError(0, False, "OPCUABrowse", m_ServerURL, "Connect", LogSystemError_ErrorType.Component_Error, "Connected to " + m_ServerURL, False, False, "")
            End If


        Catch ex As Exception
            ' Builds a fuller message for the system log. When the inner exception is an
            ' AggregateException, each of its inner messages is appended on its own line; the
            ' transaction log below keeps only ex.Message.
            Dim ExceptionMessage As String = ex.Message
            Try
                If ex.InnerException IsNot Nothing Then
                    If ex.InnerException.GetType() Is GetType(AggregateException) Then
                        Dim AggregateExceptionObject As AggregateException = CType(ex.InnerException, AggregateException)
                        If AggregateExceptionObject.InnerExceptions.Count > 0 Then
                            ExceptionMessage = ExceptionMessage & vbCrLf & "Inner Exceptions:" & vbCrLf
                            For Each InnerException As Exception In AggregateExceptionObject.InnerExceptions
                                ExceptionMessage = ExceptionMessage & InnerException.Message & vbCrLf
                            Next
                        End If
                    End If
                End If
            Catch ex1 As Exception
                ' Do nothing
            End Try
            ' The session object is kept, so the next Connect reuses it rather than building a new
            ' one.
            IsConnected = False
            If m_LogTransactionsOPCUABrowse = True Then
                LogTransaction("OPCUABrowse Connect Server: " + m_ServerURL + " Disconnected Exception: " + ex.Message)
            End If
            m_Error01 = True
            LogSystemErrorWithStack(0, True, "OPCUABrowse", m_ServerURL, "Connect", LogSystemError_ErrorType.Component_Error, "Error connecting to " + m_ServerURL + " " + vbCrLf + "Exception: " + ExceptionMessage, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Marks the object disconnected first, so that Browse will try Connect next time. It then
    ''' closes the session only if it had been marked connected and the session still reports
    ''' Connected. The session object is kept, and errors from the close are ignored.
    ''' </summary>
    Friend Sub Disconnect()
        Dim WasConnected As Boolean = IsConnected
        IsConnected = False
        If m_LogTransactionsOPCUABrowse = True Then
            LogTransaction("OPCUABrowse Disconnect Server: " + m_ServerURL)
        End If
        Try
            If WasConnected = True Then
                If m_session IsNot Nothing Then
                    If m_session.ConnectionStatus = ServerConnectionStatus.Connected Then
                        m_session.Disconnect()
                    End If
                End If
            End If
        Catch ex As Exception
            'Do Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns an OPC_UA_Browse_Result when UseProtobuf is True, otherwise a ten-element Object
    ''' array; on failure it returns the same shapes carrying an error text. With ReadProperties
    ''' True it only reads the type and description of one node saved earlier. Otherwise it browses
    ''' from NodeIDStartBrowsePosition, one level deep or the whole subtree when GetAllItems is
    ''' True, and lists folders and variables. GetVariablesOnly leaves the folder lists empty.
    ''' DelayReadProperties defers the per-variable type reads.
    ''' </summary>
    Friend Function Browse(NodeIDStartBrowsePosition As String, GetVariablesOnly As Boolean, GetAllItems As Boolean, UseProtobuf As Boolean, DelayReadProperties As Boolean, ReadProperties As Boolean) As Object

        ' Logs the entry assembly's version together with three of the six arguments.
        If m_LogTransactionsOPCUABrowse = True Then
            LogTransaction("OPCUABrowse:" + vbCrLf +
                           "Service Version: " + Assembly.GetEntryAssembly.GetName().Version.ToString() + vbCrLf +
                           " NodeIDStartBrowsePosition:" + NodeIDStartBrowsePosition + vbCrLf +
                           " GetOnlyVariables:" + GetVariablesOnly.ToString() + vbCrLf +
                           " GetAllItems:" + GetAllItems.ToString())
        End If

        'TRY TO CONNECT IF NOT
        If IsConnected = False Then
            ' A disconnected object tries to reconnect once before giving up. If that fails, the
            ' caller gets an error result of the requested shape and no browse is done.
            Connect()
            If IsConnected = False Then
                If m_LogTransactionsOPCUABrowse = True Then
                    LogTransaction("OPCUABrowse Browse Server: " + m_ServerURL + " is not connected")
                End If
                If UseProtobuf = True Then
                    Dim ReturnNoProtobuf As New OPC_UA_Browse_Result
                    ReturnNoProtobuf.ErrorString = "Server " + m_ServerURL + " is not connected"
                    Return ReturnNoProtobuf
                Else
                    Return New Object() {"Error", "Server " + m_ServerURL + " is not connected"}
                End If
            End If
        End If

        'SET UP THE DATA STRUCTURE
        Dim FolderNames As New List(Of String)
        ' Parallel result lists. Each Variable list gains one entry per listed variable in the
        ' same order, so index i in every list describes the same variable. VariableDataTypes and
        ' VariableDescriptions are filled per browsed node, after that node's variables have been
        ' listed. FolderNames and FolderNodeIDs stay paired in the same way.
        Dim FolderNodeIDs As New List(Of String)
        Dim VariableNames As New List(Of String)
        Dim VariableNodeIDs As New List(Of String)
        Dim VariableNamespaces As New List(Of String)
        Dim VariableDataTypes As New List(Of String)
        Dim VariableDescriptions As New List(Of String)
        Dim VariableIdTypes As New List(Of String)

        ' Read Properties
        If ReadProperties = True Then
            ' Single-node property read. It looks up the reference saved by an earlier
            ' DelayReadProperties browse, reads its DataType, ValueRank and Description, and
            ' returns only those two lists. Any failure here is ignored, and whatever was gathered
            ' is returned.
            Try

                ' The key must be the identifier text that the earlier browse returned in
                ' VariableNodeIDs. An unknown key yields one "Object Type" with an empty
                ' description.
                If m_ReferencePoints.ContainsKey(NodeIDStartBrowsePosition) = True Then
                    Dim _ReadValueIdsReferences As New List(Of ReadValueId)
                    Dim StartReference As ReferenceDescription = CType(m_ReferencePoints(NodeIDStartBrowsePosition), ReferenceDescription)
                    ' The three reads are queued in the fixed order DataType, ValueRank,
                    ' Description, and the Step 3 loop below depends on that order.
                    _ReadValueIdsReferences.Add(New ReadValueId() With {.NodeId = StartReference.NodeId, .AttributeId = Attributes.DataType})
                    _ReadValueIdsReferences.Add(New ReadValueId() With {.NodeId = StartReference.NodeId, .AttributeId = Attributes.ValueRank})
                    _ReadValueIdsReferences.Add(New ReadValueId() With {.NodeId = StartReference.NodeId, .AttributeId = Attributes.Description})
                    ' Get Max Nodes Per Read - If we don`t know it then assume null means we can send as many as we want
                    Dim ReadValueIds As New List(Of ReadValueId) 'Up to Node Max Per Read
                    Dim DataValues As New List(Of DataValue)

                    ' Batches the requests so no call exceeds MaxNodesPerRead. Because And binds
                    ' tighter than OrElse, a read is sent when the batch is full and the limit is
                    ' known, or at the last item. For example, a limit of 2 with 3 requests reads
                    ' 2 at Counter 1 and the last 1 at Counter 2, while a limit of 0 reads all 3
                    ' at Counter 2.
                    For Counter As Integer = 0 To _ReadValueIdsReferences.Count - 1
                        ReadValueIds.Add(_ReadValueIdsReferences(Counter))
                        ' Test to See if we need to read
                        If ReadValueIds.Count >= m_MaxNodesPerRead And m_MaxNodesPerRead > 0 OrElse
                            Counter >= _ReadValueIdsReferences.Count - 1 Then
                            Dim _DataValues = ServiceClient.Read(m_session, ReadValueIds)
                            For InnerCounter As Integer = 0 To _DataValues.Count - 1
                                DataValues.Add(_DataValues(InnerCounter))
                            Next
                            ReadValueIds = New List(Of ReadValueId)
                        End If
                    Next

                    ' Each group of three results belongs to one node, in the order queued:
                    ' Counter holds DataType, Counter + 1 holds ValueRank and Counter + 2 holds
                    ' Description.
                    For Counter As Integer = 0 To DataValues.Count - 1 Step 3

                        ' Load Variables
                        Dim FoundDataType As String = "Object Type"
                        ' Defaults used when a read is not good. ValueRank 0 sends a known data
                        ' type into the array table below, and Description stays empty.
                        Dim ValueRank As Integer = 0
                        Dim Description As String = ""
                        Try

                            If StatusCode.IsGood(DataValues(Counter + 1).StatusCode) Then
                                ValueRank = DataValues(Counter + 1).GetValue(Of Integer)(0)
                            End If
                            If StatusCode.IsGood(DataValues(Counter + 2).StatusCode) Then
                                Description = DataValues(Counter + 2).GetValue(Of String)("")
                            End If

                            ' Maps the DataType node id and ValueRank to a label. A ValueRank
                            ' above 1 gives "Object Type", 0 or 1 picks from the array table, and
                            ' a negative value picks from the scalar table. For example, Double
                            ' with ValueRank -1 gives "Double Float", with 1 gives "Array Double"
                            ' and with 2 gives "Object Type". A data type missing from both
                            ' tables, or a null node id, gives "Object Type".
                            If StatusCode.IsGood(DataValues(Counter).StatusCode) Then
                                Dim _NodeId As NodeId = DataValues(Counter).GetValue(Of NodeId)(Nothing)
                                If _NodeId Is Nothing Then
                                    FoundDataType = "Object Type"
                                Else
                                    If ValueRank > 1 Then   ' Enable Intermediate Ranks
                                        FoundDataType = "Object Type"
                                    ElseIf ValueRank >= 0 Then ' Arrays
                                        Select Case _NodeId
                                            Case DataTypeIds.Boolean : FoundDataType = "Array Bool"
                                            Case DataTypeIds.Byte : FoundDataType = "Array Byte"
                                            Case DataTypeIds.ByteString : FoundDataType = "Array String"
                                            Case DataTypeIds.DateString : FoundDataType = "Array String"
                                            Case DataTypeIds.DecimalString : FoundDataType = "Array String"
                                            Case DataTypeIds.Double : FoundDataType = "Array Double"
                                            Case DataTypeIds.DurationString : FoundDataType = "Array String"
                                            Case DataTypeIds.Float : FoundDataType = "Array Single"
                                            Case DataTypeIds.Int16 : FoundDataType = "Object Type"
                                            Case DataTypeIds.Int32 : FoundDataType = "Array Integer"
                                            Case DataTypeIds.Int64 : FoundDataType = "Long Integer"
                                            Case DataTypeIds.Integer : FoundDataType = "Object Type"
                                            Case DataTypeIds.SByte : FoundDataType = "Object Type"
                                            Case DataTypeIds.String : FoundDataType = "Array String"
                                            Case DataTypeIds.TimeString : FoundDataType = "Array String"
                                            Case DataTypeIds.UInt16 : FoundDataType = "Object Type"
                                            Case DataTypeIds.UInt32 : FoundDataType = "Object Type"
                                            Case DataTypeIds.UInt64 : FoundDataType = "Object Type"
                                            Case DataTypeIds.UInteger : FoundDataType = "Object Type"
                                            Case Else
                                                FoundDataType = "Object Type"
                                        End Select
                                    Else 'Scalar
                                        Select Case _NodeId
                                            Case DataTypeIds.Boolean : FoundDataType = "Boolean"
                                            Case DataTypeIds.Byte : FoundDataType = "Unsigned Byte"
                                            Case DataTypeIds.ByteString : FoundDataType = "String"
                                            Case DataTypeIds.DateString : FoundDataType = "String"
                                            Case DataTypeIds.DecimalString : FoundDataType = "String"
                                            Case DataTypeIds.Double : FoundDataType = "Double Float"
                                            Case DataTypeIds.DurationString : FoundDataType = "String"
                                            Case DataTypeIds.Float : FoundDataType = "Single Float"
                                            Case DataTypeIds.Int16 : FoundDataType = "Short Integer"
                                            Case DataTypeIds.Int32 : FoundDataType = "Integer"
                                            Case DataTypeIds.Int64 : FoundDataType = "Long Integer"
                                            Case DataTypeIds.Integer : FoundDataType = "Integer"
                                            Case DataTypeIds.SByte : FoundDataType = "Signed Byte"
                                            Case DataTypeIds.String : FoundDataType = "String"
                                            Case DataTypeIds.TimeString : FoundDataType = "String"
                                            Case DataTypeIds.UInt16 : FoundDataType = "Unsigned Short Integer"
                                            Case DataTypeIds.UInt32 : FoundDataType = "Unsigned Integer"
                                            Case DataTypeIds.UInt64 : FoundDataType = "Unsigned Long Integer"
                                            Case DataTypeIds.UInteger : FoundDataType = "Unsigned Integer"
                                            Case Else
                                                FoundDataType = "Object Type"
                                        End Select
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' An exception while decoding a group still produces an entry,
                            ' labelled "Object Type", so the node keeps its one type and one
                            ' description.
                            FoundDataType = "Object Type"
                        End Try
                        VariableDataTypes.Add(FoundDataType)
                        VariableDescriptions.Add(Description)
                    Next
                Else
                    ' Unknown key: one placeholder pair, so the caller still gets one type and one
                    ' description.
                    VariableDataTypes.Add("Object Type")
                    VariableDescriptions.Add("")
                End If

            Catch ex As Exception
                ' Do nothing - just show that we are done with the additional reading
            End Try

            ' Return 
            Try
                ' This result always uses OPC_UA_Browse_Result, even when UseProtobuf is False,
                ' and fills only the data type and description arrays. If building it throws,
                ' execution continues into the full browse below.
                Dim _returnValues As New OPC_UA_Browse_Result
                _returnValues.Version = 2
                _returnValues.Success = True
                Dim EmptyArray(-1) As String

                If VariableDescriptions.Count > 0 Then
                    _returnValues.VariableDescriptions = VariableDescriptions.ToArray
                End If

                If VariableDataTypes.Count > 0 Then
                    _returnValues.VariableDataTypes = VariableDataTypes.ToArray
                End If

                Return _returnValues
            Catch ex As Exception
            End Try

        End If

        'RECURSIONS
        Dim BrowseAddressSpaceName As New List(Of Object)
        ' Work list of node id strings to browse in the next pass. It starts with the requested
        ' position, and children are added only when GetAllItems is True, so without that flag the
        ' loop makes a single pass.
        BrowseAddressSpaceName.Add(NodeIDStartBrowsePosition)
        Dim NodeIDtoBrowse As String = NodeIDStartBrowsePosition

        Dim resultBuilder As New StringBuilder
        ' _Variables holds the node ids already listed as folders or queued for browsing, and
        ' _Folders holds those already listed as variables. Both span the whole call, so a node
        ' reached by two paths is reported and browsed only once.
        Dim _Variables As New Dictionary(Of String, Object)
        Dim _Folders As New Dictionary(Of String, Object)
        ' Maps a node id string to a ClassNameAndParent recorded for each folder found when
        ' GetAllItems is True. A variable found later under that folder is then named with its
        ' parent's name as a prefix.
        Dim _nameAndParent As New Dictionary(Of String, Object)

        Try


            ' Breadth-first walk. Each pass copies the current level, clears the work list and
            ' browses every copied node, while the children it finds go into the emptied list for
            ' the next pass. The walk ends when a pass queues no new nodes.
            While BrowseAddressSpaceName.Count > 0
                Dim BrowseAddressSpaceNameCopy(BrowseAddressSpaceName.Count - 1) As String
                'REMOVE THE CALLER FROM THE PATH
                BrowseAddressSpaceName.CopyTo(BrowseAddressSpaceNameCopy, 0)
                BrowseAddressSpaceName.Clear()

                For BrowseAddressSpaceItem As Integer = 0 To BrowseAddressSpaceNameCopy.Length - 1

                    NodeIDtoBrowse = BrowseAddressSpaceNameCopy(BrowseAddressSpaceItem)
                    Dim SourceNodeId As NodeId
                    ' An empty position means the standard Objects folder. Any other text must be
                    ' in NodeId string form, such as "ns=2;s=Tank1". Text that NodeId.Parse
                    ' rejects throws into the outer Catch and fails the whole browse.
                    If NodeIDtoBrowse = "" Then
                        SourceNodeId = ObjectIds.ObjectsFolder
                    Else
                        SourceNodeId = NodeId.Parse(NodeIDtoBrowse)
                    End If

                    ' Load Parent
                    Dim _localNameAndParent As ClassNameAndParent
                    ' The parent record exists only for nodes found during this call with
                    ' GetAllItems. The start node has none, so its direct variables keep their
                    ' bare display names.
                    If GetAllItems = True Then
                        If _nameAndParent.ContainsKey(SourceNodeId.ToString) = True Then
                            _localNameAndParent = CType(_nameAndParent(SourceNodeId.ToString), ClassNameAndParent)
                        End If
                    End If

                    'FOLDER AND OPCUAITEMS
                    Dim _browseContext As New BrowseContext
                    _browseContext.BrowseDirection = BrowseDirection.Forward
                    _browseContext.IncludeSubtypes = True
                    _browseContext.MaxReferencesToReturn = 0
                    _browseContext.ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences

                    'GET THE BROWSE CONTROL
                    Dim MaxReferencesReached As Boolean = _browseContext.MaxReferencesToReturn <= 0
                    ' With MaxReferencesToReturn at 0 the flag is True, so the continuation loop
                    ' below pages through every remaining reference instead of releasing the
                    ' continuation point.
                    Dim continuationPoint As Byte() = Nothing
                    Dim DefaultRequestSettingsOverload As New RequestSettings
                    DefaultRequestSettingsOverload.OperationTimeout = 10000
                    Dim References As List(Of ReferenceDescription)
                    Try
                        ' A browse failure is rethrown into the outer Catch, so one node that
                        ' cannot be browsed turns the whole call into an error result.
                        References = ServiceClient.Browse(m_session, SourceNodeId, _browseContext, continuationPoint)
                    Catch ex As Exception
                        Throw
                    End Try
                    'RESOLVE THROUGH NODEID
                    Dim _NodeClassToolBoxResolvedNodeIDs As New List(Of ReadValueId)

                    ' When transaction logging is on, each browsed node starts a CSV block with
                    ' this header and one row per reference follows. The whole text is written to
                    ' the log once, after the walk.
                    If m_LogTransactionsOPCUABrowse = True Then
                        resultBuilder.AppendLine("Browse for NodeID: " + SourceNodeId.ToString)
                        resultBuilder.Append("BrowseName.Name") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("Step Number") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("Exception") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("NodeClass") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("Folder / Property") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("DisplayName.Text") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("IsForward") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("NodeClass") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("NodeId") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("NodeId.Identifier") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("NodeId.IdType") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("NodeId.IsAbsolute") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("NodeId.NamespaceIndex") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("NodeId.NamespaceUri") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("ReferenceTypeId.Identifier") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("ReferenceTypeId.IdType") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("ReferenceTypeId") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeDefinition") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeDefinition.Identifier") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeDefinition.IdType") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeDefinition.IsAbsolute") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeDefinition.NamespaceIndex") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeDefinition.NamespaceUri") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeId.Identifier") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeId.IdType") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeId.IsAbsolute") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeId.NamespaceIndex") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeId.NamespaceUri") : resultBuilder.Append(CSVDelimiter)
                        resultBuilder.Append("TypeId") : resultBuilder.AppendLine(",")
                    End If

                    ' firstPass is not set True anywhere in this method, so the tests below depend
                    ' only on the reference's node class and the OPCUABrowseVariables setting.
                    Dim firstPass As Boolean = False ' Do not Add Objects as Data Values - Would be too many
                    If References IsNot Nothing Then
                        For Each reference As ReferenceDescription In References

                            Dim ResultProgressId As Integer = 0
                            Dim ResultException As String = ""

                            Try

                                ' The display name is what callers see. The full node id string is
                                ' the key for duplicate checks and for browsing further.
                                Dim _BrowseName As String = reference.DisplayName.Text
                                Dim _NodeID As String = reference.NodeId.ToString

                                ' References to nodes on other servers (absolute node ids) are
                                ' skipped entirely. They appear neither as folders nor as
                                ' variables, and their log row shows progress 0.
                                If reference.NodeId.IsAbsolute = False Then ' Ignore Absolutes - (Server.ServerArray Only)
                                    ResultProgressId = 1
                                    ' Property nodes are never listed as folders. A property that
                                    ' is a Variable still reaches the variable listing below.
                                    If Not (reference.TypeDefinition = CType(VariableTypeIds.PropertyType, ExpandedNodeId)) Then
                                        ResultProgressId = 2
                                        ' Nodes that are not Variables, such as objects and
                                        ' folders, are listed as folders. With
                                        ' OPCUABrowseVariables True every non-property node is
                                        ' listed as a folder, plain variables included, which also
                                        ' lets them be browsed when GetAllItems is True.
                                        If (Not (reference.NodeClass = NodeClass.Variable) And (firstPass = False)) Or (ModuleCommon.OPCUABrowseVariables = True) Then
                                            ResultProgressId = 3

                                            ' Listed and queued at most once per call. With
                                            ' GetVariablesOnly True the folder lists stay empty,
                                            ' but the node is still queued when GetAllItems is
                                            ' True, so the walk still reaches variables further
                                            ' down.
                                            If _Variables.ContainsKey(_NodeID) = False Then
                                                _Variables.Add(_NodeID, _NodeID)
                                                If GetVariablesOnly = False Then
                                                    FolderNames.Add(_BrowseName)
                                                    FolderNodeIDs.Add(_NodeID)
                                                End If
                                                If GetAllItems = True Then
                                                    If _nameAndParent.ContainsKey(_NodeID) = False Then
                                                        _nameAndParent.Add(_NodeID, New ClassNameAndParent(_BrowseName, _localNameAndParent))
                                                    End If
                                                    ' Queued only when walking the full subtree. The
                                                    ' _Variables check above keeps each node from
                                                    ' entering the queue twice.
                                                    BrowseAddressSpaceName.Add(_NodeID)
                                                End If
                                            End If

                                        Else

                                            ' A Variable whose type definition is neither
                                            ' BaseDataVariableType nor PropertyType, such as a
                                            ' structure with member variables, is also listed and
                                            ' queued as a folder so its members can be reached. It
                                            ' is still listed as a variable below as well.
                                            ResultProgressId = 4
                                            ' Test for Element Members of Structures - Not Singles, Doubles, Etc.
                                            If (reference.TypeDefinition <> CType(VariableTypeIds.BaseDataVariableType, ExpandedNodeId) And reference.TypeDefinition <> CType(VariableTypeIds.PropertyType, ExpandedNodeId)) Then
                                                ResultProgressId = 5
                                                ' Filter for Structure Members - Will not have TypeDefinition as BaseDataVariableType

                                                If _Variables.ContainsKey(_NodeID) = False Then
                                                    _Variables.Add(_NodeID, _NodeID)
                                                    If GetVariablesOnly = False Then
                                                        FolderNames.Add(_BrowseName)
                                                        FolderNodeIDs.Add(_NodeID)
                                                    End If
                                                    If GetAllItems = True Then
                                                        If _nameAndParent.ContainsKey(_NodeID) = False Then
                                                            _nameAndParent.Add(_NodeID, New ClassNameAndParent(_BrowseName, _localNameAndParent))
                                                        End If
                                                        BrowseAddressSpaceName.Add(_NodeID)
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                    ' Every Variable reference that got this far, whether or not
                                    ' it was also listed as a folder, is listed once as a
                                    ' variable.
                                    ResultProgressId = 6
                                    If (reference.NodeClass = NodeClass.Variable) Or (firstPass = True) Then
                                        ResultProgressId = 7
                                        If _Folders.ContainsKey(_NodeID) = False Then
                                            ResultProgressId = 8
                                            _Folders.Add(_NodeID, _NodeID)

                                            ' Splits the node id into what the caller needs: the
                                            ' IdType enum name, the identifier text and the
                                            ' namespace URI. For example, ns=2;s=Tank.Level gives
                                            ' the identifier text "Tank.Level" and the URI stored
                                            ' under key "2".
                                            Dim _NodeIdTypeTemp As IdType = reference.NodeId.IdType
                                            Dim _IdString As String = _NodeIdTypeTemp.ToString
                                            Dim NodeIDIdentifierString As String = ""
                                            ' Opaque identifiers are byte arrays, so they are sent
                                            ' as Base64 text. Other kinds of identifier use their
                                            ' ToString.
                                            If reference.NodeId.IdType = NormeTra.UaBase.IdType.Opaque Then
                                                NodeIDIdentifierString = Convert.ToBase64String(CType(reference.NodeId.Identifier, Byte()))
                                            Else
                                                NodeIDIdentifierString = CType(reference.NodeId.Identifier, Object).ToString()
                                            End If

                                            Dim _NamespaceIndex As UInt16 = reference.NodeId.NamespaceIndex
                                            Dim _NameSpace As String

                                            ' A namespace index not found in the map gives an
                                            ' empty namespace string rather than an error.
                                            If m_NameSpacesKeyAsIndex.ContainsKey(_NamespaceIndex) = True Then
                                                _NameSpace = m_NameSpacesKeyAsIndex(_NamespaceIndex.ToString())
                                            Else
                                                _NameSpace = ""
                                            End If

                                            ResultProgressId = 10
                                            ' With GetAllItems, the reported name gets the
                                            ' parent's name and a dot in front when the parent
                                            ' name is not empty. For example, it becomes
                                            ' "Tank1.Level" when GetParentName returns "Tank1".
                                            ' Otherwise the bare display name is used.
                                            If GetAllItems = True Then
                                                If _localNameAndParent Is Nothing Then
                                                    VariableNames.Add(_BrowseName)
                                                Else
                                                    Dim Parent As String = _localNameAndParent.GetParentName
                                                    If Parent = "" Then
                                                        VariableNames.Add(_BrowseName)
                                                    Else
                                                        VariableNames.Add(Parent + "." + _BrowseName)
                                                    End If
                                                End If

                                            Else
                                                VariableNames.Add(_BrowseName)
                                            End If

                                            ResultProgressId = 11
                                            ' VariableNodeIDs receives only the identifier part,
                                            ' not the full node id string. The namespace and id
                                            ' type needed to rebuild the node id are at the same
                                            ' index in VariableNamespaces and VariableIdTypes.
                                            VariableNodeIDs.Add(NodeIDIdentifierString)
                                            VariableIdTypes.Add(_IdString)
                                            VariableNamespaces.Add(_NameSpace)
                                            ' Deferred mode adds the placeholder type
                                            ' "ReadProperties" with an empty description straight
                                            ' away and saves the reference under its identifier
                                            ' text. The caller later passes that text back with
                                            ' ReadProperties True to get the real type.
                                            If DelayReadProperties = True Then
                                                VariableDataTypes.Add("ReadProperties")
                                                VariableDescriptions.Add("")
                                                If m_ReferencePoints.ContainsKey(NodeIDIdentifierString) = True Then
                                                    m_ReferencePoints(NodeIDIdentifierString) = reference
                                                Else
                                                    m_ReferencePoints.Add(NodeIDIdentifierString, reference)
                                                End If
                                            Else
                                                ' Immediate mode queues three reads per variable, in
                                                ' the order DataType, ValueRank, Description. They
                                                ' are sent after all references of this node are
                                                ' processed, and each group of three later adds one
                                                ' type and one description.
                                                _NodeClassToolBoxResolvedNodeIDs.Add(New ReadValueId() With {.NodeId = reference.NodeId, .AttributeId = Attributes.DataType})
                                                _NodeClassToolBoxResolvedNodeIDs.Add(New ReadValueId() With {.NodeId = reference.NodeId, .AttributeId = Attributes.ValueRank})
                                                _NodeClassToolBoxResolvedNodeIDs.Add(New ReadValueId() With {.NodeId = reference.NodeId, .AttributeId = Attributes.Description})

                                            End If

                                            ResultProgressId = 12
                                        Else
                                            ResultProgressId = 9
                                        End If
                                    End If

                                End If

                            Catch ex As Exception
                                ResultException = ex.Message
                            End Try

                            ' One CSV row per reference. Each field has its own Try, so a missing
                            ' or failing property writes "Error: message" in its column instead of
                            ' losing the row. ResultProgressId records the last classification
                            ' step reached: 3 for listed as folder, 5 for structure member listed
                            ' as folder, 12 for listed as variable and 9 for variable already
                            ' listed.
                            If m_LogTransactionsOPCUABrowse = True Then
                                Try
                                    resultBuilder.Append(reference.BrowseName.Name)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                resultBuilder.Append(ResultProgressId.ToString()) : resultBuilder.Append(CSVDelimiter)
                                resultBuilder.Append(ResultException) : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeClass.ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                ' The classification column names the type definition when it is
                                ' FolderType, BaseDataVariableType or PropertyType, and writes
                                ' "Other" for anything else.
                                Try
                                    If reference.TypeDefinition = CType(ObjectTypeIds.FolderType, ExpandedNodeId) Then
                                        resultBuilder.Append("ObjectTypeIds.FolderType")
                                    ElseIf reference.TypeDefinition = CType(VariableTypeIds.BaseDataVariableType, ExpandedNodeId) Then
                                        resultBuilder.Append("VariableTypeIds.BaseDataVariableType")
                                    ElseIf reference.TypeDefinition = CType(VariableTypeIds.PropertyType, ExpandedNodeId) Then
                                        resultBuilder.Append("VariableTypeIds.PropertyType")
                                    Else
                                        resultBuilder.Append("Other")
                                    End If
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)

                                Try
                                    resultBuilder.Append(reference.DisplayName.Text)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.IsForward.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeClass.ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(CType(reference.NodeId.Identifier, Object).ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.IdType.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.IsAbsolute.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.NamespaceIndex.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.NamespaceUri)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(CType(reference.ReferenceTypeId.Identifier, Object).ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.ReferenceTypeId.IdType.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.ReferenceTypeId.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    If reference.TypeDefinition.Identifier Is Nothing Then
                                        resultBuilder.Append("null")
                                    Else
                                        resultBuilder.Append(CType(reference.TypeDefinition.Identifier, Object).ToString())
                                    End If
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.IdType.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.IsAbsolute.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.NamespaceIndex.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.NamespaceUri)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(CType(reference.TypeId.Identifier, Object).ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeId.IdType.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeId.IsAbsolute.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeId.NamespaceIndex.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeId.NamespaceUri)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)

                                Try
                                    resultBuilder.Append(reference.TypeId.ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try

                                resultBuilder.AppendLine(CSVDelimiter)

                            End If

                        Next
                    End If

                    ' Paging. While the server has left a continuation point, the next page is
                    ' fetched with BrowseNext and processed like the first page. When
                    ' MaxReferencesReached is False, the point is released instead and paging
                    ' stops.
                    Do While ByteString.IsNull(continuationPoint) = False

                        If MaxReferencesReached = False Then
                            ' Release Continuation Point
                            ServiceClient.ReleaseBrowseContinuationPoint(m_session, continuationPoint)
                            Exit Do
                        End If

                        References = ServiceClient.BrowseNext(m_session, continuationPoint)
                        ' Same classification, listing and logging as for the first page. The
                        ' lists and duplicate dictionaries are shared across all pages of one
                        ' node.
                        For Each reference As ReferenceDescription In References
                            Dim ResultProgressId As Integer = 0
                            Dim ResultException As String = ""

                            Try

                                Dim _BrowseName As String = reference.DisplayName.Text
                                Dim _NodeID As String = reference.NodeId.ToString

                                If reference.NodeId.IsAbsolute = False Then ' Ignore Absolutes - (Server.ServerArray Only)
                                    ResultProgressId = 1
                                    If Not (reference.TypeDefinition = CType(VariableTypeIds.PropertyType, ExpandedNodeId)) Then
                                        ResultProgressId = 2
                                        If (Not (reference.NodeClass = NodeClass.Variable) And (firstPass = False)) Or (ModuleCommon.OPCUABrowseVariables = True) Then
                                            ResultProgressId = 3

                                            If _Variables.ContainsKey(_NodeID) = False Then
                                                _Variables.Add(_NodeID, _NodeID)
                                                If GetVariablesOnly = False Then
                                                    FolderNames.Add(_BrowseName)
                                                    FolderNodeIDs.Add(_NodeID)
                                                End If
                                                If GetAllItems = True Then
                                                    If _nameAndParent.ContainsKey(_NodeID) = False Then
                                                        _nameAndParent.Add(_NodeID, New ClassNameAndParent(_BrowseName, _localNameAndParent))
                                                    End If
                                                    BrowseAddressSpaceName.Add(_NodeID)
                                                End If
                                            End If

                                        Else

                                            ResultProgressId = 4
                                            ' Test for Element Members of Structures - Not Singles, Doubles, Etc.
                                            If (reference.TypeDefinition <> CType(VariableTypeIds.BaseDataVariableType, ExpandedNodeId) And reference.TypeDefinition <> CType(VariableTypeIds.PropertyType, ExpandedNodeId)) Then
                                                ResultProgressId = 5
                                                ' Filter for Structure Members - Will not have TypeDefinition as BaseDataVariableType

                                                If _Variables.ContainsKey(_NodeID) = False Then
                                                    _Variables.Add(_NodeID, _NodeID)
                                                    If GetVariablesOnly = False Then
                                                        FolderNames.Add(_BrowseName)
                                                        FolderNodeIDs.Add(_NodeID)
                                                    End If
                                                    If GetAllItems = True Then
                                                        If _nameAndParent.ContainsKey(_NodeID) = False Then
                                                            _nameAndParent.Add(_NodeID, New ClassNameAndParent(_BrowseName, _localNameAndParent))
                                                        End If
                                                        BrowseAddressSpaceName.Add(_NodeID)
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                    ResultProgressId = 6
                                    If (reference.NodeClass = NodeClass.Variable) Or (firstPass = True) Then
                                        ResultProgressId = 7
                                        If _Folders.ContainsKey(_NodeID) = False Then
                                            ResultProgressId = 8
                                            _Folders.Add(_NodeID, _NodeID)

                                            Dim _NodeIdTypeTemp As IdType = reference.NodeId.IdType
                                            Dim _IdString As String = _NodeIdTypeTemp.ToString
                                            Dim NodeIDIdentifierString As String = ""
                                            If reference.NodeId.IdType = NormeTra.UaBase.IdType.Opaque Then
                                                NodeIDIdentifierString = Convert.ToBase64String(CType(reference.NodeId.Identifier, Byte()))
                                            Else
                                                NodeIDIdentifierString = CType(reference.NodeId.Identifier, Object).ToString()
                                            End If

                                            Dim _NamespaceIndex As UInt16 = reference.NodeId.NamespaceIndex
                                            Dim _NameSpace As String

                                            If m_NameSpacesKeyAsIndex.ContainsKey(_NamespaceIndex) = True Then
                                                _NameSpace = m_NameSpacesKeyAsIndex(_NamespaceIndex.ToString())
                                            Else
                                                _NameSpace = ""
                                            End If

                                            ResultProgressId = 10
                                            If GetAllItems = True Then
                                                If _localNameAndParent Is Nothing Then
                                                    VariableNames.Add(_BrowseName)
                                                Else
                                                    Dim Parent As String = _localNameAndParent.GetParentName
                                                    If Parent = "" Then
                                                        VariableNames.Add(_BrowseName)
                                                    Else
                                                        VariableNames.Add(Parent + "." + _BrowseName)
                                                    End If
                                                End If

                                            Else
                                                VariableNames.Add(_BrowseName)
                                            End If

                                            ResultProgressId = 11
                                            VariableNodeIDs.Add(NodeIDIdentifierString)
                                            VariableIdTypes.Add(_IdString)
                                            VariableNamespaces.Add(_NameSpace)
                                            If DelayReadProperties = True Then
                                                VariableDataTypes.Add("ReadProperties")
                                                VariableDescriptions.Add("")
                                                If m_ReferencePoints.ContainsKey(NodeIDIdentifierString) = True Then
                                                    m_ReferencePoints(NodeIDIdentifierString) = reference
                                                Else
                                                    m_ReferencePoints.Add(NodeIDIdentifierString, reference)
                                                End If
                                            Else
                                                _NodeClassToolBoxResolvedNodeIDs.Add(New ReadValueId() With {.NodeId = reference.NodeId, .AttributeId = Attributes.DataType})
                                                _NodeClassToolBoxResolvedNodeIDs.Add(New ReadValueId() With {.NodeId = reference.NodeId, .AttributeId = Attributes.ValueRank})
                                                _NodeClassToolBoxResolvedNodeIDs.Add(New ReadValueId() With {.NodeId = reference.NodeId, .AttributeId = Attributes.Description})

                                            End If

                                            ResultProgressId = 12
                                        Else
                                            ResultProgressId = 9
                                        End If
                                    End If

                                End If

                            Catch ex As Exception
                                ResultException = ex.Message
                            End Try

                            If m_LogTransactionsOPCUABrowse = True Then
                                Try
                                    resultBuilder.Append(reference.BrowseName.Name)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                resultBuilder.Append(ResultProgressId.ToString()) : resultBuilder.Append(CSVDelimiter)
                                resultBuilder.Append(ResultException) : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeClass.ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    If reference.TypeDefinition = CType(ObjectTypeIds.FolderType, ExpandedNodeId) Then
                                        resultBuilder.Append("Folder")
                                    ElseIf reference.TypeDefinition = CType(VariableTypeIds.PropertyType, ExpandedNodeId) Then
                                        resultBuilder.Append("Property")
                                    Else
                                        resultBuilder.Append("Other")
                                    End If
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)

                                Try
                                    resultBuilder.Append(reference.DisplayName.Text)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.IsForward.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeClass.ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(CType(reference.NodeId.Identifier, Object).ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.IdType.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.IsAbsolute.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.NamespaceIndex.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.NodeId.NamespaceUri)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(CType(reference.ReferenceTypeId.Identifier, Object).ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.ReferenceTypeId.IdType.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.ReferenceTypeId.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(CType(reference.TypeDefinition.Identifier, Object).ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.IdType.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.IsAbsolute.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.NamespaceIndex.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeDefinition.NamespaceUri)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(CType(reference.TypeId.Identifier, Object).ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeId.IdType.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeId.IsAbsolute.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeId.NamespaceIndex.ToString)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)
                                Try
                                    resultBuilder.Append(reference.TypeId.NamespaceUri)
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try : resultBuilder.Append(CSVDelimiter)

                                Try
                                    resultBuilder.Append(reference.TypeId.ToString())
                                Catch ex As Exception
                                    resultBuilder.Append("Error: " + ex.Message)
                                End Try

                                resultBuilder.AppendLine(CSVDelimiter)

                            End If

                        Next

                    Loop

                    ' Read <NodeIds>
                    If _NodeClassToolBoxResolvedNodeIDs.Count > 0 Then
                        ' Errors in the batched read or in decoding are noted in the CSV text and
                        ' handled by the Catch below, so they do not abort the browse of later
                        ' nodes.
                        Try
                            If m_LogTransactionsOPCUABrowse = True Then
                                resultBuilder.AppendLine("")
                                resultBuilder.AppendLine("Reading Data Type, Rank Value, and Description")
                                resultBuilder.AppendLine(" Server Capabilities - Max Nodes Per Read: " + m_MaxNodesPerRead.ToString())
                            End If

                            ' Get Max Nodes Per Read - If we don`t know it then assume null means we can send as many as we want

                            Dim OverallDataValues As New List(Of DataValue)

                            Dim ReadValueIds As New List(Of ReadValueId) 'Up to Node Max Per Read

                            ' Same batching as the single-node read: a request is sent whenever
                            ' the batch reaches a known MaxNodesPerRead, and at the last item. For
                            ' example, 6 variables give 18 requests; with a limit of 10 they go
                            ' out as 10 and then 8, and results are appended in order so the
                            ' groups of three stay aligned.
                            For Counter As Integer = 0 To _NodeClassToolBoxResolvedNodeIDs.Count - 1
                                ReadValueIds.Add(_NodeClassToolBoxResolvedNodeIDs(Counter))
                                ' Test to See if we need to read
                                If ReadValueIds.Count >= m_MaxNodesPerRead And m_MaxNodesPerRead > 0 OrElse
                                    Counter >= _NodeClassToolBoxResolvedNodeIDs.Count - 1 Then
                                    Dim _DataValues = ServiceClient.Read(m_session, ReadValueIds)
                                    For InnerCounter As Integer = 0 To _DataValues.Count - 1
                                        OverallDataValues.Add(_DataValues(InnerCounter))
                                    Next
                                    ReadValueIds = New List(Of ReadValueId)
                                End If
                            Next
                            If m_LogTransactionsOPCUABrowse = True Then
                                resultBuilder.AppendLine(" Success")
                            End If
                            ' Decodes each group of three results into one type label and one
                            ' description. They are appended in the order the variables were
                            ' listed for this node, so they line up with VariableNames.
                            For Counter As Integer = 0 To OverallDataValues.Count - 1 Step 3

                                ' Load Variables
                                Dim FoundDataType As String = "Object Type"
                                Dim ValueRank As Integer = 0
                                Dim Description As String = ""

                                Try

                                    ' A failed ValueRank read leaves 0, which files a known data
                                    ' type under the array labels. A failed Description read
                                    ' leaves it empty. Each failure adds a note to the log text.
                                    If StatusCode.IsGood(OverallDataValues(Counter + 1).StatusCode) Then
                                        ValueRank = OverallDataValues(Counter + 1).GetValue(Of Integer)(0)
                                    Else
                                        If m_LogTransactionsOPCUABrowse = True Then
                                            resultBuilder.AppendLine(" Value Rank StatusCode returned is not good.")
                                        End If
                                    End If
                                    If StatusCode.IsGood(OverallDataValues(Counter + 2).StatusCode) Then
                                        Description = OverallDataValues(Counter + 2).GetValue(Of String)("")
                                    Else
                                        If m_LogTransactionsOPCUABrowse = True Then
                                            resultBuilder.AppendLine(" Description StatusCode returned is not good.")
                                        End If
                                    End If

                                    ' A good DataType result with a null node id, or a DataType
                                    ' read that failed, gives "Object Type".
                                    If StatusCode.IsGood(OverallDataValues(Counter).StatusCode) Then
                                        Dim _NodeId As NodeId = OverallDataValues(Counter).GetValue(Of NodeId)(Nothing)
                                        If _NodeId Is Nothing Then
                                            FoundDataType = "Object Type"
                                        Else
                                            ' Same ValueRank rule as the single-node read: above 1
                                            ' gives "Object Type", 0 or 1 the array table, and a
                                            ' negative value the scalar table. For example, Int32
                                            ' with ValueRank -1 is "Integer", and with ValueRank 1
                                            ' it is "Array Integer".
                                            If ValueRank > 1 Then   ' Enable Intermediate Ranks
                                                FoundDataType = "Object Type"
                                            ElseIf ValueRank >= 0 Then ' Arrays
                                                Select Case _NodeId
                                                    Case DataTypeIds.Boolean : FoundDataType = "Array Bool"
                                                    Case DataTypeIds.Byte : FoundDataType = "Array Byte"
                                                    Case DataTypeIds.ByteString : FoundDataType = "Array String"
                                                    Case DataTypeIds.DateString : FoundDataType = "Array String"
                                                    Case DataTypeIds.DecimalString : FoundDataType = "Array String"
                                                    Case DataTypeIds.Double : FoundDataType = "Array Double"
                                                    Case DataTypeIds.DurationString : FoundDataType = "Array String"
                                                    Case DataTypeIds.Float : FoundDataType = "Array Single"
                                                    Case DataTypeIds.Int16 : FoundDataType = "Object Type"
                                                    Case DataTypeIds.Int32 : FoundDataType = "Array Integer"
                                                    Case DataTypeIds.Int64 : FoundDataType = "Long Integer"
                                                    Case DataTypeIds.Integer : FoundDataType = "Object Type"
                                                    Case DataTypeIds.SByte : FoundDataType = "Object Type"
                                                    Case DataTypeIds.String : FoundDataType = "Array String"
                                                    Case DataTypeIds.TimeString : FoundDataType = "Array String"
                                                    Case DataTypeIds.UInt16 : FoundDataType = "Object Type"
                                                    Case DataTypeIds.UInt32 : FoundDataType = "Object Type"
                                                    Case DataTypeIds.UInt64 : FoundDataType = "Object Type"
                                                    Case DataTypeIds.UInteger : FoundDataType = "Object Type"
                                                    Case Else
                                                        FoundDataType = "Object Type"
                                                End Select
                                            Else 'Scalar
                                                Select Case _NodeId
                                                    Case DataTypeIds.Boolean : FoundDataType = "Boolean"
                                                    Case DataTypeIds.Byte : FoundDataType = "Unsigned Byte"
                                                    Case DataTypeIds.ByteString : FoundDataType = "String"
                                                    Case DataTypeIds.DateString : FoundDataType = "String"
                                                    Case DataTypeIds.DecimalString : FoundDataType = "String"
                                                    Case DataTypeIds.Double : FoundDataType = "Double Float"
                                                    Case DataTypeIds.DurationString : FoundDataType = "String"
                                                    Case DataTypeIds.Float : FoundDataType = "Single Float"
                                                    Case DataTypeIds.Int16 : FoundDataType = "Short Integer"
                                                    Case DataTypeIds.Int32 : FoundDataType = "Integer"
                                                    Case DataTypeIds.Int64 : FoundDataType = "Long Integer"
                                                    Case DataTypeIds.Integer : FoundDataType = "Integer"
                                                    Case DataTypeIds.SByte : FoundDataType = "Signed Byte"
                                                    Case DataTypeIds.String : FoundDataType = "String"
                                                    Case DataTypeIds.TimeString : FoundDataType = "String"
                                                    Case DataTypeIds.UInt16 : FoundDataType = "Unsigned Short Integer"
                                                    Case DataTypeIds.UInt32 : FoundDataType = "Unsigned Integer"
                                                    Case DataTypeIds.UInt64 : FoundDataType = "Unsigned Long Integer"
                                                    Case DataTypeIds.UInteger : FoundDataType = "Unsigned Integer"
                                                    Case Else
                                                        FoundDataType = "Object Type"
                                                End Select
                                            End If
                                        End If
                                    Else
                                        If m_LogTransactionsOPCUABrowse = True Then
                                            resultBuilder.AppendLine(" Data Type StatusCode returned is not good.")
                                        End If
                                    End If
                                Catch ex As Exception
                                    If m_LogTransactionsOPCUABrowse = True Then
                                        resultBuilder.AppendLine(" Exception obtaining values for read: " + ex.Message)
                                    End If
                                    FoundDataType = "Object Type"
                                End Try
                                ' Exactly one type and one description are added per group,
                                ' whether decoding worked or not.
                                VariableDataTypes.Add(FoundDataType)
                                VariableDescriptions.Add(Description)
                            Next
                        Catch ex As Exception
                            If m_LogTransactionsOPCUABrowse = True Then
                                resultBuilder.Append(" Exception: " + ex.Message)
                            End If
                            ' Falls back to one "Object Type" and one empty description per queued
                            ' variable, counting one variable per three requests, so this node's
                            ' variables still get type entries.
                            For Counter As Integer = 0 To _NodeClassToolBoxResolvedNodeIDs.Count - 1 Step 3
                                ' Mark as Object
                                VariableDataTypes.Add("Object Type")
                                VariableDescriptions.Add("")
                            Next
                        End Try
                    End If

                Next
            End While

            ' The CSV text is written as one log entry only after the whole walk has finished. A
            ' browse that throws partway through logs none of it.
            If m_LogTransactionsOPCUABrowse = True Then
                LogTransaction(resultBuilder.ToString())
            End If


            'RETURN THE VALUES
            If UseProtobuf = True Then
                ' Protobuf result: Version 2 and Success True. Each array is set only when its
                ' list has entries, so an empty list leaves that property at its default.
                Dim _returnValues As New OPC_UA_Browse_Result
                _returnValues.Version = 2
                _returnValues.Success = True
                Dim EmptyArray(-1) As String
                If FolderNames.Count > 0 Then
                    _returnValues.FolderNames = FolderNames.ToArray
                End If
                If FolderNodeIDs.Count > 0 Then
                    _returnValues.FolderNodeIDs = FolderNodeIDs.ToArray
                End If
                If VariableNames.Count > 0 Then
                    _returnValues.VariableNames = VariableNames.ToArray
                End If
                If VariableNodeIDs.Count > 0 Then
                    _returnValues.VariableNodeIDs = VariableNodeIDs.ToArray
                End If
                If VariableNamespaces.Count > 0 Then
                    _returnValues.VariableNamespaces = VariableNamespaces.ToArray
                End If

                If VariableDescriptions.Count > 0 Then
                    _returnValues.VariableDescriptions = VariableDescriptions.ToArray
                End If

                If VariableDataTypes.Count > 0 Then
                    _returnValues.VariableDataTypes = VariableDataTypes.ToArray
                End If

                If VariableIdTypes.Count > 0 Then
                    _returnValues.VariableIdTypes = VariableIdTypes.ToArray
                End If

                Return _returnValues
            Else
                ' Array result layout: 0 "Success", 1 version 2, 2 folder names, 3 folder node
                ' ids, 4 variable names, 5 variable identifiers, 6 namespaces, 7 descriptions, 8
                ' data types, 9 id types. Empty lists become zero-length string arrays, so every
                ' slot holds an array.
                Dim _returnValues(9) As Object
                _returnValues(0) = "Success"
                _returnValues(1) = 2
                Dim EmptyArray(-1) As String
                If FolderNames.Count > 0 Then
                    _returnValues(2) = FolderNames.ToArray
                Else
                    _returnValues(2) = EmptyArray
                End If
                If FolderNodeIDs.Count > 0 Then
                    _returnValues(3) = FolderNodeIDs.ToArray
                Else
                    _returnValues(3) = EmptyArray
                End If
                If VariableNames.Count > 0 Then
                    _returnValues(4) = VariableNames.ToArray
                Else
                    _returnValues(4) = EmptyArray
                End If
                If VariableNodeIDs.Count > 0 Then
                    _returnValues(5) = VariableNodeIDs.ToArray
                Else
                    _returnValues(5) = EmptyArray
                End If
                If VariableNamespaces.Count > 0 Then
                    _returnValues(6) = VariableNamespaces.ToArray
                Else
                    _returnValues(6) = EmptyArray
                End If

                If VariableDescriptions.Count > 0 Then
                    _returnValues(7) = VariableDescriptions.ToArray
                Else
                    _returnValues(7) = EmptyArray
                End If

                If VariableDataTypes.Count > 0 Then
                    _returnValues(8) = VariableDataTypes.ToArray
                Else
                    _returnValues(8) = EmptyArray
                End If

                If VariableIdTypes.Count > 0 Then
                    _returnValues(9) = VariableIdTypes.ToArray
                Else
                    _returnValues(9) = EmptyArray
                End If


                Return _returnValues
            End If

        Catch ex As Exception
            ' Any failure during the walk, including a rethrown browse error or an unparsable
            ' start node id, discards the partial results. Only the error text is returned, in the
            ' requested shape.
            If UseProtobuf = True Then
                Dim ReturnNoProtobuf As New OPC_UA_Browse_Result
                ReturnNoProtobuf.ErrorString = "Server " + m_ServerURL + " Exception: " + ex.Message
                Return ReturnNoProtobuf
            Else
                Return New Object() {"Error", "Server " + m_ServerURL + " Exception: " + ex.Message}
            End If
        End Try

    End Function

    ''' <summary>
    ''' Keeps IsConnected in step with the library's own reconnects. Events from other sessions are
    ''' ignored by name. Connected sets the flag and logs one recovery after a latched drop, and
    ''' Connecting changes nothing. Any other status logs a communication error, latches m_Error09
    ''' and clears the flag, so the next Browse calls Connect.
    ''' </summary>
    Private Sub Session_ServerConnectionStatusUpdate(sender As Session, e As ServerConnectionStatusUpdateEventArgs)
        ' m_sessionName stays empty until the first Connect creates the session, so no event can
        ' match before then.
        If sender Is Nothing = False AndAlso m_sessionName <> "" Then
            If sender.SessionName = m_sessionName Then
                If e.Status = ServerConnectionStatus.Connected Or e.Status = ServerConnectionStatus.Connecting Then
                    If e.Status = ServerConnectionStatus.Connected Then
                        IsConnected = True
                        If m_LogTransactionsOPCUABrowse = True Then
                            LogTransaction("OPCUABrowse Session_ServerConnectionStatusUpdate Server: " + m_ServerURL + " Connected")
                        End If

                        If m_Error09 = True Then
                            m_Error09 = False
                            LogSystemError(0, False, "OPCUABrowse", m_ServerURL, "Connection", LogSystemError_ErrorType.Communication_Error, "Connected " + m_ServerURL, False, False, "")
                        End If
                    End If
                Else
                    If m_LogTransactionsOPCUABrowse = True Then
                        LogTransaction("OPCUABrowse Session_ServerConnectionStatusUpdate Server: " + m_ServerURL + " Disconnected Status: " + e.Status.ToString())
                    End If
                    m_Error09 = True
                    LogSystemErrorWithStack(0, True, "OPCUABrowse", m_ServerURL, "Connection", LogSystemError_ErrorType.Communication_Error, "Disconnected " + m_ServerURL + " " + e.Status.ToString(), False, False, "", New StackFrame(0, True))
                    IsConnected = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Answers the session's insecure-credentials question with the same setting Connect gives
    ''' AllowInsecureCredentials, so both paths agree.
    ''' </summary>
    Private Sub OnInsecureCredentials(sender As Session, e As InsecureCredentialsEventArgs)
        e.AllowInsecureCredentials = m_AllowInvalidCertificate
    End Sub

End Class
