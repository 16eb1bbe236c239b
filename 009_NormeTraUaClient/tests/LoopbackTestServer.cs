/*
 * Runs an in-process test server that registers itself with LoopbackTransport under its URL when
 * constructed, so a client connecting to that URL calls these methods directly. CreateSession
 * hands out authentication tokens, ActivateSession accepts only those tokens and records the
 * identity it received, and Read serves the namespace array plus whatever the test put in Values.
 * CloseSession does nothing, and the remaining services throw NotSupportedException.
 */
using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaClient.Tests
{
    /// <summary>A server in this process with a few variables, reached through the loopback transport.</summary>
    internal sealed class LoopbackTestServer : ILoopbackServer
    {
        private readonly string m_url;
        /// <summary>
        /// Values that Read returns, keyed by NodeId; a node missing here reads as
        /// BadNodeIdUnknown.
        /// </summary>
        public readonly Dictionary<NodeId, DataValue> Values = new Dictionary<NodeId, DataValue>();
        /// <summary>
        /// NodeIds of each Read item other than the namespace array, in request order; writes lock
        /// the list itself.
        /// </summary>
        public readonly List<NodeId> ReadRequests = new List<NodeId>();

        /// <summary>
        /// Because registration happens here, unregistering a URL and constructing a new server at
        /// it acts as a server restart.
        /// </summary>
        public LoopbackTestServer(string url) { m_url = url; LoopbackTransport.Register(url, this); }

        public ApplicationDescription Description { get; } = new ApplicationDescription { ApplicationUri = "urn:test:server", ApplicationName = "Test Server", ApplicationType = ApplicationType.Server };

        /// <summary>
        /// The requested URL is ignored: the single endpoint carries the registered URL, no
        /// security, and accepts anonymous or user-name tokens, the latter also under security
        /// policy None.
        /// </summary>
        public EndpointDescriptionCollection GetEndpoints(string endpointUrl) => new EndpointDescriptionCollection
        {
            new EndpointDescription { EndpointUrl = m_url, Server = Description, SecurityMode = MessageSecurityMode.None, SecurityPolicyUri = SecurityPolicyUris.None,
                UserIdentityTokens = new UserTokenPolicyCollection { new UserTokenPolicy(UserTokenType.Anonymous),
                    new UserTokenPolicy(UserTokenType.UserName) { SecurityPolicyUri = SecurityPolicyUris.None } } }
        };

        public NodeId CreateSession(ApplicationDescription client, string endpointUrl, string sessionName, byte[] clientNonce, double requestedTimeout, out NodeId authenticationToken, out double revisedTimeout, out byte[] serverNonce)
        {
            // The token is a fresh Guid in namespace 0, the timeout is granted as requested, and
            // the nonce is 32 zero bytes.
            authenticationToken = new NodeId(Guid.NewGuid(), 0); revisedTimeout = requestedTimeout; serverNonce = new byte[32];
            // A new server instance starts with an empty set, so tokens issued before a restart
            // are rejected.
            lock (m_tokens) m_tokens.Add(authenticationToken);
            // The session id is a separate Guid in namespace 1, distinct from the token.
            return new NodeId(Guid.NewGuid(), 1);
        }

        /// <summary>
        /// Stays null until an activation passes the token check.
        /// </summary>
        public UserIdentityToken LastIdentity;
        private readonly HashSet<NodeId> m_tokens = new HashSet<NodeId>();

        public byte[] ActivateSession(NodeId authenticationToken, ExtensionObject userIdentityToken)
        {
            // An unknown token fails before LastIdentity is touched.
            lock (m_tokens) if (!m_tokens.Contains(authenticationToken)) throw new StatusException(StatusCodes.BadSessionIdInvalid);
            // Null when the body is not a UserIdentityToken.
            LastIdentity = userIdentityToken.Body as UserIdentityToken;
            return new byte[32];
        }
        public void CloseSession(NodeId authenticationToken, bool deleteSubscriptions) { }

        public DataValueCollection Read(NodeId authenticationToken, double maxAge, TimestampsToReturn timestampsToReturn, ReadValueIdCollection nodesToRead)
        {
            var results = new DataValueCollection();
            foreach (var item in nodesToRead)
            {
                // Index 0 is the standard namespace and index 1 "urn:test:plant", which lets the
                // client map namespace 1; this item is not logged.
                if (item.NodeId == VariableIds.Server_NamespaceArray) { results.Add(new DataValue(new Variant(new[] { Namespaces.OpcUa, "urn:test:plant" }))); continue; }
                lock (ReadRequests) ReadRequests.Add(item.NodeId);
                // AttributeId is not checked; results keep the order of nodesToRead.
                results.Add(Values.TryGetValue(item.NodeId, out var value) ? value : new DataValue(new StatusCode(StatusCodes.BadNodeIdUnknown)));
            }
            return results;
        }

        public StatusCodeCollection Write(NodeId authenticationToken, WriteValueCollection nodesToWrite) => throw new NotSupportedException();
        public BrowseResultCollection Browse(NodeId authenticationToken, ViewDescription view, uint maxReferencesPerNode, BrowseDescriptionCollection nodesToBrowse) => throw new NotSupportedException();
        public BrowseResultCollection BrowseNext(NodeId authenticationToken, bool releaseContinuationPoints, ByteStringCollection continuationPoints) => throw new NotSupportedException();
        public BrowsePathResultCollection TranslateBrowsePaths(NodeId authenticationToken, BrowsePathCollection browsePaths) => throw new NotSupportedException();
        public CallMethodResultCollection Call(NodeId authenticationToken, CallMethodRequestCollection methodsToCall) => throw new NotSupportedException();
        public uint CreateEventMonitoredItem(NodeId authenticationToken, NodeId notifierId, EventFilter filter, Action<VariantCollection> onEvent) => throw new NotSupportedException();
        public void DeleteEventMonitoredItem(NodeId authenticationToken, uint monitoredItemId) => throw new NotSupportedException();
    }
}
