/*
 * Builds new nodes for the address space. Objects, variables and methods are expanded from a type
 * or method declaration into a whole tree of nodes, while views and type nodes are built as single
 * nodes. For instances the steps are: resolve the type into a FullyInstantiatedType, mark the
 * optional members to keep with AddNodesForSettings, drop the rest with RemoveOptionals, settle
 * the root NodeId, copy every member into a new node with CopyNodesFromHierarchy, then apply the
 * caller's attributes and link the root to its parent. The Update*Attributes helpers copy only the
 * attributes whose bit is set in SpecifiedAttributes. New NodeIds come from the CreateNodeId
 * overloads, driven by NodeIdGenerationSettings. Startup and Shutdown create and dispose the
 * shared sampling manager.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// An object that manages Nodes in an address space.
    /// </summary>
    public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager,
                                   IAdvancedNodeManager, IEventManagerEx, IEventManager,
                                   INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods,
                                   IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager,
                                   IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager,
                                   IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory,
                                   INodeManagementManager
                                 , IDefinitionHelper, INodeManagerEx
                                 , INodeManager
    {
        #region Private Methods

        /// <summary>
        /// Applies the common attributes through UpdateNodeAttributes, then applies IsAbstract only
        /// when its bit is set in the SpecifiedAttributes mask; with the bit clear, the node keeps
        /// its current value.
        /// </summary>
        private void UpdateObjectTypeAttributes(ObjectTypeNode node, ObjectTypeAttributes attributes)
        {
            UpdateNodeAttributes(node, attributes);

            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.IsAbstract) != 0)
            {
                node.IsAbstract = attributes.IsAbstract;
            }
        }

        /// <summary>
        /// Each type-specific attribute is gated by its own mask bit, so a request that sets only
        /// DisplayName leaves DataType, ValueRank, ArrayDimensions and IsAbstract as they were.
        /// </summary>
        private void UpdateVariableTypeAttributes(VariableTypeNode node, VariableTypeAttributes attributes)
        {
            UpdateNodeAttributes(node, attributes);

            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.DataType) != 0)
            {
                node.DataType = attributes.DataType;
            }

            // Changing ValueRank can invalidate the stored ArrayDimensions, so they are checked
            // against the new rank here; when ValidateArrayDimensions returns false they are
            // cleared. ValueRank is set first so a later ArrayDimensions value in the same request
            // is validated against the new rank.
            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.ValueRank) != 0)
            {
                node.ValueRank = attributes.ValueRank;

                if (!TypeUtils.ValidateArrayDimensions(node.ValueRank, node.ArrayDimensions))
                {
                    node.ArrayDimensions = null;
                }
            }

            // Requested dimensions are applied only if they pass ValidateArrayDimensions against
            // the node's ValueRank as it stands at this point. Otherwise the node keeps its
            // existing dimensions, which may already have been cleared above.
            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.ArrayDimensions) != 0 &&
                TypeUtils.ValidateArrayDimensions(node.ValueRank, attributes.ArrayDimensions))
            {
                node.ArrayDimensions = attributes.ArrayDimensions;
            }

            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.IsAbstract) != 0)
            {
                node.IsAbstract = attributes.IsAbstract;
            }
        }

        /// <summary>
        /// Data type nodes have only IsAbstract beyond the common attributes, so the mask is
        /// checked for that single bit.
        /// </summary>
        private void UpdateDataTypeAttributes(DataTypeNode node, DataTypeAttributes attributes)
        {
            UpdateNodeAttributes(node, attributes);

            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.IsAbstract) != 0)
            {
                node.IsAbstract = attributes.IsAbstract;
            }
        }

        /// <summary>
        /// Reference types add Symmetric and InverseName, and each is copied only when its bit is
        /// present. This lets a caller set InverseName without touching Symmetric.
        /// </summary>
        private void UpdateReferenceTypeAttributes(ReferenceTypeNode node, ReferenceTypeAttributes attributes)
        {
            UpdateNodeAttributes(node, attributes);

            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.IsAbstract) != 0)
            {
                node.IsAbstract = attributes.IsAbstract;
            }

            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.Symmetric) != 0)
            {
                node.Symmetric = attributes.Symmetric;
            }

            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.InverseName) != 0)
            {
                node.InverseName = attributes.InverseName;
            }
        }

        /// <summary>
        /// Instantiates an object and all its mandatory members, plus any optional members kept by
        /// childrenSettings, from the type definition. A null type defaults to BaseObjectType. The
        /// order matters: settings must be applied before RemoveOptionals, and the NodeId must be
        /// known before copying so string child ids can be derived from it. A null childrenSettings
        /// reaches CopyNodesFromHierarchy, which treats it as having no settings.
        /// </summary>
        private List<Node> CreateObjectNode(
            RequestContext context,
            BrowseHandle parent,
            NodeId referenceTypeId,
            NodeId typeDefinitionId,
            NodeId nodeId,
            QualifiedName browseName,
            ObjectAttributes attributes,
            Dictionary<QualifiedPath,ChildInstanceSettings> childrenSettings)
        {
            if (NodeId.IsNull(typeDefinitionId))
            {
                typeDefinitionId = ObjectTypeIds.BaseObjectType;
            }

            // The resolved type holds the type's members keyed by QualifiedPath. The
            // FullyInstantiatedType wrapper tracks which optional members are kept until
            // RemoveOptionals runs.
            var type = CreateFullyInstantiatedType(context, NodeClass.ObjectType, typeDefinitionId);
            var fullyInstantiatedType = new FullyInstantiatedType(type);

            // AddNodesForSettings enumerates the dictionary directly, so a null or empty map skips
            // it, and every optional member is then dropped by RemoveOptionals.
            if (childrenSettings != null && childrenSettings.Count > 0)
            {
                AddNodesForSettings(context, childrenSettings, fullyInstantiatedType);
            }

            fullyInstantiatedType.RemoveOptionals();

            // The root id is settled before copying because CopyNodesFromHierarchy uses its
            // namespace, and its string identifier when it has one, to build the children's ids.
            nodeId = CreateInstanceNodeId(nodeId, parent, browseName, NodeClass.Object);
            var nodes = CopyNodesFromHierarchy(out var rootInstance, fullyInstantiatedType, nodeId, childrenSettings);
            var root = (ObjectNode)rootInstance;

            // Runs after the copy, so the caller's browse name and attributes override whatever
            // the root took from the type definition.
            UpdateNodeId(root, nodeId, browseName, attributes);
            UpdateObjectAttributes(root, attributes);

            // Without a parent handle, no reference to another node is added to the root.
            if (parent != null)
            {
                // The link to the parent is stored on the new root node, with the parent's NodeId
                // as the target. The parent node itself is not changed here.
                root.AddReference(referenceTypeId, true, parent.NodeId, false);
            }

            return nodes;
        }

        /// <summary>
        /// Follows the same steps as CreateObjectNode, with an added DataType check and a default
        /// of BaseDataVariableType when no type definition is given.
        /// </summary>
        private List<Node> CreateVariableNode(
            RequestContext context,
            BrowseHandle parent,
            NodeId referenceTypeId,
            NodeId typeDefinitionId,
            NodeId nodeId,
            QualifiedName browseName,
            VariableAttributes attributes,
            Dictionary<QualifiedPath, ChildInstanceSettings> childrenSettings)
        {
            if (NodeId.IsNull(typeDefinitionId))
            {
                typeDefinitionId = VariableTypeIds.BaseDataVariableType;
            }

            // A requested DataType must name an existing DataType node. The lookup filters by
            // NodeClass.DataType, so an id of another node class also gives null.
            if ((attributes.SpecifiedAttributes & (uint)AttributesToSet.DataType) != 0)
            {
                var dataType = m_server.InternalClient.GetNodeMetadata(context, attributes.DataType, NodeMetadataMask.NodeClass, NodeClass.DataType);

                if (dataType == null)
                {
                    // Thrown before any type is resolved or node is built, so a bad DataType
                    // leaves no partial nodes behind.
                    throw new StatusException(StatusCodes.BadDataTypeIdUnknown);
                }
            }

            var type = CreateFullyInstantiatedType(context, NodeClass.VariableType, typeDefinitionId);
            var fullyInstantiatedType = new FullyInstantiatedType(type);

            if (childrenSettings != null && childrenSettings.Count > 0)
            {
                AddNodesForSettings(context, childrenSettings, fullyInstantiatedType);
            }

            fullyInstantiatedType.RemoveOptionals();

            nodeId = CreateInstanceNodeId(nodeId, parent, browseName, NodeClass.Variable);
            var nodes = CopyNodesFromHierarchy(out var rootInstance, fullyInstantiatedType, nodeId, childrenSettings);
            var root = (VariableNode)rootInstance;

            UpdateNodeId(root, nodeId, browseName, attributes);
            UpdateVariableAttributes(root, attributes);

            if (parent != null)
            {
                root.AddReference(referenceTypeId, true, parent.NodeId, false);
            }

            return nodes;
        }
        /// <summary>
        /// Runs once for each entry of childrenSettings. Paths that are not in the hierarchy are
        /// skipped, as are members whose node is not an InstanceNode. Optional members marked
        /// OmitIfOptional are skipped too, so RemoveOptionals drops them later. Every other member
        /// is expanded or retyped as needed and then kept.
        /// </summary>
        private void AddNodesForSettings(RequestContext context, Dictionary<QualifiedPath, ChildInstanceSettings> childrenSettings, FullyInstantiatedType fullyInstantiatedType)
        {
            foreach (var kv in childrenSettings)
            {
                var path = kv.Key;
                var settings = kv.Value;

                if (!fullyInstantiatedType.Hierarchy.TryGetValue(path, out var instance)) continue;
                if (instance.Node is not InstanceNode instanceNode) continue;
                if (instanceNode.ModellingRuleId == ObjectIds.ModellingRule_Optional && settings.OmitIfOptional)
                {
                    continue;
                }

                // A declaration with no type definition has nothing to expand, so it goes straight
                // to Keep.
                if (!NodeId.IsNull(instanceNode.TypeDefinitionId))
                {
                    // Either the settings ask for the declared type or they name no type. Only an
                    // optional declaration is expanded here: its own type's members are integrated
                    // under the same path.
                    if (settings.TypeDefinitionId == instanceNode.TypeDefinitionId || NodeId.IsNull(settings.TypeDefinitionId))
                    {
                        if (instanceNode.ModellingRuleId == ObjectIds.ModellingRule_Optional)
                        {
                            var child = CreateFullyInstantiatedType(
                                context,
                                NodeClass.Unspecified,
                                instanceNode.TypeDefinitionId);

                            fullyInstantiatedType.IntegrateChild(path, child, false);
                        }
                    }
                    else if (settings.TypeDefinitionId != null &&
                             m_server.TypeManager.IsTypeOf(
                                 settings.TypeDefinitionId,
                                 instanceNode.TypeDefinitionId))
                    {
                        var child = CreateFullyInstantiatedType(context, NodeClass.Unspecified, settings.TypeDefinitionId);
                        fullyInstantiatedType.IntegrateChild(path, child, true);
                    }
                }

                // Reached for every path that passed the early checks. This includes a requested
                // type that failed the IsTypeOf test; such a member is still kept, with its
                // declared type.
                fullyInstantiatedType.Keep(path);
            }
        }

        /// <summary>
        /// With a declaration id, the declaration's hierarchy is copied, for example its child
        /// properties. Without one, a bare MethodNode with no children is built, and
        /// childrenSettings goes unused.
        /// </summary>
        private List<Node> CreateMethodNode(
            RequestContext context,
            BrowseHandle parent,
            NodeId referenceTypeId,
            NodeId methodDeclarationId,
            NodeId nodeId,
            QualifiedName browseName,
            MethodAttributes attributes,
            Dictionary<QualifiedPath, ChildInstanceSettings> childrenSettings)
        {
            MethodNode root;
            List<Node> nodes;

            if (methodDeclarationId != null)
            {
                var methodDeclaration = Server.InternalClient.GetNodeAttributes(context, methodDeclarationId, NodeClass.Method);

                // The declaration's browse name replaces the one passed in. It therefore also
                // feeds NodeId generation below.
                browseName = methodDeclaration.BrowseName;

                var fullyInstantiatedType = BrowseMethodDeclarations(context, methodDeclaration);

                if (childrenSettings != null && childrenSettings.Count > 0)
                {
                    AddNodesForSettings(context, childrenSettings, fullyInstantiatedType);
                }

                fullyInstantiatedType.RemoveOptionals();

                nodeId = CreateInstanceNodeId(nodeId, parent, browseName, NodeClass.Method);
                nodes = CopyNodesFromHierarchy(out var rootInstance, fullyInstantiatedType, nodeId, childrenSettings);
                root = (MethodNode)rootInstance;
                // Set after the copy, so the root points at the declaration given here rather than
                // at the hierarchy node's id, which CopyNodesFromHierarchy would otherwise assign.
                root.MethodDeclarationId = methodDeclarationId;
            }
            else
            {
                root = new MethodNode { NodeClass = NodeClass.Method };
                nodes = new List<Node> { root };
            }

            UpdateNodeId(root, nodeId, browseName, attributes);
            UpdateMethodAttributes(root, attributes);

            // Unlike the object and variable paths, this adds the parent reference with no null
            // check, so a parent is required for methods.
            root.AddReference(referenceTypeId, true, parent.NodeId, false);

            return nodes;
        }

        /// <summary>
        /// Views are not expanded from any type. The nodeId is used as given, not passed through
        /// CreateInstanceNodeId, and a parent is required as for methods.
        /// </summary>
        private List<Node> CreateViewNode(
            RequestContext context,
            BrowseHandle parent,
            NodeId referenceTypeId,
            NodeId nodeId,
            QualifiedName browseName,
            ViewAttributes attributes)
        {
            var root = new ViewNode { NodeClass = NodeClass.View };

            UpdateNodeId(root, nodeId, browseName, attributes);
            UpdateViewAttributes(root, attributes);

            root.AddReference(referenceTypeId, true, parent.NodeId, false);

            return [root];
        }

        /// <summary>
        /// Type nodes are single nodes. Their place in the type tree is recorded only through
        /// SuperTypeId, which is taken from the superType handle or, with no handle, set to
        /// BaseObjectType.
        /// </summary>
        private List<Node> CreateObjectTypeNode(
            RequestContext context,
            BrowseHandle superType,
            NodeId nodeId,
            QualifiedName browseName,
            ObjectTypeAttributes attributes)
        {
            var root = new ObjectTypeNode { NodeClass = NodeClass.ObjectType };

            UpdateNodeId(root, nodeId, browseName, attributes);
            UpdateObjectTypeAttributes(root, attributes);

            if(superType != null)
            {
                root.SuperTypeId = superType.NodeId;
            }
            else
            {
                root.SuperTypeId = ObjectTypeIds.BaseObjectType;
            }
            
            return [root];
        }
        
        /// <summary>
        /// Same pattern as object types. The default super type is BaseDataVariableType, and
        /// DataType, ValueRank and ArrayDimensions go through UpdateVariableTypeAttributes.
        /// </summary>
        private List<Node> CreateVariableTypeNode(
            RequestContext context,
            BrowseHandle superType,
            NodeId nodeId,
            QualifiedName browseName,
            VariableTypeAttributes attributes)
        {
            var root = new VariableTypeNode { NodeClass = NodeClass.VariableType };

            UpdateNodeId(root, nodeId, browseName, attributes);
            UpdateVariableTypeAttributes(root, attributes);

            if(superType != null)
            {
                root.SuperTypeId = superType.NodeId;
            }
            else
            {
                root.SuperTypeId = VariableTypeIds.BaseDataVariableType;
            }
            
            return [root];
        }
        
        /// <summary>
        /// Same pattern as the other type nodes, with BaseDataType as the fallback super type.
        /// </summary>
        private List<Node> CreateDataTypeNode(
            RequestContext context,
            BrowseHandle superType,
            NodeId nodeId,
            QualifiedName browseName,
            DataTypeAttributes attributes)
        {
            var root = new DataTypeNode { NodeClass = NodeClass.DataType };

            UpdateNodeId(root, nodeId, browseName, attributes);
            UpdateDataTypeAttributes(root, attributes);

            if(superType != null)
            {
                root.SuperTypeId = superType.NodeId;
            }
            else
            {
                root.SuperTypeId = DataTypeIds.BaseDataType;
            }
            
            return [root];
        }
        
        private List<Node> CreateReferenceTypeNode(
            RequestContext context,
            BrowseHandle superType,
            NodeId nodeId,
            QualifiedName browseName,
            ReferenceTypeAttributes attributes)
        {
            var root = new ReferenceTypeNode { NodeClass = NodeClass.ReferenceType };

            UpdateNodeId(root, nodeId, browseName, attributes);
            UpdateReferenceTypeAttributes(root, attributes);

            if(superType != null)
            {
                root.SuperTypeId = superType.NodeId;
            }
            else
            {
                // A reference type created without a super type handle falls under
                // NonHierarchicalReferences.
                root.SuperTypeId = ReferenceTypeIds.NonHierarchicalReferences;
            }
            
            return [root];
        }

        /// <summary>
        /// A declaration is instantiated only when its modelling rule is Mandatory, Optional or
        /// ExposesItsArray; any other rule, or none, returns false. Optional is accepted because
        /// this check runs on a hierarchy that RemoveOptionals has already pruned.
        /// </summary>
        private bool AddNodeBecauseOfModellingRule(InstanceNode instance)
        {
            return instance.ModellingRuleId == ObjectIds.ModellingRule_Mandatory
                || instance.ModellingRuleId == ObjectIds.ModellingRule_Optional
                || instance.ModellingRuleId == ObjectIds.ModellingRule_ExposesItsArray;
        }

        /// <summary>
        /// A requested id is returned unchanged, without an availability check. Only a null request
        /// produces a generated id.
        /// </summary>
        private NodeId CreateInstanceNodeId(NodeId requestedNodeId, BrowseHandle parent, QualifiedName browseName, NodeClass nodeClass)
        {
            if (NodeId.IsNull(requestedNodeId))
            {
                var parentNodeId = parent?.NodeId;

                ushort nsIndex;
                // The parent's namespace is reused only when this manager owns it. For example, a
                // parent in namespace 3 that is not in NamespaceIndexes sends the new id to
                // DefaultNamespaceIndex.
                if (parentNodeId != null && NamespaceIndexes.Contains(parentNodeId.NamespaceIndex))
                {
                    nsIndex = parentNodeId.NamespaceIndex;
                }
                else
                {
                    nsIndex = DefaultNamespaceIndex;
                }

                // Goes through the virtual overload, so a derived manager's id scheme applies to
                // root instances as well.
                return CreateNodeId(parent?.NodeId, browseName, nodeClass, nsIndex);
            }

            return requestedNodeId;
        }
        /// <summary>
        /// Builds one node for each member of the hierarchy and returns them all. Members are
        /// visited by ascending path depth so a parent is always in nodeMap before its children
        /// look it up for their ParentNodeId. The root (empty path) gets rootId; children take, in
        /// order of preference, a requested NodeId from childrenSettings, a string id derived from
        /// rootId, or a generated id. A null childrenSettings means no child has settings.
        /// </summary>
        private List<Node> CopyNodesFromHierarchy(
            out InstanceNode root, FullyInstantiatedType type, NodeId rootId,
            Dictionary<QualifiedPath, ChildInstanceSettings> childrenSettings)
        {
            var nodeMap = new Dictionary<QualifiedPath, Node>();
            root = null;

            // create a node for each member in the hierarchy.
            foreach (var kv in type.Hierarchy.OrderBy((kv) => kv.Key.Depth))
            {
                var path = kv.Key;
                var property = kv.Value;

                // Declarations rejected by the modelling-rule check get no node. A member below
                // one of them finds no parent in nodeMap, so its ParentNodeId is left unset.
                if (property.Node is InstanceNode declaration && !AddNodeBecauseOfModellingRule(declaration))
                {
                    continue;
                }

                // Each hierarchy entry builds a fresh node. Settings are looked up by the same
                // path key that AddNodesForSettings used.
                var instance = property.CreateNode();
                ChildInstanceSettings settings = null;
                childrenSettings?.TryGetValue(path, out settings);

                // By default, generated child ids go into the root's namespace. A namespace-only
                // request below can change this.
                ushort nsIndex = rootId.NamespaceIndex;

                if (path == QualifiedPath.Empty)
                {
                    root = instance as InstanceNode;
                    instance.NodeId = rootId;
                }
                else
                {
                    var requestedNodeId = settings?.RequestedNodeId;

                    // The requested id is used only if no node with that id exists in m_nodes and
                    // its namespace belongs to this manager. The check runs under m_lock because
                    // m_nodes is shared.
                    if (requestedNodeId != null && !NodeId.IsNull(requestedNodeId))
                    {
                        bool isAvailable;

                        lock (m_lock)
                        {
                            isAvailable = !m_nodes.ContainsKey(requestedNodeId) && NamespaceIndexes.Contains(requestedNodeId.NamespaceIndex);
                        }

                        // Cleared first, so an unavailable request, or a namespace-only one, ends
                        // in a generated id further down.
                        instance.NodeId = null;

                        if (isAvailable)
                        {
                            // A numeric identifier of 0 asks only for a namespace. For example, a
                            // request of ns=4;i=0 yields a generated id in namespace 4.
                            if (requestedNodeId.IdType == IdType.Numeric && (uint)requestedNodeId.Identifier == UInt32.MinValue)
                            {
                                nsIndex = requestedNodeId.NamespaceIndex;
                            }
                            else
                            {
                                instance.NodeId = requestedNodeId;
                            }
                        }
                    }
                    else if (rootId.IdType == IdType.String)
                    {
                        var settings_ = NodeIdGenerationSettings;
                        var builder = new System.Text.StringBuilder();
                        builder.Append(rootId.Identifier);

                        foreach (var browseName in path)
                        {
                            // The choice between FirstComponentDelimiter and ComponentDelimiter is
                            // made anew for each component, from the same two settings.
                            if (settings_.FirstComponentDelimiter != '\0')
                            {
                                builder.Append(settings_.FirstComponentDelimiter);
                            }
                            else
                            {
                                builder.Append(settings_.ComponentDelimiter);
                            }

                            builder.Append(browseName.Name);
                        }

                        instance.NodeId = new NodeId(builder.ToString(), rootId.NamespaceIndex);
                    }
                    else
                    {
                        // For a numeric, GUID or other non-string root, children without a
                        // requested id always get a generated one.
                        instance.NodeId = null;
                    }
                }

                var instance_ = instance as InstanceNode;

                if (instance_ != null)
                {
                    // use the parent NodeId if specified.
                    if (path.Depth - 1 >= 0)
                    {
                        if (nodeMap.TryGetValue(path.SubPath(0, path.Depth - 1), out var parent))
                        {
                            instance_.ParentNodeId = parent.NodeId;
                        }
                    }
                }

                // generate a new NodeId if one not specified.
                if (instance.NodeId == null)
                {
                    instance.NodeId = CreateNodeId(
                        instance_.ParentNodeId,
                        instance_.BrowseName,
                        instance_.NodeClass,
                        nsIndex);
                }

                // A copied method points back to the hierarchy node it was built from, unless its
                // MethodDeclarationId is already set.
                if (instance is MethodNode method)
                {
                    if (NodeId.IsNull(method.MethodDeclarationId))
                    {
                        method.MethodDeclarationId = kv.Value.Node.NodeId;
                    }
                }

                // Per-child attributes are applied after the id is fixed. The settings' runtime
                // type picks the typed update, and the cast throws InvalidCastException if that
                // type does not match the node's class.
                switch (settings)
                {
                    case ChildObjectSettings settings_:
                    {
                        UpdateObjectAttributes((ObjectNode)instance, settings_.Attributes);
                        break;
                    }
                    case ChildVariableSettings settings_:
                    {
                        UpdateVariableAttributes((VariableNode)instance, settings_.Attributes);
                        break;
                    }
                    case ChildMethodSettings settings_:
                    {
                        UpdateMethodAttributes((MethodNode)instance, settings_.Attributes);
                        break;
                    }
                    case ChildViewSettings settings_:
                    {
                        UpdateViewAttributes((ViewNode)instance, settings_.Attributes);
                        break;
                    }
                    // Settings of any other kind apply only the common attributes. A member with
                    // no settings keeps what it copied.
                    default:
                    {
                        if (settings != null)
                        {
                            UpdateNodeAttributes(instance, settings.Attributes);
                        }

                        break;
                    }
                }

                // Stored under its path so deeper members can find their parent, and so the
                // reference pass below can resolve both ends.
                nodeMap[path] = instance;
            }
            
            // add the non-hierarchial references.
            foreach (var reference in type.References)
            {
                var source = reference.SourcePath;
                Node sourceNode = null;

                if (nodeMap.TryGetValue(source, out sourceNode))
                {
                    var target = reference.TargetPath;
                    Node targetNode = null;

                    if (nodeMap.TryGetValue(target, out targetNode))
                    {
                        if (AddNodeBecauseOfModellingRule(targetNode as InstanceNode))
                        {
                            targetNode.AddReference(reference.ReferenceTypeId, !reference.IsInverse, sourceNode.NodeId, false);
                        }
                    }
                }
            }

            // Returns every node created, the root included, for the caller to add to the address
            // space.
            return [.. nodeMap.Values];
        }

        #endregion
        #region Protected Methods

        /// <summary>
        /// Creates a NodeId based on the settings.
        /// </summary>
        /// <param name="persistent">if set to <c>true</c> if a persistence is needed.</param>
        /// <param name="namespaceIndex">The namespace index.</param>
        /// <returns>The new NodeId.</returns>
        protected NodeId CreateNodeId(bool persistent, ushort namespaceIndex)
        {
            // Numeric ids take the current NextNumericId and then increment it, so two calls give
            // n and n+1. String ids use a new GUID's text form. Guid ids use a new GUID.
            var settings = NodeIdGenerationSettings;

            switch (settings.AutogeneratedIdType)
            {
                case IdType.Numeric: return new NodeId(settings.NextNumericId++, namespaceIndex);
                case IdType.String: return new NodeId(Guid.NewGuid().ToString(), namespaceIndex);
                case IdType.Guid: return new NodeId(Guid.NewGuid(), namespaceIndex);
            }

            return new NodeId(Guid.NewGuid(), namespaceIndex);
        }
        
        /// <summary>
        /// Creates a NodeId for a node that wiil be added to the address space.
        /// </summary>
        /// <param name="parentNodeId">The parent node id.</param>
        /// <param name="browseName">Name of the browse.</param>
        /// <param name="nodeClass">The node class.</param>
        /// <param name="namespaceIndex">Index of the namespace.</param>
        /// <returns>The new NodeId.</returns>
        protected virtual NodeId CreateNodeId(
            NodeId parentNodeId,
            QualifiedName browseName,
            NodeClass nodeClass,
            ushort namespaceIndex)
        {
            // The base version ignores the parent, browse name and node class and uses only the
            // namespace. A derived manager can override it to build ids from those inputs.
            return CreateNodeId(false, namespaceIndex);
        }

        #endregion

        #region INodeManager Members
        /// <summary>
        /// Performs any startup actions.
        /// </summary>
        /// <remarks>
        /// This method is called after the server is fully initialized an before requests are processed.
        /// </remarks>
        public virtual void Startup()
        {
            // The entry and exit traces sit around a try/finally, so the exit trace is written
            // even if creating the sampling manager throws.
            if (TraceServerInternalModuleInfo.IncludeProgramFlow)
            {
                TraceServerInternalModuleInfo.ProgramFlow("=> BaseNodeManager.Startup()");
            }

            try
            {
                // Created only when absent, so a repeated Startup keeps the existing sampling
                // manager.
                if (m_samplingManager == null)
                {
                    m_samplingManager = new DataSamplingManager(m_server);
                }
            }
            finally
            {
                if (TraceServerInternalModuleInfo.IncludeProgramFlow)
                {
                    TraceServerInternalModuleInfo.ProgramFlow("<= BaseNodeManager.Startup()");
                }
            }
        }

        /// <summary>
        /// Performs any shutdown actions.
        /// </summary>
        /// <remarks>
        /// This method is called before the server stops processing requests.
        /// </remarks>
        public virtual void Shutdown()
        {
            if (TraceServerInternalModuleInfo.IncludeProgramFlow)
            {
                TraceServerInternalModuleInfo.ProgramFlow("=> BaseNodeManager.Shutdown()");
            }

            try
            {
                // Disposed and then set to null, so a later Startup builds a fresh
                // DataSamplingManager instead of reusing a disposed one.
                if (m_samplingManager != null)
                {
                    m_samplingManager.Dispose();

                    m_samplingManager = null;
                }
            }
            finally
            {
                if (TraceServerInternalModuleInfo.IncludeProgramFlow)
                {
                    TraceServerInternalModuleInfo.ProgramFlow("<= BaseNodeManager.Shutdown()");
                }
            }
        }

        /// <summary>
        /// Called when a new session is opened.
        /// </summary>
        /// <remarks>
        /// This method allows managers to initialize session specific state or
        /// adjust the address space for the new session.
        /// </remarks>
        public virtual void SessionOpened(Session session)
        {
            if (TraceServerInternalModuleInfo.IncludeProgramFlow)
            {
                TraceServerInternalModuleInfo.ProgramFlow("=> BaseNodeManager.SessionOpened()");
            }

            // The base class has no per-session work, so only the trace pair runs. Overriding
            // managers place their session setup here.
            try
            {
            }
            finally
            {
                if (TraceServerInternalModuleInfo.IncludeProgramFlow)
                {
                    TraceServerInternalModuleInfo.ProgramFlow("<= BaseNodeManager.SessionOpened()");
                }
            }
        }
        #endregion
    }
}
