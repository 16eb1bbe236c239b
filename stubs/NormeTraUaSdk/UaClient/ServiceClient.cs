// Stand-in for the OPC UA SDK client's ServiceClient (static service helpers taking the session)
// and Discovery (FindServers / GetEndpoints of a server by its discovery URL).
using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaClient
{
    public static class ServiceClient
    {
        public static List<DataValue> Read(Session session, IList<ReadValueId> nodesToRead)
            => session.Read(nodesToRead, 0, session.DefaultTimestampToReturn, null);

        public static List<DataValue> Read(Session session, IList<ReadValueId> nodesToRead, uint maxAge, TimestampsToReturn timestampsToReturn, RequestSettings settings)
            => session.Read(nodesToRead, maxAge, timestampsToReturn, settings);

        public static List<StatusCode> Write(Session session, IList<WriteValue> nodesToWrite, RequestSettings settings) => session.Write(nodesToWrite, settings);

        public static IAsyncResult BeginWrite(Session session, IList<WriteValue> nodesToWrite, RequestSettings settings, AsyncCallback callback, object userData)
            => session.BeginWrite(nodesToWrite, settings, callback, userData);

        public static List<StatusCode> EndWrite(Session session, IAsyncResult result) => session.EndWrite(result);

        public static List<ReferenceDescription> Browse(Session session, NodeId nodeToBrowse, BrowseContext browseContext, out byte[] continuationPoint)
            => session.Browse(nodeToBrowse, browseContext, out continuationPoint);

        public static List<ReferenceDescription> BrowseNext(Session session, ref byte[] continuationPoint) => session.BrowseNext(ref continuationPoint);

        public static void ReleaseBrowseContinuationPoint(Session session, byte[] continuationPoint) => session.ReleaseBrowseContinuationPoint(continuationPoint);

        public static List<CallMethodResult> CallList(Session session, IList<CallMethodRequest> methodsToCall) => session.CallList(methodsToCall, null);
    }

    public class Discovery : IDisposable
    {
        private readonly ApplicationInstanceBase m_application;
        public Discovery(ApplicationInstanceBase application) { m_application = application; }
        public RequestSettings DefaultRequestSettings { get; set; } = new RequestSettings();

        public List<ApplicationDescription> FindServers(string discoveryUrl)
        {
            using (var client = DiscoveryClient.Create(m_application, null, new Uri(discoveryUrl), null, null, null, DefaultRequestSettings.OperationTimeout))
                return new List<ApplicationDescription>(client.FindServers(discoveryUrl));
        }

        public List<EndpointDescription> GetEndpoints(string discoveryUrl)
        {
            using (var client = DiscoveryClient.Create(m_application, null, new Uri(discoveryUrl), null, null, null, DefaultRequestSettings.OperationTimeout))
                return new List<EndpointDescription>(client.GetEndpoints(discoveryUrl));
        }

        public void Dispose() { }
    }
}
