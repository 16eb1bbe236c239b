using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;
using System.Threading;
using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// A default implementation of the INodeManager interface.
    /// </summary>
    /// <remarks>
    /// <para>
    /// A default implementation that provides a basic implementation for the services defined in
    /// the .NET implementation of the UA stack. This implementation defines the information model
    /// and must be extended to provide support for the contents of address space.
    /// </para>
    /// </remarks>
    public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
    {
        #region Reverse Reference Management

        /// <summary>
        /// Adds the reverse reference.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="source">The source.</param>
        /// <param name="reference">The reference.</param>
        /// <remarks>
        /// Three cases:
        /// External target is a non-local node manager, references must be stored here.
        /// External target is a local node manager but "this" has more information, references must be stored here.
        /// External target is a local node manager but target has more/the same information, references must be stored there.
        /// </remarks>
        private void AddReverseReference(RequestContext context, Node source, ReferenceNode reference)
        {
            // An absolute target cannot be matched against local node ids, so no reverse reference
            // is kept.
            if (reference.TargetId.IsAbsolute)
            {
                return;
            }

            NodeId targetId = (NodeId)reference.TargetId;

            // A self reference needs no reverse entry, because the forward entry already sits on
            // this node.
            if (targetId == source.NodeId)
            {
                return;
            }

            // Inverse HasNotifier references, including subtypes, register the notifier relation
            // before the reference is stored. This happens whether or not the target is held here.
            if (Server.TypeManager.IsTypeOf(reference.ReferenceTypeId, ReferenceTypeIds.HasNotifier))
            {
                if (reference.IsInverse)
                {
                    AddNotifier(source.NodeId, (NodeId)reference.TargetId);
                }
            }

            Node target = null;

            try
            {
                lock (m_lock)
                {
                    if (m_nodes.TryGetValue(targetId, out target))
                    {
                        // The direction is flipped so the target points back at the source.
                        target.AddReference(
                                    reference.ReferenceTypeId,
                                    !reference.IsInverse,
                                    source.NodeId,
                                    false);

                        return;
                    }
                }
            }
            finally
            {
                // AfterAddReference runs in the finally block, after m_lock is released, so the
                // hook never runs while the lock is held. It runs only when the target was found
                // in this manager, and it still runs if AddReference threw.
                if (target != null)
                {
                    AfterAddReference(context, target, reference.ReferenceTypeId, !reference.IsInverse, source.NodeId);
                }
            }

            //  Otherwise look up the cross reference entry
            BrowseHandle existing = null;

            // A target outside this manager cannot hold the back reference. It is kept instead as
            // an incoming cross reference on the source's browse handle, looked up with the
            // server's default request context. If no handle is found, nothing is stored.
            if (StatusCode.IsGood(GetBrowseHandle(m_server.DefaultRequestContext, null, source.NodeId, out existing)))
            {
                m_crossReferences.AddIncomingReferences(existing, new ReferenceNode[] { reference });
            }
           
        }

        #endregion

        #region Dispatch Methods

        /// <summary>
        /// Assigns a method dispatcher to a previously defined method.
        /// </summary>
        /// <param name="methodId">The node id identifying the method.</param>
        /// <param name="dispatcher">The dispatcher.</param>
        /// <param name="synchronizationContext">The synchronization context. If this is not specified
        /// the current synchronization context for the thread is used. If assigned to null then
        /// the dispatcher queues the methods directly on the system thread-pool.</param>
        public void SetMethodDispatcher(
            NodeId methodId,
            IMethodDispatcher dispatcher,
            SynchronizationContext synchronizationContext = null)

        {
            if (NodeId.IsNull(methodId)) { throw new ArgumentNullException(nameof(methodId)); }

            lock (m_lock)
            {
                // A null dispatcher removes the registration, and the synchronization context is
                // then ignored.
                if (dispatcher == null)
                {
                    m_methodDispatchers.Remove(methodId);
                    return;
                }

                // This replaces any earlier dispatcher for the method, including one set through
                // SetAsyncMethodDispatcher, since both setters share m_methodDispatchers.
                m_methodDispatchers[methodId] = new SynchronizableMethodDispatcher(
                    dispatcher,
                    synchronizationContext);
            }
        }

        /// <summary>
        /// Assigns a method dispatcher to a previously defined method.
        /// </summary>
        /// <param name="methodId">The node id identifying the method.</param>
        /// <param name="dispatcher">The dispatcher.</param>
        /// <param name="synchronizationContext">The synchronization context. If this is not specified
        /// the current synchronization context for the thread is used. If assigned to null then
        /// the dispatcher queues the methods directly on the system thread-pool.</param>
        public void SetAsyncMethodDispatcher(
            NodeId methodId,
            IAsyncMethodDispatcher dispatcher,
            SynchronizationContext synchronizationContext = null)
        {
            if (NodeId.IsNull(methodId)) { throw new ArgumentNullException(nameof(methodId)); }

            lock (m_lock)
            {
                if (dispatcher == null)
                {
                    m_methodDispatchers.Remove(methodId);
                    return;
                }

                // This uses the same map and removal rule as SetMethodDispatcher, so the two
                // setters overwrite each other.
                m_methodDispatchers[methodId] = new SynchronizableMethodDispatcher(
                    dispatcher,
                    synchronizationContext);
            }
        }

        #endregion

        #region Node Permission Management

        /// <summary>
        /// Sets the node permissions.
        /// </summary>
        /// <param name="nodeId">The node id.</param>
        /// <param name="permissions">The permissions.</param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void SetNodePermissions(
            NodeId nodeId,
            INodeAccessInfo permissions,
            bool recursive)
        {
            lock (m_lock)
            {
                Node node = FindInMemoryNode(nodeId);

                if (node != null)
                {
                    node.Permissions = permissions;

                    if (recursive)
                    {
                        // CollectChildren walks forward hierarchical references to any depth.
                        // Every in-memory descendant therefore receives the same permissions
                        // object as the node.
                        Dictionary<NodeId, Node> children = new Dictionary<NodeId, Node>();

                        CollectChildren(node, children);

                        foreach (var child in children.Values)
                        {
                            child.Permissions = permissions;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets the node permissions.
        /// </summary>
        /// <param name="parentId">The parent id.</param>
        /// <param name="browseName">Name of the browse.</param>
        /// <param name="permissions">The permissions.</param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void SetNodePermissions(
            NodeId parentId,
            QualifiedName browseName,
            INodeAccessInfo permissions,
            bool recursive = false)
        {
            lock (m_lock)
            {
                // The browse name is resolved one level below parentId through forward
                // hierarchical references. If it is not found, nothing changes and no error is
                // reported.
                Node node = FindInMemoryNode(parentId, ReferenceTypeIds.HierarchicalReferences, false, browseName);

                if (node != null)
                {
                    node.Permissions = permissions;

                    if (recursive)
                    {
                        Dictionary<NodeId, Node> children = new Dictionary<NodeId, Node>();

                        CollectChildren(node, children);

                        foreach (var child in children.Values)
                        {
                            child.Permissions = permissions;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets the node permissions.
        /// </summary>
        /// <param name="nodeId">The node id.</param>
        /// <param name="permissions">
        /// The permissions. If null restictions on the node must be calculated from the ancestor nodes.
        /// If an empty role permission collection is passed, access to the node will be restricted for all users/roles.
        /// </param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void SetNodePermissions(
            NodeId nodeId,
            RolePermissionTypeCollection permissions,
            bool recursive)
        {
            lock (m_lock)
            {
                Node node = FindInMemoryNode(nodeId);
                SetNodePermissions(node, permissions, recursive);
            }
        }

        private void SetNodePermissions(
            Node node,
            RolePermissionTypeCollection permissions,
            bool recursive)
        {
            if (node != null)
            {
                // The raw attribute value is stored even when RolePermissionsEvaluated is off. The
                // evaluated form is only maintained when it is on.
                node.RolePermissions = permissions;
                IRolePermissions evaluatedRolePermissions = null;
                // A null or empty collection evaluates to null, so no evaluated permissions come
                // from it. A non-empty one is evaluated against the server's effective role
                // configurations at this moment.
                if (this.RolePermissionsEvaluated)
                {
                    if (permissions != null && permissions.Count > 0)
                    {
                        evaluatedRolePermissions = RolePermissions.Evaluate(node.RolePermissions, Server.EffectiveRoleConfigurations);
                    }
                    else
                    {
                        evaluatedRolePermissions = null;
                    }
                }

                if (this.RolePermissionsEvaluated)
                {
                    node.IRolePermissions = evaluatedRolePermissions;
                }

                if (recursive)
                {
                    Dictionary<NodeId, Node> children = new Dictionary<NodeId, Node>();

                    CollectChildren(node, children);

                    // Descendants reuse the parent's evaluation, since they receive the same
                    // collection.
                    foreach (var child in children.Values)
                    {
                        child.RolePermissions = permissions;
                        if (RolePermissionsEvaluated)
                        {
                            child.IRolePermissions = evaluatedRolePermissions;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds the node permissions.
        /// </summary>
        /// <param name="nodeId">The node id.</param>
        /// <param name="permissions">
        /// The permissions.
        /// </param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void AddNodePermissions(
            NodeId nodeId,
            RolePermissionTypeCollection permissions,
            bool recursive)
        {
            lock (m_lock)
            {
                Node node = FindInMemoryNode(nodeId);
                AddNodePermissions(node, permissions, recursive);
            }
        }

        private void AddNodePermissions(
            Node node,
            RolePermissionTypeCollection permissions,
            bool recursive)
        {
            // The merge works per role. A role already present gets its permissions replaced by
            // the new mask, not combined with it, and a new role is appended. For example, current
            // {A: Browse} plus added {A: Read, B: Write} gives {A: Read, B: Write}.
            RolePermissionTypeCollection MergePermissions(RolePermissionTypeCollection current, RolePermissionTypeCollection toBeAdded)
            {
                var merged = current.Clone() as RolePermissionTypeCollection;
                foreach (RolePermissionType newPermission in toBeAdded)
                {
                    var found = merged.FirstOrDefault(p => p.RoleId == newPermission.RoleId);
                    if (found == null)
                    {
                        merged.Add(newPermission);
                    }
                    else
                    {
                        found.Permissions = newPermission.Permissions;
                    }
                }
                return merged;
            }

            // A null permissions argument is stored as is on a node with no role permissions. On a
            // node that already has some, it throws inside MergePermissions.
            if (node != null)
            {
                if (node.RolePermissions == null ||
                    node.RolePermissions.Count == 0)
                {
                    node.RolePermissions = permissions;
                }
                else
                {
                    node.RolePermissions = MergePermissions(node.RolePermissions, permissions);
                }

                // Unlike SetNodePermissions, the evaluated form is always recomputed from the
                // merged collection.
                if (RolePermissionsEvaluated)
                {
                    node.IRolePermissions = RolePermissions.Evaluate(node.RolePermissions, Server.EffectiveRoleConfigurations);
                }

                if (recursive)
                {
                    Dictionary<NodeId, Node> children = new Dictionary<NodeId, Node>();

                    CollectChildren(node, children);

                    foreach (var child in children.Values)
                    {
                        // Each child merges against its own current collection, so descendants can
                        // end up with different role sets.
                        if (child.RolePermissions == null ||
                            child.RolePermissions.Count == 0)
                        {
                            child.RolePermissions = permissions;
                        }
                        else
                        {
                            child.RolePermissions = MergePermissions(child.RolePermissions, permissions);
                        }

                        if (RolePermissionsEvaluated)
                        {
                            child.IRolePermissions = RolePermissions.Evaluate(child.RolePermissions, Server.EffectiveRoleConfigurations);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets the node permissions.
        /// </summary>
        /// <param name="parentId">The parent id.</param>
        /// <param name="browseName">Name of the browse.</param>
        /// <param name="permissions">
        /// The permissions. If null restictions on the node must be calculated from the ancestor nodes.
        /// If an empty role permission collection is passed, access to the node will be restricted for all users/roles.
        /// </param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void SetNodePermissions(
            NodeId parentId,
            QualifiedName browseName,
            RolePermissionTypeCollection permissions,
            bool recursive = false)
        {
            lock (m_lock)
            {
                Node parent = FindInMemoryNode(parentId, ReferenceTypeIds.HierarchicalReferences, false, browseName);
                SetNodePermissions(parent, permissions, recursive);
            }
        }

        /// <summary>
        /// Sets the node permissions.
        /// </summary>
        /// <param name="nodeId">The node id.</param>
        /// <param name="permissions">
        /// The permissions.
        /// </param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void SetNodePermissions(
            NodeId nodeId,
            IRolePermissions permissions,
            bool recursive)
        {
            lock (m_lock)
            {
                Node node = FindInMemoryNode(nodeId);
                SetNodePermissions(node, permissions, recursive);
            }
        }

        private void SetNodePermissions(
            Node node,
            IRolePermissions permissions,
            bool recursive)
        {
            if (node != null)
            {
                // This overload sets only the evaluated form and leaves the RolePermissions
                // attribute collection unchanged.
                node.IRolePermissions = permissions;

                if (recursive)
                {
                    Dictionary<NodeId, Node> children = new Dictionary<NodeId, Node>();

                    CollectChildren(node, children);

                    foreach (var child in children.Values)
                    {
                        child.IRolePermissions = permissions;
                    }
                }
            }
        }

        /// <summary>
        /// Sets the node permissions.
        /// </summary>
        /// <param name="parentId">The parent id.</param>
        /// <param name="browseName">Name of the browse.</param>
        /// <param name="permissions">
        /// The permissions.
        /// </param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void SetNodePermissions(
            NodeId parentId,
            QualifiedName browseName,
            IRolePermissions permissions,
            bool recursive = false)
        {
            lock (m_lock)
            {
                Node parent = FindInMemoryNode(parentId, ReferenceTypeIds.HierarchicalReferences, false, browseName);
                SetNodePermissions(parent, permissions, recursive);
            }
        }

        /// <summary>
        /// Sets the AccessRestrictions attribute.
        /// </summary>
        /// <param name="nodeId">The node id.</param>
        /// <param name="accessRestriction">the new value for the AccessRestrictions attribute. If the given value is not set, the flag is unset from the node attribute.</param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void SetNodeAccessRestriction(
            NodeId nodeId,
            AccessRestrictionType? accessRestriction,
            bool recursive)
        {
            lock (m_lock)
            {
                Node node = FindInMemoryNode(nodeId);
                SetNodeAccessRestriction(node, accessRestriction, recursive);
            }
        }

        private void SetNodeAccessRestriction(
            Node node,
            AccessRestrictionType? accessRestriction,
            bool recursive)
        {
            if (node != null)
            {
                // A null value unsets the attribute rather than storing a zero mask. Descendants
                // follow the same rule when recursive is set.
                if (accessRestriction.HasValue)
                {
                    node.AccessRestrictions = (ushort)accessRestriction;
                }
                else
                {
                    node.UnsetAccessRestriction();
                }

                if (recursive)
                {
                    Dictionary<NodeId, Node> children = new Dictionary<NodeId, Node>();

                    CollectChildren(node, children);

                    foreach (var child in children.Values)
                    {
                        if (accessRestriction.HasValue)
                        {
                            child.AccessRestrictions = (ushort)accessRestriction;
                        }
                        else
                        {
                            child.UnsetAccessRestriction();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets the AccessRestrictions attribute.
        /// </summary>
        /// <param name="parentId">The parent id.</param>
        /// <param name="browseName">Name of the browse.</param>
        /// <param name="accessRestriction">the new value for the AccessRestrictions attribute. If the given value is not set, the flag is unset from the node attribute.</param>
        /// <param name="recursive">if set to <c>true</c> [recursive].</param>
        public void SetNodeAccessRestriction(
            NodeId parentId,
            QualifiedName browseName,
            AccessRestrictionType? accessRestriction,
            bool recursive = false)
        {
            lock (m_lock)
            {
                Node parent = FindInMemoryNode(parentId, ReferenceTypeIds.HierarchicalReferences, false, browseName);
                SetNodeAccessRestriction(parent, accessRestriction, recursive);
            }
        }

        /// <summary>
        /// Gets the node permission.
        /// </summary>
        /// <param name="nodeId">The node id.</param>
        /// <returns>The access information of the node.</returns>
        public INodeAccessInfo GetNodePermission(NodeId nodeId)
        {
            lock (m_lock)
            {
                Node node = FindInMemoryNode(nodeId);

                // Null is returned both for an unknown node and for a node with no permissions
                // assigned.
                if (node != null)
                {
                    return node.Permissions;
                }
            }

            return null;
        }


        private void CollectChildren(Node parent, Dictionary<NodeId, Node> children)
        {
            // The walk is depth-first, and its recursion depth equals the depth of the hierarchy
            // below parent.
            ArrayOf<ReferenceNode> references = parent.FindReferences(
                 ReferenceTypeIds.HierarchicalReferences,
                 false,
                 true, 
                 Server.TypeManager);

            for (int ii = 0; ii < references.Count; ii++)
            {
                ReferenceNode reference = references[ii];

                // Remote targets cannot be resolved locally and are skipped.
                if (reference.TargetId.IsAbsolute)
                {
                    continue;
                }

                NodeId targetId = (NodeId)reference.TargetId;

                // The dictionary also serves as the visited set. A node reachable from several
                // parents, or through a cycle, is collected and descended into once, which also
                // bounds the recursion.
                if (children.ContainsKey(targetId)) { continue; }

                Node child = FindInMemoryNode(targetId);

                // Targets not held in this manager are skipped, and so is everything below them.
                if (child == null) { continue; }

                children.Add(targetId, child);

                CollectChildren(child, children);
            }
        }

        #endregion

        #region Node User Data Management

        /// <summary>
        /// Gets the node user data.
        /// </summary>
        /// <param name="nodeId">The node identifier.</param>
        /// <returns>The user data associated with a node.</returns>
        public object GetNodeUserData(NodeId nodeId)
        {
            Node node = FindInMemoryNode(nodeId);

            if (node != null) { return node.UserData; }

            return null;
        }

        /// <summary>
        /// Sets the node user data.
        /// </summary>
        /// <param name="nodeId">The node identifier of the node.</param>
        /// <param name="userData">The user data.</param>
        public void SetNodeUserData(
            NodeId nodeId,
            object userData)
        {
            Node node = FindInMemoryNode(nodeId);

            if (node != null)
            {
                node.UserData = userData;
            }
        }

        /// <summary>
        /// Sets the user data for a child node.
        /// </summary>
        /// <param name="parentId">The parent id.</param>
        /// <param name="browseName">Name of the browse.</param>
        /// <param name="userData">The user data.</param>
        public void SetChildUserData(
            NodeId parentId,
            QualifiedName browseName,
            object userData)
        {
            // HasChild is narrower than the HierarchicalReferences used by the other lookups. A
            // node reached only through, for example, Organizes is not found here.
            Node node = FindInMemoryNode(parentId, ReferenceTypeIds.HasChild, false, browseName);

            if (node != null)
            {
                node.UserData = userData;
            }
        }
        #endregion

        #region Configuration Management

        /// <summary>
        /// Specifies which data should be provided when a variable value is read.
        /// </summary>
        /// <param name="parentId">The id of the parent node.</param>
        /// <param name="browseName">The browse name of the variable.</param>
        /// <param name="handleType">The type of data associated with the variable.</param>
        /// <param name="handleData">The handle data.</param>
        public VariableNode SetVariableConfiguration(
            NodeId parentId,
            QualifiedName browseName,
            uint handleType,
            object handleData)
        {
            VariableNode variable = FindInMemoryNode(
                parentId,
                ReferenceTypeIds.HierarchicalReferences, 
                false, 
                browseName) as VariableNode;

            // A missing node, or one that is not a variable, yields null and leaves the
            // configuration untouched.
            if (variable != null)
            {
                SetNodeAttributeConfiguration(
                    variable.NodeId,
                    Attributes.Value,
                    handleType,
                    handleData);
            }
            return variable;

        }

        /// <summary>
        /// Specifies which data should be provided when a variable value is read.
        /// </summary>
        /// <param name="variableId">The id of the variable.</param>
        /// <param name="handleType">The type of data associated with the variable.</param>
        /// <param name="handleData">The handle data.</param>
        public void SetVariableConfiguration(
            NodeId variableId,
            uint handleType,
            object handleData)
        {
            // There is no existence check here, so a configuration entry is created even for an id
            // that no node has.
            SetNodeAttributeConfiguration(variableId, Attributes.Value, handleType, handleData);
        }

        /// <summary>
        /// Sets the default value for a variable.
        /// </summary>
        /// <param name="parentId">The parent id.</param>
        /// <param name="browseName">Name of the browse.</param>
        /// <param name="value">The default value.</param>
        /// <returns>True if the variable exists.</returns>
        public bool SetVariableDefaultValue(
            NodeId parentId,
            QualifiedName browseName,
            Variant value)
        {
            VariableNode variable = FindInMemoryNode(
                parentId,
                ReferenceTypeIds.HierarchicalReferences,
                false,
                browseName) as VariableNode;

            // False covers both a missing node and a node that is not a variable.
            if (variable == null)
            {
                return false;
            }

            // The lookup runs under m_lock inside FindInMemoryNode, while the value write itself
            // is guarded by InMemoryNodeLock.
            lock (InMemoryNodeLock)
            {
                variable.Value = value;
            }

            return true;
        }

        /// <summary>
        /// Sets the default value for a variable.
        /// </summary>
        /// <param name="variableId">The variable id.</param>
        /// <param name="value">The default value.</param>
        public bool SetVariableDefaultValue(
            NodeId variableId,
            Variant value)
        {
            VariableNode variable = FindInMemoryNode(variableId) as VariableNode;

            if (variable == null)
            {
                return false;
            }

            lock (InMemoryNodeLock)
            {
                variable.Value = value;
            }

            return true;
        }

        /// <summary>
        /// Specifies which data should be provided when a node attribute value is read.
        /// </summary>
        /// <param name="nodeId">The id of the node.</param>
        /// <param name="attributeId">The id of the attribute.</param>
        /// <param name="handleType">The type of data associated with the variable.</param>
        /// <param name="handleData">The handle data.</param>
        public void SetNodeAttributeConfiguration(
            NodeId nodeId,
            uint attributeId,
            uint handleType,
            object handleData)
        {
            lock (m_lock)
            {
                NodeAttributeId key = new NodeAttributeId(nodeId, attributeId);
                NodeAttributeConfiguration configuration = null;

                // Entries are keyed by node and attribute, so repeated calls update the same entry
                // in place.
                if (!m_configuredNodes.TryGetValue(key, out configuration))
                {
                    m_configuredNodes[key] = configuration = new NodeAttributeConfiguration();
                }

                configuration.HandleType = handleType;
                configuration.HandleData = handleData;

                // The node is linked only if it is already in m_nodes. Configuring before the node
                // is added leaves Node as it was.
                if (m_nodes.TryGetValue(nodeId, out Node node))
                {
                    configuration.Node = node;
                }
            }
        }
        #endregion

        #region Browse Path Support

        /// <summary>
        /// Returns the target of a particular relative path.
        /// </summary>
        /// <param name="sourceId">The source node id.</param>
        /// <param name="referenceTypeId">The reference path used to handle forward slashes in the browse path.</param>
        /// <param name="isInverse">If set to <c>true</c> [is inverse].</param>
        /// <param name="namespaceUris">The namespace uris.</param>
        /// <param name="browsePath">The browse path.</param>
        /// <returns>The node at the end of the path. Null if the path is not defined.</returns>
        public Node FindInMemoryNode(
            NodeId sourceId,
            NodeId referenceTypeId,
            bool isInverse,
            StringTable namespaceUris,
            string browsePath)
        {
            // Namespace prefixes in the path are resolved through namespaceUris and mapped onto
            // the server's namespace table.
            QualifiedName[] browseNames = AbsoluteName.ToQualifiedNames(browsePath, namespaceUris, Server.NamespaceUris);
            return FindInMemoryNode(sourceId, referenceTypeId, isInverse, browseNames);
        }

        /// <summary>
        /// Returns the target of a particular relative path.
        /// </summary>
        /// <param name="sourceId">The source node id.</param>
        /// <param name="referenceTypeId">The reference path used to handle forward slashes in the browse path.</param>
        /// <param name="isInverse">If set to <c>true</c> [is inverse].</param>
        /// <param name="browseNames">The browse names.</param>
        /// <returns>The node at the end of the path. Null if the path is not defined.</returns>
        public Node FindInMemoryNode(
            NodeId sourceId,
            NodeId referenceTypeId,
            bool isInverse,
            params AbsoluteName[] browseNames)
        {
            QualifiedName[] names = AbsoluteName.ToQualifiedNames(browseNames, Server.NamespaceUris);
            return FindInMemoryNode(sourceId, referenceTypeId, isInverse, names);
        }

        /// <summary>
        /// Returns the target of a particular relative path.
        /// </summary>
        /// <param name="sourceId">The source node id.</param>
        /// <param name="referenceTypeId">The reference path used to handle forward slashes in the browse path.</param>
        /// <param name="isInverse">If set to <c>true</c> [is inverse].</param>
        /// <param name="browseNames">The browse names.</param>
        /// <returns>The node at the end of the path. Null if the path is not defined.</returns>
        public Node FindInMemoryNode(
            NodeId sourceId,
            NodeId referenceTypeId,
            bool isInverse,
            params QualifiedName[] browseNames)
        {
            Node target = null;

            // The whole walk holds m_lock so the path resolves against one state of m_nodes. The
            // nested lock in the helper re-enters the same monitor on this thread.
            lock (m_lock)
            {
                // Each browse name resolves one hop, and the node found becomes the source of the
                // next hop. With no names at all, the loop never runs and the result is null, not
                // the source node.
                for (int ii = 0; ii < browseNames.Length; ii++)
                {
                    if (!m_nodes.TryGetValue(sourceId, out Node source))
                    {
                        return null;
                    }

                    // When several targets share the browse name, the first matching reference
                    // wins.
                    target = FindInMemoryNode(
                        source,
                        referenceTypeId,
                        isInverse,
                        browseNames[ii]);

                    if (target == null)
                    {
                        return null;
                    }

                    sourceId = target.NodeId;
                }
            }

            return target;
        }

        /// <summary>
        /// Returns the target of a particular relative path.
        /// </summary>
        /// <param name="source">The source node.</param>
        /// <param name="referenceTypeId">The reference path used to handle forward slashes in the browse path.</param>
        /// <param name="isInverse">If set to <c>true</c> [is inverse].</param>
        /// <param name="targetName">The target name.</param>
        /// <returns>The node at the end of the path. Null if the path is not defined.</returns>
        private Node FindInMemoryNode(
            Node source,
            NodeId referenceTypeId,
            bool isInverse,
            QualifiedName targetName)
        {
            lock (m_lock)
            {
                // A null reference type means any hierarchical reference.
                if (referenceTypeId == null)
                {
                    referenceTypeId = ReferenceTypeIds.HierarchicalReferences;
                }

                ArrayOf<ReferenceNode> references = source.FindReferences(referenceTypeId, isInverse, true, Server.TypeManager);

                for (int ii = 0; ii < references.Count; ii++)
                {
                    ReferenceNode reference = references[ii];

                    if (reference.TargetId.IsAbsolute)
                    {
                        continue;
                    }

                    if (!m_nodes.TryGetValue((NodeId)reference.TargetId, out Node target))
                    {
                        continue;
                    }

                    if (target.BrowseName != targetName)
                    {
                        continue;
                    }

                    return target;
                }

                return null;
            }
        }
        #endregion

        #region Node Management

        /// <summary>
        /// Finds the in memory node.
        /// </summary>
        /// <param name="nodeId">The node id.</param>
        /// <returns>The node.</returns>
        public Node FindInMemoryNode(NodeId nodeId)
        {
            lock (m_lock)
            {
                if (m_nodes.TryGetValue(nodeId, out Node node))
                {
                    return node;
                }

                return null;
            }
        }
        #endregion

        #region Evaluate Access Restrictions (4.2.0 Role Permissions)
        /// <summary>
        ///check if a given node is restricted for the user in the invoked service
        /// </summary>
        /// <param name="accessRestriction">The access restriction to check.</param>
        /// <param name="context">The request conext of the service call.</param>
        /// <returns>True if the node or operation should be restricted and if the node/operation isn't restricted, true otherwise</returns>
        private bool EvaluateAccessRestriction(AccessRestrictionType accessRestriction, RequestContext context)
        {
            return context.EvaluateAccessRestriction(accessRestriction);
        }

        internal bool TryGetRolePermissions(Node node, out IRolePermissions rolePermissions)
        {
            // A permission set on the node itself takes precedence over the default of the node
            // id's namespace.
            if (node.IsRolePermissionsSet)
            {
                rolePermissions = node.IRolePermissions;
                return true;
            }
            else
            {
                return TryGetDefaultRolePermissions(node.NodeId.NamespaceIndex, out rolePermissions);
            }
        }

        internal bool TryGetDefaultRolePermissions(ushort namespaceIndex, out IRolePermissions rolePermissions)
        {
            // Before EvaluateNamespaceMetaData has run there are no defaults, and every lookup
            // fails.
            if (m_defaultRolePermissions == null)
            {
                rolePermissions = null;
                return false;
            }
            return m_defaultRolePermissions.TryGetValue(namespaceIndex, out rolePermissions);
        }

        private bool TryGetDefaultRolePermissionsValue(ushort namespaceIndex, out RolePermissionTypeCollection rolePermissions)
        {
            if (m_defaultRolePermissions != null)
            {
                if (TryGetDefaultRolePermissions(namespaceIndex, out IRolePermissions irolePermissions))
                {
                    // Only the RolePermissions implementation exposes the attribute collection, so
                    // any other IRolePermissions yields false.
                    if (irolePermissions is RolePermissions evaluatedRolePermissions)
                    {
                        rolePermissions = evaluatedRolePermissions.AttributeValue;
                        return true;
                    }
                }
            }

            rolePermissions = null;
            return false;
        }

        #endregion

        #region Namespace Metadata
        public bool TryGetNamespaceMetadata(ushort namespaceIndex, out NamespaceMetadataModel namespaceMetadata)
        {
            if (m_namespaceMetaData == null)
            {
                namespaceMetadata = null;
                return false;
            }
            return m_namespaceMetaData.TryGetValue(namespaceIndex, out namespaceMetadata);
        }

        #endregion


        /// <inheritdoc/>
        public IRolePermissions ConvertRolePermissions(RolePermissionTypeCollection rolePermissionAttributeValue)
        {
            // Evaluation uses the server's effective role configurations at the time of the call.
            return RolePermissions.Evaluate(rolePermissionAttributeValue, Server.EffectiveRoleConfigurations);
        }

        #region virtual methods

        /// <summary>
        /// Gets the namespace metadata models of this instance, by readeing Nodes where TypeDefinition == NamespaceMetadataType of node NamespaceArray.
        /// </summary>
        public virtual void EvaluateNamespaceMetaData()
        {
            IList<NodeId> GetCurrentNamespaceMetaDataTypeIds()
            {
                List<NodeId> metadataNodeIds = new List<NodeId>();
                var client = Server.InternalClient;
                var context = Server.DefaultRequestContext;

                BrowseDescription browseDescription = new BrowseDescription();
                browseDescription.BrowseDirection = BrowseDirection.Forward;
                browseDescription.IncludeSubtypes = true;
                // The metadata objects are found among the forward hierarchical children of the
                // server's Namespaces object. They are browsed through the internal client with
                // the default request context.
                browseDescription.NodeId = ObjectIds.Server_Namespaces;
                browseDescription.ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences;
                browseDescription.ResultMask = (uint)BrowseResultMask.All;

                foreach (var referenceDescription in client.Browse(
                    context,
                    (ViewHandle)null,
                    browseDescription))
                {
                    // Only NamespaceMetadataType instances whose node ids lie in this manager's
                    // namespace indexes are taken.
                    if ((NodeId)referenceDescription.TypeDefinition == ObjectTypeIds.NamespaceMetadataType &&
                        m_namespaceIndexes.Contains(referenceDescription.NodeId.NamespaceIndex))
                    {
                        metadataNodeIds.Add((NodeId)referenceDescription.NodeId);
                    }
                }

                return metadataNodeIds;
            }

            // The entry and exit traces are paired. The finally block writes the exit trace on the
            // early return and on exceptions as well.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> BaseNodeManager.EvaluateNamespaceMetaData");
            }

            try
            {
                // Evaluation happens once per instance. A non-null m_defaultAccessRestrictions
                // marks it as done.
                if (m_defaultAccessRestrictions != null)
                {
                    return;
                }

                // Both maps are created before the browse. A later call therefore returns early
                // even if this one threw partway and left them partly filled.
                m_defaultAccessRestrictions = new Dictionary<ushort, AccessRestrictionType>();
                m_defaultRolePermissions = new Dictionary<ushort, IRolePermissions>();
                foreach (var id in GetCurrentNamespaceMetaDataTypeIds())
                {
                    EvaluateNamespaceMetaDataOfModel(id);
                }
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= BaseNodeManager.EvaluateNamespaceMetaData");
                }
            }
        }
        #endregion

    }
}
