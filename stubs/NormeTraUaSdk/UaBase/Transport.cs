// Stand-in for the OPC UA SDK base's transport: SessionClient and DiscoveryClient (the Begin/End
// service calls on a secure channel), ClientBase's response checks and the connection groups.
// There is no network OPC UA stack here: a channel reaches a server that runs in this process
// and registered its endpoint URL with LoopbackTransport (ILoopbackServer); any other URL fails
// with BadCommunicationError, as an unreachable server does. Events reach a client's event items
// through a callback the server calls (the server's subscriptions and Publish stay on its side).
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;

namespace NormeTra.UaBase
{
    /// <summary>What a server in this process answers to a client channel. Every call but
    /// GetEndpoints/CreateSession carries the session's authentication token.</summary>
    public interface ILoopbackServer
    {
        /// <summary>
        /// Each SessionClient Begin call queues its work on the thread pool through
        /// ServiceAsyncResult. On success that work stores the server's results in Outputs along
        /// with a Good response header; on failure it faults with the exception thrown. The
        /// matching End call waits and casts Outputs back by position, so each Begin lambda and its
        /// End must agree on that order. SessionClient finds its ILoopbackServer at creation, and
        /// each call goes through Server. Server fails with BadSecureChannelClosed once the client
        /// is disposed or a different server holds the URL, and with BadCommunicationError once
        /// none does. LoopbackTransport keys servers by scheme, host and port, so paths are ignored
        /// and loopback host names count as localhost. DiscoveryClient looks its server up again on
        /// every call.
        /// </summary>
        ApplicationDescription Description { get; }
        EndpointDescriptionCollection GetEndpoints(string endpointUrl);
        NodeId CreateSession(ApplicationDescription client, string endpointUrl, string sessionName, byte[] clientNonce, double requestedTimeout,
            out NodeId authenticationToken, out double revisedTimeout, out byte[] serverNonce);
        byte[] ActivateSession(NodeId authenticationToken, ExtensionObject userIdentityToken);
        void CloseSession(NodeId authenticationToken, bool deleteSubscriptions);
        DataValueCollection Read(NodeId authenticationToken, double maxAge, TimestampsToReturn timestampsToReturn, ReadValueIdCollection nodesToRead);
        StatusCodeCollection Write(NodeId authenticationToken, WriteValueCollection nodesToWrite);
        BrowseResultCollection Browse(NodeId authenticationToken, ViewDescription view, uint maxReferencesPerNode, BrowseDescriptionCollection nodesToBrowse);
        BrowseResultCollection BrowseNext(NodeId authenticationToken, bool releaseContinuationPoints, ByteStringCollection continuationPoints);
        BrowsePathResultCollection TranslateBrowsePaths(NodeId authenticationToken, BrowsePathCollection browsePaths);
        CallMethodResultCollection Call(NodeId authenticationToken, CallMethodRequestCollection methodsToCall);

        /// <summary>Starts an event monitored item on the notifier: the server hands the fields the filter selects of
        /// each event reported there to onEvent, until the item (the id returned) is deleted or the session closes.</summary>
        uint CreateEventMonitoredItem(NodeId authenticationToken, NodeId notifierId, EventFilter filter, Action<VariantCollection> onEvent);
        void DeleteEventMonitoredItem(NodeId authenticationToken, uint monitoredItemId);
    }

    /// <summary>The endpoint URLs of the servers running in this process.</summary>
    public static class LoopbackTransport
    {
        private static readonly ConcurrentDictionary<string, ILoopbackServer> s_servers = new ConcurrentDictionary<string, ILoopbackServer>();

        /// <summary>"opc.tcp://localhost:4840/path" and "opc.tcp://127.0.0.1:4840" name the same server (scheme, port, loopback host).</summary>
        public static string Key(string url)
        {
            if (!Uri.TryCreate(url, UriKind.Absolute, out var uri)) return url ?? "";
            string host = uri.Host.ToLowerInvariant();
            if (host == "localhost" || host == "127.0.0.1" || host == "[::1]" || host == Environment.MachineName.ToLowerInvariant()) host = "localhost";
            return uri.Scheme + "://" + host + ":" + uri.Port;
        }

        public static void Register(string endpointUrl, ILoopbackServer server) => s_servers[Key(endpointUrl)] = server;
        public static void Unregister(string endpointUrl) => s_servers.TryRemove(Key(endpointUrl), out _);

        public static ILoopbackServer Find(string url)
        {
            if (url != null && s_servers.TryGetValue(Key(url), out var server)) return server;
            throw new StatusException(StatusCodes.BadCommunicationError, "No OPC UA server answers at {0}.", url);
        }
    }

    /// <summary>A set of channels that share reverse connections.</summary>
    public class ConnectionGroup
    {
        public void Clear() { }
    }

    public static class ReverseConnectManager
    {
        private static readonly ConcurrentDictionary<string, ConnectionGroup> s_groups = new ConcurrentDictionary<string, ConnectionGroup>();
        public static ConnectionGroup GetConnectionGroup(string clientListeningUrl) => s_groups.GetOrAdd(clientListeningUrl ?? "", _ => new ConnectionGroup());
    }

    /// <summary>Runs one service call on the thread pool and hands its outcome to End*.</summary>
    internal sealed class ServiceAsyncResult : AsyncResultBase
    {
        public ServiceAsyncResult(AsyncCallback callback, object state, int timeout) : base(callback, state, timeout) { }
        public object[] Outputs;
        public ResponseHeader Response;

        public static IAsyncResult Start(RequestHeader header, AsyncCallback callback, object state, Func<object[]> work)
        {
            var ar = new ServiceAsyncResult(callback, state, header != null ? (int)header.TimeoutHint : 0);
            ThreadPool.QueueUserWorkItem(_ =>
            {
                try
                {
                    ar.Outputs = work();
                    ar.Response = new ResponseHeader { RequestHandle = header?.RequestHandle ?? 0, ServiceResult = StatusCodes.Good };
                    ar.OperationCompleted();
                }
                catch (Exception e) { ar.Fault(e); }
            });
            return ar;
        }

        public static ServiceAsyncResult End(IAsyncResult result)
        {
            WaitForComplete(result);
            return (ServiceAsyncResult)result;
        }
    }

    public class ClientBase : IDisposable
    {
        protected ILoopbackServer m_server;
        public EndpointDescription Endpoint { get; protected set; }
        public EndpointConfiguration EndpointConfiguration { get; protected set; }
        public bool Disposed { get; private set; }

        /// <summary>The server of the channel; the channel breaks when that server left its URL (stopped or replaced).</summary>
        protected ILoopbackServer Server
        {
            get
            {
                if (Disposed) throw new StatusException(StatusCodes.BadSecureChannelClosed, "The channel is closed.");
                if (!ReferenceEquals(LoopbackTransport.Find(Endpoint?.EndpointUrl), m_server))
                    throw new StatusException(StatusCodes.BadSecureChannelClosed, "The server at {0} was restarted.", Endpoint?.EndpointUrl);
                return m_server;
            }
        }

        /// <summary>Throws when the server returned another number of results than operations requested.</summary>
        public static void ValidateResponse(IList response, IList request)
        {
            if (response == null || request == null || response.Count != request.Count)
                throw new StatusException(StatusCodes.BadUnexpectedError, "The server returned {0} results for {1} operations.", response?.Count ?? -1, request?.Count ?? -1);
        }

        /// <summary>Diagnostics may be absent; if present there is one an operation.</summary>
        public static void ValidateDiagnosticInfos(IList response, IList request)
        {
            if (response == null || response.Count == 0) return;
            if (request == null || response.Count != request.Count)
                throw new StatusException(StatusCodes.BadUnexpectedError, "The server returned {0} diagnostics for {1} operations.", response.Count, request?.Count ?? -1);
        }

        public virtual void Dispose() { Disposed = true; }
    }

    public class DiscoveryClient : ClientBase
    {
        private readonly Uri m_url;
        private DiscoveryClient(Uri url, EndpointConfiguration configuration) { m_url = url; EndpointConfiguration = configuration ?? new EndpointConfiguration(); }

        public static DiscoveryClient Create(ApplicationInstanceBase application, EndpointConfiguration configuration, Uri discoveryUrl, string transportProfileUri, object threadPool, ConnectionGroup connectionGroup, int timeout)
            => new DiscoveryClient(discoveryUrl, configuration ?? application?.DefaultEndpointConfiguration);

        public static DiscoveryClient Create(ApplicationInstanceBase application, EndpointConfiguration configuration, Uri discoveryUrl, string transportProfileUri, object threadPool)
            => new DiscoveryClient(discoveryUrl, configuration ?? application?.DefaultEndpointConfiguration);

        /// <summary>
        /// The locale ids and profile URIs are ignored in this stub, so the endpoints are not
        /// filtered by transport profile as the OPC UA GetEndpoints service filters them.
        /// </summary>
        public ResponseHeader GetEndpoints(RequestHeader requestHeader, string endpointUrl, StringCollection localeIds, StringCollection profileUris, out EndpointDescriptionCollection endpoints)
        {
            endpoints = GetEndpoints(endpointUrl);
            return new ResponseHeader { RequestHandle = requestHeader?.RequestHandle ?? 0 };
        }

        public IAsyncResult BeginGetEndpoints(RequestHeader requestHeader, string endpointUrl, StringCollection localeIds, StringCollection profileUris, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => new object[] { LoopbackTransport.Find(m_url?.ToString() ?? endpointUrl).GetEndpoints(endpointUrl) });

        public ResponseHeader EndGetEndpoints(IAsyncResult result, out EndpointDescriptionCollection endpoints)
        {
            var ar = ServiceAsyncResult.End(result);
            endpoints = (EndpointDescriptionCollection)ar.Outputs[0];
            return ar.Response;
        }

        /// <summary>The servers that answer at the URL (one here: the registered server).</summary>
        public ApplicationDescriptionCollection FindServers(string endpointUrl)
        {
            var server = LoopbackTransport.Find(m_url?.ToString() ?? endpointUrl);
            return new ApplicationDescriptionCollection { server.Description };
        }

        public EndpointDescriptionCollection GetEndpoints(string endpointUrl) => LoopbackTransport.Find(m_url?.ToString() ?? endpointUrl).GetEndpoints(endpointUrl);
    }

    public class SessionClient : ClientBase
    {
        private SessionClient(ILoopbackServer server, EndpointDescription endpoint, EndpointConfiguration configuration)
        {
            m_server = server; Endpoint = endpoint; EndpointConfiguration = configuration ?? new EndpointConfiguration();
        }

        public static SessionClient Create(ApplicationInstanceBase application, EndpointDescription endpoint, EndpointConfiguration configuration, object threadPool, ConnectionGroup connectionGroup, int timeout)
            => new SessionClient(LoopbackTransport.Find(endpoint?.EndpointUrl), endpoint, configuration);

        public IAsyncResult BeginCreateSession(RequestHeader requestHeader, ApplicationDescription clientDescription, string serverUri, string endpointUrl, string sessionName,
            byte[] clientNonce, byte[] clientCertificate, double requestedSessionTimeout, uint maxResponseMessageSize, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () =>
            {
                var id = Server.CreateSession(clientDescription, endpointUrl, sessionName, clientNonce, requestedSessionTimeout, out var token, out var revised, out var nonce);
                return new object[] { id, token, revised, nonce, Server.GetEndpoints(endpointUrl) };
            });

        public ResponseHeader EndCreateSession(IAsyncResult result, out NodeId sessionId, out NodeId authenticationToken, out double revisedSessionTimeout,
            out byte[] serverNonce, out byte[] serverCertificate, out EndpointDescriptionCollection serverEndpoints, out SignatureData serverSignature)
        {
            var ar = ServiceAsyncResult.End(result);
            sessionId = (NodeId)ar.Outputs[0]; authenticationToken = (NodeId)ar.Outputs[1]; revisedSessionTimeout = (double)ar.Outputs[2];
            serverNonce = (byte[])ar.Outputs[3]; serverEndpoints = (EndpointDescriptionCollection)ar.Outputs[4];
            // In this stub the certificate comes from the endpoint description and the signature
            // is empty. In OPC UA the server signs the client's certificate and nonce with its own
            // key.
            serverCertificate = Endpoint?.ServerCertificate; serverSignature = new SignatureData();
            return ar.Response;
        }

        /// <summary>
        /// The client and user-token signatures, the locale ids and the software certificates never
        /// reach the server in this stub. In OPC UA a server checks those signatures on a signed or
        /// encrypted channel.
        /// </summary>
        public IAsyncResult BeginActivateSession(RequestHeader requestHeader, SignatureData clientSignature, SignedSoftwareCertificateCollection clientSoftwareCertificates,
            StringCollection localeIds, ExtensionObject userIdentityToken, SignatureData userTokenSignature, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => new object[] { Server.ActivateSession(requestHeader.AuthenticationToken, userIdentityToken) });

        public ResponseHeader EndActivateSession(IAsyncResult result, out byte[] serverNonce, out StatusCodeCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            var ar = ServiceAsyncResult.End(result);
            serverNonce = (byte[])ar.Outputs[0]; results = new StatusCodeCollection(); diagnosticInfos = new DiagnosticInfoCollection();
            return ar.Response;
        }

        public IAsyncResult BeginCloseSession(RequestHeader requestHeader, bool deleteSubscriptions, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => { Server.CloseSession(requestHeader.AuthenticationToken, deleteSubscriptions); return new object[0]; });

        public ResponseHeader EndCloseSession(IAsyncResult result) => ServiceAsyncResult.End(result).Response;

        public IAsyncResult BeginRead(RequestHeader requestHeader, double maxAge, TimestampsToReturn timestampsToReturn, ReadValueIdCollection nodesToRead, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => new object[] { Server.Read(requestHeader.AuthenticationToken, maxAge, timestampsToReturn, nodesToRead) });

        public ResponseHeader EndRead(IAsyncResult result, out DataValueCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            var ar = ServiceAsyncResult.End(result);
            // No diagnostics are ever returned here, nor from the other End calls, which return an
            // empty collection or, for the Query calls, null. An OPC UA server returns diagnostics
            // when the request header asks for them.
            results = (DataValueCollection)ar.Outputs[0]; diagnosticInfos = new DiagnosticInfoCollection();
            return ar.Response;
        }

        public IAsyncResult BeginWrite(RequestHeader requestHeader, WriteValueCollection nodesToWrite, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => new object[] { Server.Write(requestHeader.AuthenticationToken, nodesToWrite) });

        public ResponseHeader EndWrite(IAsyncResult result, out StatusCodeCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            var ar = ServiceAsyncResult.End(result);
            results = (StatusCodeCollection)ar.Outputs[0]; diagnosticInfos = new DiagnosticInfoCollection();
            return ar.Response;
        }

        public IAsyncResult BeginBrowse(RequestHeader requestHeader, ViewDescription view, uint requestedMaxReferencesPerNode, BrowseDescriptionCollection nodesToBrowse, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => new object[] { Server.Browse(requestHeader.AuthenticationToken, view, requestedMaxReferencesPerNode, nodesToBrowse) });

        public ResponseHeader EndBrowse(IAsyncResult result, out BrowseResultCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            var ar = ServiceAsyncResult.End(result);
            results = (BrowseResultCollection)ar.Outputs[0]; diagnosticInfos = new DiagnosticInfoCollection();
            return ar.Response;
        }

        public IAsyncResult BeginBrowseNext(RequestHeader requestHeader, bool releaseContinuationPoints, ByteStringCollection continuationPoints, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => new object[] { Server.BrowseNext(requestHeader.AuthenticationToken, releaseContinuationPoints, continuationPoints) });

        public ResponseHeader EndBrowseNext(IAsyncResult result, out BrowseResultCollection results, out DiagnosticInfoCollection diagnosticInfos) => EndBrowse(result, out results, out diagnosticInfos);

        public IAsyncResult BeginTranslateBrowsePathsToNodeIds(RequestHeader requestHeader, BrowsePathCollection browsePaths, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => new object[] { Server.TranslateBrowsePaths(requestHeader.AuthenticationToken, browsePaths) });

        public ResponseHeader EndTranslateBrowsePathsToNodeIds(IAsyncResult result, out BrowsePathResultCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            var ar = ServiceAsyncResult.End(result);
            results = (BrowsePathResultCollection)ar.Outputs[0]; diagnosticInfos = new DiagnosticInfoCollection();
            return ar.Response;
        }

        public IAsyncResult BeginCall(RequestHeader requestHeader, CallMethodRequestCollection methodsToCall, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => new object[] { Server.Call(requestHeader.AuthenticationToken, methodsToCall) });

        public ResponseHeader EndCall(IAsyncResult result, out CallMethodResultCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            var ar = ServiceAsyncResult.End(result);
            results = (CallMethodResultCollection)ar.Outputs[0]; diagnosticInfos = new DiagnosticInfoCollection();
            return ar.Response;
        }

        public uint CreateEventMonitoredItem(RequestHeader requestHeader, NodeId notifierId, EventFilter filter, Action<VariantCollection> onEvent)
            => Server.CreateEventMonitoredItem(requestHeader.AuthenticationToken, notifierId, filter, onEvent);

        public void DeleteEventMonitoredItem(RequestHeader requestHeader, uint monitoredItemId) => Server.DeleteEventMonitoredItem(requestHeader.AuthenticationToken, monitoredItemId);

        /// <summary>The Query service set; the loopback servers offer none.</summary>
        public IAsyncResult BeginQueryFirst(RequestHeader requestHeader, ViewDescription view, NodeTypeDescriptionCollection nodeTypes, ContentFilter filter, uint maxDataSetsToReturn, uint maxReferencesToReturn, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => throw new StatusException(StatusCodes.BadServiceUnsupported));

        public ResponseHeader EndQueryFirst(IAsyncResult result, out QueryDataSetCollection queryDataSets, out byte[] continuationPoint, out ParsingResultCollection parsingResults, out DiagnosticInfoCollection diagnosticInfos, out ContentFilterResult filterResult)
        {
            var ar = ServiceAsyncResult.End(result);
            queryDataSets = null; continuationPoint = null; parsingResults = null; diagnosticInfos = null; filterResult = null;
            return ar.Response;
        }

        public IAsyncResult BeginQueryNext(RequestHeader requestHeader, bool releaseContinuationPoint, byte[] continuationPoint, AsyncCallback callback, object state)
            => ServiceAsyncResult.Start(requestHeader, callback, state, () => throw new StatusException(StatusCodes.BadServiceUnsupported));

        public ResponseHeader EndQueryNext(IAsyncResult result, out QueryDataSetCollection queryDataSets, out byte[] revisedContinuationPoint)
        {
            var ar = ServiceAsyncResult.End(result);
            queryDataSets = null; revisedContinuationPoint = null;
            return ar.Response;
        }
    }
}
