/*
 * Keeps an in-memory OPC UA address space for one or more namespaces and binds .NET model objects
 * to its nodes. The constructor and AddNamespaceUri register the namespaces with the server's root
 * node manager and keep URIs and indexes in two parallel arrays. ImportUaNodeset overloads read a
 * nodeset from a resource, file or stream, register any namespaces it adds, then hand the nodes to
 * Import, which stores them and sends their references to the type manager and to
 * reverse-reference handling. LinkModelToNode resolves each model mapping to a node and records it
 * in the configuration and condition tables. UnlinkModelFromNode removes those entries, and the
 * HasAccess overloads decide permissions. m_lock guards the shared dictionaries and the namespace
 * arrays.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using NormeTra.UaBase;
using NormeTra.UaSchema;

namespace NormeTra.UaServer
{
    /// <summary>
    /// A node manager that keeps its nodes in memory and supports model mapping.
    /// </summary>
    public partial class BaseNodeManager :
        IDisposable,
        IObjectMappingManager,
        IUserAccessManager,
        IAdvancedNodeManager,
        IEventManagerEx,
        IEventManager,
        INotifierManagerCallback,
        IConditionMethods,
        IAlarmConditionMethods,
        IAcknowledgeableConditionMethods,
        IShelvedStateMachineMethods,
        IHistoryReadDataManager,
        IHistoryUpdateDataManager,
        IHistoryReadEventManager,
        IHistoryUpdateEventManager,
        IIOManager,
        IMethodManager,
        IModelManager,
        INodeAccessInfoFactory,
        INodeManagementManager,
        IDefinitionHelper,
        INodeManagerEx,
        INodeManager
    {
        /// <summary>
        /// The server is never null after construction, because the constructor throws on a null
        /// argument.
        /// </summary>
        private readonly ServerManager m_server;
        /// <summary>
        /// All in-memory nodes, keyed by NodeId. Import fills it, a later import of the same id
        /// replaces the entry, and every access here holds m_lock.
        /// </summary>
        private readonly Dictionary<NodeId, Node> m_nodes;
        private readonly CrossReferenceManager m_crossReferences;
        private IDataSamplingManager m_samplingManager;
        /// <summary>
        /// One entry per node and attribute pair that LinkModelToNode bound to a model member.
        /// Linking the same pair again overwrites the entry, and UnlinkModelFromNode removes it.
        /// </summary>
        private readonly Dictionary<NodeAttributeId, NodeAttributeConfiguration> m_configuredNodes;
        private readonly Dictionary<NodeAttributeId, List<DataMonitoredItem>> m_dataMonitoredItems;
        private readonly Dictionary<NodeAttributeId, List<DataMonitoredItem>> m_sampledDataMonitoredItems;
        private readonly Dictionary<NodeId, List<EventMonitoredItem>> m_eventMonitoredItems;
        private readonly Dictionary<NodeId, SynchronizableMethodDispatcher> m_methodDispatchers;
        /// <summary>
        /// Parallel to m_namespaceIndexes: the URI at position i was registered with the server
        /// under the index at position i.
        /// </summary>
        private string[] m_namespaceUris;
        private ushort[] m_namespaceIndexes;
        /// <summary>
        /// A position in m_namespaceIndexes, not a server namespace index. The
        /// DefaultNamespaceIndex property maps between the two.
        /// </summary>
        private int m_defaultNamespaceIndex;
        /// <summary>
        /// Created on first use by LinkModelToNode when a condition model is mapped, so it stays
        /// null until then.
        /// </summary>
        private Dictionary<NodeId, SynchronizableCondition> m_conditions;
        private Dictionary<ushort, AccessRestrictionType> m_defaultAccessRestrictions;
        private Dictionary<ushort, IRolePermissions> m_defaultRolePermissions;
        private Dictionary<ushort, NamespaceMetadataModel> m_namespaceMetaData;
        private readonly Dictionary<NodeAttributeId, ModelWriteInterceptor> m_modelWriteInterceptor;
        protected internal bool RolePermissionsEvaluated;
        private Dictionary<string, SchemaBuilder> m_dictionaries;
        private readonly NotifierManager m_notifiers;
        public bool DisableAttributeReadAccessCheck;
        private NodeIdGenerationSettings m_nodeIdGenerationSettings;
        /// <summary>
        /// Guards m_nodes, m_configuredNodes, m_conditions and the swap of the namespace arrays.
        /// Callers outside the class get it through InMemoryNodeLock.
        /// </summary>
        private readonly object m_lock = new object();
        private readonly Dictionary<NodeId, GenericDataTypeDefinition> m_genericDataTypeDefinitions = new Dictionary<NodeId, GenericDataTypeDefinition>();

        /// <summary>
        /// Creates a node manager and registers it for the given namespaces.
        /// </summary>
        public BaseNodeManager(ServerManager server, params string[] namespaceUris)
        {
            // The server is needed right away below to build the helper managers and to register
            // namespaces, so a null value is rejected before any field is set.
            if (server == null)
            {
                throw new ArgumentNullException("server");
            }

            m_server = server;
            m_nodes = new Dictionary<NodeId, Node>();
            m_crossReferences = new CrossReferenceManager(server, this);
            m_samplingManager = new DataSamplingManager(server);
            m_configuredNodes = new Dictionary<NodeAttributeId, NodeAttributeConfiguration>();
            m_dataMonitoredItems = new Dictionary<NodeAttributeId, List<DataMonitoredItem>>();
            m_sampledDataMonitoredItems = new Dictionary<NodeAttributeId, List<DataMonitoredItem>>();
            m_eventMonitoredItems = new Dictionary<NodeId, List<EventMonitoredItem>>();
            m_notifiers = new NotifierManager(server, this, new NotifierCallback(this));
            m_methodDispatchers = new Dictionary<NodeId, SynchronizableMethodDispatcher>();
            // The caller's array is kept as it is, not copied. With no URIs both namespace arrays
            // stay null, and DefaultNamespaceIndex then returns 0.
            m_namespaceUris = namespaceUris;

            if (namespaceUris != null)
            {
                m_namespaceIndexes = new ushort[namespaceUris.Length];

                for (int ii = 0; ii < namespaceUris.Length; ii++)
                {
                    // Each URI is registered with the root node manager, and the index it returns
                    // is stored at the same position. Example: URIs {a, b} registered as 3 and 4
                    // give indexes {3, 4}.
                    m_namespaceIndexes[ii] = server.RootNodeManager.AddNodeManager(namespaceUris[ii], this);
                }
            }

            m_modelWriteInterceptor = new Dictionary<NodeAttributeId, ModelWriteInterceptor>();
        }

        /// <summary>
        /// Standard dispose pattern: the managed sampling manager is released and finalization is
        /// suppressed.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // The field is set to null after disposal, so a second Dispose call does nothing.
            if (disposing && m_samplingManager != null)
            {
                m_samplingManager.Dispose();
                m_samplingManager = null;
            }
        }

        /// <summary>
        /// The permissions used for nodes that have none of their own.
        /// </summary>
        public INodeAccessInfo DefaultPermissions { get; set; }

        public ushort[] NamespaceIndexes
        {
            get { return m_namespaceIndexes; }
        }

        public string[] NamespaceUris
        {
            get { return m_namespaceUris; }
        }

        /// <summary>
        /// The getter turns the stored position into a server index. The setter looks the index up
        /// in the array and stores its position. Example: indexes {3, 5}. Setting 5 stores position
        /// 1 and the getter returns 5. Setting 7 is not found, falls back to position 0, and the
        /// getter returns 3.
        /// </summary>
        public ushort DefaultNamespaceIndex
        {
            get
            {
                // The bounds check covers a null array and a position that is out of range, and
                // returns namespace 0 in both cases.
                if (m_namespaceIndexes != null && m_namespaceIndexes.Length > m_defaultNamespaceIndex)
                {
                    return m_namespaceIndexes[m_defaultNamespaceIndex];
                }

                return 0;
            }

            set
            {
                if (m_namespaceIndexes != null)
                {
                    for (int ii = 0; ii < m_namespaceIndexes.Length; ii++)
                    {
                        if (m_namespaceIndexes[ii] == value)
                        {
                            m_defaultNamespaceIndex = ii;
                            return;
                        }
                    }
                }

                m_defaultNamespaceIndex = 0;
            }
        }

        public bool DisableMappingNamespaceMetadata { get; set; }

        public ServerManager Server
        {
            get { return m_server; }
        }

        /// <summary>
        /// Callers that enumerate InMemoryNodes or change nodes from outside should hold this lock,
        /// because it is the same object that guards m_nodes here.
        /// </summary>
        public object InMemoryNodeLock
        {
            get { return m_lock; }
        }

        /// <summary>
        /// A live view of the dictionary values, not a copy. Enumerating it while Import adds nodes
        /// can throw InvalidOperationException unless InMemoryNodeLock is held.
        /// </summary>
        protected IEnumerable<Node> InMemoryNodes
        {
            get { return m_nodes.Values; }
        }

        /// <summary>
        /// Adds a namespace to the node manager and returns its index.
        /// </summary>
        public ushort AddNamespaceUri(string namespaceUri)
        {
            // An empty URI is rejected the same way as null, with ArgumentNullException.
            if (string.IsNullOrEmpty(namespaceUri))
            {
                throw new ArgumentNullException("namespaceUri");
            }

            lock (m_lock)
            {
                // A URI this manager already owns is not registered again. The result is its index
                // in the server's namespace table.
                if (NamespaceUris != null && NamespaceUris.Contains(namespaceUri))
                {
                    return (ushort)Server.NamespaceUris.IndexOf(namespaceUri);
                }
            }

            // This registration runs outside the lock. The root manager's result is not used here,
            // and the index is taken from the second call further down.
            Server.RootNodeManager.AddNodeManager(namespaceUri, this);

            List<string> namespaceUris = new List<string>();

            // The arrays are read again under the lock because another caller may have added the
            // URI after the first check.
            lock (m_lock)
            {
                if (m_namespaceUris != null)
                {
                    for (int ii = 0; ii < m_namespaceUris.Length; ii++)
                    {
                        if (m_namespaceUris[ii] == namespaceUri)
                        {
                            return (ushort)ii;
                        }
                    }

                    namespaceUris.AddRange(m_namespaceUris);
                }
            }

            // New arrays are built one element longer than the current ones. Existing positions
            // keep their values, so the stored default position stays valid.
            namespaceUris.Add(namespaceUri);
            ushort[] namespaceIndexes = new ushort[namespaceUris.Count];

            lock (m_lock)
            {
                if (m_namespaceIndexes != null)
                {
                    for (int ii = 0; ii < m_namespaceIndexes.Length; ii++)
                    {
                        namespaceIndexes[ii] = m_namespaceIndexes[ii];
                    }
                }
            }

            // The last slot holds the index the root manager returns for the new URI. It lines up
            // with the URI appended to the list above.
            namespaceIndexes[namespaceIndexes.Length - 1] = Server.RootNodeManager.AddNodeManager(namespaceUri, this);

            // Both arrays are replaced together, never changed in place. Anyone holding the old
            // array reference keeps a consistent older snapshot.
            lock (m_lock)
            {
                m_namespaceIndexes = namespaceIndexes;
                m_namespaceUris = namespaceUris.ToArray();
            }

            return namespaceIndexes[namespaceIndexes.Length - 1];
        }

        /// <summary>
        /// A NodeId counts as invalid when its identifier is empty for its type: numeric 0, a null
        /// or empty string, Guid.Empty, or a null or zero-length opaque byte array. Any other
        /// IdType is treated as valid.
        /// </summary>
        protected virtual bool IsNodeIdInvalid(NodeId nodeId)
        {
            bool invalid = false;

            switch (nodeId.IdType)
            {
                case IdType.Numeric:
                    invalid = (uint)nodeId.Identifier == 0u;
                    break;

                case IdType.String:
                    invalid = string.IsNullOrEmpty((string)nodeId.Identifier);
                    break;

                case IdType.Guid:
                    invalid = (Guid)nodeId.Identifier == Guid.Empty;
                    break;

                case IdType.Opaque:
                    invalid = nodeId.Identifier == null || ((byte[])nodeId.Identifier).Length == 0;
                    break;
            }

            return invalid;
        }

        /// <summary>
        /// Applies the same identifier rules as the NodeId overload, here to an ExpandedNodeId. The
        /// namespace URI and server index are not checked.
        /// </summary>
        protected virtual bool IsNodeIdInvalid(ExpandedNodeId nodeId)
        {
            bool invalid = false;

            switch (nodeId.IdType)
            {
                case IdType.Numeric:
                    invalid = (uint)nodeId.Identifier == 0u;
                    break;

                case IdType.String:
                    invalid = string.IsNullOrEmpty((string)nodeId.Identifier);
                    break;

                case IdType.Guid:
                    invalid = (Guid)nodeId.Identifier == Guid.Empty;
                    break;

                case IdType.Opaque:
                    invalid = nodeId.Identifier == null || ((byte[])nodeId.Identifier).Length == 0;
                    break;
            }

            return invalid;
        }

        /// <summary>
        /// Links the members of a model instance to the nodes below the root node.
        /// </summary>
        public ModelHandle LinkModelToNode(NodeId rootId, object instance, object syncLock, IModelMapper mapper, double minimumSamplingInterval, bool useValuesFromAddressspace = false)
        {
            // Program-flow tracing brackets the call, and the finally block writes the exit trace
            // even when mapping throws.
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.LinkModelToNode(NodeId={0})", rootId);
            }

            try
            {
                // The mapper is chosen in this order: the argument, then the instance itself if it
                // implements IModelMapper, then a new default ModelMapper.
                if (mapper == null)
                {
                    mapper = instance as IModelMapper;

                    if (mapper == null)
                    {
                        mapper = new ModelMapper();
                    }
                }

                // The handle's Mappings list gives one entry for each model member to bind. Each
                // entry is resolved to a node one at a time below.
                ModelHandle handle = mapper.GetModelHandle(m_server.NamespaceUris, instance);
                List<MappedNode> mappedNodes = new List<MappedNode>(handle.Mappings.Count);

                foreach (ModelMapping mapping in handle.Mappings)
                {
                    // A mapping with no browse path binds to the root node itself.
                    NodeId targetId = rootId;

                    // Each browse-path element becomes a forward hierarchical step, subtypes
                    // included. Example: path [Motor, Speed] follows rootId → Motor → Speed.
                    if (mapping.BrowsePath != null && mapping.BrowsePath.Length != 0)
                    {
                        RelativePath relativePath = new RelativePath();

                        foreach (QualifiedName browseName in mapping.BrowsePath)
                        {
                            relativePath.Elements.Add(new RelativePathElement()
                            {
                                ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
                                IsInverse = false,
                                IncludeSubtypes = true,
                                TargetName = browseName
                            });
                        }

                        BrowsePathResult result = new BrowsePathResult();
                        StatusCode error = Translate(m_server.DefaultRequestContext, rootId, relativePath, 0u, result);
                        // The target is cleared first, so a failed translation leaves it null and
                        // the mapping is skipped. That mapping is not added to the handle's user
                        // data and gets no NodeId.
                        targetId = null;

                        // Only the first target is used, and only when it is a local node. A
                        // target that is an absolute ExpandedNodeId on another server is ignored.
                        if (StatusCode.IsGood(error) && StatusCode.IsGood(result.StatusCode) && result.Targets.Count > 0 && !result.Targets[0].TargetId.IsAbsolute)
                        {
                            targetId = (NodeId)result.Targets[0].TargetId;
                        }
                    }

                    if (targetId != (NodeId)null)
                    {
                        mapping.NodeId = targetId;
                        mapping.StatusCode = (StatusCode)StatusCodes.Good;

                        // For Value mappings the requested sampling interval is written into the
                        // node's MinimumSamplingInterval attribute. This uses a write context with
                        // no user identity, and nothing happens if the attribute handle cannot be
                        // obtained.
                        if (mapping.AttributeId == Attributes.Value)
                        {
                            NodeAttributeHandle samplingHandle = null;
                            RequestContext writeContext = new RequestContext(m_server, (string[])null, (UserIdentity)null, ServiceType.Write, (SecureChannelContext)null);

                            if (StatusCode.IsGood(GetNodeHandle(writeContext, targetId, Attributes.MinimumSamplingInterval, out samplingHandle)))
                            {
                                Write(writeContext, samplingHandle, (string)null, new DataValue() { WrappedValue = new Variant(minimumSamplingInterval) });
                            }

                            // With useValuesFromAddressspace set, a non-null value already held by
                            // the in-memory variable node is pushed into the model. The model then
                            // starts from the address-space value instead of its own.
                            if (useValuesFromAddressspace)
                            {
                                Node node = FindInMemoryNode(targetId);

                                if (node != null)
                                {
                                    VariableNode variable = node as VariableNode;

                                    if (variable != null)
                                    {
                                        if (!variable.Value.IsNull)
                                        {
                                            mapper.SetValue(Server.DefaultRequestContext, mapping, new DataValue() { WrappedValue = variable.Value });
                                        }
                                    }
                                }
                            }
                        }

                        // Reads and writes through this mapping lock syncLock if one is given, and
                        // the model instance itself otherwise.
                        MappedNode mappedNode = new MappedNode()
                        {
                            Lock = syncLock == null ? instance : syncLock,
                            Mapper = mapper,
                            Mapping = mapping
                        };

                        lock (m_lock)
                        {
                            NodeAttributeConfiguration configuration = new NodeAttributeConfiguration() { HandleType = 1u, HandleData = mappedNode };
                            Node existingNode = null;

                            // If the node is already in memory, it is attached to the
                            // configuration so the node object does not have to be looked up
                            // again.
                            if (m_nodes.TryGetValue(targetId, out existingNode))
                            {
                                configuration.Node = existingNode;
                            }

                            m_configuredNodes[new NodeAttributeId(targetId, mapping.AttributeId)] = configuration;

                            // Mapped condition models get default wiring: a missing NodeId is
                            // taken from the mapping, and missing method handlers point to this
                            // manager. For alarms, the shelving state machine also points back to
                            // the alarm through UserData.
                            ConditionModel condition = mapping.Instance as ConditionModel;

                            if (condition != null)
                            {
                                if (condition.NodeId == (NodeId)null)
                                {
                                    condition.NodeId = mapping.NodeId;
                                }

                                if (condition.ConditionMethods == null)
                                {
                                    condition.ConditionMethods = this;
                                }

                                AcknowledgeableConditionModel acknowledgeable = mapping.Instance as AcknowledgeableConditionModel;

                                if (acknowledgeable != null && acknowledgeable.ConditionMethods == null)
                                {
                                    acknowledgeable.ConditionMethods = this;
                                }

                                AlarmConditionModel alarm = mapping.Instance as AlarmConditionModel;

                                if (alarm != null && alarm.ShelvingState != null && alarm.ShelvingState.ShelvedStateMachineMethods == null)
                                {
                                    alarm.ShelvingState.ShelvedStateMachineMethods = this;
                                    alarm.ShelvingState.UserData = alarm;
                                }

                                if (m_conditions == null)
                                {
                                    m_conditions = new Dictionary<NodeId, SynchronizableCondition>();
                                }

                                // The condition is registered under the resolved node id together
                                // with the mapping's lock. Mapping the same node again replaces
                                // the entry.
                                m_conditions[mappedNode.Mapping.NodeId] = new SynchronizableCondition() { SyncObject = mappedNode.Lock, Condition = condition };
                            }
                        }

                        mappedNodes.Add(mappedNode);
                    }
                }

                // UnlinkModelFromNode reads this list back, so the returned handle must be kept
                // for unlinking.
                handle.UserData = mappedNodes;
                // The root node is associated with the model instance through SetNodeUserData.
                SetNodeUserData(rootId, instance);
                return handle;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.LinkModelToNode()");
                }
            }
        }

        /// <summary>
        /// Removes the links created by LinkModelToNode.
        /// </summary>
        public void UnlinkModelFromNode(NodeId rootId, ModelHandle handle)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.UnlinkModelFromNode(NodeId={0})", rootId);
            }

            try
            {
                // The handle must come from LinkModelToNode. With any other UserData the cast
                // yields null and the foreach throws NullReferenceException.
                foreach (MappedNode mappedNode in handle.UserData as List<MappedNode>)
                {
                    lock (m_lock)
                    {
                        // Only the configuration entries and condition registrations are removed.
                        // Values already written to the model and the NodeIds or method handlers
                        // assigned to condition models stay as they are.
                        m_configuredNodes.Remove(new NodeAttributeId(mappedNode.Mapping.NodeId, mappedNode.Mapping.AttributeId));

                        if (m_conditions != null)
                        {
                            m_conditions.Remove(mappedNode.Mapping.NodeId);
                        }
                    }
                }
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.UnlinkModelFromNode()");
                }
            }
        }

        /// <summary>
        /// Every reference is reported as being in the view, whatever the view or the reference.
        /// </summary>
        public bool IsReferenceInView(RequestContext context, ViewHandle view, BrowseHandle sourceHandle, NodeId referenceTypeId, bool isInverse, ExpandedNodeId targetId)
        {
            return true;
        }

        /// <summary>
        /// Checks are tried in order, and the first one that applies decides. The default server
        /// context and administrators are allowed. Next come the node's own role permissions, then
        /// the default role permissions of its namespace, then the node's legacy permissions, then
        /// DefaultPermissions when the node has none.
        /// </summary>
        private bool HasAccess(RequestContext context, Node node, PermissionTypeDataType type)
        {
            if (context.IsDefaultServerContext || context.UserIdentity != null && context.UserIdentity.IsAdministrator)
            {
                return true;
            }

            if (node != null)
            {
                if (node.IRolePermissions != null)
                {
                    return node.IRolePermissions.HasAccess(context.RoleIds, type);
                }

                IRolePermissions defaultRolePermissions;

                if (TryGetDefaultRolePermissions(node.NodeId.NamespaceIndex, out defaultRolePermissions))
                {
                    return defaultRolePermissions.HasAccess(context.RoleIds, type);
                }

                if (node.Permissions == null)
                {
                    if (DefaultPermissions != null)
                    {
                        return DefaultPermissions.HasAccess(NodeAccessInfoUtils.PermissionTypeFromPermissionTypeDataType(type), context.ScopeIds, context.SecurityMode);
                    }
                }
                else
                {
                    return node.Permissions.HasAccess(NodeAccessInfoUtils.PermissionTypeFromPermissionTypeDataType(type), context.ScopeIds, context.SecurityMode);
                }
            }

            // When no permission source applies, or the node is null, only structural changes are
            // refused. Example: a Browse or Call check passes, but AddNode or
            // DeleteReference-style checks (AddReference, RemoveReference, DeleteNode) fail.
            return (type & (PermissionTypeDataType.AddReference | PermissionTypeDataType.RemoveReference | PermissionTypeDataType.DeleteNode | PermissionTypeDataType.AddNode)) == 0;
        }

        public virtual bool HasAccess(RequestContext context, BrowseHandle browseHandle)
        {
            Node node = browseHandle.UserData as Node;
            return HasAccess(context, node, PermissionTypeDataType.Browse);
        }

        /// <summary>
        /// A call needs Call permission on both the method node and the object it is called on.
        /// With no browse handle the object node is null, so that half is decided by the fallback
        /// rule, which allows Call.
        /// </summary>
        public virtual bool HasAccess(RequestContext context, MethodHandle methodHandle)
        {
            Node methodNode = methodHandle.UserData as Node;
            Node objectNode = null;
            BrowseHandle browseHandle = methodHandle.BrowseHandle;

            if (browseHandle != null)
            {
                objectNode = browseHandle.UserData as Node;
            }

            return HasAccess(context, methodNode, PermissionTypeDataType.Call) && HasAccess(context, objectNode, PermissionTypeDataType.Call);
        }

        public virtual bool HasAccess(RequestContext context, NodeAttributeHandle nodeHandle, UserAccessMask accessMasks)
        {
            // The node is taken from the browse handle when there is one, and from the attribute
            // handle's own UserData otherwise.
            Node node = nodeHandle.BrowseHandle != null ? nodeHandle.BrowseHandle.UserData as Node : nodeHandle.UserData as Node;
            return HasAccess(context, node, accessMasks);
        }

        /// <summary>
        /// History handles carry the node directly in UserData. A missing node is passed on as
        /// null.
        /// </summary>
        public virtual bool HasAccess(RequestContext context, HistoryDataHandle nodeHandle, UserAccessMask accessMasks)
        {
            Node node = nodeHandle.UserData as Node;
            return HasAccess(context, node, accessMasks);
        }

        public virtual bool HasAccess(RequestContext context, HistoryEventHandle nodeHandle, UserAccessMask accessMasks)
        {
            Node node = nodeHandle.UserData as Node;
            return HasAccess(context, node, accessMasks);
        }

        /// <summary>
        /// Imports a nodeset stored as an embedded resource.
        /// </summary>
        public void ImportUaNodeset(Assembly assembly, string resourcePath)
        {
            // An empty resource path is rejected like null, before any assembly lookup.
            if (string.IsNullOrEmpty(resourcePath))
            {
                throw new ArgumentNullException("resourcePath");
            }

            if (assembly == null)
            {
                // With no assembly given, the resources of the process entry assembly are
                // searched.
                assembly = Assembly.GetEntryAssembly();
            }

            Stream stream = assembly.GetManifestResourceStream(resourcePath);

            // If the exact manifest name is not found, the first resource whose name ends with the
            // path, ignoring case, is used. Example: "Model.xml" matches
            // "MyApp.Resources.Model.xml".
            if (stream == null)
            {
                foreach (string resourceName in assembly.GetManifestResourceNames())
                {
                    if (resourceName.EndsWith(resourcePath, StringComparison.OrdinalIgnoreCase))
                    {
                        stream = assembly.GetManifestResourceStream(resourceName);
                        break;
                    }
                }

                if (stream == null)
                {
                    throw new ArgumentException("Path to resource does not exist: " + resourcePath, "resourcePath");
                }
            }

            // The resource stream is disposed once the import finishes or throws.
            using (stream)
            {
                ImportUaNodeset(stream);
            }
        }

        /// <summary>
        /// Imports a nodeset from a file.
        /// </summary>
        public void ImportUaNodeset(FileInfo file)
        {
            if (file == null)
            {
                throw new ArgumentNullException("file");
            }

            // The file is opened read-only but shares read and write access, so other processes
            // can keep it open while it is imported.
            using (Stream stream = file.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                ImportUaNodeset(stream);
            }
        }

        /// <summary>
        /// Imports a nodeset from a stream.
        /// </summary>
        public void ImportUaNodeset(Stream istrm)
        {
            if (istrm == null)
            {
                throw new ArgumentNullException("istrm");
            }

            // The whole nodeset is parsed before any node is added, so a read failure leaves the
            // address space unchanged.
            UANodeSet nodeset = UANodeSet.Read(istrm);
            ImportUaNodeset(nodeset);
        }

        /// <summary>
        /// Imports the nodes of a nodeset into the node manager.
        /// </summary>
        public void ImportUaNodeset(UANodeSet nodeset)
        {
            if (nodeset == null)
            {
                throw new ArgumentNullException("nodeset");
            }

            // A separate message context is used for decoding the nodeset. It shares the server's
            // namespace table, so URIs the nodeset introduces are added to the server's table
            // directly.
            MessageContext context = new MessageContext();
            context.NamespaceUris = m_server.NamespaceUris;
            context.ServerUris = m_server.MessageContext.ServerUris;
            context.Factory = m_server.MessageContext.Factory;
            // The server limits are raised to a floor for the import. Example: a server
            // MaxArrayLength of 4096 becomes 65536, while a limit of 100000 stays 100000. Byte
            // strings, messages and strings get a floor of 16777216.
            context.MaxArrayLength = Math.Max(m_server.MessageContext.MaxArrayLength, 65536);
            context.MaxByteStringLength = Math.Max(m_server.MessageContext.MaxByteStringLength, 16777216);
            context.MaxMessageSize = Math.Max(m_server.MessageContext.MaxMessageSize, 16777216);
            context.MaxStringLength = Math.Max(m_server.MessageContext.MaxStringLength, 16777216);

            // The namespace count is recorded before import, so the loop below finds exactly the
            // URIs the nodeset added.
            int namespaceCount = context.NamespaceUris.Count;
            List<Node> nodes = new List<Node>();
            INodeAccessInfo defaultPermissions;

            // The nodeset's default permissions replace DefaultPermissions even if other
            // permissions were set earlier.
            nodeset.Import(context, nodes, this, this, out defaultPermissions);
            DefaultPermissions = defaultPermissions;

            // Every URI appended during import is claimed by this manager. Example: 4 URIs before
            // and 6 after gives AddNamespaceUri for entries 4 and 5.
            for (int ii = namespaceCount; ii < m_server.NamespaceUris.Count; ii++)
            {
                AddNamespaceUri(m_server.NamespaceUris[ii]);
            }

            Import(nodes);
        }

        /// <summary>
        /// Adds the nodes to the in-memory address space.
        /// </summary>
        public void Import(List<Node> nodes)
        {
            // Nodes that are null or have a null NodeId are skipped. A node whose id already
            // exists replaces the stored one.
            lock (m_lock)
            {
                foreach (Node node in nodes)
                {
                    if (node != null && !NodeId.IsNull(node.NodeId))
                    {
                        m_nodes[node.NodeId] = node;
                    }
                }
            }

            // References are processed after all nodes are stored, so references between nodes of
            // the same batch can find their targets. This runs outside the lock because
            // AddReverseReferences takes it itself.
            AddReverseReferences(Server.DefaultRequestContext, nodes);

            // Structure subtypes that have no definition settings get StructureDefinitionSettings
            // that point back to this manager. Structure and Union themselves are excluded.
            lock (m_lock)
            {
                foreach (Node node in nodes)
                {
                    if (node != null && !NodeId.IsNull(node.NodeId) && node.NodeClass == NodeClass.DataType)
                    {
                        DataTypeNode dataTypeNode = node as DataTypeNode;

                        // A node with NodeClass DataType is treated as a DataTypeNode here.
                        if (dataTypeNode.DataTypeDefinitionSettings == null
                            && Server.TypeManager.IsTypeOf(node.NodeId, DataTypeIds.Structure)
                            && node.NodeId != DataTypeIds.Structure
                            && node.NodeId != DataTypeIds.Union)
                        {
                            dataTypeNode.DataTypeDefinitionSettings = new StructureDefinitionSettings()
                            {
                                DataTypeNode = dataTypeNode,
                                SuperTypeId = dataTypeNode.SuperTypeId,
                                DefinitionHelper = this
                            };
                        }
                    }
                }
            }
        }

        /// <summary>
        /// For each node, its type information is registered with the server's type manager, and
        /// then each of its references is handed to AddReverseReference.
        /// </summary>
        private void AddReverseReferences(RequestContext context, List<Node> nodes)
        {
            foreach (Node node in nodes)
            {
                TypeNode typeNode = node as TypeNode;

                if (typeNode != null)
                {
                    // Every type node is registered with its supertype, even when the supertype is
                    // null. Only a non-null supertype also gets an inverse HasSubtype reference
                    // passed on.
                    NodeId superTypeId = typeNode.SuperTypeId;
                    m_server.TypeManager.RegisterType(typeNode.NodeId, superTypeId);

                    if (!NodeId.IsNull(superTypeId))
                    {
                        ReferenceNode reference = new ReferenceNode()
                        {
                            ReferenceTypeId = ReferenceTypeIds.HasSubtype,
                            IsInverse = true,
                            TargetId = (ExpandedNodeId)superTypeId
                        };

                        AddReverseReference(context, node, reference);
                    }
                }

                ReferenceTypeNode referenceTypeNode = node as ReferenceTypeNode;

                // Reference types are also registered by browse name with the type manager.
                if (referenceTypeNode != null)
                {
                    m_server.TypeManager.RegisterReferenceType(referenceTypeNode.NodeId, referenceTypeNode.BrowseName);
                }

                ObjectNode objectNode = node as ObjectNode;

                if (objectNode != null)
                {
                    lock (m_lock)
                    {
                        // An encoding object is registered against the data type found through its
                        // HasEncoding reference with the inverse flag set. Nothing is registered
                        // if no such reference exists.
                        if (objectNode.TypeDefinitionId == ObjectTypeIds.DataTypeEncodingType)
                        {
                            ReferenceNode encodingReference = objectNode.FindSingleReference(ReferenceTypeIds.HasEncoding, true, 0);

                            if (encodingReference != null)
                            {
                                m_server.TypeManager.RegisterEncoding(objectNode.NodeId, (NodeId)encodingReference.TargetId);
                            }
                        }
                    }
                }

                // The references are copied under the lock and processed outside it, so
                // AddReverseReference runs without holding m_lock.
                List<ReferenceNode> references = null;

                lock (m_lock)
                {
                    references = node.FindAllReferences();
                }

                foreach (ReferenceNode reference in references)
                {
                    AddReverseReference(context, node, reference);
                }
            }
        }
    }
}
