using System;
using System.Collections.Generic;
using System.Threading;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	/// <summary>
	/// This is the base class for node managers that want to provide browsing 
	/// and access to nodes via the Attribute Service Set.
	/// </summary>
	public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
	{
		#region Public Methods
		/// <summary>
		/// Called when the server activates a session.
		/// </summary>
		/// <param name="session">The session.</param>
		public virtual void SessionActivated(Session session)
		{
			if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.SessionActivated()");
			
			try 
			{
				// create the sampling manager if needed.
				if (m_samplingManager == null)
				{
					m_samplingManager = new DataSamplingManager(m_server);
				}

				// notify the sampling manager about the new session.
				m_samplingManager.SessionActivated(session);
			}
			finally 
			{
				if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.SessionActivated()");
			}   
		}

		/// <summary>
		/// Called when a session is closed.
		/// </summary>
		/// <param name="session">The session.</param>
		public virtual void SessionClosed(Session session)
		{
			if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.SessionClosed()");
			
			try 
			{
				// create the sampling manager if needed.
				if (m_samplingManager == null)
				{
					m_samplingManager = new DataSamplingManager(m_server);
				}

				// notify the sampling manager about the closed session.
				m_samplingManager.SessionClosed(session);
			}
			finally 
			{
				if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.SessionClosed()");
			}
		}

		/// <summary>
		/// Gets the handle to browse from.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="view">The view.</param>
		/// <param name="nodeId">The node id.</param>
		/// <param name="handle">The handle.</param>
		/// <returns></returns>
		public virtual StatusCode GetBrowseHandle(
			RequestContext context,
			ViewHandle view,
			NodeId nodeId,
			out BrowseHandle handle)
		{
			// check arguments.
			if (context == null) throw new ArgumentNullException("context");

			// initialize out parameters.
			handle = null;

			// The view handle is not used, so the browse handle is the same in every view.
			if (IsNodeIdInvalid(nodeId))
			{
				// a null node id is treated as a bad node id.
				return StatusCodes.BadNodeIdInvalid;
			}

			// find the node.
			Node node = null;

			lock (m_lock)
			{
				// fetch the specified node.
				if (!m_nodes.TryGetValue(nodeId, out node))
				{
					// the node is not known.
					return StatusCodes.BadNodeIdUnknown;
				}
			}

			// create the handle.
			handle = new BrowseHandle(this, this, node.NodeId);
			// The node itself is kept as UserData so later calls can reach it without another
			// lookup under the lock.
			handle.Type = (uint)BrowseHandleType.ManagerNode;
			handle.UserData = node;
			handle.NodeData = node.UserData;

			return StatusCodes.Good;
		}

		/// <summary>
		/// Gets the view handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="view">The view.</param>
		/// <param name="handle">The handle.</param>
		/// <returns></returns>
		public StatusCode GetViewHandle(
			RequestContext context,
			ViewDescription view,
			out ViewHandle handle)
		{
			// initialize out parameters.
			handle = null;

			// Only the default view, given as null, is accepted, and the handle then stays null.
			// Any view description yields BadViewIdUnknown.
			if (view == null)
			{
				return StatusCodes.Good;
			}

			return StatusCodes.BadViewIdUnknown;

		} 

		/// <summary>
		/// Gets the handle for an attribute.
		/// </summary>
		/// <param name="context">The call context.</param>
		/// <param name="nodeId">The node to access.</param>
		/// <param name="attributeId">The attribute to access.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>TargetBad if the node or attribute is not supported.</returns>
		public virtual StatusCode GetNodeHandle(
			RequestContext context,
			NodeId nodeId,
			uint attributeId,
			out NodeAttributeHandle handle)
		{
			// initialize out parameters.
			handle = null;

			// check arguments.
			if (context == null) throw new ArgumentNullException("context");

			if (IsNodeIdInvalid(nodeId))
			{
				return StatusCodes.BadNodeIdInvalid;
			}

			// check if the node is known.
			lock (m_lock)
			{
				NodeAttributeConfiguration configuration = null;

				// A configured (node, attribute) pair takes precedence over the plain node entry.
				// The same node can therefore be handled differently per attribute.
				if (m_configuredNodes.TryGetValue(new NodeAttributeId(nodeId, attributeId), out configuration))
				{
					// create the handle.
					handle = new NodeAttributeHandle(this, this, this, nodeId, attributeId);
					handle.Type = configuration.HandleType;
					handle.UserData = configuration.HandleData;					
					// A configuration without a Node gives a handle with no NodeData and no
					// BrowseHandle.
					handle.NodeData = configuration.Node != null ? configuration.Node.UserData : null;

					if (configuration.Node != null)
					{
						handle.BrowseHandle = new BrowseHandle(this, this, nodeId);
						handle.BrowseHandle.Type = (uint)BrowseHandleType.ManagerNode;
						handle.BrowseHandle.UserData = configuration.Node;
						handle.BrowseHandle.NodeData = configuration.Node.UserData;
					}

					return StatusCodes.Good;
				}

				Node node = null;

				// For a plain node entry, attributeId is not checked here, and every attribute
				// shares the ManagerNode handle type.
				if (m_nodes.TryGetValue(nodeId, out node))
				{
					// create the handle.
					handle = new NodeAttributeHandle(this, this, this, nodeId, attributeId);
					handle.Type = (uint)BrowseHandleType.ManagerNode;
					handle.UserData = node;
					handle.NodeData = node.UserData;
					handle.BrowseHandle = new BrowseHandle(this, this, node.NodeId);
					handle.BrowseHandle.Type = (uint)BrowseHandleType.ManagerNode;
					handle.BrowseHandle.UserData = node;
					handle.BrowseHandle.NodeData = node.UserData;

					return StatusCodes.Good;
				}
			}

			// return error.
			return StatusCodes.BadNodeIdUnknown;
		}

		/// <summary>
		/// Gets the notifier handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="nodeId">The notifier id.</param>
		/// <param name="handle">The handle.</param>
		/// <returns></returns>
		public virtual StatusCode GetNotifierHandle(
			RequestContext context,
			NodeId nodeId,
			out NotifierHandle handle)
		{
			// initialize out parameters.
			handle = null;

			// check arguments.
			if (context == null) throw new ArgumentNullException("context");

			if (IsNodeIdInvalid(nodeId))
			{
				// a null node id is treated as a bad node id.
				return StatusCodes.BadNodeIdInvalid;
			}

			lock (m_lock)
			{
				// fetch the target node.
				Node node = null;

				if (m_nodes.TryGetValue(nodeId, out node))
				{
					// check node class.
					if (node.NodeClass != NodeClass.Object && node.NodeClass != NodeClass.View)
					{
						return StatusCodes.BadFilterNotAllowed;
					}

					// get bit mask controlling notifications.
					byte notifierMask = 0;

					if (node.NodeClass == NodeClass.Object)
					{
						notifierMask = ((ObjectNode)node).EventNotifier;
					}
					else if (node.NodeClass == NodeClass.View)
					{
						notifierMask = ((ViewNode)node).EventNotifier;
					}

					// check subscribe flag.
					if ((notifierMask & EventNotifiers.SubscribeToEvents) == 0)
					{
						return StatusCodes.BadFilterNotAllowed;
					}

					handle = new NotifierHandle(this, this, this, nodeId);
					handle.Type = (uint)BrowseHandleType.ManagerNode;
					handle.UserData = node;
					handle.NodeData = node.UserData;
				}
				else
				{
					return StatusCodes.BadNodeIdUnknown;
				}
			}

			// return success.
			return StatusCodes.Good;
		}

		/// <summary>
		/// Gets the handle for a method to call.
		/// </summary>
		/// <param name="context">The call context.</param>
		/// <param name="objectId">The object owning the method.</param>
		/// <param name="methodId">THe method to get.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>TargetBad if the node or method is not supported.</returns>
		public virtual StatusCode GetMethodHandle(
			RequestContext context,
			NodeId objectId,
			NodeId methodId,
			out MethodHandle handle)
		{
			if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.GetMethodHandle(ObjectId={0}, MethodId={1})", objectId, methodId);

			// check arguments.
			if (context == null) throw new ArgumentNullException("context");

			// initialize out parameters.
			handle = null;
 
			try
			{
				// locals.
				Node node = null;
				NodeId typeDefinitionId = null;
				IList<ReferenceNode> references = null;
				Node methodNode = null;

				bool methodFound = false;

				if (IsNodeIdInvalid(objectId))
				{
					return StatusCodes.BadNodeIdInvalid;
				}

				// A bad method id is reported as BadMethodInvalid rather than as a node id error.
				if (IsNodeIdInvalid(methodId))
				{
					return StatusCodes.BadMethodInvalid;
				}

				lock (m_lock)
				{
					// fetch the target node.
					if (!m_nodes.TryGetValue(objectId, out node))
					{
						return StatusCodes.BadNodeIdUnknown;
					}

					// fetch components.
					if (!methodFound)
					{
						// These references are fetched under the lock but also read by the later
						// passes outside it. They are only assigned here, after the object was
						// found.
						references = node.FindReferences(ReferenceTypeIds.HasComponent, false, true, Server.TypeManager);
						
						// find method.
						foreach (ReferenceNode reference in references)
						{
							if (reference.TargetId == (ExpandedNodeId)methodId)
							{
								// The component reference can match even when the method node is
								// not in m_nodes. In that case typeDefinitionId stays null.
								if (m_nodes.TryGetValue(methodId, out methodNode))
								{
									typeDefinitionId = ((MethodNode)methodNode).TypeDefinitionId;
								}
								methodFound = true;
								break;
							}
						}
					}
				}

				// Second pass: methodId may name a method declaration rather than the object's own
				// component. First remember it in typeDefinitionId so it ends up as
				// MethodDeclarationId. Then methodId is replaced by the object's component that
				// has the same BrowseName. For example, passing a declaration id with BrowseName
				// "Acknowledge" selects the object's own "Acknowledge" component.
				if (!methodFound)
				{
					// if not found see if the reference is explicit in the address space.
					typeDefinitionId = methodId;
					NodeMetadata nodeMetadata = Server.InternalClient.GetNodeMetadata(context, methodId, NodeMetadataMask.BrowseName, NodeClass.Method);

					if (nodeMetadata != null)
					{
						lock (m_lock)
						{
							// look for build in reference with same browse name.
							foreach (ReferenceNode reference in references)
							{
								// Absolute expanded ids cannot be cast to NodeId and cannot name a
								// node in m_nodes.
								if (reference.TargetId.IsAbsolute) continue;

								if (m_nodes.TryGetValue((NodeId)reference.TargetId, out methodNode) && methodNode.BrowseName == nodeMetadata.BrowseName)
								{
									methodFound = true;
									methodId = (NodeId)reference.TargetId;
									break;
								}
							}
						}
					}
				}

				// Third pass, for AlarmConditionType objects only: shelving methods are components
				// of the ShelvingState child, not of the condition. The lookup repeats with that
				// child as the object, and its result and handle are returned directly.
				if (!methodFound)
				{
					// only AlarmConditionTypes have a relationship between Methods and Fields.
					NodeMetadata nodeMetadata = Server.InternalClient.GetNodeMetadata(context, objectId, NodeMetadataMask.TypeDefinition, NodeClass.Object);

					if (nodeMetadata!= null && nodeMetadata.TypeDefinitionId != null && Server.TypeManager.IsTypeOf(nodeMetadata.TypeDefinitionId, ObjectTypeIds.AlarmConditionType))
					{
						NodeId shelvingStateId = null;

						lock (m_lock)
						{
							// look for hidden fields with the same type as shelving state reference.
							foreach (ReferenceNode reference in references)
							{
								Node field;
								if (reference.TargetId.IsAbsolute) continue;
								
								// Only the first component named ShelvingState is used.
								if (m_nodes.TryGetValue((NodeId)reference.TargetId, out field) && field.BrowseName == "ShelvingState")
								{
									shelvingStateId = field.NodeId;
									break;
								}
							}
						}

						// Without a ShelvingState component there is nothing further to search.
						if (shelvingStateId != null)
						{
							// execute a recursive call to check for shelving state method.
							return GetMethodHandle(context, shelvingStateId, methodId, out handle);
						}
					}
				}

				// ensure the method was found.
				if (!methodFound)
				{
					// All three passes failed, so neither the id nor the browse name matched, and
					// no shelving method applied.
					return StatusCodes.BadMethodInvalid;
				}

				// create the handle.
				handle = new MethodHandle(this, this, this, node.NodeId, methodId);
				handle.Type = (uint)BrowseHandleType.ManagerNode;
				// A null typeDefinitionId means the method was matched directly as a component. In
				// that case the method id serves as its own declaration id.
				handle.MethodDeclarationId = (!NodeId.IsNull(typeDefinitionId))?typeDefinitionId:methodId;
				handle.UserData = node;
				handle.NodeData = node.UserData;
				// A component method held by another node manager leaves methodNode null; the handle then carries only its id.
				handle.MethodData = (methodNode != null)?methodNode.UserData:null;
				handle.BrowseHandle = new BrowseHandle(this, this, methodId);
				handle.BrowseHandle.Type = (uint)BrowseHandleType.ManagerNode;
				handle.BrowseHandle.UserData = methodNode;
				handle.BrowseHandle.NodeData = (methodNode != null)?methodNode.UserData:null;

				// assign a dispatcher.
				bool foundDispatcher = false;
				SynchronizableMethodDispatcher dispatcher = null;
				// Dispatcher lookup order: a dispatcher registered for the method declaration wins
				// over one registered for the object node. Without either, the object's UserData
				// is tried, async before sync, then GetMethodDispatcher.
				if (m_methodDispatchers.TryGetValue(handle.MethodDeclarationId, out dispatcher))
				{
					foundDispatcher = true;
				}

				if (!foundDispatcher && m_methodDispatchers.TryGetValue(handle.NodeId, out dispatcher))
				{
					foundDispatcher = true;
				}

				if (foundDispatcher)
				{
					// A registered dispatcher may supply a sync dispatcher, an async one, or both.
					// Either may stay null on the handle, and the synchronization context is
					// copied in every case.
					handle.Dispatcher = (dispatcher.Dispatcher != null)?dispatcher.Dispatcher.GetMethodDispatcher(context, objectId, methodId):null;
					handle.SynchronizationContext = dispatcher.SynchronizationContext;
					handle.AsyncDispatcher = (dispatcher.AsyncDispatcher != null)?dispatcher.AsyncDispatcher.GetAsyncMethodDispatcher(context, objectId, methodId):null;
				}
				else
				{
					// assign user dispatchers if defined.
					IAsyncMethodDispatcher asyncDispatcher = node.UserData as IAsyncMethodDispatcher;

					if (asyncDispatcher != null)
					{
						// An async dispatcher on the node's UserData rules out a sync one from the
						// same object.
						handle.AsyncDispatcher = asyncDispatcher.GetAsyncMethodDispatcher(context, objectId, methodId);
					}
					else
					{
						IMethodDispatcher methodDispatcher = node.UserData as IMethodDispatcher;

						if (methodDispatcher != null)
						{
							handle.Dispatcher = methodDispatcher.GetMethodDispatcher(context, objectId, methodId);
						}
						else
						{
							// The fallback dispatcher is resolved from the completed handle, so
							// the handle fields are set before this call.
							handle.Dispatcher = GetMethodDispatcher(context, handle);
						}
					}
				}

				return StatusCodes.Good;
			}
			finally
			{
				if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.GetMethodHandle()");
			}
		}

		/// <summary>
		/// Gets the history data handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="variableId">The variable id.</param>
		/// <param name="handle">The handle.</param>
		/// <returns></returns>
		public virtual StatusCode GetHistoryDataHandle(
			RequestContext context,
			NodeId variableId,
			out HistoryDataHandle handle)
		{
			// initialize out parameters.
			handle = null;

			// check arguments.
			if (context == null) throw new ArgumentNullException("context");

			if (IsNodeIdInvalid(variableId))
			{
				// a null node id is treated as a bad node id.
				return StatusCodes.BadNodeIdInvalid;
			}

			// check if the node exists.
			Node node = null;
			
			lock (m_lock)
			{
				if (!m_nodes.TryGetValue(variableId, out node))
				{
					return StatusCodes.BadNodeIdUnknown;
				}
			}

			// check access rights.
			StatusCode error;

			// Node access rules are applied before the history flags are examined.
			if (CannotPassNodeAccessChecks(context, node, false, out error))
			{
			    return error;
			}

			// check bit mask value for the history read flag.
			byte historyFlags = Server.InternalClient.ReadAttribute<byte>(Server.DefaultRequestContext, variableId, Attributes.AccessLevel);

			IHistoryReadDataManager readDataManager = null;
			IHistoryUpdateDataManager updateDataManager = null;

			// Each history direction is enabled on its own. For example, with only HistoryRead
			// set, the handle has a read manager and a null update manager.
			if ((historyFlags & AccessLevels.HistoryRead) != 0)
			{
				readDataManager = this;
			}

			if ((historyFlags & AccessLevels.HistoryWrite) != 0)
			{
				updateDataManager = this;
			}

			// With neither bit set, the node has no history to offer.
			if (readDataManager == null && updateDataManager == null)
			{
				return StatusCodes.BadHistoryOperationUnsupported;
			}

			// return handle.
			handle = new HistoryDataHandle(readDataManager, updateDataManager, this, this, variableId);
			handle.Type = (uint)BrowseHandleType.ManagerNode;
			handle.UserData = node;
			handle.NodeData = node.UserData;

			return StatusCodes.Good;
		}

		/// <summary>
		/// Gets the history event handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="notifierId">The notifier id.</param>
		/// <param name="handle">The handle.</param>
		/// <returns></returns>
		public virtual StatusCode GetHistoryEventHandle(
			RequestContext context,
			NodeId notifierId,
			out HistoryEventHandle handle)
		{
			// initialize out parameters.
			handle = null;

			// check arguments.
			if (context == null) throw new ArgumentNullException("context");

			if (IsNodeIdInvalid(notifierId))
			{
				// a null node id is treated as a bad node id.
				return StatusCodes.BadNodeIdInvalid;
			}

			// check if the node exists.
			Node node = null;
			
			lock (m_lock)
			{
				if (!m_nodes.TryGetValue(notifierId, out node))
				{
					return StatusCodes.BadNodeIdUnknown;
				}
			}

			// check access rights.
			StatusCode error;

			// Node access rules are applied before the EventNotifier bits are read.
			if (CannotPassNodeAccessChecks(context, node, false, out error))
			{
			    return error;
			}

			// check bit mask value for the history flags.
			byte eventFlags = Server.InternalClient.ReadAttribute<byte>(context, notifierId, Attributes.EventNotifier);

			IHistoryReadEventManager readEventManager = null;
			IHistoryUpdateEventManager updateEventManager = null;

			// Same rule as for data history, but using the EventNotifier bits read with the
			// caller's context.
			if ((eventFlags & EventNotifiers.HistoryRead) != 0)
			{
				readEventManager = this;
			}

			if ((eventFlags & EventNotifiers.HistoryWrite) != 0)
			{
				updateEventManager = this;
			}

			if (readEventManager == null && updateEventManager == null)
			{
				return StatusCodes.BadHistoryOperationUnsupported;
			}

			// return handle.
			handle = new HistoryEventHandle(readEventManager, updateEventManager, this, this, notifierId);
			handle.Type = (uint)BrowseHandleType.ManagerNode;
			handle.UserData = node;
			handle.NodeData = node.UserData;

			return StatusCodes.Good;
		}

		/// <summary>
		/// Browses the specified node.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="nodeToBrowse">The node to browse.</param>
		/// <param name="continuationPoint">The continuation point.</param>
		/// <param name="releaseContinuationPoint">if set to <c>true</c> [release continuation point].</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <returns></returns>
		public virtual StatusCode BeginBrowse(
			RequestContext context,
			BrowseOperationHandle nodeToBrowse,
			ContinuationPoint continuationPoint,
			bool releaseContinuationPoint,
			BrowseCompletedEventHandler callback,
			object callbackData)
		{
			// check the delegate.
			if (!(callback is BrowseCompletedEventHandler)) throw new ArgumentNullException("callback");

			if (nodeToBrowse.BrowseHandle == null)
			{
				// all handles must be browse handles. This is a programming error.
				return StatusCodes.BadNodeIdInvalid;
			}

			// Releasing a continuation point only disposes it and reports Good with an empty
			// result, without browsing.
			if (releaseContinuationPoint)
			{
				continuationPoint.Dispose();

				((BrowseCompletedEventHandler)callback)(nodeToBrowse, callbackData, new BrowseResult(){StatusCode=StatusCodes.Good}, null, false); 
				return StatusCodes.Good;
			}

			// check the reference type id.
			if (!NodeId.IsNull(continuationPoint.Settings.ReferenceTypeId))
			{
				// A null reference type means all references. Otherwise it must be References or a
				// subtype of it.
				if (!Server.TypeManager.IsTypeOf(continuationPoint.Settings.ReferenceTypeId, ReferenceTypeIds.References))
				{
					return StatusCodes.BadReferenceTypeIdInvalid;
				}
			}

			// check user permissions.
			if (nodeToBrowse.BrowseHandle.UserAccessManager != null)
			{
				// Access is checked first through the handle's user access manager, if any. Node
				// access rules apply only when the handle carries a Node.
				if (!nodeToBrowse.BrowseHandle.UserAccessManager.HasAccess(context, nodeToBrowse.BrowseHandle))
				{
					return StatusCodes.BadUserAccessDenied;
				}
			}

			// check node access rights.
			Node source = nodeToBrowse.BrowseHandle.UserData as Node;

			if (source != null)
			{
				StatusCode error;

				if (CannotPassNodeAccessChecks(context, source, true, out error))
				{
				    return error;
				}
			}

			// browse the local references.
			ContinuationPoint revisedContinuationPoint = null;
			
			BrowseResult result = new BrowseResult();

			// A continuation point owned by another manager means this manager contributes only
			// its incoming cross references to that node.
			if (continuationPoint.NodeManager != this)
			{
				revisedContinuationPoint = BrowseCrossReference(context, continuationPoint, result.References);
			}
			else
			{
				revisedContinuationPoint = Browse(context, continuationPoint, result.References);
			}

			// The old point is disposed whenever it is replaced, by a new point or by null. It is
			// kept when Browse returns the same instance to resume from.
			if (revisedContinuationPoint != continuationPoint)
			{
				continuationPoint.Dispose();
			}

			if (revisedContinuationPoint != null)
			{
				// The client receives only the id bytes, and the point itself goes to the
				// callback.
				result.ContinuationPoint = revisedContinuationPoint.Id.ToByteArray();
			}

			((BrowseCompletedEventHandler)callback)(nodeToBrowse, callbackData, result, revisedContinuationPoint, false); 
			return StatusCodes.Good;
		}

		/// <summary>
		/// Translates the browse path.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="nodeToBrowse">The node to browse.</param>
		/// <param name="relativePath">The relative path.</param>
		/// <param name="index">The index.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <returns></returns>
		public virtual StatusCode BeginTranslate(
			RequestContext context,
			BrowseOperationHandle nodeToBrowse,
			RelativePath relativePath,
			uint index,
			TranslateCompletedEventHandler callback,
			object callbackData)
		{
			// check arguments.
			if (context == null) throw new ArgumentNullException("context");
			if (nodeToBrowse == null) throw new ArgumentNullException("nodeToBrowse");

			// check the callback.
			if (!(callback is TranslateCompletedEventHandler)) throw new ArgumentNullException("callback");

			// create the result.
			BrowsePathResult result = new BrowsePathResult();

			// check if the relative path is valid.
			if (relativePath == null || relativePath.Elements.Count <= index)
			{
				// Per-path errors travel in the result through the callback. The return value is
				// Good whenever the callback was invoked.
				result.StatusCode = StatusCodes.BadNoMatch;

				((TranslateCompletedEventHandler)callback)(nodeToBrowse, callbackData, result, false); 
				return StatusCodes.Good;
			}

			// translate the path.
			StatusCode error = Translate(context, nodeToBrowse.BrowseHandle, relativePath, index, result);

			if (error.IsBad())
			{
				result.StatusCode = error;
				((TranslateCompletedEventHandler)callback)(nodeToBrowse, callbackData, result, false); 
				return StatusCodes.Good;
			}

			// complete async translate operation.
			((TranslateCompletedEventHandler)callback)(nodeToBrowse, callbackData, result, false); 
			return StatusCodes.Good;
		}

		/// <summary>
		/// Adds the cross reference.
		/// </summary>
		/// <param name="sourceNodeId">The id of the node in the local namespace.</param>
		/// <param name="manager">The manager containing the target node.</param>
		public void AddCrossReference(NodeId sourceNodeId, INodeManager manager)
		{
			// A manager referencing itself would see its own nodes again as incoming references,
			// so the call is traced and ignored.
			if (manager == this)
			{
				TraceBase<TraceServerModuleInfo>.Warning("NodeManager ignoring cross reference to itself (most likely an unresolved reference in a NodeSet). SourceNodeId={0}", sourceNodeId);
				return;
			}
			m_crossReferences.AddCrossReference(sourceNodeId, manager);
		}

		/// <summary>
		/// Removes a previously registered cross reference.
		/// </summary>
		/// <param name="sourceNodeId">The id of the node in the local namespace.</param>
		/// <param name="manager">The manager that was previously added as cross reference.</param>
		public void RemoveCrossReference(NodeId sourceNodeId, INodeManager manager)
		{
			if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("=> BaseNodeManager.RemoveCrossReference()");
			
			try 
			{
				// Self references are never added, so there is nothing to remove for this manager.
				if (manager != this)
				{
					m_crossReferences.RemoveCrossReference(sourceNodeId, manager);
				}
			}
			finally 
			{
				if (TraceBase<TraceServerInternalModuleInfo>.IncludeProgramFlow) TraceBase<TraceServerInternalModuleInfo>.ProgramFlow("<= BaseNodeManager.RemoveCrossReference()");
			} 
		}
		#endregion

		#region Internal Methods
		/// <summary>
		/// Browses cross references.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="continuationPoint">The continuation point.</param>
		/// <param name="references">The references.</param>
		/// <returns></returns>
		private ContinuationPoint BrowseCrossReference(
			RequestContext context,
			ContinuationPoint continuationPoint,
			List<ReferenceDescription> references)
		{
			List<ReferenceNode> unprocessedReferences = null;

			// check if processing a partial reference.
			if (continuationPoint.UnprocessedReferences == null)
			{
				// Only references registered through AddCrossReference for this node id are
				// returned here.
				unprocessedReferences = m_crossReferences.GetIncomingReferences(continuationPoint.NodeToBrowse.NodeId);
			}
			else
			{
				unprocessedReferences = continuationPoint.UnprocessedReferences;
			}

			// nothing to do.
			if (unprocessedReferences == null)
			{
				return null;
			}

			// process the references.
			for (int ii = 0; ii < unprocessedReferences.Count; ii++)
			{
				ReferenceNode reference = unprocessedReferences[ii];

				// check if the reference should be included in the result set.
				if (!continuationPoint.IsReferenceSelected(context, reference.ReferenceTypeId, reference.IsInverse))
				{
					continue;
				}

				// create a continuation point and return the previously processed references.
				ContinuationPoint overflowPoint = continuationPoint.CheckMaxReferences<ContinuationPoint>(references);

				if (overflowPoint != null)
				{
					// remove references that have been processed.
					if (ii > 0)
					{
						// Entries before ii have been consumed, including those skipped by
						// IsReferenceSelected, so they are dropped. The entry at ii has not been
						// added yet and stays first in the stored list.
						unprocessedReferences.RemoveRange(0, ii);
					}

					// add unprocessed references to continuation point.
					overflowPoint.UnprocessedReferences = unprocessedReferences;

					return overflowPoint;
				}
			
				// get information for the target node.
				ReferenceDescription description = GetReferenceDescription(context, continuationPoint.Settings, continuationPoint.TargetName, reference);

				// A null description means the target was missing or its name did not match, and
				// the reference is skipped.
				if (description != null)
				{
					references.Add(description);
				}
			}

			// no unprocessed references.
			return null;
		}

		/// <summary>
		/// Gets the reference description used.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="settings">The settings.</param>
		/// <param name="targetName">Name of the target.</param>
		/// <param name="reference">The reference.</param>
		/// <returns></returns>
		private ReferenceDescription GetReferenceDescription(
			RequestContext context,
			BrowseDescription settings,
			QualifiedName targetName,
			ReferenceNode reference)
		{
			// create a reference description.
			ReferenceDescription description = new ReferenceDescription();
			
			// retrieve node metadata.
			NodeMetadata nodeMetadata = Server.InternalClient.GetNodeMetadata(context, (NodeId)reference.TargetId, (NodeMetadataMask)settings.ResultMask, (NodeClass)settings.NodeClassMask);

			if (nodeMetadata == null)
			{
				// should not happen, but continue.
				return null;
			}

			// check the browse name.
			if (!QualifiedName.IsNull(targetName) && targetName != nodeMetadata.BrowseName)
			{
				// browse name does not match.
				return null; 
			}

			// add cross reference to results.	
			description.NodeId = reference.TargetId;
			// TypeDefinition is taken from the metadata even when the result mask excluded it.
			description.BrowseName = nodeMetadata.BrowseName;
			description.DisplayName = nodeMetadata.DisplayName;
			description.NodeClass = nodeMetadata.NodeClass;
			// The NodeId cast is applied even when the metadata carries no type definition.
			description.TypeDefinition = (ExpandedNodeId)nodeMetadata.TypeDefinitionId;

			// check if the reference type should be returned.
			if ((settings.ResultMask & (uint)BrowseResultMask.ReferenceType) != 0)
				description.ReferenceTypeId = reference.ReferenceTypeId;

			// check if the target is a forward or backward reference.
			if ((settings.ResultMask & (uint)BrowseResultMask.IsForward) != 0)
				description.IsForward = !reference.IsInverse;

			// return the reference description.
			return description;
		}

		/// <summary>
		/// Invokes the browse to dependeding manager.
		/// </summary>
		/// <param name="request">The request.</param>
		/// <param name="error">The error.</param>
		private void DoBrowse(object request, StatusCode error)
		{
			// Exceptions are traced and not rethrown.
			try
			{
				BrowseAsyncData args = request as BrowseAsyncData;
				BrowseCompletedEventHandler callback = args.Callback as BrowseCompletedEventHandler;

				BrowseResult result = new BrowseResult();

				// An error from the dispatching step is reported through the callback with no
				// references and no continuation point.
				if (StatusCode.IsBad(error))
				{
					result.StatusCode = error;
					callback(args.NodeToBrowse, args.UserData, result, null, false); 
				}
				else
				{
					// The browse runs with the request context stored in the async data, not a new
					// one.
					ContinuationPoint revisedContinuationPoint = Browse(args.Context, args.ContinuationPoint, result.References);

					if (revisedContinuationPoint != null) 
					{
						result.ContinuationPoint = revisedContinuationPoint.Id.ToByteArray();
					}

					callback(args.NodeToBrowse, args.UserData, result, revisedContinuationPoint, false); 
				}
			}
			catch (Exception e)
			{
				TraceBase<TraceStackModuleInfo>.Error(e, "Unexpected error processing browse request.");
			}
		}

		/// <summary>
		/// Browses the specified node.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="continuationPoint">The continuation point.</param>
		/// <param name="results">The results.</param>
		/// <returns></returns>
		protected virtual ContinuationPoint Browse(
			RequestContext context,
			ContinuationPoint continuationPoint,
			List<ReferenceDescription> results)
		{
			// Stage 0 covers local references and stage 1 external ones. The stage is stored on
			// any returned continuation point, so a resumed browse starts at the unfinished stage
			// and does not repeat the stage that completed.
			int stage = continuationPoint.Stage;

			// browse the local references.
			if (stage == 0)
			{
				ContinuationPoint revisedContinuationPoint = BrowseInternal(context, continuationPoint, results);

				if (revisedContinuationPoint != null)
				{
					// The stage stays 0, so the next call continues with the remaining local
					// references.
					revisedContinuationPoint.Stage = stage;
					return revisedContinuationPoint;
				}

				// Falling through means stage 0 finished in this call, so stage 1 begins at once.
				stage++;
			}

			// browse the external references.
			if (stage == 1)
			{
				// BrowseExternal receives the original continuation point, whether or not stage 0
				// ran in this call.
				ContinuationPoint revisedContinuationPoint = BrowseExternal(context, continuationPoint, results);

				if (revisedContinuationPoint != null)
				{
					// The stage number is saved before returning so that the next call resumes
					// external browsing.
					revisedContinuationPoint.Stage = stage;
					return revisedContinuationPoint;
				}

				stage++;
			}

			return null;
		}

		/// <summary>
		/// Processes the references.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="continuationPoint">The continuation point.</param>
		/// <param name="references">The references.</param>
		/// <param name="results">The results.</param>
		/// <returns></returns>
		protected ContinuationPoint ProcessReferences(
			RequestContext context,
			ContinuationPoint continuationPoint,
			List<ReferenceNode> references,
			List<ReferenceDescription> results)
		{
			// process the unprocessed references.
			for (int ii = 0; ii < references.Count; ii++)
			{
				ReferenceDescription description = new ReferenceDescription();
				
				// Absolute targets skip the metadata lookup and the browse name filter. Their
				// description carries only NodeId, and ReferenceTypeId and IsForward when
				// requested.
				if (!references[ii].TargetId.IsAbsolute)
				{
					// retrieve node metadata.
					NodeMetadata nodeMetadata = Server.InternalClient.GetNodeMetadata(context, (NodeId)references[ii].TargetId, (NodeMetadataMask)continuationPoint.Settings.ResultMask, (NodeClass)continuationPoint.Settings.NodeClassMask);

					// A missing node or a name mismatch skips the reference before the limit
					// check, so it never counts toward the maximum.
					if (nodeMetadata == null)
					{
						// should not happen, but continue.
						continue; 
					}

					// check the browse name.
					if (!QualifiedName.IsNull(continuationPoint.TargetName) && continuationPoint.TargetName != nodeMetadata.BrowseName)
					{
						// browse name does not match.
						continue; 
					}

					// add references to results.	
					description.BrowseName = nodeMetadata.BrowseName;
					description.DisplayName = nodeMetadata.DisplayName;
					description.NodeClass = nodeMetadata.NodeClass;
					description.TypeDefinition = (ExpandedNodeId)nodeMetadata.TypeDefinitionId;
				}

				// create a continuation point and return the previously processed references.
				ContinuationPoint revisedContinuationPoint = continuationPoint.CheckMaxReferences<ContinuationPoint>(results);
				
				if (revisedContinuationPoint != null)
				{
					// remove references that have been processed.
					if (ii > 0)
					{
						// References before ii have been consumed, whether added or skipped. For
						// example, with 5 references and the limit hit at ii = 3, items 0 to 2 are
						// removed and the continuation point resumes at the former item 3.
						references.RemoveRange(0, ii);
					}

					// add unprocessed references to continuation point.
					revisedContinuationPoint.UnprocessedReferences = references;

					return revisedContinuationPoint;
				}

				// set common properties.
				description.NodeId = references[ii].TargetId;

				// check if the reference type should be returned.
				if ((continuationPoint.Settings.ResultMask & (uint)BrowseResultMask.ReferenceType) != 0)
					description.ReferenceTypeId = references[ii].ReferenceTypeId;

				// check if the target is a forward or backward reference.
				if ((continuationPoint.Settings.ResultMask & (uint)BrowseResultMask.IsForward) != 0)
					description.IsForward = !references[ii].IsInverse;

				// add references to results.
				results.Add(description);
			}

			// no unprocessed references.
			return null;
		}

		/// <summary>
		/// Browses the specified node.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="continuationPoint">The continuation point.</param>
		/// <param name="results">The results.</param>
		/// <returns></returns>
		private ContinuationPoint BrowseInternal(
			RequestContext context,
			ContinuationPoint continuationPoint,
			List<ReferenceDescription> results)
		{
			List<ReferenceNode> unprocessedReferences = null;

			// check if processing a partial reference.
			if (continuationPoint.UnprocessedReferences != null)
			{
				unprocessedReferences = continuationPoint.UnprocessedReferences;
			}
			else
			{
				// When the node to browse belongs to another manager, only the incoming cross
				// references registered here are returned. They are filtered once up front, so
				// resumed calls need no new filtering.
				if (this != continuationPoint.NodeToBrowse.NodeManager)
				{
					unprocessedReferences =new List<ReferenceNode>();

					List<ReferenceNode> crossReferences = m_crossReferences.GetIncomingReferences(continuationPoint.NodeToBrowse.NodeId);
					if (crossReferences != null)
					{
						foreach(ReferenceNode reference in crossReferences)
						{
							if (continuationPoint.IsReferenceSelected(context, reference.ReferenceTypeId, reference.IsInverse))
							{
								unprocessedReferences.Add(reference);
							}
						}
					}
				}
				else
				{
					unprocessedReferences = GetReferences(context, continuationPoint.NodeToBrowse, continuationPoint.Settings);
				}
			}

			// An empty list gives no results and no continuation point.
			return ProcessReferences(context, continuationPoint, unprocessedReferences, results);
		}
		#endregion
	}
}
