/*
 * Holds the base node manager's nested helper types, the code that browses across node managers,
 * and the code that resolves relative browse paths to node ids. Translate starts from a browse
 * handle and browses one path element at a time through Browse. It matches target browse names,
 * then recurses into the next element, either locally or through the server's internal client when
 * the target is in another namespace. BrowseExternal continues a browse into the node managers
 * listed as cross references and packs unfinished work into an InternalContinuationPoint, so a
 * later BrowseNext can resume it. ModelChangeHandler keeps a bound collection in step with the
 * address space by creating and deleting instance nodes and reporting a model change event, while
 * several small classes carry request state to a later completion step.
 */
namespace NormeTra.UaServer
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Linq;
	using System.Threading;
	using NormeTra.UaBase;
	using System.Collections.Specialized;
	using System.Runtime.CompilerServices;
	using System.Security.Cryptography;

	/// <summary>
	/// A base node manager implementation.
	/// </summary>
	public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
	{
		#region MappedNode
		/// <summary>
		/// Represents a model mapping on a node.
		/// </summary>
		protected class MappedNode
		{
			/// <summary>
			/// Gets or sets the lock.
			/// </summary>
			/// <value>The lock.</value>
			public object Lock { get; set; }
			/// <summary>
			/// Gets or sets the mapper.
			/// </summary>
			/// <value>The mapper.</value>
			public IModelMapper Mapper { get; set; }
			/// <summary>
			/// Gets or sets the mapping.
			/// </summary>
			/// <value>The mapping.</value>
			public ModelMapping Mapping { get; set; }
		}
		#endregion

		#region ModelWriteInterceptor
		/// <summary>
		/// Pairs the synchronization context to use with the attribute model descriptor whose
		/// writes it covers.
		/// </summary>
		private class ModelWriteInterceptor
		{
			public SynchronizationContext SynchronizationContext { get; set; }

			public IAttributeModelDescriptor Descriptor { get; set; }
		}
		#endregion

		#region SynchronizableCondition
		/// <summary>
		/// Pairs a condition with the object used to synchronize access to it.
		/// </summary>
		private class SynchronizableCondition
		{
			public object SyncObject { get; set; }

			public ICondition Condition { get; set; }
		}
		#endregion

		#region SynchronizableMethodDispatcher
		/// <summary>
		/// Holds a method dispatcher together with the synchronization context for its calls; each
		/// constructor sets only one of Dispatcher and AsyncDispatcher, so the other stays null and
		/// tells callers which kind they hold.
		/// </summary>
		private class SynchronizableMethodDispatcher
		{
			public SynchronizableMethodDispatcher(IMethodDispatcher dispatcher, SynchronizationContext synchronizationObject)
			{
				SynchronizationContext = synchronizationObject;
				Dispatcher = dispatcher;
			}

			public SynchronizationContext SynchronizationContext { get; }

			public IMethodDispatcher Dispatcher { get; }

			public SynchronizableMethodDispatcher(IAsyncMethodDispatcher dispatcher, SynchronizationContext synchronizationObject)
			{
				SynchronizationContext = synchronizationObject;
				AsyncDispatcher = dispatcher;
			}

			public IAsyncMethodDispatcher AsyncDispatcher { get; }
		}
		#endregion

		#region RolePermissionTypeCollectionComparer

		/// <summary>
		/// Compares role permission collections element by element in order, so the same entries in
		/// a different order count as unequal.
		/// </summary>
		private class RolePermissionTypeCollectionComparer : IEqualityComparer<RolePermissionTypeCollection>
		{
			public bool Equals(RolePermissionTypeCollection x, RolePermissionTypeCollection y)
			{
				// Two null collections are equal; one null and one non-null are not.
				if (x == null && y == null)
				{
					return true;
				}

				if (x == null || y == null)
				{
					return false;
				}

				if (x.Count != y.Count)
				{
					return false;
				}

				// Each pair at the same position must satisfy IsEqual, and the first mismatch ends
				// the comparison.
				for (var ii = 0; ii < x.Count; ii++)
				{
					if (!x[ii].IsEqual(y[ii]))
					{
						return false;
					}
				}

				return true;
			}

			public int GetHashCode(RolePermissionTypeCollection obj)
			{
				return obj.GetHashCode();
			}
		}

		#endregion

		#region NotifierCallback

		/// <summary>
		/// A callback object passed to managed notifiers. 
		/// </summary>
		private class NotifierCallback : INotifierManagerCallback
		{
			/// <summary>
			/// The node manager that receives every callback; this wrapper only forwards and adds
			/// no logic of its own.
			/// </summary>
			private readonly BaseNodeManager m_nodeManager;

			public NotifierCallback(BaseNodeManager nodeManager)
			{
				m_nodeManager = nodeManager;
			}

			public void OnMonitoringStarted(NodeId notifierId, EventMonitoredItem monitoredItem)
			{
				m_nodeManager.OnMonitoringStarted(notifierId, monitoredItem);
			}

			public void OnMonitoringModified(NodeId notifierId, EventMonitoredItem monitoredItem)
			{
				m_nodeManager.OnMonitoringModified(notifierId, monitoredItem);
			}

			public void OnMonitoringStopped(NodeId notifierId, EventMonitoredItem monitoredItem)
			{
				m_nodeManager.OnMonitoringStopped(notifierId, monitoredItem);
			}

			/// <summary>
			/// A condition refresh is routed to ProcessConditionRefresh, which delivers its
			/// notifications through the given callback.
			/// </summary>
			public void OnConditionRefresh(NodeId notifierId, MonitoredItemHandle itemHandle, EventNotificationEventHandler callback)
			{
				m_nodeManager.ProcessConditionRefresh(notifierId, itemHandle, callback);
			}
		}

		#endregion
		#region DataMonitoredItem

		/// <summary>
		/// Used to track data change subscriptions.
		/// </summary>
		private class DataMonitoredItem
		{
			#region constructor

			/// <summary>
			/// Copies the index range, encoding, requested sampling interval and monitoring mode
			/// out of the create request; only SamplingInterval and MonitoringMode stay writable,
			/// so a later modify can update them.
			/// </summary>
			public DataMonitoredItem(MonitoredItemHandle itemHandle, MonitoredItemCreateRequest settings, DataChangeEventHandler callback)
			{
				ItemHandle = itemHandle;
				IndexRange = settings.ItemToMonitor.IndexRange;
				DataEncoding = settings.ItemToMonitor.DataEncoding;
				Callback = callback;
				SamplingInterval = settings.RequestedParameters.SamplingInterval;
				MonitoringMode = settings.MonitoringMode;
			}
			#endregion


			#region properties

			/// <summary>
			/// The item handle.
			/// </summary>
			public MonitoredItemHandle ItemHandle { get; private set; }

			/// <summary>
			/// The string index range.
			/// </summary>
			public string IndexRange { get; private set; }

			/// <summary>
			/// The data encoding.
			/// </summary>
			public QualifiedName DataEncoding { get; private set; }

			/// <summary>
			/// The callack.
			/// </summary>
			public DataChangeEventHandler Callback { get; private set; }

			/// <summary>
			/// The sampling interval.
			/// </summary>
			public double SamplingInterval { get; set; }


			/// <summary>
			/// The monitoring mode.
			/// </summary>
			public MonitoringMode MonitoringMode { get; set; }

			#endregion
		}
		#endregion
		#region CallMethodArguments

		/// <summary>
		/// Carries the transaction, method handle and input arguments of one method call, so the
		/// call can be handed off and run later.
		/// </summary>
		private class CallMethodArguments
		{
			public CallTransactionHandle Transaction { get; set; }

			public MethodOperationHandle Method { get; set; }

			public IList<Variant> InputArguments { get; set; }

			public bool DoNotBlockThread { get; set; }
		}

		#endregion
		#region BrowseAsyncData

		/// <summary>
		/// Captures a browse request with its continuation point and untyped completion callback,
		/// so the work can be finished from another call.
		/// </summary>
		private class BrowseAsyncData
		{
			public RequestContext Context { get; set; }

			public BrowseOperationHandle NodeToBrowse { get; set; }

			public ContinuationPoint ContinuationPoint { get; set; }

			public Delegate Callback { get; set; }

			public object UserData { get; set; }
		}

		#endregion
		#region TranslateAsyncData

		/// <summary>
		/// Captures a translate request: Index is the position in RelativePath to resolve next, and
		/// Callback is cast back to TranslateCompletedEventHandler in DoTranslate.
		/// </summary>
		private class TranslateAsyncData
		{
			public RequestContext Context { get; set; }

			public BrowseOperationHandle NodeToBrowse { get; set; }

			public RelativePath RelativePath { get; set; }

			public uint Index { get; set; }

			public Delegate Callback { get; set; }

			public object UserData { get; set; }
		}

		#endregion

		#region InternalContinuationPoint Class

		/// <summary>
		/// Used to track the state of a browse operation that spans multiple node managers.
		/// </summary>
		private class InternalContinuationPoint : ContinuationPoint
		{
			/// <summary>
			/// Gets or sets the node managers that the browse is still waiting to invoke.
			/// </summary>
			/// <value>The node managers.</value>
			public List<INodeManager> ReferencedNodeManagers { get; set; }

			/// <summary>
			/// Gets or sets the external continuation point.
			/// </summary>
			/// <value>The external continuation point.</value>
			public ContinuationPoint ExternalContinuationPoint { get; set; }
		}
		#endregion

		#region Private Methods

		/// <summary>
		/// Appends references from the other node managers that the browsed node refers to, after
		/// the local references already in results. It returns null once all of them are done.
		/// Otherwise it returns an InternalContinuationPoint holding the node managers not yet
		/// finished and, if one stopped mid-page, that manager's own continuation point, so
		/// BrowseNext can resume at the same place.
		/// </summary>
		private InternalContinuationPoint BrowseExternal(RequestContext context, ContinuationPoint continuationPoint, List<ReferenceDescription> results)
		{
			// The count on entry lets the loop detect that earlier node managers added references
			// and check the per-node limit.
			var originalCount = results.Count;
			var handle = continuationPoint.NodeToBrowse;

			// if net continuation point then BrowseNext was called instead of Browse.
			List<INodeManager> nodeManagers = null;
			var externalContinuationPoint = continuationPoint;

			// An InternalContinuationPoint here means this is a resumed browse rather than a first
			// call.
			var ncp = continuationPoint as InternalContinuationPoint;
			if (ncp != null)
			{
				// remaining node managers to browse.
				nodeManagers = ncp.ReferencedNodeManagers;

				// continuation point to the node manager that processed the last full page.
				if (ncp.ExternalContinuationPoint != null)
				{
					// Resumes the external browse that stopped mid-page on the previous call.
					var status = Server.InternalClient.BrowseNext(context, ncp.ExternalContinuationPoint, results, out externalContinuationPoint);

					// need to 'suspend' because there is another continuation point to process.
					if (status.IsGood() && externalContinuationPoint != null)
					{
						// The external node manager still has more, so a fresh point keeps the
						// same pending list and the new external point, and no other node manager
						// is contacted in this call.
						return new InternalContinuationPoint
						{
							Id = Guid.NewGuid(),
							NodeManager = this,
							NodeToBrowse = continuationPoint.NodeToBrowse,
							ViewToBrowse = continuationPoint.ViewToBrowse,
							Settings = continuationPoint.Settings,
							TargetName = continuationPoint.TargetName,
							MaxReferencesPerNode = continuationPoint.MaxReferencesPerNode,
							UnprocessedReferences = continuationPoint.UnprocessedReferences,
							ReferencedNodeManagers = nodeManagers,
							ExternalContinuationPoint = externalContinuationPoint
						};
					}

					// nothing more to do.
					if (nodeManagers.Count <= 1)
					{
						// The node manager just finished was the last one left, so the browse is
						// complete.
						return null;
					}

					// remove the node manager that bailed out.
					nodeManagers.RemoveAt(0);

					// Resets the marker so the loop below does not treat the consumed external
					// point as still pending.
					externalContinuationPoint = continuationPoint;
				}
			}

			// fetch references for next node managers.
			else
			{
				// On a first call the node manager list comes from the cross-reference table for
				// the browsed node.
				nodeManagers = m_crossReferences.GetOutgoingReferences(handle.NodeId);
			}

			// process references.
			if (nodeManagers != null)
			{
				for (var ii = 0; ii < nodeManagers.Count; ii++)
				{
					try
					{
						// check if cross referenced note exceeded max references.
						if (originalCount != results.Count)
						{
							// Checked before browsing node manager ii, so entries before ii are
							// finished and are dropped; with four entries stopped at ii = 2, the
							// returned point keeps the two formerly at positions 2 and 3.
							externalContinuationPoint = continuationPoint.CheckMaxReferences<InternalContinuationPoint>(results);

							if (externalContinuationPoint != null)
							{
								if (ii > 0)
								{
									nodeManagers.RemoveRange(0, ii);
								}

								ncp = externalContinuationPoint as InternalContinuationPoint;
								ncp.ReferencedNodeManagers = nodeManagers;
								return ncp;
							}
						}

						// Browses the current node manager with the original view, limits and
						// settings, appending to the same results list.
						var result = Server.InternalClient.Browse(
							context,
							continuationPoint.ViewToBrowse,
							continuationPoint.MaxReferencesPerNode,
							continuationPoint.Settings,
							nodeManagers[ii],
							results,
							out externalContinuationPoint
						).IsBad();

						// A bad status skips that node manager and moves on to the next one.
						if (result)
						{
							continue;
						}

						// need to 'suspend' because there is another external continuation point to process.
						if (externalContinuationPoint != null)
						{
							// Removing the earlier entries leaves the node manager that returned a
							// continuation point at position 0, where the resume path at the top
							// of this method removes it once it is finished.
							if (ii > 0)
							{
								nodeManagers.RemoveRange(0, ii);
							}

							return new InternalContinuationPoint
							{
								Id = Guid.NewGuid(),
								NodeManager = this,
								NodeToBrowse = externalContinuationPoint.NodeToBrowse,
								ViewToBrowse = externalContinuationPoint.ViewToBrowse,
								Settings = externalContinuationPoint.Settings,
								TargetName = externalContinuationPoint.TargetName,
								MaxReferencesPerNode = externalContinuationPoint.MaxReferencesPerNode,
								UnprocessedReferences = externalContinuationPoint.UnprocessedReferences,
								ReferencedNodeManagers = nodeManagers,
								ExternalContinuationPoint = externalContinuationPoint
							};
						}

						// Reset so the next iteration does not see a pending external point.
						externalContinuationPoint = continuationPoint;
					}
					catch (Exception e)
					{
						// An exception from one node manager is logged and the loop continues with
						// the next, so one failure does not end the browse.
						TraceBase<TraceStackModuleInfo>.Error(e, "Unexpected error fetching cross references.");
					}
				}
			}

			// all good.
			return null;
		}

		/// <summary>
		/// Returns the references for the handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="handle">The handle.</param>
		/// <param name="settings">The browse settings.</param>
		/// <returns>The references.</returns>
		private List<ReferenceNode> GetReferences(RequestContext context, BrowseHandle handle, BrowseDescription settings)
		{
			// Builds the list from the Node held in the handle's UserData, under m_lock; a handle
			// without a Node yields an empty list.
			var references = new List<ReferenceNode>();

			var node = handle.UserData as Node;

			if (node == null)
			{
				return references;
			}

			lock (m_lock)
			{
				// get direct references.
				if (settings.BrowseDirection == BrowseDirection.Forward ||
					settings.BrowseDirection == BrowseDirection.Both)
				{
					// Forward references of the requested type, including subtypes when the
					// settings ask for it, resolved against the request's type table.
					foreach (var reference in node.FindReferences(settings.ReferenceTypeId, false, settings.IncludeSubtypes, context.TypeTable))
					{
						references.Add(reference);
					}
				}

				// get inverse references.
				if (settings.BrowseDirection == BrowseDirection.Inverse ||
					settings.BrowseDirection == BrowseDirection.Both)
				{
					foreach (var reference in node.FindReferences(settings.ReferenceTypeId, true, settings.IncludeSubtypes, context.TypeTable))
					{
						references.Add(reference);
					}
				}

				// add references to type definitions.
				if (settings.BrowseDirection != BrowseDirection.Inverse)
				{
					// The type definition and modelling rule come from InstanceNode properties
					// rather than FindReferences, so they are added here when the direction
					// includes forward, each only if IsReferenceSelected accepts that reference
					// type.
					var instance = node as InstanceNode;

					if (instance != null)
					{
						if (NodeId.IsNull(instance.TypeDefinitionId) == false)
						{
							// methods do not return a type definition.
							if (instance.NodeClass != NodeClass.Method)
							{
								if (BrowseHandle.IsReferenceSelected(context, ReferenceTypeIds.HasTypeDefinition, false, settings))
								{
									references.Add(new ReferenceNode
									{
										ReferenceTypeId = ReferenceTypeIds.HasTypeDefinition,
										IsInverse = false,
										TargetId = instance.TypeDefinitionId
									});
								}
							}
						}

						if (NodeId.IsNull(instance.ModellingRuleId) == false)
						{
							if (BrowseHandle.IsReferenceSelected(context, ReferenceTypeIds.HasModellingRule, false, settings))
							{
								references.Add(new ReferenceNode
								{
									ReferenceTypeId = ReferenceTypeIds.HasModellingRule,
									IsInverse = false,
									TargetId = instance.ModellingRuleId
								});
							}
						}
					}
				}

				// add references to super types.
				if (settings.BrowseDirection != BrowseDirection.Forward)
				{
					// For type nodes the super type is exposed as an inverse HasSubtype reference,
					// added only when the direction includes inverse and the filter selects it.
					var type = node as TypeNode;

					if (type != null && NodeId.IsNull(type.SuperTypeId) == false)
					{
						if (BrowseHandle.IsReferenceSelected(context, ReferenceTypeIds.HasSubtype, true, settings))
						{
							references.Add(new ReferenceNode
							{
								ReferenceTypeId = ReferenceTypeIds.HasSubtype,
								IsInverse = true,
								TargetId = type.SuperTypeId
							});
						}
					}
				}
			}

			return references;
		}

		/// <summary>
		/// Finds the property with the browse name below the parent node.
		/// </summary>
		/// <param name="parentId">The parent node id.</param>
		/// <param name="browseName">The browse name of the property.</param>
		/// <returns>The property node id, or <c>null</c> if there is not exactly one match.</returns>
		private NodeId FindPropertyId(NodeId parentId, string browseName)
		{
			// Resolves a one-element HasProperty path from the parent using the server's default
			// request context; it yields null when the translate fails, the result status is bad,
			// or zero or several targets match.
			var result = new BrowsePathResult();

			var path = new RelativePath
			{
				Elements = new RelativePathElementCollection
				{
					new RelativePathElement
					{
						IsInverse = false,
						ReferenceTypeId = ReferenceTypeIds.HasProperty,
						TargetName = (QualifiedName)browseName
					}
				}
			};

			var error = Server.InternalClient.Translate(Server.DefaultRequestContext, parentId, path, 0, result);

			if (error.IsGood())
			{
				if (result.StatusCode.IsGood() && result.Targets.Count == 1)
				{
					return (NodeId)result.Targets[0].TargetId;
				}
			}

			return null;
		}

		#endregion

		#region Protected Members

		#region BuiltInBrowseStage

		/// <summary>
		/// Defines the stages of browse processing.
		/// </summary>
		protected static class BuiltInBrowseStage
		{
			/// <summary>
			/// Browsing internal Nodes. 
			/// </summary>
			public const int Internal = 0;

			/// <summary>
			/// Browseing and External Nodes.
			/// </summary>
			public const int External = 1;

			/// <summary>
			/// Browsing vendor defined Nodes.
			/// </summary>
			public const int VendorDefined = 2;
		}

		#endregion

		/// <summary>
		/// Completion step for an asynchronous translate: when the error passed in is bad, the
		/// callback receives a result carrying that status and false as its last argument, and
		/// exceptions are logged rather than thrown.
		/// </summary>
		private void DoTranslate(object request, StatusCode error)
		{
			try
			{
				var arguments = request as TranslateAsyncData;

				var callback = arguments.Callback as TranslateCompletedEventHandler;

				var result = new BrowsePathResult();

				if (StatusCode.IsBad(error))
				{
					result.StatusCode = error;
					callback(arguments.NodeToBrowse, arguments.UserData, result, false);
					return;
				}
			}
			catch (Exception e)
			{
				TraceBase<TraceStackModuleInfo>.Error(e, "Unexpected error processing translate request.");
			}
		}

		/// <summary>
		/// The function translates browse path to NodeIds.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="startingNodeId">The starting node id.</param>
		/// <param name="path">The path.</param>
		/// <param name="index">The index.</param>
		/// <param name="result">The result.</param>
		/// <returns>The status code.</returns>
		private StatusCode Translate(RequestContext context, NodeId startingNodeId, RelativePath path, uint index, BrowsePathResult result)
		{
			// must have a valid root.
			if (NodeId.IsNull(startingNodeId))
			{
				// A null start yields Good with no targets added, so the caller sees an empty
				// result rather than an error.
				return StatusCodes.Good;
			}

			BrowseHandle browseHandle = null;

			// do not translate nodes that are not managed.
			var error = GetBrowseHandle(context, null, startingNodeId, out browseHandle);

			// A node this manager cannot resolve also returns Good without targets, so it adds
			// nothing and raises no error.
			if (StatusCode.IsBad(error))
			{
				return StatusCodes.Good;
			}

			return Translate(context, browseHandle, path, index, result);
		}

		/// <summary>
		/// The method transaltes browse path to NodeIds.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="browseHandle">The browse handle.</param>
		/// <param name="path">The path.</param>
		/// <param name="index">The index.</param>
		/// <param name="result">The result.</param>
		/// <returns>The status code.</returns>
		private StatusCode Translate(RequestContext context, BrowseHandle browseHandle, RelativePath path, uint index, BrowsePathResult result)
		{
			// DoS analysis: Too many path segments may consume significant amount
			// of resources (read: memory / CPU). 
			const int maxPathElements = 30;
			// Paths longer than 30 elements are rejected before any browsing, which bounds the
			// recursion depth below, since it grows by one per element.
			if (path.Elements.Count > maxPathElements)
			{
				return StatusCodes.BadQueryTooComplex;
			}

			// The index selects the element resolved at this recursion level, and it then becomes
			// UInt32.MaxValue at the last element: with three elements, index 2 gives 3 - 1 <= 2
			// and becomes MaxValue, while index 0 or 1 stays unchanged.
			var element = path.Elements[(int)index];

			// determines the end of the recusion.
			index = (path.Elements.Count - 1 <= index) ? UInt32.MaxValue : index;

			if (browseHandle.UserAccessManager != null)
			{
				// Access checks are skipped for the server's own default context; for any other
				// context a denied handle stops the translation with BadUserAccessDenied.
				if (!context.IsDefaultServerContext && !browseHandle.UserAccessManager.HasAccess(context, browseHandle))
				{
					return StatusCodes.BadUserAccessDenied;
				}
			}

			// check if the starting node passed the node manager level node access checks.
			if (!context.IsDefaultServerContext)
			{
				var node = browseHandle.UserData as Node;

				// CannotPassNodeAccessChecks supplies the status to return when the starting node
				// fails the node-level checks.
				if (node != null && this.CannotPassNodeAccessChecks(context, node, true, out StatusCode error))
				{
					return error;
				}
			}

			// One browse is made per path element: the direction follows IsInverse, every node
			// class is accepted, and only browse names are requested, since matching below
			// compares nothing else.
			var settings = new BrowseDescription();
			settings.NodeId = browseHandle.NodeId;
			settings.ReferenceTypeId = element.ReferenceTypeId;
			settings.BrowseDirection = (element.IsInverse) ? BrowseDirection.Inverse : BrowseDirection.Forward;
			settings.IncludeSubtypes = element.IncludeSubtypes;
			settings.ResultMask = (uint)BrowseResultMask.BrowseName;
			settings.NodeClassMask = (uint)NodeClass.Unspecified;

			// This point drives the paging loop; Browse returns the same point, a new one, or null
			// when finished.
			var continuationPoint = new ContinuationPoint
			{
				NodeManager = browseHandle.NodeManager,
				NodeToBrowse = browseHandle,
				Settings = settings,
				TargetName = element.TargetName
			};

			var cachedNodes = new HashSet<NodeId>();

			do
			{
				// check for timeout.
				if (!context.IsDefaultServerContext && context.OperationDeadline < Utils.GetTickCount())
				{
					return StatusCodes.BadTimeout;
				}

				var results = new List<ReferenceDescription>();

				var nextContinuationPoint = Browse(context, continuationPoint, results);

				// A replaced point is disposed before switching, so only the current one stays
				// alive; the loop ends when Browse returns null.
				if (nextContinuationPoint != continuationPoint)
				{
					continuationPoint.Dispose();
					continuationPoint = nextContinuationPoint;
				}

				foreach (var reference in results)
				{
					// Only references whose browse name equals the element's target name count.
					if (reference.BrowseName != element.TargetName)
					{
						continue;
					}

					// the last element in the path just returns the node id.
					if (index == UInt32.MaxValue || reference.NodeId.IsAbsolute)
					{
						// Matches at the last element, and absolute ids that cannot be followed
						// here, become targets; a target already present only has
						// RemainingPathIndex raised, so one recorded with 1 and found again at
						// MaxValue becomes MaxValue.
						var found = false;

						// add to current targets.
						foreach (var target in result.Targets)
						{
							if (target.TargetId == reference.NodeId)
							{
								if (index > target.RemainingPathIndex)
								{
									target.RemainingPathIndex = index;
								}

								found = true;
								break;
							}
						}

						if (!found)
						{
							result.Targets.Add(new BrowsePathTarget { TargetId = reference.NodeId, RemainingPathIndex = index });
						}
					}
					else
					{
						// changes are there could be multiple references with the same node id if multiple browse names are equivalent. 
						// for example, the NamespacesUris property has both a HasModellingRule and a HasProperty reference type.
						var targetId = (NodeId)reference.NodeId;

						// Collecting into a set means a node reached through several references is
						// recursed into only once.
						if (!cachedNodes.Contains(targetId))
						{
							cachedNodes.Add(targetId);
						}
					}
				}
			}
			while (continuationPoint != null);

			// The next element is followed only after every page of the current node is read, and
			// the deadline is checked again for each target.
			foreach (var targetId in cachedNodes)
			{
				if (!context.IsDefaultServerContext && context.OperationDeadline < Utils.GetTickCount())
				{
					return StatusCodes.BadTimeout;
				}

				StatusCode error = StatusCodes.Good;

				try
				{
					// Targets whose namespace index is not in NamespaceIndexes go through the
					// server's internal client; others recurse here directly, both with index + 1.
					if (!NamespaceIndexes.Contains(targetId.NamespaceIndex))
					{
						error = m_server.InternalClient.Translate(context, targetId, path, index + 1, result);
					}
					else
					{
						error = Translate(context, targetId, path, index + 1, result);
					}

					// Only BadTimeout aborts the whole translation; other statuses from one branch
					// are ignored, so the remaining branches still run.
					if (error == StatusCodes.BadTimeout)
					{
						return error;
					}
				}
				catch (Exception e)
				{
					// A StatusException carrying BadTimeout is treated like a returned timeout;
					// any other exception is logged and the next target is tried.
					var exception = e as StatusException;

					if (exception != null && exception.StatusCode == StatusCodes.BadTimeout)
					{
						return StatusCodes.BadTimeout;
					}

					TraceBase<TraceServerInternalModuleInfo>.Error(e, "Unexpected error following browse path: " + element.TargetName);
				}
			}

			return StatusCodes.Good;
		}
		#endregion

		#region IModelManager Members

		#region ModelChangeHandler Class

		/// <summary>
		/// Holds the state for one collection bound to a node: nodeIdMap maps each collection item
		/// to the instance node created for it, disposableMap holds each item's bindings, and
		/// version is the last NodeVersion value written. OnCollectionChanged changes both maps
		/// under the nodeIdMap lock.
		/// </summary>
		private sealed class ModelChangeHandler
		{
			public Dictionary<object, NodeId> nodeIdMap;
			public ICollectionModelDescriptor collectionDescriptor;
			public BaseNodeManager nodeManager;
			public NodeId nodeId;
			public Func<object, CreateInstanceSettings> createInstanceSettings;
			public NodeId notifierId;
			public SynchronizationContext context;
			public DictionaryDisposable<object> disposableMap;
			public bool hasNodeVersion;
			public NodeAttributeHandle nodeVersionHandle;
			public ushort version;

			internal void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
			{
				// changes gathers one entry per node added or deleted, while changeMask collects
				// the verb bits reported for the collection node itself.
				var changes = new List<ModelChangeStructureDataType>();
				byte changeMask = 0;

				lock (nodeIdMap)
				{
					switch (e.Action)
					{
						case NotifyCollectionChangedAction.Add:
						{
							foreach (var item in e.NewItems)
							{
								// For each new item: create the instance node under nodeId with
								// the item's type definition, bind the model into it, store the
								// bindings, map the item to the node and record a NodeAdded
								// change.
								var modelDescriptor = collectionDescriptor.GetModelDescriptor(item);
								var typeDefinitionId = modelDescriptor.TypeDefinitionId.ToNodeId(nodeManager.Server.NamespaceUris);
								var result = nodeManager.CreateInstanceNodeForModel(item, modelDescriptor, nodeId, typeDefinitionId, createInstanceSettings);
								var instanceDisposables = new CompositeDisposable();
								nodeManager.BindModel(modelDescriptor, result.NodeId, notifierId, createInstanceSettings, instanceDisposables,
									context);
								disposableMap.Set(item, instanceDisposables);
								nodeIdMap[item] = result.NodeId;
								changes.Add(new ModelChangeStructureDataType
								{
									Verb = (byte)ModelChangeStructureVerbMask.NodeAdded,
									Affected = result.NodeId,
									AffectedType = result.TypeDefinitionId
								});
							}

							// The collection node gained references, which is reported once for
							// the whole batch.
							changeMask = (byte)ModelChangeStructureVerbMask.ReferenceAdded;
							break;
						}
						case NotifyCollectionChangedAction.Remove:
						{
							foreach (var item in e.OldItems)
							{
								// The item's bindings are dropped first; the node is deleted only
								// if the item was mapped.
								disposableMap.Remove(item);
								if (nodeIdMap.TryGetValue(item, out var nodeId))
								{
									// The type definition is read before DeleteNode runs, so the
									// change record can still carry it.
									var oldInstanceNode = nodeManager.FindInMemoryNode(nodeId) as InstanceNode;
									changes.Add(new ModelChangeStructureDataType
									{
										Verb = (byte)ModelChangeStructureVerbMask.NodeDeleted,
										Affected = nodeId,
										AffectedType = oldInstanceNode?.TypeDefinitionId
									});
									nodeManager.DeleteNode(nodeManager.Server.DefaultRequestContext, nodeId, true);
									_ = nodeIdMap.Remove(item);
								}

							}

							changeMask = (byte)ModelChangeStructureVerbMask.ReferenceDeleted;
							break;
						}
						case NotifyCollectionChangedAction.Reset:
						{
							// Reset drops every item known to disposableMap and deletes its node,
							// then rebuilds nodes from the collection's current Items.
							foreach (var item in disposableMap.Keys)
							{
								disposableMap.Remove(item);
								if (nodeIdMap.TryGetValue(item, out var nodeId))
								{
									var item1 = nodeManager.FindInMemoryNode(nodeId) as InstanceNode;
									changes.Add(new ModelChangeStructureDataType
									{
										Verb = (byte)ModelChangeStructureVerbMask.NodeDeleted,
										Affected = nodeId,
										AffectedType = item1?.TypeDefinitionId
									});
									nodeManager.DeleteNode(nodeManager.Server.DefaultRequestContext, nodeId, true);
									_ = nodeIdMap.Remove(item);
								}

								changeMask = (byte)ModelChangeStructureVerbMask.ReferenceDeleted;
							}

							// The rebuild repeats the Add steps; ReferenceAdded is OR-ed in, so a
							// reset that both deleted and added nodes reports both bits.
							foreach (var item in collectionDescriptor.Items)
							{
								var childModelDescriptor = collectionDescriptor.GetModelDescriptor(item);
								var typeDefinitionId = childModelDescriptor.TypeDefinitionId.ToNodeId(nodeManager.Server.NamespaceUris);
								var instanceNode = nodeManager.CreateInstanceNodeForModel(item, childModelDescriptor, nodeId, typeDefinitionId,
									createInstanceSettings);
								var instanceDisposables = new CompositeDisposable();
								nodeManager.BindModel(childModelDescriptor, instanceNode.NodeId, notifierId, createInstanceSettings, instanceDisposables,
									context);
								disposableMap.Set(item, instanceDisposables);
								nodeIdMap[item] = instanceNode.NodeId;
								changes.Add(new ModelChangeStructureDataType
								{
									Verb = (byte)ModelChangeStructureVerbMask.NodeAdded,
									Affected = instanceNode.NodeId,
									AffectedType = instanceNode.TypeDefinitionId
								});
								changeMask |= (byte)ModelChangeStructureVerbMask.ReferenceAdded;
							}

							break;
						}
						// Move produces no change; any other unlisted action, such as Replace,
						// throws NotSupportedException.
						case NotifyCollectionChangedAction.Move:
							break;
						default:
							throw new NotSupportedException($"The collection change action {e.Action} is not supported!");
					}
				}

				// The event is sent only when something changed and the collection node has a
				// NodeVersion; it is raised on the Server object and ends with one entry for the
				// collection node carrying the combined verb bits.
				if (changeMask != 0 && changes.Count > 0 && hasNodeVersion)
				{
					var evt = new GenericEvent(nodeManager.Server.FilterManager);
					evt.Initialize(null, ObjectTypeIds.GeneralModelChangeEventType, ObjectIds.Server, "Server", EventSeverity.Low,
						"The address space has changed.");
					changes.Add(new ModelChangeStructureDataType
					{
						Affected = nodeId,
						AffectedType = collectionDescriptor.TypeDefinitionId.ToNodeId(nodeManager.Server.NamespaceUris),
						Verb = changeMask
					});
					evt.Set("Changes", new Variant(changes.ToArray()));
					nodeManager.Server.ReportEvent(evt);

					// Increment NodeVersion, if present
					if (nodeVersionHandle != null)
					{
						// NodeVersion is written as the string of the incremented counter, so a
						// version of 4 becomes "5".
						var value = new DataValue { Value = (++version).ToString() };
						nodeManager.Write(nodeManager.Server.DefaultRequestContext, nodeVersionHandle, null, value);
					}
				}
				else if (changeMask != 0 && !hasNodeVersion && TraceBase<TraceServerModuleInfo>.IncludeInfo)
				{
					// Without a NodeVersion no event is sent, and the change is only traced at
					// info level.
					TraceBase<TraceServerModuleInfo>.Info($"The collection ({nodeId}) changed (verb: {changeMask}). Since there is no NodeVersion node, no ModelChangeEvent will be emitted.");
				}
			}
		}
		#endregion

		#endregion
	}
}
