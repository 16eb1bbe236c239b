' Manages one named driver's client session to an OPC UA server, with an optional failover server.
' Callers pass settings to the parameterized Connect, which only stores them and sets
' m_NeedsReconnect. A 30 ms timer then runs the primary/failover state machine, calls Disconnect
' and the private Connect, and raises ValuesChanged for each data-change batch that subscription
' callbacks queued in m_DataValues. AddMonitoredItems and RemoveMonitoredItems keep one
' subscription per update rate, and WriteValues sends batched asynchronous writes whose outcomes
' OnWriteComplete reports to transaction callbacks, write-result slots and quality delegates. The
' namespace map, the registered-node map and the server operation limits are rebuilt on each
' connect and shared by the read, write and subscribe paths.
Imports System.Text
Imports NormeTra.UaBase
Imports NormeTra.UaClient
Imports System.Collections.Concurrent
Imports NormeTra

Public Class ClassDriverInterfaceOPCUAClient

#Region "Variables"

    ''' <summary>
    ''' Each flag records that one kind of error has been logged. A success on the same path that
    ''' finds the flag set writes a recovery entry and clears it. Where the failing path also tests
    ''' the flag first (m_Error02 to m_Error06 and m_Error10), a repeated failure is logged only
    ''' once. Shutdown closes out any flag that is still set.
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
    Private m_Error10 As Boolean = False
    Private m_Error12 As Boolean = False
    Private m_Error13 As Boolean = False
    Private m_Error14 As Boolean = False
    Private m_Error15 As Boolean = False

    ''' <summary>
    ''' Keyed by update rate. The Integer rate is stored through implicit conversion to its string
    ''' form, so 1000 becomes "1000". Each value is a Dictionary of item ids already logged as
    ''' failing to add at that rate, so a failure is logged only on its first occurrence.
    ''' </summary>
    Private m_UpdateRateAddItemsErrorList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Same layout as the add list, but holds items whose deletion returned a bad status in
    ''' RemoveMonitoredItems.
    ''' </summary>
    Private m_UpdateRateRemoveItemsErrorList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keyed by the full node key "id_|_namespace_|_idtype". An entry means a write error for that
    ''' node has already been logged. OnWriteComplete removes the entry, logging a success, when a
    ''' later write to the node is good.
    ''' </summary>
    Private m_WriteErrorList As New Dictionary(Of String, Object)

    Friend m_Name As String = "" ' This is name of the area (driver) as it appears in OAS.



    Private m_ServerURL As String = "" 'This is the URL of the Server
    Private m_EndPoint As String = ""
    Private m_DisableEndpointValidation As Boolean = False
    Private m_UseSecurity As Boolean = False
    Private m_DomainNameSecurityOverride As String
    ''' <summary>
    ''' Selects how the primary session authenticates in the private Connect: anonymously, with a
    ''' user name and password, or with a certificate loaded from the PFX file and password held
    ''' below.
    ''' </summary>
    Private m_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
    Private m_OPCUAUsername As String = ""
    Private m_OPCUAPassword As String = ""
    Private m_OPCUAPFXCertificateFilePath As String = ""
    Private m_OPCUAPFXCertificatePassword As String = ""
    Private m_AllowInvalidCertificate As Boolean = False
    ''' <summary>
    ''' The timing settings in this block are in seconds. The private Connect and AddMonitoredItems
    ''' multiply them by 1000 before handing them to the session or subscription, so 60 becomes
    ''' 60000 ms.
    ''' </summary>
    Private m_OPCUAWatchdogTimeout As Double = 60.0R
    Private m_OPCUASessionTimeout As Double = 600.0R

    Private m_OPCUAOperationTimeout As Double = 120.0
    Private m_OPCUAPublishTimeout As Double = 60.0
    Private m_OPCUASecureChannelTimeout As Double = 120.0
    Private m_OPCUAMaxKeepAliveTime As Double = 100.0
    Private m_OPCUALifetime As Double = 1200.0
    ''' <summary>
    ''' Copied onto each subscription when AddMonitoredItems creates it, together with the priority
    ''' below. Changing either value only affects subscriptions created afterwards.
    ''' </summary>
    Private m_OPCUAMaxNotificationsPerPublish As UInteger = 0
    Private m_OPCUAPriority As Byte = 0

    Private m_OPCUAWatchdogCycleTime As Double = 30.0R
    Private m_OPCUAReconnectDelay As Double = 60.0R
    Private m_OPCUAReconnectTimeout As Double = 60.0R

    ''' <summary>
    ''' Namespace index that AddMonitoredItems uses when an item's namespace URI is not in
    ''' m_NameSpaces. The read, write and data-type paths fall back to 0 instead.
    ''' </summary>
    Private m_OPCUADefaultNamespaceIndex As Integer = 2

    ''' <summary>
    ''' The failover settings mirror the primary ones. The private Connect uses one set or the other
    ''' according to m_UseFailoverSettings.
    ''' </summary>
    Private m_EnableFailover As Boolean = False
    Private m_Failover_ServerURL As String = "" 'This is the URL of the failover server
    Private m_Failover_EndPoint As String = ""
    Private m_Failover_UseSecurity As Boolean = False
    Private m_Failover_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
    Private m_Failover_OPCUAUsername As String = ""
    Private m_Failover_OPCUAPassword As String = ""
    Private m_Failover_OPCUAPFXCertificateFilePath As String = ""
    Private m_Failover_OPCUAPFXCertificatePassword As String = ""

    ''' <summary>
    ''' True while the timer's state machine has chosen the failover server. The private Connect
    ''' reads it to pick parameters, and every log message reads it to pick which URL to show.
    ''' </summary>
    Private m_UseFailoverSettings As Boolean = False
    Private m_ForceFailover As Boolean = False
    Private m_ForcePrimary As Boolean = False
    ''' <summary>
    ''' Initialised a century in the past so the first elapsed-time test in TimerRoutine passes at
    ''' once. The parameterized Connect resets both timestamps the same way.
    ''' </summary>
    Private m_LastReconnectTime As Date = Date.UtcNow.AddYears(-100)
    Private m_LastFailoverReconnectTime As Date = Date.UtcNow.AddYears(-100)
    ''' <summary>
    ''' With the value 60, a failed primary attempt at 10:00:00 is not retried on the primary before
    ''' 10:01:00. The same wait applies between failover attempts.
    ''' </summary>
    Private m_CheckToReturnToOnlineRate As Double = 60.0 'This is to time for checking to go back from failover to online


    ''' <summary>
    ''' State of the primary/failover machine in TimerRoutine. FirstConnect forces an immediate
    ''' primary attempt; Primary and Failover record which server was tried last.
    ''' </summary>
    Private m_LastFailoverMode As FailOverState = FailOverState.FirstConnect

    ''' <summary>
    ''' Field initialisers run before the constructor body, so this timer starts ticking every 30 ms
    ''' as soon as the object exists. Until settings arrive it only drains the data queue, because
    ''' m_NeedsReconnect is False.
    ''' </summary>
    Private localTimer As New Threading.Timer(New Threading.TimerCallback(AddressOf TimerRoutine), Nothing, 30, 30)
    ''' <summary>
    ''' Guards TimerRoutine against overlapping ticks. A tick that finds it set does nothing, so a
    ''' slow connect is never re-entered by the next tick.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    ''' <summary>
    ''' Set by the parameterized Connect, by a failed private Connect, and by the ForceFailover and
    ''' ForcePrimary setters. TimerRoutine clears it just before reconnecting, so a failing connect
    ''' keeps requesting its own retry.
    ''' </summary>
    Private m_NeedsReconnect As Boolean = False
    ''' <summary>
    ''' Set by Shutdown to stop TimerRoutine from reconnecting. The parameterized Connect sets it
    ''' back to False when it applies new settings.
    ''' </summary>
    Private m_Shutdown As Boolean = False

    ''' <summary>
    ''' Hand-off queue of DataValuesFromServer batches, from subscription callbacks to TimerRoutine.
    ''' Both sides also lock on the queue object, so the snapshot and clear in TimerRoutine cannot
    ''' lose a batch.
    ''' </summary>
    Private m_DataValues As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' The server operation limits below are read after each connect. A value that cannot be read
    ''' or converted keeps its previous value.
    ''' </summary>
    Private m_MaxItemsPerCall As UInteger = 0
    ''' <summary>
    ''' Batch size for WriteValues. The value 0 means the whole request is sent in one call.
    ''' </summary>
    Private m_MaxNodesPerWrite As UInteger = 0
    Private m_MaxNodesPerRead As UInteger = 10000

    ''' <summary>
    ''' Maps a namespace URI to its index, stored as a boxed UShort. It is rebuilt from the
    ''' session's namespace array on each connect and guarded by locking the dictionary itself.
    ''' </summary>
    Private m_NameSpaces As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps an update rate (the string form of the Integer milliseconds) to the Subscription
    ''' created for it. There is at most one subscription per rate.
    ''' </summary>
    Private m_Subscriptions As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Set True after the private Connect succeeds or the session reports Connected. Set False on
    ''' disconnect or loss. Subscription data that arrives while it is False is dropped.
    ''' </summary>
    Friend IsConnected As Boolean = False
    ''' <summary>
    ''' Set after each reconnect by TimerRoutine and on a Connected status update. This class only
    ''' ever sets it.
    ''' </summary>
    Friend NeedTagRefresh As Boolean = False
    ''' <summary>
    ''' Set when monitored items could not be added because the subscription was transferring. This
    ''' class only ever sets it.
    ''' </summary>
    Friend NeedResubscribeRetry As Boolean = False

    ''' <summary>
    ''' Reused across reconnects. The private Connect creates it only when it is Nothing; otherwise
    ''' it resets and reconnects the same object, so its event handlers are attached only once.
    ''' </summary>
    Friend m_session As Session

    ''' <summary>
    ''' Random name given to the session. Session_ServerConnectionStatusUpdate ignores events whose
    ''' sender has a different name.
    ''' </summary>
    Private m_sessionName As String = ""


    Private m_discovery As Discovery
    ''' <summary>
    ''' Created lazily by GetGSDataType. It is dropped on every disconnect and reconnect, so type
    ''' information is reloaded from the new session.
    ''' </summary>
    Friend m_dataTypeManager As DataTypeManager

    ''' <summary>
    ''' Maps the full node key "id_|_namespace_|_idtype" to the NodeId the server returned from
    ''' RegisterNodes. WriteValues looks keys up here to use the registered id instead of parsing
    ''' one. Cleared on every connect and disconnect.
    ''' </summary>
    Private m_RegisteredNodes As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Lets WriteValues skip locking and searching m_RegisteredNodes when nothing has been
    ''' registered since the last reset.
    ''' </summary>
    Private m_NodesHaveBeenRegistered As Boolean

#End Region

    ''' <summary>
    ''' True while the state machine is targeting the failover server's parameters.
    ''' </summary>
    Friend ReadOnly Property IsUsingFailoverParameters As Boolean
        Get
            Return m_UseFailoverSettings
        End Get
    End Property

    ''' <summary>
    ''' Only a change of value has any effect. With failover enabled, turning it on makes the next
    ''' tick connect to the failover server. Turning it off also resets the state to FirstConnect,
    ''' so the next tick goes straight back to the primary.
    ''' </summary>
    Friend Property ForceFailover As Boolean
        Get
            Return m_ForceFailover
        End Get
        Set(value As Boolean)
            If value <> m_ForceFailover Then
                m_ForceFailover = value
                If m_EnableFailover = True Then
                    If value = False Then
                        m_LastFailoverMode = FailOverState.FirstConnect
                    End If
                    m_NeedsReconnect = True
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Turning it on while failover is enabled and the failover server is in use resets the state
    ''' to FirstConnect and requests a reconnect to the primary. While it stays on, FailoverAllowed
    ''' is False, so the Primary state only retries the primary.
    ''' </summary>
    Friend Property ForcePrimary As Boolean
        Get
            Return m_ForcePrimary
        End Get
        Set(value As Boolean)
            If value <> m_ForcePrimary Then
                m_ForcePrimary = value

                If value = True AndAlso m_EnableFailover = True AndAlso m_UseFailoverSettings = True Then
                    m_LastFailoverMode = FailOverState.FirstConnect
                    m_NeedsReconnect = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' False when failover is disabled or ForcePrimary is on. TimerRoutine consults it only in the
    ''' Primary state.
    ''' </summary>
    Private ReadOnly Property FailoverAllowed As Boolean
        Get
            If m_EnableFailover = True AndAlso m_ForcePrimary = False Then
                Return True
            End If

            Return False
        End Get


    End Property

#Region "Events"
    ''' <summary>
    ''' Raised from TimerRoutine for queued subscription data, where UserData is the subscription's
    ''' update rate. Also raised directly from ReadNodeIDsandNamespaces on the caller's thread with
    ''' UserData "0". The four arrays are parallel: entry k of each describes the same node.
    ''' </summary>
    Public Event ValuesChanged(ByVal UserData As String, ByVal NodeIDsAndNamespaces() As String, ByVal Values() As Object, ByVal Qualities() As Boolean, ByVal TimeStamps() As DateTime)
    ''' <summary>
    ''' Raised by Disconnect when it tears down a connected session. Also raised by the status
    ''' handler when a connected session reports any status other than Connected or Connecting.
    ''' </summary>
    Public Event ConnectionLost()
#End Region

    ''' <summary>
    ''' One data-change notification, held in m_DataValues until TimerRoutine raises it. The arrays
    ''' are parallel, with one entry per change in the notification.
    ''' </summary>
    Private Class DataValuesFromServer
        Friend UserData As Object
        Friend NodeIdsAndNamspaces() As String
        Friend Values() As Object
        Friend Qualities() As Boolean
        Friend TimeStamps() As DateTime

        ''' <summary>
        ''' The arrays are stored by reference, and TimerRoutine passes these same arrays to
        ''' ValuesChanged.
        ''' </summary>
        Friend Sub New(ByVal NewUserData As Object, ByVal NewNodeIdsAndNamspaces() As String, ByVal NewValues() As Object, ByVal NewQualities() As Boolean, ByVal NewTimeStamps() As DateTime)
            UserData = NewUserData
            NodeIdsAndNamspaces = NewNodeIdsAndNamspaces
            Values = NewValues
            Qualities = NewQualities
            TimeStamps = NewTimeStamps

        End Sub
    End Class

    ''' <summary>
    ''' Only stores the driver name. No connection is made until the parameterized Connect supplies
    ''' settings and the timer acts on them.
    ''' </summary>
    Public Sub New(ByVal NewName As String)
        Try
            'Called By the OpcUaManager
            m_Name = NewName

            If m_Error08 = True Then
                m_Error08 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Constructor", 1, "Success " & m_ServerURL, False, False, "")
            End If
        Catch ex As Exception
            m_Error08 = True
            OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Constructor", 1, "Error starting " & m_ServerURL & " " & vbNewLine & _
                                     "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback, run every 30 ms on a thread-pool thread. It first performs any requested
    ''' reconnect according to the primary/failover state, then raises ValuesChanged for every batch
    ''' queued since the last tick. Exceptions are swallowed, so the timer keeps running after a
    ''' failed step.
    ''' </summary>
    Private Sub TimerRoutine(ByVal State As Object)
        Dim tempEnterTimer As Boolean = False
        SyncLock localTimer
            ' The test and the set happen under the lock, so two overlapping ticks cannot both
            ' enter. The tick that loses skips its work entirely.
            tempEnterTimer = Not m_InTimerRoutine
            m_InTimerRoutine = True
        End SyncLock
        If tempEnterTimer = True Then
            Try

                ' Reconnect work happens only when requested and not shut down. Otherwise the tick
                ' just drains the queue.
                If m_NeedsReconnect = True AndAlso m_Shutdown = False Then

                    Dim DoReconnect As Boolean = False

                    ' UTC keeps the elapsed-time tests unaffected by local clock shifts such as
                    ' daylight-saving changes.
                    Dim Timestamp As Date = Date.UtcNow

                    ' Forced failover reconnects to the failover server at once unless it is
                    ' already the current target. In that case it retries only after
                    ' m_CheckToReturnToOnlineRate seconds have passed since the last failover
                    ' attempt. Reaching here in Failover state means the reconnect flag was raised
                    ' again, so the last attempt did not hold, and a forced-failover failure is
                    ' logged.
                    If m_ForceFailover = True AndAlso m_EnableFailover = True Then
                        ' The Timestamp-earlier-than-last test also allows a retry when the clock
                        ' has moved backwards. Without it, retries would be blocked until the
                        ' clock caught up.
                        If m_LastFailoverMode <> FailOverState.Failover OrElse (Timestamp < m_LastFailoverReconnectTime) OrElse Timestamp > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                            If m_LastFailoverMode = FailOverState.Failover Then
                                ForcedFailoverLog.LogForcedFailoverFailure("OPCUA", m_Name, "not connected to the failover endpoint")
                            End If

                            m_UseFailoverSettings = True
                            DoReconnect = True

                            m_LastFailoverReconnectTime = Timestamp
                            m_LastFailoverMode = FailOverState.Failover
                        End If
                    Else
                        ' Trace with failover enabled, a 60 s rate and both servers down. At t=0,
                        ' FirstConnect tries the primary and moves to Primary. On the next tick
                        ' the last failover time is a century old, so it tries the failover at
                        ' about t=0.03 s and moves to Failover. Failover waits until t>60 s to try
                        ' the primary; Primary then waits until t>60.03 s to try the failover. The
                        ' two servers alternate about once a minute.
                        Select Case m_LastFailoverMode
                            ' First attempt after new settings, or after a ForceFailover or
                            ' ForcePrimary reset. It always goes to the primary without waiting.
                            Case FailOverState.FirstConnect

                                DoReconnect = True

                                m_UseFailoverSettings = False

                                m_LastReconnectTime = Timestamp
                                m_LastFailoverMode = FailOverState.Primary
                            Case FailOverState.Primary

                                ' After a primary attempt, switch to the failover server when
                                ' allowed and enough time has passed since the last failover
                                ' attempt. Otherwise retry the primary on its own timer.
                                If FailoverAllowed Then
                                    If (Timestamp < m_LastFailoverReconnectTime) Or Timestamp > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        m_UseFailoverSettings = True
                                        DoReconnect = True

                                        m_LastFailoverReconnectTime = Timestamp
                                        m_LastFailoverMode = FailOverState.Failover
                                    End If
                                Else
                                    If (Timestamp < m_LastReconnectTime) Or Timestamp > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        m_UseFailoverSettings = False
                                        DoReconnect = True

                                        m_LastReconnectTime = Timestamp
                                        m_LastFailoverMode = FailOverState.Primary
                                    End If
                                End If
                            ' After a failover attempt, the next try always goes to the primary,
                            ' once the rate has elapsed since the last primary attempt.
                            Case FailOverState.Failover
                                If (Timestamp < m_LastReconnectTime) Or Timestamp > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                    m_UseFailoverSettings = False
                                    DoReconnect = True

                                    m_LastReconnectTime = Timestamp
                                    m_LastFailoverMode = FailOverState.Primary
                                End If
                        End Select
                    End If


                    ' The flag is cleared before connecting because the private Connect sets it
                    ' again on failure. That is what drives the next retry through the state
                    ' machine.
                    If DoReconnect = True Then
                        m_NeedsReconnect = False

                        ' The old connection is torn down first. This deletes every subscription
                        ' and raises ConnectionLost if the driver was connected.
                        Disconnect()
                        Connect()

                        ' Disconnect deleted every subscription, so none of the earlier monitored
                        ' items exist on the new session. This flag records that they need to be
                        ' added again.
                        NeedTagRefresh = True
                    End If
                End If

                ' A cheap test made before taking the lock. When it is zero, the tick skips the
                ' snapshot entirely.
                If m_DataValues.Count <> 0 Then
                    Dim localDataValuesFromServer() As DataValuesFromServer = Array.Empty(Of DataValuesFromServer)()

                    ' The snapshot and the clear of the queue both happen under the lock
                    ' Subscription_DataChanged takes before it calls Enqueue.
                    SyncLock m_DataValues

                        ' Sized from the count read under the lock. Subscription_DataChanged also
                        ' locks before enqueuing, so the count cannot grow between here and the
                        ' Clear.
                        ReDim localDataValuesFromServer(m_DataValues.Count - 1)

                        m_DataValues.CopyTo(localDataValuesFromServer, 0)

                        m_DataValues.Clear()

                    End SyncLock

                    ' Events are raised after the lock is released. Handlers run on the timer
                    ' thread without holding up Subscription_DataChanged.
                    For Each localDataValue As DataValuesFromServer In localDataValuesFromServer
                        RaiseEvent ValuesChanged(localDataValue.UserData, localDataValue.NodeIdsAndNamspaces, localDataValue.Values, localDataValue.Qualities, localDataValue.TimeStamps)
                    Next

                End If

            Catch ex As Exception
            End Try

            ' Reset outside the lock. The next tick may enter as soon as this runs.
            m_InTimerRoutine = False

        End If


    End Sub

    ''' <summary>
    ''' Stores new connection settings and asks TimerRoutine to reconnect; it does not connect by
    ''' itself. When every setting matches the stored one and ForceConnect is False, nothing
    ''' changes, so repeated calls with the same configuration do not drop a working session.
    ''' </summary>
    Friend Sub Connect(ByVal serverURL As String, ByVal UseSecurity As Boolean, ByVal DomainNameSecurityOverride As String, ByVal AuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes, ByVal UserName As String, ByVal Password As String, ByVal PFXCertificateFilePath As String, ByVal PFXCertificatePassword As String, ByVal NewEndPoint As String, ByVal NewAllowInvalidCertificate As Boolean, ByVal NewOPCUAWatchdogTimeout As Double, ByVal NewOPCUASessionTimeout As Double, ByVal NewOPCUAWatchdogCycleTime As Double, ByVal NewOPCUAReconnectDelay As Double, ByVal NewOPCUAReconnectTimeout As Double, ByVal enableFailover As Boolean, ByVal Failover_serverURL As String, ByVal Failover_UseSecurity As Boolean, ByVal Failover_AuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes, ByVal Failover_UserName As String, ByVal Failover_Password As String, ByVal Failover_PFXCertificateFilePath As String, ByVal Failover_PFXCertificatePassword As String, ByVal Failover_NewEndPoint As String, ByVal CheckReconnectTime As Double, ByVal OPCUADefaultNamespaceIndex As Integer, ByVal OPCUAOperationTimeout As Double, ByVal OPCUAPublishTimeout As Double, ByVal OPCUASecureChannelTimeout As Double, ByVal OPCUAMaxKeepAliveTime As Double, ByVal OPCUALifetime As Double, ByVal OPCUAMaxNotificationsPerPublish As UInteger, ByVal OPCUAPriority As Byte, ByVal CalledFrom As String, ByVal ForceConnect As Boolean, ByVal DisableEndpointValidation As Boolean)

        ' Timing values count as equal when they differ by less than 1 in either direction. A
        ' stored 60 and a new 60.5 give -0.5 and 0.5, both under 1, so nothing changes. A new 61
        ' gives a difference of 1, which is not under 1, so the settings are applied. ForceConnect
        ' True always applies them.
        If Not (m_ServerURL = serverURL And
                m_OPCUAWatchdogTimeout - NewOPCUAWatchdogTimeout < 1 And NewOPCUAWatchdogTimeout - m_OPCUAWatchdogTimeout < 1 And
                m_OPCUAOperationTimeout - OPCUAOperationTimeout < 1 And OPCUAOperationTimeout - m_OPCUAOperationTimeout < 1 And
                m_OPCUAPublishTimeout - OPCUAPublishTimeout < 1 And OPCUAPublishTimeout - m_OPCUAPublishTimeout < 1 And
                m_OPCUASecureChannelTimeout - OPCUASecureChannelTimeout < 1 And OPCUASecureChannelTimeout - m_OPCUASecureChannelTimeout < 1 And
                m_OPCUAMaxKeepAliveTime - OPCUAMaxKeepAliveTime < 1 And OPCUAMaxKeepAliveTime - m_OPCUAMaxKeepAliveTime < 1 And
                m_OPCUALifetime - OPCUALifetime < 1 And OPCUALifetime - m_OPCUALifetime < 1 And
                m_OPCUASessionTimeout - NewOPCUASessionTimeout < 1 And NewOPCUASessionTimeout - m_OPCUASessionTimeout < 1 And
                m_OPCUAWatchdogCycleTime - NewOPCUAWatchdogCycleTime < 1 And NewOPCUAWatchdogCycleTime - m_OPCUAWatchdogCycleTime < 1 And
                m_OPCUAReconnectDelay - NewOPCUAReconnectDelay < 1 And NewOPCUAReconnectDelay - m_OPCUAReconnectDelay < 1 And
                m_OPCUAReconnectTimeout - NewOPCUAReconnectTimeout < 1 And NewOPCUAReconnectTimeout - m_OPCUAReconnectTimeout < 1 And
                m_CheckToReturnToOnlineRate - CheckReconnectTime < 1 And CheckReconnectTime - m_CheckToReturnToOnlineRate < 1 And
                m_OPCUAMaxNotificationsPerPublish = OPCUAMaxNotificationsPerPublish And
                m_OPCUAPriority = OPCUAPriority And
                m_OPCUADefaultNamespaceIndex = OPCUADefaultNamespaceIndex And
                m_AllowInvalidCertificate = NewAllowInvalidCertificate And
                m_EndPoint = NewEndPoint And
                m_DisableEndpointValidation = DisableEndpointValidation And
                m_UseSecurity = UseSecurity And
                m_DomainNameSecurityOverride = DomainNameSecurityOverride And
                m_OPCUAAuthenticationType = AuthenticationType And
                m_OPCUAUsername = UserName And
                m_OPCUAPassword = Password And
                m_OPCUAPFXCertificateFilePath = PFXCertificateFilePath And
                m_OPCUAPFXCertificatePassword = PFXCertificatePassword And
                enableFailover = m_EnableFailover And
                m_Failover_ServerURL = Failover_serverURL And
                m_Failover_EndPoint = Failover_NewEndPoint And
                m_Failover_UseSecurity = Failover_UseSecurity And
                m_Failover_OPCUAAuthenticationType = Failover_AuthenticationType And
                m_Failover_OPCUAUsername = Failover_UserName And
                m_Failover_OPCUAPassword = Failover_Password And
                m_Failover_OPCUAPFXCertificateFilePath = Failover_PFXCertificateFilePath And
                m_Failover_OPCUAPFXCertificatePassword = Failover_PFXCertificatePassword And
                ForceConnect = False) Then

            ' Old and new values are logged side by side to show which setting triggered the
            ' reconnect.
            If OASLogs.m_LogTransactionsOPCUA = True Or OASLogs.OPCUATracking = True Then

                Dim TransactionText As New StringBuilder
                TransactionText.AppendLine("Driver : " & m_Name & " Connect Parameters:")
                TransactionText.AppendLine(" CalledFrom: " & CalledFrom)
                TransactionText.AppendLine(" IsConnected: " & IsConnected.ToString())
                TransactionText.AppendLine(" serverURL: " & serverURL)
                TransactionText.AppendLine(" m_ServerURL: " & m_ServerURL)

                TransactionText.AppendLine(" NewEndPoint: " & NewEndPoint)
                TransactionText.AppendLine(" m_EndPoint: " & m_EndPoint)

                TransactionText.AppendLine(" DisableEndpointValidation: " & DisableEndpointValidation.ToString())

                TransactionText.AppendLine(" UseSecurity: " & UseSecurity.ToString())
                TransactionText.AppendLine(" m_UseSecurity: " & m_UseSecurity.ToString())

                TransactionText.AppendLine(" DomainNameSecurityOverride: " & DomainNameSecurityOverride)
                TransactionText.AppendLine(" m_DomainNameSecurityOverride: " & m_DomainNameSecurityOverride)

                TransactionText.AppendLine(" Authentication: " & m_OPCUAAuthenticationType.ToString())

                TransactionText.AppendLine(" NewAllowInvalidCertificate: " & NewAllowInvalidCertificate.ToString())
                TransactionText.AppendLine(" m_AllowInvalidCertificate: " & m_AllowInvalidCertificate.ToString())

                TransactionText.AppendLine(" NewOPCUAWatchdogTimeout: " & NewOPCUAWatchdogTimeout.ToString())
                TransactionText.AppendLine(" m_OPCUAWatchdogTimeout: " & m_OPCUAWatchdogTimeout.ToString())

                TransactionText.AppendLine(" NewOPCUASessionTimeout: " & NewOPCUASessionTimeout.ToString())
                TransactionText.AppendLine(" m_OPCUASessionTimeout: " & m_OPCUASessionTimeout.ToString())

                TransactionText.AppendLine(" OPCUAOperationTimeout: " & OPCUAOperationTimeout.ToString())
                TransactionText.AppendLine(" m_OPCUAOperationTimeout: " & m_OPCUAOperationTimeout.ToString())

                TransactionText.AppendLine(" OPCUAPublishTimeout: " & OPCUAPublishTimeout.ToString())
                TransactionText.AppendLine(" m_OPCUAPublishTimeout: " & m_OPCUAPublishTimeout.ToString())

                TransactionText.AppendLine(" OPCUASecureChannelTimeout: " & OPCUASecureChannelTimeout.ToString())
                TransactionText.AppendLine(" m_OPCUASecureChannelTimeout: " & m_OPCUASecureChannelTimeout.ToString())

                TransactionText.AppendLine(" OPCUAMaxKeepAliveTime: " & OPCUAMaxKeepAliveTime.ToString())
                TransactionText.AppendLine(" m_OPCUAMaxKeepAliveTime: " & m_OPCUAMaxKeepAliveTime.ToString())

                TransactionText.AppendLine(" OPCUALifetime: " & OPCUALifetime.ToString())
                TransactionText.AppendLine(" m_OPCUALifetime: " & m_OPCUALifetime.ToString())

                TransactionText.AppendLine(" OPCUAMaxNotificationsPerPublish: " & OPCUAMaxNotificationsPerPublish.ToString())
                TransactionText.AppendLine(" m_OPCUAMaxNotificationsPerPublish: " & m_OPCUAMaxNotificationsPerPublish.ToString())

                TransactionText.AppendLine(" OPCUAPriority: " & OPCUAPriority.ToString())
                TransactionText.AppendLine(" m_OPCUAPriority: " & m_OPCUAPriority.ToString())

                TransactionText.AppendLine(" NewOPCUAWatchdogCycleTime: " & NewOPCUAWatchdogCycleTime.ToString())
                TransactionText.AppendLine(" m_OPCUAWatchdogCycleTime: " & m_OPCUAWatchdogCycleTime.ToString())

                TransactionText.AppendLine(" NewOPCUAReconnectDelay: " & NewOPCUAReconnectDelay.ToString())
                TransactionText.AppendLine(" m_OPCUAReconnectDelay: " & m_OPCUAReconnectDelay.ToString())

                TransactionText.AppendLine(" NewOPCUAReconnectTimeout: " & NewOPCUAReconnectTimeout.ToString())
                TransactionText.AppendLine(" m_OPCUAReconnectTimeout: " & m_OPCUAReconnectTimeout.ToString())

                TransactionText.AppendLine(" OPCUADefaultNamespaceIndex: " & OPCUADefaultNamespaceIndex.ToString())
                TransactionText.AppendLine(" m_OPCUADefaultNamespaceIndex: " & m_OPCUADefaultNamespaceIndex.ToString())

                TransactionText.AppendLine(" enableFailover: " & enableFailover.ToString())
                TransactionText.AppendLine(" m_EnableFailover: " & m_EnableFailover.ToString())

                TransactionText.AppendLine(" CheckReconnectTime: " & CheckReconnectTime.ToString())
                TransactionText.AppendLine(" m_CheckToReturnToOnlineRate: " & m_CheckToReturnToOnlineRate.ToString())

                If OASLogs.m_LogTransactionsOPCUA = True Then
                    OASLogs.LogTransaction(TransactionText.ToString())
                End If
                If OASLogs.OPCUATracking = True Then
                    OASLogs.LogCustomString("OPCUATracking", TransactionText.ToString())
                End If
            End If

            ' Applying settings re-enables reconnects, even after Shutdown.
            m_Shutdown = False

            ' Marks the driver disconnected at once. The actual teardown happens later in
            ' TimerRoutine through Disconnect.
            IsConnected = False

            m_ServerURL = serverURL
            m_EndPoint = NewEndPoint
            m_DisableEndpointValidation = DisableEndpointValidation
            m_UseSecurity = UseSecurity
            m_DomainNameSecurityOverride = DomainNameSecurityOverride
            m_OPCUAAuthenticationType = AuthenticationType
            m_OPCUAUsername = UserName
            m_OPCUAPassword = Password
            m_OPCUAPFXCertificateFilePath = PFXCertificateFilePath
            m_OPCUAPFXCertificatePassword = PFXCertificatePassword
            m_AllowInvalidCertificate = NewAllowInvalidCertificate
            m_OPCUAWatchdogTimeout = NewOPCUAWatchdogTimeout
            m_OPCUASessionTimeout = NewOPCUASessionTimeout

            m_OPCUAOperationTimeout = OPCUAOperationTimeout
            m_OPCUAPublishTimeout = OPCUAPublishTimeout
            m_OPCUASecureChannelTimeout = OPCUASecureChannelTimeout
            m_OPCUAMaxKeepAliveTime = OPCUAMaxKeepAliveTime
            m_OPCUALifetime = OPCUALifetime
            m_OPCUAMaxNotificationsPerPublish = OPCUAMaxNotificationsPerPublish
            m_OPCUAPriority = OPCUAPriority

            m_OPCUAWatchdogCycleTime = NewOPCUAWatchdogCycleTime
            m_OPCUAReconnectDelay = NewOPCUAReconnectDelay
            m_OPCUAReconnectTimeout = NewOPCUAReconnectTimeout

            m_OPCUADefaultNamespaceIndex = OPCUADefaultNamespaceIndex

            m_EnableFailover = enableFailover
            m_Failover_ServerURL = Failover_serverURL
            m_Failover_EndPoint = Failover_NewEndPoint
            m_Failover_UseSecurity = Failover_UseSecurity
            m_Failover_OPCUAAuthenticationType = Failover_AuthenticationType
            m_Failover_OPCUAUsername = Failover_UserName
            m_Failover_OPCUAPassword = Failover_Password
            m_Failover_OPCUAPFXCertificateFilePath = Failover_PFXCertificateFilePath
            m_Failover_OPCUAPFXCertificatePassword = Failover_PFXCertificatePassword
            m_CheckToReturnToOnlineRate = CheckReconnectTime

            ' Both retry timestamps go back a century and the state returns to FirstConnect. The
            ' next tick therefore connects to the primary immediately, whichever server was in use
            ' before.
            m_LastReconnectTime = Date.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect


            ' The shared override flag is only set here, when this driver allows invalid
            ' certificates.
            If m_AllowInvalidCertificate = True Then
                OASOPCUA.OverrideCertificate = True
            End If

            ' Hands the work to TimerRoutine. On its next tick it runs Disconnect followed by the
            ' private Connect.
            m_NeedsReconnect = True

        End If

    End Sub

    ''' <summary>
    ''' Makes one connection attempt with either the primary or the failover parameters, chosen by
    ''' m_UseFailoverSettings. It resets any existing session, applies timeouts and identity, and
    ''' connects through a configured endpoint if found, otherwise by URL. It then reads the
    ''' server's operation limits and rebuilds the namespace map. On any failure it logs the step
    ''' reached and sets m_NeedsReconnect so TimerRoutine tries again.
    ''' </summary>
    Private Sub Connect()

        ' Updated before each risky step. On failure, the logged "Error Index" shows how far the
        ' attempt got; for example, 301 means the endpoint discovery call itself failed.
        Dim ConnectFailStep As Integer = 0

        Dim UrlToUse As String
        Dim EndPointToUse As String
        Dim UseSecurityToUse As Boolean
        Dim OPCUAAthenticationTypeToUse As ClassOASProperties.OPCUAAuthenticationTypes
        Dim OPCUAUserNameToUse As String
        Dim OPCUAPasswordToUse As String
        Dim OPCUAPFXCertificateFilePathToUse As String
        Dim OPCUAPFXCertificatePasswordToUse As String

        Dim ConnectLogInfo As New StringBuilder

        ConnectLogInfo.AppendLine("Driver : " & m_Name & " Connect parameters for session of driver " & m_Name & ":")

        If m_UseFailoverSettings = True Then
            UrlToUse = m_Failover_ServerURL
            EndPointToUse = m_Failover_EndPoint
            UseSecurityToUse = m_Failover_UseSecurity
            OPCUAAthenticationTypeToUse = m_Failover_OPCUAAuthenticationType
            OPCUAUserNameToUse = m_Failover_OPCUAUsername
            OPCUAPasswordToUse = m_Failover_OPCUAPassword
            OPCUAPFXCertificateFilePathToUse = m_Failover_OPCUAPFXCertificateFilePath
            OPCUAPFXCertificatePasswordToUse = m_Failover_OPCUAPFXCertificatePassword

        Else
            UrlToUse = m_ServerURL
            EndPointToUse = m_EndPoint
            UseSecurityToUse = m_UseSecurity
            OPCUAAthenticationTypeToUse = m_OPCUAAuthenticationType
            OPCUAUserNameToUse = m_OPCUAUsername
            OPCUAPasswordToUse = m_OPCUAPassword
            OPCUAPFXCertificateFilePathToUse = m_OPCUAPFXCertificateFilePath
            OPCUAPFXCertificatePasswordToUse = m_OPCUAPFXCertificatePassword

        End If

        Try

            ' A reused session is reset first. Registered node ids belong to the old connection,
            ' so they are dropped, and a session that is still connected is disconnected. Errors
            ' here are ignored, so the new attempt still goes ahead.
            If m_session IsNot Nothing Then
                Try
                    ConnectFailStep = 8

                    SyncLock m_RegisteredNodes
                        m_RegisteredNodes.Clear()
                        m_NodesHaveBeenRegistered = False
                    End SyncLock

                    If m_session.ConnectionStatus = ServerConnectionStatus.Connected Then
                        m_session.Disconnect()
                    End If

                    If m_dataTypeManager IsNot Nothing Then
                        m_dataTypeManager = Nothing
                    End If

                Catch ex As Exception
                End Try
            End If

            ConnectFailStep = 9

            ' Created only once. Later attempts reuse this object, so the handlers below are
            ' attached only once.
            If m_session Is Nothing Then
                m_session = New Session(OASOPCUA.opcua_application)
                ' A unique name lets the status handler recognise events from this driver's own
                ' session.
                m_sessionName = "A" & Guid.NewGuid().ToString()
                m_session.SessionName = m_sessionName

                ConnectFailStep = 18
                ConnectLogInfo.Append(" Session Name: ")
                ConnectLogInfo.AppendLine(m_sessionName)


                ConnectFailStep = 19

                AddHandler m_session.ConnectionStatusUpdate, AddressOf Session_ServerConnectionStatusUpdate
                AddHandler m_session.InsecureCredentials, AddressOf OnInsecureCredentials
                ConnectFailStep = 20
                m_session.UseDnsNameAndPortFromDiscoveryUrl = True
            End If

            ConnectFailStep = 21

            ConnectFailStep = 23
            ' Settings are held in seconds and the session takes milliseconds, so a 60 s watchdog
            ' timeout becomes 60000.
            m_session.WatchdogTimeout = m_OPCUAWatchdogTimeout * 1000
            ConnectLogInfo.Append(" WatchdogTimout: ")
            ConnectLogInfo.AppendLine(m_session.WatchdogTimeout.ToString())
            m_session.SessionTimeout = m_OPCUASessionTimeout * 1000
            ConnectLogInfo.Append(" SessionTimeout: ")
            ConnectLogInfo.AppendLine(m_session.SessionTimeout.ToString())
            m_session.DisableEndpointValidation = m_DisableEndpointValidation
            ConnectLogInfo.Append(" DisableEndpointValidation: ")
            ConnectLogInfo.AppendLine(m_session.DisableEndpointValidation.ToString())

            m_session.WatchdogCycleTime = m_OPCUAWatchdogCycleTime * 1000
            ConnectLogInfo.Append(" WatchdogCycleTime: ")
            ConnectLogInfo.AppendLine(m_session.WatchdogCycleTime.ToString())


            ConnectFailStep = 25
            m_session.ReconnectDelay = m_OPCUAReconnectDelay * 1000
            ConnectLogInfo.Append(" ReconnectDelay: ")
            ConnectLogInfo.AppendLine(m_session.ReconnectDelay.ToString())
            m_session.ReconnectTimeout = m_OPCUAReconnectTimeout * 1000
            ConnectLogInfo.Append(" ReconnectTimeout: ")
            ConnectLogInfo.AppendLine(m_session.ReconnectTimeout.ToString())

            m_session.PublishTimeout = m_OPCUAPublishTimeout * 1000
            ConnectLogInfo.Append(" PublishTimeout: ")
            ConnectLogInfo.AppendLine(m_session.PublishTimeout.ToString())
            m_session.SecureChannelTimeout = m_OPCUASecureChannelTimeout * 1000
            ConnectLogInfo.Append(" SecureChannelTimeout: ")
            ConnectLogInfo.AppendLine(m_session.SecureChannelTimeout.ToString())
            ' Turns on automatic reconnect for the session. Its status changes reach
            ' Session_ServerConnectionStatusUpdate.
            m_session.AutomaticReconnect = True

            ConnectFailStep = 26
            ' Insecure credentials are allowed exactly when invalid certificates are.
            ' OnInsecureCredentials answers the session's query with the same setting.
            m_session.AllowInsecureCredentials = m_AllowInvalidCertificate

            ConnectFailStep = 27
            ' Identity is set on every attempt because the primary and failover servers may use
            ' different authentication types.
            Select Case OPCUAAthenticationTypeToUse
                Case ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                    ConnectFailStep = 29
                    ' For Anonymous, an existing identity object is switched to anonymous. If none
                    ' was ever created, the session's own default is left as it is.
                    If m_session.UserIdentity IsNot Nothing Then
                        m_session.UserIdentity.IdentityType = UserIdentityType.Anonymous
                    End If

                Case ClassOASProperties.OPCUAAuthenticationTypes.Username
                    ConnectFailStep = 28

                    If m_session.UserIdentity Is Nothing Then ' Only instantiate the object if we need it.
                        m_session.UserIdentity = New UserIdentity()
                    End If
                    ' The same identity object is kept between attempts, so switching
                    ' authentication type only changes its type and fields.
                    m_session.UserIdentity.IdentityType = UserIdentityType.UserName
                    m_session.UserIdentity.UserName = OPCUAUserNameToUse
                    ConnectLogInfo.Append(" UserIdentity.UserName: ")
                    ConnectLogInfo.AppendLine(OPCUAUserNameToUse)

                    ' The password is set on the identity, but the log records only asterisks.
                    m_session.UserIdentity.Password = OPCUAPasswordToUse
                    ConnectLogInfo.Append(" UserIdentity.Password: ")
                    ConnectLogInfo.AppendLine("********")

                Case ClassOASProperties.OPCUAAuthenticationTypes.Certificate
                    If m_session.UserIdentity Is Nothing Then
                        ' Only instantiate the object if we need it.
                        m_session.UserIdentity = New UserIdentity()
                    End If
                    m_session.UserIdentity.IdentityType = UserIdentityType.Certificate
                    ' The certificate and its private key are loaded from the PFX file on every
                    ' attempt. A missing file or wrong password throws and is reported as step 27.
                    m_session.UserIdentity.Certificate = Certificate.LoadPrivateKey(OPCUAPFXCertificateFilePathToUse, OPCUAPFXCertificatePasswordToUse)

            End Select

            ' ConnectAllowInvalidCertificate is shared by all drivers. The lock serializes
            ' connects so each driver's value applies only to its own connect, and Finally
            ' restores the previous value.
            SyncLock OASOPCUA.ConnectCertLock

                ' The previous value is kept so Finally can restore it even if the connect throws.
                Dim tempBooleanConnect As Boolean = OASOPCUA.ConnectAllowInvalidCertificate
                OASOPCUA.ConnectAllowInvalidCertificate = m_AllowInvalidCertificate

                Try
                    Dim DidConnect As Boolean = False

                    ' A configured endpoint string is compared with the ToString of each endpoint
                    ' the server reports, and only an exact match is used. The loop stops at the
                    ' first match, whether or not its connect succeeds.
                    If EndPointToUse <> "" Then
                        ConnectFailStep = 30

                        If m_discovery Is Nothing Then
                            m_discovery = New Discovery(OASOPCUA.opcua_application)
                        End If

                        ConnectFailStep = 301

                        ' Discovery is created once per driver and then reused. GetEndpoints asks
                        ' the server at the chosen URL for its endpoint list.
                        Dim ConnectEndPoints As List(Of EndpointDescription) = m_discovery.GetEndpoints(UrlToUse)
                        ConnectFailStep = 302

                        For Each tempConnectEndPoint As EndpointDescription In ConnectEndPoints
                            Dim tempString As String = tempConnectEndPoint.ToString()
                            ConnectFailStep = 303

                            If tempString = EndPointToUse Then
                                ConnectFailStep = 304

                                ' A connect failure inside this block is caught and leaves
                                ' DidConnect False, so the URL-based connect below still runs.
                                Try
                                    If OASLogs.m_LogTransactionsOPCUA = True Then
                                        OASLogs.LogTransaction(ConnectLogInfo.ToString())
                                    End If
                                    If OASLogs.OPCUATracking = True Then
                                        OASLogs.LogCustomString("OPCUATracking", ConnectLogInfo.ToString())
                                    End If

                                    ' The secure channel timeout is held at 20 s while the connect
                                    ' runs. It is set back to the configured value only after a
                                    ' successful connect. If the connect fails, it is set back in
                                    ' the catch below.
                                    m_session.SecureChannelTimeout = 20000

                                    If UseSecurityToUse = True Then
                                        ' We're selecting the highest security endpoint.
                                        ConnectFailStep = 35
                                        If OASLogs.m_LogTransactionsOPCUA = True Then
                                            OASLogs.LogTransaction("Driver : " & m_Name & " OPC UA Connect: " & m_Name & " Using Best Security Available: " & tempConnectEndPoint.ToString())
                                        End If
                                        If OASLogs.OPCUATracking = True Then
                                            OASLogs.LogCustomString("OPCUATracking", "OPC UA Connect: " & m_Name & " Using Best Security Available: " & tempConnectEndPoint.ToString())
                                        End If
                                        ConnectFailStep = 306
                                        ' Yes I know this is the same as below but I don't want to accidently
                                        ' monkey with it in the future.
                                        If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                            ' With security on, only the matched endpoint's URL is
                                            ' passed, and the highest security selection is
                                            ' requested there.
                                            m_session.Connect(tempConnectEndPoint.EndpointUrl, SecuritySelection.Highest, m_session.DefaultRequestSettings)
                                        End If

                                        ConnectFailStep = 307
                                        If OASLogs.m_LogTransactionsOPCUA = True Then
                                            OASLogs.LogTransaction("Driver : " & m_Name & " OPC UA Connect Success: " & m_Name & " Using Best Security Available: " & tempConnectEndPoint.ToString())
                                        End If
                                        If OASLogs.OPCUATracking = True Then
                                            OASLogs.LogCustomString("OPCUATracking", "OPC UA Connect Success: " & m_Name & " Using Best Security Available: " & tempConnectEndPoint.ToString())
                                        End If

                                    Else
                                        ' We're selecting a specific endpoint.
                                        ConnectFailStep = 308
                                        If OASLogs.m_LogTransactionsOPCUA = True Then
                                            OASLogs.LogTransaction("Driver : " & m_Name & " OPC UA Connect: " & m_Name & " Using End Point: " & tempConnectEndPoint.ToString())
                                        End If
                                        If OASLogs.OPCUATracking = True Then
                                            OASLogs.LogCustomString("OPCUATracking", "OPC UA Connect: " & m_Name & " Using End Point: " & tempConnectEndPoint.ToString())
                                        End If
                                        ConnectFailStep = 309
                                        If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                            ' Without security, the matched endpoint description
                                            ' itself is passed, so its own settings are used for
                                            ' the connect.
                                            m_session.Connect(tempConnectEndPoint, m_session.DefaultRequestSettings)
                                        End If

                                        ConnectFailStep = 310
                                        If OASLogs.m_LogTransactionsOPCUA = True Then
                                            OASLogs.LogTransaction("Driver : " & m_Name & " OPC UA Connect Success: " & m_Name & " Using End Point: " & tempConnectEndPoint.ToString())
                                        End If
                                        If OASLogs.OPCUATracking = True Then
                                            OASLogs.LogCustomString("OPCUATracking", "OPC UA Connect Success: " & m_Name & " Using End Point: " & tempConnectEndPoint.ToString())
                                        End If

                                    End If

                                    ' The connect succeeded, so the configured secure channel
                                    ' timeout replaces the temporary 20 s value.
                                    m_session.SecureChannelTimeout = m_OPCUASecureChannelTimeout * 1000

                                    DidConnect = True
                                Catch ex As Exception
                                    m_session.SecureChannelTimeout = m_OPCUASecureChannelTimeout * 1000
                                End Try
                                ' Only the first matching endpoint is tried.
                                Exit For
                            End If
                        Next

                    End If

                    ' Fallback when no endpoint was configured, none matched, or the endpoint
                    ' connect threw. A failure here propagates to the outer catch, which schedules
                    ' a retry.
                    If DidConnect = False Then
                        If UseSecurityToUse = True Then
                            ' No endpoint or we didn't find it try to connect anyway.
                            ConnectFailStep = 31
                            ' Connect is skipped if the session already reports Connected.
                            If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                m_session.Connect(UrlToUse, SecuritySelection.Highest)
                            End If
                        Else
                            ConnectFailStep = 32
                            If m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
                                m_session.Connect(UrlToUse, SecuritySelection.None)
                            End If
                        End If

                    End If
                Finally
                    ' Restores the shared value for the next driver that takes the lock.
                    OASOPCUA.ConnectAllowInvalidCertificate = tempBooleanConnect
                End Try

            End SyncLock

            ' Reads the server's limits for monitored items per call, nodes per write and nodes
            ' per read in one request with a 10 s timeout. Results come back in request order, so
            ' indexes 0, 1 and 2 match the three ids added below. Any failure leaves the previous
            ' limits in place and does not fail the connect.
            Try
                Dim localReadValueList As New List(Of ReadValueId)
                ConnectFailStep = 311
                localReadValueList.Add(New ReadValueId() With {.NodeId = VariableIds.Server_ServerCapabilities_OperationLimits_MaxMonitoredItemsPerCall, .AttributeId = Attributes.Value})
                ConnectFailStep = 312
                localReadValueList.Add(New ReadValueId() With {.NodeId = VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerWrite, .AttributeId = Attributes.Value})
                localReadValueList.Add(New ReadValueId() With {.NodeId = VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerRead, .AttributeId = Attributes.Value})
                ConnectFailStep = 313
                Dim localResults As List(Of DataValue) = ServiceClient.Read(m_session, localReadValueList, 0, TimestampsToReturn.Both, New RequestSettings With {.OperationTimeout = 10000})
                ConnectFailStep = 314
                Try
                    m_MaxItemsPerCall = CUInt(localResults(0).Value)
                Catch ex As Exception
                End Try
                ConnectFailStep = 315
                ' m_MaxNodesPerWrite sets the batch size in WriteValues. A server that reports 0
                ' leaves writes unbatched.
                Try
                    m_MaxNodesPerWrite = CUInt(localResults(1).Value)
                Catch ex As Exception
                End Try
                Try
                    m_MaxNodesPerRead = CUInt(localResults(2).Value)
                Catch ex As Exception
                End Try
                ConnectFailStep = 316
            Catch ex As Exception
            End Try

            ' The index stored for each URI is its position in the session's namespace array, so a
            ' URI at position 2 maps to 2. If a URI appears twice, the first position is kept.
            SyncLock m_NameSpaces
                ConnectFailStep = 39
                m_NameSpaces.Clear()
                ConnectFailStep = 40
                For I As UShort = 0 To m_session.NamespaceUris.Count - 1
                    If m_NameSpaces.ContainsKey(m_session.NamespaceUris(I)) = False Then
                        m_NameSpaces.Add(m_session.NamespaceUris(I), I)
                    End If
                Next
            End SyncLock

            ConnectFailStep = 41
            ' Reached only after the connect and the namespace setup have both succeeded.
            IsConnected = True

            ' Logs a recovery entry once if the previous attempt had failed.
            If m_Error01 = True Then
                m_Error01 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Connect", 1, "Connected to " & UrlToUse, False, False, "")
            End If

        Catch ex As Exception
            Dim ExceptionText As String = ex.Message
            Try
                ' When the inner exception is an AggregateException, each of its inner messages is
                ' appended. The log then shows the underlying causes, not just the wrapper text.
                ' Errors while building this text are ignored.
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    Dim tempAggregateException As AggregateException = ex.InnerException
                    If tempAggregateException.InnerExceptions.Count > 0 Then
                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                        Next
                    End If
                End If
            Catch
            End Try
            IsConnected = False
            m_Error01 = True
            OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Connect", 1, "Error connecting to " & UrlToUse & " " & vbNewLine & _
                                     "Error Index: " & ConnectFailStep.ToString() & " Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))
            ' Asks TimerRoutine to try again. The state machine decides whether the next attempt
            ' goes to the primary or the failover server, and when.
            m_NeedsReconnect = True

        End Try

    End Sub

    ''' <summary>
    ''' Tears down the current connection. It deletes every subscription, clears registered node
    ''' ids, disconnects the session if connected and drops the data type manager. The session
    ''' object itself is kept for the next Connect. ConnectionLost is raised only when the driver
    ''' was connected beforehand, so repeated calls raise it once.
    ''' </summary>
    Friend Sub Disconnect()
        '' Called from OpcUaManager

        Dim tempWasConnected As Boolean = IsConnected
        If tempWasConnected = True Then
            If OASLogs.m_LogTransactionsOPCUA Then
                OASLogs.LogTransaction("Driver Interface: " & m_Name & " Disconnect")
            End If
            If OASLogs.OPCUATracking Then
                OASLogs.LogCustomString("OPCUATracking", "Driver Interface: " & m_Name & " Disconnect")
            End If

        End If

        ' Cleared before teardown so Subscription_DataChanged stops queueing data while
        ' subscriptions are being deleted.
        IsConnected = False

        Dim LogUrl As String
        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL

        End If
        Try
            SyncLock m_Subscriptions
                ' Subscriptions are deleted even when the driver is not connected, and a failing
                ' delete does not stop the rest. The map is then emptied, so AddMonitoredItems
                ' must create the subscriptions again after reconnecting.
                For Each tempSubscription As Subscription In m_Subscriptions.Values
                    Try
                        tempSubscription.Delete()
                    Catch ex As Exception
                    End Try
                Next
                m_Subscriptions.Clear()
            End SyncLock

            ' Session teardown is skipped when the driver was not connected; the private Connect
            ' resets a reused session on its own.
            If tempWasConnected = True Then
                Try
                    If m_session IsNot Nothing Then
                        SyncLock m_RegisteredNodes
                            m_RegisteredNodes.Clear()
                            m_NodesHaveBeenRegistered = False
                        End SyncLock

                        If m_session.ConnectionStatus = ServerConnectionStatus.Connected Then
                            m_session.Disconnect()
                        End If
                    End If

                Catch ex As Exception

                End Try
                If m_dataTypeManager IsNot Nothing Then
                    m_dataTypeManager = Nothing
                End If

            End If

            If m_Error07 = True Then
                m_Error07 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Disconnect", 1, "Disconnected from " & LogUrl, False, False, "")
            End If

        Catch ex As Exception
            Dim ExceptionText As String = ex.Message
            Try
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    Dim tempAggregateException As AggregateException = ex.InnerException
                    If tempAggregateException.InnerExceptions.Count > 0 Then
                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                        Next
                    End If
                End If
            Catch
            End Try

            m_Error07 = True
            OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Disconnect", 1, "Error disconnecting from " & LogUrl & " " & vbNewLine & _
                                     "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))

        End Try

        ' Raised outside the main Try, so an exception from a handler is not logged as a
        ' disconnect error. Handler exceptions are ignored.
        Try
            If tempWasConnected = True Then
                RaiseEvent ConnectionLost()
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Adds monitored items to the subscription for UpdateRateInMS, creating that subscription on
    ''' first use. All array arguments are parallel and indexed by item. Items flagged in
    ''' RegisterIds are first registered with the server and, where that works, monitored through
    ''' the returned node id. The connection check below only logs; the method still goes on, and
    ''' any failure is reported by the final catch.
    ''' </summary>
    Friend Sub AddMonitoredItems(ByVal UpdateRateInMS As Integer, ByVal ItemsToAdd() As String, ByVal NameSpacesToAdd() As String, ByVal IdTypesToAdd() As ClassParameterOPCUATag.IdTypes, ByVal RegisterIds() As Boolean, ByVal QueueSizes() As UInteger, ByVal DiscardOldests() As Boolean, ByVal SamplingIntervals() As Double, ByVal DataChangeTriggers() As ClassOASProperties.OPCUADataChangeTriggerTypes, ByVal DeadbandTypes() As ClassOASProperties.OPCUADeadbandTypes, ByVal Deadbands() As Double)
        '' This code is called from the OPCUAManager class

        Dim LogUrl As String
        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL

        End If

        ' Logs the not-connected state once and its recovery once, through m_Error02, which
        ' RemoveMonitoredItems shares.
        If IsConnected = False OrElse m_session Is Nothing OrElse m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
            If m_Error02 = False Then
                m_Error02 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Subscription", 2, "Server is not connected to monitor items " & LogUrl, False, False, "", New StackFrame(0, True))
            End If
        Else
            If m_Error02 = True Then
                m_Error02 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 2, "Server is connected " & LogUrl, False, False, "")
            End If
        End If

        Try
            SyncLock m_Subscriptions
                Dim localSubscription As Subscription
                ' One subscription per update rate. The Integer key is converted to its string
                ' form for this dictionary.
                If m_Subscriptions.ContainsKey(UpdateRateInMS) Then
                    localSubscription = m_Subscriptions(UpdateRateInMS)
                Else
                    ' Subscription settings come from the stored configuration, with seconds
                    ' converted to milliseconds, so an operation timeout of 120 becomes 120000.
                    ' The rate is also stored as UserData so ValuesChanged can report which
                    ' subscription produced a batch.
                    localSubscription = New Subscription(m_session)
                    localSubscription.PublishingInterval = UpdateRateInMS
                    localSubscription.UserData = UpdateRateInMS
                    localSubscription.DefaultRequestSettings.OperationTimeout = m_OPCUAOperationTimeout * 1000
                    localSubscription.MaxKeepAliveTime = m_OPCUAMaxKeepAliveTime * 1000
                    localSubscription.Lifetime = m_OPCUALifetime * 1000
                    localSubscription.MaxNotificationsPerPublish = m_OPCUAMaxNotificationsPerPublish
                    localSubscription.Priority = m_OPCUAPriority

                    AddHandler localSubscription.DataChanged, AddressOf Subscription_DataChanged

                    ' The subscription is created on the server before it is stored, so a failed
                    ' Create leaves no entry in m_Subscriptions.
                    localSubscription.Create()

                    m_Subscriptions.Add(UpdateRateInMS, localSubscription)

                End If

                Dim localAddItemsList As New List(Of MonitoredItem)
                Dim AddedItemsList As New List(Of Object)

                Dim localNodeList As New List(Of NodeId)
                Dim localItemsUsedToRegisterNodes As New Dictionary(Of String, Object)
                Dim localNodeKeysUsedToRegisterNodes As New List(Of Object)

                ' Both maps stay locked while the item list is built. The namespace indexes and
                ' the already-registered check therefore see one consistent state.
                SyncLock m_RegisteredNodes

                    SyncLock m_NameSpaces

                        For I As Integer = 0 To ItemsToAdd.GetLength(0) - 1
                            Dim tempNamepaceIndex As UShort
                            ' Unknown namespace URIs fall back to the configured default namespace
                            ' index, which is 2 unless configured otherwise.
                            If m_NameSpaces.ContainsKey(NameSpacesToAdd(I)) = True Then
                                tempNamepaceIndex = m_NameSpaces(NameSpacesToAdd(I))
                            Else
                                tempNamepaceIndex = m_OPCUADefaultNamespaceIndex
                            End If


                            ' see if we are going to register it.
                            Dim tempNodeId As NodeId = Nothing
                            Try
                                ' The id text is parsed according to its declared type: a Guid
                                ' string, a decimal UInt32, Base64 bytes for opaque ids, or the
                                ' text itself for string ids. A parse failure is caught here,
                                ' which also skips registration for that item.
                                Select Case IdTypesToAdd(I)
                                    Case ClassParameterOPCUATag.IdTypes.IdTypeGuid
                                        Dim tempGuid As New Guid(ItemsToAdd(I))
                                        tempNodeId = New NodeId(tempGuid, tempNamepaceIndex)

                                    Case ClassParameterOPCUATag.IdTypes.IdTypeNumeric
                                        Dim tempUInt As UInteger = Convert.ToUInt32(ItemsToAdd(I))
                                        tempNodeId = New NodeId(tempUInt, tempNamepaceIndex)

                                    Case ClassParameterOPCUATag.IdTypes.IdTypeOpaque
                                        Dim tempByteArray() As Byte = Convert.FromBase64String(ItemsToAdd(I))
                                        tempNodeId = New NodeId(tempByteArray, tempNamepaceIndex)

                                    Case ClassParameterOPCUATag.IdTypes.IdTypeString
                                        tempNodeId = New NodeId(ItemsToAdd(I), tempNamepaceIndex)

                                End Select

                                ' An item is queued for registration only if its key is neither
                                ' already registered nor already queued in this call. Duplicates
                                ' within one call are therefore registered once.
                                If RegisterIds(I) = True Then
                                    ' The registration key leaves out the monitoring settings, so
                                    ' the same node added at different rates shares one registered
                                    ' id.
                                    Dim fullNodeID As String = ItemsToAdd(I) & "_|_" & NameSpacesToAdd(I) & "_|_" & IdTypesToAdd(I).ToString
                                    If m_RegisteredNodes.ContainsKey(fullNodeID) = False AndAlso localItemsUsedToRegisterNodes.ContainsKey(fullNodeID) = False Then

                                        localItemsUsedToRegisterNodes.Add(fullNodeID, True)
                                        localNodeKeysUsedToRegisterNodes.Add(fullNodeID)

                                        localNodeList.Add(tempNodeId)

                                        ' Records the item index I, which is also the item's
                                        ' position in localAddItemsList, so register results can
                                        ' be mapped back to their items.
                                        AddedItemsList.Add(I)
                                    End If

                                End If
                            Catch ex As Exception
                            End Try
                            ' Unmapped trigger values fall back to StatusValue.
                            Dim DataChangeTrigger As DataChangeTrigger = DataChangeTrigger.StatusValue
                            Select Case DataChangeTriggers(I)
                                Case ClassOASProperties.OPCUADataChangeTriggerTypes.Status
                                    DataChangeTrigger = DataChangeTrigger.Status
                                Case ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue
                                    DataChangeTrigger = DataChangeTrigger.StatusValue
                                Case ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValueTimestamp
                                    DataChangeTrigger = DataChangeTrigger.StatusValueTimestamp
                            End Select

                            ' Unmapped deadband types leave no deadband.
                            Dim DeadbandType As DeadbandType = DeadbandType.None

                            Select Case DeadbandTypes(I)
                                Case ClassOASProperties.OPCUADeadbandTypes.Absolute
                                    DeadbandType = DeadbandType.Absolute
                                Case ClassOASProperties.OPCUADeadbandTypes.None
                                    DeadbandType = DeadbandType.None
                                Case ClassOASProperties.OPCUADeadbandTypes.Percent
                                    DeadbandType = DeadbandType.Percent

                            End Select

                            ' UserData carries the item's id and all of its monitoring settings
                            ' joined by "_|_", for example
                            ' "Tank1_|_ns_|_IdTypeString_|_1_|_True_|_0.5_|_StatusValue_|_None_|_0".
                            ' RemoveMonitoredItems matches on this exact string, and
                            ' Subscription_DataChanged reports it as the node key, so callers must
                            ' build it the same way.
                            Dim TempUserData As String = ItemsToAdd(I) & "_|_" & NameSpacesToAdd(I) & "_|_" & IdTypesToAdd(I).ToString & "_|_" & QueueSizes(I).ToString & "_|_" & DiscardOldests(I).ToString & "_|_" & SamplingIntervals(I).ToString & "_|_" & DataChangeTriggers(I).ToString & "_|_" & DeadbandTypes(I).ToString & "_|_" & Deadbands(I).ToString

                            ' The sampling interval is given in seconds and sent in milliseconds,
                            ' so 0.5 becomes 500.
                            localAddItemsList.Add(New DataMonitoredItem(tempNodeId) With {
                                .UserData = TempUserData,
                                .QueueSize = QueueSizes(I),
                                .DiscardOldest = DiscardOldests(I),
                                .SamplingInterval = SamplingIntervals(I) * 1000,
                                .DataChangeTrigger = DataChangeTrigger,
                                .DeadbandType = DeadbandType,
                                .Deadband = Deadbands(I)})

                        Next

                    End SyncLock

                End SyncLock

                ' Registration is a separate server call made after the item loop. Its results are
                ' accepted only if the server returned one id per requested node.
                If localNodeList.Count > 0 Then

                    SyncLock m_RegisteredNodes
                        Dim tempNodesToRegister As IList(Of NodeId) = localNodeList
                        Try
                            Dim tempRegisterResults As List(Of NodeId) = m_session.RegisterNodes(tempNodesToRegister, Nothing)
                            ' Results are matched by position. With items 0 to 4 and registration
                            ' requested for 1 and 3, AddedItemsList is {1, 3}, so result 0
                            ' replaces item 1 and result 1 replaces item 3. A Nothing result
                            ' leaves that item on its parsed id.
                            If AddedItemsList.Count = tempRegisterResults.Count Then
                                For I As Integer = 0 To tempRegisterResults.Count - 1
                                    Dim tempRegisteredNode As NodeId = tempRegisterResults(I)
                                    If tempRegisteredNode IsNot Nothing Then
                                        Dim tempAddedIndex As Object = AddedItemsList(I)
                                        Dim tempOriginalItem As DataMonitoredItem = CType(localAddItemsList(tempAddedIndex), DataMonitoredItem)
                                        Dim tempFulNodeText As String = tempOriginalItem.UserData
                                        ' A new monitored item is built on the registered id with
                                        ' the same settings and UserData, so data changes are
                                        ' still reported under the original key.
                                        localAddItemsList(tempAddedIndex) = New DataMonitoredItem(tempRegisteredNode) With {
                                            .UserData = tempFulNodeText,
                                            .QueueSize = tempOriginalItem.QueueSize,
                                            .DiscardOldest = tempOriginalItem.DiscardOldest,
                                            .SamplingInterval = tempOriginalItem.SamplingInterval,
                                            .DataChangeTrigger = tempOriginalItem.DataChangeTrigger,
                                            .DeadbandType = tempOriginalItem.DeadbandType,
                                            .Deadband = tempOriginalItem.Deadband}

                                        ' Stored under the full key so WriteValues can find the
                                        ' registered id for the same node.
                                        If m_RegisteredNodes.ContainsKey(localNodeKeysUsedToRegisterNodes(I)) = False Then
                                            m_RegisteredNodes.Add(localNodeKeysUsedToRegisterNodes(I), tempRegisteredNode)
                                            m_NodesHaveBeenRegistered = True
                                        End If
                                    End If
                                Next

                                If m_Error10 = True Then
                                    m_Error10 = False
                                    OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Registration", 10, "NodeIDs registered for optimized read and write with server " & LogUrl, False, False, "")
                                End If
                            Else
                                If m_Error10 = False Then
                                    m_Error10 = True
                                    OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Registration", 10, "NodeIDs failed to register for optimized read and write with server " & LogUrl, False, False, "", New StackFrame(0, True))
                                End If
                            End If

                        Catch ex As Exception
                            If m_Error10 = False Then
                                m_Error10 = True
                                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Registration", 10, "NodeIDs failed to register for optimized read and write with server " & LogUrl & " " & vbNewLine & _
                                         "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                            End If
                        End Try

                    End SyncLock

                End If

                Dim localAddResults As List(Of StatusCode) = New List(Of StatusCode)


                ' While the subscription is being transferred, no items are created and
                ' NeedResubscribeRetry is set instead. localAddResults stays empty, so no per-item
                ' results are logged.
                If localSubscription.ConnectionStatus = SubscriptionConnectionStatus.Transferring Then
                    NeedResubscribeRetry = True

                    If OASLogs.m_LogTransactionsOPCUA = True Then
                        OASLogs.LogTransaction("Driver : " & m_Name & " subscription transfer in progress; deferring AddMonitoredItems (will retry)")
                    End If
                Else
                    ' Publishing is enabled after the items exist, including on a subscription
                    ' that already had items.
                    localAddResults = localSubscription.CreateMonitoredItems(localAddItemsList)
                    localSubscription.PublishingEnabled = True

                    For I As Integer = 0 To localAddResults.Count - 1
                        If StatusCode.IsBad(localAddResults(I)) Then
                            Dim ErrorList As Dictionary(Of String, Object)
                            If m_UpdateRateAddItemsErrorList.ContainsKey(UpdateRateInMS) Then
                                ErrorList = m_UpdateRateAddItemsErrorList(UpdateRateInMS)
                            Else
                                ErrorList = New Dictionary(Of String, Object)
                                m_UpdateRateAddItemsErrorList.Add(UpdateRateInMS, ErrorList)
                            End If

                            ' The per-rate list is keyed by the bare item id, not the full
                            ' UserData string.
                            If ErrorList.ContainsKey(ItemsToAdd(I)) = False Then
                                ErrorList.Add(ItemsToAdd(I), ItemsToAdd(I))
                                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA - " & m_Name, "AddMonitoredItems", ItemsToAdd(I), 1, "AddMonitoredItems Error " & LogUrl & " " & ItemsToAdd(I) & " " & localAddResults(I).ToString, False, False, "", New StackFrame(0, True))
                            End If

                        Else
                            If m_UpdateRateAddItemsErrorList.ContainsKey(UpdateRateInMS) Then
                                Dim ErrorList As Dictionary(Of String, Object) = m_UpdateRateAddItemsErrorList(UpdateRateInMS)
                                If ErrorList.ContainsKey(ItemsToAdd(I)) Then
                                    OASLogs.LogSystemError(0, False, "OPCUA - " & m_Name, "AddMonitoredItems", ItemsToAdd(I), 1, "AddMonitoredItems Success " & LogUrl & " " & ItemsToAdd(I) & " " & localAddResults(I).ToString, False, False, "")
                                End If

                            End If
                        End If

                    Next
                End If

            End SyncLock


            If m_Error03 = True Then
                m_Error03 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 3, "AddMonitoredItems success " & LogUrl, False, False, "")
            End If
        Catch ex As Exception
            Dim ExceptionText As String = ex.Message
            Try
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    Dim tempAggregateException As AggregateException = ex.InnerException
                    If tempAggregateException.InnerExceptions.Count > 0 Then
                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                        Next
                    End If
                End If
            Catch
            End Try
            ' A transfer in progress reported as an exception is handled like the status check
            ' above. It requests a retry instead of setting the error flag.
            If ExceptionText.IndexOf("Transferring", StringComparison.OrdinalIgnoreCase) >= 0 Then
                NeedResubscribeRetry = True
                If OASLogs.m_LogTransactionsOPCUA = True Then
                    OASLogs.LogTransaction("Driver : " & m_Name & " AddMonitoredItems deferred (subscription transferring); will retry")
                End If
            Else
                If m_Error03 = False Then
                    m_Error03 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Subscription", 3, "AddMonitoredItems Error " & LogUrl & " " & vbNewLine & _
                                     "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))
                End If
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Deletes monitored items from the subscription for UpdateRateInMS and deletes the
    ''' subscription once no items are left. The strings passed in must equal the UserData built in
    ''' AddMonitoredItems. An unknown rate returns at once.
    ''' </summary>
    Friend Sub RemoveMonitoredItems(ByVal UpdateRateInMS As Integer, ByVal NodeIDsandNamespacesToRemove() As String)
        '' This code is called from the OPCUAManager class
        Dim LogUrl As String
        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL

        End If

        If IsConnected = False OrElse m_session Is Nothing OrElse m_session.ConnectionStatus <> ServerConnectionStatus.Connected Then
            If m_Error02 = False Then
                m_Error02 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Subscription", 2, "Server is not connected to remove items " & LogUrl, False, False, "", New StackFrame(0, True))
            End If
        Else
            If m_Error02 = True Then
                m_Error02 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 2, "Server is connected " & LogUrl, False, False, "")
            End If
        End If

        Try
            SyncLock m_Subscriptions
                Dim tempSubscription As Subscription
                If m_Subscriptions.ContainsKey(UpdateRateInMS) Then
                    tempSubscription = m_Subscriptions(UpdateRateInMS)
                Else
                    ' Exit Sub inside SyncLock still releases the lock.
                    Exit Sub
                End If

                Dim localDeleteItemsList As New List(Of MonitoredItem)
                Dim DeletedItemsList As New List(Of Object)

                Dim localNodeIDandNamespace As New Dictionary(Of String, Object)
                ' Duplicates in the request are collapsed so each monitored item is matched only
                ' once.
                For Each Item As String In NodeIDsandNamespacesToRemove
                    If localNodeIDandNamespace.ContainsKey(Item) = False Then
                        localNodeIDandNamespace.Add(Item, Item)
                    End If

                Next

                ' Matching uses the full UserData string, so an item added under the same id with
                ' different settings is not matched.
                For Each localMonitoredItem As MonitoredItem In tempSubscription.MonitoredItems
                    If localNodeIDandNamespace.ContainsKey(localMonitoredItem.UserData) = True Then
                        localDeleteItemsList.Add(localMonitoredItem)
                        DeletedItemsList.Add(localMonitoredItem.UserData)

                    End If
                Next

                Dim localDeleteResults As New List(Of StatusCode)


                ' No server call is made when nothing matched.
                If localDeleteItemsList.Count > 0 Then

                    localDeleteResults = tempSubscription.DeleteMonitoredItems(localDeleteItemsList)
                    For I As Integer = 0 To localDeleteResults.Count - 1
                        If StatusCode.IsBad(localDeleteResults(I)) Then
                            Dim ErrorList As Dictionary(Of String, Object)
                            If m_UpdateRateRemoveItemsErrorList.ContainsKey(UpdateRateInMS) Then
                                ErrorList = m_UpdateRateRemoveItemsErrorList(UpdateRateInMS)
                            Else
                                ErrorList = New Dictionary(Of String, Object)
                                m_UpdateRateRemoveItemsErrorList.Add(UpdateRateInMS, ErrorList)
                            End If

                            If ErrorList.ContainsKey(DeletedItemsList(I)) = False Then
                                ErrorList.Add(DeletedItemsList(I), CStr(DeletedItemsList(I)))
                                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA - " & m_Name, "RemoveMonitoredItems", DeletedItemsList(I), 1, "RemoveMonitoredItems Error " & LogUrl & " " & DeletedItemsList(I) & " " & localDeleteResults(I).ToString, False, False, "", New StackFrame(0, True))
                            End If

                        Else
                            If m_UpdateRateRemoveItemsErrorList.ContainsKey(UpdateRateInMS) Then
                                Dim ErrorList As Dictionary(Of String, Object) = m_UpdateRateRemoveItemsErrorList(UpdateRateInMS)
                                If ErrorList.ContainsKey(DeletedItemsList(I)) Then
                                    OASLogs.LogSystemError(0, False, "OPCUA - " & m_Name, "RemoveMonitoredItems", DeletedItemsList(I), 1, "AddMonitoredItems Success " & LogUrl & " " & DeletedItemsList(I) & " " & localDeleteResults(I).ToString, False, False, "")
                                End If

                            End If
                        End If

                    Next

                End If


                ' Checked even when nothing was deleted, so a subscription that is already empty
                ' is also removed.
                If tempSubscription.MonitoredItems.GetLength(0) < 1 Then
                    tempSubscription.Delete()
                    m_Subscriptions.Remove(UpdateRateInMS)
                End If

            End SyncLock

            If m_Error05 = True Then
                m_Error05 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 5, "RemoveMonitoredItems success " & LogUrl, False, False, "")
            End If
        Catch ex As Exception
            Dim ExceptionText As String = ex.Message
            Try
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    Dim tempAggregateException As AggregateException = ex.InnerException
                    If tempAggregateException.InnerExceptions.Count > 0 Then
                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                        Next
                    End If
                End If
            Catch
            End Try
            If m_Error05 = False Then
                m_Error05 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Subscription", 5, "RemoveMonitoredItems Error " & LogUrl & " " & vbNewLine & _
                                         "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the whole subscription for an update rate and forgets it. An unknown rate returns
    ''' without logging. If Delete throws, the entry stays in m_Subscriptions and the error is
    ''' logged.
    ''' </summary>
    Friend Sub RemoveSubscription(ByVal UpdateRateInMS As Integer)
        '' This code is called from the OPCUAManager class
        Dim LogUrl As String

        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL
        End If

        Try
            SyncLock m_Subscriptions
                If m_Subscriptions.ContainsKey(UpdateRateInMS) Then
                    CType(m_Subscriptions(UpdateRateInMS), Subscription).Delete()
                    m_Subscriptions.Remove(UpdateRateInMS)
                Else
                    Exit Sub
                End If

            End SyncLock

            If m_Error06 = True Then
                m_Error06 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 6, "RemoveSubscription success " & LogUrl, False, False, "")
            End If
        Catch ex As Exception
            Dim ExceptionText As String = ex.Message
            Try
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    Dim tempAggregateException As AggregateException = ex.InnerException
                    If tempAggregateException.InnerExceptions.Count > 0 Then
                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                        Next
                    End If
                End If
            Catch
            End Try
            If m_Error06 = False Then
                m_Error06 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Subscription", 6, "RemoveSubscription Error " & LogUrl & " " & vbNewLine & _
                                         "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Writes values to nodes using asynchronous write calls, in batches of at most
    ''' m_MaxNodesPerWrite nodes, or all in one batch when that limit is 0. All array arguments are
    ''' parallel. Each batch carries a WriteState whose arrays line up with its write list.
    ''' OnWriteComplete can then report each node's result to its transaction callback, write-result
    ''' slot and quality delegate.
    ''' </summary>
    Friend Sub WriteValues(ByVal NodeIDsToWrite() As String, ByVal NamespaceToWrite() As String, ByVal IdTypesToWrite() As ClassParameterOPCUATag.IdTypes, ByVal ValuesToWrite() As Object, ByVal UseWrappedValue() As Boolean, ByVal UseGuidToWrite() As Boolean, ByVal OPCUAWriteData() As ClassOPCUAWriteData, ByVal delToWrite() As DelegateQualityUpdate, ByVal UseWriteTagsResult() As Boolean, ByVal writeTagsIndex() As Integer, ByVal writeTagsGuid() As String)

        Dim LogUrl As String
        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL

        End If

        ' Recorded so the error logs show which step of building the batch failed.
        Dim ProgressStep As Integer = 0

        Try
            Dim localWriteValueList As New List(Of WriteValue)
            Dim localUseGuidToWriteList As New List(Of Object)
            Dim localOPCUAWriteDataList As New List(Of ClassOPCUAWriteData)
            Dim localUseWriteTagsResultToWriteList As New List(Of Object)
            Dim localWriteTagsIndexList As New List(Of Object)
            Dim localWriteTagsGuidList As New List(Of Object)
            Dim localDelegateList As New List(Of DelegateQualityUpdate)

            Dim localFullNodeTextList As New List(Of String)
            Dim localFullNodeIDList As New List(Of String)

            ' The namespace map stays locked for the whole loop, including the write calls, so a
            ' reconnect cannot rebuild it in the middle of a request.
            SyncLock m_NameSpaces
                ProgressStep = 1
                For I As Integer = 0 To NodeIDsToWrite.GetLength(0) - 1
                    Dim tempDataValue As New DataValue()

                    ProgressStep = 2
                    ' A wrapped value must already be a GenericEncodeableObject; other values go
                    ' into Value as they are.
                    If UseWrappedValue(I) = True Then
                        Dim tempEncodeableValue As GenericEncodeableObject = ValuesToWrite(I)
                        tempDataValue.WrappedValue = tempEncodeableValue
                    Else
                        tempDataValue.Value = ValuesToWrite(I)
                    End If
                    ProgressStep = 3

                    Dim tempNamepaceIndex As UShort
                    ' Unknown namespace URIs fall back to index 0 here, unlike AddMonitoredItems,
                    ' which uses the configured default.
                    If m_NameSpaces.ContainsKey(NamespaceToWrite(I)) = True Then
                        tempNamepaceIndex = m_NameSpaces(NamespaceToWrite(I))
                    Else
                        tempNamepaceIndex = 0
                    End If

                    ProgressStep = 4
                    Dim tempNodeId As NodeId = Nothing

                    Dim tempNodeIdRegistered As Boolean = False
                    ' A registered id for the same "id_|_namespace_|_idtype" key is preferred.
                    ' Otherwise the id is parsed from text, as in AddMonitoredItems.
                    If m_NodesHaveBeenRegistered = True Then
                        ProgressStep = 5
                        SyncLock m_RegisteredNodes
                            If m_RegisteredNodes.ContainsKey(NodeIDsToWrite(I) & "_|_" & NamespaceToWrite(I) & "_|_" & IdTypesToWrite(I).ToString) Then
                                tempNodeId = m_RegisteredNodes(NodeIDsToWrite(I) & "_|_" & NamespaceToWrite(I) & "_|_" & IdTypesToWrite(I).ToString)
                                tempNodeIdRegistered = True
                            End If
                        End SyncLock
                    End If

                    ProgressStep = 6
                    If tempNodeIdRegistered = False Then
                        Select Case IdTypesToWrite(I)
                            Case ClassParameterOPCUATag.IdTypes.IdTypeGuid
                                Dim tempGuid As New Guid(NodeIDsToWrite(I))
                                tempNodeId = New NodeId(tempGuid, tempNamepaceIndex)

                            Case ClassParameterOPCUATag.IdTypes.IdTypeNumeric
                                Dim tempUInt As UInteger = Convert.ToUInt32(NodeIDsToWrite(I))
                                tempNodeId = New NodeId(tempUInt, tempNamepaceIndex)

                            Case ClassParameterOPCUATag.IdTypes.IdTypeOpaque
                                Dim tempByteArray() As Byte = Convert.FromBase64String(NodeIDsToWrite(I))
                                tempNodeId = New NodeId(tempByteArray, tempNamepaceIndex)

                            Case ClassParameterOPCUATag.IdTypes.IdTypeString
                                tempNodeId = New NodeId(NodeIDsToWrite(I), tempNamepaceIndex)

                        End Select
                    End If

                    ProgressStep = 7

                    ' When UseGuidToWrite is set, the caller's ClassOPCUAWriteData, which holds
                    ' the transaction to answer, travels with the write. Otherwise a fresh
                    ' instance is used.
                    Dim UsingGuid As Boolean = UseGuidToWrite(I)
                    localUseGuidToWriteList.Add(UsingGuid)

                    Dim tempOPCUAWriteData As ClassOPCUAWriteData
                    If UsingGuid = True Then
                        ProgressStep = 8
                        tempOPCUAWriteData = OPCUAWriteData(I)
                    Else
                        tempOPCUAWriteData = New ClassOPCUAWriteData
                    End If

                    ProgressStep = 9
                    Dim UsingUseWriteTagsResult As Boolean = UseWriteTagsResult(I)

                    localUseWriteTagsResultToWriteList.Add(UsingUseWriteTagsResult)
                    ' The write-result index and guid are stored in two places. The write data
                    ' holds them for OnWriteComplete; the local lists hold them for the
                    ' synchronous failure path below.
                    If UsingUseWriteTagsResult = True Then
                        ProgressStep = 10
                        Dim tempwriteTagsIndex As Integer = writeTagsIndex(I)
                        ProgressStep = 11
                        Dim tempwriteTagsGuid As String = writeTagsGuid(I)
                        tempOPCUAWriteData.UseWriteTagsResult = UsingUseWriteTagsResult
                        tempOPCUAWriteData.writeTagsIndex = tempwriteTagsIndex
                        tempOPCUAWriteData.writeTagsGuid = tempwriteTagsGuid

                        localWriteTagsIndexList.Add(tempwriteTagsIndex)
                        localWriteTagsGuidList.Add(tempwriteTagsGuid)

                    Else
                        localWriteTagsIndexList.Add(0)
                        localWriteTagsGuidList.Add("")
                    End If

                    ProgressStep = 12
                    localWriteValueList.Add(New WriteValue() With {
                        .NodeId = tempNodeId,
                        .AttributeId = Attributes.Value,
                        .Value = tempDataValue,
                        .UserData = tempOPCUAWriteData
                    })

                    localOPCUAWriteDataList.Add(tempOPCUAWriteData)

                    ProgressStep = 13
                    localDelegateList.Add(delToWrite(I))
                    ProgressStep = 14
                    localFullNodeTextList.Add(NodeIDsToWrite(I) & " Namespace: " & NamespaceToWrite(I))
                    ProgressStep = 15
                    ' The same full key as m_RegisteredNodes. OnWriteComplete uses it to log each
                    ' node's error only once in m_WriteErrorList.
                    localFullNodeIDList.Add(NodeIDsToWrite(I) & "_|_" & NamespaceToWrite(I) & "_|_" & IdTypesToWrite(I).ToString)

                    ProgressStep = 16
                    ' A batch is sent when it reaches the server's limit or when the last node is
                    ' reached. With a limit of 100 and 250 nodes, batches of 100, 100 and 50 are
                    ' sent; with a limit of 0, all 250 go in one call.
                    If (localWriteValueList.Count >= m_MaxNodesPerWrite And m_MaxNodesPerWrite > 0) Or (I = NodeIDsToWrite.GetLength(0) - 1) Then
                        ProgressStep = 17
                        Try
                            If OASLogs.m_LogTransactionsOPCUA = True Then
                                OASLogs.LogTransaction("Driver : " & m_Name & " Writing " & localWriteValueList.Count.ToString & " nodes to OPC UA Server " & LogUrl)
                            End If
                            If OASLogs.OPCUATracking = True Then
                                OASLogs.LogCustomString("OPCUATracking", "Writing " & localWriteValueList.Count.ToString & " nodes to OPC UA Server " & LogUrl)
                            End If


                            ProgressStep = 18
                            ' The state arrays are copies made by ToArray, so clearing the lists
                            ' after this call does not affect the callback. Results arrive in
                            ' OnWriteComplete, with a 10 s operation timeout.
                            ServiceClient.BeginWrite(m_session, localWriteValueList, New RequestSettings With {.OperationTimeout = 10000}, AddressOf OnWriteComplete, New WriteState() With {
                                                              .TheSession = m_session, .TheOPCUAWriteDatas = localOPCUAWriteDataList.ToArray, .TheDels = localDelegateList.ToArray, .TheFullNodeText = localFullNodeTextList.ToArray, .TheFullNodeID = localFullNodeIDList.ToArray
                                                              })

                            If m_Error14 = True Then
                                m_Error14 = False
                                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Write Values", 1, "Write Success " & LogUrl, False, False, "")
                            End If
                        Catch ex As Exception

                            ' If BeginWrite throws, no completion callback will come, so every
                            ' node in this batch is failed here. The transaction callback gets
                            ' BadInternalError and the quality delegate gets False.
                            For WriteFaildIndex As Integer = 0 To localUseGuidToWriteList.Count - 1
                                If CBool(localUseGuidToWriteList(WriteFaildIndex)) = True Then
                                    Try
                                        Dim localOPCUAWriteData As ClassOPCUAWriteData = localOPCUAWriteDataList(WriteFaildIndex)
                                        If localOPCUAWriteData.okToUse = True Then
                                            CType(CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).Callback, UaServer.WriteCompleteEventHandler).Invoke(localOPCUAWriteData.operationHandle, CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).CallbackData, StatusCodes.BadInternalError, False)
                                        End If
                                    Catch
                                    End Try
                                End If

                                ' This synchronous failure reports DriverFailure in the
                                ' write-result slot, whereas OnWriteComplete reports WriteFailure.
                                Dim FailedUseWriteTagsResult As Boolean = CBool(localUseWriteTagsResultToWriteList(WriteFaildIndex))
                                If FailedUseWriteTagsResult = True Then
                                    Dim tempwriteTagsIndex As Integer = CInt(localWriteTagsIndexList(WriteFaildIndex))
                                    Dim tempwriteTagsGuid As String = CStr(localWriteTagsGuidList(WriteFaildIndex))

                                    ModuleCommon_Utils.SetWriteTagsResult(FailedUseWriteTagsResult, tempwriteTagsGuid, tempwriteTagsIndex, OASCommon.OASStatusReturnValues.DriverFailure)
                                End If

                                Try
                                    localDelegateList(WriteFaildIndex).Invoke(False)
                                Catch
                                End Try
                            Next

                            Dim ExceptionText As String = ex.Message
                            Try
                                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                                    Dim tempAggregateException As AggregateException = ex.InnerException
                                    If tempAggregateException.InnerExceptions.Count > 0 Then
                                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                                        Next
                                    End If
                                End If
                            Catch
                            End Try
                            m_Error14 = True
                            OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Write Values", 1, "Error writing to " & LogUrl & " Step: " & ProgressStep.ToString & vbNewLine & _
                                                             "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))
                        End Try

                        ' All lists are cleared together after each batch, whether it succeeded or
                        ' failed. They stay parallel, and the next batch starts again at index 0.
                        localWriteValueList.Clear()
                        localUseGuidToWriteList.Clear()
                        localOPCUAWriteDataList.Clear()
                        localUseWriteTagsResultToWriteList.Clear()
                        localWriteTagsIndexList.Clear()
                        localWriteTagsGuidList.Clear()

                        localDelegateList.Clear()
                        localFullNodeIDList.Clear()
                        localFullNodeTextList.Clear()

                    End If

                Next

            End SyncLock

        Catch ex As Exception
            Dim ExceptionText As String = ex.Message
            Try
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    Dim tempAggregateException As AggregateException = ex.InnerException
                    If tempAggregateException.InnerExceptions.Count > 0 Then
                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                        Next
                    End If
                End If
            Catch
            End Try
            m_Error14 = True
            OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Write Values", 1, "Main Error writing to " & LogUrl & " Step: " & ProgressStep.ToString & vbNewLine & _
                                             "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))
        End Try


    End Sub

    ''' <summary>
    ''' State for one write batch. Every array is indexed the same way as the write list sent to the
    ''' server.
    ''' </summary>
    Private Class WriteState
        Public Property TheSession As Session
        Public Property TheOPCUAWriteDatas As ClassOPCUAWriteData()
        Public Property TheDels As DelegateQualityUpdate()
        Public Property TheFullNodeText As String()
        Public Property TheFullNodeID As String()
    End Class

    ''' <summary>
    ''' Completion callback for a write batch. For each node it answers the transaction callback
    ''' with the node's status, sets the write-result slot to Good or WriteFailure, and calls the
    ''' quality delegate with True or False. If EndWrite throws, every node in the batch is failed
    ''' instead.
    ''' </summary>
    Private Sub OnWriteComplete(ByVal result As IAsyncResult)

        Dim LogUrl As String

        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL
        End If

        Dim state As WriteState = Nothing
        Dim results As List(Of StatusCode) = Nothing

        Try

            state = CType(result.AsyncState, WriteState)
            results = ServiceClient.EndWrite(state.TheSession, result)

            For I As Integer = 0 To results.Count - 1
                If StatusCode.IsGood(results(I)) = True Then
                    If state.TheOPCUAWriteDatas(I) IsNot Nothing Then
                        If state.TheOPCUAWriteDatas(I).okToUse = True Then
                            Try
                                Dim localOPCUAWriteData As ClassOPCUAWriteData = state.TheOPCUAWriteDatas(I)
                                If localOPCUAWriteData.okToUse = True Then
                                    CType(CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).Callback, UaServer.WriteCompleteEventHandler).Invoke(localOPCUAWriteData.operationHandle, CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If

                            Catch
                            End Try
                        End If

                        ' The write-result slot is read back from the write data, where
                        ' WriteValues stored the index and guid.
                        If state.TheOPCUAWriteDatas(I).UseWriteTagsResult = True Then
                            ModuleCommon_Utils.SetWriteTagsResult(state.TheOPCUAWriteDatas(I).UseWriteTagsResult, state.TheOPCUAWriteDatas(I).writeTagsGuid, state.TheOPCUAWriteDatas(I).writeTagsIndex, OASCommon.OASStatusReturnValues.Good)
                        End If
                    End If

                    Try
                        state.TheDels(I).Invoke(True)
                    Catch ex As Exception
                    End Try
                    ' A node with a logged write error gets a success entry and is removed from
                    ' the list, so its next failure is logged again.
                    SyncLock m_WriteErrorList
                        If m_WriteErrorList.ContainsKey(state.TheFullNodeID(I)) Then
                            OASLogs.LogSystemError(0, False, "OPCUA - " & m_Name, "WriteValues", state.TheFullNodeID(I), 1, "Write Success " & LogUrl & " NodeID: " & state.TheFullNodeText(I) & " " & results(I).ToString, False, False, "")
                            m_WriteErrorList.Remove(state.TheFullNodeID(I))
                        End If
                    End SyncLock


                Else
                    If state.TheOPCUAWriteDatas(I) IsNot Nothing Then
                        If state.TheOPCUAWriteDatas(I).okToUse = True Then
                            Try
                                Dim localOPCUAWriteData As ClassOPCUAWriteData = state.TheOPCUAWriteDatas(I)
                                If localOPCUAWriteData.okToUse = True Then
                                    CType(CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).Callback, UaServer.WriteCompleteEventHandler).Invoke(localOPCUAWriteData.operationHandle, CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).CallbackData, results(I), False)
                                End If
                            Catch
                            End Try
                        End If

                        If state.TheOPCUAWriteDatas(I).UseWriteTagsResult = True Then
                            ModuleCommon_Utils.SetWriteTagsResult(state.TheOPCUAWriteDatas(I).UseWriteTagsResult, state.TheOPCUAWriteDatas(I).writeTagsGuid, state.TheOPCUAWriteDatas(I).writeTagsIndex, OASCommon.OASStatusReturnValues.WriteFailure)
                        End If
                    End If
                    Try
                        state.TheDels(I).Invoke(False)
                    Catch ex As Exception
                    End Try

                    ' Only the first failure per node is logged until a successful write clears
                    ' the entry.
                    SyncLock m_WriteErrorList
                        If Not m_WriteErrorList.ContainsKey(state.TheFullNodeID(I)) Then
                            OASLogs.LogSystemErrorWithStack(0, True, "OPCUA - " & m_Name, "WriteValues", state.TheFullNodeID(I), 1, "Write Error " & LogUrl & " NodeID: " & state.TheFullNodeText(I) & " " & results(I).ToString, False, False, "", New StackFrame(0, True))
                            m_WriteErrorList.Add(state.TheFullNodeID(I), state.TheFullNodeID(I))
                        End If
                    End SyncLock

                End If
            Next

            If m_Error09 = True Then
                m_Error09 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Write", 1, "Write Success " & LogUrl, False, False, "")
            End If

        Catch ex2 As Exception
            ' This exact message is matched to report BadNothingToDo to every node in the batch,
            ' without writing an error log.
            If ex2.Message = "No processing could be done because there was nothing to do." Then
                If state IsNot Nothing Then
                    For I As Integer = 0 To state.TheOPCUAWriteDatas.Length - 1
                        If state.TheOPCUAWriteDatas(I) IsNot Nothing Then
                            If state.TheOPCUAWriteDatas(I).okToUse = True Then
                                Try
                                    Dim localOPCUAWriteData As ClassOPCUAWriteData = state.TheOPCUAWriteDatas(I)
                                    If localOPCUAWriteData.okToUse = True Then
                                        CType(CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).Callback, UaServer.WriteCompleteEventHandler).Invoke(localOPCUAWriteData.operationHandle, CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).CallbackData, StatusCodes.BadNothingToDo, False)
                                    End If
                                Catch
                                End Try
                            End If

                            If state.TheOPCUAWriteDatas(I).UseWriteTagsResult = True Then
                                ModuleCommon_Utils.SetWriteTagsResult(state.TheOPCUAWriteDatas(I).UseWriteTagsResult, state.TheOPCUAWriteDatas(I).writeTagsGuid, state.TheOPCUAWriteDatas(I).writeTagsIndex, OASCommon.OASStatusReturnValues.WriteFailure)
                            End If
                        End If
                        Try
                            state.TheDels(I).Invoke(False)
                        Catch
                        End Try

                    Next
                End If
                Exit Sub
            Else
                ' Any other failure is reported to every node as BadTimeout, with WriteFailure and
                ' False quality, and is logged with per-node detail where results exist. If
                ' EndWrite itself threw, results is Nothing; the Count access then throws inside
                ' the Try, and ErrorText stays empty.
                Dim ErrorText As String = ""
                If state IsNot Nothing Then


                    Try
                        If results.Count < 1 Then
                            ErrorText = "results count was 0" & vbNewLine
                        Else
                            For I As Integer = 0 To results.Count - 1
                                If StatusCode.IsGood(results(I)) = True Then
                                    ErrorText = ErrorText & vbNewLine & "Good write to " & LogUrl & " NodeID: " & state.TheFullNodeText(I) & " " & results(I).ToString
                                Else
                                    ErrorText = ErrorText & vbNewLine & "Bad write to " & LogUrl & " NodeID: " & state.TheFullNodeText(I) & " " & results(I).ToString
                                End If

                            Next
                        End If

                    Catch
                    End Try

                    For I As Integer = 0 To state.TheOPCUAWriteDatas.Length - 1
                        If state.TheOPCUAWriteDatas(I) IsNot Nothing Then
                            If state.TheOPCUAWriteDatas(I).okToUse = True Then
                                Try
                                    Dim localOPCUAWriteData As ClassOPCUAWriteData = state.TheOPCUAWriteDatas(I)
                                    If localOPCUAWriteData.okToUse = True Then
                                        CType(CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).Callback, UaServer.WriteCompleteEventHandler).Invoke(localOPCUAWriteData.operationHandle, CType(localOPCUAWriteData.transaction, UaServer.TransactionHandle).CallbackData, StatusCodes.BadTimeout, False)
                                    End If
                                Catch
                                End Try
                            End If

                            If state.TheOPCUAWriteDatas(I).UseWriteTagsResult = True Then
                                ModuleCommon_Utils.SetWriteTagsResult(state.TheOPCUAWriteDatas(I).UseWriteTagsResult, state.TheOPCUAWriteDatas(I).writeTagsGuid, state.TheOPCUAWriteDatas(I).writeTagsIndex, OASCommon.OASStatusReturnValues.WriteFailure)
                            End If
                        End If
                        Try
                            state.TheDels(I).Invoke(False)
                        Catch
                        End Try

                    Next
                Else
                    ErrorText = "state is null" & vbNewLine
                End If


                Dim ExceptionText As String = ex2.Message
                Try
                    If ex2.InnerException IsNot Nothing AndAlso ex2.InnerException.GetType() Is GetType(AggregateException) Then
                        Dim tempAggregateException As AggregateException = ex2.InnerException
                        If tempAggregateException.InnerExceptions.Count > 0 Then
                            ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                            For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                                ExceptionText &= aggregateInnerException.Message & vbNewLine
                            Next
                        End If
                    End If
                Catch
                End Try
                m_Error09 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Write", 1, "Error writing to " & LogUrl & vbNewLine & ErrorText & "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Makes one synchronous read of the Value attribute of each node, then raises ValuesChanged on
    ''' the calling thread with UserData "0". The node keys raised are "id_|_namespace_|_idtype"
    ''' with three parts only, not the full UserData form that subscriptions use. Errors are logged,
    ''' and no event is raised.
    ''' </summary>
    Friend Sub ReadNodeIDsandNamespaces(ByVal NodeIDsToRead() As String, ByVal NamespacesToRead() As String, ByVal IdTypesToRead() As ClassParameterOPCUATag.IdTypes)
        '' This code is called from the OPCUAManager class
        Dim LogUrl As String
        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL

        End If
        Try
            Dim localReadValueList As New List(Of ReadValueId)

            Dim ReadValues(NodeIDsToRead.GetLength(0) - 1) As Object
            Dim ReadQualities(NodeIDsToRead.GetLength(0) - 1) As Boolean
            Dim ReadTimeStamps(NodeIDsToRead.GetLength(0) - 1) As DateTime
            Dim ReadIDsAndNamespaces(NodeIDsToRead.GetLength(0) - 1) As String

            ' NamespacesToRead is indexed like NodeIDsToRead. Unknown URIs fall back to index 0.
            Dim NameSpaceIndexs(NamespacesToRead.GetLength(0) - 1) As UInt16
            SyncLock m_NameSpaces
                For I As Integer = 0 To NamespacesToRead.GetLength(0) - 1

                    If m_NameSpaces.ContainsKey(NamespacesToRead(I)) = True Then
                        NameSpaceIndexs(I) = m_NameSpaces(NamespacesToRead(I))

                    Else
                        NameSpaceIndexs(I) = 0

                    End If
                Next
            End SyncLock

            For I As Integer = 0 To NodeIDsToRead.GetLength(0) - 1

                Dim tempNodeId As NodeId = Nothing

                Select Case IdTypesToRead(I)
                    Case ClassParameterOPCUATag.IdTypes.IdTypeGuid
                        Dim tempGuid As New Guid(NodeIDsToRead(I))
                        tempNodeId = New NodeId(tempGuid, NameSpaceIndexs(I))

                    Case ClassParameterOPCUATag.IdTypes.IdTypeNumeric
                        Dim tempUInt As UInteger = Convert.ToUInt32(NodeIDsToRead(I))
                        tempNodeId = New NodeId(tempUInt, NameSpaceIndexs(I))

                    Case ClassParameterOPCUATag.IdTypes.IdTypeOpaque
                        Dim tempByteArray() As Byte = Convert.FromBase64String(NodeIDsToRead(I))
                        tempNodeId = New NodeId(tempByteArray, NameSpaceIndexs(I))

                    Case ClassParameterOPCUATag.IdTypes.IdTypeString
                        tempNodeId = New NodeId(NodeIDsToRead(I), NameSpaceIndexs(I))

                End Select

                localReadValueList.Add(New ReadValueId() With {.NodeId = tempNodeId, .AttributeId = Attributes.Value})
                ReadIDsAndNamespaces(I) = NodeIDsToRead(I) & "_|_" & NamespacesToRead(I) & "_|_" & IdTypesToRead(I).ToString

            Next

            ' Reads with max age 0 and source timestamps only. The result list is in request
            ' order.
            Dim localResults As List(Of DataValue) = ServiceClient.Read(m_session, localReadValueList, 0, TimestampsToReturn.Source, Nothing)

            For I As Integer = 0 To localResults.Count - 1
                ' A bad status leaves the value Nothing and the quality False, but the timestamp
                ' is still filled.
                If StatusCode.IsGood(localResults(I).StatusCode) = True Then
                    ReadValues(I) = localResults(I).Value
                    ReadQualities(I) = True
                Else
                    ReadQualities(I) = False
                End If
                ' Timestamps are converted to match ModuleCommon.TimeStampIsUTC. Local times
                ' become UTC when it is set, and UTC times become local when it is not;
                ' Unspecified kinds pass through unchanged.
                If ModuleCommon.TimeStampIsUTC = True Then
                    If localResults(I).SourceTimestamp.Kind = System.DateTimeKind.Local Then
                        ReadTimeStamps(I) = localResults(I).SourceTimestamp.ToUniversalTime()
                    Else
                        ReadTimeStamps(I) = localResults(I).SourceTimestamp
                    End If
                Else
                    If localResults(I).SourceTimestamp.Kind = System.DateTimeKind.Utc Then
                        ReadTimeStamps(I) = localResults(I).SourceTimestamp.ToLocalTime()
                    Else
                        ReadTimeStamps(I) = localResults(I).SourceTimestamp
                    End If
                End If
            Next

            RaiseEvent ValuesChanged(0, ReadIDsAndNamespaces, ReadValues, ReadQualities, ReadTimeStamps)

            ' Logs a recovery entry once after an earlier read error.
            If m_Error12 = True Then
                m_Error12 = False
                OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Read", 1, "Read Success " & LogUrl, False, False, "")
            End If
        Catch ex As Exception
            Dim ExceptionText As String = ex.Message
            Try
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    Dim tempAggregateException As AggregateException = ex.InnerException
                    If tempAggregateException.InnerExceptions.Count > 0 Then
                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                        Next
                    End If
                End If
            Catch
            End Try
            m_Error12 = True
            OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Read", 1, "Error reading " & LogUrl & " " & vbNewLine & _
                                     "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))

        End Try
    End Sub

    ''' <summary>
    ''' Reads the DataType attribute of one node and asks the data type manager to build a generic
    ''' structure type from it, using the "Default Binary" encoding. Returns Nothing when the read
    ''' status is bad or anything throws. Errors are logged under the Write category and set
    ''' m_Error13.
    ''' </summary>
    Friend Function GetGSDataType(ByVal NodeIDToRead As String, ByVal NamespaceToRead As String, ByVal IdTypeToRead As ClassParameterOPCUATag.IdTypes) As GenericStructureDataType
        Dim LogUrl As String
        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL

        End If
        Try
            Dim localReadValueList As New List(Of ReadValueId)

            Dim NameSpaceIndex As UShort

            SyncLock m_NameSpaces
                If m_NameSpaces.ContainsKey(NamespaceToRead) = True Then
                    NameSpaceIndex = m_NameSpaces(NamespaceToRead)
                Else
                    NameSpaceIndex = 0
                End If
            End SyncLock

            Dim tempNodeId As NodeId = Nothing

            Select Case IdTypeToRead
                Case ClassParameterOPCUATag.IdTypes.IdTypeGuid
                    Dim tempGuid As New Guid(NodeIDToRead)
                    tempNodeId = New NodeId(tempGuid, NameSpaceIndex)

                Case ClassParameterOPCUATag.IdTypes.IdTypeNumeric
                    Dim tempUInt As UInteger = Convert.ToUInt32(NodeIDToRead)
                    tempNodeId = New NodeId(tempUInt, NameSpaceIndex)

                Case ClassParameterOPCUATag.IdTypes.IdTypeOpaque
                    Dim tempByteArray() As Byte = Convert.FromBase64String(NodeIDToRead)
                    tempNodeId = New NodeId(tempByteArray, NameSpaceIndex)

                Case ClassParameterOPCUATag.IdTypes.IdTypeString
                    tempNodeId = New NodeId(NodeIDToRead, NameSpaceIndex)

            End Select

            localReadValueList.Add(New ReadValueId() With {.NodeId = tempNodeId, .AttributeId = Attributes.DataType})

            Dim localResults As List(Of DataValue) = ServiceClient.Read(m_session, localReadValueList)

            For I As Integer = 0 To localResults.Count - 1
                If StatusCode.IsGood(localResults(I).StatusCode) = True Then
                    Dim DataTypeId As NodeId = localResults(I).Value
                    ' The namespace URI is looked up in the session's array by the returned index,
                    ' so the expanded id carries both the URI and the index.
                    Dim localExpandedNodeId As New ExpandedNodeId(DataTypeId.IdType, DataTypeId.Identifier, m_session.NamespaceUris(DataTypeId.NamespaceIndex), DataTypeId.NamespaceIndex)
                    ' Created on first use. Disconnect and the private Connect drop it, so a new
                    ' one is made for each new connection.
                    If m_dataTypeManager Is Nothing Then
                        m_dataTypeManager = New DataTypeManager(m_session)
                    End If
                    Return m_dataTypeManager.NewTypeFromDataType(localExpandedNodeId, "Default Binary", True)
                End If
            Next
            Return Nothing

        Catch ex As Exception
            Dim ExceptionText As String = ex.Message
            Try
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    Dim tempAggregateException As AggregateException = ex.InnerException
                    If tempAggregateException.InnerExceptions.Count > 0 Then
                        ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                        For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                            ExceptionText &= aggregateInnerException.Message & vbNewLine
                        Next
                    End If
                End If
            Catch
            End Try
            m_Error13 = True
            OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Write", 1, "Error reading Generic Structure DataType from server " & LogUrl & " " & vbNewLine & _
                                     "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Stops reconnects and disconnects, then writes a "Shutdown" entry for every flag still set
    ''' and every listed per-item error, so none stay open in the log. It also empties the error
    ''' lists. A later parameterized Connect with changed settings, or with ForceConnect, re-enables
    ''' reconnects.
    ''' </summary>
    Friend Sub Shutdown()
        '' This code is called from the OPCUAManager class

        m_Shutdown = True
        Dim LogUrl As String
        If m_UseFailoverSettings = True Then
            LogUrl = m_Failover_ServerURL
        Else
            LogUrl = m_ServerURL

        End If
        Disconnect()

        If m_Error01 = True Then
            m_Error01 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Connect", 1, "Shutdown", False, False, "")
        End If
        If m_Error02 = True Then
            m_Error02 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 2, "Shutdown", False, False, "")
        End If
        If m_Error03 = True Then
            m_Error03 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 3, "Shutdown", False, False, "")
        End If
        If m_Error04 = True Then
            m_Error04 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 4, "Shutdown", False, False, "")
        End If
        If m_Error05 = True Then
            m_Error05 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 5, "Shutdown", False, False, "")
        End If
        If m_Error06 = True Then
            m_Error06 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 6, "Shutdown", False, False, "")
        End If
        If m_Error07 = True Then
            m_Error07 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Disconnect", 1, "Shutdown", False, False, "")
        End If
        If m_Error08 = True Then
            m_Error08 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Constructor", 1, "Shutdown", False, False, "")
        End If
        If m_Error09 = True Then
            m_Error09 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Write", 1, "Shutdown", False, False, "")
        End If
        If m_Error10 = True Then
            m_Error10 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Registration", 10, "Shutdown", False, False, "")
        End If
        If m_Error14 = True Then
            m_Error14 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Write Values", 1, "Shutdown", False, False, "")
        End If
        If m_Error15 = True Then
            m_Error15 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Connection", 2, "Shutdown", False, False, "")
        End If

        ' This flag lives on OASOPCUA rather than on this instance, so any driver's shutdown
        ' clears it.
        If OASOPCUA.OPCUA_Error11 = True Then
            OASOPCUA.OPCUA_Error11 = False
            OASLogs.LogSystemError(0, False, "OPCUA", "Server", "Security", 1, "Shutdown", False, False, "")
        End If
        If m_Error12 = True Then
            m_Error12 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Read", 1, "Shutdown", False, False, "")
        End If
        If m_Error13 = True Then
            m_Error13 = False
            OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Write", 1, "Shutdown", False, False, "")
        End If

        ' Each item still listed as failing is logged as closed, rate by rate.
        For Each UpdateRateStruct As KeyValuePair(Of String, Object) In m_UpdateRateAddItemsErrorList
            Dim ErrorList As Dictionary(Of String, Object) = UpdateRateStruct.Value
            For Each ErrorTag As String In ErrorList.Keys
                OASLogs.LogSystemError(0, False, "OPCUA - " & m_Name, "AddMonitoredItems", ErrorTag, 1, "Shutdown " & LogUrl & " " & ErrorTag, False, False, "")
            Next

        Next
        m_UpdateRateAddItemsErrorList.Clear()

        For Each UpdateRateStruct As KeyValuePair(Of String, Object) In m_UpdateRateRemoveItemsErrorList
            Dim ErrorList As Dictionary(Of String, Object) = UpdateRateStruct.Value
            For Each ErrorTag As String In ErrorList.Keys
                OASLogs.LogSystemError(0, False, "OPCUA - " & m_Name, "RemoveMonitoredItems", ErrorTag, 1, "Shutdown " & LogUrl & " " & ErrorTag, False, False, "")
            Next

        Next
        m_UpdateRateRemoveItemsErrorList.Clear()

        For Each ErrorTag As String In m_WriteErrorList.Keys
            OASLogs.LogSystemError(0, False, "OPCUA - " & m_Name, "WriteValues", ErrorTag, 1, "Shutdown " & LogUrl & " NodeID: " & ErrorTag, False, False, "")
        Next
        m_WriteErrorList.Clear()

    End Sub

    ''' <summary>
    ''' Runs on the client library's thread for each data-change notification of a subscription. It
    ''' converts the changes into parallel arrays of node key, value, quality and timestamp and
    ''' queues them for TimerRoutine. ValuesChanged is raised there, not here.
    ''' </summary>
    Private Sub Subscription_DataChanged(ByVal localSubscription As NormeTra.UaClient.Subscription, ByVal e As NormeTra.UaClient.DataChangedEventArgs)

        Dim TotalValues As Integer = e.DataChanges.Count

        If TotalValues >= 1 Then

            Dim LogTransactions As Boolean = False
            Dim LogText As Text.StringBuilder = Nothing

            If OASLogs.m_LogTransactionsOPCUA = True Or OASLogs.OPCUATracking = True Then
                LogTransactions = True
                LogText = New Text.StringBuilder
            End If

            If LogTransactions = True Then
                LogText.AppendLine("Driver : " & m_Name & " OPC UA Client - Data Changed: Number of Values: " & TotalValues.ToString())
            End If


            ' The arrays are sized by the count read above and filled in enumeration order.
            Dim ReadIDsAndNamespaces(TotalValues - 1) As String
            Dim ReadValues(TotalValues - 1) As Object
            Dim ReadQualities(TotalValues - 1) As Boolean
            Dim ReadTimeStamps(TotalValues - 1) As DateTime

            ' One local timestamp, shared by every value in this notification when server
            ' timestamps are not used.
            Dim DefaultTimeStamp As DateTime = DateTime.Now

            Dim LogUrl As String
            If m_UseFailoverSettings = True Then
                LogUrl = m_Failover_ServerURL
            Else
                LogUrl = m_ServerURL

            End If

            Try
                Dim i As Integer = 0

                For Each localDataChange As DataChange In e.DataChanges
                    ' The node key is the monitored item's UserData, the full string built in
                    ' AddMonitoredItems.
                    ReadIDsAndNamespaces(i) = CStr(localDataChange.MonitoredItem.UserData)

                    ' With server timestamps on, a UTC source time is converted to local time.
                    ' This path does not consult TimeStampIsUTC.
                    If ModuleCommon.TimeStampFromOPC = False Then
                        ReadTimeStamps(i) = DefaultTimeStamp
                    Else
                        If localDataChange.Value.SourceTimestamp.Kind = System.DateTimeKind.Utc Then
                            ReadTimeStamps(i) = localDataChange.Value.SourceTimestamp.ToLocalTime()
                        Else
                            ReadTimeStamps(i) = localDataChange.Value.SourceTimestamp
                        End If

                    End If

                    ' A bad status leaves the value Nothing and the quality False.
                    If StatusCode.IsGood(localDataChange.Value.StatusCode) = True Then
                        ReadValues(i) = localDataChange.Value.Value
                        ReadQualities(i) = True
                    Else
                        ReadQualities(i) = False
                    End If

                    i += 1

                Next

                If m_Error04 = True Then
                    m_Error04 = False
                    OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Subscription", 4, "Data Change Success " & LogUrl, False, False, "")
                End If

                ' Batches are dropped while the driver is not connected, for example during the
                ' teardown in Disconnect.
                If IsConnected = True Then
                    SyncLock m_DataValues
                        m_DataValues.Enqueue(New DataValuesFromServer(localSubscription.UserData, ReadIDsAndNamespaces, ReadValues, ReadQualities, ReadTimeStamps))
                    End SyncLock
                End If

            Catch ex As Exception

                If LogTransactions = True Then
                    LogText.AppendLine("*** DataChanged: Exception: " & ex.Message)
                End If
                Dim ExceptionText As String = ex.Message
                Try
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                        Dim tempAggregateException As AggregateException = ex.InnerException
                        If tempAggregateException.InnerExceptions.Count > 0 Then
                            ExceptionText = ExceptionText & vbNewLine & "Inner Exceptions:" & vbNewLine
                            For Each aggregateInnerException As Exception In tempAggregateException.InnerExceptions
                                ExceptionText &= aggregateInnerException.Message & vbNewLine
                            Next
                        End If
                    End If
                Catch
                End Try
                If m_Error04 = False Then
                    m_Error04 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Subscription", 4, "Data Change Error " & LogUrl & " " & vbNewLine & _
                         "Exception: " & ExceptionText, False, False, "", New StackFrame(0, True))
                End If
            End Try

            ' Only the header line and any exception line are collected in LogText.
            If LogTransactions = True Then
                If OASLogs.m_LogTransactionsOPCUA = True Then
                    OASLogs.LogTransaction(LogText.ToString)
                End If
                If OASLogs.OPCUATracking = True Then
                    OASLogs.LogCustomString("OPCUATracking", LogText.ToString)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Tracks the session's connection status. Connected marks the driver connected and sets
    ''' NeedTagRefresh. Connecting changes nothing. Any other status is logged on every occurrence
    ''' and, if the driver was connected, clears IsConnected and raises ConnectionLost once.
    ''' </summary>
    Private Sub Session_ServerConnectionStatusUpdate(sender As NormeTra.UaClient.Session, e As NormeTra.UaClient.ServerConnectionStatusUpdateEventArgs)

        ' Events from a session with a different name, or arriving before a name is assigned, are
        ' ignored.
        If sender IsNot Nothing AndAlso m_sessionName <> "" AndAlso sender.SessionName = m_sessionName Then

            Dim LogUrl As String
            If m_UseFailoverSettings = True Then
                LogUrl = m_Failover_ServerURL
            Else
                LogUrl = m_ServerURL
            End If

            If OASLogs.m_LogTransactionsOPCUA = True Then
                OASLogs.LogTransaction("Driver : " & m_Name & " Session connection status change: " & e.Status.ToString)
            End If
            If OASLogs.OPCUATracking = True Then
                OASLogs.LogCustomString("OPCUATracking", "Driver : " & m_Name & "Session connection status change: " & e.Status.ToString)
            End If

            ' Connecting falls into this branch too, so it neither logs nor clears IsConnected.
            If e.Status = ServerConnectionStatus.Connected Or e.Status = ServerConnectionStatus.Connecting Then
                If e.Status = ServerConnectionStatus.Connected Then
                    IsConnected = True
                    NeedTagRefresh = True

                    If m_Error15 = True Then
                        m_Error15 = False
                        OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Connection", 2, "Connected " & LogUrl, False, False, "")
                    End If
                End If
            Else
                m_Error15 = True
                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Connection", 2, "Disconnected " & LogUrl & " " & e.Status.ToString, False, False, "", New StackFrame(0, True))
                If IsConnected = True Then
                    IsConnected = False
                    Try
                        RaiseEvent ConnectionLost()
                    Catch
                    End Try

                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Answers the session's insecure-credentials query with the invalid-certificate setting. This
    ''' matches the AllowInsecureCredentials value set in the private Connect.
    ''' </summary>
    Private Sub OnInsecureCredentials(sender As Session, e As InsecureCredentialsEventArgs)
        e.AllowInsecureCredentials = m_AllowInvalidCertificate
    End Sub

End Class
