#region Using Directives

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using NormeTra.UaBase;

#endregion Using Directives

namespace NormeTra.UaServer
{
    /// <summary>
    /// Type Manager.
    /// </summary>
    public class TypeManager : ITypeTable
    {
        #region Constructors, Destructor, Initialization

        /// <summary>
        /// The server manager
        /// </summary>
        private readonly ServerManager m_server;

        /// <summary>
        /// Types
        /// </summary>
        private readonly Dictionary<NodeId, NodeId> m_types;

        /// <summary>
        /// Encodings
        /// </summary>
        private Dictionary<NodeId, NodeId> m_encodings;

        /// <summary>
        /// Reference Types
        /// </summary>
        private Dictionary<QualifiedName, NodeId> m_referenceTypes;

        /// <summary>
        /// Reference Type Names
        /// </summary>
        private Dictionary<NodeId, QualifiedName> m_referenceTypeNames;

        /// <summary>
        /// Instantiated Types
        /// </summary>
        private Dictionary<NodeId, FullyInstantiatedType> m_fullyInstantiatedTypes;

        /// <summary>
        /// Creates a instance.
        /// </summary>
        /// <param name="server">The server.</param>
        public TypeManager(ServerManager server)
        {
            m_server = server;
            m_types = new Dictionary<NodeId, NodeId>();
        }

        /// <summary>
        /// Locks this instance.
        /// </summary>
        private readonly object m_lock = new object();

        #endregion Constructors, Destructor, Initialization

        #region ITypeTable Members

        /// <summary>
        /// Checks if a type exists in the type tree (should only be used on full table).
        /// </summary>
        /// <param name="typeId">The type identifier.</param>
        /// <returns>True, if the type is known.</returns>
        public bool IsKnown(ExpandedNodeId typeId)
        {
            if (typeId.IsAbsolute)
            {
                return false;
            }

            lock (m_lock)
            {
                NodeId value = null;
                return m_types.TryGetValue((NodeId)typeId, out value);
            }
        }

        /// <summary>
        /// Checks if a type exists in the hierarchy.
        /// </summary>
        /// <param name="typeId">The type identifier.</param>
        /// <returns>True, if the type is known.</returns>
        public bool IsKnown(NodeId typeId)
        {
            lock (m_lock)
            {
                NodeId value = null;
                return m_types.TryGetValue(typeId, out value);
            }
        }

        /// <summary>
        /// Finds the super type.
        /// </summary>
        /// <param name="typeId">The type identifier.</param>
        /// <returns>The supertype</returns>
        public NodeId FindSuperType(ExpandedNodeId typeId)
        {
            if (typeId.IsAbsolute)
            {
                return null;
            }

            lock (m_lock)
            {
                NodeId superType = null;
                return m_types.TryGetValue((NodeId)typeId, out superType) ? superType : null;
            }
        }

        /// <summary>
        /// Finds the super type.
        /// </summary>
        /// <param name="typeId">The type identifier.</param>
        /// <returns>The supertype</returns>
        public NodeId FindSuperType(NodeId typeId)
        {
            lock (m_lock)
            {
                NodeId superType = null;
                return m_types.TryGetValue(typeId, out superType) ? superType : null;
            }
        }

        /// <summary>
        /// Checks if a subtype is of a supertype (based in the full type tree).
        /// </summary>
        /// <param name="subTypeId">The sub type id.</param>
        /// <param name="superTypeId">The super type id.</param>
        /// <returns>True, if subtype is of supertype.</returns>
        public bool IsTypeOf(ExpandedNodeId subTypeId, ExpandedNodeId superTypeId)
        {
            if (subTypeId.IsAbsolute)
            {
                return false;
            }

            lock (m_lock)
            {
                while (subTypeId != null)
                {
                    if (subTypeId == superTypeId)
                    {
                        return true;
                    }

                    NodeId superType = null;

                    if (!m_types.TryGetValue((NodeId)subTypeId, out superType))
                    {
                        break;
                    }

                    subTypeId = superType;
                }
            }

            return false;
        }

        /// <summary>
        /// Checks if a subtype is of a supertype (based in the hierarchy).
        /// </summary>
        /// <param name="subTypeId">The sub type id.</param>
        /// <param name="superTypeId">The super type id.</param>
        /// <returns>True, if subtype is of supertype.</returns>
        public bool IsTypeOf(NodeId subTypeId, NodeId superTypeId)
        {
            lock (m_lock)
            {
                while (subTypeId != null)
                {
                    if (subTypeId == superTypeId)
                    {
                        return true;
                    }

                    NodeId superType = null;

                    if (!m_types.TryGetValue(subTypeId, out superType))
                    {
                        break;
                    }

                    subTypeId = superType;
                }
            }

            return false;
        }

        /// <summary>
        /// Finds the name of a reference type.
        /// </summary>
        /// <param name="referenceTypeId">The reference type id.</param>
        /// <returns>The reference type.</returns>
        public QualifiedName FindReferenceTypeName(NodeId referenceTypeId)
        {
            lock (m_lock)
            {
                if (m_referenceTypeNames != null)
                {
                    QualifiedName qname = null;

                    if (!m_referenceTypeNames.TryGetValue(referenceTypeId, out qname))
                    {
                        return null;
                    }

                    return qname;
                }

                return null;
            }
        }

        /// <summary>
        /// Find reference type by browse name.
        /// </summary>
        /// <param name="browseName">Name of the browse.</param>
        /// <returns>The reference type.</returns>
        public NodeId FindReferenceType(QualifiedName browseName)
        {
            lock (m_lock)
            {
                if (m_referenceTypes != null)
                {
                    NodeId id = null;

                    if (!m_referenceTypes.TryGetValue(browseName, out id))
                    {
                        return null;
                    }

                    return id;
                }

                return null;
            }
        }

        /// <summary>
        /// Finds the data type id related to a encoding id.
        /// </summary>
        /// <param name="encodingId">The encoding id.</param>
        /// <returns>The data type.</returns>
        public NodeId FindDataTypeId(ExpandedNodeId encodingId)
        {
            if (encodingId.IsAbsolute)
            {
                encodingId = encodingId.ToNodeId(m_server.NamespaceUris);
            }

            lock (m_lock)
            {
                if (m_encodings != null)
                {
                    NodeId typeId = null;

                    if (!m_encodings.TryGetValue((NodeId)encodingId, out typeId))
                    {
                        return null;
                    }

                    return typeId;
                }

                return null;
            }
        }

        /// <summary>
        /// Finds the data type id related to a encoding id.
        /// </summary>
        /// <param name="encodingId">The encoding id.</param>
        /// <returns>The data type.</returns>
        public NodeId FindDataTypeId(NodeId encodingId)
        {
            lock (m_lock)
            {
                if (m_encodings != null)
                {
                    NodeId typeId = null;

                    if (!m_encodings.TryGetValue(encodingId, out typeId))
                    {
                        return null;
                    }

                    return typeId;
                }

                return null;
            }
        }

        #endregion ITypeTable Members

        #region Public Methods

        /// <summary>
        /// Adds the super type of a subtype.
        /// </summary>
        /// <param name="subtypeId">The subtype id.</param>
        /// <param name="superTypeId">The super type id.</param>
        public void RegisterType(NodeId subtypeId, NodeId superTypeId)
        {
            if (NodeId.IsNull(subtypeId))
            {
                throw new ArgumentNullException("subtypeId");
            }

            lock (m_lock)
            {
                m_types[subtypeId] = superTypeId;
            }
        }

        /// <summary>
        /// Removes a type from the tree.
        /// </summary>
        /// <param name="typeId">The type id.</param>
        public void UnregisterType(NodeId typeId)
        {
            if (NodeId.IsNull(typeId))
            {
                throw new ArgumentNullException("typeId");
            }

            lock (m_lock)
            {
                m_types.Remove(typeId);
            }
        }

        /// <summary>
        /// Add new reference type to the table.
        /// </summary>
        /// <param name="referenceTypeId">The reference type id.</param>
        /// <param name="referenceTypeName">Name of the reference type.</param>
        public void RegisterReferenceType(NodeId referenceTypeId, QualifiedName referenceTypeName)
        {
            if (NodeId.IsNull(referenceTypeId))
            {
                throw new ArgumentNullException("referenceTypeId");
            }

            if (QualifiedName.IsNull(referenceTypeName))
            {
                throw new ArgumentNullException("referenceTypeName");
            }

            lock (m_lock)
            {
                if (m_referenceTypes == null)
                {
                    m_referenceTypes = new Dictionary<QualifiedName, NodeId>();
                }

                m_referenceTypes[referenceTypeName] = referenceTypeId;
                
                if (m_referenceTypeNames == null)
                {
                    m_referenceTypeNames = new Dictionary<NodeId, QualifiedName>();
                }

                m_referenceTypeNames[referenceTypeId] = referenceTypeName;
            }
        }

        /// <summary>
        /// Removes a reference type from the tree.
        /// </summary>
        /// <param name="referenceTypeId">The reference type id.</param>
        public void UnregisterReferenceType(NodeId referenceTypeId)
        {
            if (NodeId.IsNull(referenceTypeId))
            {
                throw new ArgumentNullException("referenceTypeId");
            }

            lock (m_lock)
            {
                if (m_referenceTypeNames == null)
                {
                    return;
                }

                QualifiedName referenceTypeName = null;

                if (m_referenceTypeNames.TryGetValue(referenceTypeId, out referenceTypeName))
                {
                    m_referenceTypes.Remove(referenceTypeName);
                    m_referenceTypeNames.Remove(referenceTypeId);
                }
            }
        }

        /// <summary>
        /// Add a encoding to the table.
        /// </summary>
        /// <param name="encodingId">The id of the encoding.</param>
        /// <param name="dataTypeId">The data type id.</param>
        public void RegisterEncoding(NodeId encodingId, NodeId dataTypeId)
        {
            if (NodeId.IsNull(encodingId))
            {
                throw new ArgumentNullException("encodingId");
            }

            if (NodeId.IsNull(dataTypeId))
            {
                throw new ArgumentNullException("dataTypeId");
            }

            lock (m_lock)
            {
                if (m_encodings == null)
                {
                    m_encodings = new Dictionary<NodeId, NodeId>();
                }

                m_encodings[encodingId] = dataTypeId;
            }
        }

        /// <summary>
        /// Removes the encodings.
        /// </summary>
        /// <param name="encodingId">The encoding id.</param>
        public void UnregisterEncoding(NodeId encodingId)
        {
            if (NodeId.IsNull(encodingId))
            {
                throw new ArgumentNullException("encodingId");
            }

            lock (m_lock)
            {
                if (m_encodings != null)
                {
                    m_encodings.Remove(encodingId);
                }
            }
        }

        /// <summary>
        /// Registers the fully instantiated type.
        /// </summary>
        /// <param name="typeId">The type identifier.</param>
        /// <param name="type">The type.</param>
        internal void RegisterFullyInstantiatedType(NodeId typeId, FullyInstantiatedType type)
        {
            if (NodeId.IsNull(typeId))
            {
                throw new ArgumentNullException("typeId");
            }

            if (type == null)
            {
                throw new ArgumentNullException("type");
            }

            lock (m_lock)
            {
                if (m_fullyInstantiatedTypes == null)
                {
                    m_fullyInstantiatedTypes = new Dictionary<NodeId, FullyInstantiatedType>();
                }

                m_fullyInstantiatedTypes[typeId] = type;
            }
        }

        /// <summary>
        /// Removes the fully instantiated type.
        /// </summary>
        /// <param name="typeId">The type identifier.</param>
        internal void UnregisterFullyInstantiatedType(NodeId typeId)
        {
            if (NodeId.IsNull(typeId))
            {
                throw new ArgumentNullException("typeId");
            }

            lock (m_lock)
            {
                if (m_fullyInstantiatedTypes != null)
                {
                    m_fullyInstantiatedTypes.Remove(typeId);
                }
            }
        }

        /// <summary>
        /// Finds the fully instantiated type.
        /// </summary>
        /// <param name="typeId">The type identifier.</param>
        /// <returns>The fully instantiated type, or null if it is not registered.</returns>
        internal FullyInstantiatedType FindFullyInstantiatedType(NodeId typeId)
        {
            if (NodeId.IsNull(typeId))
            {
                throw new ArgumentNullException("typeId");
            }

            lock (m_lock)
            {
                if (m_fullyInstantiatedTypes != null)
                {
                    FullyInstantiatedType type = null;

                    if (m_fullyInstantiatedTypes.TryGetValue(typeId, out type))
                    {
                        return type;
                    }
                }

                return null;
            }
        }

        #endregion Public Methods
    }

    /// <summary>
    /// The fully instantiated type.
    /// </summary>
    internal class FullyInstantiatedType
    {
        public Dictionary<QualifiedPath, FullyInstantiatedInstance> Hierarchy { get; }

        public HashSet<FullyInstantiatedReference> References { get; }

        public FullyInstantiatedType(
            Dictionary<QualifiedPath, FullyInstantiatedInstance> hierarchy,
            HashSet<FullyInstantiatedReference> references
        )
        {
            Hierarchy = new Dictionary<QualifiedPath, FullyInstantiatedInstance>(hierarchy);
            References = new HashSet<FullyInstantiatedReference>(references);
        }

        public FullyInstantiatedType()
        {
            Hierarchy = new Dictionary<QualifiedPath, FullyInstantiatedInstance>();
            References = new HashSet<FullyInstantiatedReference>();
        }

        public FullyInstantiatedType(
            FullyInstantiatedType type
        )
            : this(type.Hierarchy, type.References)
        {
        }

        /// <summary>
        /// Adds the instances to a fully instantiated type at a specified root.
        /// </summary>
        public void IntegrateChild(QualifiedPath basePath, FullyInstantiatedType instances, bool replaceChildNode)
        {
            Integrate(instances, replaceChildNode, false, basePath);
        }

        /// <summary>
        /// Adds additional reference and nodes from a subtype
        /// </summary>
        public void IntegrateSubtype(FullyInstantiatedType additionalNodes)
        {
            Integrate(additionalNodes, true, true);
        }

        /// <summary>
        /// Integrates the specified instances.
        /// </summary>
        /// <param name="instances">The instances.</param>
        /// <param name="replaceRootNode">if set to <c>true</c> [replace root node].</param>
        /// <param name="replaceExistingNodes">if set to <c>true</c> [replace existing nodes].</param>
        /// <param name="basePath">The basePath.</param>
        private void Integrate(
            FullyInstantiatedType instances,
            bool replaceRootNode,
            bool replaceExistingNodes,
            QualifiedPath basePath = default(QualifiedPath))
        {
            //Add instances
            QualifiedPath targetPath = basePath;

            foreach (var entry in instances.Hierarchy)
            {
                // Skip root node
                if (!replaceRootNode && entry.Key == default(QualifiedPath))
                {
                    continue;
                }

                QualifiedPath newPath = targetPath + entry.Key;

                FullyInstantiatedInstance existingEntry;

                if (!Hierarchy.TryGetValue(newPath, out existingEntry))
                {
                    // normal case, append to hierarchy
                    Hierarchy[newPath] = new FullyInstantiatedInstance(
                        newPath,
                        entry.Value.Node,
                        entry.Value.Keep,
                        entry.Value.TypeNode);

                    continue;
                }

                bool rootNode = entry.Key == default(QualifiedPath);

                if (!replaceExistingNodes && !(replaceRootNode && rootNode))
                {
                    //skip execution if we are not replacing existing nodes
                    continue;
                }

                // Replace hierarchy entry with new node, falling back to the existing node
                Hierarchy[newPath] = new FullyInstantiatedInstance(
                    newPath, 
                    entry.Value.Node ?? existingEntry.Node, 
                    existingEntry.Keep,
                    entry.Value.TypeNode);
            }

            // Add references to hierarchy
            foreach (FullyInstantiatedReference browseTarget in instances.References)
            {
                FullyInstantiatedReference newTarget = new FullyInstantiatedReference(
                    targetPath + browseTarget.SourcePath, 
                    browseTarget.ReferenceTypeId,
                    browseTarget.IsInverse, 
                    targetPath + browseTarget.TargetPath);

                References.Add(newTarget);
            }
        }

        /// <summary>
        /// Marks the specified path to be kept when browsed with BaseAndGeneratedTypes references (overwrite ModellingRule = Optional)
        /// </summary>
        public void Keep(QualifiedPath browsePath)
        {
            FullyInstantiatedInstance hierarchyEntry;
            
            if (Hierarchy.TryGetValue(browsePath, out hierarchyEntry))
            {
                Hierarchy[browsePath] = new FullyInstantiatedInstance(
                    hierarchyEntry.BrowsePath,
                    hierarchyEntry.Node, 
                    true,
                    hierarchyEntry.TypeNode);
            }
        }

        /// <summary>
        /// Removes any optional entries with BaseAndGeneratedTypes references
        /// </summary>
        public void RemoveOptionals()
        {
            var optionals = Hierarchy.Where(kv => kv.Key != QualifiedPath.Empty && kv.Value.IsOptional)
                .Select(kv => kv.Key)
                .ToList();

            foreach (QualifiedPath key in Hierarchy.Where(kv => kv.Key != QualifiedPath.Empty)
                .Where(kv => kv.Value.IsOptional
                             || optionals.Any(o => kv.Key.StartsWith(o))
                             )
                .Select(kv => kv.Key)
                .ToList())
            {
                Hierarchy.Remove(key);
            }

            foreach (FullyInstantiatedReference item in References.Where(item => optionals.Any(o => item.SourcePath.StartsWith(o) || item.TargetPath.StartsWith(o))).ToList())
            {
                References.Remove(item);
            }
        }
    }

    /// <summary>
    /// A wrapper for a node in a fully instantiated type.
    /// </summary>
    internal class FullyInstantiatedInstance
    {
        /// <summary>
        /// Gets the browse path.
        /// </summary>
        /// <value>
        /// The browse path.
        /// </value>
        public QualifiedPath BrowsePath { get; }

        /// <summary>
        /// Gets the node.
        /// </summary>
        /// <value>
        /// The node.
        /// </value>
        public Node Node { get; }

        /// <summary>
        /// Gets a value indicating whether this instance is optional.
        /// </summary>
        internal bool IsOptional
        {
            get
            {
                return
                    !Keep
                    && Node is InstanceNode instanceNode
                    && instanceNode.ModellingRuleId == ObjectIds.ModellingRule_Optional;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this instance must always be kept.
        /// This could be necessary if this instance exists on a type that is instantiated multiple times
        /// and the instances are integrated together.
        /// </summary>
        internal bool Keep { get; }

        /// <summary>
        /// Gets the type node.
        /// </summary>
        /// <value>
        /// The type node.
        /// </value>
        internal TypeNode TypeNode { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="FullyInstantiatedInstance"/> class.
        /// </summary>
        /// <param name="browsePath">The browse path.</param>
        /// <param name="node">The node.</param>
        public FullyInstantiatedInstance(QualifiedPath browsePath, Node node, bool keep, TypeNode typeNode)
        {
            BrowsePath = browsePath;
            Node = node;
            Keep = keep;
            TypeNode = typeNode;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FullyInstantiatedInstance"/> class.
        /// </summary>
        /// <param name="browsePath">The browse path.</param>
        /// <param name="node">The node.</param>
        public FullyInstantiatedInstance(QualifiedPath browsePath, Node node)
            : this(browsePath, node, false, null)
        {
        }

        /// <summary>
        /// Creates the node.
        /// </summary>
        /// <returns>The created node.</returns>
        public Node CreateNode()
        {
            if (TypeNode != null)
            {
                // Node declared by explicit type definition -> check node class
                if (TypeNode.NodeClass == NodeClass.ObjectType)
                {
                    ObjectNode node;

                    if (Node is ObjectNode)
                    {
                        node = (ObjectNode)Node.Copy(false);
                    }
                    else
                    {
                        node = new ObjectNode() { NodeClass = NodeClass.Object };
                    }

                    node.Description = TypeNode.Description;
                    node.TypeDefinitionId = TypeNode.NodeId;

                    return node;
                }

                if (TypeNode.NodeClass == NodeClass.VariableType)
                {
                    VariableNode node;

                    if (Node is VariableNode)
                    {
                        node = (VariableNode)Node.Copy(false);
                    }
                    else
                    {
                        node = new VariableNode()
                        {
                            NodeClass = NodeClass.Variable,
                            AccessLevel = 3, // CurrentRead | CurrentWrite
                            MinimumSamplingInterval = 0,
                            Historizing = false
                        };
                    }

                    node.Description = TypeNode.Description;
                    node.TypeDefinitionId = TypeNode.NodeId;

                    VariableTypeNode variableTypeNode = TypeNode as VariableTypeNode;

                    if (variableTypeNode != null)
                    {
                        node.DataType = variableTypeNode.DataType;
                        node.ValueRank = variableTypeNode.ValueRank;
                        node.ArrayDimensions = variableTypeNode.ArrayDimensions;
                    }

                    return node;
                }

                throw new InvalidOperationException($"Cannot create node for type node {TypeNode.NodeId}");
            }

            return Node.Copy(true);
        }
    }

    /// <summary>
    /// A reference wrapper in a fully instantiated type.
    /// </summary>
    [DebuggerDisplay("{DebuggerDisplay}")]
    internal class FullyInstantiatedReference
    {
        /// <summary>
        /// Gets the source path.
        /// </summary>
        /// <value>
        /// The source path.
        /// </value>
        public QualifiedPath SourcePath { get; }

        /// <summary>
        /// Gets the reference type id.
        /// </summary>
        /// <value>
        /// The reference type id.
        /// </value>
        public NodeId ReferenceTypeId { get; }

        /// <summary>
        /// Gets a value indicating whether this instance is inverse.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is inverse; otherwise, <c>false</c>.
        /// </value>
        public bool IsInverse { get; }

        /// <summary>
        /// Gets the target path.
        /// </summary>
        /// <value>
        /// The target path.
        /// </value>
        public QualifiedPath TargetPath { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="FullyInstantiatedReference"/> class.
        /// </summary>
        /// <param name="sourcePath">The source path.</param>
        /// <param name="referenceTypeId">The reference type identifier.</param>
        /// <param name="isInverse">if set to <c>true</c> [is inverse].</param>
        /// <param name="targetPath">The target path.</param>
        public FullyInstantiatedReference(
            QualifiedPath sourcePath,
            NodeId referenceTypeId,
            bool isInverse,
            QualifiedPath targetPath)
        {
            SourcePath = sourcePath;
            ReferenceTypeId = referenceTypeId;
            IsInverse = isInverse;
            TargetPath = targetPath;
        }

        internal string DebuggerDisplay => IsInverse
            ? $"{SourcePath} <- {TargetPath}"
            : $"{SourcePath} -> {TargetPath}";

        #region Equals and hash code

        public override bool Equals(object obj)
        {
            return obj is FullyInstantiatedReference other
                   && SourcePath == other.SourcePath
                   && EqualityComparer<NodeId>.Default.Equals(ReferenceTypeId, other.ReferenceTypeId)
                   && IsInverse == other.IsInverse
                   && TargetPath == other.TargetPath;
        }

        public override int GetHashCode()
        {
            var hashCode = 1136274824;
            hashCode = hashCode * -1521134295 + EqualityComparer<QualifiedPath>.Default.GetHashCode(SourcePath);
            hashCode = hashCode * -1521134295 + EqualityComparer<NodeId>.Default.GetHashCode(ReferenceTypeId);
            hashCode = hashCode * -1521134295 + IsInverse.GetHashCode();
            hashCode = hashCode * -1521134295 + EqualityComparer<QualifiedPath>.Default.GetHashCode(TargetPath);
            return hashCode;
        }

        #endregion
    }
}
