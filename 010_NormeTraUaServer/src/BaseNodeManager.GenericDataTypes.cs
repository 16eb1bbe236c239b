/*
 * Builds and records generic data type definitions for the server's address space, using
 * m_genericDataTypeDefinitions as a cache keyed by data type NodeId that every public method here
 * reads or fills. GetGenericDataTypeDefinition returns a cached definition or reads the
 * DataTypeDefinition and BrowseName attributes through the internal client and builds a simple,
 * enumeration, option set or structured definition, resolving structure fields and base types
 * recursively. The Create methods validate their settings, create a DataType node linked by
 * HasSubtype, add the EnumStrings, EnumValues, OptionSetValues or encoding nodes it needs, and
 * only then put the settings object into the cache. AddEncoding creates a missing encoding object
 * and dictionary description variable for a data type.
 */
using System;
using System.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    ///     A class that provides access to the Server.
    /// </summary>
    public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
    {
        /// <summary>
        /// Creates, if absent, the encoding object under the data type and a string description
        /// variable inside the dictionary, then links them with HasDescription. For example, a
        /// dictionary id with identifier "Dict" in namespace 2 and the type name "Point" give the
        /// description node id "Dict.Point" in namespace 2, whose value is the type name.
        /// </summary>
        private void AddEncoding(RequestContext context, NodeId dataTypeId, String dataTypeName, QualifiedName encodingName, NodeId encodingId, NodeId dictionaryId)
        {
            // Without both a dictionary and an encoding id there is nothing to link, so nothing is
            // created.
            if (NodeId.IsNull(dictionaryId) || NodeId.IsNull(encodingId))
            {
                return;
            }

            // An encoding node already in memory is reused as is, so the create-and-register steps
            // below run at most once per encoding id.
            Node encoding = FindInMemoryNode(encodingId);

            if (encoding == null)
            {
                var settings = new CreateObjectSettings()
                {
                    ParentNodeId = dataTypeId,
                    ReferenceTypeId = ReferenceTypeIds.HasEncoding,
                    RequestedNodeId = encodingId,
                    BrowseName = encodingName,
                    TypeDefinitionId = ObjectTypeIds.DataTypeEncodingType
                };

                encoding = CreateObject(context, settings);

                // The new encoding is registered with the type manager against its data type only
                // when this call created it.
                Server.TypeManager.RegisterEncoding(encoding.NodeId, dataTypeId);
            }

            // The description node id is derived from the dictionary's identifier plus the type
            // name, so calling again for the same pair finds the existing node.
            var nodeId = new NodeId($"{dictionaryId.Identifier}.{dataTypeName}", dictionaryId.NamespaceIndex);

            var node = FindInMemoryNode(nodeId);

            if (node == null)
            {
                var settings = new CreateVariableSettings()
                {
                    ParentNodeId = dictionaryId,
                    ReferenceTypeId = ReferenceTypeIds.HasComponent,
                    RequestedNodeId = nodeId,
                    BrowseName = new QualifiedName(dataTypeName, dictionaryId.NamespaceIndex),
                    AccessLevel = AccessLevels.CurrentRead,
                    DataType = DataTypeIds.String,
                    ValueRank = ValueRanks.Scalar,
                    MinimumSamplingInterval = 0,
                    Historizing = false,
                    TypeDefinitionId = VariableTypeIds.DataTypeDescriptionType,
                    Value = dataTypeName
                };

                node = CreateVariable(context, settings);

                // The HasDescription reference is added only together with a newly created
                // description variable.
                AddReference(context, encoding.NodeId, ReferenceTypeIds.HasDescription, false, node.NodeId, true);
            }
        }

        public GenericDataTypeDefinition GetGenericDataTypeDefinition(RequestContext context, NodeId dataTypeId)
        {
            // Entry and exit are traced as a pair; the exit trace sits in the finally block so it
            // is written on every return and on exceptions.
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall($"=> BaseNodeManager.{nameof(GetGenericDataTypeDefinition)}({dataTypeId})");
            }

            try
            {
                GenericDataTypeDefinition value;

                // Cached definitions are returned without touching the address space, including
                // ones stored by the Create methods below.
                if (m_genericDataTypeDefinitions.TryGetValue(dataTypeId, out value))
                {
                    #region TraceDetails

                    if (TraceBase<TraceServerModuleInfo>.IncludeData)
                    {
                        TraceBase<TraceServerModuleInfo>.Data($"Found {value.Name} in cache.");
                    }

                    #endregion

                    return value;
                }

                // Both attributes are read from the address space through the internal client;
                // only the Name part of the BrowseName is kept.
                var definition = Server.InternalClient.ReadAttribute<DataTypeDefinitionDataType>(context, dataTypeId, Attributes.DataTypeDefinition);
                var name = Server.InternalClient.ReadAttribute<QualifiedName>(context, dataTypeId, Attributes.BrowseName).Name;

                // A data type without a DataTypeDefinition attribute is treated as simple, with
                // its built-in type looked up through the type manager.
                if (definition == null)
                {
                    BuiltInType builtIn = TypeUtils.GetBuiltInType(dataTypeId, Server.TypeManager);

                    var type = new GenericSimpleDataTypeDefinition(name, dataTypeId, builtIn);

                    // Simple types are cached at once, so later lookups for the same id skip both
                    // attribute reads.
                    m_genericDataTypeDefinitions.Add(dataTypeId, type);

                    #region TraceDetails

                    if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                    {
                        TraceBase<TraceServerModuleInfo>.Info($"Created simple type {type.Name} from addressspace.");
                    }

                    #endregion

                    return type;
                }

                // An EnumDefinitionDataType describes both real enumerations and option sets; the
                // built-in type of the data type decides which of the two is built.
                var enumerationDefinition = definition as EnumDefinitionDataType;

                if (enumerationDefinition != null)
                {
                    BuiltInType builtInType = TypeUtils.GetBuiltInType(dataTypeId, Server.TypeManager);

                    GenericNumberDescriptionDataTypeDefinition type;

                    if (builtInType == BuiltInType.Enumeration)
                    {
                        type = new GenericEnumerationDataTypeDefinition()
                        {
                            DataTypeId = dataTypeId,
                            Name = name
                        };
                    }
                    else
                    {
                        // Int32 is the length kept when the built-in type is none of the cases
                        // below. For example, a type based on UInt16 gets Length.UInt16, and one
                        // based on ExtensionObject gets Length.OptionSet.
                        var optionSetLength = GenericOptionSetDataTypeDefinition.Length.Int32;

                        switch (builtInType)
                        {
                            case BuiltInType.Byte:
                            {
                                optionSetLength = GenericOptionSetDataTypeDefinition.Length.Byte;
                                break;
                            }

                            case BuiltInType.UInt16:
                            {
                                optionSetLength = GenericOptionSetDataTypeDefinition.Length.UInt16;
                                break;
                            }

                            case BuiltInType.UInt32:
                            {
                                optionSetLength = GenericOptionSetDataTypeDefinition.Length.UInt32;
                                break;
                            }

                            case BuiltInType.UInt64:
                            {
                                optionSetLength = GenericOptionSetDataTypeDefinition.Length.UInt64;
                                break;
                            }

                            case BuiltInType.ExtensionObject:
                            {
                                optionSetLength = GenericOptionSetDataTypeDefinition.Length.OptionSet;
                                break;
                            }
                        }

                        type = new GenericOptionSetDataTypeDefinition(optionSetLength)
                        {
                            DataTypeId = dataTypeId,
                            Name = name
                        };
                    }

                    // Every field of the definition is copied into the new definition in its
                    // stored order.
                    foreach (EnumField enumField in enumerationDefinition.Fields)
                    {
                        type.AddField(enumField);
                    }

                    // The enumeration or option set is cached only after all its fields have been
                    // added.
                    m_genericDataTypeDefinitions.Add(dataTypeId, type);

                    #region TraceDetails

                    if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                    {
                        TraceBase<TraceServerModuleInfo>.Info($"Created enumerated type {type.Name} from addressspace.");
                    }

                    #endregion

                    return type;
                }

                else // structure definition
                {
                    // Any definition that is not an enumeration is tried as a structure; a
                    // definition that is neither falls through to the null return.
                    var structureDefinition = definition as StructureDefinitionDataType;

                    if (structureDefinition != null)
                    {
                        var type = new GenericStructuredDataTypeDefinition()
                        {
                            DataTypeId = dataTypeId,
                            Name = name,
                            StructureType = structureDefinition.StructureType
                        };

                        // Cached before its fields and base are resolved, so a field of its own
                        // type, or of a type that refers back to it, finds it in the cache.
                        m_genericDataTypeDefinitions.Add(dataTypeId, type);

                        foreach (StructureFieldDataType field in structureDefinition.Fields)
                        {
                            // Field types are resolved recursively, and each new one is cached
                            // before its own fields are resolved.
                            type.AddField(field, GetGenericDataTypeDefinition(context, field.DataType));
                        }

                        // Only a base that is itself a user structure becomes SuperType; Structure
                        // and Union are the roots and leave SuperType unset. The cast yields null
                        // when the resolved base is not a structured definition.
                        if (structureDefinition.BaseDataType != null)
                        {
                            NodeId baseDataType = structureDefinition.BaseDataType;

                            if (baseDataType != DataTypeIds.Structure && baseDataType != DataTypeIds.Union)
                            {
                                type.SuperType = GetGenericDataTypeDefinition(context, structureDefinition.BaseDataType) as GenericStructuredDataTypeDefinition;
                            }
                        }

                        #region TraceDetails

                        if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                        {
                            TraceBase<TraceServerModuleInfo>.Info($"Created structured type {type.Name} from addressspace.");
                        }

                        #endregion

                        return type;
                    }
                }

                // Nothing is cached on this path, so a later call for the same id reads the
                // attributes again.
                return null;
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= BaseNodeManager.GetGenericDataTypeDefinition");
                }
            }
        }

        /// <summary>
        /// Validation shared by every Create method, run before any node is created so that a
        /// rejected argument leaves the address space and cache unchanged. Checks run in order:
        /// context, the definition, its DataTypeId, then a non-empty Name.
        /// </summary>
        private void CheckGenericDataTypeArguments(RequestContext context, GenericDataTypeDefinition dataType)
        {
            if (context == null)
            {
                throw new ArgumentNullException(nameof(context));
            }

            if (dataType == null)
            {
                throw new ArgumentNullException(nameof(dataType));
            }

            if (dataType.DataTypeId == null)
            {
                throw new ArgumentException($"{nameof(dataType)}.DataType must not be null");
            }

            if (String.IsNullOrEmpty(dataType.Name))
            {
                throw new ArgumentException($"{nameof(dataType)}.{nameof(dataType.Name)}  must not be null or empty");
            }
        }

        /// <summary>
        /// Creates a DataType node whose parent and super type are both SuperTypeId and caches the
        /// given definition; no DataTypeDefinition or extra properties are attached.
        /// </summary>
        public void CreateGenericSimpleDataType(RequestContext context, GenericSimpleDataTypeDefinitionSettings dataType)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> BaseNodeManager.CreateGenericSimpleDataType");
            }

            try
            {
                CheckGenericDataTypeArguments(context, dataType);

                var settings = new CreateDataTypeSettings()
                {
                    RequestedNodeId = dataType.DataTypeId,
                    BrowseName = new QualifiedName(dataType.Name, dataType.DataTypeId.NamespaceIndex),
                    ParentNodeId = dataType.SuperTypeId,
                    SuperTypeId = dataType.SuperTypeId,
                    ReferenceTypeId = ReferenceTypeIds.HasSubtype,
                    IsAbstract = dataType.IsAbstract
                };

                // The node is created before caching, so an exception here leaves the cache
                // without an entry for this id.
                CreateDataTypeNode(context, settings);

                // The caller's settings object itself becomes the cached definition returned by
                // GetGenericDataTypeDefinition.
                m_genericDataTypeDefinitions.Add(dataType.DataTypeId, dataType);

                #region TraceDetails

                if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                {
                    TraceBase<TraceServerModuleInfo>.Info($"Created simple type {dataType.Name}.");
                }

                #endregion
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= BaseNodeManager.CreateGenericSimpleDataType");
                }
            }
        }

        /// <summary>
        /// Creates an Enumeration subtype carrying the definition, adds its EnumStrings or
        /// EnumValues property, then caches the definition.
        /// </summary>
        public void CreateGenericEnumeration(RequestContext context, GenericEnumerationDataTypeDefinitionSettings dataType)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> BaseNodeManager.CreateGenericEnumeration");
            }

            try
            {
                CheckGenericDataTypeArguments(context, dataType);

                var settings = new CreateDataTypeSettings()
                {
                    RequestedNodeId = dataType.DataTypeId,
                    BrowseName = new QualifiedName(dataType.Name, dataType.DataTypeId.NamespaceIndex),
                    DataTypeDefinition = dataType,
                    ParentNodeId = DataTypeIds.Enumeration,
                    SuperTypeId = DataTypeIds.Enumeration,
                    ReferenceTypeId = ReferenceTypeIds.HasSubtype,
                    IsAbstract = dataType.IsAbstract
                };

                DataTypeNode node = CreateDataTypeNode(context, settings);

                // The property is added before caching, so an exception while creating it leaves
                // the type uncached.
                CreateEnumerationProperty(context, dataType, node);

                m_genericDataTypeDefinitions.Add(dataType.DataTypeId, dataType);

                #region TraceDetails

                if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                {
                    TraceBase<TraceServerModuleInfo>.Info($"Created enumerated type {dataType.Name}.");
                }

                #endregion
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= BaseNodeManager.CreateGenericEnumeration");
                }
            }
        }

        /// <summary>
        /// Picks the compact EnumStrings form when field values run 0, 1, 2 in order with no
        /// descriptions, and EnumValues otherwise.
        /// </summary>
        private void CreateEnumerationProperty(RequestContext context, GenericEnumerationDataTypeDefinitionSettings dataType, DataTypeNode node)
        {
            bool fullEncoding = false;
            int value = 0;

            foreach (GenericEnumerationField field in dataType.Fields)
            {
                // The comparison uses the counter before it increments. For fields with values 0,
                // 1, 2 and no descriptions every test passes; for values 0, 2 the second field
                // compares 2 against 1, so the full form is chosen. The first mismatch is enough,
                // so the loop stops there.
                if (field.Value != value++ || field.Description != null)
                {
                    fullEncoding = true;
                    break;
                }
            }

            // EnumValues keeps each field's own value and description, which EnumStrings cannot
            // hold since there the array index is the value.
            if (fullEncoding)
            {
                var values = new ExtensionObjectCollection();

                foreach (GenericEnumerationField field in dataType.Fields)
                {
                    values.Add(new ExtensionObject(new EnumValueType()
                    {
                        DisplayName = field.DisplayName ?? new LocalizedText(field.Name),
                        Description = field.Description,
                        Value = field.Value
                    }));
                }

                Variant enumValues = new Variant(values);

                var settings = new CreateVariableSettings()
                {
                    RequestedNodeId = CreateNodeId(node.NodeId, "EnumValues", NodeClass.Variable, node.NodeId.NamespaceIndex),
                    BrowseName = "EnumValues",
                    AccessLevel = AccessLevels.CurrentRead,
                    ArrayDimensions = new UInt32Collection() { (uint)dataType.Fields.Count },
                    DataType = DataTypeIds.EnumValueType,
                    ValueRank = ValueRanks.OneDimension,
                    ParentAsOwner = true,
                    ReferenceTypeId = ReferenceTypeIds.HasProperty,
                    ParentNodeId = node.NodeId,
                    TypeDefinitionId = VariableTypeIds.PropertyType,
                    Value = enumValues
                };

                CreateVariable(context, settings);
            }
            else
            {
                // Here the array index stands for the value, which is why this form is only used
                // when values are consecutive from zero; an empty field list gives an empty array.
                var values = new LocalizedTextCollection();

                foreach (GenericEnumerationField field in dataType.Fields)
                {
                    values.Add(field.Name);
                }

                var settings = new CreateVariableSettings()
                {
                    RequestedNodeId = CreateNodeId(node.NodeId, "EnumStrings", NodeClass.Variable, node.NodeId.NamespaceIndex),
                    BrowseName = "EnumStrings",
                    AccessLevel = AccessLevels.CurrentRead,
                    ArrayDimensions = new UInt32Collection() { (uint)dataType.Fields.Count },
                    DataType = DataTypeIds.LocalizedText,
                    ValueRank = ValueRanks.OneDimension,
                    ParentAsOwner = true,
                    ReferenceTypeId = ReferenceTypeIds.HasProperty,
                    ParentNodeId = node.NodeId,
                    TypeDefinitionId = VariableTypeIds.PropertyType,
                    Value = new Variant(values)
                };

                CreateVariable(context, settings);
            }
        }

        /// <summary>
        /// Creates an option set DataType node under the super type matching its built-in type,
        /// adds its OptionSetValues property and caches the definition.
        /// </summary>
        public void CreateGenericOptionSet(RequestContext context, GenericOptionSetDataTypeDefinitionSettings dataType)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> BaseNodeManager.CreateGenericOptionSet");
            }

            try
            {
                CheckGenericDataTypeArguments(context, dataType);

                NodeId superTypeId = null;

                // Byte, UInt16, UInt32 and UInt64 map to their own numeric data types and
                // ExtensionObject to OptionSet; any other built-in type leaves superTypeId null,
                // and that null is passed as both parent and super type.
                switch (dataType.BuiltInType)
                {
                    case BuiltInType.Byte: superTypeId = DataTypeIds.Byte; break;
                    case BuiltInType.UInt16: superTypeId = DataTypeIds.UInt16; break;
                    case BuiltInType.UInt32: superTypeId = DataTypeIds.UInt32; break;
                    case BuiltInType.UInt64: superTypeId = DataTypeIds.UInt64; break;
                    case BuiltInType.ExtensionObject: superTypeId = DataTypeIds.OptionSet; break;
                }

                var settings = new CreateDataTypeSettings()
                {
                    RequestedNodeId = dataType.DataTypeId,
                    BrowseName = new QualifiedName(dataType.Name, dataType.DataTypeId.NamespaceIndex),
                    DataTypeDefinition = dataType,
                    ParentNodeId = superTypeId,
                    SuperTypeId = superTypeId,
                    ReferenceTypeId = ReferenceTypeIds.HasSubtype,
                    IsAbstract = dataType.IsAbstract
                };

                DataTypeNode node = CreateDataTypeNode(context, settings);

                CreateOptionSetProperty(context, dataType, node);

                m_genericDataTypeDefinitions.Add(dataType.DataTypeId, dataType);

                #region TraceDetails

                if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                {
                    TraceBase<TraceServerModuleInfo>.Info($"Created option set type {dataType.Name}.");
                }

                #endregion
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= BaseNodeManager.CreateGenericOptionSet");
                }
            }
        }

        /// <summary>
        /// Builds OptionSetValues, where the entry at index n names the bit with value n.
        /// </summary>
        private void CreateOptionSetProperty(RequestContext context, GenericOptionSetDataTypeDefinitionSettings dataType, DataTypeNode node)
        {
            var values = new LocalizedTextCollection();

            // The highest field value sets the array length; Enumerable.Max throws
            // InvalidOperationException when there are no fields.
            long max = dataType.Fields.Max(f => f.Value);
            {
                // Every value from 0 to max gets an entry, and values with no field get null so
                // each name stays at the index of its bit. For example, fields at 0 and 2 give
                // three entries: name, null, name.
                for (long value = 0; value <= max; value++)
                {
                    String name;

                    if (dataType.TryGetName(value, out name))
                    {
                        values.Add(name);
                    }
                    else
                    {
                        values.Add(null);
                    }
                }
            }

            var settings = new CreateVariableSettings()
            {
                RequestedNodeId = CreateNodeId(node.NodeId, "OptionSetValues", NodeClass.Variable, node.NodeId.NamespaceIndex),
                BrowseName = "OptionSetValues",
                AccessLevel = AccessLevels.CurrentRead,
                ArrayDimensions = new UInt32Collection() { (uint)values.Count },
                DataType = DataTypeIds.LocalizedText,
                ValueRank = ValueRanks.OneDimension,
                ParentAsOwner = true,
                ReferenceTypeId = ReferenceTypeIds.HasProperty,
                ParentNodeId = node.NodeId,
                TypeDefinitionId = VariableTypeIds.PropertyType,
                Value = new Variant(values)
            };

            CreateVariable(context, settings);
        }

        /// <summary>
        /// Creates a structure DataType node under SuperTypeId, adds an encoding node for each
        /// encoding id given, and caches the definition last.
        /// </summary>
        public void CreateGenericStructure(RequestContext context, GenericStructuredDataTypeDefinitionSettings dataType)
        {
            if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
            {
                TraceBase<TraceServerModuleInfo>.InterfaceCall("=> BaseNodeManager.CreateGenericStructure");
            }

            try
            {
                CheckGenericDataTypeArguments(context, dataType);

                NodeId superTypeId = dataType.SuperTypeId;

                var settings = new CreateDataTypeSettings()
                {
                    RequestedNodeId = dataType.DataTypeId,
                    BrowseName = new QualifiedName(dataType.Name, dataType.DataTypeId.NamespaceIndex),
                    DataTypeDefinition = dataType,
                    ParentNodeId = superTypeId,
                    SuperTypeId = superTypeId,
                    ReferenceTypeId = ReferenceTypeIds.HasSubtype,
                    IsAbstract = dataType.IsAbstract
                };

                DataTypeNode node = CreateDataTypeNode(context, settings);

                // Each encoding node is added only when its id is set, under the browse names
                // "Default Binary", "Default XML" and "Default JSON".
                if (dataType.BinaryEncodingId != null)
                {
                    AddEncodingNode(context, node, dataType.BinaryEncodingId, "Default Binary");
                }

                if (dataType.XmlEncodingId != null)
                {
                    AddEncodingNode(context, node, dataType.XmlEncodingId, "Default XML");
                }

                if (dataType.JsonEncodingId != null)
                {
                    AddEncodingNode(context, node, dataType.JsonEncodingId, "Default JSON");
                }

                // Caching comes after the node and all encodings exist, so a failure in any of
                // those steps leaves the id out of the cache.
                m_genericDataTypeDefinitions.Add(dataType.DataTypeId, dataType);

                #region TraceDetails

                if (TraceBase<TraceServerModuleInfo>.IncludeInfo)
                {
                    TraceBase<TraceServerModuleInfo>.Info($"Created structured type {dataType.Name}.");
                }

                #endregion
            }
            finally
            {
                if (TraceBase<TraceServerModuleInfo>.IncludeInterfaceCall)
                {
                    TraceBase<TraceServerModuleInfo>.InterfaceCall("<= BaseNodeManager.CreateGenericStructure");
                }
            }
        }
    }
}
