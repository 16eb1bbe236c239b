// Stand-in for the OPC UA SDK server's handle types: the node, method, notifier and history
// handles a node manager gives out, the per-operation handles, and the transaction handles that
// carry a service call's callback to the node managers (the engine completes writes through
// TransactionHandle.Callback and WriteCompleteEventHandler).
using System;
using System.Collections.Generic;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>What a node handle's Type says about where the node's attributes live (one numbering for the three views the node manager takes of it).</summary>
    public static class NodeHandleType
    {
        public const uint InMemory = 0, InMemoryNode = 0, Mapped = 1, MappedNode = 1, Model = 2, ExternalNode = 3, Internal = 4;
    }

    public static class NodeAttributesType
    {
        public const uint InMemory = NodeHandleType.InMemory, Variable = NodeHandleType.Mapped, VariableWrapper = NodeHandleType.Model,
            AddressSpaceWrapper = NodeHandleType.ExternalNode;
    }

    public static class BrowseHandleType
    {
        public const uint ManagerNode = NodeHandleType.InMemory;
    }

    public enum TransactionType
    {
        Unknown = 0, Read, Write, CreateMonitoredItems, ModifyMonitoredItems, DeleteMonitoredItems, SetMonitoringMode,
        Call, HistoryReadRaw, HistoryReadProcessed, HistoryReadAtTime, HistoryReadModified, HistoryReadEvent,
        HistoryUpdateData, HistoryUpdateStructureData, HistoryUpdateEvent, HistoryDeleteRaw, HistoryDeleteModified,
        HistoryDeleteAtTime, HistoryDeleteEvent, Browse, Translate, Query, CreateEventMonitoredItems,
        ModifyEventMonitoredItems, DeleteEventMonitoredItems, SetEventMonitoringMode,
        HistoryReadEvents, HistoryUpdateEvents, HistoryDeleteEvents, HistoryUpdateStructured
    }

    public delegate void ReadCompleteEventHandler(NodeAttributeOperationHandle operationHandle, object callbackData, DataValue value, bool doNotBlockThread);
    public delegate void WriteCompleteEventHandler(NodeAttributeOperationHandle operationHandle, object callbackData, StatusCode result, bool doNotBlockThread);
    public delegate void StartDataMonitoringCompleteEventHandler(NodeAttributeOperationHandle operationHandle, object callbackData, MonitoredItemHandle itemHandle, DataMonitoringResult result, bool doNotBlockThread);
    public delegate void ModifyDataMonitoringCompleteEventHandler(MonitoredItemOperationHandle operationHandle, object callbackData, DataMonitoringResult result, bool doNotBlockThread);
    public delegate void StopMonitoringCompleteEventHandler(MonitoredItemOperationHandle operationHandle, object callbackData, StatusCode result, bool complete_later);
    public delegate void SetMonitoringModeCompleteEventHandler(MonitoredItemOperationHandle operationHandle, object callbackData, StatusCode result, bool complete_later);
    public delegate void StartEventMonitoringCompleteEventHandler(NotifierOperationHandle operationHandle, object callbackData, MonitoredItemHandle itemHandle, EventMonitoringResult result, bool complete_later);
    public delegate void ModifyEventMonitoringCompleteEventHandler(MonitoredItemOperationHandle operationHandle, object callbackData, EventMonitoringResult result, bool complete_later);

    /// <summary>What every handle holds: the node, its node manager and its access manager.</summary>
    public class HandleBase
    {
        public HandleBase() { }
        public HandleBase(NodeId nodeId, INodeManager nodeManager, IUserAccessManager userAccessManager)
        {
            NodeId = nodeId; NodeManager = nodeManager; UserAccessManager = userAccessManager;
        }
        public NodeId NodeId { get; set; }
        public INodeManager NodeManager { get; set; }
        public IUserAccessManager UserAccessManager { get; set; }
        public object UserData { get; set; }
        public BrowseHandle BrowseHandle { get; set; }
        public uint Type { get; set; }
        public object NodeData { get; set; }
    }

    public class NodeAttributeHandle : HandleBase
    {
        public NodeAttributeHandle(IIOManager ioManager, INodeManager nodeManager, IUserAccessManager userAccessManager, NodeId nodeId, uint attributeId)
            : base(nodeId, nodeManager, userAccessManager)
        {
            IOManager = ioManager; AttributeId = attributeId;
        }
        public IIOManager IOManager { get; private set; }
        public uint AttributeId { get; private set; }
    }

    public class MethodHandle : HandleBase
    {
        public MethodHandle(IMethodManager methodManager, INodeManager nodeManager, IUserAccessManager userAccessManager, NodeId objectId, NodeId methodId)
            : base(objectId, nodeManager, userAccessManager)
        {
            MethodManager = methodManager; MethodId = methodId;
        }
        public IMethodManager MethodManager { get; private set; }
        public NodeId MethodId { get; private set; }
        public NodeId MethodDeclarationId { get; set; }
        public CallMethodEventHandler Dispatcher { get; set; }
        public CallAsyncMethodEventHandler AsyncDispatcher { get; set; }
        public object MethodData { get; set; }
        public SynchronizationContext SynchronizationContext { get; set; }
    }

    public class NotifierHandle : HandleBase
    {
        public NotifierHandle(IEventManager eventManager, INodeManager nodeManager, IUserAccessManager userAccessManager, NodeId notifierId)
            : base(notifierId, nodeManager, userAccessManager)
        {
            EventManager = eventManager;
        }
        public IEventManager EventManager { get; private set; }
    }

    public class HistoryDataHandle : HandleBase
    {
        public HistoryDataHandle(IHistoryReadDataManager readManager, IHistoryUpdateDataManager updateManager, INodeManager nodeManager, IUserAccessManager userAccessManager, NodeId variableId)
            : base(variableId, nodeManager, userAccessManager)
        {
            ReadManager = readManager; UpdateManager = updateManager;
        }
        public IHistoryReadDataManager ReadManager { get; private set; }
        public IHistoryUpdateDataManager UpdateManager { get; private set; }
    }

    public class HistoryEventHandle : HandleBase
    {
        public HistoryEventHandle(IHistoryReadEventManager readManager, IHistoryUpdateEventManager updateManager, INodeManager nodeManager, IUserAccessManager userAccessManager, NodeId notifierId)
            : base(notifierId, nodeManager, userAccessManager)
        {
            ReadManager = readManager; UpdateManager = updateManager;
        }
        public IHistoryReadEventManager ReadManager { get; private set; }
        public IHistoryUpdateEventManager UpdateManager { get; private set; }
    }

    public class ViewHandle : HandleBase
    {
        public ViewHandle() { }
        public ViewHandle(IViewManager viewManager, INodeManager nodeManager, IUserAccessManager userAccessManager, NodeId viewId)
            : base(viewId, nodeManager, userAccessManager)
        {
            ViewManager = viewManager;
        }
        public IViewManager ViewManager { get; set; }
        public ViewDescription View { get; set; }
    }

    /// <summary>The objects a model is linked to, and the node manager that made the link.</summary>
    public class ModelHandle
    {
        public ModelHandle() { Mappings = new List<ModelMapping>(); }
        public object Instance { get; set; }
        public IModelManager ModelManager { get; set; }
        public NodeId NodeId { get; set; }
        public List<ModelMapping> Mappings { get; set; }
        public object UserData { get; set; }
    }

    public class ModelMapping
    {
        public QualifiedName[] BrowsePath { get; set; }
        public object Instance { get; set; }
        public object MappingData { get; set; }
        public StatusCode StatusCode { get; set; }
        public string Name { get; set; }
        public NodeId NodeId { get; set; }
        public uint AttributeId { get; set; }
        public object Model { get; set; }
        public object UserData { get; set; }
    }

    /// <summary>One operation of a service call, its place in the request and the transaction it belongs to.</summary>
    public class OperationHandle
    {
        public int Index { get; set; }
        public TransactionHandle Transaction { get; set; }
    }

    public class NodeAttributeOperationHandle : OperationHandle
    {
        public NodeAttributeOperationHandle(NodeAttributeHandle nodeHandle) { NodeHandle = nodeHandle; }
        public NodeAttributeHandle NodeHandle { get; private set; }
        public NodeId NodeId => NodeHandle?.NodeId;
        public uint AttributeId => NodeHandle?.AttributeId ?? 0;
        public IIOManager IOManager => NodeHandle?.IOManager;
        public INodeManager NodeManager => NodeHandle?.NodeManager;
        public object UserData { get => NodeHandle?.UserData; }
    }

    public class MethodOperationHandle : OperationHandle
    {
        public MethodOperationHandle(MethodHandle methodHandle) { MethodHandle = methodHandle; }
        public MethodHandle MethodHandle { get; private set; }
        public NodeId ObjectId => MethodHandle?.NodeId;
        public NodeId MethodId => MethodHandle?.MethodId;
        public IMethodManager MethodManager => MethodHandle?.MethodManager;
        public CallAsyncMethodEventHandler AsyncDispatcher => MethodHandle?.AsyncDispatcher;
        public SynchronizationContext SynchronizationContext => MethodHandle?.SynchronizationContext;
    }

    public class NotifierOperationHandle : OperationHandle
    {
        public NotifierOperationHandle(NotifierHandle notifierHandle) { NotifierHandle = notifierHandle; }
        public NotifierHandle NotifierHandle { get; private set; }
        public NodeId NodeId => NotifierHandle?.NodeId;
        public IEventManager EventManager => NotifierHandle?.EventManager;
    }

    public class HistoryDataOperationHandle : OperationHandle
    {
        public HistoryDataOperationHandle(HistoryDataHandle nodeHandle) { NodeHandle = nodeHandle; }
        public HistoryDataHandle NodeHandle { get; private set; }
        public NodeId NodeId => NodeHandle?.NodeId;
        public IHistoryReadDataManager ReadManager => NodeHandle?.ReadManager;
        public IHistoryUpdateDataManager UpdateManager => NodeHandle?.UpdateManager;
    }

    public class HistoryEventOperationHandle : OperationHandle
    {
        public HistoryEventOperationHandle(HistoryEventHandle nodeHandle) { NodeHandle = nodeHandle; }
        public HistoryEventHandle NodeHandle { get; private set; }
        public NodeId NodeId => NodeHandle?.NodeId;
        public IHistoryReadEventManager ReadManager => NodeHandle?.ReadManager;
        public IHistoryUpdateEventManager UpdateManager => NodeHandle?.UpdateManager;
    }

    /// <summary>A monitored item: the node (or notifier) it samples and the id the subscription gave it.</summary>
    public class MonitoredItemHandle
    {
        public MonitoredItemHandle(NodeAttributeHandle nodeHandle, uint monitoredItemId) { NodeHandle = nodeHandle; MonitoredItemId = monitoredItemId; }
        public MonitoredItemHandle(NotifierHandle notifierHandle, uint monitoredItemId) { NotifierHandle = notifierHandle; MonitoredItemId = monitoredItemId; }
        public NodeAttributeHandle NodeHandle { get; private set; }
        public NotifierHandle NotifierHandle { get; private set; }
        public uint MonitoredItemId { get; private set; }
        public NodeId NodeId => NodeHandle != null ? NodeHandle.NodeId : NotifierHandle?.NodeId;
        public IIOManager IOManager => NodeHandle?.IOManager;
        public IEventManager EventManager => NotifierHandle?.EventManager;
        public object ItemHandle { get; set; }
        public object UserData { get; set; }
        public uint AttributeId => NodeHandle?.AttributeId ?? Attributes.EventNotifier;
        public MonitoredItemType ItemType => NotifierHandle != null ? MonitoredItemType.Event : MonitoredItemType.Data;
    }

    public class MonitoredItemOperationHandle : OperationHandle
    {
        public MonitoredItemOperationHandle(MonitoredItemHandle itemHandle) { ItemHandle = itemHandle; }
        public MonitoredItemHandle ItemHandle { get; private set; }
        public NodeAttributeHandle NodeHandle => ItemHandle?.NodeHandle;
        public NotifierHandle NotifierHandle => ItemHandle?.NotifierHandle;
        public NodeId NodeId => ItemHandle?.NodeId;
        public uint MonitoredItemId => ItemHandle?.MonitoredItemId ?? 0;
        public IIOManager IOManager => ItemHandle?.IOManager;
        public IEventManager EventManager => ItemHandle?.EventManager;
    }

    /// <summary>A service call handed to one node manager: the context and the callback that completes each operation.</summary>
    public class TransactionHandle
    {
        public TransactionHandle(RequestContext context, TransactionType transactionType, Delegate callback, object callbackData)
        {
            Context = context; TransactionType = transactionType; Callback = Named(callback); CallbackData = callbackData;
        }

        // A method group passed as Delegate arrives as a System.Action; the node managers cast the
        // callback to the *CompleteEventHandler of the same signature.
        private static Delegate Named(Delegate callback)
        {
            if (callback == null || callback.GetType().Namespace != "System") return callback;
            var parameters = callback.Method.GetParameters().Select(p => p.ParameterType);
            var type = typeof(TransactionHandle).Assembly.GetTypes().FirstOrDefault(t => t.IsSubclassOf(typeof(MulticastDelegate)) && t.Name.EndsWith("CompleteEventHandler")
                && t.GetMethod("Invoke").GetParameters().Select(p => p.ParameterType).SequenceEqual(parameters));
            return type == null ? callback : Delegate.CreateDelegate(type, callback.Target, callback.Method);
        }
        public RequestContext Context { get; private set; }
        public TransactionType TransactionType { get; private set; }
        public Delegate Callback { get; private set; }
        public object CallbackData { get; private set; }
        public uint ExpectedItemCount { get; set; }
        public object UserData { get; set; }
        public object Key { get; set; }
        public bool Done { get; set; }

        private Dictionary<Type, System.Collections.IList> m_lists;
        /// <summary>A per-type list of what the operations carry (settings, ids, callbacks), added in operation order.</summary>
        public List<T> GetList<T>()
        {
            if (m_lists == null) m_lists = new Dictionary<Type, System.Collections.IList>();
            if (!m_lists.TryGetValue(typeof(T), out var list)) m_lists[typeof(T)] = list = new List<T>((int)Math.Max(ExpectedItemCount, 1));
            return (List<T>)list;
        }
        public void Add<T>(T item) => GetList<T>().Add(item);
    }

    public class DataTransactionHandle : TransactionHandle
    {
        public DataTransactionHandle(RequestContext context, TransactionType transactionType, double maxAge, TimestampsToReturn timestampsToReturn, Delegate callback, object callbackData)
            : base(context, transactionType, callback, callbackData)
        {
            MaxAge = maxAge; TimestampsToReturn = timestampsToReturn;
        }
        public double MaxAge { get; private set; }
        public TimestampsToReturn TimestampsToReturn { get; private set; }
        public List<NodeAttributeOperationHandle> NodeHandles => GetList<NodeAttributeOperationHandle>();
        public List<MonitoredItemOperationHandle> ItemHandles => GetList<MonitoredItemOperationHandle>();
    }

    public class EventTransactionHandle : TransactionHandle
    {
        public EventTransactionHandle(RequestContext context, TransactionType transactionType, Delegate callback, object callbackData)
            : base(context, transactionType, callback, callbackData) { }
        public List<NotifierOperationHandle> NotifierHandles => GetList<NotifierOperationHandle>();
        public List<MonitoredItemOperationHandle> ItemHandles => GetList<MonitoredItemOperationHandle>();
    }

    public class HistoryDataTransactionHandle : TransactionHandle
    {
        public HistoryDataTransactionHandle(RequestContext context, TransactionType transactionType, Delegate callback, object callbackData)
            : base(context, transactionType, callback, callbackData) { }
        public TimestampsToReturn TimestampsToReturn { get; set; }
        public bool ReleaseContinuationPoints { get; set; }
        public HistoryReadDetails Details { get; set; }
        public List<HistoryDataOperationHandle> HistoryDataHandles => GetList<HistoryDataOperationHandle>();
    }

    public class HistoryEventTransactionHandle : TransactionHandle
    {
        public HistoryEventTransactionHandle(RequestContext context, TransactionType transactionType, Delegate callback, object callbackData)
            : base(context, transactionType, callback, callbackData) { }
        public TimestampsToReturn TimestampsToReturn { get; set; }
        public bool ReleaseContinuationPoints { get; set; }
        public ReadEventDetails Details { get; set; }
        public List<HistoryEventOperationHandle> HistoryEventHandles => GetList<HistoryEventOperationHandle>();
    }

    public class QueryHandle : OperationHandle
    {
        public QueryHandle(RequestContext context, ViewHandle view) { Context = context; View = view; }
        public RequestContext Context { get; private set; }
        public ViewHandle View { get; private set; }
        public object UserData { get; set; }
    }
}
