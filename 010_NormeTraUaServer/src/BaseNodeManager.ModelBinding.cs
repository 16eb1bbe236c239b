/*
 * Implements two jobs for the node manager: executing method calls, and binding .NET model
 * instances to nodes in the address space. A call passes user and node access checks, then
 * argument validation against the method's InputArguments property, then an async or sync
 * dispatcher, and every outcome is packed by CreateCallMethodResult. Binding resolves a model
 * descriptor tree, posts the work to the caller's SynchronizationContext, and the private
 * BindModel dispatches each descriptor to a type-specific binder that recurses into child
 * descriptors. Each binder adds its subscriptions and registry entries to a CompositeDisposable,
 * so disposing the returned object undoes the binding. Shared maps such as m_configuredNodes,
 * m_modelWriteInterceptor and m_conditions are only changed while holding m_lock.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
    {
        /// <summary>
        /// Sets the result of supplied input arguments according to MethodCallArgumentException.
        /// </summary>
        /// <param name="methodId">Id of the method node.</param>
        /// <param name="inputArgumentResults">List of input argument results.</param>
        /// <param name="mcae">Current MethodCallArgumentException.</param>
        private void SetInputArgumentResults(NodeId methodId, List<StatusCode> inputArgumentResults, MethodCallArgumentException mcae)
        {
            // The declared arguments are read through the internal client with the server's
            // default request context, not the caller's context, so the caller's access rights do
            // not affect this lookup.
            Argument[] inArgs = Server.InternalClient.ReadValue<Argument[]>(Server.DefaultRequestContext, methodId, new QualifiedName("InputArguments"), null);
            if (inArgs != null)
            {
                // Indexing inputArgumentResults by the declared position assumes that list has one
                // entry per declared argument. ValidateMethodCall only lets a call through when
                // the supplied and declared counts match, which gives that guarantee.
                for (int i = 0; i < inArgs.Length; i++)
                {
                    // The exception names its parameter by string, so it is matched against each
                    // declared argument Name. Every declared argument with that name gets the
                    // error, and if no name matches the list stays unchanged.
                    if (inArgs[i].Name == mcae.ParamName)
                    {
                        inputArgumentResults[i] = mcae.Error;
                    }
                }
            }
        }

        /// <summary>
        /// Calls the identified method.
        /// </summary>
        /// <param name="context">The current context.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">A collection of input arguments.</param>
        /// <returns>A CallMethodResult.</returns>
        protected async Task<CallMethodResult> CallMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // Checks run in a fixed order: the handle's own access manager, then the owning object
            // node, then the method node, then argument validation. The first check that fails
            // returns at once, so the later checks and the dispatch never run.
            if (methodHandle.UserAccessManager != null && !methodHandle.UserAccessManager.HasAccess(context, methodHandle))
            {
                return new CallMethodResult { StatusCode = StatusCodes.BadUserAccessDenied };
            }

            CallMethodResult callMethodResult;
            // The browse handle's UserData is the object the method is called on. When it is not a
            // Node, the object-level access check is skipped.
            var browseHandleNode = methodHandle.BrowseHandle.UserData as Node;
            if (browseHandleNode != null && CannotPassNodeAccessChecks(context, browseHandleNode, false, out var result))
            {
                return new CallMethodResult { StatusCode = result };
            }

            if (methodHandle.UserData is Node methodHandleNode && CannotPassNodeAccessChecks(context, methodHandleNode, false, out var statusCode))
            {
                return new CallMethodResult { StatusCode = statusCode };
            }

            // A non-null result means the call is rejected. When it is null, inputArgumentResults
            // holds one Good entry per supplied argument, and the dispatcher branches below may
            // update those entries.
            var validationResult = ValidateMethodCall(context, methodHandle, inputArguments, out var inputArgumentResults);
            if (validationResult != null)
            {
                return CreateCallMethodResult(validationResult.Value, inputArgumentResults);
            }

            // An async dispatcher takes precedence over a sync dispatcher. Exceptions other than
            // the two caught below propagate to the caller of this method.
            if (methodHandle.AsyncDispatcher != null)
            {
                try
                {
                    return await methodHandle.AsyncDispatcher(context, methodHandle, inputArguments).ConfigureAwait(false);
                }
                catch (StatusException se)
                {
                    var status = se.StatusCode;
                    // A bad status from the dispatcher is kept, minus its additional info. A
                    // non-bad status thrown as an exception is treated as unexpected: it becomes
                    // BadUnexpectedError carrying the message, stack trace and original status.
                    if (status.IsBad())
                    {
                        status = status.WithoutAdditionalInfo();
                    }
                    else
                    {
                        status = new StatusCode(StatusCodes.BadUnexpectedError, null, null, se.Message, se.StackTrace, se.StatusCode);
                    }
                    return CreateCallMethodResult(status);
                }
                catch (MethodCallArgumentException mcae)
                {
                    // The argument named by the exception is marked with its error, so the client
                    // can see which input was rejected next to the overall BadInvalidArgument.
                    SetInputArgumentResults(methodHandle.MethodId, inputArgumentResults, mcae);

                    var bad = new StatusCode(StatusCodes.BadInvalidArgument, mcae.Error.Message);
                    return CreateCallMethodResult(bad, inputArgumentResults);
                }
            }

            if (methodHandle.Dispatcher != null)
            {
                // The sync path receives the results list so it can mark individual arguments, and
                // it fills outputArguments. CreateCallMethodResult includes those outputs only
                // when the status is not bad.
                var callStatus = CallMethodSync(context, methodHandle, inputArguments, inputArgumentResults, out var outputArguments);
                return CreateCallMethodResult(callStatus, inputArgumentResults, outputArguments);
            }

            // Reached only when the handle has neither dispatcher.
            callMethodResult = CreateCallMethodResult(StatusCodes.BadNotImplemented);
            return callMethodResult;
        }

        /// <summary>
        /// Validates the method call.
        /// </summary>
        /// <param name="context">The current context.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">A collection of input arguments.</param>
        /// <param name="inputArgumentResults">Result collection of the input arguments.</param>
        /// <returns>A bad status code combined at least from all bad input arguments.</returns>
        private StatusCode? ValidateMethodCall(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            out List<StatusCode> inputArgumentResults)
        {
            // The list stays null on the early rejections below, so those results carry no
            // per-argument statuses.
            inputArgumentResults = null;

            // A method whose Executable attribute is false is rejected before its arguments are
            // examined.
            var executable = Server.InternalClient.ReadAttribute<bool>(Server.DefaultRequestContext, methodHandle.MethodId, Attributes.Executable, true);
            if (!executable)
            {
                return new StatusCode(StatusCodes.BadNotExecutable, "Executable attribute of method {0} is false", methodHandle.MethodId);
            }

            // When the method has no InputArguments property, args is null and the count checks
            // are skipped. Any supplied argument is then marked BadInvalidArgument, and a call
            // with zero arguments passes.
            var args = Server.InternalClient.ReadValue<Argument[]>(Server.DefaultRequestContext, methodHandle.MethodId, new QualifiedName("InputArguments"), null);
            if (args != null)
            {
                // Example: if the method declares 2 arguments and the call supplies 1, this
                // returns BadArgumentsMissing "Expected 2 arguments; got 1."; if the call supplies
                // 3, the next check returns BadTooManyArguments.
                if (args.Length > inputArguments.Count)
                {
                    return new StatusCode(StatusCodes.BadArgumentsMissing, "BadArgumentsMissing. Expected {0} arguments; got {1}.", args.Length, inputArguments.Count);
                }

                if (args.Length < inputArguments.Count)
                {
                    return new StatusCode(StatusCodes.BadTooManyArguments, "BadTooManyArguments. Expected {0} arguments; got {1}.", args.Length, inputArguments.Count);
                }
            }

            var badArgument = false;
            inputArgumentResults = new List<StatusCode>();

            var badArgumentsInfo = new System.Text.StringBuilder();
            // Exactly one status is added per supplied argument, in order. The loop does not stop
            // at the first failure, so the client gets a status for every argument and the message
            // lists every mismatch.
            for (var i = 0; i < inputArguments.Count; i++)
            {
                if (args == null || i >= args.Length)
                {
                    inputArgumentResults.Add(StatusCodes.BadInvalidArgument);
                    badArgument = true;
                }
                else if (TypeUtils.IsInstanceOfDataType(inputArguments[i].Value, args[i].DataType, args[i].ValueRank, Server.NamespaceUris, Server.TypeManager) == null)
                {
                    inputArgumentResults.Add(StatusCodes.BadTypeMismatch);
                    badArgument = true;

                    string expDataType = null;
                    // For the error text, the expected type name comes from the DataType node's
                    // BrowseName when that node is found. Otherwise it falls back to the built-in
                    // type name.
                    var metadata = Server.InternalClient.GetNodeMetadata(Server.DefaultRequestContext, args[i].DataType, NodeMetadataMask.BrowseName, NodeClass.DataType);

                    if (metadata != null)
                    {
                        expDataType = metadata.BrowseName.Name;
                    }
                    else
                    {
                        expDataType = TypeUtils.GetBuiltInType(args[i].DataType, Server.TypeManager).ToString();
                    }

                    // Example text for a declared scalar Double argument named Speed that received
                    // a String array: "BadInvalidArgument: 'Speed' expects a Double got a
                    // String[]. ". A declared array is detected by ValueRank and a supplied array
                    // by ArrayLength.
                    badArgumentsInfo.AppendFormat(
                        "BadInvalidArgument: '{0}' expects a {1}{2} got a {3}{4}. ",
                        args[i].Name,
                        expDataType,
                        args[i].ValueRank == ValueRanks.Scalar ? "" : "[]",
                        inputArguments[i].DataType,
                        inputArguments[i].ArrayLength == ValueRanks.Scalar ? "" : "[]");
                }
                else
                {
                    inputArgumentResults.Add(StatusCodes.Good);
                }
            }

            if (badArgument)
            {
                return new StatusCode(StatusCodes.BadInvalidArgument, badArgumentsInfo.ToString());
            }

            // Null means every argument is valid and the caller may dispatch.
            return null;
        }

        /// <summary>
        /// Creates the call method result.
        /// </summary>
        /// <param name="statusCode">The status code.</param>
        /// <param name="inputArgumentResults">The input argument results.</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>The CallMethodResult</returns>
        private CallMethodResult CreateCallMethodResult(
            StatusCode statusCode,
            IList<StatusCode> inputArgumentResults = null,
            IList<Variant> outputArguments = null)
        {
            var result = new CallMethodResult
            {
                StatusCode = statusCode
            };

            // Per-argument statuses are attached only when the overall status compares equal to
            // BadInvalidArgument. Other failures such as BadArgumentsMissing carry none.
            if (statusCode == StatusCodes.BadInvalidArgument && inputArgumentResults != null)
            {
                result.InputArgumentResults = new StatusCodeCollection(inputArgumentResults);
            }

            // Output arguments are dropped for any bad status, even when the dispatcher produced
            // some.
            if (!statusCode.IsBad() && outputArguments != null)
            {
                result.OutputArguments = new VariantCollection(outputArguments);
            }

            return result;
        }

        /// <summary>
        /// Binds an instance to the address space. Creates nodes from all supported information model descriptors.
        /// The ModelChangeEvent is sent at the parentNotifierId if an object is added as child of an main object.
        /// </summary>
        /// <param name="rootId">The node identifier ToRoot.</param>
        /// <param name="instance">The instance.</param>
        /// <param name="createInstanceSettings"></param>
        /// <param name="context"></param>
        /// <param name="parentNotifierId">The notifier id of the parent of root.</param>
        /// <returns>An IDisposable to remove all nodes from the address space.</returns>
        public IDisposable BindModel(NodeId rootId, object instance, Func<object, CreateInstanceSettings> createInstanceSettings, SynchronizationContext context,
            NodeId parentNotifierId = null)
        {
            // The binding work is always posted to this context, so a null context cannot be
            // allowed.
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }
            
            // The caller gets this holder back before any binding has happened. It receives the
            // composite of all teardown actions only when the posted callback has run on the
            // context.
            var single = new SingleAssignmentDisposable();
            // When no parent notifier is given, the Server object is used as the notifier.
            parentNotifierId = parentNotifierId ?? ObjectIds.Server;
            // The descriptor tree is built on the calling thread. The node creation and
            // subscriptions happen later on the context.
            var model = ModelDescriptor.GetModelDescription(instance);

            context.Post(_ =>
            {
                var compositeDisposable = new CompositeDisposable();
                // A null settings factory is replaced by one that returns null for every object,
                // so the binders can call it without null checks.
                BindModel(model, rootId, parentNotifierId, createInstanceSettings ?? ((d) => null), compositeDisposable, context);
                single.Disposable = compositeDisposable;
            }, null);

            return single;
        }

        /// <summary>
        /// Binds an instance to the address space. Creates nodes from all supported information model descriptors.
        /// The ModelChangeEvent is sent at the parentNotifierId if an object is added as child of an main object.
        /// </summary>
        /// <param name="rootId">The node identifier ToRoot.</param>
        /// <param name="instance">The instance.</param>
        /// <param name="createInstanceSettings"></param>
        /// <param name="context"></param>
        /// <param name="parentNotifierId">The notifier id of the parent of root.</param>
        /// <returns>An IDisposable to remove all nodes from the address space.</returns>
        public async Task<IDisposable> BindModelAsync(
            NodeId rootId,
            object instance,
            Func<object, CreateInstanceSettings> createInstanceSettings,
            SynchronizationContext context,
            NodeId parentNotifierId = null)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            // Unlike BindModel, this awaits completion, so the returned composite already holds
            // every teardown action.
            var poster = new SynchronizationContextPoster(context);
            parentNotifierId = parentNotifierId ?? ObjectIds.Server;
            var model = ModelDescriptor.GetModelDescription(instance);

            // RunContinuationsAsynchronously keeps the awaiting caller's continuation from running
            // inline on the context's thread when the binding completes.
            return await poster.RunAsync(() =>
            {
                var compositeDisposable = new CompositeDisposable();
                BindModel(model, rootId, parentNotifierId, createInstanceSettings ?? ((d) => null), compositeDisposable, context);
                return compositeDisposable;

            }, TaskCreationOptions.RunContinuationsAsynchronously).ConfigureAwait(false);
        }

        /// <summary>
        /// Binds an instance to the address space.
        /// </summary>
        /// <param name="model">The model.</param>
        /// <param name="rootId">The root id.</param>
        /// <param name="parentNotifierId">The parent notifier identifier.</param>
        /// <param name="createInstanceSettings">The create instance settings.</param>
        /// <param name="disposables">The disposables.</param>
        /// <param name="context">The context.</param>
        private void BindModel(IModelDescriptor model, NodeId rootId, NodeId parentNotifierId, Func<object, CreateInstanceSettings> createInstanceSettings,
            CompositeDisposable disposables, SynchronizationContext context)
        {
            if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
            {
                TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.BindModel(NodeId={0})", rootId);
            }

            try
            {
                // The descriptor may name its own node. If no node id can be resolved, nothing is
                // bound and disposables stays unchanged.
                var rootNodeId = GetNodeIdFromModel(model, rootId);

                if (rootNodeId == null)
                {
                    return;
                }

                var rootUaNode = FindInMemoryNode(rootNodeId);

                // The notifier used for this subtree's events and child binds may differ from the
                // one passed in, depending on the model and the root node.
                var parentNotifierId_ = GetNotifierIdFromModel(model, parentNotifierId, rootNodeId, rootUaNode);

                // Only the first matching case runs. A collection descriptor is passed to
                // BindObjectDescriptor, so it is also an object descriptor, and its case has to
                // come before the object case or its items would never be bound.
                switch (model)
                {
                    case IAttributeModelDescriptor attributeDescriptor:
                        BindAttributeDescriptor(attributeDescriptor, rootNodeId, rootUaNode, disposables, context);
                        break;
                    case ICollectionModelDescriptor collectionDescriptor:
                        BindCollectionDescriptor(collectionDescriptor, rootNodeId, parentNotifierId_, createInstanceSettings, disposables, context);
                        // A collection binds its items first and then its own member descriptors
                        // on the same node.
                        BindObjectDescriptor(collectionDescriptor, rootNodeId, parentNotifierId_, createInstanceSettings, disposables, context);
                        break;
                    case IObjectModelDescriptor objectDescriptor:
                        // A plain object gets its NodeVersion property created and reset, if
                        // requested, before its children are bound.
                        CreateNodeVersionIfNeeded(objectDescriptor, rootNodeId);
                        BindObjectDescriptor(objectDescriptor, rootNodeId, parentNotifierId_, createInstanceSettings, disposables, context);
                        break;
                    case IOptionalObjectModelDescriptor optObjectDescriptor:
                        BindOptionalObjectDescriptor(optObjectDescriptor, rootNodeId, parentNotifierId_, createInstanceSettings, disposables, context);
                        break;
                    case IEventModelDescriptor eventDescriptor:
                        BindEventDescriptor(eventDescriptor, parentNotifierId_, disposables);
                        break;
                    case IConditionModelDescriptor conditionDescriptor:
                        BindConditionDescriptor(conditionDescriptor, rootNodeId, disposables, context);
                        break;
                    case IReferenceModelDescriptor referenceDescriptor:
                        BindReferenceDescriptor(referenceDescriptor, rootNodeId, disposables);
                        break;
                    case IAsyncMethodsModelDescriptor asyncMethodsDescriptor:
                        BindAsyncMethodsDescriptor(asyncMethodsDescriptor, rootNodeId, disposables, context);
                        break;
                    case IMethodsModelDescriptor methodsDescriptor:
                        BindMethodsDescriptor(methodsDescriptor, rootNodeId, disposables, context);
                        break;
                }
            }
            finally
            {
                if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow)
                {
                    TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.BindModel()");
                }
            }
        }

        /// <summary>
        /// Binds the attribute descriptor.
        /// </summary>
        /// <param name="attributeDescriptor">The attribute descriptor.</param>
        /// <param name="nodeId">The node identifier.</param>
        /// <param name="uaNode">The ua node.</param>
        /// <param name="disposables">The disposables.</param>
        /// <param name="context">The context.</param>
        private void BindAttributeDescriptor(IAttributeModelDescriptor attributeDescriptor, NodeId nodeId, Node uaNode, CompositeDisposable disposables, SynchronizationContext context)
        {
            var attributeId = attributeDescriptor.AttributeId;
            // Starting at Uncertain makes the check below treat any init mode other than
            // FromNodeToModel like a failed read. When allowed, the model value is then written to
            // the node.
            StatusCode readStatus = StatusCodes.Uncertain;

            // In this mode the node's current value is copied into the model. A null node value,
            // or a StatusException from the model's setter, leaves readStatus not Good, so the
            // model value is written to the node instead.
            if (attributeDescriptor.InitMode == InitMode.FromNodeToModel)
            {
                readStatus = uaNode.Read(null, attributeId, RequestEncoding.Default, out var nodeValue);
                if (!nodeValue.IsNull)
                {
                    try
                    {
                        attributeDescriptor.Value = new DataValue
                        {
                            WrappedValue = nodeValue,
                            ServerTimestamp = DateTime.UtcNow
                        };
                    }
                    catch (StatusException e)
                    {
                        readStatus = e.StatusCode;
                    }
                }
                else
                {
                    readStatus = StatusCodes.Bad;
                }
            }

            // Example: with InitMode.FromNodeToModel and a null node value, readStatus is Bad, so
            // the model value is written to the node when the attribute allows it. With a Good
            // read, no write-back happens.
            if (IsFromModelToNodeAllowed(attributeId) && (attributeDescriptor.InitMode == InitMode.FromModelToNode || readStatus.Code != StatusCodes.Good))
            {
                var rc = m_server.DefaultRequestContext;
                var status = GetNodeHandle(rc, nodeId, attributeId, out var nodeHandle);

                if (status.IsGood())
                {
                    var value = attributeDescriptor.Value;
                    lock (m_lock)
                    {
                        if (nodeHandle.AttributeId == Attributes.Value)
                        {
                            status = WriteValue(rc, nodeHandle, value);
                        }
                        else
                        {
                            // Non-Value attributes are written with only the value and status
                            // copied, so timestamps from the model are not passed on.
                            DataValue tempValue = new DataValue()
                            {
                                WrappedValue = value.WrappedValue,
                                StatusCode = value.StatusCode
                            };
                            status = WriteNonValue(rc, nodeHandle, nodeHandle.AttributeId, tempValue);
                        }
                    }

                    //Notify response after lock to avoid deadlocks
                    if (StatusCode.IsGood(status))
                    {
                        ReportDataChanges(rc, nodeHandle);
                    }
                }
            }

            // Attributes that do not allow model-to-node writes are forced to OneWay. OneWay
            // matches neither branch below, so no subscription is created for them.
            var bindMode = IsFromModelToNodeAllowed(attributeId) ? attributeDescriptor.BindMode : BindMode.OneWay;

            if (bindMode == BindMode.FromModelToNode)
            {
                var rc = m_server.DefaultRequestContext;

                NodeAttributeHandle nodeHandle = null;

                var status = GetNodeHandle(rc, nodeId, attributeId, out nodeHandle);
                if (status.IsGood())
                {
                    // Every later change of the model value is pushed through the general Write
                    // path. The subscription ends when the composite is disposed.
                    var sub = attributeDescriptor.SubscribeValueChanged(
                        value =>
                        {
                            Write(rc, nodeHandle, null, value);
                        });
                    disposables.Add(sub);
                }
            }
            else if (bindMode == BindMode.TwoWay)
            {
                var rc = m_server.DefaultRequestContext;

                NodeAttributeHandle nodeHandle = null;
                var status = GetNodeHandle(rc, nodeId, attributeId, out nodeHandle);
                if (status.IsGood())
                {
                    // For TwoWay the node and attribute pair is registered under m_lock in two
                    // maps, together with the descriptor and the context the model belongs to.
                    // Registering again for the same pair overwrites the earlier entry.
                    NodeAttributeId nodeAttributeId = new NodeAttributeId(nodeId, attributeId);
                    lock (m_lock)
                    {
                        var nodeAttributeConfig = new NodeAttributeConfiguration
                        {
                            Node = uaNode,
                            HandleType = 2u,
                            HandleData = uaNode
                        };

                        // A node found in m_nodes takes precedence over the node passed in.
                        if (m_nodes.TryGetValue(nodeId, out Node findNode))
                        {
                            nodeAttributeConfig.Node = findNode;
                        }

                        m_configuredNodes[nodeAttributeId] = nodeAttributeConfig;
                        m_modelWriteInterceptor[nodeAttributeId] = new ModelWriteInterceptor
                        {
                            Descriptor = attributeDescriptor,
                            SynchronizationContext = context
                        };
                    }

                    // Disposal removes both registrations for this pair under the same lock.
                    IDisposable disposable = new AnonymousDisposable(() =>
                    {
                        lock (m_lock)
                        {
                            m_configuredNodes.Remove(nodeAttributeId);
                            m_modelWriteInterceptor.Remove(nodeAttributeId);
                        }
                    });

                    disposables.Add(disposable);

                    //Two way bind mode, so initialized attribute value from model changes is also written back to the node.
                    disposable = attributeDescriptor.SubscribeValueChanged(
                        value =>
                        {
                            StatusCode result;
                            // Model-side changes are written straight into the node under m_lock,
                            // using the same Value and non-Value split as the initial write.
                            lock (m_lock)
                            {
                                if (nodeHandle.AttributeId == Attributes.Value)
                                {
                                    result = WriteValue(rc, nodeHandle, value);
                                }
                                else
                                {
                                    DataValue tempValue = new DataValue()
                                    {
                                        WrappedValue = value.WrappedValue,
                                        StatusCode = value.StatusCode
                                    };
                                    result = WriteNonValue(rc, nodeHandle, nodeHandle.AttributeId, tempValue);
                                }
                            }

                            //Notify response after lock to avoid deadlocks
                            if (StatusCode.IsGood(result))
                            {
                                ReportDataChanges(rc, nodeHandle);
                            }
                        });
                    disposables.Add(disposable);
                }
            }
        }

        /// <summary>
        /// Binds the collection descriptor.
        /// </summary>
        /// <param name="collectionDescriptor">The collection descriptor.</param>
        /// <param name="nodeId">The node identifier.</param>
        /// <param name="notifierId">The notifier identifier.</param>
        /// <param name="createInstanceSettings">The create instance settings.</param>
        /// <param name="disposables">The disposables.</param>
        /// <param name="context">The context.</param>
        private void BindCollectionDescriptor(
            ICollectionModelDescriptor collectionDescriptor,
            NodeId nodeId,
            NodeId notifierId,
            Func<object, CreateInstanceSettings> createInstanceSettings,
            CompositeDisposable disposables,
            SynchronizationContext context)
        {
            var autoNodeVersion = collectionDescriptor.AutoNodeVersion;
            var createNodeVersion = collectionDescriptor.CreateNodeVersion;
            // NodeVersion is looked up as a HasChild target with that browse name. It is created
            // only if requested and missing, and it is reset to the string "0" whenever it exists
            // as a variable.
            var nodeVersionNode = FindInMemoryNode(nodeId, ReferenceTypeIds.HasChild, false, new QualifiedName("NodeVersion"));
            if (createNodeVersion && nodeVersionNode == null)
            {
                nodeVersionNode = CreateNodeVersion(nodeId);
            }

            bool hasNodeVersion;
            if (nodeVersionNode is VariableNode versionVariable)
            {
                hasNodeVersion = true;
                versionVariable.Value = new Variant("0");
            }
            else
            {
                hasNodeVersion = false;
            }

            // Each item's bindings go into their own composite, kept in disposableMap under the
            // item. Adding the map to the parent's disposables means disposing the parent reaches
            // every item binding.
            var disposableMap = new DictionaryDisposable<object>();
            var nodeIdMap = new Dictionary<object, NodeId>();
            disposables.Add(disposableMap);

            // Each initial item gets a new instance node under the collection node, typed by its
            // descriptor's TypeDefinitionId resolved against the server namespace table. That node
            // is then bound recursively.
            foreach (var item in collectionDescriptor.Items)
            {
                var child = collectionDescriptor.GetModelDescriptor(item);
                var childTypeDefinition = child.TypeDefinitionId.ToNodeId(Server.NamespaceUris);
                var node = CreateInstanceNodeForModel(item, child, nodeId, childTypeDefinition, createInstanceSettings);
                var childComposite = new CompositeDisposable();
                BindModel(child, node.NodeId, notifierId, createInstanceSettings, childComposite, context);
                disposableMap.Set(item, childComposite);
                nodeIdMap[item] = node.NodeId;
            }

            NodeAttributeHandle nodeVersionHandle = null;
            // The NodeVersion handle is fetched only when automatic versioning is on and a
            // NodeVersion variable exists. It is captured by the change handler below.
            if (autoNodeVersion && hasNodeVersion)
            {
                GetNodeHandle(Server.DefaultRequestContext, nodeVersionNode.NodeId, Attributes.Value, out nodeVersionHandle);
            }
            // This counter lives only in the closure and starts at 0. Each handled add or remove
            // event pre-increments it, so the first reported version is 1.
            var version = 0;
            var disposable = collectionDescriptor.SubscribeCollectionChanged(
                args =>
                {
                    // These flags are read from the descriptor on every event, so changes to them
                    // after binding take effect.
                    var add = collectionDescriptor.CreateNodeOnCollectionChanged;
                    var remove = collectionDescriptor.RemoveNodeOnCollectionChanged;
                    var notify = collectionDescriptor.AutoNodeVersion;
                    // The whole handler, including the recursive child binding, runs while holding
                    // m_lock. Monitor is reentrant, so the nested lock(m_lock) in the child
                    // binders does not block this thread.
                    System.Threading.Monitor.Enter(m_lock);
                    try
                    {
                        switch (args.Action)
                        {
                            case NotifyCollectionChangedAction.Add:
                                if (add)
                                {
                                    // Items that are already mapped are skipped, so an item added
                                    // twice is bound only once.
                                    foreach (var item in args.NewItems)
                                    {
                                        if (disposableMap.ContainsKey(item))
                                        {
                                            continue;
                                        }

                                        var child = collectionDescriptor.GetModelDescriptor(item);
                                        var childTypeDefinition = child.TypeDefinitionId.ToNodeId(Server.NamespaceUris);
                                        var itemNode = CreateInstanceNodeForModel(item, child, nodeId, childTypeDefinition, createInstanceSettings);
                                        var childComposite = new CompositeDisposable();
                                        BindModel(child, itemNode.NodeId, notifierId, createInstanceSettings, childComposite, context);
                                        disposableMap.Set(item, childComposite);
                                        nodeIdMap[item] = itemNode.NodeId;
                                    }

                                    if (notify && hasNodeVersion)
                                    {
                                        // The version goes up once per event, not once per item.
                                        // For example, adding three items in one event moves it
                                        // from 2 to 3.
                                        NotifyModelChange(nodeVersionHandle, ++version, ModelChangeStructureVerbMask.NodeAdded);
                                    }
                                }

                                break;
                            case NotifyCollectionChangedAction.Remove:
                                if (remove)
                                {
                                    foreach (var item in args.OldItems)
                                    {
                                        // Removed items are dropped from both maps. Items that
                                        // were never mapped are ignored.
                                        disposableMap.Remove(item);
                                        nodeIdMap.Remove(item);
                                    }

                                    if (notify && hasNodeVersion)
                                    {
                                        NotifyModelChange(nodeVersionHandle, ++version, ModelChangeStructureVerbMask.NodeDeleted);
                                    }
                                }

                                break;
                            // Reset raises the collection-changed notification without changing
                            // the item maps. Actions other than Add, Remove and Reset are ignored.
                            case NotifyCollectionChangedAction.Reset:
                                NotifyCollectionChanged();
                                break;
                        }
                    }
                    finally
                    {
                        System.Threading.Monitor.Exit(m_lock);
                    }
                });
            disposables.Add(disposable);
        }

        /// <summary>
        /// Creates the node version if needed.
        /// </summary>
        /// <param name="objectDescriptor">The object descriptor.</param>
        /// <param name="nodeId">The node identifier.</param>
        private void CreateNodeVersionIfNeeded(IObjectModelDescriptor objectDescriptor, NodeId nodeId)
        {
            // Used for plain object descriptors. An existing NodeVersion is reused, but its value
            // is still reset to "0".
            var createNodeVersion = objectDescriptor.CreateNodeVersion;
            if (createNodeVersion)
            {
                var nodeVersionNode = FindInMemoryNode(nodeId, ReferenceTypeIds.HasChild, false, new QualifiedName("NodeVersion"));
                if (nodeVersionNode == null)
                {
                    nodeVersionNode = CreateNodeVersion(nodeId);
                }

                if (nodeVersionNode is VariableNode version)
                {
                    version.Value = new Variant("0");
                }
            }
        }

        /// <summary>
        /// Binds the object descriptor.
        /// </summary>
        /// <param name="objectDescriptor">The object descriptor.</param>
        /// <param name="nodeId">The node identifier.</param>
        /// <param name="notifierId">The notifier identifier.</param>
        /// <param name="createInstanceSettings">The create instance settings.</param>
        /// <param name="disposables">The disposables.</param>
        /// <param name="context">The context.</param>
        private void BindObjectDescriptor(
            IObjectModelDescriptor objectDescriptor,
            NodeId nodeId,
            NodeId notifierId,
            Func<object, CreateInstanceSettings> createInstanceSettings,
            CompositeDisposable disposables,
            SynchronizationContext context)
        {
            // Child descriptors are bound into the same composite as the object, so they share its
            // lifetime.
            foreach (var descriptor in objectDescriptor.ModelDescriptors)
            {
                BindModel(descriptor, nodeId, notifierId, createInstanceSettings, disposables, context);
            }

            // Activation runs only after all child descriptors are bound. A null result adds
            // nothing to the teardown.
            var disposable = objectDescriptor.Activate(Server.DefaultRequestContext);
            if (disposable != null)
            {
                disposables.Add(disposable);
            }
        }

        /// <summary>
        /// Binds the optional object descriptor.
        /// </summary>
        /// <param name="optObjectDescriptor">The optional object descriptor.</param>
        /// <param name="nodeId">The node identifier.</param>
        /// <param name="notifierId">The notifier identifier.</param>
        /// <param name="createInstanceSettings">The create instance settings.</param>
        /// <param name="disposables">The disposables.</param>
        /// <param name="context">The context.</param>
        private void BindOptionalObjectDescriptor(
            IOptionalObjectModelDescriptor optObjectDescriptor,
            NodeId nodeId,
            NodeId notifierId,
            Func<object, CreateInstanceSettings> createInstanceSettings,
            CompositeDisposable disposables,
            SynchronizationContext context)
        {
            // The created descriptor is dispatched through BindModel again on the same node, so it
            // can be any descriptor kind the switch handles.
            var descriptor = optObjectDescriptor.Create();
            BindModel(descriptor, nodeId, notifierId, createInstanceSettings, disposables, context);
        }

        /// <summary>
        /// Binds the event descriptor.
        /// </summary>
        /// <param name="eventDescriptor">The event descriptor.</param>
        /// <param name="notifierId">The notifier identifier.</param>
        /// <param name="disposables">The disposables.</param>
        private void BindEventDescriptor(IEventModelDescriptor eventDescriptor, NodeId notifierId, CompositeDisposable disposables)
        {
            // Each raised model event is turned into a generic event for the notifier and reported
            // at that notifier. The subscription ends when the composite is disposed.
            var disposable = eventDescriptor.SubscribeEventRaised(e =>
            {
                var genericEvent = CreateEvent(e, notifierId);
                Server.ReportEvent(notifierId, genericEvent);
            });
            disposables.Add(disposable);
        }

        /// <summary>
        /// Binds the condition descriptor.
        /// </summary>
        /// <param name="conditionDescriptor">The condition descriptor.</param>
        /// <param name="nodeId">The node identifier.</param>
        /// <param name="disposables">The disposables.</param>
        /// <param name="context">The context.</param>
        private void BindConditionDescriptor(IConditionModelDescriptor conditionDescriptor, NodeId nodeId, CompositeDisposable disposables, SynchronizationContext context)
        {
            var conditionModel = conditionDescriptor.Condition;
            // This node manager becomes the condition's method handler only when none is set, so a
            // handler the model supplies itself is kept.
            if (conditionModel is ConditionModel m)
            {
                if (m.ConditionMethods == null)
                {
                    m.ConditionMethods = this;
                }
            }

            if (conditionModel is AlarmConditionModel acm)
            {
                // The shelving state gets this manager as its method handler and the alarm model
                // as its UserData, but only when it has no handler yet.
                if (acm.ShelvingState != null && acm.ShelvingState.ShelvedStateMachineMethods == null)
                {
                    acm.ShelvingState.ShelvedStateMachineMethods = this;
                    acm.ShelvingState.UserData = acm;
                }
            }

            lock (m_lock)
            {
                // The condition map is created on first use under m_lock.
                if (m_conditions == null)
                {
                    m_conditions = new Dictionary<NodeId, SynchronizableCondition>();
                }

                // One entry per node id: binding another condition to the same node replaces the
                // earlier entry. The context is stored so work on the condition can be marshalled
                // back to the model's context.
                m_conditions[nodeId] = new SynchronizableCondition
                {
                    SyncObject = context,
                    Condition = conditionModel
                };
            }

            var disposable = new AnonymousDisposable(() =>
            {
                lock (m_lock)
                {
                    m_conditions.Remove(nodeId);
                }
            });
            disposables.Add(disposable);
        }

        /// <summary>
        /// Binds the reference descriptor.
        /// </summary>
        /// <param name="referenceDescriptor">The reference descriptor.</param>
        /// <param name="nodeId">The node identifier.</param>
        /// <param name="disposables">The disposables.</param>
        private void BindReferenceDescriptor(IReferenceModelDescriptor referenceDescriptor, NodeId nodeId, CompositeDisposable disposables)
        {
            // Only an existing NodeVersion variable is used here; none is created.
            var autoNodeVersion = referenceDescriptor.AutoNodeVersion;
            var nodeVersionNode = FindInMemoryNode(nodeId, ReferenceTypeIds.HasChild, false, new QualifiedName("NodeVersion"));
            var hasNodeVersion = nodeVersionNode is VariableNode;
            // The gate object and the targets array are shared by the initial call, the change
            // handler and the disposal action. The current targets are passed by reference so each
            // call updates the array the next call sees.
            object gate = new object();
            ExpandedNodeId[] targets = Array.Empty<ExpandedNodeId>();
            NodeAttributeHandle nodeVersionHandle = null;
            if (autoNodeVersion && hasNodeVersion)
            {
                GetNodeHandle(Server.DefaultRequestContext, nodeVersionNode.NodeId, Attributes.Value, out nodeVersionHandle);
            }
            // The initial targets are applied right away. The final argument is true for this call
            // and for the disposal call, and false for change notifications.
            UpdateReferences(referenceDescriptor, nodeId, hasNodeVersion, ref targets, ConvertToTargetNodeIds(referenceDescriptor.Targets, Server.NamespaceUris), gate, nodeVersionHandle, true);
            var disposable = referenceDescriptor.SubscribeTargetsChanged(t =>
            {
                UpdateReferences(referenceDescriptor, nodeId, hasNodeVersion, ref targets, ConvertToTargetNodeIds(t, Server.NamespaceUris), gate, nodeVersionHandle, false);
            });

            disposables.Add(disposable);

            // Disposal reconciles the references against an empty target set.
            disposable = new AnonymousDisposable(() => UpdateReferences(referenceDescriptor, nodeId, hasNodeVersion, ref targets, Array.Empty<ExpandedNodeId>(), gate, nodeVersionHandle, true));
            disposables.Add(disposable);
        }
    }
}
