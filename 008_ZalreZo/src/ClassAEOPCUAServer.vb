' Connects to one OPC UA server as a client, subscribes to events on a configured node, and turns
' each incoming event or condition notification into an alarm record placed on
' OASAlarms.AlarmsToProcessQueue. Connect stores the settings and opens the session. When the
' session later reports Connected, the status callback calls AddMonitoredItems, which builds the
' event filter, creates the subscription and attaches Subscription_NewEvents. That handler keeps
' the latest notification per alarm ID in m_EventsForAck, and Ack and SetAlarmIDsToComment read
' those entries to call the condition's Acknowledge method. The m_ErrorNN flags make a repeating
' failure log once until a success logs the recovery, and Shutdown clears them all.
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports NormeTra.UaBase
Imports NormeTra.UaClient

#Disable Warning BC42016, BC42017, BC42018, BC42019, BC42021, BC42304, BC42322

''' <summary>
''' One instance serves one configured alarm source, named by m_Name, which appears in every log
''' line and as the first segment of every alarm ID the instance produces. The connection fields
''' hold the settings last passed to Connect so that a repeated call with identical values can
''' return without reconnecting.
''' </summary>
Public Class ClassAEOPCUAServer
    ''' <summary>
    ''' Latched error flags. An operation sets its flag when it logs a failure and clears it with a
    ''' matching recovery log on its next success, so a failure that repeats every cycle produces
    ''' one log entry rather than many. Shutdown logs and clears every one of these flags that is
    ''' still set.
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
    Private m_Error12 As Boolean = False
    Private m_Error13 As Boolean = False
    Private m_Error14 As Boolean = False
    Private m_Error15 As Boolean = False
    Private m_Error16 As Boolean = False
    Private m_Error17 As Boolean = False
    Private m_Error18 As Boolean = False

    ''' <summary>
    ''' Used in log entries and as the prefix of each alarm unique ID, for example "Srv1_|_...";
    ''' changing it changes the IDs that Ack must be given.
    ''' </summary>
    Private m_Name As String = ""
    ''' <summary>
    ''' Connect compares these last-applied values with its arguments; any difference, or
    ''' IsConnected being False, forces a full reconnect.
    ''' </summary>
    Private m_ServerURL As String = ""
    Private m_EndPoint As String = ""
    Private m_UseSecurity As Boolean = False
    Private m_DomainNameSecurityOverride As String

    ''' <summary>
    ''' Connect applies the authentication settings to the session's UserIdentity. The password
    ''' values are kept only so that Connect can detect a credential change and reconnect.
    ''' </summary>
    Private m_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
    Private m_OPCUAUsername As String = ""
    Private m_OPCUAPassword As String = ""
    Private m_OPCUAPFXCertificateFilePath As String = ""
    Private m_OPCUAPFXCertificatePassword As String = ""
    ''' <summary>
    ''' Connect applies this one setting in three places: the shared
    ''' OASOPCUA.ConnectAllowInvalidCertificate for the length of the connect, the session's
    ''' AllowInsecureCredentials, and the answer given by OnInsecureCredentials.
    ''' </summary>
    Private m_AllowInvalidCertificate As Boolean = False

    ''' <summary>
    ''' Identifies the node whose events are monitored. AddMonitoredItems parses m_NodeId according
    ''' to m_IdType, so changes take effect only when items are next added, which happens after a
    ''' Connect resets m_MonitoredActivated.
    ''' </summary>
    Private m_IdType As ClassOASProperties.OPCUAIDTypes = ClassOASProperties.OPCUAIDTypes.Numeric
    Private m_NodeId As String = "2253"
    Private m_NamespaceIndex As UShort = 0
    ''' <summary>
    ''' Group used for every alarm when m_AlarmGroupSource is StaticName; the Subscription_NewEvents
    ''' handler registers it in colAlarmGroups only if it is non-empty.
    ''' </summary>
    Private m_AlarmGroupStaticName As String = "OPC Alarm And Event"
    ''' <summary>
    ''' StaticName puts all alarms in m_AlarmGroupStaticName. AlarmSource uses each event's
    ''' SourceName as its group, but the static name is still passed when SourceName is empty.
    ''' </summary>
    Private m_AlarmGroupSource As ClassAEOPCServer.AlarmGroupSources = ClassAEOPCServer.AlarmGroupSources.StaticName
    ''' <summary>
    ''' Its ToString text becomes the UniqueName and the last segment of condition alarm IDs, so
    ''' changing it gives existing conditions new IDs.
    ''' </summary>
    Private m_AlarmType As ClassAEOPCServer.AlarmTypes = ClassAEOPCServer.AlarmTypes.Digital
    ''' <summary>
    ''' These flags choose which parts go into the alarm text, joined by " - ", and into the
    ''' document text. They are read for each notification, so changes apply to the next events
    ''' without reconnecting.
    ''' </summary>
    Private m_IncludeSourceNameInAlarmText As Boolean = True
    Private m_IncludeConditionNameInAlarmText As Boolean = True
    Private m_IncludeMessageInAlarmText As Boolean = True
    Private m_IncludeCurrentStateInAlarmText As Boolean = True
    Private m_IncludeSourceNameInDocument As Boolean = False
    Private m_IncludeConditionNameInDocument As Boolean = False
    ''' <summary>
    ''' When True, AddMonitoredItems asks the server for a ConditionRefresh right after the
    ''' subscription is created, so that conditions which are already active are reported.
    ''' </summary>
    Private m_ConditionRefresh As Boolean = False
    ''' <summary>
    ''' Notifications without a ConditionId are turned into alarms only when this is True; the
    ''' queue-overflow check runs either way.
    ''' </summary>
    Private m_IncludeEvents As Boolean = False

    Friend Property IdType As ClassOASProperties.OPCUAIDTypes
        Get
            Return m_IdType
        End Get
        Set(ByVal value As ClassOASProperties.OPCUAIDTypes)
            m_IdType = value
        End Set
    End Property
    Friend Property OPCUANodeId As String
        Get
            Return m_NodeId
        End Get
        Set(ByVal value As String)
            m_NodeId = value
        End Set
    End Property
    Friend Property NamespaceIndex As UShort
        Get
            Return m_NamespaceIndex
        End Get
        Set(ByVal value As UShort)
            m_NamespaceIndex = value
        End Set
    End Property
    Friend Property AlarmGroupStaticName As String
        Get
            Return m_AlarmGroupStaticName
        End Get
        Set(ByVal value As String)
            ' Empty assignments are ignored, and because VB string comparison treats Nothing as
            ' equal to "", a Nothing assignment is ignored too. The static group name therefore
            ' stays non-empty unless the field itself is changed.
            If value <> "" Then
                m_AlarmGroupStaticName = value
            End If
        End Set
    End Property
    Friend Property AlarmGroupSource As ClassAEOPCServer.AlarmGroupSources
        Get
            Return m_AlarmGroupSource
        End Get
        Set(ByVal value As ClassAEOPCServer.AlarmGroupSources)
            m_AlarmGroupSource = value
        End Set
    End Property
    Friend Property AlarmType As ClassAEOPCServer.AlarmTypes
        Get
            Return m_AlarmType
        End Get
        Set(ByVal value As ClassAEOPCServer.AlarmTypes)
            m_AlarmType = value
        End Set
    End Property

    ''' <summary>
    ''' These public flags are read directly inside Subscription_NewEvents for each event, with no
    ''' locking; a change made during a batch can affect only the events that follow it.
    ''' </summary>
    Public Property IncludeSourceNameInAlarmText As Boolean
        Get
            Return m_IncludeSourceNameInAlarmText
        End Get
        Set(ByVal value As Boolean)
            m_IncludeSourceNameInAlarmText = value
        End Set
    End Property
    Public Property IncludeConditionNameInAlarmText As Boolean
        Get
            Return m_IncludeConditionNameInAlarmText
        End Get
        Set(ByVal value As Boolean)
            m_IncludeConditionNameInAlarmText = value
        End Set
    End Property
    Public Property IncludeMessageInAlarmText As Boolean
        Get
            Return m_IncludeMessageInAlarmText
        End Get
        Set(ByVal value As Boolean)
            m_IncludeMessageInAlarmText = value
        End Set
    End Property
    Public Property IncludeCurrentStateInAlarmText As Boolean
        Get
            Return m_IncludeCurrentStateInAlarmText
        End Get
        Set(ByVal value As Boolean)
            m_IncludeCurrentStateInAlarmText = value
        End Set
    End Property
    Public Property IncludeSourceNameInDocument As Boolean
        Get
            Return m_IncludeSourceNameInDocument
        End Get
        Set(ByVal value As Boolean)
            m_IncludeSourceNameInDocument = value
        End Set
    End Property
    Public Property IncludeConditionNameInDocument As Boolean
        Get
            Return m_IncludeConditionNameInDocument
        End Get
        Set(ByVal value As Boolean)
            m_IncludeConditionNameInDocument = value
        End Set
    End Property
    ''' <summary>
    ''' Read only in AddMonitoredItems, so setting it has no effect until the monitored items are
    ''' added again.
    ''' </summary>
    Public Property ConditionRefresh As Boolean
        Get
            Return m_ConditionRefresh
        End Get
        Set(ByVal value As Boolean)
            m_ConditionRefresh = value
        End Set
    End Property
    ''' <summary>
    ''' Checked for each non-condition notification in Subscription_NewEvents.
    ''' </summary>
    Public Property IncludeEvents As Boolean
        Get
            Return m_IncludeEvents
        End Get
        Set(ByVal value As Boolean)
            m_IncludeEvents = value
        End Set
    End Property

    ''' <summary>
    ''' Replaced on every full Connect, after the previous subscription has been deleted. It exists
    ''' on the server only after AddMonitoredItems calls Create.
    ''' </summary>
    Private m_Subscription As Subscription

    ''' <summary>
    ''' IsConnected is set True only by Session_ServerConnectionStatusUpdate on a Connected status,
    ''' never by Connect itself. Connect, Disconnect, failures and other status changes set it
    ''' False. ConnectedOnce becomes True once a Connect call completes without an exception.
    ''' </summary>
    Friend IsConnected As Boolean = False
    Friend ConnectedOnce As Boolean = False
    ''' <summary>
    ''' Makes Disconnect close the session even when IsConnected is already False. Only Shutdown
    ''' sets it, and nothing in this class clears it.
    ''' </summary>
    Private m_Shutdown As Boolean = False

    ''' <summary>
    ''' Only records the instance name. No session or subscription exists until Connect is called.
    ''' </summary>
    Public Sub New(ByVal NewName As String)

        Try
            m_Name = NewName

            If m_Error08 Then
                m_Error08 = False
                Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Constructor", 1, "Success " & m_ServerURL)
            End If

        Catch ex As Exception
            IsConnected = False
            m_Error08 = True
            OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Constructor", 1, "Error starting " & m_ServerURL & " " & vbCrLf & "Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
        End Try

    End Sub

    ''' <summary>
    ''' Applies new connection settings and opens the session. It returns at once if every setting
    ''' matches and the session is connected. Otherwise it marks the instance disconnected, reuses
    ''' or creates the session, replaces the subscription and connects. Monitored items are added
    ''' later, by the status callback, when the session reports Connected.
    ''' </summary>
    Friend Sub Connect(ByVal serverURL As String, ByVal UseSecurity As Boolean, ByVal DomainNameSecurityOverride As String, ByVal AuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes, ByVal UserName As String, ByVal Password As String, ByVal PFXCertificateFilePath As String, ByVal PFXCertificatePassword As String, ByVal NewEndPoint As String, NewAllowInvalidCertificate As Boolean)

        ' All ten settings and IsConnected must match for the early exit. A call with unchanged
        ' settings therefore still reconnects after a failed attempt or a lost connection. And
        ' evaluates every operand, which here has no side effects.
        If (
                                    (m_ServerURL = serverURL) And
                                    (m_AllowInvalidCertificate = NewAllowInvalidCertificate) And
                                    (m_EndPoint = NewEndPoint) And
                                    (m_UseSecurity = UseSecurity) And
                                    (m_DomainNameSecurityOverride = DomainNameSecurityOverride) And
                                    (m_OPCUAAuthenticationType = AuthenticationType) And
                                    (m_OPCUAUsername = UserName) And
                                    (m_OPCUAPassword = Password) And
                                    (m_OPCUAPFXCertificateFilePath = PFXCertificateFilePath) And
                                    (m_OPCUAPFXCertificatePassword = PFXCertificatePassword) And
                                    (IsConnected = True)
                                ) Then
            Exit Sub
        End If

        ' Clearing m_MonitoredActivated is what makes the next Connected callback run
        ' AddMonitoredItems for the new subscription created below; without it the new
        ' subscription would never get its event item.
        IsConnected = False
        m_MonitoredActivated = False

        m_ServerURL = serverURL
        m_EndPoint = NewEndPoint
        m_UseSecurity = UseSecurity
        m_DomainNameSecurityOverride = DomainNameSecurityOverride

        m_OPCUAAuthenticationType = AuthenticationType
        m_OPCUAUsername = UserName
        m_OPCUAPassword = Password
        m_OPCUAPFXCertificateFilePath = PFXCertificateFilePath
        m_OPCUAPFXCertificatePassword = PFXCertificatePassword

        m_AllowInvalidCertificate = NewAllowInvalidCertificate

        ' ConnectCertLock serializes connects across every instance that shares
        ' OASOPCUA.ConnectAllowInvalidCertificate. The flag holds this instance's choice only
        ' while the lock is held, and the Finally block puts the previous value back.
        SyncLock OASOPCUA.ConnectCertLock

            ' Saved before the change so that the Finally block can restore it even when
            ' connecting throws.
            Dim prevConnectAllowInvalidCert As Boolean = OASOPCUA.ConnectAllowInvalidCertificate

            ' The shared flag is turned on only when invalid certificates are allowed.
            OASOPCUA.ConnectAllowInvalidCertificate = (m_AllowInvalidCertificate = True)

            Try

                ' A reused session is disconnected first so that the new identity and endpoint
                ' apply to the connect below. Errors are swallowed so a broken session cannot
                ' block reconnecting.
                If Not (m_session Is Nothing) Then
                    Try
                        If m_session.ConnectionStatus = ServerConnectionStatus.Connected Then
                            m_session.Disconnect()
                        End If
                    Catch ex As Exception
                    End Try
                End If

                ' The session is created once per instance and reused afterwards, so its two
                ' handlers are attached only once. Its name is "A" followed by a new GUID, and the
                ' status callback matches on that name to ignore other sessions.
                If (m_session Is Nothing) Then
                    m_session = New Session(OASOPCUA.opcua_application)
                    m_sessionName = "A" & System.Guid.NewGuid.ToString
                    m_session.SessionName = m_sessionName
                    AddHandler m_session.ConnectionStatusUpdate, AddressOf Session_ServerConnectionStatusUpdate
                    AddHandler m_session.InsecureCredentials, AddressOf OnInsecureCredentials
                    m_session.UseDnsNameAndPortFromDiscoveryUrl = True
                End If

                ' All values are in milliseconds: watchdog timeout 60000 ms (60 s), session
                ' timeout 600000 ms (10 min), watchdog cycle 30 s, reconnect delay, reconnect
                ' timeout and publish timeout 60 s each, and secure channel 120000 ms (2 min).
                ' AutomaticReconnect lets the session recover by itself; the status callback then
                ' sees ReconnectStarted followed by Connected.
                m_session.WatchdogTimeout = 60000
                m_session.SessionTimeout = 10 * 60 * 1000    'NOTE: this is in milliseconds not seconds.
                m_session.WatchdogCycleTime = 30 * 1000    '30 seconds
                m_session.ReconnectDelay = 60 * 1000
                m_session.ReconnectTimeout = 60 * 1000
                m_session.PublishTimeout = 60 * 1000
                m_session.SecureChannelTimeout = 2 * 60 * 1000
                m_session.AutomaticReconnect = True

                m_session.AllowInsecureCredentials = m_AllowInvalidCertificate

                ' Anonymous only resets an identity that already exists, and leaves a missing one
                ' to the session default. Username and Certificate create the identity if needed.
                ' A certificate is loaded from the PFX file on every connect, and a load failure
                ' throws into the outer Catch, which logs it as a connect error.
                Select Case m_OPCUAAuthenticationType
                    Case ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                        If Not (m_session.UserIdentity Is Nothing) Then
                            m_session.UserIdentity.IdentityType = UserIdentityType.Anonymous
                        End If
                    Case ClassOASProperties.OPCUAAuthenticationTypes.Username
                        If (m_session.UserIdentity Is Nothing) Then m_session.UserIdentity = New UserIdentity()
                        m_session.UserIdentity.IdentityType = UserIdentityType.UserName
                        m_session.UserIdentity.UserName = m_OPCUAUsername
                        m_session.UserIdentity.Password = m_OPCUAPassword
                    Case ClassOASProperties.OPCUAAuthenticationTypes.Certificate
                        If (m_session.UserIdentity Is Nothing) Then m_session.UserIdentity = New UserIdentity()
                        m_session.UserIdentity.IdentityType = UserIdentityType.Certificate
                        m_session.UserIdentity.Certificate = NormeTra.UaBase.Certificate.LoadPrivateKey(m_OPCUAPFXCertificateFilePath, m_OPCUAPFXCertificatePassword)
                End Select

                ' Delete errors are ignored because the old subscription may belong to a server
                ' that is already gone. The new Subscription is bound to the session here but is
                ' not sent to the server until AddMonitoredItems calls Create.
                If Not (m_Subscription Is Nothing) Then
                    Try
                        m_Subscription.Delete()
                    Catch ex As Exception
                    End Try
                End If

                m_Subscription = New Subscription(m_session)

                ' With an endpoint configured, the server's endpoint list is fetched from
                ' m_ServerURL and the entry whose ToString text equals m_EndPoint exactly is used.
                ' If no entry matches, or connecting to that entry fails, usedEndPoint stays False
                ' and the URL connect below runs instead.
                Dim usedEndPoint As Boolean = False
                If m_EndPoint <> "" Then

                    ' The discovery client is created on first use and reused on later connects.
                    If m_discovery Is Nothing Then m_discovery = New NormeTra.UaClient.Discovery(OASOPCUA.opcua_application)
                    Dim EndPoints As System.Collections.Generic.List(Of NormeTra.UaBase.EndpointDescription) = m_discovery.GetEndpoints(m_ServerURL)
                    For Each endpoint As NormeTra.UaBase.EndpointDescription In EndPoints
                        If endpoint.ToString = m_EndPoint Then

                            m_session.SecureChannelTimeout = 20000

                            Try
                                ' With security enabled, only the endpoint's URL is used and the
                                ' library picks the best security it supports; without it, the
                                ' exact endpoint description, including its security mode, is
                                ' used.
                                If m_UseSecurity = True Then
                                    If OASLogs.m_LogTransactionsOPCUAE = True Then OASLogs.LogTransaction("OPC UA Connect: " & m_Name & " Using Best Security Available: " & endpoint.ToString)
                                    If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                        m_session.Connect(endpoint.EndpointUrl, NormeTra.UaClient.SecuritySelection.BestAvailable, m_session.DefaultRequestSettings)
                                    End If
                                    If OASLogs.m_LogTransactionsOPCUAE = True Then OASLogs.LogTransaction("OPC UA Connect Success: " & m_Name & " Using Best Security Available: " & endpoint.ToString)
                                Else
                                    If OASLogs.m_LogTransactionsOPCUAE = True Then OASLogs.LogTransaction("OPC UA Connect: " & m_Name & " Using End Point: " & endpoint.ToString)
                                    If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                        m_session.Connect(endpoint, m_session.DefaultRequestSettings)
                                    End If
                                    If OASLogs.m_LogTransactionsOPCUAE = True Then OASLogs.LogTransaction("OPC UA Connect Success: " & m_Name & " Using End Point: " & endpoint.ToString)
                                End If

                                ' Reached only if the connect above did not throw, so a failed
                                ' endpoint attempt falls through to the URL fallback.
                                usedEndPoint = True
                            Catch ex As Exception
                            End Try

                            m_session.SecureChannelTimeout = 2 * 60 * 1000

                            Exit For
                        End If
                    Next

                End If

                ' Fallback when no endpoint is configured, none matched, or the endpoint attempt
                ' failed: connect by URL with best-available security or with none. A failure here
                ' propagates to the Catch below.
                If Not usedEndPoint Then
                    If (m_UseSecurity = True) Then
                        'Connect if not previously connected from above point.
                        If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                            m_session.Connect(m_ServerURL, NormeTra.UaClient.SecuritySelection.BestAvailable)
                        End If
                    Else
                        'Connect if not previously connected from above point.
                        If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                            m_session.Connect(m_ServerURL, NormeTra.UaClient.SecuritySelection.None)
                        End If
                    End If
                End If

                ' Set only after a connect call returned without an exception; IsConnected is
                ' still left to the status callback.
                ConnectedOnce = True

                If m_Error01 Then
                    m_Error01 = False
                    OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Connect", 1, "Connected to " & m_ServerURL)
                End If

            Catch ex As Exception
                ' The message is expanded with each inner message of an AggregateException, one
                ' per line. For example, "X" with inner messages "A" and "B" becomes "X", then
                ' "Inner Exceptions:", "A" and "B" on separate lines. The check uses GetType Is,
                ' so only an exact AggregateException, not a subclass, is expanded.
                Dim exMessageString As String = ex.Message

                Try

                    If (Not (ex.InnerException Is Nothing) AndAlso (ex.InnerException.GetType Is GetType(System.AggregateException))) Then
                        Dim exInner As System.AggregateException = CType(ex.InnerException, System.AggregateException)
                        If (exInner.InnerExceptions.Count > 0) Then
                            exMessageString = exMessageString & vbCrLf & "Inner Exceptions:" + vbCrLf

                            For Each exInnerInner As System.Exception In exInner.InnerExceptions
                                exMessageString = exMessageString & exInnerInner.Message + vbCrLf
                            Next

                        End If
                    End If

                Catch
                End Try

                ' Unlike most flags in this class, this failure is logged on every attempt; the
                ' flag only arms the single "Connected to" recovery log in the Try block.
                IsConnected = False
                m_Error01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Connect", 1, "Error connecting to " & m_ServerURL & " " & vbCrLf & "Exception: " & exMessageString, False, False, "", New System.Diagnostics.StackFrame(0, True))
            Finally
                ' Restores the shared flag whether the connect succeeded or failed, before the
                ' lock is released.
                OASOPCUA.ConnectAllowInvalidCertificate = prevConnectAllowInvalidCert
            End Try

        End SyncLock

    End Sub
    ''' <summary>
    ''' The earlier IsConnected value is captured before clearing because the session disconnect
    ''' below depends on it. m_MonitoredActivated is not reset here; Connect does that before the
    ''' next subscription is set up.
    ''' </summary>
    Friend Sub Disconnect()

        Dim prevIsConnected As Boolean = IsConnected
        IsConnected = False

        Try

            If Not (m_Subscription Is Nothing) Then
                Try
                    m_Subscription.Delete()
                Catch ex As Exception
                End Try
            End If

            ' The session is disconnected if this instance believed it was connected, or always
            ' on shutdown so an automatic reconnect stops. The subscription is deleted in every case.
            If prevIsConnected OrElse m_Shutdown Then
                If (Not (m_session Is Nothing)) Then
                    If m_Shutdown OrElse m_session.ConnectionStatus = ServerConnectionStatus.Connected Then
                        m_session.Disconnect()
                    End If
                End If
            End If

            ' Recovery log after an earlier Disconnect failure.
            If m_Error07 Then
                m_Error07 = False
                OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Disconnect", 1, "Disconnected from " & m_ServerURL)
            End If

        Catch ex As Exception
            m_Error07 = True
            OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Disconnect", 1, "Error disconnecting from " & m_ServerURL & " " & vbCrLf & "Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
        End Try

    End Sub

    ''' <summary>
    ''' True once AddMonitoredItems has created the subscription. The status callback checks it so
    ''' that a Connected status after an automatic reconnect does not add items again. Connect
    ''' clears it, and an AddMonitoredItems failure clears it so the next Connected status retries.
    ''' </summary>
    Private m_MonitoredActivated As Boolean = False

    ''' <summary>
    ''' Latest notification for each condition alarm ID, of the form
    ''' m_Name_|_conditionId_|_AlarmType. Ack and SetAlarmIDsToComment read the ConditionId and
    ''' EventId from these entries. Entries are overwritten, never removed in this class. The
    ''' dictionary also serves as the lock for the event loop and for both methods.
    ''' </summary>
    Private m_EventsForAck As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Last ClassAE_Event built for each unique ID. A notification whose event IsEqual the stored
    ''' one is not enqueued again. It is accessed only inside the m_EventsForAck lock.
    ''' </summary>
    Private m_prevOPCUAEvents As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Called from the status callback on Connected. It requires IsConnected and a subscription; if
    ''' either is missing it logs once and returns with m_MonitoredActivated still False, so a later
    ''' Connected status retries.
    ''' </summary>
    Private Sub AddMonitoredItems()

        If Not (IsConnected = True) Then
            If Not (m_Error02) Then
                m_Error02 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 2, "Server is not connected to monitor items " & m_ServerURL, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
            Exit Sub
        Else
            If m_Error02 Then
                m_Error02 = False
                OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 2, "Server is connected " & m_ServerURL)
            End If
        End If

        If (m_Subscription Is Nothing) Then
            If Not (m_Error15) Then
                m_Error15 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 3, "Subscription is null " & m_ServerURL, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
            Exit Sub
        Else
            If m_Error15 Then
                m_Error15 = False
                OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 3, "Subscription is created " & m_ServerURL)
            End If
        End If

        Dim NodeIdToMonitor As NormeTra.UaBase.NodeId
        Try

            ' Subscription settings: a 100 ms publishing interval, a keep-alive of 100000 ms, a
            ' lifetime of 1200000 ms, and at most 1000 notifications per publish.
            m_Subscription.PublishingEnabled = True
            m_Subscription.PublishingInterval = 100
            m_Subscription.MaxKeepAliveTime = 100000.0
            m_Subscription.Lifetime = 1200000.0
            m_Subscription.Priority = 0
            m_Subscription.MaxNotificationsPerPublish = 1000

            ' The node ID text is parsed by type: GUID text for Guid, a decimal unsigned 32-bit
            ' number for Numeric (the default "2253" becomes 2253), Base64 for Opaque, and the
            ' text as it stands for String. A parse failure throws into the Catch, which sets
            ' m_Error03 and leaves m_MonitoredActivated False.
            Select Case m_IdType
                Case ClassOASProperties.OPCUAIDTypes.Guid
                    Dim newGuidId As System.Guid = New System.Guid(m_NodeId)
                    NodeIdToMonitor = New NormeTra.UaBase.NodeId(newGuidId, m_NamespaceIndex)
                Case ClassOASProperties.OPCUAIDTypes.Numeric
                    Dim newIntId As UInteger = System.Convert.ToUInt32(m_NodeId)
                    NodeIdToMonitor = New NormeTra.UaBase.NodeId(newIntId, m_NamespaceIndex)
                Case ClassOASProperties.OPCUAIDTypes.Opaque
                    Dim newByteString As Byte() = System.Convert.FromBase64String(m_NodeId)
                    NodeIdToMonitor = New NormeTra.UaBase.NodeId(newByteString, m_NamespaceIndex)
                Case ClassOASProperties.OPCUAIDTypes.String
                    NodeIdToMonitor = New NormeTra.UaBase.NodeId(m_NodeId, m_NamespaceIndex)
            End Select

            ' Every event is reported, with a server queue of up to 100000 entries that drops the
            ' oldest when full. A queue overflow is reported as an event without a ConditionId,
            ' which Subscription_NewEvents detects and logs through m_Error16.
            Dim EventItem As New NormeTra.UaClient.EventMonitoredItem(NodeIdToMonitor)
            EventItem.SamplingInterval = 0.0
            EventItem.QueueSize = 100000
            EventItem.MonitoringMode = NormeTra.UaBase.MonitoringMode.Reporting
            EventItem.DiscardOldest = True

            AddHandler m_Subscription.NewEvents, AddressOf Subscription_NewEvents

            ' The select clauses name the fields that Subscription_NewEvents and Ack later read by
            ' name or browse path: EventId, Time, Severity, ConditionName, SourceName, Comment and
            ' Message, plus ActiveState/Id and AckedState/Id as booleans, and
            ' EnabledState/EffectiveDisplayName as the current-state text.
            Dim itemFilter As New NormeTra.UaClient.ItemEventFilter(m_session.NamespaceUris)
            itemFilter.SetDefault()

            itemFilter.SelectClauses.Add(NormeTra.UaBase.ObjectTypeIds.ConditionType, Nothing, NormeTra.UaBase.NodeClass.Object)
            itemFilter.SelectClauses.Add(CType("EventId", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("EventType", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("Time", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("Severity", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("ConditionName", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("SourceName", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("Comment", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("Message", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("ClientUserId", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("ActiveState", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(CType("AckedState", NormeTra.UaBase.QualifiedName))
            itemFilter.SelectClauses.Add(NormeTra.UaBase.ObjectTypeIds.ConditionType, {CType("EnabledState", NormeTra.UaBase.QualifiedName), CType("EffectiveDisplayName", NormeTra.UaBase.QualifiedName)})
            itemFilter.SelectClauses.Add(NormeTra.UaBase.ObjectTypeIds.ConditionType, {CType("EnabledState", NormeTra.UaBase.QualifiedName), CType("Id", NormeTra.UaBase.QualifiedName)})
            itemFilter.SelectClauses.Add(NormeTra.UaBase.ObjectTypeIds.AcknowledgeableConditionType, {CType("AckedState", NormeTra.UaBase.QualifiedName)})
            itemFilter.SelectClauses.Add(NormeTra.UaBase.ObjectTypeIds.AcknowledgeableConditionType, {CType("AckedState", NormeTra.UaBase.QualifiedName), CType("Id", NormeTra.UaBase.QualifiedName)})
            itemFilter.SelectClauses.Add(NormeTra.UaBase.ObjectTypeIds.AlarmConditionType, {CType("ActiveState", NormeTra.UaBase.QualifiedName)})
            itemFilter.SelectClauses.Add(NormeTra.UaBase.ObjectTypeIds.AlarmConditionType, {CType("ActiveState", NormeTra.UaBase.QualifiedName), CType("Id", NormeTra.UaBase.QualifiedName)})
            itemFilter.SelectClauses.Add(NormeTra.UaBase.ObjectTypeIds.LimitAlarmType, {CType("LimitState", NormeTra.UaBase.QualifiedName), CType("CurrentState", NormeTra.UaBase.QualifiedName), CType("Id", NormeTra.UaBase.QualifiedName)})

            EventItem.Filter = itemFilter

            ' Adds the ConditionId field. Subscription_NewEvents reads it through newEvent.Get(Of
            ' NodeId)(NodeId.Null), and Ack reads it through Filter.GetValue to address the
            ' Acknowledge call, so removing it would make every notification look like a plain
            ' event.
            EventItem.Filter.SelectClauses.AddConditionId()

            ' Exactly one item is requested, so the result list holds one status. A bad status
            ' logs once through m_Error13, and a good one clears the flag with a recovery log.
            Dim MonitoredItemCreateResults As New System.Collections.Generic.List(Of NormeTra.UaBase.StatusCode)
            Dim eventsToMonitor(0) As NormeTra.UaClient.MonitoredItem
            eventsToMonitor(0) = EventItem
            MonitoredItemCreateResults = m_Subscription.CreateMonitoredItems(eventsToMonitor)

            For e As Integer = 0 To MonitoredItemCreateResults.Count - 1
                If (NormeTra.UaBase.StatusCode.IsBad(MonitoredItemCreateResults.Item(e))) Then
                    If OASLogs.m_LogTransactionsOPCUAE = True Then OASLogs.LogTransaction("*** AEOPCUAServer: " & m_Name & " CreateMonitoredItems: Error")
                    If Not m_Error13 Then
                        m_Error13 = True
                        OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "AddMonitoredItems", 1, "AddMonitoredItems Error " & m_ServerURL & " " & MonitoredItemCreateResults.Item(e).ToString, False, False, "", New System.Diagnostics.StackFrame(0, True))
                    End If
                Else
                    If OASLogs.m_LogTransactionsOPCUAE = True Then OASLogs.LogTransaction("AEOPCUAServer: " & m_Name & " CreateMonitoredItems: Successful")
                    If m_Error13 Then
                        m_Error13 = False
                        OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "AddMonitoredItems", 1, "AddMonitoredItems OK " & m_ServerURL & " " & MonitoredItemCreateResults.Item(e).ToString)
                    End If
                End If
            Next

            ' Sends the subscription and its item to the server; only after this does the
            ' subscription have a server-assigned ID.
            m_Subscription.Create()

            m_MonitoredActivated = True

            ' ConditionRefresh takes the server-assigned SubscriptionId as its input, so it must
            ' run after Create. Its input errors and outputs are received but not checked.
            If m_ConditionRefresh = True Then
                Dim inputArgumentErrors As List(Of NormeTra.UaBase.StatusCode) = Nothing
                Dim outputArguments As List(Of NormeTra.UaBase.Variant) = Nothing
                m_session.Call(NormeTra.UaBase.ObjectTypeIds.ConditionType, NormeTra.UaBase.MethodIds.ConditionType_ConditionRefresh, New List(Of NormeTra.UaBase.Variant) From {New NormeTra.UaBase.Variant(m_Subscription.SubscriptionId)}, inputArgumentErrors, outputArguments)
            End If

            ' The item's LastError is checked after Create, when the server has processed the
            ' item, and shares m_Error13 with the result check above.
            If EventItem.LastError.IsBad() Then
                If Not m_Error13 Then
                    m_Error13 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "AddMonitoredItems", 1, "AddMonitoredItems Error " & m_ServerURL & " " & EventItem.LastError.ToString, False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If
            Else
                If m_Error13 Then
                    m_Error13 = False
                    OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "AddMonitoredItems", 1, "AddMonitoredItems OK " & m_ServerURL)
                End If
            End If

            If m_Error03 Then
                m_Error03 = False
                OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 3, "AddMonitoredItems success " & m_ServerURL)
            End If

        Catch ex As Exception
            ' Clearing the flag lets the next Connected status retry the whole setup.
            m_MonitoredActivated = False
            If Not m_Error03 Then
                m_Error03 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 3, "AddMonitoredItems Error " & m_ServerURL & " " & vbCrLf & "Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' m_Shutdown is set before Disconnect so that the session is closed, and automatic reconnect
    ''' stops, even when IsConnected is already False. Each latched flag is then cleared with a
    ''' "Shutdown" entry. OASOPCUA.OPCUA_Error11 is shared, so the first instance to shut down
    ''' clears it for all instances.
    ''' </summary>
    Friend Sub Shutdown()

        m_Shutdown = True
        Disconnect()
        If m_Error01 Then
            m_Error01 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Connect", 1, "Shutdown")
        End If
        If m_Error02 Then
            m_Error02 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 2, "Shutdown")
        End If
        If m_Error03 Then
            m_Error03 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 3, "Shutdown")
        End If
        If m_Error04 Then
            m_Error04 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 4, "Shutdown")
        End If
        If m_Error05 Then
            m_Error05 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 5, "Shutdown")
        End If
        If m_Error06 Then
            m_Error06 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 6, "Shutdown")
        End If
        If m_Error07 Then
            m_Error07 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Disconnect", 1, "Shutdown")
        End If
        If m_Error08 Then
            m_Error08 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Constructor", 1, "Shutdown")
        End If
        If m_Error09 Then
            m_Error09 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Write", 1, "Shutdown")
        End If
        If OASOPCUA.OPCUA_Error11 = True Then
            OASOPCUA.OPCUA_Error11 = False
            Call OASLogs.LogSystemError(0, False, "OPCUA", "Server", "Security", 1, "Shutdown")
        End If
        If m_Error12 Then
            m_Error12 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Read", 1, "Shutdown")
        End If

        If m_Error13 Then
            m_Error13 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "AddMonitoredItems", 1, "Shutdown " & m_ServerURL)
        End If

        If m_Error14 Then
            m_Error14 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "RemoveMonitoredItems", 1, "Shutdown " & m_ServerURL)
        End If

        If m_Error15 Then
            m_Error15 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 3, "Shutdown")
        End If

        If m_Error16 Then
            m_Error16 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 4, "Shutdown")
        End If

        If m_Error17 Then
            m_Error17 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 17, "Shutdown")
        End If

        If m_Error18 Then
            m_Error18 = False
            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Acknowledge", 1, "Shutdown")
        End If

    End Sub

    ''' <summary>
    ''' Handles one batch of notifications from the subscription. A notification without a
    ''' ConditionId is either a queue-overflow report or a plain event, handled only when
    ''' m_IncludeEvents is set. One with a ConditionId is a condition alarm. Each notification has
    ''' its own Try block, so a bad one is logged through m_Error17 and the rest of the batch still
    ''' runs. Groups are registered once the loop ends.
    ''' </summary>
    Private Sub Subscription_NewEvents(ByVal localSubscription As Subscription, ByVal e As NewEventsEventArgs)

        Try
            Dim alarmGroupsToAddList As New List(Of Object)
            Dim logInfo As System.Text.StringBuilder
            Dim LogItems As Boolean = False

            Dim alarmGroupToAdd As String
            Dim alarmGroupsToAdd As Object

            ' The CSV log text is built only while transaction logging is on; the header lists 11
            ' columns, and each row below fills all 11.
            If OASLogs.m_LogTransactionsOPCUAE = True Then
                logInfo = New System.Text.StringBuilder
                logInfo.AppendLine("AEOPCUAServer: Subscription_NewEvents")
                logInfo.Append("conditionId")
                logInfo.Append(CSVDelimiter & "eventTime")
                logInfo.Append(CSVDelimiter & "severity")
                logInfo.Append(CSVDelimiter & "conditionName")
                logInfo.Append(CSVDelimiter & "sourceName")
                logInfo.Append(CSVDelimiter & "Comment")
                logInfo.Append(CSVDelimiter & "Message")
                logInfo.Append(CSVDelimiter & "Activate")
                logInfo.Append(CSVDelimiter & "Acked")
                logInfo.Append(CSVDelimiter & "Units")
                logInfo.AppendLine(CSVDelimiter & "currentState")
            End If

            ' The static group is added once per batch, when that source is selected, even if the
            ' batch produces no alarm.
            If (m_AlarmGroupSource = ClassAEOPCServer.AlarmGroupSources.StaticName) Then
                If (Not (m_AlarmGroupStaticName = "")) Then
                    alarmGroupsToAddList.Add(m_AlarmGroupStaticName)
                End If
            End If

            ' Held for the whole batch, so Ack and SetAlarmIDsToComment wait until every
            ' notification has been stored. The lock order is m_EventsForAck, then colAlarmGroups,
            ' then the alarm queue, as it is in the condition branch.
            SyncLock m_EventsForAck

                For Each newEvent As NewEvent In e.Events

                    Try

                        Dim conditionId As NodeId
                        ' Read through the ConditionId clause added in AddMonitoredItems; a null
                        ' value means the notification is not a condition.
                        conditionId = newEvent.[Get](Of NodeId)(NodeId.Null)
                        If (NodeId.IsNull(conditionId)) Then
                            If (newEvent.[Get](Of NodeId)(NodeId.Null, "EventType") = ObjectTypeIds.EventQueueOverflowEventType) Then
                                If Not (m_Error16) Then
                                    m_Error16 = True
                                    OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 4, "Queue Overflow " & m_ServerURL, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                End If
                            Else

                                If m_IncludeEvents = True Then

                                    ' A missing Time becomes DateTime.MinValue. The time is
                                    ' converted to UTC or to local time to match TimeStampIsUTC; a
                                    ' DateTimeKind.Unspecified value is left unchanged.
                                    Dim EventTimeStamp As DateTime = newEvent.[Get](Of DateTime)(DateTime.MinValue, "Time")
                                    If TimeStampIsUTC Then
                                        If EventTimeStamp.Kind = DateTimeKind.Local Then
                                            EventTimeStamp = EventTimeStamp.ToUniversalTime
                                        End If
                                    Else
                                        If EventTimeStamp.Kind = DateTimeKind.Utc Then
                                            EventTimeStamp = EventTimeStamp.ToLocalTime
                                        End If
                                    End If

                                    Dim sourceName As String = newEvent.[Get](Of String)("SourceName")
                                    Dim conditionName As String = newEvent.[Get](Of String)("ConditionName")
                                    Dim Severity As UShort = newEvent.[Get](Of UShort)("Severity")
                                    Dim Comment As String = newEvent.[Get](Of LocalizedText)(LocalizedText.Null, "Comment").ToString
                                    Dim Message As String = newEvent.[Get](Of LocalizedText)(LocalizedText.Null, "Message").ToString

                                    If OASLogs.m_LogTransactionsOPCUAE = True Then

                                        ' The row begins with a delimiter, leaving the conditionId
                                        ' column blank, and ends with four delimiters for the
                                        ' Activate, Acked, Units and currentState columns: 10
                                        ' delimiters in all, giving 11 columns as in the header.
                                        logInfo.Append(CSVDelimiter & EventTimeStamp.ToString("MM/dd/yyyy HH:mm:ss.fffffff"))
                                        logInfo.Append(CSVDelimiter & Severity.ToString)
                                        logInfo.Append(CSVDelimiter & conditionName)
                                        logInfo.Append(CSVDelimiter & sourceName)
                                        logInfo.Append(CSVDelimiter & Comment)
                                        logInfo.Append(CSVDelimiter & Message)
                                        logInfo.Append(CSVDelimiter)
                                        logInfo.Append(CSVDelimiter)
                                        logInfo.Append(CSVDelimiter)
                                        logInfo.AppendLine(CSVDelimiter)

                                        LogItems = True
                                    End If

                                    Dim AlarmGroupName As String = m_AlarmGroupStaticName
                                    If (m_AlarmGroupSource = ClassAEOPCServer.AlarmGroupSources.AlarmSource) Then
                                        AlarmGroupName = sourceName
                                        If (Not (AlarmGroupName = "")) Then
                                            alarmGroupsToAddList.Add(AlarmGroupName)
                                        End If
                                    End If

                                    ' Every plain event from one source shares the ID
                                    ' m_Name_|_sourceName_|_Event, for example
                                    ' "Srv1_|_Pump3_|_Event", so each event replaces the previous
                                    ' one from that source in the repeat check.
                                    Dim UniqueName As String = "Tag Event"

                                    Dim UniqueID As String = m_Name & "_|_" & sourceName & "_|_" & "Event"

                                    ' Parts are joined by " - " in the order source, condition,
                                    ' message. For example, "Pump3", "Overtemp" and "High" with
                                    ' all three flags on give "Pump3 - Overtemp - High". The
                                    ' current state is not used for plain events.
                                    Dim AlarmText As New System.Text.StringBuilder

                                    If IncludeSourceNameInAlarmText Then AlarmText.Append(sourceName)

                                    If IncludeConditionNameInAlarmText Then
                                        If AlarmText.Length > 0 Then AlarmText.Append(" - ")
                                        AlarmText.Append(conditionName)
                                    End If

                                    If IncludeMessageInAlarmText Then
                                        If AlarmText.Length > 0 Then AlarmText.Append(" - ")
                                        AlarmText.Append(Message)
                                    End If

                                    ' Used when every include flag is off, so an alarm never has
                                    ' empty text.
                                    If (AlarmText.Length = 0) Then
                                        AlarmText.Append("Undefined in " + OEMSettings.OEM_Short_Product_Name)
                                    End If

                                    ' With both flags on, the document text is "source -
                                    ' condition"; with only one on, it is that part alone.
                                    Dim DocumentText As String = ""
                                    If IncludeSourceNameInDocument Then DocumentText = sourceName

                                    If IncludeConditionNameInDocument Then
                                        If Not (DocumentText = "") Then DocumentText = DocumentText & " - "
                                        DocumentText = DocumentText & conditionName
                                    End If

                                    ' Messages that begin with "Condition refresh" (a
                                    ' case-sensitive match) are not turned into alarms.
                                    If Not Message.StartsWith("Condition refresh") Then

                                        Dim LogNewTagEvent As Boolean = True
                                        ' Plain events are recorded as active and acknowledged.
                                        ' The first event for an ID is stored and enqueued. A
                                        ' later one is enqueued only if it differs by IsEqual from
                                        ' the stored event, and it then replaces that event.
                                        Dim tagEvent As New ClassAE_Event(UniqueID, UniqueName, sourceName, conditionName, Severity, AlarmText.ToString, Comment, True, True, "", EventTimeStamp)
                                        If m_prevOPCUAEvents.ContainsKey(UniqueID) Then
                                            Dim prevEV As ClassAE_Event = CType(m_prevOPCUAEvents(UniqueID), ClassAE_Event)
                                            If prevEV.IsEqual(tagEvent) = True Then
                                                LogNewTagEvent = False
                                            Else
                                                m_prevOPCUAEvents(UniqueID) = tagEvent
                                            End If
                                        Else
                                            m_prevOPCUAEvents.Add(UniqueID, tagEvent)
                                        End If

                                        If LogNewTagEvent = True Then

                                            ' The group is registered under colAlarmGroups and the
                                            ' alarm is enqueued under the queue's own lock, nested
                                            ' inside it, the same order the condition branch uses.
                                            Dim alrmtoProcess As New ClassAlarmToProcess(UniqueID, UniqueName, AlarmGroupName, Severity, AlarmText.ToString, "", True, 0.0, EventTimeStamp, 0, False, True, 0, 0, 0, 0, 0, 0, 0, 0, m_Name, "", "", 0, 0.0, DocumentText, Comment)
                                            SyncLock colAlarmGroups
                                                If Not (AlarmGroupName = "") Then
                                                    If Not (colAlarmGroups.ContainsKey(AlarmGroupName)) Then
                                                        colAlarmGroups.Add(AlarmGroupName, AlarmGroupName)
                                                    End If
                                                    AlarmText.Append(Message)
                                                End If
                                                SyncLock OASAlarms.AlarmsToProcessQueue
                                                    OASAlarms.AlarmsToProcessQueue.Enqueue(alrmtoProcess)
                                                End SyncLock
                                            End SyncLock

                                        End If

                                    End If

                                End If

                                ' Any non-overflow notification without a ConditionId ends the
                                ' overflow state, even when m_IncludeEvents is off.
                                If m_Error16 Then
                                    m_Error16 = False
                                    Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 4, "Queue is OK " & m_ServerURL)
                                End If

                            End If

                            ' Skips condition handling, which would otherwise run with a null
                            ' ConditionId.
                            Continue For
                        End If

                        ' Condition branch: the same time conversion as for plain events.
                        Dim EventTimeStampA As DateTime = newEvent.[Get](Of DateTime)(DateTime.MinValue, "Time")
                        If TimeStampIsUTC Then
                            If EventTimeStampA.Kind = DateTimeKind.Local Then
                                EventTimeStampA = EventTimeStampA.ToUniversalTime
                            End If
                        Else
                            If EventTimeStampA.Kind = DateTimeKind.Utc Then
                                EventTimeStampA = EventTimeStampA.ToLocalTime
                            End If
                        End If

                        Dim sourceNameA As String = newEvent.[Get](Of String)("SourceName")
                        Dim conditionNameA As String = newEvent.[Get](Of String)("ConditionName")
                        Dim SeverityA As UShort = newEvent.[Get](Of UShort)("Severity")
                        Dim CommentA As String = newEvent.[Get](Of LocalizedText)(LocalizedText.Null, "Comment").ToString
                        Dim MessageA As String = newEvent.[Get](Of LocalizedText)(LocalizedText.Null, "Message").ToString
                        ' Boolean Id values from the ActiveState and AckedState browse paths in
                        ' the filter; they set the alarm's active and acknowledged flags.
                        Dim ActiveA As Boolean = newEvent.[Get](Of Boolean)("ActiveState", "Id")
                        Dim Acked As Boolean = newEvent.[Get](Of Boolean)("AckedState", "Id")
                        Dim EngineeringUnitsA As String = newEvent.[Get](Of LocalizedText)(LocalizedText.Null, "EngineeringUnits").ToString
                        ' Uses EnabledState/EffectiveDisplayName when the server provides it.
                        ' Otherwise it joins the ActiveState and AckedState texts with " - ";
                        ' texts "Active" and "Unacknowledged", for example, would give "Active -
                        ' Unacknowledged".
                        Dim CurrentStateAsLocalizedText As String = newEvent.[Get](Of LocalizedText)(LocalizedText.Null, "EnabledState", "EffectiveDisplayName").ToString
                        If (String.IsNullOrEmpty(CurrentStateAsLocalizedText)) Then
                            CurrentStateAsLocalizedText = newEvent.[Get](Of LocalizedText)(LocalizedText.Null, "ActiveState").ToString
                            CurrentStateAsLocalizedText = CurrentStateAsLocalizedText & " - " & newEvent.[Get](Of LocalizedText)(LocalizedText.Null, "AckedState").ToString
                        End If

                        ' Condition rows fill all 11 columns, starting with the condition ID text.
                        If OASLogs.m_LogTransactionsOPCUAE = True Then
                            logInfo.Append(conditionId.ToString)
                            logInfo.Append(CSVDelimiter & EventTimeStampA.ToString("MM/dd/yyyy HH:mm:ss.fffffff"))
                            logInfo.Append(CSVDelimiter & SeverityA.ToString)
                            logInfo.Append(CSVDelimiter & conditionNameA)
                            logInfo.Append(CSVDelimiter & sourceNameA)
                            logInfo.Append(CSVDelimiter & CommentA)
                            logInfo.Append(CSVDelimiter & MessageA)
                            logInfo.Append(CSVDelimiter & ActiveA.ToString)
                            logInfo.Append(CSVDelimiter & Acked.ToString)
                            logInfo.Append(CSVDelimiter & EngineeringUnitsA)
                            logInfo.AppendLine(CSVDelimiter & CurrentStateAsLocalizedText)
                            LogItems = True
                        End If


                        ' Same group choice as for plain events, applied per condition.
                        Dim AlarmGroupNameA As String = m_AlarmGroupStaticName
                        If (m_AlarmGroupSource = ClassAEOPCServer.AlarmGroupSources.AlarmSource) Then
                            AlarmGroupNameA = sourceNameA
                            If (Not (AlarmGroupNameA = "")) Then
                                alarmGroupsToAddList.Add(AlarmGroupNameA)
                            End If
                        End If

                        Dim UniqueNameA As String = m_AlarmType.ToString

                        ' For example, m_Name "Srv1" and AlarmType Digital give
                        ' "Srv1_|_<conditionId text>_|_Digital"; the callers of Ack must pass IDs
                        ' in exactly this form.
                        Dim UniqueIDA As String = m_Name & "_|_" & conditionId.ToString & "_|_" & UniqueNameA

                        'Save event for Alarm Acknowledgement
                        If (m_EventsForAck.ContainsKey(UniqueIDA)) Then
                            ' Only the newest notification per condition is kept, so an
                            ' acknowledgement sends the EventId of the most recent event.
                            m_EventsForAck(UniqueIDA) = newEvent
                        Else
                            m_EventsForAck.Add(UniqueIDA, newEvent)
                        End If

                        ' Same joining as for plain events, with the current-state text added as a
                        ' fourth part. For example, "Pump3", "Overtemp", "High" and "Active -
                        ' Unacknowledged" give "Pump3 - Overtemp - High - Active -
                        ' Unacknowledged".
                        Dim AlarmTextA As New System.Text.StringBuilder

                        If IncludeSourceNameInAlarmText Then AlarmTextA.Append(sourceNameA)

                        If IncludeConditionNameInAlarmText Then
                            If AlarmTextA.Length > 0 Then AlarmTextA.Append(" - ")
                            AlarmTextA.Append(conditionNameA)
                        End If

                        If IncludeMessageInAlarmText Then
                            If AlarmTextA.Length > 0 Then AlarmTextA.Append(" - ")
                            AlarmTextA.Append(MessageA)
                        End If

                        If IncludeCurrentStateInAlarmText Then
                            If AlarmTextA.Length > 0 Then AlarmTextA.Append(" - ")
                            AlarmTextA.Append(CurrentStateAsLocalizedText)
                        End If


                        If (AlarmTextA.Length = 0) Then
                            AlarmTextA.Append("Undefined in " + OEMSettings.OEM_Short_Product_Name)
                        End If

                        Dim DocumentTextA As String = ""
                        If IncludeSourceNameInDocument Then DocumentTextA = sourceNameA

                        If IncludeConditionNameInDocument Then
                            If Not (DocumentTextA = "") Then DocumentTextA = DocumentTextA & " - "
                            DocumentTextA = DocumentTextA & conditionNameA
                        End If


                        ' The repeat check compares active and acknowledged state too, so an
                        ' acknowledgement or a state change on the same condition is enqueued
                        ' again.
                        Dim LogNewEvent As Boolean = True
                        Dim ev As New ClassAE_Event(UniqueIDA, UniqueNameA, sourceNameA, conditionNameA, SeverityA, AlarmTextA.ToString, CommentA, ActiveA, Acked, "", EventTimeStampA)
                        If m_prevOPCUAEvents.ContainsKey(UniqueIDA) Then
                            Dim prevEV As ClassAE_Event = CType(m_prevOPCUAEvents(UniqueIDA), ClassAE_Event)
                            If prevEV.IsEqual(ev) = True Then
                                LogNewEvent = False
                            Else
                                m_prevOPCUAEvents(UniqueIDA) = ev
                            End If
                        Else
                            m_prevOPCUAEvents.Add(UniqueIDA, ev)
                        End If


                        If LogNewEvent = True Then

                            ' Passes the condition's units, active flag and acknowledged flag on
                            ' to the alarm processor.
                            Dim alrmtoProcess As New ClassAlarmToProcess(UniqueIDA, UniqueNameA, AlarmGroupNameA, SeverityA, AlarmTextA.ToString, EngineeringUnitsA, ActiveA, 0.0, EventTimeStampA, 0, Acked, True, 0, 0, 0, 0, 0, 0, 0, 0, m_Name, "", "", 0, 0.0, DocumentTextA, CommentA)
                            SyncLock colAlarmGroups
                                If Not (AlarmGroupNameA = "") Then
                                    If Not (colAlarmGroups.ContainsKey(AlarmGroupNameA)) Then
                                        colAlarmGroups.Add(AlarmGroupNameA, AlarmGroupNameA)
                                    End If
                                End If
                                SyncLock OASAlarms.AlarmsToProcessQueue
                                    OASAlarms.AlarmsToProcessQueue.Enqueue(alrmtoProcess)
                                End SyncLock
                            End SyncLock

                        End If


                        ' Recovery log once a notification completes after an earlier per-event
                        ' failure.
                        If m_Error17 Then
                            m_Error17 = False
                            Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 17, "Event Error " & m_ServerURL & " Success")
                        End If


                    Catch ex As Exception
                        ' Only this notification is skipped; the loop continues with the next one.
                        If OASLogs.m_LogTransactionsOPCUAE = True Then
                            logInfo.AppendLine("Exception: " & ex.Message)
                        End If

                        If Not m_Error17 Then
                            m_Error17 = True
                            OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 17, "Event Error " & m_ServerURL & " " & vbCrLf & "Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        End If
                    End Try

                Next
            End SyncLock

            ' Duplicates in the list, such as one source repeated across a batch, are harmless
            ' because each name is checked before it is added.
            SyncLock colAlarmGroups
                For Each alarmGroupsToAdd In alarmGroupsToAddList
                    alarmGroupToAdd = CStr(alarmGroupsToAdd)
                    If Not (colAlarmGroups.ContainsKey(alarmGroupToAdd)) Then
                        colAlarmGroups.Add(alarmGroupToAdd, alarmGroupToAdd)
                    End If
                Next
            End SyncLock

            ' One transaction entry per batch, written only if at least one row was added.
            If OASLogs.m_LogTransactionsOPCUAE = True Then
                If LogItems = True Then
                    OASLogs.LogTransaction(logInfo.ToString)
                End If
            End If

            ' The outer Try catches failures outside the per-event blocks, such as in the group
            ' registration; those are logged through m_Error04.
            If m_Error04 Then
                m_Error04 = False
                Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 4, "Event Change Success " & m_ServerURL)
            End If
        Catch ex As Exception
            If Not m_Error04 Then
                m_Error04 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Subscription", 4, "Event Change Error " & m_ServerURL & " " & vbCrLf & "Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
        End Try

    End Sub

    Private m_session As NormeTra.UaClient.Session
    Private m_sessionName As String = ""
    Private m_discovery As NormeTra.UaClient.Discovery

    ''' <summary>
    ''' Acts only on the session this instance created, matched by name. Connected sets IsConnected
    ''' and adds monitored items once. ReconnectStarted changes nothing, so IsConnected stays True
    ''' while the session reconnects. Any other status is logged on every occurrence, not latched,
    ''' and clears IsConnected.
    ''' </summary>
    Private Sub Session_ServerConnectionStatusUpdate(ByVal sender As Session, ByVal e As NormeTra.UaClient.ServerConnectionStatusUpdateEventArgs)
        If (Not sender Is Nothing) AndAlso (Not (m_sessionName = "")) Then
            If (sender.SessionName = m_sessionName) Then
                If (e.Status = NormeTra.UaClient.ServerConnectionStatus.Connected) Or (e.Status = NormeTra.UaClient.ServerConnectionStatus.ReconnectStarted) Then
                    If (e.Status = NormeTra.UaClient.ServerConnectionStatus.Connected) Then
                        IsConnected = True

                        If (Not m_MonitoredActivated) Then
                            AddMonitoredItems()
                        End If

                        If m_Error09 Then
                            m_Error09 = False
                            OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Connection", 2, "Connected " & m_ServerURL)
                        End If
                    End If
                Else
                    m_Error09 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Connection", 2, "Disconnected " & m_ServerURL & " " & e.Status.ToString, False, False, "", New System.Diagnostics.StackFrame(0, True))
                    If (IsConnected = True) Then
                        IsConnected = False
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Answers the session's insecure-credentials check with the same setting that Connect used.
    ''' </summary>
    Private Sub OnInsecureCredentials(ByVal sender As NormeTra.UaClient.Session, ByVal e As NormeTra.UaClient.InsecureCredentialsEventArgs)
        e.AllowInsecureCredentials = m_AllowInvalidCertificate
    End Sub

    ''' <summary>
    ''' Builds one Acknowledge call for each ID found in m_EventsForAck, using the stored
    ''' notification's ConditionId as the object and its EventId bytes plus an empty comment as the
    ''' inputs. Unknown IDs are skipped without a log. The calls are sent together after the lock is
    ''' released.
    ''' </summary>
    Friend Sub Ack(AlarmIDsToAck() As String)

        Try
            Dim callMethodRequests As New System.Collections.Generic.List(Of NormeTra.UaBase.CallMethodRequest)

            SyncLock m_EventsForAck
                For Each AlarmIDToAck As String In AlarmIDsToAck

                    If (m_EventsForAck.ContainsKey(AlarmIDToAck)) Then
                        Dim EventToAck As NormeTra.UaClient.NewEvent = CType(m_EventsForAck.Item(AlarmIDToAck), NormeTra.UaClient.NewEvent)

                        Dim CallMethodRequest As NormeTra.UaBase.CallMethodRequest = New NormeTra.UaBase.CallMethodRequest() With {.ObjectId = EventToAck.MonitoredItem.Filter.GetValue(Of NormeTra.UaBase.NodeId)(EventToAck.Event), .MethodId = NormeTra.UaBase.MethodIds.AcknowledgeableConditionType_Acknowledge}
                        CallMethodRequest.InputArguments.Add(EventToAck.MonitoredItem.Filter.GetValue(Of Byte())(EventToAck.Event, CType("EventId", NormeTra.UaBase.QualifiedName)))
                        CallMethodRequest.InputArguments.Add(New NormeTra.UaBase.Variant())
                        callMethodRequests.Add(CallMethodRequest)
                    End If

                Next
            End SyncLock

            Dim CallMethodResults As List(Of NormeTra.UaBase.CallMethodResult) = NormeTra.UaClient.ServiceClient.CallList(Me.m_session, callMethodRequests)
            ' An exception or a bad status on any single call sets m_Error18.
            Dim ackFailed As Boolean = False
            ' Only the first bad status logs while the flag is clear; later failures in the same
            ' batch only set ackFailed.
            For i As Integer = 0 To CallMethodResults.Count - 1
                If (CallMethodResults.Item(i).StatusCode.IsBad()) Then
                    Dim tempstring As String = CallMethodResults.Item(i).StatusCode.ToString(True)
                    ackFailed = True
                    If Not m_Error18 Then
                        m_Error18 = True
                        OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Acknowledge", 1, "Acknowledge Error " & m_ServerURL & " " & tempstring, False, False, "", New System.Diagnostics.StackFrame(0, True))
                    End If
                End If
            Next

            ' The recovery log requires every call in this batch to have succeeded.
            If m_Error18 AndAlso Not ackFailed Then
                m_Error18 = False
                Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Acknowledge", 1, "Acknowledge Success " & m_ServerURL)
            End If

        Catch ex As Exception

            If Not m_Error18 Then
                m_Error18 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Acknowledge", 1, "Acknowledge Error " & m_ServerURL & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Comments is matched to AlarmIDsToComment by index, so it needs at least as many entries; a
    ''' shorter array throws into the Catch. Each known ID gets the condition's Acknowledge method
    ''' with its EventId and the comment text as inputs.
    ''' </summary>
    Friend Sub SetAlarmIDsToComment(AlarmIDsToComment() As String, Comments() As String)

        Try
            Dim callMethodRequests As New System.Collections.Generic.List(Of NormeTra.UaBase.CallMethodRequest)

            SyncLock m_EventsForAck
                For CommentIndex As Integer = 0 To AlarmIDsToComment.GetLength(0) - 1
                    If (m_EventsForAck.ContainsKey(AlarmIDsToComment(CommentIndex))) Then
                        Dim EventToAck As NormeTra.UaClient.NewEvent = CType(m_EventsForAck.Item(AlarmIDsToComment(CommentIndex)), NormeTra.UaClient.NewEvent)

                        Dim CallMethodRequest As NormeTra.UaBase.CallMethodRequest = New NormeTra.UaBase.CallMethodRequest() With {.ObjectId = EventToAck.MonitoredItem.Filter.GetValue(Of NormeTra.UaBase.NodeId)(EventToAck.Event), .MethodId = NormeTra.UaBase.MethodIds.AcknowledgeableConditionType_Acknowledge}
                        CallMethodRequest.InputArguments.Add(EventToAck.MonitoredItem.Filter.GetValue(Of Byte())(EventToAck.Event, CType("EventId", NormeTra.UaBase.QualifiedName)))

                        Dim CommentToSet As New NormeTra.UaBase.LocalizedText(Comments(CommentIndex))
                        CallMethodRequest.InputArguments.Add(CommentToSet)

                        callMethodRequests.Add(CallMethodRequest)
                    End If
                Next

            End SyncLock
            ' The calls run after the lock is released. m_Error18 is shared with Ack, so a comment
            ' batch that returns without an exception clears a flag that Ack set and logs the
            ' Comment recovery message.
            Dim CallMethodResults As List(Of NormeTra.UaBase.CallMethodResult) = NormeTra.UaClient.ServiceClient.CallList(Me.m_session, callMethodRequests)
            For i As Integer = 0 To CallMethodResults.Count - 1
                If (CallMethodResults.Item(i).StatusCode.IsBad()) Then
                    Dim tempstring As String = CallMethodResults.Item(i).StatusCode.ToString(True)
                End If
            Next

            If m_Error18 Then
                m_Error18 = False
                Call OASLogs.LogSystemError(0, False, "OPCUAAlarmsAndEvents", m_Name, "Comment", 1, "Comment Success " & m_ServerURL)
            End If

        Catch ex As Exception

            If Not m_Error18 Then
                m_Error18 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUAAlarmsAndEvents", m_Name, "Comment", 1, "Comment Error " & m_ServerURL & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If

        End Try

    End Sub

End Class
#Enable Warning BC42016, BC42017, BC42018, BC42019, BC42021, BC42304, BC42322
