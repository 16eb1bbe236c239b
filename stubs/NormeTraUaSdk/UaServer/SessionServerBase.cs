// Stand-in for the OPC UA SDK base's SessionServerBase (the server side of the stack that
// ServerManager derives from) and the incoming request it dispatches. There is no network
// listener: Start registers the server's endpoint URLs with LoopbackTransport, and each call of a
// client channel in this process becomes an IEndpointIncomingRequest handed to DispatchRequest,
// as the stack would hand a request read from a socket; the caller waits for its response.
using System;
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
        public LoopbackIncomingRequest(IServiceRequest request, SecureChannelContext channel, Func<IServiceRequest, IServiceResponse> synchronous)
        {
            Request = request; SecureChannelContext = channel; m_synchronous = synchronous;
        }
        public IServiceRequest Request { get; }
        public IServiceResponse Response { get; set; }
        public SecureChannelContext SecureChannelContext { get; }
        public object Calldata { get; set; }
        public StatusCode Error { get; private set; }
        public void OperationCompleted(IServiceResponse response, StatusCode error) { Response = response; Error = error; m_done.Set(); }
        public void CallSynchronously()
        {
            if (Response == null)
            {
                try { Response = m_synchronous(Request); }
                catch (StatusException e) { Error = e.StatusCode; }
            }
            if (Response == null && Error == StatusCodes.Good) Error = StatusCodes.BadServiceUnsupported;
            m_done.Set();
        }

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

    public abstract class SessionServerBase : ISessionServer, IDisposable
    {
        public ApplicationInstanceBase Application { get; private set; }

        /// <summary>The namespace and server tables and the encoding limits of the server's messages.</summary>
        public MessageContext MessageContext { get; } = new MessageContext();
        public StringTable ServerUris => MessageContext.ServerUris;
        public SynchronizationContext SynchronizationContext { get; set; }

        public ISecurityProvider SecurityProvider => Application?.SecurityProvider;

        /// <summary>The application description a discovery answer carries for the URL (its discovery URL is the URL asked at).</summary>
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
            ThreadPool.QueueUserWorkItem(_ =>
            {
                try { job(data, StatusCodes.Good); }
                catch (Exception e) { TraceBase<TraceStackModuleInfo>.Error(e, "Unexpected error in a dispatched request."); }
            });
        }

        public virtual void Start(ApplicationInstanceBase application)
        {
            Application = application;
            OnServerStarting(application);
        }

        public virtual void Stop()
        {
            OnServerStopping();
            Application = null;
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
