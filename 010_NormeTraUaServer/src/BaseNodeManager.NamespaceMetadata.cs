/*
 * Reads the NamespaceMetadata objects of the namespaces this node manager owns and turns their
 * DefaultAccessRestrictions and DefaultRolePermissions properties into defaults kept per namespace
 * index. Before that, it gives custom Role objects role permissions and encryption restrictions.
 * EvaluateNamespaceMetaDataAndRoles drives the sequence. It browses the RoleSet and
 * Server.Namespaces through the server's internal client, calls EvaluateNamespaceMetaDataOfModel
 * for each namespace not yet in m_defaultAccessRestrictions, and ends with
 * EvaluateRolePermissions, which turns each node's RolePermissions into an IRolePermissions.
 * CreateTypeDictionary and CreateGenericDataType form a second pair that shares m_dictionaries
 * under InMemoryNodeLock: a dictionary must exist for a schema namespace URI before data types
 * naming that URI can be added.
 */
#region Using Directives
using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaBase;
#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// An object that stores the contents of an address space.
    /// </summary>
    public partial class BaseNodeManager : IDisposable,
        IObjectMappingManager,
        IUserAccessManager,
        IAdvancedNodeManager,
        IEventManagerEx,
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
        INodeManagerEx
    {
        #region Private Methods

        /// <summary>
        /// Handles one NamespaceMetadata node. Its Default* property values go into
        /// m_defaultAccessRestrictions and m_defaultRolePermissions, keyed by the namespace index
        /// of the metadata node itself, and a NamespaceMetadataModel is then linked to the node.
        /// Where the node has neither DefaultAccessRestrictions nor DefaultRolePermissions, it only
        /// fills empty static NodeId properties and returns without linking a model. Both
        /// dictionaries must already exist; EvaluateNamespaceMetaDataAndRoles creates them before
        /// calling this method.
        /// </summary>
        private void EvaluateNamespaceMetaDataOfModel(NodeId namespaceMetaDataId)
        {
            if (TraceServerModule.IncludeInterfaceCall)
            {
                TraceServerModule.InterfaceCall($"=> {nameof(BaseNodeManager)}.{nameof(EvaluateNamespaceMetaDataOfModel)}({namespaceMetaDataId})");
            }

            // The try/finally makes sure the exit trace is written on every path, including the
            // early returns below and any exception that leaves the method.
            try
            {
                // Translates a single forward HasProperty hop from parentId to a child with the
                // given browse name. It returns that child's NodeId only when both the Translate
                // call and the path result are good and exactly one target matches. A missing
                // property and an ambiguous match both give null, so callers treat them alike as
                // "absent".
                NodeId GetPropertyId(NodeId parentId, string browseName)
                {
                    // Browse for known nodes
                    BrowsePathResult browsePathResult = new BrowsePathResult();
                    StatusCode statusCode = Server.InternalClient.Translate(Server.DefaultRequestContext,
                        parentId,
                        new RelativePath()
                        {
                            Elements = new RelativePathElementCollection() {
                                new RelativePathElement(){
                                    IsInverse = false,
                                    ReferenceTypeId = ReferenceTypeIds.HasProperty,
                                    TargetName = browseName
                                }
                            }
                        },
                        0, browsePathResult);
                    if (statusCode.IsGood())
                    {
                        if (browsePathResult.StatusCode.IsGood() && browsePathResult.Targets.Count == 1)
                        {
                            return (NodeId)browsePathResult.Targets[0].TargetId;
                        }
                    }
                    return null;
                }


                NodeId defaultAccessRestrictionsId = GetPropertyId(namespaceMetaDataId, "DefaultAccessRestrictions"); ;
                NodeId defaultRolePermissionsId = GetPropertyId(namespaceMetaDataId, "DefaultRolePermissions"); ;
                // The static NodeId branch runs only when both Default* properties are absent. If
                // either one exists, the static properties are left untouched and the defaults are
                // evaluated instead.
                if (defaultAccessRestrictionsId == null && defaultRolePermissionsId == null)
                {
                    NodeId staticNodeIdTypesId = GetPropertyId(namespaceMetaDataId, "StaticNodeIdTypes");
                    NodeId staticNumericNodeIdRangeId = GetPropertyId(namespaceMetaDataId, "StaticNumericNodeIdRange");
                    NodeId staticStringNodeIdPatternId = GetPropertyId(namespaceMetaDataId, "StaticStringNodeIdPattern");
                    // With none of the three static properties present, there is nothing to fill
                    // in and no model is linked.
                    if (staticNodeIdTypesId == null &&
                        staticNumericNodeIdRangeId == null &&
                        staticStringNodeIdPatternId == null)
                    {
                        // Not available -> quit
                        return;
                    }
                    // The three reads go out in one call, and results come back in request order.
                    // So result[0], result[1] and result[2] belong to StaticNodeIdTypes,
                    // StaticNumericNodeIdRange and StaticStringNodeIdPattern.
                    var result = Server.InternalClient.Read(Server.DefaultRequestContext, TimestampsToReturn.Both,
                        new List<ReadValueId>()
                        {
                            new ReadValueId()
                            {
                                NodeId = staticNodeIdTypesId,
                                AttributeId = Attributes.Value
                            },
                            new ReadValueId()
                            {
                                NodeId = staticNumericNodeIdRangeId,
                                AttributeId = Attributes.Value
                            },
                            new ReadValueId()
                            {
                                NodeId = staticStringNodeIdPatternId,
                                AttributeId = Attributes.Value
                            }
                        });

                    // Only properties whose value is null are written, so any value already given
                    // by the loaded model is kept. A null StaticNodeIdTypes becomes a one-element
                    // list holding the numeric IdType.
                    if (result[0].WrappedValue.IsNull)
                    {
                        // Set to recommended default values
                        Server.InternalClient.WriteAttribute(Server.DefaultRequestContext, staticNodeIdTypesId, Attributes.Value, new Variant(new List<Int32>() { (int)IdType.Numeric }));
                    }
                    // A null range becomes a list with the single range string shown, in the
                    // numeric range form "low:high".
                    if (result[1].WrappedValue.IsNull)
                    {
                        // Set to recommended default values
                        Server.InternalClient.WriteAttribute(Server.DefaultRequestContext, staticNumericNodeIdRangeId, Attributes.Value, new Variant(new List<string>() { "1:1000" }));
                    }
                    if (result[2].WrappedValue.IsNull)
                    {
                        // Set to recommended default values
                        Server.InternalClient.WriteAttribute(Server.DefaultRequestContext, staticStringNodeIdPatternId, Attributes.Value, new Variant(String.Empty));
                    }
                    // This branch ends the method: no defaults are stored for this namespace and
                    // no NamespaceMetadataModel is linked.
                    return;
                }

                // Each Default* property is read on its own. A bad status or a null value leaves
                // the dictionary entry for this namespace index as it was.
                if (defaultAccessRestrictionsId != null)
                {
                    if (TraceServerModule.IncludeData)
                    {
                        TraceServerModule.Data($"DefaultAccessRestrictions found for {namespaceMetaDataId}");
                    }
                    var result = Server.InternalClient.Read(Server.DefaultRequestContext, TimestampsToReturn.Both,
                        new List<ReadValueId>()
                    {
                        new ReadValueId()
                        {
                            AttributeId = Attributes.Value,
                            NodeId = defaultAccessRestrictionsId
                        }
                    });
                    if (result[0].StatusCode.IsGood())
                    {
                        if (!result[0].WrappedValue.IsNull)
                        {
                            object valueObject = result[0].Value;
                            // The value may arrive already typed as the enum, or as a plain
                            // number. The else branch converts the number through ToUInt16 and
                            // casts it to AccessRestrictionType, so a stored 2 becomes
                            // EncryptionRequired.
                            if (valueObject is AccessRestrictionType accessRestriction)
                            {
                                m_defaultAccessRestrictions[namespaceMetaDataId.NamespaceIndex] = accessRestriction;
                            }
                            else
                            {
                                m_defaultAccessRestrictions[namespaceMetaDataId.NamespaceIndex] = (AccessRestrictionType)result[0].WrappedValue.ToUInt16();
                            }
                            if (TraceServerModule.IncludeData)
                            {
                                TraceServerModule.Data($"{nameof(m_defaultAccessRestrictions)} set");
                            }
                        }
                    }
                }

                if (defaultRolePermissionsId != null)
                {
                    if (TraceServerModule.IncludeData)
                    {
                        TraceServerModule.Data($"DefaultRolePermissions found for {namespaceMetaDataId}");
                    }
                    var result = Server.InternalClient.Read(Server.DefaultRequestContext, TimestampsToReturn.Both,
                        new List<ReadValueId>()
                    {
                        new ReadValueId()
                        {
                            AttributeId = Attributes.Value,
                            NodeId = defaultRolePermissionsId
                        }
                    });

                    if (result[0].StatusCode.IsGood())
                    {
                        if (!result[0].WrappedValue.IsNull)
                        {
                            // RolePermissions may be decoded either as a
                            // RolePermissionTypeCollection or as a raw ExtensionObject array. Both
                            // forms are evaluated against the server's effective role
                            // configurations into one IRolePermissions. A value of any other type
                            // stores nothing.
                            if (result[0].Value is RolePermissionTypeCollection rolePermissionCollection)
                            {
                                m_defaultRolePermissions[namespaceMetaDataId.NamespaceIndex] = RolePermissions.Evaluate(rolePermissionCollection, Server.EffectiveRoleConfigurations);
                            }
                            else if (result[0].Value is ExtensionObject[] eoArray)
                            {
                                m_defaultRolePermissions[namespaceMetaDataId.NamespaceIndex] = RolePermissions.Evaluate(ExtensionObject.GetArray<RolePermissionType>(eoArray), Server.EffectiveRoleConfigurations);
                            }
                            if (TraceServerModule.IncludeData)
                            {
                                TraceServerModule.Data($"{nameof(m_defaultRolePermissions)} set");
                            }
                        }
                    }
                }

                // These two trace messages mirror the condition below; they only record why no
                // model gets linked.
                if (TraceServerModule.IncludeInfo)
                {
                    if (DisableMappingNamespaceMetadata)
                    {
                        TraceServerModule.Info($"{nameof(NamespaceMetadataModel)} not created. {nameof(DisableMappingNamespaceMetadata)} is 'true'");
                    }
                    if (GetNodeUserData(namespaceMetaDataId) != null)
                    {
                        TraceServerModule.Info($"{nameof(NamespaceMetadataModel)} not created. UserData at {namespaceMetaDataId} was set before.");
                    }
                }

                // A model is linked only when mapping is enabled and the node has no user data
                // yet. A node that already carries user data, such as a model linked on an earlier
                // call, keeps it.
                if (!DisableMappingNamespaceMetadata &&
                    GetNodeUserData(namespaceMetaDataId) == null)
                {
                    // The map of linked models is created on first use, so it stays null while no
                    // namespace has had a model linked.
                    if (m_namespaceMetaData == null)
                    {
                        m_namespaceMetaData = new Dictionary<ushort, NamespaceMetadataModel>();
                    }
                    // Create UserData for NamespaceMetadataModel
                    try
                    {
                        // Any exception from building or linking the model is logged and
                        // swallowed, so the caller's startup sequence carries on. The
                        // m_namespaceMetaData entry is stored only after LinkModelToNode succeeds.
                        NamespaceMetadataModel nsMetaData = new NamespaceMetadataModel(Server);
                        LinkModelToNode(namespaceMetaDataId,
                            nsMetaData,
                            null, null, 1000, true);
                        m_namespaceMetaData[namespaceMetaDataId.NamespaceIndex] = nsMetaData;
                    }
                    catch (Exception e)
                    {
                        if (TraceServerModule.IncludeError)
                        {
                            TraceServerModule.Error(e, "Unexpected error on Linking NamespaceMetaData");
                        }
                    }
                }
            }
            finally
            {
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall($"<= {nameof(BaseNodeManager)}.{nameof(EvaluateNamespaceMetaDataOfModel)}");
                }
            }
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// The order of steps matters here. Roles are secured first; LinkUnconfiguredRoles runs
        /// only if a custom role was found; then each managed NamespaceMetadata node is evaluated.
        /// EvaluateRolePermissions runs last, after every permission assignment this method makes.
        /// </summary>
        protected void EvaluateNamespaceMetaDataAndRoles()
        {
            // Identify nodes that shall have restricted access
            var roles = Server.InternalClient.Browse(Server.DefaultRequestContext, null,
                new BrowseDescription()
                {
                    NodeId = ObjectIds.Server_ServerCapabilities_RoleSet,
                    ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
                    IncludeSubtypes = true,
                    NodeClassMask = (uint)NodeClass.Object,
                    ResultMask = (uint)BrowseResultMask.All
                });

            // Initialize access rights: admin can browse, read and call, anonymous can browse
            RolePermissionTypeCollection restrictedRolePermissions = new RolePermissionTypeCollection()
            {
                    new RolePermissionType(){
                        RoleId = ObjectIds.WellKnownRole_SecurityAdmin,
                        Permissions = PermissionTypeDataType.Browse | PermissionTypeDataType.ReadRolePermissions | PermissionTypeDataType.Read | PermissionTypeDataType.Call
                    }
            };

            // Differs from the restricted set only by the extra entry that lets Anonymous browse.
            RolePermissionTypeCollection unrestrictedRolePermissions = new RolePermissionTypeCollection()
            {
                    new RolePermissionType(){
                        RoleId = ObjectIds.WellKnownRole_SecurityAdmin,
                        Permissions = PermissionTypeDataType.Browse | PermissionTypeDataType.ReadRolePermissions | PermissionTypeDataType.Read | PermissionTypeDataType.Call
                    },
                    new RolePermissionType(){
                        RoleId = ObjectIds.WellKnownRole_Anonymous,
                        Permissions = PermissionTypeDataType.Browse
                    }
            };

            // Assign role restrictions to the roles in the managed namespaces
            bool foundCustomRoleConfiguration = false;
            foreach (var role in roles)
            {
                // A role qualifies only if it lies outside namespace 0, its type definition equals
                // RoleType exactly (subtypes do not match), and its namespace index is managed by
                // this node manager. Standard roles in namespace 0 are never changed here.
                if (role.NodeId.NamespaceIndex != 0 && (NodeId)role.TypeDefinition == ObjectTypeIds.RoleType && m_namespaceIndexes.Contains(role.NodeId.NamespaceIndex))
                {
                    foundCustomRoleConfiguration = true;

                    // Each matched role gets two permission sets and two access restrictions,
                    // paired by the final flag. Under true go the SecurityAdmin-only set and
                    // EncryptionRequired; under false go the set that also lets Anonymous browse
                    // and no restriction.
                    SetNodePermissions((NodeId)role.NodeId, restrictedRolePermissions, true);
                    SetNodePermissions((NodeId)role.NodeId, unrestrictedRolePermissions, false);

                    // Require encryption for restricted access
                    SetNodeAccessRestriction((NodeId)role.NodeId, AccessRestrictionType.EncryptionRequired, true);
                    SetNodeAccessRestriction((NodeId)role.NodeId, AccessRestrictionType.None, false);
                }
            }

            // LinkUnconfiguredRoles is called only when at least one custom role in a managed
            // namespace was found.
            if (foundCustomRoleConfiguration)
            {
                Server.LinkUnconfiguredRoles();
            }


            // Evaluate default permissions for all namespaces
            var namespaceMetaDataReferences = Server.InternalClient.Browse(Server.DefaultRequestContext, null,
                new BrowseDescription()
                {
                    BrowseDirection = BrowseDirection.Forward,
                    IncludeSubtypes = true,
                    NodeId = ObjectIds.Server_Namespaces,
                    ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
                    ResultMask = (uint)BrowseResultMask.All
                });
            // Keeps only children of Server.Namespaces whose type definition is exactly
            // NamespaceMetadataType and whose own namespace index this node manager manages.
            var namespaceMetaDataNodeIds = new List<NodeId>();
            foreach (var reference in namespaceMetaDataReferences)
            {
                if ((NodeId)reference.TypeDefinition == ObjectTypeIds.NamespaceMetadataType && m_namespaceIndexes.Contains(reference.NodeId.NamespaceIndex))
                {
                    namespaceMetaDataNodeIds.Add((NodeId)reference.NodeId);
                }
            }

            // Evaluate default permissions
            if (m_defaultAccessRestrictions == null)
            {
                m_defaultAccessRestrictions = new Dictionary<ushort, AccessRestrictionType>();
                m_defaultRolePermissions = new Dictionary<ushort, IRolePermissions>();
            }
            foreach (var namespaceMetaDataId in namespaceMetaDataNodeIds)
            {
                // An index already present in m_defaultAccessRestrictions is skipped. An entry is
                // added only after a good, non-null DefaultAccessRestrictions read, so a namespace
                // without that property is evaluated again on every later call.
                if (!m_defaultAccessRestrictions.ContainsKey(namespaceMetaDataId.NamespaceIndex))
                {
                    // Evaluate at startup only
                    EvaluateNamespaceMetaDataOfModel(namespaceMetaDataId);
                    // Create default permissions of the nodes
                    SetNodePermissions(namespaceMetaDataId, "DefaultRolePermissions", unrestrictedRolePermissions, false);
                }
            }

            EvaluateRolePermissions();
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Walks every node in m_nodes. For each node that has a non-empty RolePermissions and no
        /// IRolePermissions yet, it evaluates the collection against the effective role
        /// configurations. A cache local to this call means equal collections (as keys of the
        /// Dictionary) are evaluated once and share one result. Nodes that already hold an
        /// IRolePermissions are skipped, so a changed RolePermissions takes effect here only if its
        /// IRolePermissions was first set back to null.
        /// </summary>
        public virtual void EvaluateRolePermissions()
        {
            if (TraceServerModule.IncludeInterfaceCall)
            {
                TraceServerModule.InterfaceCall($"=> {nameof(BaseNodeManager)}.{nameof(EvaluateRolePermissions)}");
            }

            try
            {
                Dictionary<RolePermissionTypeCollection, IRolePermissions> cachedIRolePermissions = new Dictionary<RolePermissionTypeCollection, IRolePermissions>();
                foreach (var entry in m_nodes)
                {
                    var node = entry.Value;
                    if (node.IsRolePermissionsSet)
                    {
                        if (node.IRolePermissions == null)
                        {
                            IRolePermissions iRolePermissions;
                            if (!cachedIRolePermissions.TryGetValue(node.RolePermissions, out iRolePermissions))
                            {
                                iRolePermissions = RolePermissions.Evaluate(node.RolePermissions, Server.EffectiveRoleConfigurations);
                                cachedIRolePermissions.Add(node.RolePermissions, iRolePermissions);
                            }
                            node.IRolePermissions = iRolePermissions;
                        }
                    }
                }
                // The flag is set only after the whole loop finishes; an exception inside the loop
                // leaves it unchanged.
                RolePermissionsEvaluated = true;
            }
            finally
            {
                if (TraceServerModule.IncludeInterfaceCall)
                {
                    TraceServerModule.InterfaceCall($"<= {nameof(BaseNodeManager)}.{nameof(EvaluateRolePermissions)}");
                }
            }
        }

        /// <summary>
        /// Creates the type dictionary for the Namespace. Please call <see cref="CreateGenericDataType"/> for all required types.
        /// Add the generated dictionary Node references manual to the interface nodes after calling this method and 
        /// set Node values to <see cref="SchemaBuilder.GetBinaryDictionary"/> and <see cref="SchemaBuilder.GetXmlDictionary"/> afterwards.
        /// Call this method once for each namespace URI. Multiple calls will result in exception.
        /// </summary>
        /// <param name="context">The request context.</param>
        /// <param name="settings">The settings to build the dictionary.</param>
        /// <returns>
        /// A instance that can be used to add the dictionary descriptions of the structured types.
        /// </returns>
        public SchemaBuilder CreateTypeDictionary(RequestContext context, CreateTypeDictionarySettings settings)
        {
            // Check params
            if (settings == null)
            {
                throw new ArgumentNullException(nameof(settings));
            }
            // Holding InMemoryNodeLock makes the duplicate check, the node creation and the
            // registration in m_dictionaries a single step with respect to CreateGenericDataType.
            lock (InMemoryNodeLock)
            {
                // Create dictionary storage and add 
                m_dictionaries ??= new Dictionary<string, SchemaBuilder>();

                // Dictionaries are keyed by the schema URI, not the node URI. A second call with
                // the same schema URI throws before any node is created.
                if (m_dictionaries.ContainsKey(settings.NamespaceUriForSchema))
                {
                    throw new ArgumentException("A dictionary with the same Namespace URI already exists.", nameof(settings));
                }

                // A null or empty NamespaceUriForNodes falls back to the first namespace URI of
                // this node manager.
                string namespaceUri = string.IsNullOrEmpty(settings.NamespaceUriForNodes) ? this.NamespaceUris[0] : settings.NamespaceUriForNodes;

                // Get namespace index for namespace uri
                var nodeManagedNamespaceIndex = Server.NamespaceUris.IndexOf(namespaceUri);
                // A URI the server already knows must belong to one of this manager's namespace
                // indexes. An unknown URI is registered through AddNamespaceUri, and the returned
                // index is used for both dictionary nodes.
                if (nodeManagedNamespaceIndex >= 0)
                {
                    // Exists
                    // Is Managed by this NodeManager?
                    if (!this.NamespaceIndexes.Contains((ushort)nodeManagedNamespaceIndex))
                    {
                        throw new ArgumentException("The NamespaceUri already belongs to another NodeManager.", nameof(settings));
                    }
                }
                else
                {
                    // Create new
                    nodeManagedNamespaceIndex = this.AddNamespaceUri(namespaceUri);
                }

                // Create Schema builder
                SchemaBuilder builder = new SchemaBuilder(namespaceUri, settings.NamespaceUriForSchema);

                // create binary schema node
                var nonTypedCreateSettings = new CreateVariableSettings()
                {
                    // NodeAssignment
                    ParentNodeId = ObjectIds.OPCBinarySchema_TypeSystem,
                    ReferenceTypeId = ReferenceTypeIds.HasComponent,
                    RequestedNodeId = new NodeId(settings.BinaryDictionaryNodeId.IdType, settings.BinaryDictionaryNodeId.Identifier, (ushort)nodeManagedNamespaceIndex),
                    BrowseName = settings.BrowseName,
                    AccessLevel = AccessLevels.CurrentRead,
                    DataType = DataTypeIds.ByteString,
                    ValueRank = ValueRanks.Scalar,
                    MinimumSamplingInterval = 0,
                    Historizing = false,
                    TypeDefinitionId = VariableTypeIds.DataTypeDictionaryType,
                    ChildrenSettings = {
                        new ChildVariableSettings(){
                            // Asks for the NamespaceUri child of the dictionary type to be
                            // created, so SetVariableDefaultValue below can fill it with the
                            // schema URI.
                            BrowsePath = { new QualifiedName("NamespaceUri") }
                        }
                    }
                };
                var createResult = CreateVariable(context, nonTypedCreateSettings);
                SetVariableDefaultValue(createResult.NodeId, "NamespaceUri", new Variant(settings.NamespaceUriForSchema));
                // The builder keeps the node id so CreateGenericDataType can later point encodings
                // at this dictionary and write the dictionary bytes into it.
                builder.BinaryDictionaryId = createResult.NodeId;

                var nonTypedXmlCreateSettings = new CreateVariableSettings()
                {
                    // NodeAssignment
                    ParentNodeId = ObjectIds.XmlSchema_TypeSystem,
                    ReferenceTypeId = ReferenceTypeIds.HasComponent,
                    RequestedNodeId = new NodeId(settings.XmlDictionaryNodeId.IdType, settings.XmlDictionaryNodeId.Identifier, (ushort)nodeManagedNamespaceIndex),
                    BrowseName = settings.BrowseName,
                    AccessLevel = AccessLevels.CurrentRead,
                    DataType = DataTypeIds.ByteString,
                    ValueRank = ValueRanks.Scalar,
                    MinimumSamplingInterval = 0,
                    Historizing = false,
                    TypeDefinitionId = VariableTypeIds.DataTypeDictionaryType,
                    ChildrenSettings = {
                        new ChildVariableSettings(){
                            BrowsePath = { new QualifiedName("NamespaceUri") }
                        }
                    }
                };
                createResult = CreateVariable(context, nonTypedXmlCreateSettings);
                SetVariableDefaultValue(createResult.NodeId, "NamespaceUri", new Variant(settings.NamespaceUriForSchema));
                builder.XmlDictionaryId = createResult.NodeId;

                // The builder is stored only after both dictionary nodes exist, so
                // CreateGenericDataType never finds a builder whose dictionary ids are unset.
                m_dictionaries.Add(settings.NamespaceUriForSchema, builder);

                return builder;
            }
        }


        /// <summary>
        /// Creates a generic data type in the address space. The SchemaBuilder for the NamespaceUri has to be created
        /// with <see cref="CreateTypeDictionary"/> first.
        /// Also add a mapping <see cref="ServerBase.MessageContext"/> -> Factory using <see cref="SchemaBuilder.DataTypeMappings"/>.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="dataType">The data type.</param>
        /// <param name="namespaceIndex">The namespace index.</param>
        public void CreateGenericDataType(RequestContext context, GenericDataType dataType, ushort namespaceIndex)
        {
            if (dataType == null)
            {
                throw new ArgumentNullException(nameof(dataType));
            }

            if (dataType.Name == null)
            {
                throw new ArgumentException($"A data type name must be provided.", nameof(dataType));
            }

            // The index is checked against the request context's namespace table. For example,
            // with three URIs in that table, an index of 3 or more throws.
            if (context.NamespaceUris.Count <= namespaceIndex)
            {
                throw new ArgumentOutOfRangeException(nameof(namespaceIndex), "A valid namespace index must be provided.");
            }
            string namespaceUri = context.NamespaceUris[namespaceIndex];

            ExpandedNodeId newDataTypeId = null;
            ExpandedNodeId newBinaryEncodingNodeId = null;
            ExpandedNodeId newXmlEncodingNodeId = null;

            List<IEncodeable> enumValues = null;
            GenericStructureDataType genericStructureDataType = dataType as GenericStructureDataType;
            if (genericStructureDataType != null)
            {
                // Set namespaceUri
                genericStructureDataType.DataTypeId = (genericStructureDataType.DataTypeId != null) ? new ExpandedNodeId(genericStructureDataType.DataTypeId.IdType, genericStructureDataType.DataTypeId.Identifier, namespaceUri) : null;
                newDataTypeId = genericStructureDataType.DataTypeId;
                genericStructureDataType.BinaryEncodingNodeId = (genericStructureDataType.BinaryEncodingNodeId != null) ? new ExpandedNodeId(genericStructureDataType.BinaryEncodingNodeId.IdType, genericStructureDataType.BinaryEncodingNodeId.Identifier, namespaceUri) : null;
                newBinaryEncodingNodeId = genericStructureDataType.BinaryEncodingNodeId;
                genericStructureDataType.XmlEncodingNodeId = (genericStructureDataType.XmlEncodingNodeId != null) ? new ExpandedNodeId(genericStructureDataType.XmlEncodingNodeId.IdType, genericStructureDataType.XmlEncodingNodeId.Identifier, namespaceUri) : null;
                newXmlEncodingNodeId = genericStructureDataType.XmlEncodingNodeId;
            }
            else
            {
                GenericEnumeratedDataType genericEnumeratedDataType = dataType as GenericEnumeratedDataType;
                if (genericEnumeratedDataType != null)
                {
                    // Set namespaceUri
                    genericEnumeratedDataType.DataTypeId = (genericEnumeratedDataType.DataTypeId != null) ? new ExpandedNodeId(genericEnumeratedDataType.DataTypeId.IdType, genericEnumeratedDataType.DataTypeId.Identifier, namespaceUri) : null;
                    newDataTypeId = genericEnumeratedDataType.DataTypeId;

                    // Generate enum strings for enum type support
                    enumValues = new List<IEncodeable>();
                    // Each entry of the enumeration becomes an EnumValueType with its name as
                    // DisplayName and its value, in the order the enumeration yields them. These
                    // later fill the EnumValues property.
                    foreach (var entry in genericEnumeratedDataType)
                    {
                        enumValues.Add(new EnumValueType() { DisplayName = entry.Name, Value = entry.Value });
                    }
                }
            }

            // Validate
            if (newDataTypeId == null)
            {
                throw new ArgumentException($"A data type id must be provided.", nameof(dataType));
            }

            SchemaBuilder schemaBuilder = null;
            lock (InMemoryNodeLock)
            {
                // Create data type in dictionary
                if (m_dictionaries == null || !m_dictionaries.TryGetValue(dataType.Name.Namespace, out schemaBuilder))
                {
                    throw new ArgumentException("A dictionary for the Namespace URI must be created first.", nameof(dataType));
                }
                schemaBuilder.Add(dataType);

                // Create in address space
                var dataTypeNodeId = newDataTypeId.ToNodeId(context.NamespaceUris);
                var dataTypeName = dataType.Name.Name;
                // If a node with this id already exists, creation is skipped, but the encodings
                // below are still added and both dictionary values still rewritten.
                var createDataTypeResult = FindInMemoryNode(dataTypeNodeId);
                if (createDataTypeResult == null)
                {
                    // Select super type: Possible placeholders for data types are: Structure, Union, Enumeration
                    var dataTypeParentNodeId = DataTypeIds.Structure;
                    // The supertype is chosen from the type class. Enumeration maps to
                    // Enumeration, Union and UnionWithEnumeratedTag map to Union, and every other
                    // class stays Structure.
                    switch (dataType.TypeClass)
                    {
                        case GenericDataTypeClass.Enumeration: dataTypeParentNodeId = DataTypeIds.Enumeration; break;
                        case GenericDataTypeClass.Union:
                        case GenericDataTypeClass.UnionWithEnumeratedTag:
                            dataTypeParentNodeId = DataTypeIds.Union; break;
                    }

                    // Create it if not existing
                    CreateDataTypeSettings createDataTypeSettings = new CreateDataTypeSettings()
                    {
                        // NodeAssignment
                        ParentNodeId = dataTypeParentNodeId,
                        ReferenceTypeId = ReferenceTypeIds.HasSubtype,
                        RequestedNodeId = dataTypeNodeId,

                        BrowseName = new QualifiedName(dataTypeName, newDataTypeId.ToNodeId(Server.NamespaceUris).NamespaceIndex),

                        DataTypeDefinition = dataType.DataTypeDefinition(context.NamespaceUris),
                        IsAbstract = false
                    };
                    createDataTypeResult = CreateDataTypeNode(context, createDataTypeSettings);
                    // Registers the new data type node together with its supertype in the server's
                    // type manager.
                    Server.TypeManager.RegisterType(createDataTypeResult.NodeId, createDataTypeSettings.ParentNodeId);

                    // Add factory mapping if data type supports encodings
                    if (genericStructureDataType != null)
                    {
                        // Only structures get a mapping in the message context factory;
                        // enumerations are created without one.
                        Server.MessageContext.Factory.AddGenericDataTypeMapping(genericStructureDataType);
                    }

                    // Also create EnumValues property if data type is Enumeration
                    if (enumValues != null)
                    {
                        // ValueRank 1 makes EnumValues a one-dimensional array of EnumValueType,
                        // holding the entries built from the enumeration.
                        var createEnumValueSettings = new CreateVariableSettings()
                        {
                            ParentNodeId = createDataTypeResult.NodeId,
                            ReferenceTypeId = ReferenceTypeIds.HasProperty,
                            RequestedNodeId = null,
                            BrowseName = new QualifiedName("EnumValues"),
                            AccessLevel = AccessLevels.CurrentRead,
                            DataType = DataTypeIds.EnumValueType,
                            ValueRank = 1,
                            MinimumSamplingInterval = 0,
                            Historizing = false,
                            TypeDefinitionId = VariableTypeIds.PropertyType,

                            Value = new Variant(enumValues)
                        };

                        // Create generic
                        CreateVariable(context, createEnumValueSettings);
                    }

                }

                // A structure gets a "Default Binary" and a "Default XML" encoding. Each points at
                // the matching dictionary node of the schema builder, with ids converted through
                // the request context's namespace table.
                if (genericStructureDataType != null)
                {
                    // Add encodings references and validation data
                    AddEncoding(context, createDataTypeResult.NodeId, dataTypeName, new QualifiedName("Default Binary"), newBinaryEncodingNodeId.ToNodeId(context.NamespaceUris), schemaBuilder.BinaryDictionaryId);
                    AddEncoding(context, createDataTypeResult.NodeId, dataTypeName, new QualifiedName("Default XML"), newXmlEncodingNodeId.ToNodeId(context.NamespaceUris), schemaBuilder.XmlDictionaryId);
                }

                // If dictionary is complete, set data
                SetVariableDefaultValue(schemaBuilder.BinaryDictionaryId, new Variant(schemaBuilder.GetBinaryDictionary()));
                SetVariableDefaultValue(schemaBuilder.XmlDictionaryId, new Variant(schemaBuilder.GetXmlDictionary()));
            }
        }

        #endregion
    }
}
