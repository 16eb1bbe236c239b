// Stand-in for the core partial of the OPC UA SDK client's Session, which the repo lacks (the
// repo holds the other partials: Session.cs, Session.*.cs, Session_Async.cs): its fields,
// settings, nested async results, the connect flow (GetEndpoints → CreateSession →
// ActivateSession, then the namespace table), disconnect, reactivate, and the service calls
// (Read, Write, Call, TranslateBrowsePath, RegisterNodes, BrowseList…) over the SessionClient
// channel. Services that the loopback transport does not carry (History, NodeManagement, Query,
// Cancel, subscription transfer to the server) end with BadServiceUnsupported.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaClient
{
    public partial class Session
    {
        public enum State { Unknown = 0, Inactive = 1, Connecting = 2, Connected = 3, Reconnecting = 4, Reactivating = 5, Disconnecting = 6, Disconnected = 7, Closed = 8, Shutdown = 9, Disposed = 10 }

        public const string DefaultTransportProfileUri = "http://opcfoundation.org/UA-Profile/Transport/uatcp-uasc-uabinary";

        #region Fields
        private readonly object m_lock = new object();
        private State m_state = State.Inactive;
        private SessionClient m_session;
        private NodeId m_sessionId = NodeId.Null;
        private NodeId m_authenticationToken = NodeId.Null;
        private byte[] m_serverNonce;
        private ICertificate m_serverCertificate;
        private ICertificate[] m_serverCertificateChain;
        private Timer m_watchdogTimer;
        private Timer m_reconnectTimer;
        private Timer m_serverShutDownTimer;
        private IAsyncResult m_currentReconnectRequest;
        private ServerState m_lastServerState = ServerState.Unknown;
        private int m_watchdogsFailedCount;
        private bool m_watchdogReadPending;
        private long m_watchdogReadTime;
        private int m_connectCounter;
        private bool m_onReconnectCycleInProgress;
        private bool m_connectedOnce;
        private int m_requestCounter;
        private readonly object m_threadPool = null;
        private ConnectionGroup m_connectionGroup;
        private readonly Dictionary<uint, Subscription> m_subscriptions = new Dictionary<uint, Subscription>();
        private readonly List<IAsyncResult> m_publishRequests = new List<IAsyncResult>();
        private readonly Queue<object> m_publishQueue = new Queue<object>();
        private NamespaceTable m_currentNamespaceTable = new NamespaceTable();
        #endregion

        #region Constructors
        public Session() : this(ApplicationInstanceBase.Default) { }

        public Session(ApplicationInstanceBase application)
        {
            Application = application ?? throw new ArgumentNullException(nameof(application), "An application instance is needed for a session.");
            DefaultRequestSettings = new RequestSettings();
            SessionName = Guid.NewGuid().ToString();
        }
        #endregion

        #region Settings and status
        public ApplicationInstanceBase Application { get; }
        public UserIdentity UserIdentity { get; set; }
        public EndpointDescription EndpointDescription { get; private set; }
        public List<string> PreferredLocales { get; set; }
        public bool AllowInsecureCredentials { get; set; }
        public RequestSettings DefaultRequestSettings { get; set; }
        public TimestampsToReturn DefaultTimestampToReturn { get; set; } = TimestampsToReturn.Both;
        public string SessionName { get; set; }
        public uint SessionTimeout { get; set; } = 1200000;
        public double RevicedSessionTimeout { get; private set; }
        public uint WatchdogCycleTime { get; set; } = 5000;
        public uint WatchdogTimeout { get; set; } = 10000;
        public uint ReconnectDelay { get; set; } = 5000;
        public uint ReconnectTimeout { get; set; } = 15000;
        public int SecureChannelLifetime { get; set; } = 3600000;
        public int SecureChannelTimeout { get; set; } = 120000;
        public uint PublishTimeout { get; set; } = 60000;
        public bool AutomaticReconnect { get; set; } = true;
        public bool UseDnsNameAndPortFromDiscoveryUrl { get; set; }
        public bool DisableEndpointValidation { get; set; }
        public List<string> AlternativeEndpointUrls { get; set; }
        /// <summary>
        /// Reverse connect is always off in this stub, and each BeginReverseConnect overload throws
        /// BadNotSupported. In OPC UA reverse connect, the server opens the connection to the
        /// client's listening URL, and the SDK session offers that path.
        /// </summary>
        public bool IsReverseConnectEnabled => false;
        public string ClientListeningUrl { get; set; }
        public ServerConnectionStatus ConnectionStatus { get; private set; } = ServerConnectionStatus.Disconnected;
        public NodeId SessionId => m_sessionId;
        public NamespaceTable NamespaceUris => m_currentNamespaceTable;
        internal bool IsConnected => m_state == State.Connected;

        public event ServerConnectionStatusUpdateEventHandler ConnectionStatusUpdate;
        public event InsecureCredentialsEventHandler InsecureCredentials;
        public event EventHandler PasswordChangeRequired;
        #endregion

        #region Nested async results
        private partial class ConnectAsyncResult
        {
            public ValidateEndpoints ValidateEndpoints { get; set; }
            public IList<EndpointDescription> ReceivedEndpointsForValidation { get; set; }
            public List<Subscription> Subscriptions { get; set; }
            public ICertificate ServerCertificate { get; set; }
            public ICertificate[] ServerCertificateChain { get; set; }
            public SecuritySelection SecuritySelection { get; set; } = SecuritySelection.None;
        }

        private class ReconnectAsyncResult : ConnectAsyncResult
        {
            public ReconnectAsyncResult(AsyncCallback callback, object userData, int timeout) : base(callback, userData, timeout) { }
            public bool ServerCertificateUpdateRequired { get; set; }
            public NamespaceTable NamespaceUris { get; set; }
        }

        private class ReactivateAsyncResult : SessionAsyncResult
        {
            public ReactivateAsyncResult(AsyncCallback callback, object userData, int timeout) : base(callback, userData, timeout) { }
            public EndpointDescription Endpoint { get; set; }
            public NodeId SessionId { get; set; }
            public NodeId AuthenticationToken { get; set; }
            public byte[] ServerNonce { get; set; }
            public ICertificate ServerCertificate { get; set; }
            public ICertificate[] ServerCertificateChain { get; set; }
            public int ConnectCounter { get; set; }
            public bool ServerCertificateUpdateReqired { get; set; }
        }

        private class ChangeUserAsyncResult : SessionAsyncResult
        {
            public ChangeUserAsyncResult(AsyncCallback callback, object userData, int timeout) : base(callback, userData, timeout) { }
            public UserIdentity UserIdentity { get; set; }
            public byte[] ServerNonce { get; set; }
        }

        private class ChangePasswordAsyncResult : SessionAsyncResult
        {
            public ChangePasswordAsyncResult(AsyncCallback callback, object userData, int timeout) : base(callback, userData, timeout) { }
            public string NewPassword { get; set; }
        }

        private class BrowseAsyncResult : SessionAsyncResult
        {
            public BrowseAsyncResult(AsyncCallback callback, object userData, int timeout) : base(callback, userData, timeout) { }
            public BrowseDescriptionCollection NodesToBrowse { get; set; }
            public ByteStringCollection ContinuationPoints { get; set; }
            public BrowseResult Result { get; set; }
        }

        private class QueryAsyncResult : SessionAsyncResult
        {
            public QueryAsyncResult(AsyncCallback callback, object userData, int timeout) : base(callback, userData, timeout) { }
            public QueryValidationResult ValidationResult { get; set; }
            public byte[] ContinuationPoint { get; set; }
            public List<QueryDataSet> DataSets { get; set; }
        }

        /// <summary>A service call run on the thread pool against the current channel.</summary>
        private class OperationAsyncResult<T> : SessionAsyncResult
        {
            public OperationAsyncResult(AsyncCallback callback, object userData, int timeout) : base(callback, userData, timeout) { }
            public T Result { get; set; }
        }
        #endregion

        #region Connect
        public void Connect(string discoveryUrl, SecuritySelection securitySelection) => Connect(discoveryUrl, securitySelection, null);
        public void Connect(string discoveryUrl, SecuritySelection securitySelection, RequestSettings settings)
            => EndConnect(BeginConnect(discoveryUrl, securitySelection, null, RetryInitialConnect.No, settings, null, null));
        public void Connect(string discoveryUrl, SecuritySelection securitySelection, string transportProfileUri, RetryInitialConnect retryInitialConnect, RequestSettings settings)
            => EndConnect(BeginConnect(discoveryUrl, securitySelection, transportProfileUri, retryInitialConnect, settings, null, null));
        public void Connect(EndpointDescription endpoint) => Connect(endpoint, null);
        public void Connect(EndpointDescription endpoint, RequestSettings settings)
            => EndConnect(BeginConnect(endpoint, RetryInitialConnect.No, settings, null, null));
        public void Connect(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, RequestSettings settings)
            => EndConnect(BeginConnect(endpoint, retryInitialConnect, settings, null, null));

        public IAsyncResult BeginConnect(string discoveryUrl, SecuritySelection securitySelection, string transportProfileUri, RetryInitialConnect retryInitialConnect, RequestSettings settings, AsyncCallback callback, object userData)
        {
            if (string.IsNullOrEmpty(discoveryUrl)) throw new ArgumentNullException(nameof(discoveryUrl));
            var result = NewConnectResult(settings, retryInitialConnect, callback, userData);
            result.EndpointUrl = new Uri(discoveryUrl);
            result.SecuritySelection = securitySelection;
            result.UseSecurity = securitySelection != SecuritySelection.None;
            result.TransportProfileUri = transportProfileUri;
            return StartConnect(result);
        }

        public IAsyncResult BeginConnect(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, RequestSettings settings, AsyncCallback callback, object userData)
            => BeginConnect(endpoint, retryInitialConnect, ValidateEndpoints.No, null, settings, callback, userData);

        public IAsyncResult BeginConnect(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, ValidateEndpoints validateEndpoints, IList<EndpointDescription> receivedEndpoints, RequestSettings settings, AsyncCallback callback, object userData)
        {
            if (endpoint == null || string.IsNullOrEmpty(endpoint.EndpointUrl)) throw new ArgumentNullException(nameof(endpoint));
            var result = NewConnectResult(settings, retryInitialConnect, callback, userData);
            result.Endpoint = (EndpointDescription)endpoint.Clone();
            if (string.IsNullOrEmpty(result.Endpoint.TransportProfileUri)) result.Endpoint.TransportProfileUri = DefaultTransportProfileUri;
            result.EndpointUrl = new Uri(endpoint.EndpointUrl);
            result.TransportProfileUri = result.Endpoint.TransportProfileUri;
            result.UseSecurity = endpoint.SecurityMode != MessageSecurityMode.None;
            result.ValidateEndpoints = validateEndpoints;
            result.ReceivedEndpointsForValidation = receivedEndpoints;
            if (endpoint.ServerCertificate != null)
            {
                result.ServerCertificate = SecurityUtils.LoadCertificate(endpoint.ServerCertificate, false);
                result.ServerCertificateChain = SecurityUtils.LoadCertificateChain(endpoint.ServerCertificate);
            }
            return StartConnect(result);
        }

        public IAsyncResult BeginReverseConnect(string discoveryUrl, SecuritySelection securitySelection, string transportProfileUri, RetryInitialConnect retryInitialConnect, RequestSettings settings, AsyncCallback callback, object userData)
            => throw new StatusException(StatusCodes.BadNotSupported, "Reverse connect needs a network transport.");
        public IAsyncResult BeginReverseConnect(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, RequestSettings settings, AsyncCallback callback, object userData)
            => throw new StatusException(StatusCodes.BadNotSupported, "Reverse connect needs a network transport.");
        public IAsyncResult BeginReverseConnect(EndpointDescription endpoint, RetryInitialConnect retryInitialConnect, ValidateEndpoints validateEndpoints, IList<EndpointDescription> receivedEndpoints, RequestSettings settings, AsyncCallback callback, object userData)
            => throw new StatusException(StatusCodes.BadNotSupported, "Reverse connect needs a network transport.");
        public void EndReverseConnect(IAsyncResult result) => AsyncResultBase.WaitForComplete(result);

        public void EndConnect(IAsyncResult result) => AsyncResultBase.WaitForComplete(result);

        private ConnectAsyncResult NewConnectResult(RequestSettings settings, RetryInitialConnect retry, AsyncCallback callback, object userData)
        {
            settings = settings ?? DefaultRequestSettings;
            lock (m_lock)
            {
                if (m_state == State.Disposed) throw new ObjectDisposedException(nameof(Session));
                if (m_state == State.Connected || m_state == State.Connecting)
                    throw new InvalidOperationException("The operation is not available because the session is in the '" + m_state + "' state.");
            }
            return new ConnectAsyncResult(callback, userData, settings.OperationTimeout)
            {
                RequestSettings = settings,
                RetryInitialConnect = retry == RetryInitialConnect.Yes,
                ConnectCounter = Interlocked.Increment(ref m_connectCounter)
            };
        }

        private IAsyncResult StartConnect(ConnectAsyncResult result)
        {
            lock (m_lock)
            {
                m_connectionGroup = m_connectionGroup ?? new ConnectionGroup();
                ChangeSessionState(State.Connecting);
            }
            ThreadPool.QueueUserWorkItem(_ => BeginReconnect(result));
            return result;
        }

        /// <summary>Picks the endpoint from the server's list: none for SecuritySelection.None, else the most secure.</summary>
        private void OnGetEndpointsComplete(IAsyncResult ar)
        {
            var result = (ConnectAsyncResult)ar.AsyncState;
            try
            {
                result.Discovery.EndGetEndpoints(ar, out var endpoints);
                result.Discovery.Dispose();
                result.Discovery = null;
                result.Endpoints = endpoints;
                EndpointDescription selected = null;
                string wantedUrl = result.Endpoint?.EndpointUrl;
                foreach (var endpoint in endpoints ?? new EndpointDescriptionCollection())
                {
                    if (!string.IsNullOrEmpty(result.TransportProfileUri) && !string.IsNullOrEmpty(endpoint.TransportProfileUri) && endpoint.TransportProfileUri != result.TransportProfileUri) continue;
                    if (!result.UseSecurity)
                    {
                        if (endpoint.SecurityMode == MessageSecurityMode.None) { selected = endpoint; break; }
                        continue;
                    }
                    if (endpoint.SecurityMode == MessageSecurityMode.None) continue;
                    if (selected == null || endpoint.SecurityLevel > selected.SecurityLevel) selected = endpoint;
                }
                if (selected == null) throw new StatusException(StatusCodes.BadSecurityModeRejected, "The server at {0} offers no endpoint for the selected security.", result.EndpointUrl);
                selected = (EndpointDescription)selected.Clone();
                if (string.IsNullOrEmpty(selected.TransportProfileUri)) selected.TransportProfileUri = DefaultTransportProfileUri;
                if (UseDnsNameAndPortFromDiscoveryUrl && Uri.TryCreate(selected.EndpointUrl, UriKind.Absolute, out var eu))
                    selected.EndpointUrl = new UriBuilder(eu) { Host = result.EndpointUrl.Host, Port = result.EndpointUrl.Port }.Uri.ToString();
                result.SelectedEndpoint = selected;
                result.Endpoint = selected;
                if (selected.ServerCertificate != null)
                {
                    result.ServerCertificate = SecurityUtils.LoadCertificate(selected.ServerCertificate, false);
                    result.ServerCertificateChain = SecurityUtils.LoadCertificateChain(selected.ServerCertificate);
                }
                if (result is ReconnectAsyncResult rar) rar.ServerCertificateUpdateRequired = false;
                BeginReconnect(result);
            }
            catch (Exception e)
            {
                if (!ReconnectRequired(e, result)) result.Fault(e);
            }
        }

        private void OnCreateSessionComplete(IAsyncResult ar)
        {
            var result = (ConnectAsyncResult)ar.AsyncState;
            try
            {
                result.Session.EndCreateSession(ar, out var sessionId, out var token, out var revisedTimeout, out var serverNonce, out var serverCertificate, out var serverEndpoints, out var serverSignature);
                result.SessionId = sessionId;
                result.AuthenticationToken = token;
                result.RevisedSessionTimeout = revisedTimeout;

                if (result.Endpoint.SecurityMode != MessageSecurityMode.None)
                {
                    var certificate = SecurityUtils.LoadCertificate(serverCertificate, true);
                    ValidateCertificate(certificate, SecurityUtils.LoadCertificateChain(serverCertificate), result.Endpoint.Server?.ApplicationUri, result.Endpoint.EndpointUrl, true);
                    result.ServerCertificate = certificate;
                    result.ServerCertificateChain = SecurityUtils.LoadCertificateChain(serverCertificate);
                }

                UserIdentityToken identityToken;
                SignatureData tokenSignature;
                SignatureData clientSignature;
                lock (m_lock)
                {
                    m_serverNonce = serverNonce;
                    m_serverCertificate = result.ServerCertificate;
                    m_serverCertificateChain = result.ServerCertificateChain;
                    clientSignature = GetClientSignature(result.Endpoint.SecurityPolicyUri, m_serverCertificate, m_serverNonce);
                    identityToken = GetUserIdentityToken(UserIdentity, result.Endpoint, m_serverCertificate, m_serverNonce, out tokenSignature);
                }

                var header = GetRequestHeader(result.RequestSettings);
                header.AuthenticationToken = token;
                result.Session.BeginActivateSession(header, clientSignature, new SignedSoftwareCertificateCollection(),
                    PreferredLocales != null ? new StringCollection(PreferredLocales) : new StringCollection(),
                    new ExtensionObject(identityToken), tokenSignature, OnActivateSessionComplete, result);
            }
            catch (Exception e)
            {
                if (!ReconnectRequired(e, result)) result.Fault(e);
            }
        }

        private void OnActivateSessionComplete(IAsyncResult ar)
        {
            var result = (ConnectAsyncResult)ar.AsyncState;
            try
            {
                result.Session.EndActivateSession(ar, out var serverNonce, out _, out _);
                var header = GetRequestHeader(result.RequestSettings);
                header.AuthenticationToken = result.AuthenticationToken;
                var namespaces = ReadNamespaceTable(result.Session, header);

                lock (m_lock)
                {
                    if (result.ConnectCounter < m_connectCounter || m_state == State.Disposed || m_state == State.Disconnecting)
                    {
                        result.Session.Dispose();
                        result.Fault(StatusCodes.BadOperationAbandoned);
                        return;
                    }
                    m_session = result.Session;
                    m_sessionId = result.SessionId;
                    m_authenticationToken = result.AuthenticationToken;
                    m_serverNonce = serverNonce;
                    RevicedSessionTimeout = result.RevisedSessionTimeout;
                    EndpointDescription = result.Endpoint;
                    m_currentNamespaceTable = namespaces;
                    m_connectedOnce = true;
                    if (ReferenceEquals(m_currentReconnectRequest, result)) m_currentReconnectRequest = null;
                    ChangeSessionState(State.Connected);
                    foreach (var subscription in m_subscriptions.Values) subscription.UpdateStatus(SubscriptionConnectionStatus.Created, StatusCodes.Good);
                }
                // A reconnect reports SessionAutomaticallyRecreated when it completes (OnReconnectComplete).
                if (!(result is ReconnectAsyncResult)) RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Connected, StatusCodes.Good);
                result.OperationCompleted();
            }
            catch (Exception e)
            {
                if (!ReconnectRequired(e, result)) result.Fault(e);
            }
        }

        private static NamespaceTable ReadNamespaceTable(SessionClient channel, RequestHeader header)
        {
            var nodes = new ReadValueIdCollection { new ReadValueId { NodeId = VariableIds.Server_NamespaceArray, AttributeId = Attributes.Value } };
            channel.EndRead(channel.BeginRead(header, 0, TimestampsToReturn.Neither, nodes, null, null), out var values, out _);
            var uris = values != null && values.Count == 1 && values[0].StatusCode.IsGood() ? values[0].WrappedValue.ToStringArray() : null;
            return uris != null && uris.Length > 0 ? new NamespaceTable(uris) : new NamespaceTable();
        }

        /// <summary>After a failed connect: retries in the reconnect cycle where that is wanted (true), else the session is left disconnected (false).</summary>
        private bool ReconnectRequired(Exception e, IAsyncResult result)
        {
            bool retry = result is ReconnectAsyncResult || (result is ConnectAsyncResult c && c.RetryInitialConnect && AutomaticReconnect);
            if (retry && m_state != State.Disposed && m_state != State.Disconnecting && m_state != State.Disconnected)
            {
                ThreadPool.QueueUserWorkItem(_ => BeginReconnectCycle(result, false));
                return true;
            }
            lock (m_lock)
            {
                if (ReferenceEquals(m_currentReconnectRequest, result)) m_currentReconnectRequest = null;
                if (m_state != State.Disposed) ChangeSessionState(State.Disconnected);
            }
            RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Disconnected, new StatusCode(e));
            return false;
        }

        private void BeginReactivate(ReactivateAsyncResult result)
        {
            try
            {
                var channel = SessionClient.Create(Application, result.Endpoint, GetEndpointConfiguration(result.RequestSettings), m_threadPool, m_connectionGroup, result.RequestSettings.OperationTimeout);
                result.Session = channel;
                UserIdentityToken identityToken;
                SignatureData tokenSignature;
                lock (m_lock) identityToken = GetUserIdentityToken(UserIdentity, result.Endpoint, result.ServerCertificate, result.ServerNonce, out tokenSignature);
                var header = GetRequestHeader(result.RequestSettings);
                header.AuthenticationToken = result.AuthenticationToken;
                channel.BeginActivateSession(header, GetClientSignature(result.Endpoint.SecurityPolicyUri, result.ServerCertificate, result.ServerNonce),
                    new SignedSoftwareCertificateCollection(), new StringCollection(), new ExtensionObject(identityToken), tokenSignature,
                    ar => { try { channel.EndActivateSession(ar, out var nonce, out _, out _); result.ServerNonce = nonce; result.OperationCompleted(); } catch (Exception e) { result.Fault(e); } },
                    null);
            }
            catch (Exception e) { result.Fault(e); }
        }

        /// <summary>The session survives on the server: it is taken back; else a new session is made.</summary>
        private void OnReactivateComplete(IAsyncResult ar)
        {
            var result = (ReactivateAsyncResult)ar;
            try
            {
                AsyncResultBase.WaitForComplete(ar);
                lock (m_lock)
                {
                    m_session?.Dispose();
                    m_session = result.Session;
                    m_serverNonce = result.ServerNonce;
                    ChangeSessionState(State.Connected);
                    foreach (var subscription in m_subscriptions.Values) subscription.UpdateStatus(SubscriptionConnectionStatus.Created, StatusCodes.Good);
                }
                RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Connected, StatusCodes.Good);
            }
            catch (Exception e)
            {
                TraceClientModule.Info("Reactivate failed ({0}); creating a new session.", e.Message);
                lock (m_lock) m_authenticationToken = NodeId.Null;
                m_onReconnectCycleInProgress = false;
                BeginReconnectCycle(result, false);
            }
        }

        private void BeginInternalTransferSubscriptions(RequestSettings settings, List<Subscription> subscriptions, NamespaceTable namespaceUris)
        {
            // The loopback server keeps no subscriptions: the client's sampling resumes.
            lock (m_lock)
            {
                foreach (var subscription in subscriptions)
                {
                    m_subscriptions[subscription.SubscriptionId] = subscription;
                    subscription.UpdateStatus(SubscriptionConnectionStatus.Created, StatusCodes.Good);
                }
            }
        }
        #endregion

        #region Disconnect and dispose
        public void Disconnect() => Disconnect(SubscriptionCleanupPolicy.Delete, null);
        public void Disconnect(SubscriptionCleanupPolicy cleanupPolicy) => Disconnect(cleanupPolicy, null);
        public void Disconnect(SubscriptionCleanupPolicy cleanupPolicy, RequestSettings settings) => EndDisconnect(BeginDisconnect(cleanupPolicy, settings, null, null));

        public IAsyncResult BeginDisconnect(SubscriptionCleanupPolicy cleanupPolicy, RequestSettings settings, AsyncCallback callback, object userData)
        {
            settings = settings ?? DefaultRequestSettings;
            var result = new OperationAsyncResult<bool>(callback, userData, settings.OperationTimeout);
            SessionClient channel;
            NodeId token;
            lock (m_lock)
            {
                Interlocked.Increment(ref m_connectCounter);
                channel = m_session; token = m_authenticationToken;
                if (m_state != State.Disposed) ChangeSessionState(State.Disconnecting);
            }
            ThreadPool.QueueUserWorkItem(_ =>
            {
                try
                {
                    if (channel != null && !NodeId.IsNull(token))
                    {
                        var header = GetRequestHeader(settings);
                        header.AuthenticationToken = token;
                        try { channel.EndCloseSession(channel.BeginCloseSession(header, cleanupPolicy == SubscriptionCleanupPolicy.Delete, null, null)); }
                        catch (Exception e) { TraceClientModule.Info("CloseSession failed: {0}", e.Message); }
                    }
                    ChangeSubscriptionStatusAfterDisconnect(cleanupPolicy);
                    lock (m_lock)
                    {
                        m_session?.Dispose();
                        m_session = null;
                        m_authenticationToken = NodeId.Null;
                        m_sessionId = NodeId.Null;
                        if (m_state != State.Disposed) ChangeSessionState(State.Disconnected);
                    }
                    RaiseConnectionStatusUpdateEvent(ServerConnectionStatus.Disconnected, StatusCodes.Good);
                    result.OperationCompleted();
                }
                catch (Exception e) { result.Fault(e); }
            });
            return result;
        }

        public void EndDisconnect(IAsyncResult result) => AsyncResultBase.WaitForComplete(result);

        private void ChangeSubscriptionStatusAfterDisconnect(SubscriptionCleanupPolicy cleanupPolicy)
        {
            List<Subscription> subscriptions;
            lock (m_lock)
            {
                subscriptions = m_subscriptions.Values.ToList();
                if (cleanupPolicy == SubscriptionCleanupPolicy.Delete) m_subscriptions.Clear();
            }
            foreach (var subscription in subscriptions)
            {
                if (cleanupPolicy == SubscriptionCleanupPolicy.Delete) subscription.Delete();
                else subscription.UpdateStatus(SubscriptionConnectionStatus.Transferring, StatusCodes.BadSessionClosed);
            }
        }

        internal void AddSubscription(Subscription subscription) { lock (m_lock) m_subscriptions[subscription.SubscriptionId] = subscription; }
        internal void RemoveSubscription(Subscription subscription) { lock (m_lock) m_subscriptions.Remove(subscription.SubscriptionId); }
        public List<Subscription> Subscriptions { get { lock (m_lock) return m_subscriptions.Values.ToList(); } }

        public void Dispose()
        {
            if (m_state == State.Connected)
            {
                try { Disconnect(); } catch (Exception) { }
            }
            lock (m_lock)
            {
                m_reconnectTimer?.Dispose(); m_reconnectTimer = null;
                m_serverShutDownTimer?.Dispose(); m_serverShutDownTimer = null;
                ChangeSessionState(State.Disposed);
            }
        }
        #endregion

        #region Service helpers
        /// <summary>Runs one service on the thread pool against the channel of the connected session.</summary>
        private IAsyncResult BeginOperation<T>(RequestSettings settings, AsyncCallback callback, object userData, Func<SessionClient, RequestHeader, T> work)
        {
            CheckSessionState(State.Connected);
            var header = GetRequestHeader(settings);
            var result = new OperationAsyncResult<T>(callback, userData, (int)header.TimeoutHint)
            {
                Session = m_session,
                RequestSettings = settings ?? DefaultRequestSettings
            };
            ThreadPool.QueueUserWorkItem(_ =>
            {
                try { result.Result = work(result.Session, header); result.OperationCompleted(); }
                catch (Exception e) { result.Fault(e); }
            });
            return result;
        }

        private static T EndOperation<T>(IAsyncResult result)
        {
            AsyncResultBase.WaitForComplete(result);
            return ((OperationAsyncResult<T>)result).Result;
        }

        private IAsyncResult BeginUnsupported<T>(RequestSettings settings, AsyncCallback callback, object userData)
            => BeginOperation<T>(settings, callback, userData, (c, h) => throw new StatusException(StatusCodes.BadServiceUnsupported, "The loopback transport does not carry this service."));

        /// <summary>Splits the operations into requests of at most MaxOperationsPerRequest.</summary>
        private static List<List<TIn>> Split<TIn>(IList<TIn> items, RequestSettings settings)
        {
            int max = settings != null && settings.MaxOperationsPerRequest > 0 ? (int)Math.Min(settings.MaxOperationsPerRequest, int.MaxValue) : int.MaxValue;
            var chunks = new List<List<TIn>>();
            for (int ii = 0; ii < items.Count; ii += max) chunks.Add(items.Skip(ii).Take(max).ToList());
            return chunks;
        }
        #endregion

        #region Read / Write / Call / RegisterNodes / Translate / BrowseList
        public List<DataValue> Read(IList<ReadValueId> nodesToRead) => Read(nodesToRead, 0, DefaultTimestampToReturn, null);
        public List<DataValue> Read(IList<ReadValueId> nodesToRead, uint maxAge, TimestampsToReturn timestampsToReturn, RequestSettings settings)
            => EndRead(BeginRead(nodesToRead, maxAge, timestampsToReturn, settings, null, null));

        public IAsyncResult BeginRead(IList<ReadValueId> nodesToRead, uint maxAge, TimestampsToReturn timestampsToReturn, RequestSettings settings, AsyncCallback callback, object userData)
        {
            if (nodesToRead == null || nodesToRead.Count == 0) throw new StatusException(StatusCodes.BadNothingToDo);
            return BeginOperation(settings, callback, userData, (channel, header) =>
            {
                var all = new List<DataValue>();
                foreach (var chunk in Split(nodesToRead, settings ?? DefaultRequestSettings))
                {
                    var request = new ReadValueIdCollection(chunk);
                    channel.EndRead(channel.BeginRead(header, maxAge, timestampsToReturn, request, null, null), out var values, out var diagnostics);
                    ClientBase.ValidateResponse(values, request);
                    all.AddRange(values);
                }
                return all;
            });
        }

        public List<DataValue> EndRead(IAsyncResult result) => EndOperation<List<DataValue>>(result);

        public List<StatusCode> Write(IList<WriteValue> nodesToWrite) => Write(nodesToWrite, null);
        public List<StatusCode> Write(IList<WriteValue> nodesToWrite, RequestSettings settings) => EndWrite(BeginWrite(nodesToWrite, settings, null, null));

        public IAsyncResult BeginWrite(IList<WriteValue> nodesToWrite, RequestSettings settings, AsyncCallback callback, object userData)
        {
            if (nodesToWrite == null || nodesToWrite.Count == 0) throw new StatusException(StatusCodes.BadNothingToDo);
            return BeginOperation(settings, callback, userData, (channel, header) =>
            {
                var all = new List<StatusCode>();
                foreach (var chunk in Split(nodesToWrite, settings ?? DefaultRequestSettings))
                {
                    var request = new WriteValueCollection(chunk);
                    channel.EndWrite(channel.BeginWrite(header, request, null, null), out var results, out _);
                    ClientBase.ValidateResponse(results, request);
                    all.AddRange(results);
                }
                return all;
            });
        }

        public List<StatusCode> EndWrite(IAsyncResult result) => EndOperation<List<StatusCode>>(result);

        /// <summary>Calls a method; a bad result throws, else the output arguments are returned.</summary>
        public List<Variant> Call(NodeId objectToCall, NodeId methodToCall, List<Variant> inputArguments)
        {
            Call(objectToCall, methodToCall, inputArguments, null, out _, out var outputArguments);
            return outputArguments;
        }

        public StatusCode Call(NodeId objectToCall, NodeId methodToCall, List<Variant> inputArguments, out List<StatusCode> inputArgumentErrors, out List<Variant> outputArguments)
            => Call(objectToCall, methodToCall, inputArguments, null, out inputArgumentErrors, out outputArguments);

        public StatusCode Call(NodeId objectToCall, NodeId methodToCall, List<Variant> inputArguments, RequestSettings settings, out List<StatusCode> inputArgumentErrors, out List<Variant> outputArguments)
        {
            var results = CallList(new List<CallMethodRequest> { new CallMethodRequest { ObjectId = objectToCall, MethodId = methodToCall, InputArguments = new VariantCollection(inputArguments ?? new List<Variant>()) } }, settings);
            inputArgumentErrors = results[0].InputArgumentResults?.ToList() ?? new List<StatusCode>();
            if (results[0].StatusCode.IsBad()) throw new StatusException(results[0].StatusCode);
            outputArguments = results[0].OutputArguments?.ToList() ?? new List<Variant>();
            return results[0].StatusCode;
        }

        public List<CallMethodResult> CallList(IList<CallMethodRequest> methodsToCall, RequestSettings settings) => EndCallList(BeginCallList(methodsToCall, settings, null, null));

        public IAsyncResult BeginCallList(IList<CallMethodRequest> methodsToCall, RequestSettings settings, AsyncCallback callback, object userData)
        {
            if (methodsToCall == null || methodsToCall.Count == 0) throw new StatusException(StatusCodes.BadNothingToDo);
            return BeginOperation(settings, callback, userData, (channel, header) =>
            {
                var request = new CallMethodRequestCollection(methodsToCall);
                channel.EndCall(channel.BeginCall(header, request, null, null), out var results, out _);
                ClientBase.ValidateResponse(results, request);
                return results.ToList();
            });
        }

        public List<CallMethodResult> EndCallList(IAsyncResult result) => EndOperation<List<CallMethodResult>>(result);

        /// <summary>An event item of a subscription on the server: onEvent receives the selected fields of each event (see ILoopbackServer).</summary>
        internal uint CreateEventMonitoredItem(NodeId notifierId, EventFilter filter, Action<VariantCollection> onEvent, RequestSettings settings)
            => EndOperation<uint>(BeginOperation(settings, null, null, (channel, header) => channel.CreateEventMonitoredItem(header, notifierId, filter, onEvent)));

        internal void DeleteEventMonitoredItem(uint monitoredItemId, RequestSettings settings)
            => EndOperation<bool>(BeginOperation(settings, null, null, (channel, header) => { channel.DeleteEventMonitoredItem(header, monitoredItemId); return true; }));

        /// <summary>Registered nodes: the loopback servers optimise nothing, so each node is its own alias.</summary>
        public List<NodeId> RegisterNodes(IList<NodeId> nodesToRegister, RequestSettings settings) => EndRegisterNodes(BeginRegisterNodes(nodesToRegister, settings, null, null));
        /// <summary>
        /// No RegisterNodes request is sent in this stub, and the NodeIds come back unchanged. In
        /// OPC UA the server answers RegisterNodes with NodeIds of its own choosing, and these may
        /// differ from the ones passed in.
        /// </summary>
        public IAsyncResult BeginRegisterNodes(IList<NodeId> nodesToRegister, RequestSettings settings, AsyncCallback callback, object userData)
            => BeginOperation(settings, callback, userData, (channel, header) => new List<NodeId>(nodesToRegister));
        public List<NodeId> EndRegisterNodes(IAsyncResult result) => EndOperation<List<NodeId>>(result);
        public void UnregisterNodes(IList<NodeId> nodesToUnregister, RequestSettings settings) => EndUnregisterNodes(BeginUnregisterNodes(nodesToUnregister, settings, null, null));
        /// <summary>
        /// No UnregisterNodes request reaches the server in this stub. The call only goes through
        /// BeginOperation's connected-state check and then completes.
        /// </summary>
        public IAsyncResult BeginUnregisterNodes(IList<NodeId> nodesToUnregister, RequestSettings settings, AsyncCallback callback, object userData)
            => BeginOperation(settings, callback, userData, (channel, header) => true);
        public void EndUnregisterNodes(IAsyncResult result) => EndOperation<bool>(result);

        public IAsyncResult BeginTranslateBrowsePath(IList<BrowsePath> pathsToTranslate, RequestSettings settings, AsyncCallback callback, object userData)
            => BeginOperation(settings, callback, userData, (channel, header) =>
            {
                var request = new BrowsePathCollection(pathsToTranslate);
                channel.EndTranslateBrowsePathsToNodeIds(channel.BeginTranslateBrowsePathsToNodeIds(header, request, null, null), out var results, out _);
                ClientBase.ValidateResponse(results, request);
                return results.ToList();
            });

        /// <summary>Paths as "QualifiedName/QualifiedName…" ("2:Name" with an index), from the starting node.</summary>
        public IAsyncResult BeginTranslateBrowsePath(NodeId startingNodeId, IList<string> browsePaths, NamespaceTable namespaceUris, RequestSettings settings, AsyncCallback callback, object userData)
        {
            var paths = new List<BrowsePath>();
            foreach (var text in browsePaths)
            {
                var path = new BrowsePath { StartingNode = startingNodeId };
                foreach (var part in text.Split('/'))
                {
                    if (part.Length == 0) continue;
                    path.RelativePath.Elements.Add(new RelativePathElement { ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences, IncludeSubtypes = true, TargetName = QualifiedName.Parse(part) });
                }
                paths.Add(path);
            }
            return BeginTranslateBrowsePath(paths, settings, callback, userData);
        }

        public List<BrowsePathResult> EndTranslateBrowsePath(IAsyncResult result) => EndOperation<List<BrowsePathResult>>(result);

        public IAsyncResult BeginBrowseList(ViewDescription view, List<BrowseDescription> nodesToBrowse, uint maxReferencesPerBrowse, RequestSettings settings, AsyncCallback callback, object userData)
            => BeginOperation(settings, callback, userData, (channel, header) =>
            {
                var all = new List<List<ReferenceDescription>>();
                foreach (var chunk in Split(nodesToBrowse, settings ?? DefaultRequestSettings))
                {
                    var request = new BrowseDescriptionCollection(chunk);
                    channel.EndBrowse(channel.BeginBrowse(header, view, maxReferencesPerBrowse, request, null, null), out var results, out _);
                    ClientBase.ValidateResponse(results, request);
                    foreach (var r in results)
                    {
                        var references = new List<ReferenceDescription>(r.References ?? new ReferenceDescriptionCollection());
                        var cp = r.ContinuationPoint;
                        while (r.StatusCode.IsGood() && cp != null && cp.Length > 0)
                        {
                            channel.EndBrowseNext(channel.BeginBrowseNext(header, false, new ByteStringCollection { cp }, null, null), out var next, out _);
                            references.AddRange(next[0].References);
                            cp = next[0].ContinuationPoint;
                        }
                        all.Add(references);
                    }
                }
                return all;
            });

        public List<List<ReferenceDescription>> EndBrowseList(IAsyncResult result) => EndOperation<List<List<ReferenceDescription>>>(result);

        public void ReleaseBrowseContinuationPoint(byte[] continuationPoint) => EndReleaseBrowseContinuationPoint(BeginReleaseBrowseContinuationPoint(continuationPoint, null, null, null));
        public IAsyncResult BeginReleaseBrowseContinuationPoint(byte[] continuationPoint, RequestSettings settings, AsyncCallback callback, object userData)
            => BeginOperation(settings, callback, userData, (channel, header) =>
            {
                channel.EndBrowseNext(channel.BeginBrowseNext(header, true, new ByteStringCollection { continuationPoint }, null, null), out _, out _);
                return true;
            });
        public void EndReleaseBrowseContinuationPoint(IAsyncResult result) => EndOperation<bool>(result);
        #endregion

        #region Services the loopback transport does not carry
        /// <summary>
        /// Cancel and the History, NodeManagement and subscription transfer calls below send no
        /// request in this stub. Each one faults with BadServiceUnsupported once the session is
        /// connected, whereas the SDK session sends the matching OPC UA service request to the
        /// server.
        /// </summary>
        public IAsyncResult BeginCancel(uint requestHandle, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<uint>(settings, callback, userData);
        public uint EndCancel(IAsyncResult result) => EndOperation<uint>(result);

        public IAsyncResult BeginHistoryReadRaw(IList<HistoryReadValueId> nodesToRead, ReadRawModifiedDetails details, TimestampsToReturn timestampsToReturn, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryDataReadResult>>(settings, callback, userData);
        public List<HistoryDataReadResult> EndHistoryReadRaw(IAsyncResult result) => EndOperation<List<HistoryDataReadResult>>(result);
        public IAsyncResult BeginHistoryReadModified(IList<HistoryReadValueId> nodesToRead, ReadRawModifiedDetails details, TimestampsToReturn timestampsToReturn, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryDataReadResult>>(settings, callback, userData);
        public List<HistoryDataReadResult> EndHistoryReadModified(IAsyncResult result) => EndOperation<List<HistoryDataReadResult>>(result);
        public IAsyncResult BeginHistoryReadProcessed(IList<HistoryReadValueId> nodesToRead, ReadProcessedDetails details, TimestampsToReturn timestampsToReturn, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryDataReadResult>>(settings, callback, userData);
        public List<HistoryDataReadResult> EndHistoryReadProcessed(IAsyncResult result) => EndOperation<List<HistoryDataReadResult>>(result);
        public IAsyncResult BeginHistoryReadAtTime(IList<HistoryReadValueId> nodesToRead, ReadAtTimeDetails details, TimestampsToReturn timestampsToReturn, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryDataReadResult>>(settings, callback, userData);
        public List<HistoryDataReadResult> EndHistoryReadAtTime(IAsyncResult result) => EndOperation<List<HistoryDataReadResult>>(result);
        public IAsyncResult BeginReleaseHistoryContinuationPoints(IList<HistoryReadValueId> nodesToRead, HistoryReadDetails details, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<bool>(settings, callback, userData);
        public void EndReleaseHistoryContinuationPoints(IAsyncResult result) => EndOperation<bool>(result);
        public IAsyncResult BeginHistoryUpdateData(IList<UpdateDataDetails> nodesToUpdate, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryDataUpdateResult>>(settings, callback, userData);
        public List<HistoryDataUpdateResult> EndHistoryUpdateData(IAsyncResult result) => EndOperation<List<HistoryDataUpdateResult>>(result);
        public IAsyncResult BeginHistoryUpdateStructureData(IList<UpdateStructureDataDetails> nodesToUpdate, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryDataUpdateResult>>(settings, callback, userData);
        public List<HistoryDataUpdateResult> EndHistoryUpdateStructureData(IAsyncResult result) => EndOperation<List<HistoryDataUpdateResult>>(result);
        public IAsyncResult BeginHistoryDeleteRaw(IList<DeleteRawModifiedDetails> nodesToDelete, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryDataUpdateResult>>(settings, callback, userData);
        public List<HistoryDataUpdateResult> EndHistoryDeleteRaw(IAsyncResult result) => EndOperation<List<HistoryDataUpdateResult>>(result);
        public IAsyncResult BeginHistoryDeleteAtTime(IList<DeleteAtTimeDetails> nodesToDelete, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryDataUpdateResult>>(settings, callback, userData);
        public List<HistoryDataUpdateResult> EndHistoryDeleteAtTime(IAsyncResult result) => EndOperation<List<HistoryDataUpdateResult>>(result);
        public IAsyncResult BeginHistoryReadEvent(IList<HistoryReadValueId> nodesToRead, ReadEventDetails details, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryEventReadResult>>(settings, callback, userData);
        public List<HistoryEventReadResult> EndHistoryReadEvent(IAsyncResult result) => EndOperation<List<HistoryEventReadResult>>(result);
        public IAsyncResult BeginHistoryUpdateEvent(IList<UpdateEventDetails> nodesToUpdate, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryEventUpdateResult>>(settings, callback, userData);
        public List<HistoryEventUpdateResult> EndHistoryUpdateEvent(IAsyncResult result) => EndOperation<List<HistoryEventUpdateResult>>(result);
        public IAsyncResult BeginHistoryDeleteEvent(IList<DeleteEventDetails> nodesToUpdate, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<HistoryEventUpdateResult>>(settings, callback, userData);
        public List<HistoryEventUpdateResult> EndHistoryDeleteEvent(IAsyncResult result) => EndOperation<List<HistoryEventUpdateResult>>(result);

        public IAsyncResult BeginAddNodes(IList<AddNodesItem> nodesToAdd, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<AddNodesResult>>(settings, callback, userData);
        public List<AddNodesResult> EndAddNodes(IAsyncResult result) => EndOperation<List<AddNodesResult>>(result);
        public IAsyncResult BeginAddReferences(IList<AddReferencesItem> referencesToAdd, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<StatusCode>>(settings, callback, userData);
        public List<StatusCode> EndAddReferences(IAsyncResult result) => EndOperation<List<StatusCode>>(result);
        public IAsyncResult BeginDeleteNodes(IList<DeleteNodesItem> nodesToDelete, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<StatusCode>>(settings, callback, userData);
        public List<StatusCode> EndDeleteNodes(IAsyncResult result) => EndOperation<List<StatusCode>>(result);
        public IAsyncResult BeginDeleteReferences(IList<DeleteReferencesItem> referencesToDelete, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<StatusCode>>(settings, callback, userData);
        public List<StatusCode> EndDeleteReferences(IAsyncResult result) => EndOperation<List<StatusCode>>(result);

        public IAsyncResult BeginTransferFromSession(Session sourceSession, bool sendInitialValues, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<TransferFromSessionResult>>(settings, callback, userData);
        public List<TransferFromSessionResult> EndTransferFromSession(IAsyncResult result) => EndOperation<List<TransferFromSessionResult>>(result);
        public IAsyncResult BeginInternalTransferSubscriptions(IList<uint> subscriptionsToTransfer, bool sendInitialValues, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<TransferResult>>(settings, callback, userData);
        public List<TransferResult> EndInternalTransferSubscriptions(IAsyncResult result) => EndOperation<List<TransferResult>>(result);
        public IAsyncResult BeginTransferSubscriptions(IList<Subscription> subscriptions, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<List<StatusCode>>(settings, callback, userData);
        public List<StatusCode> EndTransferSubscriptions(IAsyncResult result) => EndOperation<List<StatusCode>>(result);
        public IAsyncResult BeginTransferSingleSubscription(Subscription subscription, RequestSettings settings, AsyncCallback callback, object userData) => BeginUnsupported<StatusCode>(settings, callback, userData);
        public StatusCode EndTransferSingleSubscription(IAsyncResult result) => EndOperation<StatusCode>(result);

        public IAsyncResult BeginQuery(QueryContext queryContext, RequestSettings settings, AsyncCallback callback, object userData)
        {
            CheckSessionState(State.Connected);
            var header = GetRequestHeader(settings);
            var operation = new QueryAsyncResult(callback, userData, (int)header.TimeoutHint) { Session = m_session, RequestSettings = settings ?? DefaultRequestSettings };
            operation.Session.BeginQueryFirst(header, queryContext?.View, new NodeTypeDescriptionCollection(queryContext?.NodeTypes ?? new List<NodeTypeDescription>()),
                queryContext?.Filter, queryContext?.MaxDataSetsToReturn ?? 0, queryContext?.MaxReferencesToReturn ?? 0, OnQueryComplete, operation);
            return operation;
        }

        public List<QueryDataSet> EndQuery(IAsyncResult result, out byte[] continuationPoint, out QueryValidationResult validationResult)
        {
            AsyncResultBase.WaitForComplete(result);
            var operation = (QueryAsyncResult)result;
            continuationPoint = operation.ContinuationPoint;
            validationResult = operation.ValidationResult;
            return operation.DataSets;
        }
        #endregion
    }
}
