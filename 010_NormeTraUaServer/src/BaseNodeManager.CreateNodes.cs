/*
 * Builds nodes in the node manager's in-memory address space and derives fully instantiated type
 * descriptions by browsing the type model through the server's internal client.
 * CreateFullyInstantiatedType walks a type's supertype chain and its mandatory children
 * recursively, caching each result in the type manager. The Collect methods gather the instance
 * declarations under a root node into a hierarchy keyed by browse path, plus the references
 * between them. The public Create methods call AddNode, throw StatusException on a bad status,
 * then look up the in-memory node and apply UserData, modelling rules and parent ownership. The
 * Update methods copy only the attributes whose bit is set in SpecifiedAttributes.
 */
using System;
using System.Linq;
using NormeTra.UaBase;
using System.Collections.Generic;
namespace NormeTra.UaServer;
public partial class BaseNodeManager {
	/// <summary>
	/// Builds the declaration tree under a method declaration node in two passes. The first pass
	/// collects the instances and their hierarchical references; the second adds every other
	/// reference between the collected instances. The declaration node itself is stored under the
	/// default (empty) path, so it acts as the root of the hierarchy.
	/// </summary>
	private FullyInstantiatedType BrowseMethodDeclarations(RequestContext context, Node declarationNode)
    {
        var methodType = new FullyInstantiatedType
        {
            Hierarchy = { {default(QualifiedPath), new FullyInstantiatedInstance(default(QualifiedPath), declarationNode)}}
        };

        // Maps each collected instance's NodeId back to its browse path. Both passes share it: the
        // first uses it to skip nodes already seen, and the second uses it to tell whether a
        // reference target belongs to this type.
        var inverseHierarchy = new Dictionary<NodeId, QualifiedPath>();

        CollectInstanceDeclarations(context, declarationNode.NodeId, default(QualifiedPath), methodType, inverseHierarchy);

        // Must run after CollectInstanceDeclarations, because it only keeps references whose
        // target NodeId is already in inverseHierarchy.
        CollectInstanceReferences(context, methodType, inverseHierarchy);

        return methodType;
    }

	/// <summary>
	/// Depth-first collection of instance declarations. Each level browses forward hierarchical
	/// references (including subtypes) from startingNodeId. Children with a Mandatory or Optional
	/// modelling rule are recorded and then recursed into with their own path as the new prefix.
	/// All children of one level are added before any of them is descended into.
	/// </summary>
	private void CollectInstanceDeclarations(
        RequestContext context,
        NodeId startingNodeId,
        QualifiedPath browsePath,
        FullyInstantiatedType type,
        Dictionary<NodeId, QualifiedPath> inverseHierarchy)
    {
        var browseDescription = new BrowseDescription()
        {
            NodeId = startingNodeId,
            ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
            BrowseDirection = BrowseDirection.Forward,
            IncludeSubtypes = true,
            ResultMask = (uint)(BrowseResultMask.ReferenceTypeId | BrowseResultMask.IsForward | BrowseResultMask.NodeClass | BrowseResultMask.BrowseName),
            NodeClassMask = (uint)NodeClass.Unspecified
        };

        var instancesToBrowse = new List<FullyInstantiatedInstance>();

        // browse for all references forward from the node given by 'startingNodeId'. 
        foreach (var rd in m_server.InternalClient.Browse(context, null, browseDescription))
        {
            // Skips targets on other servers and HasSubtype references, so subtypes of a type are
            // not treated as its members.
            if (!rd.NodeId.IsAbsolute && rd.ReferenceTypeId != ReferenceTypeIds.HasSubtype)
            {
                // The child's path is the parent path extended by the child's browse name. For
                // example, a child Speed under path Motor becomes Motor/Speed.
                var currentPath = browsePath.Append(rd.BrowseName);

                var instanceNodeId = (NodeId)rd.NodeId;
                // avoid duplicated instance declarations and circles
                if (!inverseHierarchy.ContainsKey(instanceNodeId) &&
                    !type.Hierarchy.ContainsKey(currentPath))
                {
                    var instance = Server.InternalClient.GetNodeAttributes(context, instanceNodeId, NodeClass.Unspecified) as InstanceNode;

                    // A child without a modelling rule, or with any rule other than Mandatory or
                    // Optional, is left out. The continue also skips adding its reference below.
                    if (NodeId.IsNull(instance?.ModellingRuleId) ||
                       (instance.ModellingRuleId != ObjectIds.ModellingRule_Mandatory &&
                        instance.ModellingRuleId != ObjectIds.ModellingRule_Optional))
                        continue;

                    var fullyInstantiatedInstance = new FullyInstantiatedInstance(currentPath, instance);

                    type.Hierarchy[currentPath] = fullyInstantiatedInstance;
                    inverseHierarchy[instanceNodeId] = currentPath;

                    instancesToBrowse.Add(fullyInstantiatedInstance);
                }

                // The reference is still recorded when the target was seen before, so shared
                // targets keep their links. The negation of IsForward is passed, so a forward
                // browse result is stored with false.
                var reference = new FullyInstantiatedReference(browsePath, rd.ReferenceTypeId, !rd.IsForward, currentPath);

                type.References.Add(reference);
            }
        }

        // browse recursively
        foreach (var instance in instancesToBrowse)
        {
            CollectInstanceDeclarations(context, instance.Node.NodeId, instance.BrowsePath, type, inverseHierarchy);
        }
    }

	/// <summary>
	/// Second pass: browses every reference, in both directions, of each collected instance that
	/// has a node, including the root. It keeps only references whose target is itself a collected
	/// instance. Type definition and modelling rule links are dropped, because those targets are
	/// not part of the instance tree. This method returns Good on every path.
	/// </summary>
	private StatusCode CollectInstanceReferences(
        RequestContext context,
        FullyInstantiatedType type,
        Dictionary<NodeId, QualifiedPath> inverseHierarchy)
    {
        foreach (var instance in type.Hierarchy.Values)
        {
            if (instance.Node != null)
            {
                // A null continuation point selects the initial Browse. After that, BrowseNext is
                // called with the point returned by the previous call until the server returns
                // none, so large reference lists are read page by page.
                ContinuationPoint continuationPoint = null;

                do // for each continuationpoint
                {
                    var references = new List<ReferenceDescription>();

                    var browseDescription = new BrowseDescription()
                    {
                        NodeId = instance.Node.NodeId,
                        ReferenceTypeId = ReferenceTypeIds.References,
                        BrowseDirection = BrowseDirection.Both,
                        IncludeSubtypes = true,
                        ResultMask = (uint)(BrowseResultMask.ReferenceTypeId | BrowseResultMask.IsForward | BrowseResultMask.NodeClass | BrowseResultMask.BrowseName),
                        NodeClassMask = (uint)NodeClass.Unspecified
                    };

                    // The 0 is passed as the maximum number of references to return per call; any
                    // remaining references are fetched through the continuation point.
                    var result = continuationPoint == null
                        ? Server.InternalClient.Browse(
                            context,
                            null,
                            0,
                            browseDescription,
                            null,
                            references,
                            out continuationPoint)
                        : Server.InternalClient.BrowseNext(context, continuationPoint, references, out continuationPoint);

                    // A bad status ends paging only for this instance; the outer loop still goes
                    // on to the remaining instances.
                    if (result.IsBad()) break;

                    foreach (var r in references)
                    {
                        if (!r.NodeId.IsAbsolute &&
                            r.ReferenceTypeId != ReferenceTypeIds.HasTypeDefinition &&
                            r.ReferenceTypeId != ReferenceTypeIds.HasModellingRule &&
                            inverseHierarchy.TryGetValue((NodeId)r.NodeId, out var targetPath))
                        {
                            var fir =
                                new FullyInstantiatedReference(instance.BrowsePath, r.ReferenceTypeId, !r.IsForward, targetPath);

                            type.References.Add(fir);
                        }
                    }
                } while (continuationPoint != null);
            }
        }

        return StatusCodes.Good;
    }

	/// <summary>
	/// Returns the cached fully instantiated type when the type manager has one. Otherwise it
	/// builds the type from its supertype's FIT and this type's own declarations, then adds,
	/// recursively, the FIT of each mandatory Object or Variable child's type definition. The
	/// result is registered in the cache only after all of this recursion has finished.
	/// </summary>
	private FullyInstantiatedType CreateFullyInstantiatedType(
        RequestContext context,
        NodeClass nodeClass,
        NodeId typeId)
    {
        // check if FullyInstantiatedType is already cached.
        var fit = m_server.TypeManager.FindFullyInstantiatedType(typeId);
        if (fit != null) return fit;

        // The requested node class is passed to the lookup, and the result must be a TypeNode;
        // otherwise the method throws instead of returning a partial type.
        var typeNode = Server.InternalClient.GetNodeAttributes(context, typeId, nodeClass) as TypeNode;

        if (typeNode == null)
        {
            // die if TypeNode is unavailable.
            throw new InvalidOperationException($"TypeNode for type {typeId} not found!");
        }

        // For a type with a supertype, the supertype's FIT is built or fetched first and wrapped
        // in a new FIT. Because of this, inherited declarations are present before this type's own
        // declarations are merged in.
        if (typeNode.SuperTypeId != null)
        {
            // create the FIT of the super type recursively
            fit = new FullyInstantiatedType(
                CreateFullyInstantiatedType(context, typeNode.NodeClass, typeNode.SuperTypeId));
        }

        // A root type without a supertype starts from an empty FIT.
        fit ??= new FullyInstantiatedType();

        // get the declarations of our own instances.
        var instanceDeclarations = BrowseInstanceDeclarations(context, typeNode);

        // merge both FITs
        fit.IntegrateSubtype(instanceDeclarations);

        // now for each non-optional object/variable, add the child and its children recursively.
        foreach (var mandatoryObjectOrVariable in
                 instanceDeclarations.Hierarchy
                     .Where(kv => !kv.Value.IsOptional && kv.Value.Node != null)
                     .Where(kv =>
                         kv.Value.Node.NodeClass == NodeClass.Object ||
                         kv.Value.Node.NodeClass == NodeClass.Variable))
        {
            // Children that are not InstanceNodes are skipped. Optional children and method
            // children were already excluded by the filter above.
            var childInstance = mandatoryObjectOrVariable.Value.Node as InstanceNode;

            if (childInstance != null)
            {
                // NodeClass.Unspecified is passed because the child's type definition may be an
                // ObjectType or a VariableType.
                var childFit = CreateFullyInstantiatedType(
                    context,
                    NodeClass.Unspecified,
                    childInstance.TypeDefinitionId);

                // The child's whole type structure is merged in under the child's browse path. For
                // example, a mandatory child Motor of type MotorType contributes MotorType's
                // members under Motor/....
                fit.IntegrateChild(mandatoryObjectOrVariable.Key, childFit, false);
            }
        }

        // cache fully instantiated type in type manager.
        m_server.TypeManager.RegisterFullyInstantiatedType(typeId, fit);

        return fit;
    }

    /// <summary>
	/// Creates a new <see cref="ObjectNode"/> in the in memory model, connecting it with the given parameters.
    /// </summary>
    /// <param name="context">Contextual information about a request.</param>
	/// <param name="settings">The settings to create a new <see cref="ObjectNode"/>.</param>
	/// <returns>The new created <see cref="ObjectNode"/>.</returns>
    public ObjectNode CreateObject(RequestContext context, CreateObjectSettings settings)
    {
        // A bad status from AddNode is turned into a StatusException, so the caller either
        // receives an exception or the looked-up node.
        var statusCode = AddNode(context, settings.Settings, out NodeId nodeId);
        if (statusCode.IsBad())
            throw new StatusException(statusCode);

        // When the new node is not found in memory as an ObjectNode, none of the settings below
        // are applied and null is returned.
        var node = FindInMemoryNode(nodeId) as ObjectNode;
        if (node != null)
        {
            // With a modelling rule the object is a declaration inside a type. Without one it is a
            // plain instance, and its children lose their modelling rules.
            if (!NodeId.IsNull(settings.ModellingRuleId))
            {
                node.ModellingRuleId = settings.ModellingRuleId;
            }
            else
            {
                ClearModellingRulesOfChildren(node);
            }

            if (settings.NotifierParent != null)
            {
                // The object's EventNotifier gets the SubscribeToEvents bit added, with any other
                // bits kept, and a HasNotifier reference is added linking it with NotifierParent.
                node.EventNotifier |= EventNotifiers.SubscribeToEvents;

                AddReference(
                    context,
                    nodeId,
                    ReferenceTypeIds.HasNotifier,
                    true,
                    settings.NotifierParent,
                    true);
            }

            node.UserData = settings.NodeData;

            // Only when ParentAsOwner is set does the new node record its parent's NodeId as its
            // ParentNodeId.
            if (settings.ParentAsOwner)
                node.ParentNodeId = settings.ParentNodeId;
        }

        return node;
    }

    /// <summary>
    /// Recursively clears all ModellingRules of the node's child instances in the in-memory model.
    /// </summary>
    /// <param name="node">The node whose children's ModellingRules will be cleared.</param>
    private void ClearModellingRulesOfChildren(Node node)
    {
        // Children are gathered into a dictionary keyed by NodeId, so each child's rule is cleared
        // once even if it is reached along several paths.
        var children = new Dictionary<NodeId, Node>();

        CollectChildren(node, children);

        foreach (var childNode in children.Values)
        {
            (childNode as InstanceNode).ModellingRuleId = null;
        }
    }

	/// <summary>
	/// Creates a new <see cref="VariableNode"/> in the in memory model, connecting it with the given parameters.
	/// </summary>
	/// <param name="context">Contextual information about a request.</param>
	/// <param name="settings">The settings to create a new <see cref="VariableNode"/>.</param>
	/// <returns>The new created <see cref="VariableNode"/>.</returns>
	public VariableNode CreateVariable(RequestContext context, CreateVariableSettings settings)
    {
        var statusCode = AddNode(context, settings.Settings, out NodeId nodeId);
        if (statusCode.IsBad())
            throw new StatusException(statusCode);

        // As in CreateObject, when the node is not found as a VariableNode, null is returned and
        // no settings are applied.
        var node = FindInMemoryNode(nodeId) as VariableNode;

        if (node != null)
        {
            node.UserData = settings.NodeData;

            if (!NodeId.IsNull(settings.ModellingRuleId))
            {
                node.ModellingRuleId = settings.ModellingRuleId;
            }
            else
            {
                ClearModellingRulesOfChildren(node);
            }

            // The variable's value configuration is set only when ValueData is given; ValueType
            // alone changes nothing.
            if (settings.ValueData != null)
                SetVariableConfiguration(
                    nodeId,
                    settings.ValueType,
                    settings.ValueData);

            if (settings.ParentAsOwner)
                node.ParentNodeId = settings.ParentNodeId;
        }

        return node;
    }

	/// <summary>
	/// Creates a new <see cref="MethodNode"/> in the in memory model, connecting it with the given parameters.
	/// </summary>
	/// <param name="context">Contextual information about a request.</param>
	/// <param name="settings">The settings to create a new <see cref="MethodNode"/>.</param>
	/// <returns>The new created <see cref="MethodNode"/>.</returns>
	public MethodNode CreateMethod(RequestContext context, CreateMethodSettings settings)
    {
        // Unlike CreateObject and CreateVariable, a method created without a modelling rule does
        // not clear the rules of its children.
        var statusCode = AddNode(context, settings.Settings, out NodeId nodeId);
        if (statusCode.IsBad())
            throw new StatusException(statusCode);

        var methodNode = FindInMemoryNode(nodeId) as MethodNode;

        if (methodNode != null)
        {
            methodNode.UserData = settings.NodeData;

            if (!NodeId.IsNull(settings.ModellingRuleId))
            {
                methodNode.ModellingRuleId = settings.ModellingRuleId;
            }

            // create InputArguments
            if (settings.InputArguments != null)
            {
                // InputArguments is created as a read-only, one-dimensional Argument property
                // under the method through CreateVariable. Since these settings carry no modelling
                // rule, CreateVariable clears any rules on the property's children.
                var inputArgumentsSettings = new CreateVariableSettings
                {
                    ParentNodeId = methodNode.NodeId,
                    ReferenceTypeId = ReferenceTypeIds.HasProperty,
                    BrowseName = new QualifiedName("InputArguments"),
                    TypeDefinitionId = VariableTypeIds.PropertyType,
                    DataType = DataTypeIds.Argument,
                    ValueRank = ValueRanks.OneDimension,
                    AccessLevel = AccessLevels.CurrentRead,
                    Value = new Variant(settings.InputArguments),
                    AccessRestrictions = settings.AccessRestrictions
                };

                var inputArguments = CreateVariable(context, inputArgumentsSettings);

                // When the method is a declaration inside a type, its argument property is marked
                // Mandatory so that instances of the type receive it too.
                if (!NodeId.IsNull(settings.ModellingRuleId))
                {
                    inputArguments.ModellingRuleId = ObjectIds.ModellingRule_Mandatory;
                }
            }

            // create OutputArguments
            if (settings.OutputArguments != null)
            {
                // OutputArguments is built the same way as InputArguments, with its own browse
                // name and value.
                var outputArgumentsSettings = new CreateVariableSettings
                {
                    ParentNodeId = methodNode.NodeId,
                    ReferenceTypeId = ReferenceTypeIds.HasProperty,
                    BrowseName = new QualifiedName("OutputArguments"),
                    TypeDefinitionId = VariableTypeIds.PropertyType,
                    DataType = DataTypeIds.Argument,
                    ValueRank = ValueRanks.OneDimension,
                    AccessLevel = AccessLevels.CurrentRead,
                    Value = new Variant(settings.OutputArguments)
                };

                var outputArguments = CreateVariable(context, outputArgumentsSettings);

                if (!NodeId.IsNull(settings.ModellingRuleId))
                {
                    outputArguments.ModellingRuleId = ObjectIds.ModellingRule_Mandatory;
                }
            }

            if (settings.ParentAsOwner)
                methodNode.ParentNodeId = settings.ParentNodeId;
        }

        return methodNode;
    }

	/// <summary>
	/// Creates a new <see cref="ViewNode"/> in the in memory model, connecting it with the given parameters.
	/// </summary>
	/// <param name="context">Contextual information about a request.</param>
	/// <param name="settings">The settings to create a new <see cref="ViewNode"/>.</param>
	/// <returns>The new created <see cref="ViewNode"/>.</returns>
	public ViewNode CreateView(RequestContext context, CreateViewSettings settings)
    {
        // Follows the same pattern as the other Create methods, but views get neither modelling
        // rules nor notifier handling.
        NodeId nodeId = null;

        var statusCode = AddNode(context, settings.Settings, out nodeId);

        if (statusCode.IsBad())
            throw new StatusException(statusCode);

        var viewNode = FindInMemoryNode(nodeId) as ViewNode;

        if (viewNode != null)
        {
            viewNode.UserData = settings.NodeData;

            if (settings.ParentAsOwner)
                viewNode.ParentNodeId = settings.ParentNodeId;
        }

        return viewNode;
    }

	/// <summary>
	/// Creates a new <see cref="ObjectTypeNode"/> in the in memory model, connecting it with the given parameters.
	/// </summary>
	/// <param name="context">Contextual information about a request.</param>
	/// <param name="settings">The settings to create a new <see cref="ObjectTypeNode"/>.</param>
	/// <returns>The new created <see cref="ObjectTypeNode"/>.</returns>
	public ObjectTypeNode CreateObjectTypeNode(RequestContext context, CreateObjectTypeSettings settings)
    {
        NodeId nodeId = null;

        var statusCode = AddNode(context, settings.Settings, out nodeId);

        if (statusCode.IsBad())
            throw new StatusException(statusCode);

        var objectNode = FindInMemoryNode(nodeId) as ObjectTypeNode;

        if (objectNode != null)
        {
            objectNode.UserData = settings.NodeData;
        }

        return objectNode;
    }

	/// <summary>
	/// Creates a new <see cref="VariableTypeNode"/> in the in memory model, connecting it with the given parameters.
	/// </summary>
	/// <param name="context">Contextual information about a request.</param>
	/// <param name="settings">The settings to create a new <see cref="VariableTypeNode"/>.</param>
	/// <returns>The new created <see cref="VariableTypeNode"/>.</returns>
	public VariableTypeNode CreateVariableTypeNode(RequestContext context, CreateVariableTypeSettings settings)
    {
        NodeId nodeId = null;

        var statusCode = AddNode(context, settings.Settings, out nodeId);

        if (statusCode.IsBad())
            throw new StatusException(statusCode);

        var variableTypeNode = FindInMemoryNode(nodeId) as VariableTypeNode;

        if (variableTypeNode != null)
        {
            variableTypeNode.UserData = settings.NodeData;
        }

        return variableTypeNode;
    }

	/// <summary>
	/// Creates a new <see cref="DataTypeNode"/> in the in memory model, connecting it with the given parameters.
	/// </summary>
	/// <param name="context">Contextual information about a request.</param>
	/// <param name="settings">The settings to create a new <see cref="DataTypeNode"/>.</param>
	/// <returns>The new created <see cref="DataTypeNode"/>.</returns>
	public DataTypeNode CreateDataTypeNode(RequestContext context, CreateDataTypeSettings settings)
    {
        NodeId nodeId = null;

        var statusCode = AddNode(context, settings.Settings, out nodeId);

        if (statusCode.IsBad())
            throw new StatusException(statusCode);

        var dataTypeNode = FindInMemoryNode(nodeId) as DataTypeNode;

        if (dataTypeNode != null)
        {
            dataTypeNode.UserData = settings.NodeData;
        }

        // The definition setup below needs the node, so it stops here when the node is not found
        // as a DataTypeNode.
        if (dataTypeNode == null)
            return null;

        var dataTypeDefinitionSettings = settings.DataTypeDefinition;

        // If no definition is given make a guess
        if (dataTypeDefinitionSettings == null && dataTypeNode.SuperTypeId != null &&
            Server.TypeManager.IsTypeOf(dataTypeNode.SuperTypeId, DataTypeIds.Structure))
        {
            dataTypeDefinitionSettings = new StructureDefinitionSettings();
        }

        // Set the data type definition
        dataTypeNode.DataTypeDefinitionSettings = dataTypeDefinitionSettings;

        // configure the data type definition
        if (dataTypeDefinitionSettings is IStructureDefinitionSettings)
        {
            (dataTypeDefinitionSettings as IStructureDefinitionSettings).DataTypeNode = dataTypeNode;
            (dataTypeDefinitionSettings as IStructureDefinitionSettings).SuperTypeId = dataTypeNode.SuperTypeId;
        }

        if (dataTypeNode.DataTypeDefinitionSettings is StructureDefinitionSettings sds)
        {
            // This node manager is assigned as the definition's helper only when none was set
            // before.
            sds.DefinitionHelper ??= this;

            // Only a direct subtype of Union is marked as a union; a type two levels below Union
            // keeps the default structure type.
            if (dataTypeNode.SuperTypeId == DataTypeIds.Union)
            {
                sds.Type = StructureType.Union;
            }

		}

        return dataTypeNode;
    }

	/// <summary>
	/// Creates a new <see cref="ReferenceTypeNode"/> in the in memory model, connecting it with the given parameters.
	/// </summary>
	/// <param name="context">Contextual information about a request.</param>
	/// <param name="settings">The settings to create a new <see cref="ReferenceTypeNode"/></param>
	/// <returns>The new created <see cref="ReferenceTypeNode"/></returns>
	public ReferenceTypeNode CreateReferenceTypeNode(RequestContext context, CreateReferenceTypeSettings settings)
    {
        NodeId nodeId = null;

        var statusCode = AddNode(context, settings.Settings, out nodeId);

        if (statusCode.IsBad())
            throw new StatusException(statusCode);

        var referenceTypeNode = FindInMemoryNode(nodeId) as ReferenceTypeNode;

        if (referenceTypeNode != null)
        {
            referenceTypeNode.UserData = settings.NodeData;
        }

        return referenceTypeNode;
    }

    /// <summary>
    /// Follows the forward HasEncoding reference named "Default Binary" from the data type and
    /// returns the first matching target's NodeId. Null is returned when the translate call fails,
    /// the path result is bad, or no target is found.
    /// </summary>
    public NodeId EncodingId(NodeId dataTypeId, QualifiedName encodingName)
    {
        var browsePath = new BrowsePathResult();

        var statusCode = Server.InternalClient.Translate(
            Server.DefaultRequestContext,
            dataTypeId,
            new RelativePath {
                Elements = new RelativePathElementCollection {
                    new RelativePathElement {
                        ReferenceTypeId = ReferenceTypeIds.HasEncoding,
                        TargetName = new QualifiedName("Default Binary"),
                        IsInverse = false
                    }
                }
            },
            0,
            browsePath);

        if (statusCode.IsGood())
        {
            if (browsePath.StatusCode.IsGood() && browsePath.Targets != null && browsePath.Targets.Count > 0)
            {
                return (NodeId)browsePath.Targets[0].TargetId;
            }
        }

        return null;
    }

    /// <summary>
    /// Returns the field list of a structured data type. An in-memory DataTypeNode yields a clone
    /// of its stored fields, so the caller cannot change the node's definition through the result.
    /// A node that is not in memory has its DataTypeDefinition attribute read through the internal
    /// client. In every other case an empty collection is returned.
    /// </summary>
    public StructureFieldDataSettingsCollection StructureFields(NodeId dataTypeId)
    {
        // Check model if there is DataTypeNode with StructureDefinition
        var node = FindInMemoryNode(dataTypeId);

        if (node != null)
        {
            if (node is DataTypeNode dataTypeNode)
            {
                var dataTypeDefinition = dataTypeNode.DataTypeDefinitionSettings;

                if (dataTypeDefinition != null && dataTypeDefinition is IStructureDefinitionSettings)
                {
                    return (dataTypeDefinition as IStructureDefinitionSettings).Fields.Clone() as StructureFieldDataSettingsCollection;
                }
            }
        }
        else
        {
            var dataTypeDefinition = Server.InternalClient.ReadAttribute<ExtensionObject>(
                Server.DefaultRequestContext,
                dataTypeId,
                Attributes.DataTypeDefinition);

            // Only a StructureDefinition body is converted; enum definitions and missing
            // attributes fall through to the empty result.
            if (dataTypeDefinition != null &&
                (NodeId)dataTypeDefinition.TypeId == DataTypeIds.StructureDefinition)
            {
                var structureDefinition = dataTypeDefinition.Body as StructureDefinitionDataType;

                var structureFields = new StructureFieldDataSettingsCollection();

                foreach (StructureFieldDataType fieldDefinition in structureDefinition.Fields)
                {
                    // Each wire field is converted by the explicit cast into settings, and the
                    // copy is adjusted below.
                    StructureFieldDataSettings structureField = (StructureFieldDataSettings)fieldDefinition;

                    // For example, an optional field in a StructureWithSubtypedValues comes back
                    // with IsOptional false and AllowSubtypes true. In plain structures the
                    // optional flag is kept as it is.
                    if (fieldDefinition.IsOptional)
                    {
                        if (structureDefinition.StructureType == StructureType.StructureWithSubtypedValues ||
                            structureDefinition.StructureType == StructureType.UnionWithSubtypedValues)
                        {
                            // For types with subtyped values the optional flag means that subtypes are allowed.
                            structureField.IsOptional = false;

                            structureField.AllowSubtypes = true;
                        }
                    }

                    structureFields.Add(structureField);
                }

                return structureFields;
            }
        }

        return new StructureFieldDataSettingsCollection();
    }

    /// <summary>
    /// A null nodeId makes a new id from the browse name and the node class in the default
    /// namespace. DisplayName is set to the browse name's text; a DisplayName specified later
    /// through UpdateNodeAttributes would replace it.
    /// </summary>
    private void UpdateNodeId(
        Node node,
        NodeId nodeId,
        QualifiedName browseName,
        NodeAttributes attributes)
    {
        node.NodeId = NodeId.IsNull(nodeId)
            ? CreateNodeId(null, browseName, NodeClassFromAttributes(attributes), DefaultNamespaceIndex)
            : nodeId;

        node.BrowseName = browseName;
        node.DisplayName = node.BrowseName.Name;
    }

    /// <summary>
    /// Copies only the attributes whose bit is set in SpecifiedAttributes, so unspecified
    /// attributes keep their current values. The more specific Update methods call this one first.
    /// </summary>
    private void UpdateNodeAttributes(
        Node node,
        NodeAttributes attributes)
    {
        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.DisplayName) != 0)
        {
            node.DisplayName = attributes.DisplayName;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Description) != 0)
        {
            node.Description = attributes.Description;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.WriteMask) != 0)
        {
            node.WriteMask = attributes.WriteMask;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.UserWriteMask) != 0)
        {
            node.UserWriteMask = attributes.UserWriteMask;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.AccessRestrictions) != 0)
        {
            // AccessRestrictions is nullable; its value is read and narrowed to ushort once its
            // bit is set.
            node.AccessRestrictions = (ushort)attributes.AccessRestrictions.Value;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.RolePermissions) != 0)
        {
            node.RolePermissions = attributes.RolePermissions;

            // The evaluated permissions are computed only when this manager evaluates role
            // permissions and the list is not empty. Otherwise IRolePermissions keeps its previous
            // value.
            if (this.RolePermissionsEvaluated && attributes.RolePermissions != null &&
                attributes.RolePermissions.Count > 0)
            {
                node.IRolePermissions = RolePermissions.Evaluate(node.RolePermissions,
                    Server.EffectiveRoleConfigurations);
            }
        }
    }

    private void UpdateObjectAttributes(
        ObjectNode node,
        ObjectAttributes attributes)
    {
        UpdateNodeAttributes(node, attributes);

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.EventNotifier) != 0)
        {
            node.EventNotifier = attributes.EventNotifier;
        }
    }

    private void UpdateVariableAttributes(
        VariableNode node,
        VariableAttributes attributes)
    {
        UpdateNodeAttributes(node, attributes);

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.DataType) != 0)
        {
            node.DataType = attributes.DataType;
        }

        // ValueRank is handled before ArrayDimensions. Existing dimensions that do not fit the new
        // rank are dropped, and new dimensions are checked against the updated rank.
        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.ValueRank) != 0)
        {
            node.ValueRank = attributes.ValueRank;

            if (!TypeUtils.ValidateArrayDimensions(node.ValueRank, node.ArrayDimensions))
            {
                node.ArrayDimensions = null;
            }
        }

        // Specified dimensions that do not fit the rank are ignored and the current ones kept.
        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.ArrayDimensions) != 0 &&
            TypeUtils.ValidateArrayDimensions(node.ValueRank, attributes.ArrayDimensions))
        {
            node.ArrayDimensions = attributes.ArrayDimensions;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.MinimumSamplingInterval) != 0)
        {
            node.MinimumSamplingInterval = attributes.MinimumSamplingInterval;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Historizing) != 0)
        {
            node.Historizing = attributes.Historizing;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.AccessLevel) != 0)
        {
            node.AccessLevel = attributes.AccessLevel;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Value) != 0)
        {
            node.Value = attributes.Value;
        }

        // AccessLevelEx does not use the SpecifiedAttributes mask; it is applied only through the
        // extended attribute class and its own AccessLevelExSet flag.
        if (attributes is VariableAttributesEx)
        {
            var attributesEx = attributes as VariableAttributesEx;

            if (attributesEx.AccessLevelExSet)
            {
                node.AccessLevelEx = attributesEx.AccessLevelEx;
            }
        }
    }

    private void UpdateMethodAttributes(
        MethodNode node,
        MethodAttributes attributes)
    {
        // Executable and UserExecutable are each copied only when their own bit is set.
        UpdateNodeAttributes(node, attributes);

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Executable) != 0)
        {
            node.Executable = attributes.Executable;
        }

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.UserExecutable) != 0)
        {
            node.UserExecutable = attributes.UserExecutable;
        }
    }

    private void UpdateViewAttributes(
        ViewNode node,
        ViewAttributes attributes)
    {
        // ContainsNoLoops is applied only when its bit is set; the other view attributes come from
        // the base update.
        UpdateNodeAttributes(node, attributes);

        if ((attributes.SpecifiedAttributes & (uint)NodeAttributesMask.ContainsNoLoops) != 0)
        {
            node.ContainsNoLoops = attributes.ContainsNoLoops;
        }
    }
}
