// Stand-in for the OPC UA SDK server's managers that part 010 creates but does not hold:
// RootNodeManager (routes every node operation to the node manager of the node's namespace),
// SubscriptionManager and the server Subscription, FilterManager (event filters), AggregateManager,
// NotifierManager, CrossReferenceManager and the ServerInternalClient (the server's calls to its
// own address space), with the condition model base, the generic data type definitions and the
// SchemaBuilder that writes a namespace's binary and XML type dictionaries.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>Routes each node operation to the node manager that owns the node's namespace.</summary>
    public class RootNodeManager : IDisposable
    {
        private readonly ServerManager m_server;
        private readonly List<INodeManager> m_nodeManagers = new List<INodeManager>();
        private readonly Dictionary<ushort, INodeManager> m_byNamespace = new Dictionary<ushort, INodeManager>();
        private readonly Dictionary<NodeId, List<INodeManager>> m_notifierManagers = new Dictionary<NodeId, List<INodeManager>>();
        private readonly object m_lock = new object();

        public RootNodeManager(ServerManager server) { m_server = server; }

        public ServerManager Server => m_server;

        /// <summary>The node manager of namespace 0 (the server's own address space).</summary>
        public BaseNodeManager CoreNodeManager { get; private set; }

        public void Startup()
        {
            CoreNodeManager = new CoreNodeManager(m_server);
            CoreNodeManager.Startup();
        }

        /// <summary>Registers the node manager for the namespace (added to the server's table if new); returns its index.</summary>
        public ushort AddNodeManager(string namespaceUri, INodeManager nodeManager)
        {
            lock (m_lock)
            {
                var table = m_server.NamespaceUris;
                int index = table.GetIndex(namespaceUri);
                if (index < 0) { table.Add(namespaceUri); index = table.Count - 1; }
                AddNodeManager(nodeManager, (ushort)index);
                return (ushort)index;
            }
        }

        public void Shutdown()
        {
            INodeManager[] managers;
            lock (m_lock) managers = m_nodeManagers.ToArray();
            foreach (var manager in managers.Reverse()) manager.Shutdown();
        }

        /// <summary>Adds a node manager for the namespaces given (a later one takes a namespace over).</summary>
        public void AddNodeManager(INodeManager nodeManager, params ushort[] namespaceIndexes)
        {
            lock (m_lock)
            {
                if (!m_nodeManagers.Contains(nodeManager)) m_nodeManagers.Add(nodeManager);
                foreach (var index in namespaceIndexes ?? new ushort[0]) m_byNamespace[index] = nodeManager;
            }
        }

        public void RemoveNodeManager(INodeManager nodeManager)
        {
            lock (m_lock)
            {
                m_nodeManagers.Remove(nodeManager);
                foreach (var key in m_byNamespace.Where(p => p.Value == nodeManager).Select(p => p.Key).ToList()) m_byNamespace.Remove(key);
            }
        }

        /// <summary>The node managers in the order they were added.</summary>
        public INodeManager FindNodeManager(int index) { lock (m_lock) return index >= 0 && index < m_nodeManagers.Count ? m_nodeManagers[index] : null; }

        public INodeManager GetNodeManager(NodeId nodeId)
        {
            if (nodeId == null) return null;
            lock (m_lock) return m_byNamespace.TryGetValue(nodeId.NamespaceIndex, out var manager) ? manager : null;
        }

        public StatusCode GetNodeHandle(RequestContext context, NodeId nodeId, uint attributeId, out NodeAttributeHandle handle)
        {
            handle = null;
            var manager = GetNodeManager(nodeId);
            return manager == null ? StatusCodes.BadNodeIdUnknown : manager.GetNodeHandle(context, nodeId, attributeId, out handle);
        }

        public StatusCode GetBrowseHandle(RequestContext context, ViewHandle view, NodeId nodeId, out BrowseHandle handle)
        {
            handle = null;
            var manager = GetNodeManager(nodeId);
            return manager == null ? StatusCodes.BadNodeIdUnknown : manager.GetBrowseHandle(context, view, nodeId, out handle);
        }

        public StatusCode GetViewHandle(RequestContext context, ViewDescription view, out ViewHandle handle)
        {
            handle = null;
            if (view == null || NodeId.IsNull(view.ViewId)) return StatusCodes.Good;
            var manager = GetNodeManager(view.ViewId);
            return manager == null ? StatusCodes.BadViewIdUnknown : manager.GetViewHandle(context, view, out handle);
        }

        public StatusCode GetNotifierHandle(RequestContext context, NodeId nodeId, out NotifierHandle handle)
        {
            handle = null;
            var manager = GetNodeManager(nodeId);
            return manager == null ? StatusCodes.BadNodeIdUnknown : manager.GetNotifierHandle(context, nodeId, out handle);
        }

        public StatusCode GetMethodHandle(RequestContext context, NodeId objectId, NodeId methodId, out MethodHandle handle)
        {
            handle = null;
            var manager = GetNodeManager(objectId);
            return manager == null ? StatusCodes.BadNodeIdUnknown : manager.GetMethodHandle(context, objectId, methodId, out handle);
        }

        public StatusCode GetHistoryDataHandle(RequestContext context, NodeId variableId, out HistoryDataHandle handle)
        {
            handle = null;
            var manager = GetNodeManager(variableId);
            return manager == null ? StatusCodes.BadNodeIdUnknown : manager.GetHistoryDataHandle(context, variableId, out handle);
        }

        public StatusCode GetHistoryEventHandle(RequestContext context, NodeId notifierId, out HistoryEventHandle handle)
        {
            handle = null;
            var manager = GetNodeManager(notifierId);
            return manager == null ? StatusCodes.BadNodeIdUnknown : manager.GetHistoryEventHandle(context, notifierId, out handle);
        }

        public void SessionOpened(Session session) { foreach (var m in Managers()) m.SessionOpened(session); }
        public void SessionActivated(Session session) { foreach (var m in Managers()) m.SessionActivated(session); }
        public void SessionClosed(Session session) { foreach (var m in Managers()) m.SessionClosed(session); }

        private INodeManager[] Managers() { lock (m_lock) return m_nodeManagers.ToArray(); }

        private BaseNodeManager Owner(NodeId nodeId) => GetNodeManager(nodeId) as BaseNodeManager ?? throw new StatusException(StatusCodes.BadNodeIdUnknown);

        public ModelHandle LinkModelToNode(NodeId rootId, object instance, object syncLock = null, IModelMapper mapper = null, double minimumSamplingInterval = 1000, bool useValuesFromAddressspace = false)
            => Owner(rootId).LinkModelToNode(rootId, instance, syncLock, mapper, minimumSamplingInterval, useValuesFromAddressspace);

        public StatusCode AddReference(RequestContext context, NodeId sourceId, NodeId referenceTypeId, bool isInverse, ExpandedNodeId targetId, bool addBidirectional)
            => Owner(sourceId).AddReference(context, sourceId, referenceTypeId, isInverse, targetId, addBidirectional);

        public StatusCode DeleteReference(RequestContext context, NodeId sourceId, NodeId referenceTypeId, bool isInverse, ExpandedNodeId targetId, bool deleteBidirectional)
            => Owner(sourceId).DeleteReference(context, sourceId, referenceTypeId, isInverse, targetId, deleteBidirectional);

        public StatusCode AddNode(RequestContext context, AddNodeSettings settings, out NodeId nodeId)
        {
            nodeId = null;
            var target = settings?.RequestedNodeId != null && !NodeId.IsNull(settings.RequestedNodeId) ? settings.RequestedNodeId : settings?.ParentNodeId;
            var manager = GetNodeManager(target) as BaseNodeManager;
            return manager == null ? StatusCodes.BadNodeIdUnknown : manager.AddNode(context, settings, out nodeId);
        }

        public StatusCode DeleteNode(RequestContext context, NodeId nodeId, bool deleteChildren)
        {
            var manager = GetNodeManager(nodeId) as BaseNodeManager;
            return manager == null ? StatusCodes.BadNodeIdUnknown : manager.DeleteNode(context, nodeId, deleteChildren);
        }

        /// <summary>Tells the node manager of the parent notifier that a node manager has event sources below it.</summary>
        public void AddNotifier(NodeId parentId, INodeManager nodeManager)
        {
            lock (m_lock)
            {
                if (!m_notifierManagers.TryGetValue(parentId, out var list)) m_notifierManagers[parentId] = list = new List<INodeManager>();
                if (!list.Contains(nodeManager)) list.Add(nodeManager);
            }
        }

        /// <summary>Reports an event to the node managers (to the notifier's, or the Server object's).</summary>
        public void ReportEvent(NodeId notifierId, GenericEvent e)
        {
            var manager = (notifierId == null ? CoreNodeManager : GetNodeManager(notifierId) as BaseNodeManager) ?? CoreNodeManager;
            manager?.ReportEvent(notifierId ?? ObjectIds.Server, e);
            m_server?.InternalClient?.DeliverEvent(notifierId ?? ObjectIds.Server, e);
        }

        public void Dispose()
        {
            foreach (var m in Managers()) (m as IDisposable)?.Dispose();
            lock (m_lock) { m_nodeManagers.Clear(); m_byNamespace.Clear(); }
        }
    }

    /// <summary>The node manager of namespace 0: the server's own standard nodes.</summary>
    public class CoreNodeManager : BaseNodeManager
    {
        private GetHistoryEventHandleEventHandler m_historyEventHandleOverride;
        public CoreNodeManager(ServerManager server) : base(server, Namespaces.OpcUa) { }

        /// <summary>Loads the few standard nodes the server's start and its node managers rest on.</summary>
        public override void Startup()
        {
            base.Startup();
            // The imported set holds only the nodes listed below. Other namespace 0 nodes that an
            // OPC UA server exposes, such as ServerStatus, ServerArray or the event and condition
            // types, are not found by this core node manager.
            ImportUaNodeset(new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(StandardNodes)));
        }

        // Root, Objects, Server with its NamespaceArray and RoleSet, and the base reference, object, variable and data types.
        private const string StandardNodes = @"<UANodeSet xmlns=""http://opcfoundation.org/UA/2011/03/UANodeSet.xsd"">
<UAObject NodeId=""i=84"" BrowseName=""Root""><References><Reference ReferenceType=""i=35"">i=85</Reference><Reference ReferenceType=""i=40"">i=61</Reference></References></UAObject>
<UAObject NodeId=""i=85"" BrowseName=""Objects""><References><Reference ReferenceType=""i=35"" IsForward=""false"">i=84</Reference><Reference ReferenceType=""i=35"">i=2253</Reference><Reference ReferenceType=""i=40"">i=61</Reference></References></UAObject>
<UAObject NodeId=""i=2253"" BrowseName=""Server"" EventNotifier=""1""><References><Reference ReferenceType=""i=35"" IsForward=""false"">i=85</Reference><Reference ReferenceType=""i=47"">i=2268</Reference><Reference ReferenceType=""i=47"">i=11715</Reference><Reference ReferenceType=""i=47"">i=2274</Reference><Reference ReferenceType=""i=46"">i=2255</Reference><Reference ReferenceType=""i=40"">i=58</Reference></References></UAObject>
<UAVariable NodeId=""i=2255"" BrowseName=""NamespaceArray"" ParentNodeId=""i=2253"" DataType=""i=12"" ValueRank=""1""><References><Reference ReferenceType=""i=46"" IsForward=""false"">i=2253</Reference><Reference ReferenceType=""i=40"">i=68</Reference></References></UAVariable>
<UAObject NodeId=""i=11715"" BrowseName=""Namespaces""><References><Reference ReferenceType=""i=47"" IsForward=""false"">i=2253</Reference><Reference ReferenceType=""i=40"">i=58</Reference></References></UAObject>
<UAObject NodeId=""i=2274"" BrowseName=""ServerDiagnostics""><References><Reference ReferenceType=""i=47"" IsForward=""false"">i=2253</Reference><Reference ReferenceType=""i=40"">i=58</Reference></References></UAObject>
<UAObject NodeId=""i=2268"" BrowseName=""ServerCapabilities""><References><Reference ReferenceType=""i=47"" IsForward=""false"">i=2253</Reference><Reference ReferenceType=""i=47"">i=15606</Reference><Reference ReferenceType=""i=40"">i=58</Reference></References></UAObject>
<UAObject NodeId=""i=15606"" BrowseName=""RoleSet""><References><Reference ReferenceType=""i=47"" IsForward=""false"">i=2268</Reference><Reference ReferenceType=""i=40"">i=58</Reference></References></UAObject>
<UAReferenceType NodeId=""i=31"" BrowseName=""References"" IsAbstract=""true"" Symmetric=""true""><References><Reference ReferenceType=""i=45"">i=33</Reference><Reference ReferenceType=""i=45"">i=32</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=32"" BrowseName=""NonHierarchicalReferences"" IsAbstract=""true""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=31</Reference><Reference ReferenceType=""i=45"">i=40</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=40"" BrowseName=""HasTypeDefinition""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=32</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=33"" BrowseName=""HierarchicalReferences"" IsAbstract=""true""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=31</Reference><Reference ReferenceType=""i=45"">i=34</Reference><Reference ReferenceType=""i=45"">i=35</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=35"" BrowseName=""Organizes""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=33</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=34"" BrowseName=""HasChild"" IsAbstract=""true""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=33</Reference><Reference ReferenceType=""i=45"">i=44</Reference><Reference ReferenceType=""i=45"">i=45</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=45"" BrowseName=""HasSubtype""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=34</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=44"" BrowseName=""Aggregates"" IsAbstract=""true""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=34</Reference><Reference ReferenceType=""i=45"">i=46</Reference><Reference ReferenceType=""i=45"">i=47</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=46"" BrowseName=""HasProperty""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=44</Reference></References></UAReferenceType>
<UAReferenceType NodeId=""i=47"" BrowseName=""HasComponent""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=44</Reference></References></UAReferenceType>
<UAObjectType NodeId=""i=58"" BrowseName=""BaseObjectType""><References><Reference ReferenceType=""i=45"">i=61</Reference></References></UAObjectType>
<UAObjectType NodeId=""i=61"" BrowseName=""FolderType""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=58</Reference></References></UAObjectType>
<UAVariableType NodeId=""i=62"" BrowseName=""BaseVariableType"" IsAbstract=""true"" ValueRank=""-2""><References><Reference ReferenceType=""i=45"">i=63</Reference><Reference ReferenceType=""i=45"">i=68</Reference></References></UAVariableType>
<UAVariableType NodeId=""i=63"" BrowseName=""BaseDataVariableType"" ValueRank=""-2""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=62</Reference></References></UAVariableType>
<UAVariableType NodeId=""i=68"" BrowseName=""PropertyType"" ValueRank=""-2""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=62</Reference></References></UAVariableType>
<UADataType NodeId=""i=24"" BrowseName=""BaseDataType"" IsAbstract=""true""><References><Reference ReferenceType=""i=45"">i=26</Reference><Reference ReferenceType=""i=45"">i=12</Reference></References></UADataType>
<UADataType NodeId=""i=12"" BrowseName=""String""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=24</Reference></References></UADataType>
<UADataType NodeId=""i=26"" BrowseName=""Number"" IsAbstract=""true""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=24</Reference><Reference ReferenceType=""i=45"">i=11</Reference></References></UADataType>
<UADataType NodeId=""i=11"" BrowseName=""Double""><References><Reference ReferenceType=""i=45"" IsForward=""false"">i=26</Reference></References></UADataType>
</UANodeSet>";

        /// <summary>Lets the application answer the history event handles of the server's notifiers.</summary>
        public void SetGetHistoryEventHandleOverride(GetHistoryEventHandleEventHandler handler) => m_historyEventHandleOverride = handler;

        public override StatusCode GetHistoryEventHandle(RequestContext context, NodeId notifierId, out HistoryEventHandle handle)
        {
            var handler = m_historyEventHandleOverride;
            if (handler != null) return handler(context, notifierId, out handle);
            return base.GetHistoryEventHandle(context, notifierId, out handle);
        }

        /// <summary>Applies the trace settings a client changed to the running trace.</summary>
        public void UpdateTraceSettings(RequestContext context, NormeTra.UaSchema.TraceSettings traceSettings)
        {
            if (traceSettings != null) TraceControl.Level = traceSettings.MasterTraceEnabled ? traceSettings.DefaultTraceLevel : NormeTra.UaSchema.TraceLevel.None;
        }
    }

    public class SubscriptionLimits
    {
        public SubscriptionLimits() { }
        public SubscriptionLimits(ApplicationInstanceBase application) { }
        public int MaxSubscriptionCount { get; set; } = 1000;
        public int MaxSubscriptionsPerSession { get; set; } = 100;
        public double MinPublishingInterval { get; set; } = 50;
        public double MaxPublishingInterval { get; set; } = 3600000;
        public uint MaxNotificationsPerPublish { get; set; } = 10000;
        public uint MaxMonitoredItemsPerSubscription { get; set; } = 100000;
        public uint MaxDataValueQueueSize { get; set; } = 1000;
    }


    /// <summary>Keeps the event fields (by browse path) that event filters select.</summary>
    public class FilterManager
    {
        private readonly ServerManager m_server;
        private readonly Dictionary<string, int> m_handles = new Dictionary<string, int>();
        private readonly List<string> m_paths = new List<string> { null };
        public FilterManager(ServerManager server) { m_server = server; }

        /// <summary>A handle (from 1) for the field's browse path; the same path gives the same handle.</summary>
        public int CreateFieldHandle(string browsePath)
        {
            lock (m_handles)
            {
                if (!m_handles.TryGetValue(browsePath, out int handle)) { handle = m_paths.Count; m_paths.Add(browsePath); m_handles[browsePath] = handle; }
                return handle;
            }
        }

        public string GetFieldPath(int handle) { lock (m_handles) return handle > 0 && handle < m_paths.Count ? m_paths[handle] : null; }

        /// <summary>Checks an event filter: it must select at least one field, each by a browse path.</summary>
        public StatusCode ValidateFilter(RequestContext context, EventFilter filter, out EventFilterResult result)
        {
            result = new EventFilterResult();
            // Where clauses are neither checked nor given a WhereClauseResult. A select clause
            // with an empty browse path is marked BadBrowseNameInvalid, although OPC UA Part 9
            // uses such a clause, with the NodeId attribute of ConditionType, to select the
            // ConditionId.
            if (filter == null || filter.SelectClauses == null || filter.SelectClauses.Count == 0) return StatusCodes.BadEventFilterInvalid;
            foreach (var clause in filter.SelectClauses)
                result.SelectClauseResults.Add(clause.BrowsePath == null || clause.BrowsePath.Count == 0 ? StatusCodes.BadBrowseNameInvalid : StatusCodes.Good);
            foreach (var clause in filter.SelectClauses) if (clause.BrowsePath != null) CreateFieldHandle(GenericEvent.ToPath(clause.BrowsePath));
            return StatusCodes.Good;
        }

        /// <summary>Every known field is kept on the events (a filter selects from them when it reads).</summary>
        public bool IsSubscribed(int fieldHandle) => fieldHandle > 0;
    }

    public class AggregateConfiguration : ICloneable
    {
        public bool UseServerCapabilitiesDefaults { get; set; }
        public bool TreatUncertainAsBad { get; set; }
        public byte PercentDataBad { get; set; } = 100;
        public byte PercentDataGood { get; set; } = 100;
        public bool UseSlopedExtrapolation { get; set; }
        public object Clone() => MemberwiseClone();
    }

    /// <summary>The aggregates the server offers for processed history reads and aggregate filters: a calculator factory an aggregate.</summary>
    public class AggregateManager : IDisposable
    {
        private readonly ServerManager m_server;
        private readonly Dictionary<NodeId, AggregatorFactory> m_factories = new Dictionary<NodeId, AggregatorFactory>();
        public AggregateManager(ServerManager server) { m_server = server; }

        public void RegisterFactory(NodeId aggregateId, AggregatorFactory factory) { lock (m_factories) m_factories[aggregateId] = factory; }
        public bool IsSupported(NodeId aggregateId) { lock (m_factories) return aggregateId != null && m_factories.ContainsKey(aggregateId); }
        public AggregateConfiguration GetDefaultConfiguration(NodeId variableId) => new AggregateConfiguration { UseServerCapabilitiesDefaults = true };

        public IAggregateCalculator CreateCalculator(NodeId aggregateId, DateTime startTime, DateTime endTime, double processingInterval, bool stepped, AggregateConfiguration configuration)
        {
            AggregatorFactory factory;
            lock (m_factories) if (aggregateId == null || !m_factories.TryGetValue(aggregateId, out factory)) return null;
            return factory(aggregateId, startTime, endTime, processingInterval, stepped, configuration);
        }

        public void Dispose() { lock (m_factories) m_factories.Clear(); }
    }

    /// <summary>The standard aggregates over the raw values of each processing interval (Part 13), computed from the good values.</summary>
    public static class Aggregators
    {
        public static IAggregateCalculator CreateStandardCalculator(NodeId aggregateId, DateTime startTime, DateTime endTime, double processingInterval, bool stepped, AggregateConfiguration configuration)
            => new StandardAggregateCalculator(aggregateId, startTime, endTime, processingInterval);

        private sealed class StandardAggregateCalculator : IAggregateCalculator
        {
            private readonly DateTime m_start, m_end;
            private readonly TimeSpan m_interval;
            private readonly bool m_forward;
            private readonly List<DataValue> m_values = new List<DataValue>();
            private DateTime m_intervalStart;

            public StandardAggregateCalculator(NodeId aggregateId, DateTime startTime, DateTime endTime, double processingInterval)
            {
                AggregateId = aggregateId; m_start = startTime; m_end = endTime; m_forward = endTime >= startTime;
                m_interval = processingInterval > 0 ? TimeSpan.FromMilliseconds(processingInterval) : (m_forward ? endTime - startTime : startTime - endTime);
                m_intervalStart = startTime;
            }

            public NodeId AggregateId { get; }

            private DateTime IntervalEnd => m_forward ? m_intervalStart + m_interval : m_intervalStart - m_interval;

            public bool QueueRawValue(DataValue value)
            {
                if (value == null) return false;
                m_values.Add(value);
                return m_forward ? value.SourceTimestamp >= IntervalEnd : value.SourceTimestamp <= IntervalEnd;
            }

            public bool HasEndTimePassed(DateTime currentTime) => m_forward ? currentTime >= m_end : currentTime <= m_end;

            /// <summary>The value of the current interval; the interval then moves on. Null where the interval is not complete and no partial value is asked for.</summary>
            public DataValue GetProcessedValue(bool returnPartial)
            {
                var end = IntervalEnd;
                bool complete = m_values.Any(v => m_forward ? v.SourceTimestamp >= end : v.SourceTimestamp <= end);
                if (!complete && !returnPartial) return null;
                var inInterval = m_values.Where(v => m_forward ? v.SourceTimestamp >= m_intervalStart && v.SourceTimestamp < end : v.SourceTimestamp <= m_intervalStart && v.SourceTimestamp > end).ToList();
                var result = Compute(inInterval);
                result.SourceTimestamp = m_intervalStart;
                m_values.RemoveAll(v => inInterval.Contains(v));
                m_intervalStart = end;
                return result;
            }

            /// <summary>
            /// Results carry a plain Good status or a Bad one. None of them has the Calculated or
            /// Partial historian bits that OPC UA Part 4 sets on processed values.
            /// </summary>
            private DataValue Compute(List<DataValue> values)
            {
                // Only Good values count. Part 13 counts Uncertain values as good or bad according
                // to TreatUncertainAsBad, while this calculator always leaves them out.
                var good = values.Where(v => StatusCode.IsGood(v.StatusCode) && v.Value != null).ToList();
                var numbers = good.Select(v => { try { return (double?)Convert.ToDouble(v.Value, System.Globalization.CultureInfo.InvariantCulture); } catch { return null; } })
                    .Where(d => d.HasValue).Select(d => d.Value).ToList();
                var id = AggregateId;
                if (id == ObjectIds.AggregateFunction_Count) return new DataValue(new Variant(good.Count));
                if (id == ObjectIds.AggregateFunction_Start) return good.Count > 0 ? new DataValue(good.First().WrappedValue) : new DataValue(new StatusCode(StatusCodes.BadNoData));
                if (id == ObjectIds.AggregateFunction_End) return good.Count > 0 ? new DataValue(good.Last().WrappedValue) : new DataValue(new StatusCode(StatusCodes.BadNoData));
                // PercentGood and PercentBad count values here. Part 13 measures them as shares of
                // the interval's duration.
                if (id == ObjectIds.AggregateFunction_PercentGood) return new DataValue(new Variant(values.Count == 0 ? 0d : 100d * good.Count / values.Count));
                if (id == ObjectIds.AggregateFunction_PercentBad) return new DataValue(new Variant(values.Count == 0 ? 0d : 100d * (values.Count - good.Count) / values.Count));
                if (numbers.Count == 0) return new DataValue(new StatusCode(StatusCodes.BadNoData));
                // TimeAverage is the plain mean of the good numbers here, the same as Average.
                // Part 13 weights each value by the time it holds and interpolates at the interval
                // bounds.
                if (id == ObjectIds.AggregateFunction_Average || id == ObjectIds.AggregateFunction_TimeAverage) return new DataValue(new Variant(numbers.Average()));
                if (id == ObjectIds.AggregateFunction_Minimum) return new DataValue(new Variant(numbers.Min()));
                if (id == ObjectIds.AggregateFunction_Maximum) return new DataValue(new Variant(numbers.Max()));
                // Total is the sum of the good numbers here. Part 13 defines it as the time
                // integral, that is TimeAverage times the interval length in seconds.
                if (id == ObjectIds.AggregateFunction_Total) return new DataValue(new Variant(numbers.Sum()));
                if (id == ObjectIds.AggregateFunction_Range) return new DataValue(new Variant(numbers.Max() - numbers.Min()));
                if (id == ObjectIds.AggregateFunction_Delta) return new DataValue(new Variant(numbers.Last() - numbers.First()));
                // Any other aggregate, such as Interpolative or StandardDeviationSample, gives
                // BadAggregateNotSupported for each interval. This happens even where it was
                // registered with this factory, so IsSupported reported it.
                return new DataValue(new StatusCode(StatusCodes.BadAggregateNotSupported));
            }
        }
    }

    /// <summary>The event notifiers of a node manager: their parents (events go up the notifier tree), the node managers
    /// with sources below them, and the event monitored items that receive the events reported to them.</summary>
    public class NotifierManager
    {
        private readonly ServerManager m_server;
        private readonly INodeManager m_nodeManager;
        private readonly INotifierManagerCallback m_callback;
        private readonly object m_lock = new object();
        private readonly Dictionary<NodeId, List<NodeId>> m_parents = new Dictionary<NodeId, List<NodeId>>();
        private readonly Dictionary<NodeId, List<INodeManager>> m_managers = new Dictionary<NodeId, List<INodeManager>>();
        private readonly Dictionary<NodeId, List<EventMonitoredItem>> m_items = new Dictionary<NodeId, List<EventMonitoredItem>>();

        public NotifierManager(ServerManager server, INodeManager nodeManager, INotifierManagerCallback callback) { m_server = server; m_nodeManager = nodeManager; m_callback = callback; }

        public void AddNotifier(NodeId notifierId, params NodeId[] parents)
        {
            lock (m_lock)
            {
                if (!m_parents.TryGetValue(notifierId, out var list)) m_parents[notifierId] = list = new List<NodeId>();
                foreach (var p in parents ?? new NodeId[0]) if (p != null && !list.Contains(p)) list.Add(p);
            }
        }

        public void AddNotifier(NodeId notifierId, INodeManager manager)
        {
            lock (m_lock)
            {
                if (!m_managers.TryGetValue(notifierId, out var list)) m_managers[notifierId] = list = new List<INodeManager>();
                if (!list.Contains(manager)) list.Add(manager);
            }
        }

        private readonly Dictionary<NodeId, List<IEventManager>> m_eventManagers = new Dictionary<NodeId, List<IEventManager>>();

        /// <summary>Registers an event manager (not a node manager) as a source of the notifier's events.</summary>
        public void AddNotifier(NodeId notifierId, IEventManager manager)
        {
            if (manager is INodeManager nodeManager) { AddNotifier(notifierId, nodeManager); return; }
            lock (m_lock)
            {
                if (!m_eventManagers.TryGetValue(notifierId, out var list)) m_eventManagers[notifierId] = list = new List<IEventManager>();
                if (!list.Contains(manager)) list.Add(manager);
            }
        }

        public void RemoveNotifier(NodeId notifierId, IEventManager manager)
        {
            if (manager is INodeManager nodeManager) { RemoveNotifier(notifierId, nodeManager); return; }
            lock (m_lock) if (m_eventManagers.TryGetValue(notifierId, out var list)) list.Remove(manager);
        }

        public void RemoveNotifier(NodeId notifierId, INodeManager manager)
        {
            lock (m_lock) if (m_managers.TryGetValue(notifierId, out var list)) list.Remove(manager);
        }

        /// <summary>Whether events of the source reach the notifier (the notifier itself, or one of its ancestors in the notifier tree).</summary>
        public bool IsNotifierForSource(NotifierHandle notifierHandle, NodeId sourceId)
        {
            var seen = new HashSet<NodeId>();
            var pending = new Queue<NodeId>(); pending.Enqueue(sourceId);
            lock (m_lock)
            {
                while (pending.Count > 0)
                {
                    var id = pending.Dequeue();
                    if (id == null || !seen.Add(id)) continue;
                    if (id == notifierHandle.NodeId) return true;
                    if (m_parents.TryGetValue(id, out var parents)) foreach (var p in parents) pending.Enqueue(p);
                }
            }
            return false;
        }

        public EventMonitoredItem AddMonitoredItem(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, MonitoringMode monitoringMode,
            MonitoringParameters parameters, EventNotificationEventHandler callback)
        {
            var item = new EventMonitoredItem
            {
                NotifierId = notifierId, ItemHandle = itemHandle, MonitoringMode = monitoringMode, Parameters = parameters, Callback = callback,
                Filter = ExtensionObject.ToEncodeable(parameters?.Filter) as EventFilter, SyncObject = context?.SynchronizationContext
            };
            lock (m_lock)
            {
                if (!m_items.TryGetValue(notifierId, out var list)) m_items[notifierId] = list = new List<EventMonitoredItem>();
                list.Add(item);
            }
            m_callback?.OnMonitoringStarted(notifierId, item);
            return item;
        }

        private EventMonitoredItem Find(NodeId notifierId, MonitoredItemHandle itemHandle)
        {
            lock (m_lock) return m_items.TryGetValue(notifierId, out var list) ? list.FirstOrDefault(i => i.ItemHandle.MonitoredItemId == itemHandle.MonitoredItemId) : null;
        }

        public void ModifyMonitoredItem(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, MonitoringParameters parameters)
        {
            var item = Find(notifierId, itemHandle);
            if (item == null) return;
            item.Parameters = parameters; item.Filter = ExtensionObject.ToEncodeable(parameters?.Filter) as EventFilter ?? item.Filter;
            m_callback?.OnMonitoringModified(notifierId, item);
        }

        public void RemoveMonitoredItem(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle)
        {
            var item = Find(notifierId, itemHandle);
            if (item == null) return;
            lock (m_lock) m_items[notifierId].Remove(item);
            m_callback?.OnMonitoringStopped(notifierId, item);
        }

        public void SetMonitoringMode(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, MonitoringMode monitoringMode)
        {
            var item = Find(notifierId, itemHandle);
            if (item != null) item.MonitoringMode = monitoringMode;
        }

        public void ConditionRefresh(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, EventNotificationEventHandler callback)
            => m_callback?.OnConditionRefresh(notifierId, itemHandle, callback);

        /// <summary>Hands the event to the reporting monitored items of the notifier and of its ancestors.</summary>
        public void ReportEvent(NodeId notifierId, GenericEvent e)
        {
            var targets = new List<EventMonitoredItem>();
            var seen = new HashSet<NodeId>();
            var pending = new Queue<NodeId>(); pending.Enqueue(notifierId);
            lock (m_lock)
            {
                while (pending.Count > 0)
                {
                    var id = pending.Dequeue();
                    if (id == null || !seen.Add(id)) continue;
                    if (m_items.TryGetValue(id, out var items)) targets.AddRange(items.Where(i => i.MonitoringMode == MonitoringMode.Reporting));
                    if (m_parents.TryGetValue(id, out var parents)) foreach (var p in parents) pending.Enqueue(p);
                }
            }
            // Each reporting item receives the whole event. The where clause of its Filter is
            // never evaluated, whereas Part 4 event filtering passes only the events that satisfy
            // it.
            foreach (var item in targets) item.Callback?.Invoke(m_server?.DefaultRequestContext, item.ItemHandle, e, false);
        }
    }

    /// <summary>An event monitored item of a notifier.</summary>
    public class EventMonitoredItem
    {
        public NodeId NotifierId { get; set; }
        public MonitoredItemHandle ItemHandle { get; set; }
        public MonitoringMode MonitoringMode { get; set; }
        public MonitoringParameters Parameters { get; set; }
        public EventFilter Filter { get; set; }
        public EventNotificationEventHandler Callback { get; set; }
        public object SyncObject { get; set; }
        public int ItemType { get; set; }
        public IIOManager IOManager => ItemHandle?.IOManager;
        public IEventManager EventManager => ItemHandle?.EventManager;
    }

    /// <summary>The references this node manager's nodes hold to nodes of other node managers (read back, reversed, as the
    /// incoming references of those nodes), and the node managers a node of this one has references from (outgoing).</summary>
    public class CrossReferenceManager
    {
        private readonly ServerManager m_server;
        private readonly INodeManager m_nodeManager;
        private readonly object m_lock = new object();
        private readonly Dictionary<NodeId, List<ReferenceNode>> m_incoming = new Dictionary<NodeId, List<ReferenceNode>>();
        private readonly Dictionary<NodeId, List<INodeManager>> m_outgoing = new Dictionary<NodeId, List<INodeManager>>();

        public CrossReferenceManager(ServerManager server, INodeManager nodeManager) { m_server = server; m_nodeManager = nodeManager; }

        public void AddCrossReference(NodeId sourceNodeId, INodeManager manager)
        {
            lock (m_lock)
            {
                if (!m_outgoing.TryGetValue(sourceNodeId, out var list)) m_outgoing[sourceNodeId] = list = new List<INodeManager>();
                if (!list.Contains(manager)) list.Add(manager);
            }
        }

        public void RemoveCrossReference(NodeId sourceNodeId, INodeManager manager)
        {
            lock (m_lock) if (m_outgoing.TryGetValue(sourceNodeId, out var list)) { list.Remove(manager); if (list.Count == 0) m_outgoing.Remove(sourceNodeId); }
        }

        public List<INodeManager> GetOutgoingReferences(NodeId nodeId)
        {
            lock (m_lock) return m_outgoing.TryGetValue(nodeId, out var list) ? new List<INodeManager>(list) : null;
        }

        /// <summary>Keeps the references of the node to nodes of other node managers; each target's node manager learns that this one holds references to it.</summary>
        public void AddIncomingReferences(BrowseHandle handle, IEnumerable<ReferenceNode> references) => AddIncomingReferences(handle?.NodeId, references);

        public void AddIncomingReferences(NodeId nodeId, IEnumerable<ReferenceNode> references)
        {
            var list = references.ToList();
            lock (m_lock)
            {
                if (!m_incoming.TryGetValue(nodeId, out var kept)) m_incoming[nodeId] = kept = new List<ReferenceNode>();
                kept.AddRange(list);
            }
            foreach (var reference in list.Where(r => !r.TargetId.IsAbsolute))
                (m_server?.RootNodeManager?.GetNodeManager((NodeId)reference.TargetId) as INodeManagerEx)?.AddCrossReference((NodeId)reference.TargetId, m_nodeManager);
        }

        public void RemoveIncomingReferences(NodeId nodeId, NodeId targetId)
        {
            lock (m_lock)
            {
                if (!m_incoming.TryGetValue(nodeId, out var list)) return;
                list.RemoveAll(r => targetId == null || (NodeId)r.TargetId == targetId);
                if (list.Count == 0) m_incoming.Remove(nodeId);
            }
        }

        /// <summary>The references to the node (of another node manager) that this one's nodes hold, seen from the node.</summary>
        public List<ReferenceNode> GetIncomingReferences(NodeId nodeId)
        {
            lock (m_lock)
            {
                var found = m_incoming.SelectMany(p => p.Value.Where(r => !r.TargetId.IsAbsolute && (NodeId)r.TargetId == nodeId)
                    .Select(r => new ReferenceNode { ReferenceTypeId = r.ReferenceTypeId, IsInverse = !r.IsInverse, TargetId = p.Key })).ToList();
                return found.Count > 0 ? found : null;
            }
        }
    }

    /// <summary>The server's calls to its own address space: each goes to the node manager of the node, as a client's call would.</summary>
    public partial class ServerInternalClient
    {
        private readonly ServerManager m_server;
        public ServerInternalClient(ServerManager server) { m_server = server; }

        private IAdvancedNodeManager Advanced(RequestContext context, NodeId nodeId, uint attributeId, out NodeAttributeHandle handle)
        {
            var error = m_server.RootNodeManager.GetNodeHandle(context, nodeId, attributeId, out handle);
            if (StatusCode.IsBad(error)) throw new StatusException(error);
            return handle.NodeManager as IAdvancedNodeManager ?? throw new StatusException(StatusCodes.BadNotSupported);
        }

        public DataValue ReadAttribute(RequestContext context, NodeId nodeId, uint attributeId)
        {
            try { return Advanced(context, nodeId, attributeId, out var handle).ReadAttribute(context, handle); }
            catch (StatusException e) { return new DataValue(e.StatusCode); }
        }

        /// <summary>The attribute's value as T; default(T) where it cannot be read or is of another type.</summary>
        public T ReadAttribute<T>(RequestContext context, NodeId nodeId, uint attributeId)
        {
            var value = ReadAttribute(context, nodeId, attributeId);
            if (value == null || StatusCode.IsBad(value.StatusCode)) return default(T);
            var raw = value.Value;
            if (raw is T typed) return typed;
            if (raw is ExtensionObject eo && eo.Body is T body) return body;
            if (raw != null && typeof(T).IsEnum) return (T)Enum.ToObject(typeof(T), raw);
            return default(T);
        }

        public T ReadAttribute<T>(RequestContext context, NodeId nodeId, uint attributeId, T defaultValue)
        {
            var value = ReadAttribute(context, nodeId, attributeId);
            return value == null || StatusCode.IsBad(value.StatusCode) || value.Value == null ? defaultValue : ReadAttribute<T>(context, nodeId, attributeId);
        }

        public T ReadValue<T>(RequestContext context, NodeId nodeId, QualifiedName componentName, T defaultValue = default(T))
        {
            try { return Advanced(context, nodeId, Attributes.Value, out var handle).ReadValue(context, handle, componentName, defaultValue); }
            catch (StatusException) { return defaultValue; }
        }

        /// <summary>Reads the value of the component at the end of a browse path of component names (hierarchical references, forward).</summary>
        public T ReadValue<T>(RequestContext context, NodeId nodeId, QualifiedName[] componentPath, T defaultValue = default(T))
        {
            if (componentPath == null || componentPath.Length == 0) return ReadValue(context, nodeId, (QualifiedName)null, defaultValue);
            NodeId current = nodeId;
            for (int i = 0; i < componentPath.Length - 1 && current != null; i++)
            {
                var children = Browse(context, null, new BrowseDescription { NodeId = current, BrowseDirection = BrowseDirection.Forward, ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences, IncludeSubtypes = true, ResultMask = (uint)BrowseResultMask.BrowseName });
                var child = children?.FirstOrDefault(r => r.BrowseName == componentPath[i]);
                current = child == null ? null : (NodeId)child.NodeId;
            }
            return current == null ? defaultValue : ReadValue(context, current, componentPath[componentPath.Length - 1], defaultValue);
        }

        public NodeMetadata GetNodeMetadata(RequestContext context, NodeAttributeHandle nodeHandle, NodeMetadataMask fieldsToReturn, NodeClass nodeClassFilter)
            => nodeHandle == null ? null : GetNodeMetadata(context, nodeHandle.NodeId, fieldsToReturn, nodeClassFilter);

        public T ReadValue<T>(RequestContext context, NodeId nodeId, string componentName, T defaultValue = default(T)) => ReadValue(context, nodeId, new QualifiedName(componentName), defaultValue);

        public List<DataValue> Read(RequestContext context, TimestampsToReturn timestampsToReturn, IList<ReadValueId> nodesToRead)
            => nodesToRead.Select(n => ReadAttribute(context, n.NodeId, n.AttributeId)).ToList();

        public StatusCode WriteAttribute(RequestContext context, NodeId nodeId, uint attributeId, object value)
        {
            try { return Advanced(context, nodeId, attributeId, out var handle).WriteAttribute(context, handle, value is Variant v ? v : new Variant(value)) ?? StatusCodes.Good; }
            catch (StatusException e) { return e.StatusCode; }
        }

        public StatusCode WriteValue(RequestContext context, NodeId nodeId, QualifiedName componentName, object value)
        {
            try { return Advanced(context, nodeId, Attributes.Value, out var handle).WriteValue(context, handle, componentName, value is Variant v ? v : new Variant(value)); }
            catch (StatusException e) { return e.StatusCode; }
        }

        public StatusCode WriteValue(RequestContext context, NodeId nodeId, string componentName, object value) => WriteValue(context, nodeId, new QualifiedName(componentName), value);

        private BrowseHandle GetBrowseHandle(RequestContext context, ViewHandle view, NodeId nodeId, INodeManager nodeManager, out StatusCode error)
        {
            BrowseHandle handle;
            error = nodeManager != null ? nodeManager.GetBrowseHandle(context, view, nodeId, out handle) : m_server.RootNodeManager.GetBrowseHandle(context, view, nodeId, out handle);
            return handle;
        }

        public Node GetNodeAttributes(RequestContext context, NodeId nodeId, NodeClass expectedNodeClass)
        {
            var handle = GetBrowseHandle(context, null, nodeId, null, out var error);
            if (StatusCode.IsBad(error) || handle == null) return null;
            return (handle.NodeManager as IAdvancedNodeManager)?.GetNodeAttributes(context, handle, expectedNodeClass);
        }

        public NodeMetadata GetNodeMetadata(RequestContext context, NodeId nodeId, NodeMetadataMask fieldsToReturn, NodeClass nodeClassFilter)
        {
            var handle = GetBrowseHandle(context, null, nodeId, null, out var error);
            if (StatusCode.IsBad(error) || handle == null) return null;
            return (handle.NodeManager as IAdvancedNodeManager)?.GetNodeMetadata(context, handle, fieldsToReturn, nodeClassFilter);
        }

        /// <summary>Browses one node through its node manager, or through the one given (that manager's references to the node, as
        /// a node manager asks for the cross references another holds); the references are added to results.</summary>
        public StatusCode Browse(RequestContext context, ViewHandle view, uint maxReferencesPerNode, BrowseDescription settings, INodeManager nodeManager,
            IList<ReferenceDescription> results, out ContinuationPoint continuationPoint)
        {
            continuationPoint = null;
            var handle = GetBrowseHandle(context, view, settings.NodeId, null, out var error);
            if (StatusCode.IsBad(error)) return error;
            var manager = nodeManager ?? handle.NodeManager;
            var start = new ContinuationPoint { NodeToBrowse = handle, ViewToBrowse = view, Settings = settings, MaxReferencesPerNode = maxReferencesPerNode, NodeManager = manager };
            return Continue(context, manager, new BrowseOperationHandle(handle, view), start, results, out continuationPoint);
        }

        public ReferenceDescriptionCollection Browse(RequestContext context, ViewHandle view, BrowseDescription settings)
        {
            var results = new ReferenceDescriptionCollection();
            var error = Browse(context, view, 0, settings, null, results, out var cp);
            while (StatusCode.IsGood(error) && cp != null) error = BrowseNext(context, cp, results, out cp);
            return StatusCode.IsBad(error) ? null : results;
        }

        public StatusCode BrowseNext(RequestContext context, ContinuationPoint continuationPoint, IList<ReferenceDescription> results, out ContinuationPoint revisedContinuationPoint)
        {
            revisedContinuationPoint = null;
            if (continuationPoint == null) return StatusCodes.BadContinuationPointInvalid;
            return Continue(context, continuationPoint.NodeManager, new BrowseOperationHandle(continuationPoint.NodeToBrowse, continuationPoint.ViewToBrowse), continuationPoint, results, out revisedContinuationPoint);
        }

        private StatusCode Continue(RequestContext context, INodeManager nodeManager, BrowseOperationHandle operation, ContinuationPoint continuationPoint,
            IList<ReferenceDescription> results, out ContinuationPoint revised)
        {
            BrowseResult browseResult = null; ContinuationPoint next = null;
            using (var done = new ManualResetEventSlim())
            {
                BrowseCompletedEventHandler callback = (op, data, result, cp, doNotBlock) => { browseResult = result; next = cp; done.Set(); };
                var error = nodeManager.BeginBrowse(context, operation, continuationPoint, false, callback, null);
                if (StatusCode.IsBad(error)) { revised = null; return error; }
                done.Wait();
            }
            revised = next;
            if (browseResult == null) return StatusCodes.BadUnexpectedError;
            if (browseResult.References != null) foreach (var r in browseResult.References) results.Add(r);
            return browseResult.StatusCode;
        }

        /// <summary>Follows the relative path from the element at index on, through the node managers; the targets are added to result.</summary>
        public StatusCode Translate(RequestContext context, NodeId startingNode, RelativePath relativePath, uint index, BrowsePathResult result)
        {
            var handle = GetBrowseHandle(context, null, startingNode, null, out var error);
            if (StatusCode.IsBad(error)) return error;
            BrowsePathResult translated = null;
            using (var done = new ManualResetEventSlim())
            {
                TranslateCompletedEventHandler callback = (op, data, r, doNotBlock) => { translated = r; done.Set(); };
                error = handle.NodeManager.BeginTranslate(context, new BrowseOperationHandle(handle, null), relativePath, index, callback, null);
                if (StatusCode.IsBad(error)) return error;
                done.Wait();
            }
            result.StatusCode = translated.StatusCode;
            if (translated.Targets != null) foreach (var t in translated.Targets) result.Targets.Add(t);
            return StatusCodes.Good;
        }
    }

    public delegate void TranslateCompletedEventHandler(BrowseOperationHandle operationHandle, object callbackData, BrowsePathResult result, bool doNotBlockThread);


    /// <summary>An instance of ConditionType: its state, and the event that reports it.</summary>
    [UaTypeDefinition(NodeId = 2782, NamespaceUri = Namespaces.OpcUa)]
    public class ConditionModel : BaseEventModel, ICondition, IMethodDispatcher
    {
        public ConditionModel() : this(null) { }
        public ConditionModel(ConditionModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null)
            {
                ConditionName = template.ConditionName; BranchId = template.BranchId; Retain = template.Retain; ClientUserId = template.ClientUserId;
                Quality = new ConditionVariableModel<StatusCode>(template.Quality); LastSeverity = new ConditionVariableModel<ushort>(template.LastSeverity);
                Comment = new ConditionVariableModel<LocalizedText>(template.Comment);
                EnabledState = template.EnabledState != null ? new TwoStateVariableModel(template.EnabledState) : null;
            }
            if (EnabledState == null) EnabledState = new TwoStateVariableModel();
            if (Quality == null) Quality = new ConditionVariableModel<StatusCode>();
            if (LastSeverity == null) LastSeverity = new ConditionVariableModel<ushort>();
            if (Comment == null) Comment = new ConditionVariableModel<LocalizedText>();
        }

        private int m_transitionDepth;

        /// <summary>Raised when a transition (a group of state changes) of the condition has ended.</summary>
        public event EventHandler TransitionCompleted;

        /// <summary>Starts a transition: the condition's Time and EventId are new; disposing it updates Retain and tells TransitionCompleted.</summary>
        protected TransitionRaiser NewTransition()
        {
            if (Interlocked.Increment(ref m_transitionDepth) == 1) { Time = DateTime.UtcNow; EventId = Guid.NewGuid().ToByteArray(); }
            return new TransitionRaiser(this);
        }

        /// <summary>Starts a transition that the transitions begun inside it join (they are raised together when it ends).</summary>
        protected TransitionRaiser MergeTransitions() => NewTransition();

        /// <summary>Ends a transition started with NewTransition.</summary>
        public sealed class TransitionRaiser : IDisposable
        {
            private ConditionModel m_owner;
            internal TransitionRaiser(ConditionModel owner) { m_owner = owner; }
            public void Dispose()
            {
                var owner = Interlocked.Exchange(ref m_owner, null);
                if (owner == null) return;
                if (Interlocked.Decrement(ref owner.m_transitionDepth) == 0)
                {
                    owner.UpdateRetain();
                    owner.TransitionCompleted?.Invoke(owner, EventArgs.Empty);
                }
            }
        }

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public string ConditionName { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public NodeId BranchId { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public bool Retain { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public TwoStateVariableModel EnabledState { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public ConditionVariableModel<StatusCode> Quality { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public ConditionVariableModel<ushort> LastSeverity { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public ConditionVariableModel<LocalizedText> Comment { get; set; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public string ClientUserId { get; set; }
        public IConditionMethods ConditionMethods { get; set; }
        public IConditionAsyncMethods ConditionAsyncMethods { get; set; }

        public bool IsEnabled => EnabledState != null && EnabledState.Id;

        /// <summary>Sets the state a new condition starts in (enabled, not retained).</summary>
        protected virtual void Initialize()
        {
            if (EnabledState == null) EnabledState = new TwoStateVariableModel();
            EnabledState.Id = true;
            EnabledState.Value = new LocalizedText("Enabled");
            UpdateRetain();
        }

        public virtual void ActivateModel(RequestContext context) => Initialize();

        public virtual void UpdateEnabledEffectiveDisplayName()
        {
            EnabledState.EffectiveTransitionTime = Time;
        }

        /// <summary>A condition is retained while it is enabled; subtypes add their states.</summary>
        public virtual void UpdateRetain() => Retain = IsEnabled;

        public void Enable() => SetEnabled(true);
        public void Disable() => SetEnabled(false);

        private void SetEnabled(bool enabled)
        {
            // The enabled state changes without NewTransition, so EventId stays the same and
            // TransitionCompleted is not raised. OPC UA Part 9 has the server report an event on
            // enabling or disabling, with Retain false once disabled.
            if (EnabledState.Id == enabled) throw new StatusException(enabled ? StatusCodes.BadConditionAlreadyEnabled : StatusCodes.BadConditionAlreadyDisabled);
            EnabledState.Id = enabled;
            EnabledState.Value = new LocalizedText(enabled ? "Enabled" : "Disabled");
            EnabledState.TransitionTime = DateTime.UtcNow;
            Time = DateTime.UtcNow;
            UpdateEnabledEffectiveDisplayName();
            UpdateRetain();
        }

        public void AddComment(byte[] eventId, LocalizedText comment, string clientUserId)
        {
            // eventId is not checked. Part 9 answers BadEventIdUnknown when the EventId does not
            // belong to one of the condition's events.
            if (!IsEnabled) throw new StatusException(StatusCodes.BadConditionDisabled);
            using (NewTransition()) { Comment.Value = comment; Comment.SourceTimestamp = Time; ClientUserId = clientUserId; }
        }

        /// <summary>Writes the condition's fields into the event.</summary>
        public override void UpdateEvent(GenericEvent e)
        {
            base.UpdateEvent(e);
            e.Set(BrowseNames.ConditionName, new Variant(ConditionName));
            e.Set(BrowseNames.BranchId, new Variant(BranchId));
            e.Set(BrowseNames.Retain, new Variant(Retain));
            e.Set("EnabledState", new Variant(EnabledState?.Value));
            e.Set(e.ToPath("EnabledState", "Id"), new Variant(IsEnabled));
            e.Set("Quality", new Variant(Quality.Value));
            e.Set("LastSeverity", new Variant(LastSeverity.Value));
            e.Set("Comment", new Variant(Comment.Value));
            e.Set("ClientUserId", new Variant(ClientUserId));
        }

        /// <summary>A new event for the condition's current state (EventId and Time made new where asked).</summary>
        public override GenericEvent CreateEvent(FilterManager manager, bool filter_message)
        {
            if (EventType == null) EventType = ObjectTypeIds.ConditionType;
            return base.CreateEvent(manager, filter_message);
        }

        GenericEvent ICondition.CreateEvent(FilterManager manager, bool autoGenerateEventIdAndTime) => CreateEvent(manager, autoGenerateEventIdAndTime);

        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId) => DispatchMethod;
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId) => null;

        public virtual StatusCode DispatchMethod(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments, List<StatusCode> inputArgumentResults, List<Variant> outputArguments)
        {
            var methods = ConditionMethods;
            if (methods == null) return StatusCodes.BadNotImplemented;
            var id = methodHandle.MethodDeclarationId ?? methodHandle.MethodId;
            if (id == MethodIds.ConditionType_Enable) return methods.Enable(context, this);
            if (id == MethodIds.ConditionType_Disable) return methods.Disable(context, this);
            if (id == MethodIds.ConditionType_AddComment)
                return methods.AddComment(context, this, inputArguments.Count > 0 ? inputArguments[0].Value as byte[] : null, inputArguments.Count > 1 ? inputArguments[1].Value as LocalizedText : null);
            return StatusCodes.BadMethodInvalid;
        }

        public virtual Task<CallMethodResult> DispatchMethodAsync(RequestContext context, MethodHandle methodHandle, IList<Variant> inputArguments)
        {
            var results = new List<StatusCode>(); var outputs = new List<Variant>();
            var status = DispatchMethod(context, methodHandle, inputArguments, results, outputs);
            return Task.FromResult(new CallMethodResult { StatusCode = status, InputArgumentResults = new StatusCodeCollection(results), OutputArguments = new VariantCollection(outputs) });
        }
    }

    /// <summary>A variable of a condition with the time its value changed at the source.</summary>
    [UaTypeDefinition(NodeId = 9002, NamespaceUri = Namespaces.OpcUa)]
    public class ConditionVariableModel<T> : BaseDataVariableModel<T>
    {
        public ConditionVariableModel() : this(null) { }
        public ConditionVariableModel(ConditionVariableModel<T> template, DummyArgument dummy = null) : base(template) { if (template != null) SourceTimestamp = template.SourceTimestamp; }
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)] public DateTime SourceTimestamp { get; set; }
    }

    /// <summary>
    /// Adds nothing to ConditionModel. OPC UA Part 9 DialogConditionType adds the DialogState,
    /// Prompt, ResponseOptionSet and Respond method.
    /// </summary>
    public class DialogConditionModel : ConditionModel
    {
        public DialogConditionModel() : this(null) { }
        public DialogConditionModel(DialogConditionModel template, DummyArgument dummy = null) : base(template) { }
    }

    /// <summary>
    /// Derives from BaseEventModel and has no alarm state. In OPC UA Part 12 this type is a subtype
    /// of SystemOffNormalAlarmType.
    /// </summary>
    public class TrustListOutOfDateAlarmModel : BaseEventModel
    {
        public TrustListOutOfDateAlarmModel() : this(null) { }
        public TrustListOutOfDateAlarmModel(TrustListOutOfDateAlarmModel template, DummyArgument dummy = null) : base(template) { }
    }

    /// <summary>
    /// Derives from BaseEventModel and has no alarm state. In OPC UA Part 12 this type is a subtype
    /// of SystemOffNormalAlarmType and adds the certificate's expiration date.
    /// </summary>
    public class CertificateExpirationAlarmModel : BaseEventModel
    {
        public CertificateExpirationAlarmModel() : this(null) { }
        public CertificateExpirationAlarmModel(CertificateExpirationAlarmModel template, DummyArgument dummy = null) : base(template) { }
    }

    /// <summary>
    /// Adds nothing to FileModel. OPC UA Part 5 gives AddressSpaceFileType an ExportNamespace
    /// method.
    /// </summary>
    public class AddressSpaceFileModel : FileModel
    {
        public AddressSpaceFileModel() : this(null) { }
        public AddressSpaceFileModel(AddressSpaceFileModel template, DummyArgument dummy = null) : base(template) { }
    }


    /// <summary>A data type as the server describes it to itself: its name, id and (for structures and enumerations) fields.</summary>
    public class GenericDataTypeDefinition
    {
        public string Name { get; set; }
        public NodeId DataTypeId { get; set; }
        public bool IsAbstract { get; set; }
    }

    public class GenericSimpleDataTypeDefinition : GenericDataTypeDefinition
    {
        public GenericSimpleDataTypeDefinition(string name, NodeId dataTypeId, BuiltInType builtInType) { Name = name; DataTypeId = dataTypeId; BuiltInType = builtInType; }
        public GenericSimpleDataTypeDefinition(QualifiedName name, NodeId dataTypeId, BuiltInType builtInType) : this(name?.Name, dataTypeId, builtInType) { }
        public BuiltInType BuiltInType { get; private set; }
    }

    /// <summary>A field of a structure, with the definition of its type where known.</summary>
    public class StructureFieldDataSettings : StructureFieldDataType
    {
        public bool AllowSubtypes { get; set; }
        public GenericDataTypeDefinition TypeDefinition { get; set; }
    }

    public class StructureFieldDataSettingsCollection : List<StructureFieldDataSettings>, ICloneable
    {
        public object Clone() { var c = new StructureFieldDataSettingsCollection(); c.AddRange(this); return c; }
    }

    public class GenericStructuredDataTypeDefinition : GenericDataTypeDefinition
    {
        public StructureType StructureType { get; set; }
        public GenericStructuredDataTypeDefinition SuperType { get; set; }
        public NodeId BinaryEncodingId { get; set; }
        public NodeId XmlEncodingId { get; set; }
        public NodeId JsonEncodingId { get; set; }
        public List<StructureFieldDataSettings> Fields { get; } = new List<StructureFieldDataSettings>();

        public void AddField(StructureFieldDataSettings field) => Fields.Add(field);

        public void AddField(StructureFieldDataType field, GenericDataTypeDefinition typeDefinition)
            => Fields.Add(new StructureFieldDataSettings
            {
                Name = field.Name, Description = field.Description, DataType = field.DataType, ValueRank = field.ValueRank, ArrayDimensions = field.ArrayDimensions,
                MaxStringLength = field.MaxStringLength, IsOptional = field.IsOptional, TypeDefinition = typeDefinition
            });
    }

    /// <summary>A value of an enumeration or a bit of an option set.</summary>
    public class GenericEnumerationField : EnumField { }

    /// <summary>A type whose values are named numbers: an enumeration or an option set.</summary>
    public class GenericNumberDescriptionDataTypeDefinition : GenericDataTypeDefinition
    {
        public List<GenericEnumerationField> Fields { get; } = new List<GenericEnumerationField>();
        public void AddField(GenericEnumerationField field) => Fields.Add(field);
        public void AddField(EnumField field)
            => Fields.Add(field as GenericEnumerationField ?? new GenericEnumerationField { Name = field.Name, Value = field.Value, DisplayName = field.DisplayName, Description = field.Description });
    }

    public class GenericEnumerationDataTypeDefinition : GenericNumberDescriptionDataTypeDefinition
    {
        public bool TryGetName(long value, out string name)
        {
            name = Fields.FirstOrDefault(f => f.Value == value)?.Name;
            return name != null;
        }
    }

    public class GenericOptionSetDataTypeDefinition : GenericEnumerationDataTypeDefinition
    {
        public enum Length { Byte = 0, Int32, UInt16, UInt32, UInt64, OptionSet }
        public GenericOptionSetDataTypeDefinition(Length length) { OptionSetLength = length; }
        public Length OptionSetLength { get; private set; }
        public BuiltInType BuiltInType
        {
            get
            {
                switch (OptionSetLength)
                {
                    case Length.Byte: return BuiltInType.Byte;
                    case Length.UInt16: return BuiltInType.UInt16;
                    case Length.UInt32: return BuiltInType.UInt32;
                    case Length.UInt64: return BuiltInType.UInt64;
                    case Length.Int32: return BuiltInType.Int32;
                    default: return BuiltInType.ExtensionObject;
                }
            }
        }
    }

    /// <summary>
    /// Builds the two type dictionaries of a namespace (Part 5, 5.3.4): the OPC binary schema and
    /// the XML schema of the structures and enumerations added, each as the bytes of its document.
    /// </summary>
    public class SchemaBuilder
    {
        private const string BinarySchemaUri = "http://opcfoundation.org/BinarySchema/";
        private const string XmlSchemaUri = "http://www.w3.org/2001/XMLSchema";
        private readonly List<GenericDataType> m_types = new List<GenericDataType>();

        public SchemaBuilder(string namespaceUri, string namespaceUriForSchema) { NamespaceUri = namespaceUri; NamespaceUriForSchema = namespaceUriForSchema; }
        public string NamespaceUri { get; private set; }
        public string NamespaceUriForSchema { get; private set; }
        /// <summary>The node holding the binary dictionary.</summary>
        public NodeId BinaryDictionaryId { get; set; }
        /// <summary>The node holding the XML dictionary.</summary>
        public NodeId XmlDictionaryId { get; set; }

        /// <summary>Adds a type; one of the same name replaces it.</summary>
        public void Add(GenericDataType dataType)
        {
            if (dataType == null) throw new ArgumentNullException(nameof(dataType));
            m_types.RemoveAll(t => t.Name?.Name == dataType.Name?.Name);
            m_types.Add(dataType);
        }

        /// <summary>The schema name of a field's type: built-in types by their schema's names, types of this dictionary with tns:, others with ua:.</summary>
        private string TypeName(GenericDataType type, bool binary)
        {
            if (type == null) return "ua:Variant";
            if (type.TypeClass != GenericDataTypeClass.Simple)
                return (type.Name?.Namespace == NamespaceUriForSchema ? "tns:" : "ua:") + type.Name?.Name;
            switch (type.BuiltInType)
            {
                case BuiltInType.Boolean: return binary ? "opc:Boolean" : "xs:boolean";
                case BuiltInType.SByte: return binary ? "opc:SByte" : "xs:byte";
                case BuiltInType.Byte: return binary ? "opc:Byte" : "xs:unsignedByte";
                case BuiltInType.Int16: return binary ? "opc:Int16" : "xs:short";
                case BuiltInType.UInt16: return binary ? "opc:UInt16" : "xs:unsignedShort";
                case BuiltInType.Int32: return binary ? "opc:Int32" : "xs:int";
                case BuiltInType.UInt32: return binary ? "opc:UInt32" : "xs:unsignedInt";
                case BuiltInType.Int64: return binary ? "opc:Int64" : "xs:long";
                case BuiltInType.UInt64: return binary ? "opc:UInt64" : "xs:unsignedLong";
                case BuiltInType.Float: return binary ? "opc:Float" : "xs:float";
                case BuiltInType.Double: return binary ? "opc:Double" : "xs:double";
                case BuiltInType.String: return binary ? "opc:CharArray" : "xs:string";
                case BuiltInType.DateTime: return binary ? "opc:DateTime" : "xs:dateTime";
                case BuiltInType.ByteString: return binary ? "opc:ByteString" : "xs:base64Binary";
                case BuiltInType.Guid: return binary ? "opc:Guid" : "ua:Guid";
                default: return "ua:" + type.BuiltInType;
            }
        }

        /// <summary>The OPC binary type dictionary of the types added so far, UTF-8 encoded.</summary>
        public byte[] GetBinaryDictionary()
        {
            System.Xml.Linq.XNamespace opc = BinarySchemaUri;
            var root = new System.Xml.Linq.XElement(opc + "TypeDictionary",
                new System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xmlns + "opc", BinarySchemaUri),
                new System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xmlns + "ua", Namespaces.OpcUa),
                new System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xmlns + "tns", NamespaceUriForSchema),
                new System.Xml.Linq.XAttribute("DefaultByteOrder", "LittleEndian"),
                new System.Xml.Linq.XAttribute("TargetNamespace", NamespaceUriForSchema),
                new System.Xml.Linq.XElement(opc + "Import", new System.Xml.Linq.XAttribute("Namespace", Namespaces.OpcUa)));
            foreach (var type in m_types)
            {
                if (type is GenericStructureDataType s)
                {
                    var element = new System.Xml.Linq.XElement(opc + "StructuredType", new System.Xml.Linq.XAttribute("Name", s.Name.Name), new System.Xml.Linq.XAttribute("BaseType", "ua:ExtensionObject"));
                    var optional = Enumerable.Range(0, s.Count).Select(i => s[i]).Where(f => f.IsOptional).ToList();
                    foreach (var f in optional)
                        element.Add(new System.Xml.Linq.XElement(opc + "Field", new System.Xml.Linq.XAttribute("Name", f.Name + "Specified"), new System.Xml.Linq.XAttribute("TypeName", "opc:Bit")));
                    if (optional.Count > 0 && optional.Count % 32 != 0)
                        element.Add(new System.Xml.Linq.XElement(opc + "Field", new System.Xml.Linq.XAttribute("Name", "Reserved1"), new System.Xml.Linq.XAttribute("TypeName", "opc:Bit"), new System.Xml.Linq.XAttribute("Length", 32 - optional.Count % 32)));
                    for (int ii = 0; ii < s.Count; ii++)
                    {
                        var f = s[ii];
                        if (f.ValueRank >= 0)
                            element.Add(new System.Xml.Linq.XElement(opc + "Field", new System.Xml.Linq.XAttribute("Name", "NoOf" + f.Name), new System.Xml.Linq.XAttribute("TypeName", "opc:Int32")));
                        var field = new System.Xml.Linq.XElement(opc + "Field", new System.Xml.Linq.XAttribute("Name", f.Name), new System.Xml.Linq.XAttribute("TypeName", TypeName(f.TypeDescription, true)));
                        if (f.ValueRank >= 0) field.Add(new System.Xml.Linq.XAttribute("LengthField", "NoOf" + f.Name));
                        if (f.IsOptional) field.Add(new System.Xml.Linq.XAttribute("SwitchField", f.Name + "Specified"));
                        element.Add(field);
                    }
                    root.Add(element);
                }
                else if (type is GenericEnumeratedDataType e)
                {
                    var element = new System.Xml.Linq.XElement(opc + "EnumeratedType", new System.Xml.Linq.XAttribute("Name", e.Name.Name), new System.Xml.Linq.XAttribute("LengthInBits", 32));
                    foreach (var entry in e)
                        element.Add(new System.Xml.Linq.XElement(opc + "EnumeratedValue", new System.Xml.Linq.XAttribute("Name", entry.Name), new System.Xml.Linq.XAttribute("Value", entry.Value)));
                    root.Add(element);
                }
            }
            return System.Text.Encoding.UTF8.GetBytes(new System.Xml.Linq.XDocument(root).ToString());
        }

        /// <summary>The XML schema of the types added so far, UTF-8 encoded.</summary>
        public byte[] GetXmlDictionary()
        {
            System.Xml.Linq.XNamespace xs = XmlSchemaUri;
            var root = new System.Xml.Linq.XElement(xs + "schema",
                new System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xmlns + "xs", XmlSchemaUri),
                new System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xmlns + "ua", Namespaces.OpcUaXsd),
                new System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xmlns + "tns", NamespaceUriForSchema),
                new System.Xml.Linq.XAttribute("targetNamespace", NamespaceUriForSchema),
                new System.Xml.Linq.XAttribute("elementFormDefault", "qualified"),
                new System.Xml.Linq.XElement(xs + "import", new System.Xml.Linq.XAttribute("namespace", Namespaces.OpcUaXsd)));
            foreach (var type in m_types)
            {
                if (type is GenericStructureDataType s)
                {
                    var sequence = new System.Xml.Linq.XElement(xs + "sequence");
                    for (int ii = 0; ii < s.Count; ii++)
                    {
                        var f = s[ii];
                        string typeName = TypeName(f.TypeDescription, false);
                        if (f.ValueRank >= 0) typeName = typeName.StartsWith("xs:") ? "ua:ListOf" + typeName.Substring(3, 1).ToUpperInvariant() + typeName.Substring(4) : typeName.Insert(typeName.IndexOf(':') + 1, "ListOf");
                        var element = new System.Xml.Linq.XElement(xs + "element", new System.Xml.Linq.XAttribute("name", f.Name), new System.Xml.Linq.XAttribute("type", typeName), new System.Xml.Linq.XAttribute("minOccurs", 0));
                        if (f.ValueRank >= 0 || typeName == "xs:string" || f.TypeDescription?.TypeClass == GenericDataTypeClass.Structured || typeName.StartsWith("ua:") && f.TypeDescription?.TypeClass != GenericDataTypeClass.Enumeration) element.Add(new System.Xml.Linq.XAttribute("nillable", "true"));
                        sequence.Add(element);
                    }
                    root.Add(new System.Xml.Linq.XElement(xs + "complexType", new System.Xml.Linq.XAttribute("name", s.Name.Name), sequence));
                    root.Add(new System.Xml.Linq.XElement(xs + "element", new System.Xml.Linq.XAttribute("name", s.Name.Name), new System.Xml.Linq.XAttribute("type", "tns:" + s.Name.Name)));
                }
                else if (type is GenericEnumeratedDataType e)
                {
                    var restriction = new System.Xml.Linq.XElement(xs + "restriction", new System.Xml.Linq.XAttribute("base", "xs:string"));
                    foreach (var entry in e)
                        restriction.Add(new System.Xml.Linq.XElement(xs + "enumeration", new System.Xml.Linq.XAttribute("value", entry.Name + "_" + entry.Value)));
                    root.Add(new System.Xml.Linq.XElement(xs + "simpleType", new System.Xml.Linq.XAttribute("name", e.Name.Name), restriction));
                    root.Add(new System.Xml.Linq.XElement(xs + "element", new System.Xml.Linq.XAttribute("name", e.Name.Name), new System.Xml.Linq.XAttribute("type", "tns:" + e.Name.Name)));
                }
            }
            return System.Text.Encoding.UTF8.GetBytes(new System.Xml.Linq.XDocument(root).ToString());
        }
    }

    /// <summary>A browse path built up of names (with their namespace URIs where given), as model child settings name children.</summary>
    public class PathBuilder : IEnumerable<AbsoluteName>
    {
        private readonly List<AbsoluteName> m_names = new List<AbsoluteName>();
        public void Add(AbsoluteName name) { if (name != null) m_names.Add(name); }
        public void Add(string name) => m_names.Add(new AbsoluteName(null, name));
        public void Add(QualifiedName name, NamespaceTable namespaceUris = null) => m_names.Add(new AbsoluteName(namespaceUris?.GetString(name.NamespaceIndex), name.Name));
        public void Add(IEnumerable<AbsoluteName> names) { if (names != null) m_names.AddRange(names); }
        public int Count => m_names.Count;
        public AbsoluteName[] ToArray() => m_names.ToArray();
        public QualifiedPath ToQualifiedPath(IList<string> namespaceUris) => ToQualifiedPath(namespaceUris as NamespaceTable ?? new NamespaceTable(namespaceUris ?? Array.Empty<string>()));
        public QualifiedPath ToQualifiedPath(NamespaceTable namespaceUris) => new QualifiedPath(AbsoluteName.ToQualifiedNames(m_names, namespaceUris));
        public IEnumerator<AbsoluteName> GetEnumerator() => m_names.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A browse name with its namespace as a URI, independent of any namespace table.</summary>
    public class AbsoluteName
    {
        public AbsoluteName(string namespaceUri, string name) { NamespaceUri = namespaceUri; Name = name; }
        public string NamespaceUri { get; private set; }
        public string Name { get; private set; }

        private static ushort IndexOf(NamespaceTable table, string uri)
        {
            int index = table.GetIndex(uri ?? Namespaces.OpcUa);
            if (index < 0) throw new StatusException(StatusCodes.BadNodeIdUnknown, "The namespace {0} is not known.", uri);
            return (ushort)index;
        }

        public static QualifiedName[] ToQualifiedNames(IList<AbsoluteName> names, NamespaceTable namespaceUris)
            => (names ?? new AbsoluteName[0]).Select(n => new QualifiedName(n.Name, IndexOf(namespaceUris, n.NamespaceUri))).ToArray();

        /// <summary>Parses "/1:A/2:B", whose namespace indexes refer to pathNamespaces, into names of the server's table.</summary>
        public static QualifiedName[] ToQualifiedNames(string browsePath, StringTable pathNamespaces, NamespaceTable namespaceUris)
        {
            var result = new List<QualifiedName>();
            foreach (var name in QualifiedPath.Parse(browsePath))
            {
                string uri = pathNamespaces != null && name.NamespaceIndex < pathNamespaces.Count ? pathNamespaces[name.NamespaceIndex] : namespaceUris.GetString(name.NamespaceIndex);
                result.Add(new QualifiedName(name.Name, IndexOf(namespaceUris, uri)));
            }
            return result.ToArray();
        }
    }

    public class StateMachineEventArgs<TState, TTransition> : EventArgs
    {
        public StateMachineEventArgs(TState oldState, TState newState, TTransition transition) { OldState = oldState; NewState = newState; Transition = transition; }
        public TState OldState { get; private set; }
        public TState NewState { get; private set; }
        public TTransition Transition { get; private set; }
    }


}

namespace NormeTra.UaServer
{
    /// <summary>Interpolation of history values at a time (Part 13): stepped keeps the earlier value, sloped draws a line to the later one.</summary>
    public static class AggregateCalculator
    {
        public static DataValue SteppedInterpolate(DateTime time, DataValue before)
        {
            if (before == null) return new DataValue(new StatusCode(StatusCodes.BadNoData)) { SourceTimestamp = time };
            return new DataValue(before.WrappedValue, new StatusCode(StatusCode.IsGood(before.StatusCode) ? StatusCodes.Good : StatusCodes.UncertainSubNormal)) { SourceTimestamp = time };
        }

        public static DataValue SlopedInterpolate(DateTime time, DataValue before, DataValue after)
        {
            if (before == null || after == null || after.SourceTimestamp <= before.SourceTimestamp) return SteppedInterpolate(time, before);
            try
            {
                double v0 = Convert.ToDouble(before.Value, System.Globalization.CultureInfo.InvariantCulture), v1 = Convert.ToDouble(after.Value, System.Globalization.CultureInfo.InvariantCulture);
                double f = (time - before.SourceTimestamp).TotalMilliseconds / (after.SourceTimestamp - before.SourceTimestamp).TotalMilliseconds;
                // The result is Good whatever the status of before and after, and it carries no
                // Interpolated historian bit. Part 13 sets that bit on interpolated values and
                // makes them Uncertain when a bounding value is not good.
                return new DataValue(new Variant(v0 + (v1 - v0) * f)) { SourceTimestamp = time };
            }
            catch (Exception e) when (e is InvalidCastException || e is FormatException) { return SteppedInterpolate(time, before); }
        }
    }
}
