// Stand-in for the OPC UA SDK's monitoring and history structures, continuation points and the
// small interfaces and delegates of the server framework (user access, type table, views,
// session and subscription events) that the server's own classes implement or raise.
using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaServer;

namespace NormeTra.UaBase
{
    public class MonitoringParameters
    {
        public uint ClientHandle { get; set; }
        public double SamplingInterval { get; set; }
        public ExtensionObject Filter { get; set; }
        public uint QueueSize { get; set; }
        public bool DiscardOldest { get; set; } = true;
    }

    public class MonitoredItemCreateRequest
    {
        public ReadValueId ItemToMonitor { get; set; } = new ReadValueId();
        public MonitoringMode MonitoringMode { get; set; } = MonitoringMode.Reporting;
        public MonitoringParameters RequestedParameters { get; set; } = new MonitoringParameters();
    }

    public class MonitoredItemModifyRequest
    {
        public uint MonitoredItemId { get; set; }
        public MonitoringParameters RequestedParameters { get; set; } = new MonitoringParameters();
    }

    public class MonitoredItemCreateResult
    {
        public StatusCode StatusCode { get; set; }
        public uint MonitoredItemId { get; set; }
        public double RevisedSamplingInterval { get; set; }
        public uint RevisedQueueSize { get; set; }
        public ExtensionObject FilterResult { get; set; }
    }

    public class MonitoredItemModifyResult
    {
        public StatusCode StatusCode { get; set; }
        public double RevisedSamplingInterval { get; set; }
        public uint RevisedQueueSize { get; set; }
        public ExtensionObject FilterResult { get; set; }
    }

    public class MonitoredItemCreateResultCollection : List<MonitoredItemCreateResult>
    {
        public MonitoredItemCreateResultCollection() { }
        public MonitoredItemCreateResultCollection(int capacity) : base(capacity) { }
    }

    public class MonitoredItemModifyResultCollection : List<MonitoredItemModifyResult>
    {
        public MonitoredItemModifyResultCollection() { }
        public MonitoredItemModifyResultCollection(int capacity) : base(capacity) { }
    }

    public class SubscriptionAcknowledgement { public uint SubscriptionId { get; set; } public uint SequenceNumber { get; set; } }

    public class NotificationMessage
    {
        public uint SequenceNumber { get; set; }
        public DateTime PublishTime { get; set; }
        public ExtensionObjectCollection NotificationData { get; set; } = new ExtensionObjectCollection();
    }

    public class HistoryReadResult
    {
        public StatusCode StatusCode { get; set; }
        public byte[] ContinuationPoint { get; set; }
        public ExtensionObject HistoryData { get; set; }
    }

    public class HistoryReadResultCollection : List<HistoryReadResult>
    {
        public HistoryReadResultCollection() { }
        public HistoryReadResultCollection(int capacity) : base(capacity) { }
    }

    public class HistoryUpdateResult
    {
        public StatusCode StatusCode { get; set; }
        public StatusCodeCollection OperationResults { get; set; } = new StatusCodeCollection();
        public DiagnosticInfoCollection DiagnosticInfos { get; set; } = new DiagnosticInfoCollection();
    }

    public class HistoryUpdateResultCollection : List<HistoryUpdateResult>
    {
        public HistoryUpdateResultCollection() { }
        public HistoryUpdateResultCollection(int capacity) : base(capacity) { }
    }

    public class RolePermissionTypeCollection : List<RolePermissionType>
    {
        public RolePermissionTypeCollection() { }
        public RolePermissionTypeCollection(IEnumerable<RolePermissionType> items) : base(items) { }
        public static implicit operator RolePermissionTypeCollection(RolePermissionType[] items) => items == null ? null : new RolePermissionTypeCollection(items);
        public static implicit operator RolePermissionType[](RolePermissionTypeCollection items) => items?.ToArray();
        public RolePermissionTypeCollection Clone() => new RolePermissionTypeCollection(this.Select(p => (RolePermissionType)p.Clone()));
    }

    public class KeyValuePairCollection : List<KeyValuePair>
    {
        public KeyValuePairCollection() { }
        public KeyValuePairCollection(IEnumerable<KeyValuePair> items) : base(items) { }
        public static implicit operator KeyValuePairCollection(KeyValuePair[] items) => items == null ? null : new KeyValuePairCollection(items);
        public static implicit operator KeyValuePair[](KeyValuePairCollection items) => items?.ToArray();
    }

    public class AddNodesResultCollection : List<AddNodesResult>
    {
        public AddNodesResultCollection() { }
        public AddNodesResultCollection(int capacity) : base(capacity) { }
    }

    public class EnumFieldCollection : List<EnumField> { }

    /// <summary>A node and one of its attributes, as a dictionary key.</summary>
    public struct NodeAttributeId : IEquatable<NodeAttributeId>
    {
        public NodeAttributeId(NodeId nodeId, uint attributeId) { NodeId = nodeId; AttributeId = attributeId; }
        public NodeId NodeId { get; }
        public uint AttributeId { get; }
        public bool Equals(NodeAttributeId other) => AttributeId == other.AttributeId && Equals(NodeId, other.NodeId);
        public override bool Equals(object obj) => obj is NodeAttributeId o && Equals(o);
        public override int GetHashCode() => (NodeId?.GetHashCode() ?? 0) * 31 + (int)AttributeId;
    }

    /// <summary>A relative path of browse names ("/1:Folder/1:Variable"), as the model layer names children.</summary>
    /// <summary>A path of browse names; default(QualifiedPath) is the empty path.</summary>
    public struct QualifiedPath : IReadOnlyList<QualifiedName>
    {
        private readonly QualifiedName[] m_names;
        public static readonly QualifiedPath Empty = default(QualifiedPath);
        public QualifiedPath(IEnumerable<QualifiedName> names) { m_names = names?.ToArray(); }

        public static QualifiedPath Parse(string path)
            => string.IsNullOrEmpty(path) ? Empty : new QualifiedPath(path.Split(new[] { '/', '.' }, StringSplitOptions.RemoveEmptyEntries).Select(QualifiedName.Parse));

        public int Count => m_names?.Length ?? 0;
        public QualifiedName this[int index] => m_names[index];
        public IEnumerator<QualifiedName> GetEnumerator() => ((IEnumerable<QualifiedName>)(m_names ?? Array.Empty<QualifiedName>())).GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
        public int Depth => Count;
        public QualifiedPath SubPath(int start, int count) => new QualifiedPath(this.Skip(start).Take(count));
        public bool StartsWith(QualifiedPath prefix) => prefix.Count <= Count && this.Take(prefix.Count).SequenceEqual(prefix);
        public static QualifiedPath operator +(QualifiedPath a, QualifiedPath b) => new QualifiedPath(a.Concat(b));
        public static bool operator ==(QualifiedPath a, QualifiedPath b) => a.Equals(b);
        public static bool operator !=(QualifiedPath a, QualifiedPath b) => !(a == b);
        public QualifiedPath Append(QualifiedName name) => new QualifiedPath(this.Append<QualifiedName>(name));
        public override string ToString() => Count == 0 ? "" : "/" + string.Join("/", this);
        public override bool Equals(object obj) => obj is QualifiedPath p && p.Count == Count && ToString() == p.ToString();
        public override int GetHashCode() => ToString().GetHashCode();
    }
}

namespace NormeTra.UaServer
{
    // UserAccessMask is the server's name for the permission bits: an alias of PermissionTypeDataType (global using in the csproj).

    public enum SessionEventReason { Created = 0, Activated = 1, Closing = 2 }

    public delegate void SessionEventHandler(Session session, SessionEventReason reason);
    public delegate void ImpersonateEventHandler(Session session, ImpersonateEventArgs args);
    public delegate void IdentityValidationCompletedEventHandler(Session session, ImpersonateEventArgs args);
    public delegate void ServerStateChangedEventHandler(object sender, ServerStateChangedEventArgs e);
    public delegate void UntrustedUserCertificateEventHandler(object sender, UntrustedUserCertificateEventArgs e);
    public delegate void SubscriptionEventHandler(Subscription subscription);
    public delegate void QueryCompletedEventHandler(QueryHandle operationHandle, object callbackData, QueryDataSetCollection queryDataSets, QueryContinuationPoint continuationPoint,
        ParsingResultCollection parsingResults, ContentFilterResult filterResult, bool doNotBlockThread);

    public enum MonitoredItemType { Data = 0, DataChange = Data, Event = 1 }
    public enum NodeManagerHandleTypes : uint { UaNode = 0, ExternalPolled = 1, ExternalPushed = 2 }

    /// <summary>Decides whether the user of the context may act on a node.</summary>
    public interface IUserAccessManager
    {
        bool HasAccess(RequestContext context, NodeAttributeHandle nodeHandle, UserAccessMask accessMasks);
        bool HasAccess(RequestContext context, MethodHandle methodHandle);
        bool HasAccess(RequestContext context, BrowseHandle browseHandle);
        bool HasAccess(RequestContext context, HistoryDataHandle nodeHandle, UserAccessMask accessMasks);
        bool HasAccess(RequestContext context, HistoryEventHandle nodeHandle, UserAccessMask accessMasks);
    }


    public interface IViewManager { }

    public class HistoryContinuationPoint : ContinuationPoint { }
    public class QueryContinuationPoint : ContinuationPoint
    {
        public QueryHandle QueryHandle { get; set; }
        public ViewHandle ViewToQuery { get; set; }
        public NodeTypeDescriptionCollection NodeTypes { get; set; }
        public ContentFilter Filter { get; set; }
        public uint MaxDataSetsToReturn { get; set; }
        public uint MaxReferencesToReturn { get; set; }
        public IQueryManager QueryManager { get; set; }
    }

    public class DataMonitoringResult
    {
        public StatusCode StatusCode { get; set; }
        public double RevisedSamplingInterval { get; set; }
        public uint RevisedQueueSize { get; set; }
        public MonitoringFilterResult FilterResult { get; set; }
        public bool SdkMustApplyFilter { get; set; }
        public uint ClientHandle { get; set; }
        public bool DiscardOldest { get; set; }
        public MonitoringFilter Filter { get; set; }
        public object FilterData { get; set; }
    }

    public class EventMonitoringResult
    {
        public StatusCode StatusCode { get; set; }
        public uint ClientHandle { get; set; }
        public bool DiscardOldest { get; set; }
        public EventFilter Filter { get; set; }
        public double RevisedSamplingInterval { get; set; }
        public bool SdkMustApplyFilter { get; set; }
        public uint RevisedQueueSize { get; set; }
        public MonitoringFilterResult FilterResult { get; set; }
    }
}
