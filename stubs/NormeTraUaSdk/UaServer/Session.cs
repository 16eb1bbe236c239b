// Stand-in for the OPC UA SDK server's session layer: the server-side Session (identity,
// activation, continuation points), SessionLimits, the secure channel context and the
// RequestContext that every service call carries to the node managers.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Models a server session's life: a new session is unactivated, ValidateBeforeActivate picks
    /// the endpoint's user token policy matching the token's type, and Activate stores the identity
    /// and marks the session active; until then ValidateRequest rejects every service but
    /// ActivateSession, CloseSession and Cancel. Accepted requests and activation refresh the
    /// last-contact time that the expiry checks compare with the session timeout. Running requests
    /// are kept so Cancel and Close can cancel them. Browse, history and query continuation points
    /// share one dictionary keyed by a kind prefix plus the point's Guid, are capped per kind, and
    /// are removed once restored.
    /// </summary>
    public enum ServiceType
    {
        Unknown = 0, FindServers, GetEndpoints, CreateSession, ActivateSession, CloseSession, Cancel, AddNodes, AddReferences,
        DeleteNodes, DeleteReferences, Browse, BrowseNext, TranslateBrowsePathsToNodeIds, RegisterNodes, UnregisterNodes,
        QueryFirst, QueryNext, Read, HistoryRead, Write, HistoryUpdate, Call, CreateMonitoredItems, ModifyMonitoredItems,
        SetMonitoringMode, SetTriggering, DeleteMonitoredItems, CreateSubscription, ModifySubscription, SetPublishingMode,
        Publish, Republish, TransferSubscriptions, DeleteSubscriptions, RegisterServer, RegisterServer2, FindServersOnNetwork
    }

    public enum RequestEncoding { Default = 0, Binary = 1, Xml = 2, Json = 3 }

    /// <summary>What the server knows of the secure channel a request came on.</summary>
    public class SecureChannelContext
    {
        public SecureChannelContext() { }
        public SecureChannelContext(string secureChannelId, EndpointDescription endpointDescription, RequestEncoding messageEncoding)
        {
            SecureChannelId = secureChannelId; EndpointDescription = endpointDescription; MessageEncoding = messageEncoding;
        }
        public string SecureChannelId { get; set; }
        public EndpointDescription EndpointDescription { get; set; }
        public RequestEncoding MessageEncoding { get; set; }
        public ICertificate ClientCertificate { get; set; }
        public string TransportProfileUri => EndpointDescription?.TransportProfileUri;
        public MessageSecurityMode SecurityMode => EndpointDescription?.SecurityMode ?? MessageSecurityMode.None;
        public string SecurityPolicyUri => EndpointDescription?.SecurityPolicyUri ?? SecurityPolicyUris.None;
    }

    /// <summary>Limits the server puts on sessions, continuation points and PubSub elements.</summary>
    public class SessionLimits
    {
        public SessionLimits() { }
        public SessionLimits(ApplicationInstanceBase application) { }
        public int MaxSessionCount { get; set; } = 100;
        public int MaxSessionsPerClient { get; set; }
        public double MaxSessionTimeout { get; set; } = 3600000;
        public double MinSessionTimeout { get; set; } = 10000;
        public int MinNonceLength { get; set; } = 32;
        public int MaxRequestAge { get; set; } = 600000;
        public int MaxBrowseContinuationPoints { get; set; } = 10;
        public int MaxHistoryContinuationPoints { get; set; } = 100;
        public int MaxQueryContinuationPoints { get; set; } = 10;
        public uint MaxHistoryDataValuesPerRead { get; set; } = 1000;
        public bool DisableNonceLengthCheck { get; set; }
        public uint MaxMonitoredItemsPerCall { get; set; } = 1000;
        public uint MaxNodesPerRead { get; set; } = 1000;
        public uint MaxNodesPerWrite { get; set; } = 1000;
        public uint MaxNodesPerBrowse { get; set; } = 1000;
        public uint MaxNodesPerMethodCall { get; set; } = 1000;
        public uint MaxNodesPerRegisterNodes { get; set; } = 1000;
        public uint MaxNodesPerTranslateBrowsePathsToNodeIds { get; set; } = 1000;
        public uint MaxNodesPerNodeManagement { get; set; } = 1000;
        public uint MaxNodesPerHistoryDataRead { get; set; } = 1000;
        public uint MaxNodesPerHistoryDataUpdate { get; set; } = 1000;
        public uint MaxNodesPerHistoryEventRead { get; set; } = 1000;
        public uint MaxNodesPerHistoryEventUpdate { get; set; } = 1000;
        public uint MaxPubSubConnections { get; set; } = 10;
        public uint MaxPublishedDataSets { get; set; } = 100;
        public uint MaxWriterGroups { get; set; } = 100;
        public uint MaxReaderGroups { get; set; } = 100;
        public uint MaxDataSetWriters { get; set; } = 100;
        public uint MaxDataSetReaders { get; set; } = 100;
        public uint MaxFieldsPerDataSet { get; set; } = 1000;
        public uint MaxSecurityGroups { get; set; } = 100;
    }

    /// <summary>A client's session on the server.</summary>
    public class Session : IDisposable
    {
        private readonly object m_lock = new object();
        private readonly List<RequestContext> m_requests = new List<RequestContext>();
        private readonly Dictionary<string, object> m_continuationPoints = new Dictionary<string, object>();
        private readonly int m_maxRequestAge;
        private readonly int m_maxBrowseContinuationPoints, m_maxHistoryContinuationPoints, m_maxQueryContinuationPoints;
        private DateTime m_lastContact = DateTime.UtcNow;
        private bool m_activated;

        public Session(RequestContext context, ICertificate serverCertificate, NodeId authenticationToken, byte[] serverNonce, string sessionName,
            ApplicationDescription clientDescription, string endpointUrl, ICertificate clientCertificate, double sessionTimeout,
            uint maxResponseMessageSize, int maxRequestAge, int maxBrowseContinuationPoints, int maxHistoryContinuationPoints, int maxQueryContinuationPoints)
        {
            Server = context?.Server;
            AuthenticationToken = authenticationToken;
            Id = new NodeId(Guid.NewGuid(), 1);
            Name = sessionName;
            ClientDescription = clientDescription;
            EndpointUrl = endpointUrl;
            ClientCertificate = clientCertificate;
            SessionTimeout = sessionTimeout;
            ServerNonce = serverNonce;
            ChannelContext = context?.ChannelContext;
            m_maxRequestAge = maxRequestAge;
            m_maxBrowseContinuationPoints = maxBrowseContinuationPoints;
            m_maxHistoryContinuationPoints = maxHistoryContinuationPoints;
            m_maxQueryContinuationPoints = maxQueryContinuationPoints;
            SessionDiagnostics = new SessionDiagnosticsInfo
            {
                SessionDiagnostics = new SessionDiagnosticsDataType { SessionId = Id, SessionName = sessionName, ClientDescription = clientDescription, EndpointUrl = endpointUrl, ActualSessionTimeout = sessionTimeout, ClientConnectionTime = DateTime.UtcNow },
                SessionSecurityDiagnostics = new SessionSecurityDiagnosticsDataType { SessionId = Id, SecurityMode = ChannelContext?.SecurityMode ?? MessageSecurityMode.None, SecurityPolicyUri = ChannelContext?.SecurityPolicyUri, ClientCertificate = clientCertificate?.GetRawData(false) }
            };
            Context = context;
        }

        public ServerManager Server { get; private set; }
        public NodeId Id { get; private set; }
        public NodeId AuthenticationToken { get; private set; }
        public string Name { get; private set; }
        public ApplicationDescription ClientDescription { get; private set; }
        public string EndpointUrl { get; private set; }
        public ICertificate ClientCertificate { get; private set; }
        public double SessionTimeout { get; private set; }
        public byte[] ServerNonce { get; private set; }
        public SecureChannelContext ChannelContext { get; private set; }
        public UserIdentity Identity { get; private set; }
        public UserIdentity EffectiveIdentity => Identity;
        public UserIdentityToken IdentityToken { get; private set; }
        public string[] PreferredLocales { get; private set; } = new string[0];
        public SessionDiagnosticsInfo SessionDiagnostics { get; private set; }
        public object DiagnosticsLock { get; } = new object();
        /// <summary>The context of the request that created or last activated the session.</summary>
        public RequestContext Context { get; set; }
        public NodeId SessionScopeId { get; set; }
        public bool IsClosed { get; private set; }
        public bool IsActivated => m_activated;

        /// <summary>Expired when no contact came within the session timeout, or within the minimum timeout if that is longer.</summary>
        public bool CheckIfExpired(double minimumTimeout) => !IsClosed && (DateTime.UtcNow - m_lastContact).TotalMilliseconds > Math.Max(SessionTimeout, minimumTimeout);
        public bool CheckIfExpired() => !IsClosed && (DateTime.UtcNow - m_lastContact).TotalMilliseconds > SessionTimeout;

        public void ValidateRequest(RequestHeader requestHeader, ServiceType requestType, SecureChannelContext channelContext)
        {
            if (IsClosed) throw new StatusException(StatusCodes.BadSessionClosed);
            if (!m_activated && requestType != ServiceType.ActivateSession && requestType != ServiceType.CloseSession && requestType != ServiceType.Cancel)
                throw new StatusException(StatusCodes.BadSessionNotActivated);
            if (m_maxRequestAge > 0 && requestHeader.Timestamp != DateTime.MinValue && (DateTime.UtcNow - requestHeader.Timestamp).TotalMilliseconds > m_maxRequestAge * 10.0)
                throw new StatusException(StatusCodes.BadInvalidTimestamp);
            m_lastContact = DateTime.UtcNow;
        }

        public void ValidateRequestContext(RequestContext context) { if (IsClosed) throw new StatusException(StatusCodes.BadSessionClosed); }

        /// <summary>Checks the activation's identity token against the endpoint's policies.</summary>
        public void ValidateBeforeActivate(RequestContext context, SignatureData clientSignature, List<SignedSoftwareCertificate> clientSoftwareCertificates,
            ExtensionObject userIdentityToken, SignatureData userTokenSignature, StringCollection localeIds, byte[] serverNonce,
            out UserIdentityToken identityToken, out UserTokenPolicy policy)
        {
            if (IsClosed) throw new StatusException(StatusCodes.BadSessionClosed);
            identityToken = userIdentityToken?.Body as UserIdentityToken ?? new AnonymousIdentityToken();
            var endpoint = context?.ChannelContext?.EndpointDescription;
            var tokenType = identityToken is UserNameIdentityToken ? UserTokenType.UserName
                : identityToken is X509IdentityToken ? UserTokenType.Certificate
                : identityToken is IssuedIdentityToken ? UserTokenType.IssuedToken : UserTokenType.Anonymous;
            policy = null;
            if (endpoint?.UserIdentityTokens != null)
            {
                foreach (var p in endpoint.UserIdentityTokens)
                {
                    if (p.TokenType == tokenType && (string.IsNullOrEmpty(identityToken.PolicyId) || p.PolicyId == identityToken.PolicyId)) { policy = p; break; }
                }
                if (policy == null) throw new StatusException(StatusCodes.BadIdentityTokenInvalid);
            }
            else
            {
                policy = new UserTokenPolicy(tokenType);
            }
        }

        public bool Activate(RequestContext context, List<SignedSoftwareCertificate> clientSoftwareCertificates, UserIdentityToken identityToken,
            UserIdentity identity, StringCollection localeIds, byte[] serverNonce)
        {
            lock (m_lock)
            {
                bool changed = !m_activated || !ReferenceEquals(Identity, identity);
                IdentityToken = identityToken; Identity = identity; ServerNonce = serverNonce;
                if (localeIds != null && localeIds.Count > 0) PreferredLocales = localeIds.ToArray();
                if (context?.ChannelContext != null) ChannelContext = context.ChannelContext;
                if (context != null) Context = context;
                m_activated = true; m_lastContact = DateTime.UtcNow;
                return changed;
            }
        }

        public void RequestStarted(RequestContext context) { lock (m_lock) m_requests.Add(context); m_lastContact = DateTime.UtcNow; }
        public void RequestComplete(RequestContext context) { lock (m_lock) m_requests.Remove(context); m_lastContact = DateTime.UtcNow; }

        /// <summary>Cancels the running requests with the handle; returns their contexts.</summary>
        public List<RequestContext> CancelRequests(uint requestHandle)
        {
            lock (m_lock)
            {
                var cancelled = m_requests.Where(r => r.ClientHandle == requestHandle).ToList();
                foreach (var r in cancelled) r.Cancel();
                return cancelled;
            }
        }

        private void Save(string prefix, int max, ContinuationPoint cp)
        {
            lock (m_lock)
            {
                int count = 0;
                foreach (var key in m_continuationPoints.Keys) if (key.StartsWith(prefix, StringComparison.Ordinal)) count++;
                if (max > 0 && count >= max) throw new StatusException(StatusCodes.BadNoContinuationPoints);
                m_continuationPoints[prefix + cp.Id.ToString("N")] = cp;
            }
        }

        private T Restore<T>(string prefix, byte[] id) where T : class
        {
            if (id == null || id.Length != 16) return null;
            lock (m_lock)
            {
                string key = prefix + new Guid(id).ToString("N");
                if (!m_continuationPoints.TryGetValue(key, out var cp)) return null;
                m_continuationPoints.Remove(key);
                return cp as T;
            }
        }

        public void SaveContinuationPoint(ContinuationPoint cp) => Save("B:", m_maxBrowseContinuationPoints, cp);
        public ContinuationPoint RestoreContinuationPoint(byte[] id) => Restore<ContinuationPoint>("B:", id);
        public void SaveHistoryContinuationPoint(HistoryContinuationPoint cp) => Save("H:", m_maxHistoryContinuationPoints, cp);
        public HistoryContinuationPoint RestoreHistoryContinuationPoint(byte[] id) => Restore<HistoryContinuationPoint>("H:", id);
        public void SaveQueryContinuationPoint(QueryContinuationPoint cp) => Save("Q:", m_maxQueryContinuationPoints, cp);
        public QueryContinuationPoint RestoreQueryContinuationPoint(byte[] id) => Restore<QueryContinuationPoint>("Q:", id);

        /// <summary>A node the client registered: the id it uses for it, and the browse handle the server found.</summary>
        public class RegisteredNode
        {
            public NodeId NodeId { get; set; }
            public NodeId RegisteredNodeId { get; set; }
            public BrowseHandle BrowseHandle { get; set; }
        }

        private readonly Dictionary<NodeId, RegisteredNode> m_registered = new Dictionary<NodeId, RegisteredNode>();
        public RegisteredNode RegisterNode(NodeId nodeId)
        {
            lock (m_lock)
            {
                if (!m_registered.TryGetValue(nodeId, out var entry)) m_registered[nodeId] = entry = new RegisteredNode { NodeId = nodeId, RegisteredNodeId = nodeId };
                return entry;
            }
        }
        public void UnregisterNode(NodeId nodeId) { lock (m_lock) m_registered.Remove(nodeId); }

        /// <summary>The diagnostic nodes of a session are readable by the session's own user only; no per-node permissions are kept here.</summary>
        public void SetDisgnosticNodesPermissions() { }

        /// <summary>The system clock jumped: the session's last contact is taken as now, so it does not time out for the jump.</summary>
        public void SystemClockChanged() { m_lastContact = DateTime.UtcNow; }

        public void Close() { lock (m_lock) { IsClosed = true; foreach (var r in m_requests) r.Cancel(); m_continuationPoints.Clear(); } }
        public void Dispose() { IsClosed = true; }
    }

    /// <summary>The diagnostics a session keeps of itself.</summary>
    public class SessionDiagnosticsInfo
    {
        public SessionDiagnosticsDataType SessionDiagnostics { get; set; }
        public SessionSecurityDiagnosticsDataType SessionSecurityDiagnostics { get; set; }
    }

    /// <summary>Base of the browse, history and query continuation points a session keeps.</summary>
    public class ContinuationPoint : IDisposable
    {
        public ContinuationPoint() { Id = Guid.NewGuid(); }
        public Guid Id { get; set; }
        public object UserData { get; set; }
        public BrowseHandle NodeToBrowse { get; set; }
        public ViewHandle ViewToBrowse { get; set; }
        public BrowseDescription Settings { get; set; }
        public QualifiedName TargetName { get; set; }
        public INodeManager NodeManager { get; set; }
        public uint MaxReferencesPerNode { get; set; }
        public List<ReferenceNode> UnprocessedReferences { get; set; }
        public int Stage { get; set; }

        public bool IsReferenceSelected(RequestContext context, NodeId referenceTypeId, bool isInverse) => BrowseHandle.IsReferenceSelected(context, referenceTypeId, isInverse, Settings);

        /// <summary>Where the results have reached MaxReferencesPerNode, a continuation point (of type T) to go on from; else null.</summary>
        public T CheckMaxReferences<T>(System.Collections.ICollection results) where T : ContinuationPoint, new()
        {
            if (MaxReferencesPerNode == 0 || results == null || results.Count < MaxReferencesPerNode) return null;
            return new T
            {
                NodeToBrowse = NodeToBrowse, ViewToBrowse = ViewToBrowse, Settings = Settings, TargetName = TargetName, NodeManager = NodeManager,
                MaxReferencesPerNode = MaxReferencesPerNode, UnprocessedReferences = UnprocessedReferences, Stage = Stage, UserData = UserData
            };
        }

        public virtual void Dispose() { UnprocessedReferences = null; }
    }
}
