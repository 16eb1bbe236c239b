/*
 * Adds and deletes nodes and references in the address space held by this node manager, with the
 * m_nodes dictionary guarded by m_lock. AddNode validates a request in stages, builds the node
 * through a Create helper chosen by node class, stores the result, links reverse references, and
 * then runs hooks and optional persistence. DeleteNode gathers a node with its child instances and
 * removes them along with their configured attributes and monitored items. It also strips
 * references that point back at them and gives affected monitored items a bad status. AddReference
 * and DeleteReference keep HasModellingRule and HasTypeDefinition as properties of instance nodes
 * rather than as stored references. The empty virtual hooks and the HasAccessTo methods let a
 * subclass observe changes, persist them or change permission rules.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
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
        #region INodeManagementManager Members

        /// <summary>
        /// Checks stop at the first failure and each returns its own status code, so nothing is
        /// created or stored unless every check passes; on any failure assignedNodeId stays null.
        /// m_lock is taken only briefly for lookups and again for the insert, not across the whole
        /// call.
        /// </summary>
        public StatusCode AddNode(RequestContext context, AddNodeSettings settings, out NodeId assignedNodeId)
        {
            assignedNodeId = null;

            if (context == null)
            {
                throw new ArgumentNullException(nameof(context));
            }

            if (settings == null)
            {
                throw new ArgumentNullException(nameof(settings));
            }

            NodeAttributes attributes = settings.Attributes;
            // Attributes of an unknown class give Unspecified. No case in the switch below matches
            // it, so the switch refuses it.
            NodeClass nodeClass = NodeClassFromAttributes(attributes);

            // Type nodes (ObjectType, VariableType, ReferenceType, DataType) must hang below a
            // supertype through HasSubtype, and no other class may use HasSubtype. For example, a
            // DataType with no parent returns BadParentNodeIdInvalid, and an Object added with
            // HasSubtype returns BadReferenceNotAllowed. Unspecified has no bits in the mask, so
            // unknown attributes take the else branch and can already be refused there.
            if ((nodeClass & (NodeClass.ObjectType | NodeClass.VariableType | NodeClass.ReferenceType | NodeClass.DataType)) != 0)
            {
                if (NodeId.IsNull(settings.ParentNodeId))
                {
                    return StatusCodes.BadParentNodeIdInvalid;
                }

                if (settings.ReferenceTypeId != ReferenceTypeIds.HasSubtype)
                {
                    return StatusCodes.BadReferenceTypeIdInvalid;
                }
            }
            else
            {
                if (settings.ReferenceTypeId == ReferenceTypeIds.HasSubtype)
                {
                    return StatusCodes.BadReferenceNotAllowed;
                }
            }

            BrowseHandle parent = null;

            // The parent is resolved through the server's root node manager rather than this
            // manager's m_nodes. Together with the later check on ReferenceTypeId, a parent and a
            // reference type must be given together or both left null.
            if (!NodeId.IsNull(settings.ParentNodeId))
            {
                if (StatusCode.IsBad(m_server.RootNodeManager.GetBrowseHandle(context, null, settings.ParentNodeId, out parent)))
                {
                    return StatusCodes.BadParentNodeIdInvalid;
                }

                if (NodeId.IsNull(settings.ReferenceTypeId))
                {
                    return StatusCodes.BadReferenceTypeIdInvalid;
                }
            }

            if (!NodeId.IsNull(settings.ReferenceTypeId))
            {
                // Only NodeClass is requested from the internal client; the id must name an
                // existing ReferenceType node.
                NodeMetadata referenceTypeMetadata = Server.InternalClient.GetNodeMetadata(context, settings.ReferenceTypeId, NodeMetadataMask.NodeClass, NodeClass.ReferenceType);

                if (referenceTypeMetadata == null || referenceTypeMetadata.NodeClass != NodeClass.ReferenceType)
                {
                    return StatusCodes.BadReferenceTypeIdInvalid;
                }

                if (NodeId.IsNull(settings.ParentNodeId))
                {
                    return StatusCodes.BadParentNodeIdInvalid;
                }
            }

            // A type definition must match the new node's class: an ObjectType only for an Object
            // and a VariableType only for a Variable. For example, a Variable with an ObjectType
            // definition returns BadTypeDefinitionInvalid.
            if (!NodeId.IsNull(settings.TypeDefinitionId))
            {
                NodeMetadata typeDefinitionMetadata = Server.InternalClient.GetNodeMetadata(context, settings.TypeDefinitionId, NodeMetadataMask.NodeClass, NodeClass.ObjectType | NodeClass.VariableType);

                if (typeDefinitionMetadata == null || (typeDefinitionMetadata.NodeClass & (NodeClass.ObjectType | NodeClass.VariableType)) == 0)
                {
                    return StatusCodes.BadTypeDefinitionInvalid;
                }

                if (typeDefinitionMetadata.NodeClass == NodeClass.ObjectType && nodeClass != NodeClass.Object)
                {
                    return StatusCodes.BadTypeDefinitionInvalid;
                }

                if (typeDefinitionMetadata.NodeClass == NodeClass.VariableType && nodeClass != NodeClass.Variable)
                {
                    return StatusCodes.BadTypeDefinitionInvalid;
                }
            }

            // A method declaration is accepted only for a Method node. A BrowseName that is given
            // must equal the declaration's browse name, while a null BrowseName passes. The first
            // two failures report BadTypeDefinitionInvalid.
            if (!NodeId.IsNull(settings.MethodDeclarationId))
            {
                NodeMetadata methodDeclarationMetadata = Server.InternalClient.GetNodeMetadata(context, settings.MethodDeclarationId, NodeMetadataMask.NodeClass | NodeMetadataMask.BrowseName, NodeClass.Method);

                if (methodDeclarationMetadata == null || (methodDeclarationMetadata.NodeClass & NodeClass.Method) == 0)
                {
                    return StatusCodes.BadTypeDefinitionInvalid;
                }

                if (nodeClass != NodeClass.Method)
                {
                    return StatusCodes.BadTypeDefinitionInvalid;
                }

                if (settings.BrowseName != null && settings.BrowseName != methodDeclarationMetadata.BrowseName)
                {
                    return StatusCodes.BadBrowseNameInvalid;
                }
            }

            NodeId nodeId = settings.RequestedNodeId;

            // A requested id must be unused in m_nodes and must lie in one of this manager's
            // namespaces; both are read under m_lock. A null requested id skips these checks and
            // is passed on as it is.
            if (!NodeId.IsNull(nodeId))
            {
                lock (m_lock)
                {
                    if (m_nodes.ContainsKey(nodeId))
                    {
                        return StatusCodes.BadNodeIdExists;
                    }

                    if (!NamespaceIndexes.Contains(nodeId.NamespaceIndex))
                    {
                        return StatusCodes.BadNodeIdInvalid;
                    }
                }

                // A numeric identifier of 0 asks for a generated id. CreateNodeId derives it from
                // the parent, browse name and node class, inside the requested namespace.
                if (nodeId.IdType == IdType.Numeric && (uint)nodeId.Identifier == 0)
                {
                    nodeId = CreateNodeId(settings.ParentNodeId, settings.BrowseName, nodeClass, nodeId.NamespaceIndex);
                }
            }

            AccessRestrictionType namespaceDefaultAccessRestrictions;

            // When the namespace has default access restrictions, the request context must satisfy
            // them. Without a requested id the default namespace's restrictions are used.
            if (TryGetDefaultAccessRestrictions(nodeId != null ? nodeId.NamespaceIndex : DefaultNamespaceIndex, out namespaceDefaultAccessRestrictions) &&
                !context.EvaluateAccessRestriction(namespaceDefaultAccessRestrictions))
            {
                return StatusCodes.BadSecurityModeInsufficient;
            }

            // Permission is judged through the parent, so a caller other than the server's own
            // context is refused when no parent was given.
            if (!HasAccessToAddNode(context, parent, settings.ReferenceTypeId, settings.TypeDefinitionId))
            {
                return StatusCodes.BadUserAccessDenied;
            }

            List<Node> nodesToAdd = null;
            NamespaceTable namespaceUris = m_server.NamespaceUris;

            // Only Object, Variable and Method nodes receive a reference type and combined
            // children settings. The type classes get neither, because their HasSubtype link was
            // already enforced above.
            switch (nodeClass)
            {
                case NodeClass.Object:
                    {
                        nodesToAdd = CreateObjectNode(context, parent, settings.ReferenceTypeId, settings.TypeDefinitionId, nodeId, settings.BrowseName, (ObjectAttributes)attributes, settings.GetCombinedChildrenSettings(namespaceUris));
                        break;
                    }

                case NodeClass.Variable:
                    {
                        nodesToAdd = CreateVariableNode(context, parent, settings.ReferenceTypeId, settings.TypeDefinitionId, nodeId, settings.BrowseName, (VariableAttributes)attributes, settings.GetCombinedChildrenSettings(namespaceUris));
                        break;
                    }

                case NodeClass.Method:
                    {
                        nodesToAdd = CreateMethodNode(context, parent, settings.ReferenceTypeId, settings.MethodDeclarationId, nodeId, settings.BrowseName, (MethodAttributes)attributes, settings.GetCombinedChildrenSettings(namespaceUris));
                        break;
                    }

                case NodeClass.View:
                    {
                        nodesToAdd = CreateViewNode(context, parent, settings.ReferenceTypeId, nodeId, settings.BrowseName, (ViewAttributes)attributes);
                        break;
                    }

                case NodeClass.ObjectType:
                    {
                        nodesToAdd = CreateObjectTypeNode(context, parent, nodeId, settings.BrowseName, (ObjectTypeAttributes)attributes);
                        break;
                    }

                case NodeClass.VariableType:
                    {
                        nodesToAdd = CreateVariableTypeNode(context, parent, nodeId, settings.BrowseName, (VariableTypeAttributes)attributes);
                        break;
                    }

                case NodeClass.DataType:
                    {
                        nodesToAdd = CreateDataTypeNode(context, parent, nodeId, settings.BrowseName, (DataTypeAttributes)attributes);
                        break;
                    }

                case NodeClass.ReferenceType:
                    {
                        nodesToAdd = CreateReferenceTypeNode(context, parent, nodeId, settings.BrowseName, (ReferenceTypeAttributes)attributes);
                        break;
                    }

                default:
                    {
                        return StatusCodes.BadNodeClassInvalid;
                    }
            }

            // BeforeNodesAdded runs while the nodes are not yet in m_nodes. AfterNodesAdded runs
            // after insertion and after AddReverseReferences, both outside m_lock.
            BeforeNodesAdded(context, nodesToAdd);

            lock (m_lock)
            {
                foreach (Node node in nodesToAdd)
                {
                    // The indexer assigns rather than calling Add, so an entry with the same id
                    // would be replaced instead of raising an exception.
                    m_nodes[node.NodeId] = node;
                }
            }

            AddReverseReferences(context, nodesToAdd);
            AfterNodesAdded(context, nodesToAdd);
            // The first node in the helper's list is reported as the assigned id.
            assignedNodeId = nodesToAdd[0].NodeId;

            // Persistence is opt-in per request: every node in the list goes to PersistAddedNode
            // only when Persistent is set.
            if (settings.Persistent)
            {
                foreach (Node node in nodesToAdd)
                {
                    PersistAddedNode(context, node);
                }
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// IsInstanceOfType also matches derived types and the first matching check wins, so a
        /// derived attributes class maps to the earliest base class in this order. Null attributes
        /// match nothing and give Unspecified.
        /// </summary>
        private static NodeClass NodeClassFromAttributes(NodeAttributes attributes)
        {
            NodeClass nodeClass = NodeClass.Unspecified;
            if (typeof(ObjectAttributes).IsInstanceOfType(attributes))
            {
                nodeClass = NodeClass.Object;
            }
            else if (typeof(VariableAttributes).IsInstanceOfType(attributes))
            {
                nodeClass = NodeClass.Variable;
            }
            else if (typeof(MethodAttributes).IsInstanceOfType(attributes))
            {
                nodeClass = NodeClass.Method;
            }
            else if (typeof(ViewAttributes).IsInstanceOfType(attributes))
            {
                nodeClass = NodeClass.View;
            }
            else if (typeof(ObjectTypeAttributes).IsInstanceOfType(attributes))
            {
                nodeClass = NodeClass.ObjectType;
            }
            else if (typeof(VariableTypeAttributes).IsInstanceOfType(attributes))
            {
                nodeClass = NodeClass.VariableType;
            }
            else if (typeof(ReferenceTypeAttributes).IsInstanceOfType(attributes))
            {
                nodeClass = NodeClass.ReferenceType;
            }
            else if (typeof(DataTypeAttributes).IsInstanceOfType(attributes))
            {
                nodeClass = NodeClass.DataType;
            }
            return nodeClass;
        }

        /// <summary>
        /// The server's own context may add anywhere. Any other caller needs a parent whose
        /// namespace has default role permissions granting AddNode to one of its roles. With no
        /// parent, or no such permissions, the result is false.
        /// </summary>
        protected virtual bool HasAccessToAddNode(RequestContext context, BrowseHandle parent, NodeId referenceTypeId, NodeId typeDefinitionId)
        {
            if (context.IsDefaultServerContext)
            {
                return true;
            }

            if (parent != null && TryGetDefaultRolePermissions(parent.NodeId.NamespaceIndex, out IRolePermissions rolePermissions))
            {
                return rolePermissions.HasAccess(context.RoleIds, PermissionTypeDataType.AddNode);
            }

            return false;
        }

        /// <summary>
        /// Empty here; AddNode calls it for each created node, and only when the request is marked
        /// Persistent.
        /// </summary>
        protected virtual void PersistAddedNode(RequestContext context, Node node)
        {
        }

        /// <summary>
        /// For the server context, an id not held in m_nodes still returns Good after running the
        /// hooks on an empty list. Other callers are refused earlier with BadUserAccessDenied,
        /// because HasAccessToDeleteNode rejects unknown ids.
        /// </summary>
        public StatusCode DeleteNode(RequestContext context, NodeId nodeId, bool deleteTargetReferences)
        {
            if (NodeId.IsNull(nodeId))
            {
                return StatusCodes.BadNodeIdInvalid;
            }

            if (!HasAccessToDeleteNode(context, nodeId))
            {
                return StatusCodes.BadUserAccessDenied;
            }

            List<Node> nodesToDelete = new List<Node>();
            Node node = null;

            lock (m_lock)
            {
                if (m_nodes.TryGetValue(nodeId, out node))
                {
                    // Node access checks apply to the requested node only; the children collected
                    // with it are removed without their own check.
                    if (CannotPassNodeAccessChecks(context, node, false, out StatusCode error))
                    {
                        return error;
                    }

                    CollectNodesToDelete(node, nodesToDelete);
                }
            }

            BeforeNodesDeleted(context, nodesToDelete);

            List<DataMonitoredItem> itemsToUnpublish = new List<DataMonitoredItem>();

            // Each node is removed from m_nodes under m_lock. Reference cleanup on other nodes and
            // the AfterDeleteReference hook then run with the lock released between steps.
            foreach (Node nodeToDelete in nodesToDelete)
            {
                List<ReferenceNode> unsureReferences = null;

                lock (m_lock)
                {
                    m_nodes.Remove(nodeToDelete.NodeId);

                    // Remove configured nodes and stop monitoring
                    for (uint attributeId = Attributes.NodeId; attributeId < 27; attributeId++)
                    {
                        // The loop walks attribute ids from NodeId up to, but not including, 27,
                        // and drops any configured entry for each. Monitored items are collected
                        // only for attributes that are valid for the node's class.
                        var nodeAttributeId = new NodeAttributeId(nodeToDelete.NodeId, attributeId);
                        m_configuredNodes.Remove(nodeAttributeId);

                        if (Attributes.IsValid(nodeToDelete.NodeClass, attributeId))
                        {
                            List<DataMonitoredItem> items = new List<DataMonitoredItem>();

                            // Data items are looked up first, and sampled items are checked only
                            // when an attribute has none. Sampled items are also stopped in
                            // m_samplingManager.
                            if (m_dataMonitoredItems.TryGetValue(nodeAttributeId, out items))
                            {
                                itemsToUnpublish.AddRange(items);
                            }
                            else if (m_sampledDataMonitoredItems.TryGetValue(nodeAttributeId, out items))
                            {
                                // Unpublish sampled values
                                itemsToUnpublish.AddRange(items);

                                foreach (DataMonitoredItem item in items)
                                {
                                    m_samplingManager.StopMonitoring(item.ItemHandle);
                                }
                            }
                        }
                    }
                }

                // Delete references to nodes
                if (deleteTargetReferences)
                {
                    // Each local reference of the deleted node is removed from its target in the
                    // opposite direction. A forward reference A→B is stored on B as an inverse
                    // pointing to A, which is why !IsInverse is passed. Null and absolute targets
                    // cannot be looked up by NodeId here and are skipped.
                    foreach (ReferenceNode reference in nodeToDelete.FindAllReferences())
                    {
                        if (NodeId.IsNull(reference.TargetId) || reference.TargetId.IsAbsolute)
                        {
                            continue;
                        }

                        Node target = null;

                        lock (m_lock)
                        {
                            // A target not held in m_nodes cannot be edited here, so its reference
                            // is queued for the cross-reference cleanup below.
                            if (!m_nodes.TryGetValue((NodeId)reference.TargetId, out target))
                            {
                                if (unsureReferences == null)
                                {
                                    unsureReferences = new List<ReferenceNode>();
                                }

                                unsureReferences.Add(reference);
                                continue;
                            }

                            target.RemoveReference(reference.ReferenceTypeId, !reference.IsInverse, nodeToDelete.NodeId);
                        }

                        if (target != null)
                        {
                            // The hook runs outside m_lock, after the target's reference was
                            // removed.
                            AfterDeleteReference(context, target, reference.ReferenceTypeId, !reference.IsInverse, nodeToDelete.NodeId);
                        }
                    }
                }

                // Deletes references that could not
                // be safely deleted above.
                if (unsureReferences != null)
                {
                    // Targets held elsewhere are cleaned through m_crossReferences, keyed by the
                    // deleted node and the remote target id.
                    foreach (var reference in unsureReferences)
                    {
                        m_crossReferences.RemoveIncomingReferences(nodeToDelete.NodeId, (NodeId)reference.TargetId);
                    }
                }
            }

            // Unpublish affected items
            var value = new DataValue
            {
                StatusCode = StatusCodes.BadNodeIdUnknown,
                ServerTimestamp = DateTime.UtcNow
            };

            // Every collected item receives the same DataValue carrying BadNodeIdUnknown and the
            // deletion time. This happens outside m_lock, so subscribers see a bad status for the
            // removed node.
            foreach (DataMonitoredItem item in itemsToUnpublish)
            {
                item.Callback(context, item.ItemHandle, value, false);
            }

            // Unlike AddNode, persisting deletions depends on no flag: PersistDeletedNode runs for
            // every collected node, after AfterNodesDeleted.
            AfterNodesDeleted(context, nodesToDelete);

            foreach (Node nodeToDelete in nodesToDelete)
            {
                PersistDeletedNode(context, nodeToDelete);
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Walks depth first: the node is added, then each local target that is an InstanceNode
        /// whose ParentNodeId equals this node is collected recursively. The scan for an equal id
        /// keeps a node from being added twice and stops cycles. Example: Object A with child
        /// Variable B (parent A) and an Organizes reference to C (parent X) yields [A, B], and C
        /// stays. C# locks are reentrant, so the recursive calls can take m_lock again.
        /// </summary>
        protected void CollectNodesToDelete(Node node, List<Node> nodesToDelete)
        {
            lock (m_lock)
            {
                foreach (Node current in nodesToDelete)
                {
                    if (current.NodeId == node.NodeId)
                    {
                        return;
                    }
                }

                nodesToDelete.Add(node);

                foreach (ReferenceNode reference in node.FindAllReferences())
                {
                    if (NodeId.IsNull((NodeId)reference.TargetId) ||
                        reference.TargetId.IsAbsolute)
                    {
                        continue;
                    }

                    // Delete child nodes as well
                    Node target = null;
                    if (m_nodes.TryGetValue((NodeId)reference.TargetId, out target) &&
                        target is InstanceNode instance &&
                        instance.ParentNodeId == node.NodeId)
                    {
                        CollectNodesToDelete(instance, nodesToDelete);
                    }
                }
            }
        }

        /// <summary>
        /// For callers other than the server context, a node missing from memory is refused;
        /// otherwise the node's own DeleteNode permission decides.
        /// </summary>
        protected virtual bool HasAccessToDeleteNode(RequestContext context, NodeId nodeToDelete)
        {
            if (context.IsDefaultServerContext)
            {
                return true;
            }

            Node node = FindInMemoryNode(nodeToDelete);

            return node != null && HasAccess(context, node, PermissionTypeDataType.DeleteNode);
        }

        protected virtual void PersistDeletedNode(RequestContext context, Node node)
        {
        }

        /// <summary>
        /// All four node hooks are empty here. AddNode calls the Added pair around insertion, and
        /// DeleteNode calls BeforeNodesDeleted before removal and AfterNodesDeleted after monitored
        /// items were notified, each with the full list including children.
        /// </summary>
        protected virtual void BeforeNodesAdded(RequestContext context, IList<Node> nodes)
        {
        }

        protected virtual void AfterNodesAdded(RequestContext context, IList<Node> nodes)
        {
        }

        protected virtual void BeforeNodesDeleted(RequestContext context, IList<Node> nodes)
        {
        }

        protected virtual void AfterNodesDeleted(RequestContext context, IList<Node> nodes)
        {
        }

        /// <summary>
        /// AddReference calls this from its finally block whenever the source node was found. That
        /// includes calls where a later check returned an error, or where the reference was stored
        /// as a modelling rule or type definition.
        /// </summary>
        protected virtual void AfterAddReference(RequestContext context, Node node, NodeId referenceTypeId,
            bool isInverse, ExpandedNodeId targetId)
        {
        }

        /// <summary>
        /// DeleteReference calls this in the same way. DeleteNode calls it once for each local
        /// target that lost its reference back to the deleted node, passing the target as node.
        /// </summary>
        protected virtual void AfterDeleteReference(RequestContext context, Node node, NodeId referenceTypeId,
            bool isInverse, ExpandedNodeId targetId)
        {
        }

        /// <summary>
        /// The access check runs before the source lookup and outside m_lock;
        /// HasAccessToAddReference finds the node itself through FindInMemoryNode.
        /// </summary>
        public StatusCode AddReference(RequestContext context, NodeId sourceNodeId, NodeId referenceTypeId,
            bool isInverse, ExpandedNodeId targetNodeId, bool addBiDirectional)
        {
            if (!HasAccessToAddReference(context, sourceNodeId, referenceTypeId, isInverse))
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                {
                    TraceBase<TraceServerModuleInfo>.Info(
                        "AddReference failed StatusCode BadUserAccessDenied, SourceNode {0}, TargetNode {1}, ReferenceType {2}",
                        sourceNodeId, targetNodeId, referenceTypeId);
                }

                return StatusCodes.BadUserAccessDenied;
            }

            Node source = null;

            try
            {
                lock (m_lock)
                {
                    if (!m_nodes.TryGetValue(sourceNodeId, out source))
                    {
                        if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                        {
                            TraceBase<TraceServerModuleInfo>.Info(
                                "AddReference failed StatusCode BadNodeIdInvalid, SourceNode {0}, TargetNode {1}, ReferenceType {2}",
                                sourceNodeId, targetNodeId, referenceTypeId);
                        }

                        return StatusCodes.BadNodeIdInvalid;
                    }

                    if (CannotPassNodeAccessChecks(context, source, false, out StatusCode error))
                    {
                        if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                        {
                            TraceBase<TraceServerModuleInfo>.Info(
                                $"AddReference failed with StatusCode {error}, SourceNode {sourceNodeId}, TargetNode {targetNodeId}, ReferenceType {referenceTypeId}");
                        }

                        return error;
                    }

                    // Forward HasModellingRule and HasTypeDefinition are not stored as references.
                    // The target is converted with the server's namespace table and written to the
                    // instance's property, replacing any previous value. These paths return early,
                    // so no reverse reference is added and PersistAddedReference is not called.
                    if (!isInverse && referenceTypeId == ReferenceTypeIds.HasModellingRule)
                    {
                        InstanceNode instance = source as InstanceNode;

                        if (instance == null)
                        {
                            return StatusCodes.BadReferenceTypeIdInvalid;
                        }

                        instance.ModellingRuleId = targetNodeId.ToNodeId(Server.NamespaceUris);
                        return StatusCodes.Good;
                    }

                    if (!isInverse && referenceTypeId == ReferenceTypeIds.HasTypeDefinition)
                    {
                        InstanceNode instance = source as InstanceNode;

                        if (instance == null)
                        {
                            if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                            {
                                TraceBase<TraceServerModuleInfo>.Info(
                                    "AddReference failed StatusCode BadReferenceTypeIdInvalid, SourceNode {0}, TargetNode {1}, ReferenceType {2}",
                                    sourceNodeId, targetNodeId, referenceTypeId);
                            }

                            return StatusCodes.BadReferenceTypeIdInvalid;
                        }

                        instance.TypeDefinitionId = targetNodeId.ToNodeId(Server.NamespaceUris);
                        return StatusCodes.Good;
                    }

                    // A forward HasNotifier, or a subtype of it, is also registered with
                    // AddNotifier, passing the target and the source, before the reference is
                    // stored.
                    if (!isInverse && Server.TypeManager.IsTypeOf(referenceTypeId, ReferenceTypeIds.HasNotifier))
                    {
                        AddNotifier((NodeId)targetNodeId, new NodeId[] { sourceNodeId });
                    }

                    source.AddReference(referenceTypeId, isInverse, (ExpandedNodeId)targetNodeId, false);
                }
            }
            finally
            {
                if (source != null)
                {
                    AfterAddReference(context, source, referenceTypeId, isInverse, targetNodeId);
                }
            }

            // Only a non-absolute target gets a reverse entry, and only when addBiDirectional is
            // set. The reference is passed as seen from the source.
            if (!targetNodeId.IsAbsolute & addBiDirectional)
            {
                var lrb = new ReferenceNode
                {
                    ReferenceTypeId = referenceTypeId,
                    IsInverse = isInverse,
                    TargetId = targetNodeId
                };
                AddReverseReference(context, source, lrb);
            }

            // Ordinary references are persisted unconditionally; unlike AddNode, there is no
            // Persistent flag.
            PersistAddedReference(context, source, new ReferenceNode
            {
                ReferenceTypeId = referenceTypeId,
                IsInverse = isInverse,
                TargetId = targetNodeId
            });
            return StatusCodes.Good;
        }

        /// <summary>
        /// Same rule as for deleting nodes, using the AddReference permission of the source node.
        /// referenceTypeId and isInverse are not read here.
        /// </summary>
        protected virtual bool HasAccessToAddReference(RequestContext context, NodeId sourceId, NodeId referenceTypeId, bool isInverse)
        {
            if (context.IsDefaultServerContext)
            {
                return true;
            }

            Node node = FindInMemoryNode(sourceId);

            return node != null && HasAccess(context, node, PermissionTypeDataType.AddReference);
        }

        protected virtual void PersistAddedReference(RequestContext context, Node node, ReferenceNode reference)
        {
        }

        /// <summary>
        /// Entry and exit are traced from an outer try/finally, so the exit line is written on
        /// every return path, early errors included. Unlike AddReference, the source is looked up
        /// first and the access check runs inside m_lock.
        /// </summary>
        public StatusCode DeleteReference(RequestContext context, NodeId sourceNodeId, NodeId referenceTypeId,
            bool isInverse, ExpandedNodeId targetNodeId, bool deleteBiDirectional)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.DeleteReference()");
            }

            try
            {
                if (NodeId.IsNull(sourceNodeId))
                {
                    return StatusCodes.BadNodeIdInvalid;
                }

                Node source = null;

                try
                {
                    lock (m_lock)
                    {
                        if (!m_nodes.TryGetValue(sourceNodeId, out source))
                        {
                            return StatusCodes.BadNodeIdInvalid;
                        }

                        if (!HasAccessToDeleteReference(context, sourceNodeId, referenceTypeId, isInverse))
                        {
                            return StatusCodes.BadUserAccessDenied;
                        }

                        if (CannotPassNodeAccessChecks(context, source, false, out StatusCode error))
                        {
                            return error;
                        }

                        // Removing a forward HasModellingRule clears the property; targetNodeId is
                        // not compared.
                        if (!isInverse && referenceTypeId == ReferenceTypeIds.HasModellingRule)
                        {
                            InstanceNode instance = source as InstanceNode;

                            if (instance == null)
                            {
                                return StatusCodes.BadReferenceTypeIdInvalid;
                            }

                            instance.ModellingRuleId = null;

                            return StatusCodes.Good;
                        }

                        // Removing a forward HasTypeDefinition falls back to a base type instead
                        // of null: BaseObjectType for an Object and BaseDataVariableType for a
                        // Variable. Any other instance class keeps its value, and the call returns
                        // Good in every case.
                        if (!isInverse && referenceTypeId == ReferenceTypeIds.HasTypeDefinition)
                        {
                            InstanceNode instance = source as InstanceNode;

                            if (instance == null)
                            {
                                return StatusCodes.BadReferenceTypeIdInvalid;
                            }

                            switch (instance.NodeClass)
                            {
                                case NodeClass.Object:
                                    instance.TypeDefinitionId = NormeTra.UaBase.ObjectTypeIds.BaseObjectType;
                                    break;

                                case NodeClass.Variable:
                                    instance.TypeDefinitionId = NormeTra.UaBase.VariableTypeIds.BaseDataVariableType;
                                    break;
                            }

                            return StatusCodes.Good;
                        }

                        source.RemoveReference(referenceTypeId, isInverse, targetNodeId);
                    }
                }
                finally
                {
                    // This runs whenever the source was found, even if the permission or node
                    // access check then failed.
                    if (source != null)
                    {
                        AfterDeleteReference(context, source, referenceTypeId, isInverse, targetNodeId);
                    }
                }

                // The opposite entry is removed through the server's root node manager with the
                // direction flipped. deleteBiDirectional is passed as false so the call does not
                // bounce back. For example, deleting forward Organizes A→B also removes the
                // inverse Organizes on B pointing to A. The returned status is ignored.
                if (!targetNodeId.IsAbsolute & deleteBiDirectional)
                {
                    Server.RootNodeManager.DeleteReference(context, (NodeId)targetNodeId, referenceTypeId, !isInverse, sourceNodeId, false);
                }

                PersistDeletedReference(context, source, new ReferenceNode
                {
                    ReferenceTypeId = referenceTypeId,
                    IsInverse = isInverse,
                    TargetId = targetNodeId
                });
                return StatusCodes.Good;
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.DeleteReference()");
                }
            }
        }

        /// <summary>
        /// Same rule as for adding references, using the RemoveReference permission of the source
        /// node.
        /// </summary>
        protected virtual bool HasAccessToDeleteReference(RequestContext context, NodeId sourceId, NodeId referenceTypeId, bool isInverse)
        {
            if (context.IsDefaultServerContext)
            {
                return true;
            }

            Node node = FindInMemoryNode(sourceId);

            return node != null && HasAccess(context, node, PermissionTypeDataType.RemoveReference);
        }

        protected virtual void PersistDeletedReference(RequestContext context, Node node, ReferenceNode reference)
        {
        }

        #endregion

        #region INodeAccessInfoFactory Members

        /// <summary>
        /// Created on first read, so the getter does not return null.
        /// </summary>
        public NodeIdGenerationSettings NodeIdGenerationSettings
        {
            get
            {
                if (m_nodeIdGenerationSettings == null)
                {
                    m_nodeIdGenerationSettings = new NodeIdGenerationSettings();
                }

                return m_nodeIdGenerationSettings;
            }
        }

        #endregion

        /// <summary>
        /// The root entry of the hierarchy, keyed by default(QualifiedPath), holds the type node
        /// itself. bbd, a NodeId-to-path dictionary, is shared by both calls.
        /// CollectInstanceDeclarations runs first and CollectInstanceReferences second, so the
        /// second call sees what the first recorded.
        /// </summary>
        private FullyInstantiatedType BrowseInstanceDeclarations(RequestContext context, TypeNode typeNode)
        {
            FullyInstantiatedType fullyInstantiated = new FullyInstantiatedType
            {
                // Add root element
                Hierarchy =
                {
                    { default(QualifiedPath), new FullyInstantiatedInstance(default(QualifiedPath), null, false, typeNode) }
                }
            };
            var bbd = new Dictionary<NodeId, QualifiedPath>();
            CollectInstanceDeclarations(context, typeNode.NodeId, default(QualifiedPath), fullyInstantiated, bbd);
            CollectInstanceReferences(context, fullyInstantiated, bbd);
            return fullyInstantiated;
        }
    }
}
