// Stand-in for the OPC UA SDK base's SessionServerBase (the server side of the stack that
// ServerManager derives from) and the incoming request it dispatches. There is no network
// listener: Start registers the server's endpoint URLs with LoopbackTransport, and each call of a
// client channel in this process becomes an IEndpointIncomingRequest handed to DispatchRequest,
// as the stack would hand a request read from a socket; the caller waits for its response. A
// client's event item becomes a subscription of its session with one event monitored item, and
// the server sends itself that session's Publish requests, handing each event to the client.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaServer;

namespace NormeTra.UaBase
{
    /// <summary>A request received on an endpoint, answered through OperationCompleted.</summary>
    public interface IEndpointIncomingRequest
    {
        IServiceRequest Request { get; }
        IServiceResponse Response { get; set; }
        SecureChannelContext SecureChannelContext { get; }
        object Calldata { get; set; }
        void OperationCompleted(IServiceResponse response, StatusCode error);
        void CallSynchronously();
    }

    internal sealed class LoopbackIncomingRequest : IEndpointIncomingRequest
    {
        private readonly ManualResetEventSlim m_done = new ManualResetEventSlim();
        private readonly Func<IServiceRequest, IServiceResponse> m_synchronous;
        private readonly Action<IServiceResponse> m_completed;
        public LoopbackIncomingRequest(IServiceRequest request, SecureChannelContext channel, Func<IServiceRequest, IServiceResponse> synchronous, Action<IServiceResponse> completed = null)
        {
            Request = request; SecureChannelContext = channel; m_synchronous = synchronous; m_completed = completed;
        }
        public IServiceRequest Request { get; }
        public IServiceResponse Response { get; set; }
        public SecureChannelContext SecureChannelContext { get; }
        public object Calldata { get; set; }
        public StatusCode Error { get; private set; }
        public void OperationCompleted(IServiceResponse response, StatusCode error) { Response = response; Error = error; Done(); }
        public void CallSynchronously()
        {
            if (Response == null)
            {
                try { Response = m_synchronous(Request); }
                catch (StatusException e) { Error = e.StatusCode; }
            }
            if (Response == null && Error == StatusCodes.Good) Error = StatusCodes.BadServiceUnsupported;
            Done();
        }

        private void Done() { m_done.Set(); m_completed?.Invoke(Response); }

        /// <summary>Waits for the response; a fault or a bad status becomes a StatusException.</summary>
        public T Wait<T>(int timeout) where T : class, IServiceResponse
        {
            if (!m_done.Wait(timeout > 0 ? timeout : Timeout.Infinite)) throw new StatusException(StatusCodes.BadTimeout);
            if (Response is ServiceFault fault) throw new StatusException(fault.ResponseHeader.ServiceResult);
            if (Response is T typed)
            {
                if (StatusCode.IsBad(typed.ResponseHeader.ServiceResult)) throw new StatusException(typed.ResponseHeader.ServiceResult);
                return typed;
            }
            throw new StatusException(StatusCode.IsBad(Error) ? Error : StatusCodes.BadUnexpectedError);
        }
    }

    public abstract class SessionServerBase : ISessionServer, ILoopbackServer, IDisposable
    {
        public ApplicationInstanceBase Application { get => m_application; private set => m_application = value; }
        protected ApplicationInstanceBase m_application;
        protected List<ITransportListener> m_listeners = new List<ITransportListener>();
        public IList<ITransportListener> TransportListeners => m_listeners;

        /// <summary>The stack's thread pool (requests run on the .NET thread pool here).</summary>
        protected object ThreadPool => null;

        /// <summary>Opens a listener at each base address of the application: the server registers its URLs with LoopbackTransport.</summary>
        protected void CreateListener(ApplicationInstanceBase application)
        {
            foreach (var url in (application?.Endpoints ?? new EndpointDescriptionCollection()).Select(e => e.EndpointUrl).Distinct())
                m_listeners.Add(new LoopbackListener(url, this));
        }

        /// <summary>Sends the response of the request from the thread pool.</summary>
        protected void ScheduleIncomingRequest(IEndpointIncomingRequest incoming)
            => System.Threading.ThreadPool.QueueUserWorkItem(_ => incoming.OperationCompleted(incoming.Response, StatusCodes.Good));

        protected ResponseHeader CreateResponse(RequestHeader requestHeader, StatusCode serviceResult)
            => new ResponseHeader { Timestamp = DateTime.UtcNow, RequestHandle = requestHeader?.RequestHandle ?? 0, ServiceResult = serviceResult };

        /// <summary>The namespace and server tables and the encoding limits of the server's messages.</summary>
        public MessageContext MessageContext => m_messageContext;
        protected MessageContext m_messageContext = new MessageContext();
        public StringTable ServerUris => MessageContext.ServerUris;
        public SynchronizationContext SynchronizationContext { get; set; }

        public ISecurityProvider SecurityProvider => Application?.SecurityProvider;

        /// <summary>The application description a discovery answer carries for the URL (its discovery URL is the URL asked at).</summary>
        protected ApplicationDescription GetApplicationDescription(Uri url, ApplicationDescription server, LocalizedText applicationName) => GetApplicationDescription(url?.ToString(), server, applicationName);
        protected EndpointDescriptionCollection GetEndpointDescriptions(Uri url, IList<string> profileUris) => GetEndpointDescriptions(url?.ToString(), profileUris);

        protected ApplicationDescription GetApplicationDescription(string url, ApplicationDescription server, LocalizedText applicationName)
        {
            var description = (ApplicationDescription)(server ?? new ApplicationDescription()).Clone();
            if (applicationName != null) description.ApplicationName = applicationName;
            description.DiscoveryUrls = new StringCollection(new[] { url });
            return description;
        }

        /// <summary>The endpoints of the application at the URL (all where no base address matches).</summary>
        protected EndpointDescriptionCollection GetEndpointDescriptions(string url, IList<string> profileUris)
        {
            var all = Application?.Endpoints ?? new EndpointDescriptionCollection();
            var key = LoopbackTransport.Key(url);
            var matching = all.Where(e => LoopbackTransport.Key(e.EndpointUrl) == key).ToList();
            var result = new EndpointDescriptionCollection();
            foreach (var e in matching.Count > 0 ? matching : all.ToList())
                if (profileUris == null || profileUris.Count == 0 || profileUris.Contains(e.TransportProfileUri)) result.Add(e);
            return result;
        }

        /// <summary>Rejects a request without a header.</summary>
        protected void ValidateRequest(RequestHeader requestHeader)
        {
            if (requestHeader == null) throw new StatusException(StatusCodes.BadRequestHeaderInvalid);
        }

        /// <summary>Runs the job on the thread pool with the data; a job that throws is traced.</summary>
        public void RunInThreadPool(Action<object, StatusCode> job, object data)
        {
            System.Threading.ThreadPool.QueueUserWorkItem(_ =>
            {
                try { job(data, StatusCodes.Good); }
                catch (Exception e) { TraceBase<TraceStackModuleInfo>.Error(e, "Unexpected error in a dispatched request."); }
            });
        }

        /// <summary>Starts the server on the application and opens its listeners.</summary>
        public virtual void Start(ApplicationInstanceBase application)
        {
            Application = application;
            OnServerStarting(application);
            CreateListener(application);
        }

        public virtual void Stop()
        {
            foreach (var listener in m_listeners) listener.Close();
            m_listeners.Clear();
            OnServerStopping();
            Application = null;
        }

        // The in-process transport: each call of a client channel becomes the request a network
        // channel would carry, dispatched as such and answered through OperationCompleted.

        private SecureChannelContext Channel(string endpointUrl)
        {
            var endpoint = GetEndpointDescriptions(endpointUrl, null).FirstOrDefault(e => e.SecurityMode == MessageSecurityMode.None)
                ?? GetEndpointDescriptions(endpointUrl, null).FirstOrDefault();
            return new SecureChannelContext("loopback", endpoint, RequestEncoding.Binary);
        }

        private TResponse Call<TResponse>(IServiceRequest request, NodeId authenticationToken) where TResponse : class, IServiceResponse
        {
            request.RequestHeader.AuthenticationToken = authenticationToken;
            request.RequestHeader.Timestamp = DateTime.UtcNow;
            var incoming = new LoopbackIncomingRequest(request, Channel(null), r => throw new StatusException(StatusCodes.BadServiceUnsupported));
            DispatchRequest(incoming);
            return incoming.Wait<TResponse>((int)(request.RequestHeader.TimeoutHint == 0 ? 120000 : request.RequestHeader.TimeoutHint));
        }

        ApplicationDescription ILoopbackServer.Description => Application?.Endpoints?.FirstOrDefault()?.Server ?? new ApplicationDescription { ApplicationUri = Application?.ApplicationUri, ApplicationName = new LocalizedText(Application?.ApplicationName), ApplicationType = ApplicationType.Server };

        EndpointDescriptionCollection ILoopbackServer.GetEndpoints(string endpointUrl) => GetEndpointDescriptions(endpointUrl, null);

        NodeId ILoopbackServer.CreateSession(ApplicationDescription client, string endpointUrl, string sessionName, byte[] clientNonce, double requestedTimeout,
            out NodeId authenticationToken, out double revisedTimeout, out byte[] serverNonce)
        {
            CreateSession(Channel(endpointUrl), new RequestHeader { Timestamp = DateTime.UtcNow }, client, Application?.ApplicationUri, endpointUrl, sessionName, clientNonce, null,
                requestedTimeout, 0, out var sessionId, out authenticationToken, out revisedTimeout, out serverNonce, out _, out _, out _, out _, out _);
            return sessionId;
        }

        byte[] ILoopbackServer.ActivateSession(NodeId authenticationToken, ExtensionObject userIdentityToken)
            => Call<ActivateSessionResponse>(new ActivateSessionRequest { UserIdentityToken = userIdentityToken, ClientSignature = new SignatureData(), LocaleIds = new StringCollection() }, authenticationToken).ServerNonce;

        void ILoopbackServer.CloseSession(NodeId authenticationToken, bool deleteSubscriptions)
            => CloseSession(Channel(null), new RequestHeader { AuthenticationToken = authenticationToken, Timestamp = DateTime.UtcNow }, deleteSubscriptions);

        DataValueCollection ILoopbackServer.Read(NodeId authenticationToken, double maxAge, TimestampsToReturn timestampsToReturn, ReadValueIdCollection nodesToRead)
            => Call<ReadResponse>(new ReadRequest { MaxAge = maxAge, TimestampsToReturn = timestampsToReturn, NodesToRead = nodesToRead }, authenticationToken).Results;

        StatusCodeCollection ILoopbackServer.Write(NodeId authenticationToken, WriteValueCollection nodesToWrite)
            => Call<WriteResponse>(new WriteRequest { NodesToWrite = nodesToWrite }, authenticationToken).Results;

        BrowseResultCollection ILoopbackServer.Browse(NodeId authenticationToken, ViewDescription view, uint maxReferencesPerNode, BrowseDescriptionCollection nodesToBrowse)
            => Call<BrowseResponse>(new BrowseRequest { View = view ?? new ViewDescription(), RequestedMaxReferencesPerNode = maxReferencesPerNode, NodesToBrowse = nodesToBrowse }, authenticationToken).Results;

        BrowseResultCollection ILoopbackServer.BrowseNext(NodeId authenticationToken, bool releaseContinuationPoints, ByteStringCollection continuationPoints)
            => Call<BrowseNextResponse>(new BrowseNextRequest { ReleaseContinuationPoints = releaseContinuationPoints, ContinuationPoints = continuationPoints }, authenticationToken).Results;

        BrowsePathResultCollection ILoopbackServer.TranslateBrowsePaths(NodeId authenticationToken, BrowsePathCollection browsePaths)
            => Call<TranslateBrowsePathsToNodeIdsResponse>(new TranslateBrowsePathsToNodeIdsRequest { BrowsePaths = browsePaths }, authenticationToken).Results;

        CallMethodResultCollection ILoopbackServer.Call(NodeId authenticationToken, CallMethodRequestCollection methodsToCall)
            => Call<CallResponse>(new CallRequest { MethodsToCall = methodsToCall }, authenticationToken).Results;

        // The client's event items by the id of the subscription that holds each.
        private readonly ConcurrentDictionary<uint, Action<VariantCollection>> m_eventItems = new ConcurrentDictionary<uint, Action<VariantCollection>>();

        uint ILoopbackServer.CreateEventMonitoredItem(NodeId authenticationToken, NodeId notifierId, EventFilter filter, Action<VariantCollection> onEvent)
        {
            uint subscriptionId = Call<CreateSubscriptionResponse>(new CreateSubscriptionRequest { RequestedMaxKeepAliveCount = 100, PublishingEnabled = true }, authenticationToken).SubscriptionId;
            var created = Call<CreateMonitoredItemsResponse>(new CreateMonitoredItemsRequest
            {
                SubscriptionId = subscriptionId, TimestampsToReturn = TimestampsToReturn.Both,
                ItemsToCreate = new List<MonitoredItemCreateRequest> { new MonitoredItemCreateRequest
                {
                    ItemToMonitor = new ReadValueId { NodeId = notifierId, AttributeId = Attributes.EventNotifier },
                    RequestedParameters = new MonitoringParameters { Filter = new ExtensionObject(filter), QueueSize = 1000 }
                } }
            }, authenticationToken).Results[0];
            if (StatusCode.IsBad(created.StatusCode))
            {
                ((ILoopbackServer)this).DeleteEventMonitoredItem(authenticationToken, subscriptionId);
                throw new StatusException(created.StatusCode);
            }
            m_eventItems[subscriptionId] = onEvent;
            Publish(authenticationToken, null);
            return subscriptionId;
        }

        void ILoopbackServer.DeleteEventMonitoredItem(NodeId authenticationToken, uint monitoredItemId)
        {
            m_eventItems.TryRemove(monitoredItemId, out _);
            Call<DeleteSubscriptionsResponse>(new DeleteSubscriptionsRequest { SubscriptionIds = new UInt32Collection { monitoredItemId } }, authenticationToken);
        }

        /// <summary>A Publish request of the session, answered when one of its subscriptions has notifications (or a keep-alive is due).</summary>
        private void Publish(NodeId authenticationToken, SubscriptionAcknowledgement acknowledgement)
        {
            var request = new PublishRequest { SubscriptionAcknowledgements = new List<SubscriptionAcknowledgement>() };
            if (acknowledgement != null) request.SubscriptionAcknowledgements.Add(acknowledgement);
            request.RequestHeader.AuthenticationToken = authenticationToken;
            request.RequestHeader.Timestamp = DateTime.UtcNow;
            DispatchRequest(new LoopbackIncomingRequest(request, Channel(null), r => throw new StatusException(StatusCodes.BadServiceUnsupported),
                response => OnPublished(authenticationToken, response as PublishResponse)));
        }

        /// <summary>Hands the events of the answer to the client and sends the next request; a fault (no subscription left, session closed) ends the round.</summary>
        private void OnPublished(NodeId authenticationToken, PublishResponse response)
        {
            if (response == null || StatusCode.IsBad(response.ResponseHeader.ServiceResult)) return;
            var message = response.NotificationMessage;
            if (m_eventItems.TryGetValue(response.SubscriptionId, out var onEvent))
            {
                foreach (var events in message.NotificationData.Select(d => d.Body).OfType<EventNotificationList>())
                    foreach (var fields in events.Events) onEvent(fields.EventFields);
            }
            var acknowledgement = message.NotificationData.Count > 0 ? new SubscriptionAcknowledgement { SubscriptionId = response.SubscriptionId, SequenceNumber = message.SequenceNumber } : null;
            System.Threading.ThreadPool.QueueUserWorkItem(_ => Publish(authenticationToken, acknowledgement));
        }

        protected virtual void OnServerStarting(ApplicationInstanceBase application) { }
        protected virtual void OnServerStopping() { }

        protected abstract void DispatchRequest(IEndpointIncomingRequest request);

        public virtual ResponseHeader CreateSession(SecureChannelContext channelContext, RequestHeader requestHeader, ApplicationDescription clientDescription,
            string serverUri, string endpointUrl, string sessionName, byte[] clientNonce, byte[] clientCertificate, double requestedSessionTimeout,
            uint maxResponseMessageSize, out NodeId sessionId, out NodeId authenticationToken, out double revisedSessionTimeout, out byte[] serverNonce,
            out byte[] serverCertificate, out EndpointDescriptionCollection serverEndpoints, out SignedSoftwareCertificateCollection serverSoftwareCertificates,
            out SignatureData serverSignature, out uint maxRequestMessageSize)
            => throw new StatusException(StatusCodes.BadServiceUnsupported);

        public virtual ResponseHeader CloseSession(SecureChannelContext channelContext, RequestHeader requestHeader, bool deleteSubscriptions)
            => throw new StatusException(StatusCodes.BadServiceUnsupported);

        public virtual ResponseHeader Cancel(SecureChannelContext channelContext, RequestHeader requestHeader, uint requestHandle, out uint cancelCount)
            => throw new StatusException(StatusCodes.BadServiceUnsupported);

        public void Dispose() { Dispose(true); GC.SuppressFinalize(this); }
        protected virtual void Dispose(bool disposing) { }
    }
}

namespace NormeTra.UaBase
{
    /// <summary>A listener of the server at one endpoint URL: here an entry of LoopbackTransport, reached by the clients of this process.</summary>
    public interface ITransportListener : IDisposable
    {
        string EndpointUrl { get; }
        event EventHandler<OpenSecureChannelData> SecureChannelOpened;
        event EventHandler<CloseSecureChannelData> SecureChannelClosed;
        void CloseConnectionsWithUntrustedTransportCertificates();
        void Close();
    }

    internal sealed class LoopbackListener : ITransportListener
    {
        private readonly ILoopbackServer m_server;
        public LoopbackListener(string endpointUrl, ILoopbackServer server) { EndpointUrl = endpointUrl; m_server = server; LoopbackTransport.Register(endpointUrl, server); }
        public string EndpointUrl { get; }
        public event EventHandler<OpenSecureChannelData> SecureChannelOpened;
        public event EventHandler<CloseSecureChannelData> SecureChannelClosed;
        internal void RaiseOpened(OpenSecureChannelData e) => SecureChannelOpened?.Invoke(this, e);
        internal void RaiseClosed(CloseSecureChannelData e) => SecureChannelClosed?.Invoke(this, e);
        /// <summary>In-process channels carry no transport certificate: there is nothing to close.</summary>
        public void CloseConnectionsWithUntrustedTransportCertificates() { }
        public void Close()
        {
            try { if (ReferenceEquals(LoopbackTransport.Find(EndpointUrl), m_server)) LoopbackTransport.Unregister(EndpointUrl); }
            catch (StatusException) { }
        }
        public void Dispose() => Close();
    }

    /// <summary>The security policy URIs of the profiles.</summary>
    public static class Profiles
    {
        public const string SecurityPolicy_None = SecurityPolicyUris.None;
    }

    public static class TransportProfiles
    {
        public const string UaTcp = "http://opcfoundation.org/UA-Profile/Transport/uatcp-uasc-uabinary";
        public const string HttpsBinary = "http://opcfoundation.org/UA-Profile/Transport/https-uabinary";
        /// <summary>The transport profile the URL's scheme stands for.</summary>
        public static string ChooseProfile(Uri url) => ChooseProfile(url?.ToString());
        public static string ChooseProfile(string url) => url != null && url.StartsWith("https:", StringComparison.OrdinalIgnoreCase) ? HttpsBinary : UaTcp;
    }

    public class RegisteredServer
    {
        public string ServerUri { get; set; }
        public string ProductUri { get; set; }
        public LocalizedTextCollection ServerNames { get; set; }
        public ApplicationType ServerType { get; set; }
        public string GatewayServerUri { get; set; }
        public StringCollection DiscoveryUrls { get; set; }
        public string SemaphoreFilePath { get; set; }
        public bool IsOnline { get; set; }
    }

    public class MdnsDiscoveryConfiguration
    {
        public string MdnsServerName { get; set; }
        public string[] ServerCapabilities { get; set; }
    }

    /// <summary>The client of a discovery server's RegisterServer services; it reaches discovery servers in this process only (else BadCommunicationError).</summary>
    public sealed class RegistrationClient : IDisposable
    {
        private readonly EndpointDescription m_endpoint;
        private RegistrationClient(EndpointDescription endpoint) { m_endpoint = endpoint; }

        public static RegistrationClient Create(ApplicationInstanceBase application, EndpointDescription endpoint, EndpointConfiguration configuration, object threadPool)
            => new RegistrationClient(endpoint);

        private IDiscoveryRegistrar Registrar => LoopbackTransport.Find(m_endpoint?.EndpointUrl) as IDiscoveryRegistrar
            ?? throw new StatusException(StatusCodes.BadServiceUnsupported, "The server at {0} is no discovery server.", m_endpoint?.EndpointUrl);

        public ResponseHeader RegisterServer(RequestHeader requestHeader, RegisteredServer server)
        {
            Registrar.RegisterServer(server, null);
            // The header carries only the request handle and leaves its Timestamp unset, whereas
            // an OPC UA response header gives the time the server sent the response;
            // RegisterServer2 below returns the same kind of header.
            return new ResponseHeader { RequestHandle = requestHeader?.RequestHandle ?? 0 };
        }

        public ResponseHeader RegisterServer2(RequestHeader requestHeader, RegisteredServer server, ExtensionObjectCollection discoveryConfiguration,
            out StatusCodeCollection configurationResults, out DiagnosticInfoCollection diagnosticInfos)
        {
            Registrar.RegisterServer(server, discoveryConfiguration);
            // Both collections come back empty whatever discoveryConfiguration holds, whereas
            // RegisterServer2 in OPC UA returns one configuration result for each entry of the
            // discovery configuration.
            configurationResults = new StatusCodeCollection(); diagnosticInfos = new DiagnosticInfoCollection();
            return new ResponseHeader { RequestHandle = requestHeader?.RequestHandle ?? 0 };
        }

        public void Dispose() { }
    }

    /// <summary>A discovery server in this process that servers register with.</summary>
    public interface IDiscoveryRegistrar
    {
        void RegisterServer(RegisteredServer server, ExtensionObjectCollection discoveryConfiguration);
    }
}
