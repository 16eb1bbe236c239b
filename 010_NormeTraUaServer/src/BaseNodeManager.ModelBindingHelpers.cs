/*
 * Helpers that bind model descriptors to nodes in this node manager. They find a model's node from
 * its path, pick the notifier that its events report through, and create instance nodes with child
 * type overrides. They also attach method dispatchers with disposables that detach them, build
 * events from event models, and keep reference collections in step with the model.
 * UpdateReferences compares old and new targets under a caller-supplied lock and applies deletions
 * before additions. When the node has a NodeVersion, it writes a fresh GUID string to it and
 * reports a GeneralModelChangeEvent from the Server object. Instance creation runs through
 * GetCreateInstanceSettings, which fills in defaults and puts child settings gathered by
 * CollectSubtypeOverrides ahead of any the caller supplied.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
    {
        /// <summary>
        /// Brings the references of one descriptor on nodeId in line with newTargets and then
        /// replaces oldTargets through the ref parameter, so the next call compares against this
        /// result. For example, old {A, B} and new {B, C} delete A, add C, and give verb =
        /// ReferenceDeleted | ReferenceAdded, while B is left alone.
        /// </summary>
        private void UpdateReferences(IReferenceModelDescriptor referenceDescriptor, NodeId nodeId, bool hasNodeVersion, ref ExpandedNodeId[] oldTargets, ExpandedNodeId[] newTargets, object gate, NodeAttributeHandle nodeVersionHandle, bool onlyReportTargetChanges)
        {
            var namespaceUris = Server.NamespaceUris;
            var context = Server.DefaultRequestContext;


            List<ExpandedNodeId> removedReferences, addedReferences;
            // Bit mask built from ModelChangeStructureVerbMask flags; it stays 0 when the two sets
            // match, and then no event or trace is produced.
            byte verb = 0;
            lock (gate)
            {
                // Except uses set semantics, so duplicate entries collapse and a target listed
                // twice is added or deleted at most once.
                removedReferences = oldTargets.Except(newTargets).ToList();
                addedReferences = newTargets.Except(oldTargets).ToList();

                foreach (var removedReference in removedReferences)
                {
                    DeleteReference(Server.DefaultRequestContext, nodeId,
                                    referenceDescriptor.ReferenceTypeId.ToNodeId(namespaceUris),
                                    referenceDescriptor.IsInverse, removedReference,
                                    referenceDescriptor.IsBidirectional);
                    verb |= (byte)ModelChangeStructureVerbMask.ReferenceDeleted;
                }


                foreach (var addedReference in addedReferences)
                {
                    AddReference(Server.DefaultRequestContext, nodeId,
                                 referenceDescriptor.ReferenceTypeId.ToNodeId(namespaceUris),
                                 referenceDescriptor.IsInverse, addedReference,
                                 referenceDescriptor.IsBidirectional);
                    verb |= (byte)ModelChangeStructureVerbMask.ReferenceAdded;
                }

                // The baseline is replaced inside the same lock as the diff, so callers sharing
                // this gate never compare against a baseline that is partly updated.
                oldTargets = newTargets;
            }

            // A model change event is only possible when something changed and the node has a
            // NodeVersion; otherwise, with info tracing on, the change is only logged.
            if ((verb != 0) && hasNodeVersion)
            {
                var changes = new List<ModelChangeStructureDataType>();
                // With onlyReportTargetChanges set, the node's own change entry and the write to
                // its own NodeVersion are skipped, but entries for targets can still be added
                // below.
                if (!onlyReportTargetChanges)
                {
                    changes.Add(new ModelChangeStructureDataType()
                    {
                        Affected = nodeId,
                        AffectedType = referenceDescriptor.TypeDefinitionId.ToNodeId(namespaceUris),
                        Verb = verb
                    });
                }

                // Without a NodeVersion handle no version value is made and targets are not
                // touched, so the change list holds at most the node's own entry.
                if (nodeVersionHandle != null)
                {
                    // One new GUID string is the version value for the node and for every target
                    // whose NodeVersion is written in this call.
                    var newValue = (Variant)Guid.NewGuid().ToString();
                    if (!onlyReportTargetChanges)
                    {
                        var dataValue = new DataValue() { WrappedValue = newValue };
                        // this is always an internal operation, so no need to run actual permission checks here.
                        Write(Server.DefaultRequestContext, nodeVersionHandle, null, dataValue);
                    }

                    // emit events for target nodes
                    if (referenceDescriptor.IsBidirectional)
                    {
                        // Removed targets get a ReferenceDeleted entry only if writing their
                        // NodeVersion returns a good status; targets that have no such property
                        // are left out of the event.
                        foreach (var removedReference in removedReferences)
                        {
                            var targetId = removedReference.ToNodeId(namespaceUris);

                            // The target's property is addressed by the browse name "NodeVersion"
                            // through the internal client, because this manager holds no handle
                            // for nodes on the other end.
                            var status = Server.InternalClient.WriteValue(context, targetId, "NodeVersion", newValue);
                            if (status.IsGood())
                            {
                                // Looked up per target so each change entry carries that node's
                                // own type; it falls back to NodeId.Null when the browse finds
                                // nothing.
                                var tid = BrowseTypeDefinitionId(targetId);

                                changes.Add(new ModelChangeStructureDataType()
                                {
                                    Affected = targetId,
                                    AffectedType = tid,
                                    Verb = (byte)ModelChangeStructureVerbMask.ReferenceDeleted
                                });
                            }
                        }

                        // Added targets follow the same rule as removed ones: write the version
                        // first, and report ReferenceAdded only on a good status.
                        foreach (var addedReference in addedReferences)
                        {
                            var targetId = addedReference.ToNodeId(namespaceUris);

                            var status = Server.InternalClient.WriteValue(context, targetId, "NodeVersion", newValue);
                            if (status.IsGood())
                            {
                                var tid = BrowseTypeDefinitionId(targetId);

                                changes.Add(new ModelChangeStructureDataType()
                                {
                                    Affected = targetId,
                                    AffectedType = tid,
                                    Verb = (byte)ModelChangeStructureVerbMask.ReferenceAdded
                                });
                            }
                        }
                    }
                }

                // The list can be empty, for example when only target changes are reported and
                // none of the target writes succeeded; no event is raised then.
                if (changes.Any())
                {
                    var e = new GenericEvent(Server.FilterManager);
                    // The event is issued from the Server object at low severity, whichever node
                    // actually changed.
                    e.Initialize(null, ObjectTypeIds.GeneralModelChangeEventType, ObjectIds.Server, "Server", EventSeverity.Low, "The address space has changed.");
                    e.Set("Changes", new Variant(changes.ToArray()));
                    Server.ReportEvent(e);
                }
            }
            else if ((verb != 0) && !hasNodeVersion && TraceBase<TraceServerModuleInfo>.IncludeInfo)
            {
                // there was a reference change but no NodeVersion node to notify the client
                TraceBase<TraceServerModuleInfo>.Info($"The collection ({nodeId}) changed (verb: {verb}). Since there is no NodeVersion node, no ModelChangeEvent will be emitted.");
            }
        }

        /// <summary>
        /// Browses forward HasTypeDefinition references (subtypes excluded) from the given node and
        /// returns the first target as a local NodeId. A null result or no reference gives
        /// NodeId.Null, so callers always get a non-null value.
        /// </summary>
        private NodeId BrowseTypeDefinitionId(NodeId tid)
        {
            var targetStatus = Server.InternalClient.Browse(Server.DefaultRequestContext, null, new BrowseDescription()
            {
                NodeId = tid,
                BrowseDirection = BrowseDirection.Forward,
                ReferenceTypeId = ReferenceTypeIds.HasTypeDefinition,
                IncludeSubtypes = false,
                ResultMask = 0,
                NodeClassMask = 0
            });
            var typeDefinitionId = targetStatus?.FirstOrDefault()?.NodeId?.ToNodeId(Server.NamespaceUris) ??
                                   NodeId.Null;
            return typeDefinitionId;
        }

        /// <summary>
        /// Turns a model value into target ids, converting ExpandedNodeIds through the namespace
        /// table into index-based form. Any other type, including null, yields an empty array;
        /// passed to UpdateReferences, that would delete every existing target.
        /// </summary>
        private static ExpandedNodeId[] ConvertToTargetNodeIds(object targets, NamespaceTable namespaceUris)
        {
            switch (targets)
            {
                case NodeId nodeId:
                    return new[] { (ExpandedNodeId)nodeId };
                case ExpandedNodeId targetId:
                    return new[] { (ExpandedNodeId)targetId.ToNodeId(namespaceUris) };
                case IEnumerable<NodeId> nodeIds:
                    return nodeIds.Select(n => (ExpandedNodeId)n).ToArray();
                case IEnumerable<ExpandedNodeId> edn:
                    return edn.Select(e => (ExpandedNodeId)e.ToNodeId(namespaceUris)).ToArray();
                default:
                    return Array.Empty<ExpandedNodeId>();
            }
        }

        /// <summary>
        /// Registers the descriptor's async dispatcher for nodeId together with the synchronization
        /// context it runs on. The registration is undone when the composite disposable is
        /// disposed, which sets the node's dispatcher and context to null.
        /// </summary>
        private void BindAsyncMethodsDescriptor(IAsyncMethodsModelDescriptor asyncMethodsDescriptor, NodeId nodeId, CompositeDisposable disposables, SynchronizationContext context)
        {
            SetAsyncMethodDispatcher(nodeId, asyncMethodsDescriptor.AsyncMethodDispatcher, context);

            IDisposable disp = new AnonymousDisposable(delegate
            {
                SetMethodDispatcher(nodeId, null, null);
            });
            disposables.Add(disp);
        }

        /// <summary>
        /// Same pattern as the async variant: the sync dispatcher is attached now, and disposing
        /// the composite clears it for nodeId.
        /// </summary>
        private void BindMethodsDescriptor(IMethodsModelDescriptor methodsDescriptor, NodeId nodeId, CompositeDisposable disposables, SynchronizationContext context)
        {
            SetMethodDispatcher(nodeId, methodsDescriptor.MethodDispatcher, context);

            IDisposable disp = new AnonymousDisposable(delegate
            {
                SetMethodDispatcher(nodeId, null, null);
            });
            disposables.Add(disp);
        }


        /// <summary>
        /// Picks the node that events from this model report through. An object node that already
        /// allows event subscription is its own notifier and nothing is registered. A model flagged
        /// IsNotifier becomes a notifier linked under the parent. Any other node inherits the
        /// parent's notifier, so events go up to the nearest notifier ancestor.
        /// </summary>
        private NodeId GetNotifierIdFromModel(IModelDescriptor model, NodeId parentNotifierId, NodeId nodeId, Node uaNode)
        {
            NodeId notifierId;
            if (uaNode is ObjectNode objectNode && (objectNode.EventNotifier & EventNotifiers.SubscribeToEvents) != 0)
            {
                notifierId = nodeId;
            }
            else if (model.IsNotifier)
            {
                notifierId = nodeId;
                // Registration and the inverse HasNotifier reference link this node under
                // parentNotifierId in the notifier hierarchy; the reference is created as
                // bidirectional.
                AddNotifier(notifierId, parentNotifierId);
                AddReference(Server.DefaultRequestContext, notifierId, ReferenceTypeIds.HasNotifier, true,
                             parentNotifierId, true);
                // The EventNotifier flag is changed under InMemoryNodeLock because the node object
                // is shared in memory. Only ObjectNodes get the flag, though the notifier is
                // registered for any node class.
                lock (InMemoryNodeLock)
                {
                    if (uaNode is ObjectNode node)
                    {
                        node.EventNotifier |= EventNotifiers.SubscribeToEvents;
                    }
                }
            }
            else
            {
                notifierId = parentNotifierId;
            }
            return notifierId;
        }

        /// <summary>
        /// Resolves the model's node by translating its path from rootId one hierarchical step
        /// (subtypes included) per qualified name. A null or empty path means the model binds to
        /// rootId itself.
        /// </summary>
        private NodeId GetNodeIdFromModel(IModelDescriptor model, NodeId rootId)
        {
            NodeId nodeId;
            if (model.Path != null && model.Path.Length > 0)
            {
                var qualifiedNames = AbsoluteName.ToQualifiedNames(model.Path, m_server.NamespaceUris);
                var relativePath = new RelativePath();
                foreach (var name in qualifiedNames)
                {
                    relativePath.Elements.Add(new RelativePathElement()
                    {
                        ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
                        IsInverse = false,
                        IncludeSubtypes = true,
                        TargetName = name,
                    });
                }
                var result = new BrowsePathResult();
                // Returns null when translation fails, finds no target, or the first target is
                // absolute (on another server). With several matches only the first one is used.
                if (StatusCode.IsGood(Translate(m_server.DefaultRequestContext, rootId, relativePath, 0, result))
                    && StatusCode.IsGood(result.StatusCode) && result.Targets.Count > 0 &&
                    !result.Targets[0].TargetId.IsAbsolute)
                {
                    nodeId = (NodeId)result.Targets[0].TargetId;
                }
                else
                {
                    nodeId = null;
                }
            }
            else
            {
                nodeId = rootId;
            }

            return nodeId;
        }

        /// <summary>
        /// Adds a read-only String property named NodeVersion under parentId with the value "0".
        /// UpdateReferences later writes GUID strings into it to signal reference changes.
        /// </summary>
        internal Node CreateNodeVersion(NodeId parentId, NodeId requestedNodeId = null)
        {
            CreateVariableSettings nodeVersionConfig = new CreateVariableSettings()
            {
                BrowseName = "NodeVersion",
                DisplayName = "NodeVersion",
                TypeDefinitionId = VariableTypeIds.PropertyType,
                ReferenceTypeId = ReferenceTypeIds.HasProperty,
                ParentNodeId = parentId,
                ParentAsOwner = true,
                DataType = DataTypeIds.String,
                ValueRank = ValueRanks.Scalar,
                AccessLevel = AccessLevels.CurrentRead,
                RequestedNodeId = requestedNodeId,
                Value = (Variant)"0",
            };

            var nodeVersion = CreateVariable(Server.DefaultRequestContext, nodeVersionConfig);
            return nodeVersion;
        }

        /// <summary>
        /// Builds the event to report. A GenericEvent is returned unchanged, and anything that is
        /// not a BaseEventModel gives null. Otherwise the missing fields are filled in on the model
        /// itself through internal reads, so the caller's object is changed.
        /// </summary>
        private GenericEvent CreateEvent(object e, NodeId eventId)
        {
            if (e is GenericEvent evt)
            {
                return evt;
            }

            if (e is not BaseEventModel eModel)
            {
                return null;
            }

            if (eModel.SourceNode == null)
            {
                // An event with no source defaults to eventId, and the source name is then read
                // from that node's DisplayName.
                eModel.SourceNode = eventId;
            }

            if (eModel.SourceName == null && eModel.SourceNode != null)
            {
                var sourceName = Server.InternalClient.ReadAttribute<LocalizedText>(Server.DefaultRequestContext, eModel.SourceNode, Attributes.DisplayName);
                eModel.SourceName = sourceName?.Text;
            }

            if (eModel.EventType == null)
            {
                // The event type comes from a UaTypeDefinitionAttribute declared directly on the
                // model's class; inherited attributes are not considered.
                var d = eModel.GetType().GetCustomAttributes<UaTypeDefinitionAttribute>(false).FirstOrDefault();
                if ((d != null) && (d.ExpandedNodeId != null))
                {
                    eModel.EventType = d.ExpandedNodeId.ToNodeId(Server.NamespaceUris);
                }
            }

            if (eModel.Message == null)
            {
                if (eModel.EventType != null)
                {
                    var qn = Server.InternalClient.ReadAttribute<QualifiedName>(Server.DefaultRequestContext, eModel.EventType, Attributes.BrowseName);
                    // With a known event type, the default message is the browse name of that type
                    // node.
                    eModel.Message = qn?.Name;
                }
                else
                {
                    var name = eModel.GetType().Name;
                    // With no type, the message comes from the class name; for example, a class
                    // named AlarmEventModel gives the message "AlarmEventType".
                    eModel.Message = name.Replace("EventModel", "EventType");
                }
            }

            // Severity is clamped to 1..1000; for example, 0 becomes 1 and 5000 becomes 1000.
            eModel.Severity = Math.Min(Math.Max(eModel.Severity, (ushort)1), (ushort)1000);

            // Conditions default to BaseConditionClassType. The class name is kept as the whole
            // LocalizedText, while the condition name takes only the text of the condition node's
            // DisplayName.
            if (e is ConditionModel c)
            {
                if (c.ConditionClassId == null)
                {
                    c.ConditionClassId = ObjectTypeIds.BaseConditionClassType;
                }

                if (c.ConditionClassName == null)
                {
                    var classname = Server.InternalClient.ReadAttribute<LocalizedText>(Server.DefaultRequestContext, c.ConditionClassId, Attributes.DisplayName);
                    c.ConditionClassName = classname;
                }

                if (c.ConditionName == null)
                {
                    var conditionName = Server.InternalClient.ReadAttribute<LocalizedText>(Server.DefaultRequestContext, c.NodeId, Attributes.DisplayName);
                    c.ConditionName = conditionName?.Text;
                }
            }

            var modelEvent = eModel.CreateEvent(Server.FilterManager, false);
            return modelEvent;
        }

        /// <summary>
        /// Creates the node for a model instance using the completed settings; only object and
        /// variable settings are handled, and any other settings subtype throws.
        /// </summary>
        private InstanceNode CreateInstanceNodeForModel(object instance, IObjectModelDescriptor desc, NodeId nodeId, NodeId typeDefinitionId, Func<object, CreateInstanceSettings> createInstanceSettings)
        {
            var settings = GetCreateInstanceSettings(instance, desc, nodeId, typeDefinitionId, createInstanceSettings);
            if (settings is CreateObjectSettings objectSettings)
            {
                return CreateObject(Server.DefaultRequestContext, objectSettings);
            }
            if (settings is CreateVariableSettings variableSettings)
            {
                return CreateVariable(Server.DefaultRequestContext, variableSettings);
            }

            throw new InvalidOperationException(
                $"{nameof(CreateInstanceSettings)} of the type {settings.GetType()} is not supported.");
        }

        /// <summary>
        /// Fills in creation settings. The delegate's result is used, or default object settings
        /// when it returns null. A delegate exception is logged and rethrown. nodeId becomes the
        /// parent, so the new node is created beneath it.
        /// </summary>
        private CreateInstanceSettings GetCreateInstanceSettings(object instance, IObjectModelDescriptor desc, NodeId nodeId, NodeId typeDefinitionId, Func<object, CreateInstanceSettings> createInstanceSettings)
        {
            CreateInstanceSettings settings;
            try
            {
                settings = createInstanceSettings(instance) ?? new CreateObjectSettings();
            }
            catch (Exception ex)
            {
                TraceBase<TraceServerModuleInfo>.Error(ex, "Unexpected error while calling the delegate createObjectSettings()");
                throw;
            }

            settings.ParentNodeId = nodeId;

            // A non-null typeDefinitionId takes precedence over any type definition the delegate
            // set.
            if (typeDefinitionId != null)
            {
                if (settings is CreateObjectSettings objSettings)
                {
                    objSettings.TypeDefinitionId = typeDefinitionId;
                }
                else if (settings is CreateVariableSettings varSettings)
                {
                    varSettings.TypeDefinitionId = typeDefinitionId;
                }
            }

            if (settings.ReferenceTypeId == null)
            {
                settings.ReferenceTypeId = ReferenceTypeIds.HasComponent;
            }

            // A random GUID browse name in the default namespace keeps unnamed sibling instances
            // from colliding.
            if (settings.BrowseName == null)
            {
                settings.BrowseName = new QualifiedName(Guid.NewGuid().ToString(), DefaultNamespaceIndex);
            }

            var moreChildrenSettings = GetChildrenSettings(desc);
            // Child overrides derived from the descriptor come first and the delegate's own child
            // settings follow.
            if (settings.ChildrenSettings != null)
                settings.ChildrenSettings = moreChildrenSettings.Concat(settings.ChildrenSettings).ToList();
            else
                settings.ChildrenSettings = moreChildrenSettings;

            settings.ParentAsOwner = true;

            return settings;
        }

        private List<ChildInstanceSettings> GetChildrenSettings(IObjectModelDescriptor desc)
        {
            var childrenList = new List<ChildInstanceSettings>();
            CollectSubtypeOverrides(desc, new PathBuilder(), childrenList, m_server.NamespaceUris);
            return childrenList;
        }

        /// <summary>
        /// Walks the descriptor tree depth first and adds one entry per object child before that
        /// child's descendants. Each entry's path is the parent path followed by the child's Path,
        /// built in a new PathBuilder so sibling entries never share a path. A child without a type
        /// definition gives a null TypeDefinitionId.
        /// </summary>
        private static void CollectSubtypeOverrides(IObjectModelDescriptor desc, PathBuilder path, List<ChildInstanceSettings> list, NamespaceTable namespaceUris)
        {
            foreach (var modelDescriptor in desc.ModelDescriptors.OfType<IObjectModelDescriptor>())
            {
                var path1 = new PathBuilder();
                path1.Add(path);
                path1.Add(modelDescriptor.Path);
                var path2 = path1;
                var childInstanceSettings = new ChildInstanceSettings()
                {
                    BrowsePath = path2,
                    TypeDefinitionId = modelDescriptor.TypeDefinitionId?.ToNodeId(namespaceUris),
                };
                list.Add(childInstanceSettings);
                CollectSubtypeOverrides(modelDescriptor, path2, list, namespaceUris);
            }
        }

        /// <summary>
        /// Attributes outside this list, such as BrowseName or NodeId, return false and so are
        /// reported as not writable from the model to the node.
        /// </summary>
        private static bool IsFromModelToNodeAllowed(uint attributeId)
        {
            switch (attributeId)
            {
                // attributes that may be written from the model to the node
                case Attributes.DisplayName:
                case Attributes.Description:
                case Attributes.WriteMask:
                case Attributes.Value:
                case Attributes.AccessLevel:
                case Attributes.MinimumSamplingInterval:
                case Attributes.Historizing:
                case Attributes.Executable:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Accepts schema access info only when the groups and users together number at most two;
        /// null arrays count as zero. Three entries or more, for example two groups and one user,
        /// give null, with a warning when warning tracing is on.
        /// </summary>
        public virtual INodeAccessInfo NodeAccessInfoFromShema(NormeTra.UaSchema.NodeAccessInfo nodeAccessInfo)
        {
            var groupsCount = 0;
            if (nodeAccessInfo.Group != null) groupsCount = nodeAccessInfo.Group.Length;
            if (nodeAccessInfo.User != null) groupsCount += nodeAccessInfo.User.Length;
            if (groupsCount <= 2) return new NodeAccessInfo(nodeAccessInfo, Server.ScopeMapper);

            if (TraceBase<TraceServerInternalModuleInfo>.IncludeWarning)
            {
                TraceBase<TraceServerInternalModuleInfo>.Warning("NodeAccessInfo with {0} groups and {1} users ignored when importing NodeSet XML file.", nodeAccessInfo.Group?.Length ?? 0, nodeAccessInfo.User?.Length ?? 0);
            }
            return null;
        }
    }
}
