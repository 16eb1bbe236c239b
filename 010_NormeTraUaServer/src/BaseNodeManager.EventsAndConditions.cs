/*
 * Serves node metadata, attribute copies and single-attribute reads and writes to callers that
 * hold a browse or attribute handle, and runs event monitoring in two phases. A caller opens a
 * transaction with BeginEventTransaction and hands each item to a Begin* method. Each item either
 * completes at once through the transaction's callback or is queued in the transaction for
 * FinishEventTransaction to handle in one batch. Registered monitored items, notifiers and
 * reported events go to m_notifiers; condition refresh replays retained conditions from
 * m_conditions, using m_lock for shared state. Condition and alarm methods are virtual defaults
 * that either change the model and report an event or return a refusal status.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using NormeTra.UaBase;
using TraceInternal = NormeTra.UaBase.TraceBase<NormeTra.UaServer.TraceServerInternalModuleInfo>;

#nullable disable

namespace NormeTra.UaServer;

public partial class BaseNodeManager : IDisposable, IObjectMappingManager, IUserAccessManager, IAdvancedNodeManager, IEventManagerEx, IEventManager, INotifierManagerCallback, IConditionMethods, IAlarmConditionMethods, IAcknowledgeableConditionMethods, IShelvedStateMachineMethods, IHistoryReadDataManager, IHistoryUpdateDataManager, IHistoryReadEventManager, IHistoryUpdateEventManager, IIOManager, IMethodManager, IModelManager, INodeAccessInfoFactory, INodeManagementManager, IDefinitionHelper, INodeManagerEx, INodeManager
{
	/// <summary>
	/// Creates the encoding object under a data type node through a HasEncoding reference, typed as
	/// DataTypeEncodingType, asking for encodingNodeId as its id and using encodingName as its
	/// browse name.
	/// </summary>
	private void AddEncodingNode(RequestContext context, NormeTra.UaBase.Node dataTypeNode, NodeId encodingNodeId, string encodingName)
	{
		CreateObjectSettings settings = new CreateObjectSettings
		{
			ParentNodeId = dataTypeNode.NodeId,
			ReferenceTypeId = ReferenceTypeIds.HasEncoding,
			RequestedNodeId = encodingNodeId,
			BrowseName = (QualifiedName)encodingName,
			TypeDefinitionId = ObjectTypeIds.DataTypeEncodingType
		};
		CreateObject(context, settings);
	}

	/// <summary>
	/// Advertises the four advanced operations implemented below; an override that adds flags must
	/// also provide the matching methods.
	/// </summary>
	public virtual AdvancedNodeManagerMethods SupportedMethods => AdvancedNodeManagerMethods.GetNodeMetadata | AdvancedNodeManagerMethods.GetNodeAttributes | AdvancedNodeManagerMethods.ReadAttribute | AdvancedNodeManagerMethods.WriteAttribute;

	public virtual NodeMetadata GetNodeMetadata(RequestContext context, BrowseHandle browseHandle, NodeMetadataMask fieldsToReturn, NodeClass nodeClassFilter)
	{
		if (context == null)
		{
			throw new ArgumentNullException("context");
		}
		if (browseHandle == null)
		{
			throw new ArgumentNullException("browseHandle");
		}
		// A handle owned by another node manager is not an error here: returning null lets the
		// caller try elsewhere.
		if (browseHandle.NodeManager != this)
		{
			return null;
		}
		NormeTra.UaBase.Node node = browseHandle.UserData as NormeTra.UaBase.Node;
		if (node == null)
		{
			return null;
		}
		// The default server context and administrators skip the per-handle user access check, but
		// administrators are still subject to the access restriction test below.
		bool is_authorized = context.IsDefaultServerContext || (context.UserIdentity != null && context.UserIdentity.IsAdministrator);
		if (browseHandle.UserAccessManager != null && !is_authorized && !browseHandle.UserAccessManager.HasAccess(context, browseHandle))
		{
			return null;
		}
		AccessRestrictionType restrictions;
		// Access restrictions only hide a node from browsing when the node carries
		// ApplyRestrictionsToBrowse and the context fails EvaluateAccessRestriction; the default
		// server context is never filtered.
		if (!context.IsDefaultServerContext && TryGetAccessRestriction(node, out restrictions) && (restrictions & AccessRestrictionType.ApplyRestrictionsToBrowse) != 0 && !EvaluateAccessRestriction(restrictions, context))
		{
			return null;
		}
		lock (m_lock)
		{
			// The filter is a bit mask and Unspecified means any class. For example, a filter of
			// Object|Variable with a Method node leaves no shared bit, so null is returned.
			if (nodeClassFilter != NodeClass.Unspecified && (nodeClassFilter & node.NodeClass) == NodeClass.Unspecified)
			{
				return null;
			}
			// NodeId, class, browse name and display name are always filled in; the mask only
			// decides whether the display name is translated and which optional fields are added.
			NodeMetadata metadata = new NodeMetadata
			{
				NodeId = node.NodeId,
				NodeClass = node.NodeClass,
				BrowseName = node.BrowseName,
				DisplayName = node.DisplayName
			};
			if ((fieldsToReturn & NodeMetadataMask.DisplayName) != 0)
			{
				// The translated name replaces the raw one, chosen by the caller's preferred
				// locales.
				metadata.DisplayName = Server.TranslationManager.Translate(context.PreferredLocales, metadata.DisplayName);
			}
			if ((fieldsToReturn & NodeMetadataMask.TypeDefinition) != 0)
			{
				InstanceNode instance = node as InstanceNode;
				// Method nodes are InstanceNodes too, but their type definition is left unset.
				if (instance != null && instance.NodeClass != NodeClass.Method)
				{
					metadata.TypeDefinitionId = instance.TypeDefinitionId;
				}
			}
			// Only variable nodes contribute data type, value rank and array dimensions; for other
			// classes these stay at their defaults even when requested.
			if ((fieldsToReturn & NodeMetadataMask.DataType) != 0 && node is VariableNode variable)
			{
				metadata.DataTypeId = variable.DataType;
				metadata.ValueRank = variable.ValueRank;
				metadata.ArrayDimensions = variable.ArrayDimensions;
			}
			return metadata;
		}
	}

	public virtual NormeTra.UaBase.Node GetNodeAttributes(RequestContext context, BrowseHandle browseHandle, NodeClass expectedNodeClass)
	{
		if (context == null)
		{
			throw new ArgumentNullException("context");
		}
		if (browseHandle == null)
		{
			throw new ArgumentNullException("browseHandle");
		}
		if (browseHandle.NodeManager != this)
		{
			return null;
		}
		NormeTra.UaBase.Node source = browseHandle.UserData as NormeTra.UaBase.Node;
		if (source == null)
		{
			return null;
		}
		lock (m_lock)
		{
			// Unlike GetNodeMetadata, the class here must match exactly and is not treated as a
			// mask; 0 accepts any class.
			if (expectedNodeClass != 0 && expectedNodeClass != source.NodeClass)
			{
				return null;
			}
			// Returns a copy without the value, taken under m_lock so the caller gets a consistent
			// snapshot it can hold after the lock is released.
			return CopyNode(source, copyValue: false);
		}
	}

	public virtual DataValue ReadAttribute(RequestContext context, NodeAttributeHandle nodeHandle)
	{
		// Reads through the general Read path with no index range and no data encoding, so the
		// whole attribute value is returned.
		return Read(context, nodeHandle, (string)null, (QualifiedName)null);
	}

	public virtual StatusCode? WriteAttribute(RequestContext context, NodeAttributeHandle nodeHandle, Variant valueToWrite)
	{
		// Only WrappedValue is set on the DataValue, so no status or timestamps from the caller
		// take part in the write.
		return Write(context, nodeHandle, null, new DataValue { WrappedValue = valueToWrite });
	}

	protected NormeTra.UaBase.Node CopyNode(NormeTra.UaBase.Node source, bool copyValue)
	{
		return source.Copy(copyValue);
	}

	/// <summary>
	/// Replays retained conditions first, then gives subclasses the OnConditionRefresh hook with
	/// the same arguments.
	/// </summary>
	private void ProcessConditionRefresh(NodeId notifierId, MonitoredItemHandle itemHandle, EventNotificationEventHandler callback)
	{
		CreateRefreshEvents(notifierId, itemHandle, callback);
		OnConditionRefresh(notifierId, itemHandle, callback);
	}

	public virtual StatusCode BeginEventTransaction(RequestContext context, uint totalItemCountHint, TransactionType transactionType, Delegate callback, object callbackData, out TransactionHandle handle)
	{
		if (TraceInternal.IncludeProgramFlow)
		{
			TraceInternal.ProgramFlow("=> BaseNodeManager.BeginEventTransaction()", new object[0]);
		}
		try
		{
			// The handle keeps the context, type, callback and callback data that the Begin* and
			// Finish* calls read back; creation cannot fail, so 0u (Good) is always returned.
			handle = new EventTransactionHandle(context, transactionType, callback, callbackData);
			return 0u;
		}
		finally
		{
			if (TraceInternal.IncludeProgramFlow)
			{
				TraceInternal.ProgramFlow("<= BaseNodeManager.BeginEventTransaction()", new object[0]);
			}
		}
	}

	public virtual void FinishEventTransaction(TransactionHandle transaction)
	{
		if (TraceInternal.IncludeProgramFlow)
		{
			TraceInternal.ProgramFlow("=> BaseNodeManager.FinishEventTransaction()", new object[0]);
		}
		try
		{
			// Dispatches on the type fixed when the transaction was begun; any other type does
			// nothing.
			switch (transaction.TransactionType)
			{
			case TransactionType.CreateMonitoredItems:
				FinishStartEventMonitoringTransaction(transaction);
				break;
			case TransactionType.ModifyMonitoredItems:
				FinishModifyEventMonitoringTransaction(transaction);
				break;
			case TransactionType.DeleteMonitoredItems:
				FinishStopEventMonitoringTransaction(transaction);
				break;
			case TransactionType.SetMonitoringMode:
				FinishSetEventMonitoringModeTransaction(transaction);
				break;
			}
		}
		finally
		{
			if (TraceInternal.IncludeProgramFlow)
			{
				TraceInternal.ProgramFlow("<= BaseNodeManager.FinishEventTransaction()", new object[0]);
			}
		}
	}

	public StatusCode BeginStartEventMonitoring(NotifierOperationHandle operationHandle, MonitoredItemCreateRequest settings, uint monitoredItemId, EventNotificationEventHandler callback)
	{
		if (TraceInternal.IncludeProgramFlow)
		{
			TraceInternal.ProgramFlow("=> BaseNodeManager.BeginStartEventMonitoring(NodeId={0})", operationHandle?.NodeId ?? NodeId.Null);
		}
		try
		{
			if (operationHandle == null)
			{
				throw new ArgumentNullException("nodeHandle");
			}
			if (settings == null)
			{
				throw new ArgumentNullException("settings");
			}
			if (operationHandle.EventManager != this)
			{
				throw new ArgumentException("NotifierOperationHandle passed to wrong IEventManager", "operationHandle");
			}
			EventTransactionHandle transaction;
			// The transaction must come from BeginEventTransaction and must not be marked Done.
			if ((transaction = operationHandle.Transaction as EventTransactionHandle) == null || transaction.Done)
			{
				throw new ArgumentException("Transaction for NotifierOperationHandle is not valid.", "operationHandle");
			}
			// Only attribute id 12 can be monitored for events; any other attribute is refused
			// with BadFilterNotAllowed before any monitoring starts.
			if (settings.ItemToMonitor.AttributeId != 12)
			{
				return StatusCodes.BadFilterNotAllowed;
			}
			if (!string.IsNullOrEmpty(settings.ItemToMonitor.IndexRange))
			{
				return StatusCodes.BadIndexRangeInvalid;
			}
			if (!QualifiedName.IsNull(settings.ItemToMonitor.DataEncoding))
			{
				return StatusCodes.BadDataEncodingInvalid;
			}
			// A non-null result means StartEventMonitoring finished the item now; null defers the
			// item to FinishStartEventMonitoringTransaction.
			EventMonitoringResult result = StartEventMonitoring(transaction.Context, operationHandle.NotifierHandle, monitoredItemId, settings, callback);
			if (result != null)
			{
				((StartEventMonitoringCompleteEventHandler)transaction.Callback)(operationHandle, transaction.CallbackData, new MonitoredItemHandle(operationHandle.NotifierHandle, monitoredItemId), result, complete_later: false);
			}
			else
			{
				// The four adds must stay in this order and happen once per item. The finish step
				// reads each list by type, so entry i of each list belongs to the same item.
				transaction.NotifierHandles.Add(operationHandle);
				transaction.Add(monitoredItemId);
				transaction.Add(settings);
				transaction.Add(callback);
			}
			return 0u;
		}
		finally
		{
			if (TraceInternal.IncludeProgramFlow)
			{
				TraceInternal.ProgramFlow("<= BaseNodeManager.BeginStartEventMonitoring()", new object[0]);
			}
		}
	}

	public StatusCode BeginModifyEventMonitoring(MonitoredItemOperationHandle operationHandle, MonitoredItemModifyRequest settings)
	{
		if (TraceInternal.IncludeProgramFlow)
		{
			TraceInternal.ProgramFlow("=> BaseNodeManager.BeginModifyEventMonitoring(NodeId={0})", operationHandle?.NodeId ?? NodeId.Null);
		}
		try
		{
			if (operationHandle == null)
			{
				throw new ArgumentNullException("itemHandle");
			}
			if (settings == null)
			{
				throw new ArgumentNullException("settings");
			}
			if (operationHandle.EventManager != this)
			{
				throw new ArgumentException("MonitoredItemOperationHandle passed to wrong EventManager", "itemHandle");
			}
			EventTransactionHandle transaction;
			if ((transaction = operationHandle.Transaction as EventTransactionHandle) == null || transaction.Done)
			{
				throw new ArgumentException("Transaction for NotifierOperationHandle is not valid.", "itemHandle");
			}
			// A non-null result completes the item through the transaction's callback now. Null
			// queues the handle and settings in matching order for the finish step.
			EventMonitoringResult result = ModifyEventMonitoring(transaction.Context, operationHandle, settings);
			if (result != null)
			{
				((ModifyEventMonitoringCompleteEventHandler)transaction.Callback)(operationHandle, transaction.CallbackData, result, complete_later: false);
			}
			else
			{
				transaction.ItemHandles.Add(operationHandle);
				transaction.Add(settings);
			}
			return 0u;
		}
		finally
		{
			if (TraceInternal.IncludeProgramFlow)
			{
				TraceInternal.ProgramFlow("<= BaseNodeManager.BeginModifyEventMonitoring()", new object[0]);
			}
		}
	}

	public StatusCode BeginStopEventMonitoring(MonitoredItemOperationHandle operationHandle)
	{
		if (TraceInternal.IncludeProgramFlow)
		{
			TraceInternal.ProgramFlow("=> BaseNodeManager.BeginStopEventMonitoring(NodeId={0})", operationHandle?.NodeId ?? NodeId.Null);
		}
		try
		{
			if (operationHandle == null)
			{
				throw new ArgumentNullException("itemHandle");
			}
			if (operationHandle.EventManager != this)
			{
				throw new ArgumentException("NodeAttributeOperationHandle passed to wrong IOManager", "itemHandle");
			}
			EventTransactionHandle transaction;
			if ((transaction = operationHandle.Transaction as EventTransactionHandle) == null || transaction.Done)
			{
				throw new ArgumentException("Transaction for MonitoredItemOperationHandle is not valid.", "itemHandle");
			}
			// A status in the result means the stop is already done and is reported now. No status
			// leaves only the handle queued for the finish step.
			StatusCode? result = StopEventMonitoring(transaction.Context, operationHandle);
			if (result.HasValue)
			{
				((StopMonitoringCompleteEventHandler)transaction.Callback)(operationHandle, transaction.CallbackData, result.Value, complete_later: false);
			}
			else
			{
				transaction.ItemHandles.Add(operationHandle);
			}
			return 0u;
		}
		finally
		{
			if (TraceInternal.IncludeProgramFlow)
			{
				TraceInternal.ProgramFlow("<= BaseNodeManager.BeginStopEventMonitoring()", new object[0]);
			}
		}
	}

	public StatusCode BeginSetEventMonitoringMode(MonitoredItemOperationHandle operationHandle, MonitoringMode monitoringMode, MonitoringParameters parameters)
	{
		if (TraceInternal.IncludeProgramFlow)
		{
			TraceInternal.ProgramFlow("=> BaseNodeManager.BeginSetEventMonitoringMode(NodeId={0})", operationHandle?.NodeId ?? NodeId.Null);
		}
		try
		{
			if (operationHandle == null)
			{
				throw new ArgumentNullException("itemHandle");
			}
			// Only values from Disabled through Reporting are accepted.
			if (monitoringMode < MonitoringMode.Disabled || monitoringMode > MonitoringMode.Reporting)
			{
				throw new ArgumentNullException("monitoringMode");
			}
			if (operationHandle.EventManager != this)
			{
				throw new ArgumentException("MonitoredItemOperationHandle passed to wrong IEventManager", "itemHandle");
			}
			EventTransactionHandle transaction;
			if ((transaction = operationHandle.Transaction as EventTransactionHandle) == null || transaction.Done)
			{
				throw new ArgumentException("Transaction for MonitoredItemOperationHandle is not valid.", "itemHandle");
			}
			// As with the other Begin* calls, a status completes the item at once. Otherwise the
			// handle, mode and parameters are queued together so they line up by index in the
			// finish step.
			StatusCode? result = SetEventMonitoringMode(transaction.Context, operationHandle, monitoringMode);
			if (result.HasValue)
			{
				((SetMonitoringModeCompleteEventHandler)transaction.Callback)(operationHandle, transaction.CallbackData, result.Value, complete_later: false);
			}
			else
			{
				transaction.ItemHandles.Add(operationHandle);
				transaction.Add(monitoringMode);
				transaction.Add(parameters);
			}
			return 0u;
		}
		finally
		{
			if (TraceInternal.IncludeProgramFlow)
			{
				TraceInternal.ProgramFlow("<= BaseNodeManager.BeginSetEventMonitoringMode()", new object[0]);
			}
		}
	}

	public virtual void EventMonitoringStarted(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, MonitoringParameters parameters, EventNotificationEventHandler callback)
	{
		// New event items are always registered in Reporting mode; the mode is not taken from the
		// request.
		m_notifiers.AddMonitoredItem(context, notifierId, itemHandle, MonitoringMode.Reporting, parameters, callback);
	}

	public virtual void EventMonitoringModified(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, MonitoringParameters parameters)
	{
		m_notifiers.ModifyMonitoredItem(context, notifierId, itemHandle, parameters);
	}

	public virtual void EventMonitoringStopped(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle)
	{
		m_notifiers.RemoveMonitoredItem(context, notifierId, itemHandle);
	}

	public virtual void ConditionRefresh(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, EventNotificationEventHandler callback)
	{
		// m_notifiers handles its own part of the refresh first; events for retained conditions on
		// this notifier are sent afterwards through the same callback.
		m_notifiers.ConditionRefresh(context, notifierId, itemHandle, callback);
		CreateRefreshEvents(notifierId, itemHandle, callback);
	}

	/// <summary>
	/// Sends one event per retained condition whose SourceNode equals notifierId. Matching
	/// conditions are split by their SyncObject: a SynchronizationContext groups them for posting,
	/// and any other object is used as a lock.
	/// </summary>
	private void CreateRefreshEvents(NodeId notifierId, MonitoredItemHandle itemHandle, EventNotificationEventHandler callback)
	{
		List<SynchronizableCondition> simple_conditions = null;
		Dictionary<SynchronizationContext, List<ICondition>> asynch_conditions = null;
		// Matching conditions are only collected while m_lock is held; events are created and
		// callbacks run after it is released.
		lock (m_lock)
		{
			if (m_conditions != null && m_conditions.Count > 0)
			{
				foreach (SynchronizableCondition item in m_conditions.Values)
				{
					if (item.Condition.Retain && notifierId == item.Condition.SourceNode)
					{
						// Conditions that share one SynchronizationContext go into the same list,
						// so each context gets a single Post. For example, three retained
						// conditions where two share context S and one has a plain lock object
						// give one Post to S and one direct callback.
						if (item.SyncObject is SynchronizationContext sync)
						{
							if (asynch_conditions == null)
							{
								asynch_conditions = new Dictionary<SynchronizationContext, List<ICondition>>();
							}
							if (!asynch_conditions.TryGetValue(sync, out var conditions))
							{
								conditions = new List<ICondition>();
								asynch_conditions[sync] = conditions;
							}
							conditions.Add(item.Condition);
						}
						else
						{
							if (simple_conditions == null)
							{
								simple_conditions = new List<SynchronizableCondition>();
							}
							simple_conditions.Add(item);
						}
					}
				}
			}
		}
		if (simple_conditions != null)
		{
			foreach (SynchronizableCondition item2 in simple_conditions)
			{
				GenericEvent e = null;
				// The condition's own SyncObject guards CreateEvent, so the event reflects one
				// consistent state of that condition.
				lock (item2.SyncObject)
				{
					e = item2.Condition.CreateEvent(Server.FilterManager, false);
				}
				// A condition that produces no event is skipped.
				if (e != null)
				{
					callback(Server.DefaultRequestContext, itemHandle, e, false);
				}
			}
		}
		if (asynch_conditions == null)
		{
			return;
		}
		{
			foreach (KeyValuePair<SynchronizationContext, List<ICondition>> entry in asynch_conditions)
			{
				SynchronizationContext sync2 = entry.Key;
				List<ICondition> conditions2 = entry.Value;
				// Post runs the delegate later on the context, so these events may be delivered
				// after this method has returned; the loop sends the events of one context in list
				// order.
				sync2.Post(delegate
				{
					foreach (ICondition item3 in conditions2)
					{
						GenericEvent e2 = item3.CreateEvent(Server.FilterManager, false);
						callback(Server.DefaultRequestContext, itemHandle, e2, false);
					}
				}, null);
			}
			return;
		}
	}

	/// <summary>
	/// Registration is delegated to m_notifiers, which is the object that receives ReportEvent
	/// calls for that notifier id.
	/// </summary>
	public void AddNotifier(NodeId notifierId, IEventManager manager)
	{
		m_notifiers.AddNotifier(notifierId, manager);
	}

	public void RemoveNotifier(NodeId notifierId, IEventManager manager)
	{
		m_notifiers.RemoveNotifier(notifierId, manager);
	}

	public virtual void ReportEvent(NodeId notifierId, GenericEvent e)
	{
		// Events are checked before they reach m_notifiers: an empty or missing EventId, or a Time
		// still at DateTime.MinValue, is refused with an exception.
		if (e.EventId == null || e.EventId.Length == 0)
		{
			throw new ArgumentNullException("e", "An event must have a unique identifier assigned before it can be reported.");
		}
		if (e.Time == DateTime.MinValue)
		{
			throw new ArgumentNullException("e", "An event must have a time assigned before it can be reported.");
		}
		m_notifiers.ReportEvent(notifierId, e);
	}

	/// <summary>
	/// The OnMonitoring* methods and OnConditionRefresh are empty hooks for subclasses.
	/// </summary>
	public virtual void OnMonitoringStarted(NodeId notifierId, EventMonitoredItem monitoredItem)
	{
	}

	public virtual void OnMonitoringModified(NodeId notifierId, EventMonitoredItem monitoredItem)
	{
	}

	public virtual void OnMonitoringStopped(NodeId notifierId, EventMonitoredItem monitoredItem)
	{
	}

	public virtual void OnConditionRefresh(NodeId notifierId, MonitoredItemHandle itemHandle, EventNotificationEventHandler callback)
	{
	}

	public virtual StatusCode Enable(RequestContext context, ConditionModel model)
	{
		// The model's state changes first, so the event created next carries the enabled state.
		// That event is reported through the server on the condition's source node.
		model.Enable();
		GenericEvent e = model.CreateEvent(context.Server.FilterManager, filter_message: true);
		context.Server.ReportEvent(model.SourceNode, e);
		return StatusCodes.Good;
	}

	public virtual StatusCode Disable(RequestContext context, ConditionModel model)
	{
		model.Disable();
		GenericEvent e = model.CreateEvent(context.Server.FilterManager, filter_message: true);
		context.Server.ReportEvent(model.SourceNode, e);
		return StatusCodes.Good;
	}

	public virtual StatusCode AddComment(RequestContext context, ConditionModel model, byte[] eventId, LocalizedText comment)
	{
		// Needs context.UserIdentity to be set, because its user name is recorded with the comment
		// before the update event is reported.
		model.AddComment(eventId, comment, context.UserIdentity.UserName);
		GenericEvent e = model.CreateEvent(context.Server.FilterManager, filter_message: true);
		context.Server.ReportEvent(model.SourceNode, e);
		return StatusCodes.Good;
	}

	public virtual StatusCode Acknowledge(RequestContext context, AcknowledgeableConditionModel model, byte[] eventId, LocalizedText comment)
	{
		// Acknowledge, Confirm and the alarm state methods below refuse with BadUserAccessDenied
		// unless a subclass overrides them.
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode Confirm(RequestContext context, AcknowledgeableConditionModel model, byte[] eventId, LocalizedText comment)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode PlaceInService(RequestContext context, AlarmConditionModel model)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode RemoveFromService(RequestContext context, AlarmConditionModel model)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode Reset(RequestContext context, AlarmConditionModel model)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode Silence(RequestContext context, AlarmConditionModel model)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode Suppress(RequestContext context, AlarmConditionModel model)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode Unsuppress(RequestContext context, AlarmConditionModel model)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode GetGroupMemberships(RequestContext context, AlarmConditionModel model, out NodeId[] Groups)
	{
		// The "2" variants and GetGroupMemberships return BadNotImplemented; Groups is set to null
		// only because an out parameter must be assigned.
		Groups = null;
		return StatusCodes.BadNotImplemented;
	}

	public virtual StatusCode PlaceInService2(RequestContext context, AlarmConditionModel model, LocalizedText Comment)
	{
		return StatusCodes.BadNotImplemented;
	}

	public virtual StatusCode RemoveFromService2(RequestContext context, AlarmConditionModel model, LocalizedText Comment)
	{
		return StatusCodes.BadNotImplemented;
	}

	public virtual StatusCode Reset2(RequestContext context, AlarmConditionModel model, LocalizedText Comment)
	{
		return StatusCodes.BadNotImplemented;
	}

	public virtual StatusCode Suppress2(RequestContext context, AlarmConditionModel model, LocalizedText Comment)
	{
		return StatusCodes.BadNotImplemented;
	}

	public virtual StatusCode Unsuppress2(RequestContext context, AlarmConditionModel model, LocalizedText Comment)
	{
		return StatusCodes.BadNotImplemented;
	}

	/// <summary>
	/// Shelving methods follow the same split: the plain forms refuse with BadUserAccessDenied and
	/// the forms with a comment return BadNotImplemented.
	/// </summary>
	public virtual StatusCode OneShotShelve(RequestContext context, ShelvedStateMachineModel model)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode TimedShelve(RequestContext context, ShelvedStateMachineModel model, double shelvingTime)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode Unshelve(RequestContext context, ShelvedStateMachineModel model)
	{
		return StatusCodes.BadUserAccessDenied;
	}

	public virtual StatusCode OneShotShelve2(RequestContext context, ShelvedStateMachineModel model, LocalizedText Comment)
	{
		return StatusCodes.BadNotImplemented;
	}

	public virtual StatusCode TimedShelve2(RequestContext context, ShelvedStateMachineModel model, double ShelvingTime, LocalizedText Comment)
	{
		return StatusCodes.BadNotImplemented;
	}

	public virtual StatusCode Unshelve2(RequestContext context, ShelvedStateMachineModel model, LocalizedText Comment)
	{
		return StatusCodes.BadNotImplemented;
	}

	protected virtual void FinishStartEventMonitoringTransaction(TransactionHandle transaction)
	{
		EventTransactionHandle handle = (EventTransactionHandle)transaction;
		// Batches all deferred create requests. Each list is pulled by element type, so they only
		// line up by index because BeginStartEventMonitoring added the entries in a fixed order.
		StartEventMonitoring(transaction.Context, transaction, handle.NotifierHandles, handle.GetList<uint>(), handle.GetList<MonitoredItemCreateRequest>(), handle.GetList<EventNotificationEventHandler>());
	}
}
