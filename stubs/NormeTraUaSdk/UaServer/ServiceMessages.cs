// Stand-in for the OPC UA SDK base's generated service messages: the request and response of
// each service, with the TypeId (the DataTypes id) that the server dispatches on, and ServiceFault.
using System;
using System.Collections.Generic;

namespace NormeTra.UaBase
{
    public interface IServiceRequest { ExpandedNodeId TypeId { get; } RequestHeader RequestHeader { get; set; } }
    public interface IServiceResponse { ExpandedNodeId TypeId { get; } ResponseHeader ResponseHeader { get; set; } }
    public class ServiceFault : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ServiceFault);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
    }
    public class FindServersRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.FindServersRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public string EndpointUrl { get; set; }
        public StringCollection LocaleIds { get; set; }
        public StringCollection ServerUris { get; set; }
    }
    public class FindServersResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.FindServersResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public ApplicationDescriptionCollection Servers { get; set; }
    }
    public class GetEndpointsRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.GetEndpointsRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public string EndpointUrl { get; set; }
        public StringCollection LocaleIds { get; set; }
        public StringCollection ProfileUris { get; set; }
    }
    public class GetEndpointsResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.GetEndpointsResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public EndpointDescriptionCollection Endpoints { get; set; }
    }
    public class CreateSessionRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CreateSessionRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public ApplicationDescription ClientDescription { get; set; }
        public string ServerUri { get; set; }
        public string EndpointUrl { get; set; }
        public string SessionName { get; set; }
        public byte[] ClientNonce { get; set; }
        public byte[] ClientCertificate { get; set; }
        public double RequestedSessionTimeout { get; set; }
        public uint MaxResponseMessageSize { get; set; }
    }
    public class CreateSessionResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CreateSessionResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public NodeId SessionId { get; set; }
        public NodeId AuthenticationToken { get; set; }
        public double RevisedSessionTimeout { get; set; }
        public byte[] ServerNonce { get; set; }
        public byte[] ServerCertificate { get; set; }
        public EndpointDescriptionCollection ServerEndpoints { get; set; }
        public SignedSoftwareCertificateCollection ServerSoftwareCertificates { get; set; }
        public SignatureData ServerSignature { get; set; }
        public uint MaxRequestMessageSize { get; set; }
    }
    public class ActivateSessionRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ActivateSessionRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public SignatureData ClientSignature { get; set; }
        public SignedSoftwareCertificateCollection ClientSoftwareCertificates { get; set; }
        public StringCollection LocaleIds { get; set; }
        public ExtensionObject UserIdentityToken { get; set; }
        public SignatureData UserTokenSignature { get; set; }
    }
    public class ActivateSessionResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ActivateSessionResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public byte[] ServerNonce { get; set; }
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class CloseSessionRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CloseSessionRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public bool DeleteSubscriptions { get; set; }
    }
    public class CloseSessionResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CloseSessionResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
    }
    public class CancelRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CancelRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public uint RequestHandle { get; set; }
    }
    public class CancelResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CancelResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public uint CancelCount { get; set; }
    }
    public class AddNodesRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.AddNodesRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public List<AddNodesItem> NodesToAdd { get; set; }
    }
    public class AddNodesResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.AddNodesResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public List<AddNodesResult> Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class AddReferencesRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.AddReferencesRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public List<AddReferencesItem> ReferencesToAdd { get; set; }
    }
    public class AddReferencesResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.AddReferencesResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class DeleteNodesRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.DeleteNodesRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public List<DeleteNodesItem> NodesToDelete { get; set; }
    }
    public class DeleteNodesResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.DeleteNodesResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class DeleteReferencesRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.DeleteReferencesRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public List<DeleteReferencesItem> ReferencesToDelete { get; set; }
    }
    public class DeleteReferencesResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.DeleteReferencesResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class BrowseRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.BrowseRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public ViewDescription View { get; set; }
        public uint RequestedMaxReferencesPerNode { get; set; }
        public BrowseDescriptionCollection NodesToBrowse { get; set; }
    }
    public class BrowseResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.BrowseResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public BrowseResultCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class BrowseNextRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.BrowseNextRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public bool ReleaseContinuationPoints { get; set; }
        public ByteStringCollection ContinuationPoints { get; set; }
    }
    public class BrowseNextResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.BrowseNextResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public BrowseResultCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class TranslateBrowsePathsToNodeIdsRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.TranslateBrowsePathsToNodeIdsRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public BrowsePathCollection BrowsePaths { get; set; }
    }
    public class TranslateBrowsePathsToNodeIdsResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.TranslateBrowsePathsToNodeIdsResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public BrowsePathResultCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class RegisterNodesRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.RegisterNodesRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public NodeIdCollection NodesToRegister { get; set; }
    }
    public class RegisterNodesResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.RegisterNodesResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public NodeIdCollection RegisteredNodeIds { get; set; }
    }
    public class UnregisterNodesRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.UnregisterNodesRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public NodeIdCollection NodesToUnregister { get; set; }
    }
    public class UnregisterNodesResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.UnregisterNodesResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
    }
    public class QueryFirstRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.QueryFirstRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public ViewDescription View { get; set; }
        public NodeTypeDescriptionCollection NodeTypes { get; set; }
        public ContentFilter Filter { get; set; }
        public uint MaxDataSetsToReturn { get; set; }
        public uint MaxReferencesToReturn { get; set; }
    }
    public class QueryFirstResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.QueryFirstResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public QueryDataSetCollection QueryDataSets { get; set; }
        public byte[] ContinuationPoint { get; set; }
        public ParsingResultCollection ParsingResults { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
        public ContentFilterResult FilterResult { get; set; }
    }
    public class QueryNextRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.QueryNextRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public bool ReleaseContinuationPoint { get; set; }
        public byte[] ContinuationPoint { get; set; }
    }
    public class QueryNextResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.QueryNextResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public QueryDataSetCollection QueryDataSets { get; set; }
        public byte[] RevisedContinuationPoint { get; set; }
    }
    public class ReadRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ReadRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public double MaxAge { get; set; }
        public TimestampsToReturn TimestampsToReturn { get; set; }
        public ReadValueIdCollection NodesToRead { get; set; }
    }
    public class ReadResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ReadResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public DataValueCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class HistoryReadRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.HistoryReadRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public ExtensionObject HistoryReadDetails { get; set; }
        public TimestampsToReturn TimestampsToReturn { get; set; }
        public bool ReleaseContinuationPoints { get; set; }
        public List<HistoryReadValueId> NodesToRead { get; set; }
    }
    public class HistoryReadResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.HistoryReadResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public HistoryReadResultCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class WriteRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.WriteRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public WriteValueCollection NodesToWrite { get; set; }
    }
    public class WriteResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.WriteResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class HistoryUpdateRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.HistoryUpdateRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public ExtensionObjectCollection HistoryUpdateDetails { get; set; }
    }
    public class HistoryUpdateResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.HistoryUpdateResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public HistoryUpdateResultCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class CallRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CallRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public CallMethodRequestCollection MethodsToCall { get; set; }
    }
    public class CallResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CallResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public CallMethodResultCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class CreateMonitoredItemsRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CreateMonitoredItemsRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public uint SubscriptionId { get; set; }
        public TimestampsToReturn TimestampsToReturn { get; set; }
        public List<MonitoredItemCreateRequest> ItemsToCreate { get; set; }
    }
    public class CreateMonitoredItemsResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CreateMonitoredItemsResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public MonitoredItemCreateResultCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class ModifyMonitoredItemsRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ModifyMonitoredItemsRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public uint SubscriptionId { get; set; }
        public TimestampsToReturn TimestampsToReturn { get; set; }
        public List<MonitoredItemModifyRequest> ItemsToModify { get; set; }
    }
    public class ModifyMonitoredItemsResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ModifyMonitoredItemsResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public MonitoredItemModifyResultCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class SetMonitoringModeRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.SetMonitoringModeRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public uint SubscriptionId { get; set; }
        public MonitoringMode MonitoringMode { get; set; }
        public UInt32Collection MonitoredItemIds { get; set; }
    }
    public class SetMonitoringModeResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.SetMonitoringModeResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class SetTriggeringRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.SetTriggeringRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public uint SubscriptionId { get; set; }
        public uint TriggeringItemId { get; set; }
        public UInt32Collection LinksToAdd { get; set; }
        public UInt32Collection LinksToRemove { get; set; }
    }
    public class SetTriggeringResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.SetTriggeringResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection AddResults { get; set; }
        public DiagnosticInfoCollection AddDiagnosticInfos { get; set; }
        public StatusCodeCollection RemoveResults { get; set; }
        public DiagnosticInfoCollection RemoveDiagnosticInfos { get; set; }
    }
    public class DeleteMonitoredItemsRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.DeleteMonitoredItemsRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public uint SubscriptionId { get; set; }
        public UInt32Collection MonitoredItemIds { get; set; }
    }
    public class DeleteMonitoredItemsResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.DeleteMonitoredItemsResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class CreateSubscriptionRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CreateSubscriptionRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public double RequestedPublishingInterval { get; set; }
        public uint RequestedLifetimeCount { get; set; }
        public uint RequestedMaxKeepAliveCount { get; set; }
        public uint MaxNotificationsPerPublish { get; set; }
        public bool PublishingEnabled { get; set; }
        public byte Priority { get; set; }
    }
    public class CreateSubscriptionResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.CreateSubscriptionResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public uint SubscriptionId { get; set; }
        public double RevisedPublishingInterval { get; set; }
        public uint RevisedLifetimeCount { get; set; }
        public uint RevisedMaxKeepAliveCount { get; set; }
    }
    public class ModifySubscriptionRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ModifySubscriptionRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public uint SubscriptionId { get; set; }
        public double RequestedPublishingInterval { get; set; }
        public uint RequestedLifetimeCount { get; set; }
        public uint RequestedMaxKeepAliveCount { get; set; }
        public uint MaxNotificationsPerPublish { get; set; }
        public byte Priority { get; set; }
    }
    public class ModifySubscriptionResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.ModifySubscriptionResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public double RevisedPublishingInterval { get; set; }
        public uint RevisedLifetimeCount { get; set; }
        public uint RevisedMaxKeepAliveCount { get; set; }
    }
    public class SetPublishingModeRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.SetPublishingModeRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public bool PublishingEnabled { get; set; }
        public UInt32Collection SubscriptionIds { get; set; }
    }
    public class SetPublishingModeResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.SetPublishingModeResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class PublishRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.PublishRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public List<SubscriptionAcknowledgement> SubscriptionAcknowledgements { get; set; }
    }
    public class PublishResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.PublishResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public uint SubscriptionId { get; set; }
        public UInt32Collection AvailableSequenceNumbers { get; set; }
        public bool MoreNotifications { get; set; }
        public NotificationMessage NotificationMessage { get; set; }
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class RepublishRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.RepublishRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public uint SubscriptionId { get; set; }
        public uint RetransmitSequenceNumber { get; set; }
    }
    public class RepublishResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.RepublishResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public NotificationMessage NotificationMessage { get; set; }
    }
    public class TransferSubscriptionsRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.TransferSubscriptionsRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public UInt32Collection SubscriptionIds { get; set; }
        public bool SendInitialValues { get; set; }
    }
    public class TransferSubscriptionsResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.TransferSubscriptionsResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public List<TransferResult> Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public class DeleteSubscriptionsRequest : IServiceRequest
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.DeleteSubscriptionsRequest);
        public RequestHeader RequestHeader { get; set; } = new RequestHeader();
        public UInt32Collection SubscriptionIds { get; set; }
    }
    public class DeleteSubscriptionsResponse : IServiceResponse
    {
        public ExpandedNodeId TypeId => new ExpandedNodeId(DataTypes.DeleteSubscriptionsResponse);
        public ResponseHeader ResponseHeader { get; set; } = new ResponseHeader();
        public StatusCodeCollection Results { get; set; }
        public DiagnosticInfoCollection DiagnosticInfos { get; set; }
    }
    public static partial class DataTypes
    {
        public const uint ServiceFault = 395, ReadRawModifiedDetails = 647, ReadProcessedDetails = 650, ReadAtTimeDetails = 653, ReadEventDetails = 644,
            FindServersRequest = 420, FindServersResponse = 423, GetEndpointsRequest = 426, GetEndpointsResponse = 429, CreateSessionRequest = 459, CreateSessionResponse = 462, ActivateSessionRequest = 465, ActivateSessionResponse = 468, CloseSessionRequest = 471, CloseSessionResponse = 474, CancelRequest = 477, CancelResponse = 480, AddNodesRequest = 486, AddNodesResponse = 489, AddReferencesRequest = 492, AddReferencesResponse = 495, DeleteNodesRequest = 498, DeleteNodesResponse = 501, DeleteReferencesRequest = 504, DeleteReferencesResponse = 507, BrowseRequest = 525, BrowseResponse = 528, BrowseNextRequest = 531, BrowseNextResponse = 534, TranslateBrowsePathsToNodeIdsRequest = 552, TranslateBrowsePathsToNodeIdsResponse = 555, RegisterNodesRequest = 558, RegisterNodesResponse = 561, UnregisterNodesRequest = 564, UnregisterNodesResponse = 567, QueryFirstRequest = 613, QueryFirstResponse = 616, QueryNextRequest = 619, QueryNextResponse = 622, ReadRequest = 629, ReadResponse = 632, HistoryReadRequest = 662, HistoryReadResponse = 665, WriteRequest = 671, WriteResponse = 674, HistoryUpdateRequest = 698, HistoryUpdateResponse = 701, CallRequest = 710, CallResponse = 713, CreateMonitoredItemsRequest = 749, CreateMonitoredItemsResponse = 752, ModifyMonitoredItemsRequest = 761, ModifyMonitoredItemsResponse = 764, SetMonitoringModeRequest = 767, SetMonitoringModeResponse = 770, SetTriggeringRequest = 773, SetTriggeringResponse = 776, DeleteMonitoredItemsRequest = 779, DeleteMonitoredItemsResponse = 782, CreateSubscriptionRequest = 785, CreateSubscriptionResponse = 788, ModifySubscriptionRequest = 791, ModifySubscriptionResponse = 794, SetPublishingModeRequest = 797, SetPublishingModeResponse = 800, PublishRequest = 824, PublishResponse = 827, RepublishRequest = 830, RepublishResponse = 833, TransferSubscriptionsRequest = 839, TransferSubscriptionsResponse = 842, DeleteSubscriptionsRequest = 845, DeleteSubscriptionsResponse = 848;
    }
}
