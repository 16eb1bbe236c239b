// Stand-in for the OPC UA SDK server's RequestContext: the session, identity, locales, channel
// and deadline of one service call, and its cancellation, as the node managers see them.
using System;
using System.Collections.Generic;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Holds the per-call state a node manager reads: server, session, identity, locales and
    /// channel, plus header values, with the security, table and role members derived from these.
    /// The session and header constructors chain to the server-context constructor for its
    /// defaults, then clear IsDefaultServerContext and apply the header. Cancel sets the status
    /// before it signals the token, and EvaluateAccessRestriction grants everything to a server
    /// context.
    /// </summary>
    public class RequestContext : IMapperContext
    {
        private readonly CancellationTokenSource m_cancellation = new CancellationTokenSource();

        /// <summary>A context of the server itself (no session), as used for internal calls.</summary>
        public RequestContext(ServerManager server, string[] preferredLocales, UserIdentity userIdentity, ServiceType requestType, SecureChannelContext channelContext)
        {
            Server = server;
            PreferredLocales = preferredLocales ?? new string[0];
            UserIdentity = userIdentity ?? new UserIdentity();
            RequestType = requestType;
            ChannelContext = channelContext;
            IsDefaultServerContext = true;
            OperationDeadline = int.MaxValue;
        }

        /// <summary>A context for a request that has no session yet (CreateSession).</summary>
        public RequestContext(ServerManager server, RequestHeader requestHeader, ServiceType requestType, SecureChannelContext channelContext)
            : this(server, new string[0], new UserIdentity(), requestType, channelContext)
        {
            IsDefaultServerContext = false;
            SetHeader(requestHeader);
        }

        /// <summary>A context for a request of a session.</summary>
        public RequestContext(Session session, RequestHeader requestHeader, ServiceType requestType, SecureChannelContext channelContext)
            : this(session?.Server, session?.PreferredLocales, session?.Identity, requestType, channelContext)
        {
            IsDefaultServerContext = false;
            Session = session;
            SetHeader(requestHeader);
        }

        private void SetHeader(RequestHeader requestHeader)
        {
            if (requestHeader == null) return;
            ClientHandle = requestHeader.RequestHandle;
            DiagnosticsMasks = (DiagnosticsMasks)requestHeader.ReturnDiagnostics;
            AuditEntryId = requestHeader.AuditEntryId;
            OperationDeadline = requestHeader.TimeoutHint > 0 ? unchecked((int)Utils.GetTickCount() + (int)requestHeader.TimeoutHint) : int.MaxValue;
        }

        public ServerManager Server { get; private set; }
        public Session Session { get; private set; }
        public NodeId SessionId => Session?.Id ?? NodeId.Null;
        public UserIdentity UserIdentity { get; set; }
        public string[] PreferredLocales { get; set; }
        public ServiceType RequestType { get; private set; }
        public SecureChannelContext ChannelContext { get; private set; }
        public MessageSecurityMode SecurityMode => ChannelContext?.SecurityMode ?? MessageSecurityMode.None;
        public string SecurityPolicyUri => ChannelContext?.SecurityPolicyUri ?? SecurityPolicyUris.None;
        public bool IsDefaultServerContext { get; private set; }
        public uint ClientHandle { get; private set; }
        public string AuditEntryId { get; private set; }
        public DiagnosticsMasks DiagnosticsMasks { get; set; }
        public StringTable DiagnosticsStrings { get; } = new StringTable();
        public int OperationDeadline { get; set; }
        public StatusCode OperationStatus { get; set; }
        public CancellationToken CancellationToken => m_cancellation.Token;
        public IEndpointIncomingRequest Incoming { get; set; }
        public NamespaceTable NamespaceUris => Server?.NamespaceUris;
        public StringTable ServerUris => Server?.ServerUris;
        public ITypeTable TypeTable => Server?.TypeManager;
        public ISecurityProvider SecurityProvider => Server?.Application?.SecurityProvider;
        public uint[] RoleIds => UserIdentity?.RoleIds ?? new uint[0];
        public List<uint> ScopeIds => UserIdentity?.ScopeIds ?? new List<uint>();
        public SynchronizationContext SynchronizationContext { get; set; }

        public void Cancel()
        {
            OperationStatus = StatusCodes.BadRequestCancelledByClient;
            m_cancellation.Cancel();
        }

        /// <summary>Runs the callback on the context's synchronization context, else on the thread pool.</summary>
        public void Post(SendOrPostCallback callback, object state)
        {
            var sync = SynchronizationContext ?? Server?.SynchronizationContext;
            if (sync != null) sync.Post(callback, state);
            else ThreadPool.QueueUserWorkItem(s => callback(s), state);
        }

        /// <summary>True where the channel meets the node's access restrictions.</summary>
        public bool EvaluateAccessRestriction(AccessRestrictionType restrictions)
        {
            if (IsDefaultServerContext) return true;
            if ((restrictions & AccessRestrictionType.SigningRequired) != 0 && SecurityMode < MessageSecurityMode.Sign) return false;
            if ((restrictions & AccessRestrictionType.EncryptionRequired) != 0 && SecurityMode < MessageSecurityMode.SignAndEncrypt) return false;
            if ((restrictions & AccessRestrictionType.SessionRequired) != 0 && Session == null) return false;
            return true;
        }
    }
}
