using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IIOManager Interface
	/// <summary>
	/// Manages attribute values of UA nodes.
	/// </summary>
	public interface IIOManager
	{
		#region Public Methods
		/// <summary>
		/// Allocates a new transaction.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="totalItemCountHint">The total item count hint.</param>
		/// <param name="maxAge">The max age to use for reads.</param>
		/// <param name="timestampsToReturn">The timestamps to return.</param>
		/// <param name="transactionType">Type of the transaction.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <param name="handle">The transaction handle.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginDataTransaction(
			RequestContext context,
			uint totalItemCountHint,
			double maxAge,
			TimestampsToReturn timestampsToReturn,
			TransactionType transactionType,
			Delegate callback,
			object callbackData,
			out TransactionHandle handle);

		/// <summary>
		/// Commits or discards the transaction.
		/// </summary>
		/// <param name="transaction">The transaction.</param>
		void FinishDataTransaction(TransactionHandle transaction);

		/// <summary>
		/// Reads an attribute value.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="settings">The read settings.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginRead(
			NodeAttributeOperationHandle operationHandle,
			ReadValueId settings);

		/// <summary>
		/// Writes an attribute value.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="settings">The write settings.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginWrite(
			NodeAttributeOperationHandle operationHandle,
			WriteValue settings);

		/// <summary>
		/// Starts monitoring an attribute for value changes.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="monitoredItemId">The monitored item id.</param>
		/// <param name="settings">The monitoring settings.</param>
		/// <param name="callback">The callback to use when item changes.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginStartDataMonitoring(
			NodeAttributeOperationHandle operationHandle,
			uint monitoredItemId,
			MonitoredItemCreateRequest settings,
			DataChangeEventHandler callback);

		/// <summary>
		/// Modifies a existing data monitoring item.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="settings">The monitoring settings.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginModifyDataMonitoring(
			MonitoredItemOperationHandle operationHandle,
			MonitoredItemModifyRequest settings);

		/// <summary>
		/// Stops monitoring an attribute.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginStopDataMonitoring(MonitoredItemOperationHandle operationHandle);

		/// <summary>
		/// Changes the monitoring mode.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="monitoringMode">The monitoring mode.</param>
		/// <param name="parameters">The monitoring parameters.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginSetDataMonitoringMode(
			MonitoredItemOperationHandle operationHandle,
			MonitoringMode monitoringMode,
			MonitoringParameters parameters);
		#endregion
	}
	#endregion

	#region INodeManager Interface
	/// <summary>
	/// Manages UA nodes.
	/// </summary>
	public interface INodeManager
	{
		#region Public Methods
		/// <summary>
		/// Starts up the node manager.
		/// </summary>
		void Startup();

		/// <summary>
		/// Shuts down the mode manager.
		/// </summary>
		void Shutdown();

		/// <summary>
		/// The session was opened.
		/// </summary>
		/// <param name="session">The session.</param>
		void SessionOpened(Session session);

		/// <summary>
		/// This session was activated.
		/// </summary>
		/// <param name="session">The session.</param>
		void SessionActivated(Session session);

		/// <summary>
		/// This session was closed.
		/// </summary>
		/// <param name="session">The session.</param>
		void SessionClosed(Session session);

		/// <summary>
		/// Gets a browse handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="view">The view.</param>
		/// <param name="nodeId">The node id.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>Any error.</returns>
		StatusCode GetBrowseHandle(RequestContext context, ViewHandle view, NodeId nodeId, out BrowseHandle handle);
		
		/// <summary>
		/// Gets a view handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="view">The view.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>Any error.</returns>
		StatusCode GetViewHandle(RequestContext context, ViewDescription view, out ViewHandle handle);
		
		/// <summary>
		/// Gets a node handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="nodeId">The node id.</param>
		/// <param name="attributeId">The attribute id.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>Any error.</returns>
		StatusCode GetNodeHandle(RequestContext context, NodeId nodeId, uint attributeId, out NodeAttributeHandle handle);
		
		/// <summary>
		/// Gets a notifier handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="nodeId">The node id.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>Any error.</returns>
		StatusCode GetNotifierHandle(RequestContext context, NodeId nodeId, out NotifierHandle handle);

		/// <summary>
		/// Gets a method handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="objectId">The object id.</param>
		/// <param name="methodId">The method id.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>Any error.</returns>
		StatusCode GetMethodHandle(RequestContext context, NodeId objectId, NodeId methodId, out MethodHandle handle);

		/// <summary>
		/// Gets a history data handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="variableId">The variable.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>Any error.</returns>
		StatusCode GetHistoryDataHandle(RequestContext context, NodeId variableId, out HistoryDataHandle handle);

		/// <summary>
		/// Gets a history event handle.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="notifierId">The notifier.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>Any error.</returns>
		StatusCode GetHistoryEventHandle(RequestContext context, NodeId notifierId, out HistoryEventHandle handle);

		/// <summary>
		/// Starts a browse operation.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="nodeToBrowse">The browse parameters.</param>
		/// <param name="continuationPoint">A continuation point if browse will be resumed later.</param>
		/// <param name="releaseContinuationPoint">if set to <c>true</c> release any supplied continuation point.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginBrowse(
			RequestContext context,
			BrowseOperationHandle nodeToBrowse,
			ContinuationPoint continuationPoint,
			bool releaseContinuationPoint,
			BrowseCompletedEventHandler callback,
			object callbackData);
		
		/// <summary>
		/// Starts a translate operation.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="nodeToBrowse">The parameters to browse.</param>
		/// <param name="relativePath">The relative path.</param>
		/// <param name="index">The index.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <returns>Any error</returns>
		StatusCode BeginTranslate(
			RequestContext context,
			BrowseOperationHandle nodeToBrowse,
			RelativePath relativePath,
			uint index,
			TranslateCompletedEventHandler callback,
			object callbackData);
		#endregion
	}
	#endregion

	#region INodeManagerEx Interface
	/// <summary>
	/// Manages UA nodes with additional methods.
	/// </summary>
	public interface INodeManagerEx : INodeManager
	{
		#region Public Methods
		/// <summary>
		/// Adds a cross reference between this manager and the target manager.
		/// </summary>
		/// <param name="sourceNodeId">The source node id.</param>
		/// <param name="manager">The target manager.</param>
		void AddCrossReference(NodeId sourceNodeId, INodeManager manager);
		
		/// <summary>
		/// Removes a cross reference between this manager and the target manager.
		/// </summary>
		/// <param name="sourceNodeId">The source node id.</param>
		/// <param name="manager">The target manager.</param>
		void RemoveCrossReference(NodeId sourceNodeId, INodeManager manager);
		#endregion
	}
	#endregion

	#region IMethodDispatcher Interface
	/// <summary>
	/// Gets a delegate for method objects.
	/// </summary>
	public interface IMethodDispatcher
	{
		#region Public Methods
		/// <summary>
		/// Gets the method dispatcher for a node.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="objectId">The object id.</param>
		/// <param name="methodId">The method id.</param>
		/// <returns>The method dispatcher.</returns>
		CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId);
		#endregion
	}
	#endregion

	#region IMethodManager Interface
	/// <summary>
	/// Invokes methods.
	/// </summary>
	public interface IMethodManager
	{
		#region Public Methods
		/// <summary>
		/// Prepares a method call.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="totalItemCountHint">The total item count hint.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <param name="handle">The handle.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginCallTransaction(
			RequestContext context,
			uint totalItemCountHint,
			CallCompleteEventHandler callback,
			object callbackData,
			out TransactionHandle handle);

		/// <summary>
		/// Commits or discards the transaction.
		/// </summary>
		/// <param name="transaction">The transaction.</param>
		void FinishCallTransaction(TransactionHandle transaction);

		/// <summary>
		/// Invokes a method.
		/// </summary>
		/// <param name="operationHandle">The opeation.</param>
		/// <param name="inputArguments">The input arguments.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginCall(MethodOperationHandle operationHandle, IList<Variant> inputArguments);
		#endregion
	}
	#endregion

	#region IModelManager Interface
	/// <summary>
	/// Manages mapping objects to UA nodes.
	/// </summary>
	public interface IModelManager
	{
		#region Public Methods
		/// <summary>
		/// Binds a model to a UA node.
		/// </summary>
		/// <param name="rootId">The root id of the UA node.</param>
		/// <param name="instance">The instance that implements the model.</param>
		/// <param name="createInstanceSettings">The settings to use when creating new sub-model instances.</param>
		/// <param name="context">The synchronization context.</param>
		/// <param name="parentNotifierId">The notifier that is the parent for the root node (nul if not specified).</param>
		/// <returns>A handle that must be disposed when unbinding from the node.</returns>
		IDisposable BindModel(NodeId rootId, object instance, Func<object,CreateInstanceSettings> createInstanceSettings, SynchronizationContext context, NodeId parentNotifierId = null);

		/// <summary>
		/// Binds a model to a UA node.
		/// </summary>
		/// <param name="rootId">The root id of the UA node.</param>
		/// <param name="instance">The instance that implements the model.</param>
		/// <param name="createInstanceSettings">The settings to use when creating new sub-model instances.</param>
		/// <param name="context">The synchronization context.</param>
		/// <param name="parentNotifierId">The notifier that is the parent for the root node (nul if not specified).</param>
		/// <returns>A handle that must be disposed when unbinding from the node.</returns>
		Task<IDisposable> BindModelAsync(NodeId rootId, object instance, Func<object, CreateInstanceSettings> createInstanceSettings, SynchronizationContext context, NodeId parentNotifierId = null);
		#endregion
	}
	#endregion

	#region IMethodsModelDescriptor Interface
	/// <summary>
	/// Descriptor for a model member that carries methods. Its dispatcher is looked up by object id
	/// and method id, so one descriptor can serve calls on several objects.
	/// </summary>
	internal interface IMethodsModelDescriptor : IModelDescriptor
	{
		#region Public Properties
		/// <summary>
		/// Resolves the handler for an object and method pair through
		/// IMethodDispatcher.GetMethodDispatcher, which receives the request context of each call.
		/// </summary>
		IMethodDispatcher MethodDispatcher { get; }
		#endregion
	}
	#endregion

	#region IModelDescriptor Interface
	/// <summary>
	/// Base contract shared by every model descriptor kind in this file. The object, method and
	/// optional descriptors all derive from it, so a collection of IModelDescriptor can hold any of
	/// them.
	/// </summary>
	internal interface IModelDescriptor
	{
		#region Public Properties
		/// <summary>
		/// Location of the member relative to the bound model root, given as a sequence of names.
		/// It is an array, so callers that keep the value should not modify its elements.
		/// </summary>
		AbsoluteName[] Path { get; }
		/// <summary>
		/// True when the described node acts as an event notifier. This relates to the
		/// parentNotifierId parameter accepted by IModelManager.BindModel.
		/// </summary>
		bool IsNotifier { get; }
		#endregion
	}
	#endregion

	#region IObjectModelDescriptor Interface
	/// <summary>
	/// Descriptor for an object in the model. It can contain child descriptors and can be activated
	/// for the duration of a request.
	/// </summary>
	internal interface IObjectModelDescriptor : IModelDescriptor
	{
		#region Public Methods
		/// <summary>
		/// Returns an IDisposable scope tied to the given request context. The caller owns the
		/// scope and must dispose it when the request's work on this object ends, including on
		/// failure, so a using block is the natural form.
		/// </summary>
		IDisposable Activate(RequestContext context);
		#endregion

		#region Public Properties
		/// <summary>
		/// Flag that pairs with CreateNodeVersion. These are independent booleans, so an
		/// implementation has to define what happens when both are set.
		/// </summary>
		bool AutoNodeVersion { get; }
		bool CreateNodeVersion { get; }
		/// <summary>
		/// Child descriptors of this object. Entries may be object, method or optional descriptors,
		/// since all derive from IModelDescriptor, so callers test for the specific interface
		/// before using it.
		/// </summary>
		IEnumerable<IModelDescriptor> ModelDescriptors { get; }
		/// <summary>
		/// Type definition for the object node. It is expanded, so it may refer to a node outside
		/// the local namespace table.
		/// </summary>
		ExpandedNodeId TypeDefinitionId { get; }
		#endregion
	}
	#endregion

	#region IOptionalObjectModelDescriptor Interface
	/// <summary>
	/// Descriptor for an object that is not created with its parent. It exists only after Create is
	/// called.
	/// </summary>
	internal interface IOptionalObjectModelDescriptor : IModelDescriptor
	{
		#region Public Methods
		/// <summary>
		/// Produces the descriptor for the optional member. The result is typed only as
		/// IModelDescriptor, so callers check which specific interface it implements before use.
		/// </summary>
		IModelDescriptor Create();
		#endregion
	}
	#endregion

	#region IObjectMappingManager Interface
	/// <summary>
	/// A manager that provides low level access to the model mapper.
	/// </summary>
	public interface IObjectMappingManager
	{
		#region Public Methods
		/// <summary>
		/// Links a C#/.NET object to the address space.
		/// </summary>
		/// <param name="rootId">The root id.</param>
		/// <param name="instance">The instance.</param>
		/// <param name="syncLock">The synchronization lock.</param>
		/// <param name="mapper">The model mapper.</param>
		/// <param name="minimumSamplingInterval">The minimum sampling interval.</param>
		/// <param name="useValuesFromAddressspace">By default the properties of the C#/.NET object are written to the address space. If set to true, the property values of the C#/.NET object are overwritten with values from the address space.</param>
		/// <returns></returns>
		ModelHandle LinkModelToNode(NodeId rootId, object instance, object syncLock, IModelMapper mapper, double minimumSamplingInterval, bool useValuesFromAddressspace = false);

		/// <summary>
		/// Unlinks a C#/.NET object from the address space.
		/// </summary>
		/// <param name="rootId">The root id.</param>
		/// <param name="handle">The handle.</param>
		void UnlinkModelFromNode(NodeId rootId, ModelHandle handle);
		#endregion
	}
	#endregion

	#region IHistoryDataSource Interface
	/// <summary>
	/// A interface to access the value and updates to a variable value.
	/// </summary>
	public interface IHistoryDataSource
	{
		#region Public Methods
		/// <summary>
		/// Returns an enumerator that can be used to access value and updates over a time period.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="timestamp">The starting timestamp value.</param>
		/// <returns>An enumerator.</returns>
		IHistoryDataEnumerator GetEnumerator(RequestContext context, DateTime timestamp);
		#endregion
	}
	#endregion

	#region IHistoryDataEnumerator Interface
	/// <summary>
	/// Provides sequential access to value and updates for a variable value.
	/// </summary>
	public interface IHistoryDataEnumerator
	{
		#region Public Methods
		/// <summary>
		/// Moves to the next value or update.
		/// </summary>
		/// <returns>False if no more values or updates are available</returns>
		bool MoveNext();

		/// <summary>
		/// Moves to the previous value or update.
		/// </summary>
		/// <returns>False if no more values or updates are available</returns>
		bool MoveBack();

		/// <summary>
		/// Chanes the current position to the value at the specified time.
		/// </summary>
		/// <param name="timestamp">The timestamp</param>
		void Reset(DateTime timestamp);

		/// <summary>
		/// Gets the current value.
		/// </summary>
		/// <returns>The current value.</returns>
		DataValue GetValue();
		
		/// <summary>
		/// Gets the current modification info.
		/// </summary>
		/// <returns>The current modification info.</returns>
		ModificationInfo GetModificationInfo();
		#endregion
	}
	#endregion

	#region IHistoryReadDataManager Interface
	/// <summary>
	/// Manages HistoryRead requests for data variables.
	/// </summary>
	public interface IHistoryReadDataManager
	{
		#region Public Methods
		/// <summary>
		/// Allocates a new transaction.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="totalItemCountHint">The total item count hint.</param>
		/// <param name="transactionType">Type of the transaction.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <param name="handle">The transaction handle.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryReadDataTransaction(
			RequestContext context,
			uint totalItemCountHint,
			TimestampsToReturn timestampsToReturn,
			TransactionType transactionType,
			HistoryReadDetails details,
			Delegate callback,
			object callbackData,
			out HistoryDataTransactionHandle handle);

		/// <summary>
		/// Commits or discards the transaction.
		/// </summary>
		/// <param name="transaction">The transaction.</param>
		void FinishHistoryReadDataTransaction(HistoryDataTransactionHandle transaction);

		/// <summary>
		/// Starts reading history data values.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="valueToRead">The value to read.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryReadRaw(HistoryDataOperationHandle operationHandle, HistoryReadValueId valueToRead);

		/// <summary>
		/// Starts reading history data summary values.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="valueToRead">The value to read.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryReadProcessed(HistoryDataOperationHandle operationHandle, HistoryReadValueId valueToRead);

		/// <summary>
		/// Starts reading history data values at specified times.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="valueToRead">The value to read.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryReadAtTime(HistoryDataOperationHandle operationHandle, HistoryReadValueId valueToRead);
		#endregion
	}
	#endregion

	#region IHistoryReadEventManager Interface
	/// <summary>
	/// Manages HistoryRead requests for event notifiers.
	/// </summary>
	public interface IHistoryReadEventManager
	{
		#region Public Methods
		/// <summary>
		/// Allocates a new transaction.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="totalItemCountHint">The total item count hint.</param>
		/// <param name="transactionType">Type of the transaction.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <param name="handle">The transaction handle.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryReadEventTransaction(
			RequestContext context,
			uint totalItemCountHint,
			TransactionType transactionType,
			ReadEventDetails details,
			Delegate callback,
			object callbackData,
			out HistoryEventTransactionHandle handle);

		/// <summary>
		/// Commits or discards the transaction.
		/// </summary>
		/// <param name="transaction">The transaction.</param>
		void FinishHistoryReadEventTransaction(HistoryEventTransactionHandle transaction);

		/// <summary>
		/// Starts reading history event values.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="notifierToRead">The notifier read.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryReadEvent(HistoryEventOperationHandle operationHandle, HistoryReadValueId notifierToRead);
		#endregion
	}
	#endregion

	#region IHistoryUpdateDataManager Interface
	/// <summary>
	/// Supports updating the history of data variables.
	/// </summary>
	public interface IHistoryUpdateDataManager 
	{
		#region Public Methods
		/// <summary>
		/// Allocates a new transaction.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="totalItemCountHint">The total item count hint.</param>
		/// <param name="transactionType">Type of the transaction.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <param name="handle">The transaction handle.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryUpdateDataTransaction(
			RequestContext context,
			uint totalItemCountHint,
			TransactionType transactionType,
			Delegate callback,
			object callbackData,
			out HistoryDataTransactionHandle handle);

		/// <summary>
		/// Commits or discards the transaction.
		/// </summary>
		/// <param name="transaction">The transaction.</param>
		void FinishHistoryUpdateDataTransaction(HistoryDataTransactionHandle transaction);
		
		/// <summary>
		/// Starts writing history data values.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="details">The details.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryUpdateData(HistoryDataOperationHandle operationHandle, UpdateDataDetails details);

		/// <summary>
		/// Starts writing history data structure values.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="details">The details.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryUpdateStructureData(HistoryDataOperationHandle operationHandle, UpdateStructureDataDetails details);

		/// <summary>
		/// Starts deleting a time range from the history.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="details">The details.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryDeleteRaw(HistoryDataOperationHandle operationHandle, DeleteRawModifiedDetails details);

		/// <summary>
		/// Starts deleting specified values from the history.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="details">The details.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryDeleteAtTime(HistoryDataOperationHandle operationHandle, DeleteAtTimeDetails details);
		#endregion
	}
	#endregion

	#region IHistoryUpdateEventManager Interface
	/// <summary>
	/// Supports updating the history of event notifiers.
	/// </summary>
	public interface IHistoryUpdateEventManager 
	{
		#region Public Methods
		/// <summary>
		/// Allocates a new transaction.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="totalItemCountHint">The total item count hint.</param>
		/// <param name="transactionType">Type of the transaction.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">The callback data.</param>
		/// <param name="handle">The transaction handle.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryUpdateEventTransaction(
			RequestContext context,
			uint totalItemCountHint,
			TransactionType transactionType,
			Delegate callback,
			object callbackData,
			out HistoryEventTransactionHandle handle);

		/// <summary>
		/// Commits or discards the transaction.
		/// </summary>
		/// <param name="transaction">The transaction.</param>
		void FinishHistoryUpdateEventTransaction(HistoryEventTransactionHandle transaction);
		
		/// <summary>
		/// Starts storing a history event.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="settings">The update settings.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryUpdateEvent(HistoryEventOperationHandle operationHandle, UpdateEventDetails settings);

		/// <summary>
		/// Starts deleting an event from the history.
		/// </summary>
		/// <param name="operationHandle">The operation handle.</param>
		/// <param name="settings">The delete settings.</param>
		/// <returns>Any error.</returns>
		StatusCode BeginHistoryDeleteEvent(HistoryEventOperationHandle operationHandle, DeleteEventDetails settings);
		#endregion
	}
	#endregion

	#region INotifyPropertyChangeRequested Interface
	/// <summary>
	/// Notifies when a client requests a property change.
	/// </summary>
	public interface INotifyPropertyChangeRequested
	{
		#region Events
		/// <summary>
		/// Raised when a client requests a change to a node property.
		/// </summary>
		event EventHandler<PropertyChangeRequestedEventArgs> PropertyChangeRequested;
		#endregion
	}
	#endregion

	#region INotifyStatusCodeInfo Interface
	/// <summary>
	/// Provides access to a status codes for each property.
	/// </summary>
	public interface INotifyStatusCodeInfo
	{
		#region Public Properties
		/// <summary>
		/// True if status codes are provided.
		/// </summary>
		bool HasStatusCodes { get; }
		#endregion

		#region Public Methods
		/// <summary>
		/// Gets the status code for the property.
		/// </summary>
		/// <param name="propertyName">Name of the property.</param>
		/// <returns></returns>
		StatusCode GetStatusCode(string propertyName);

		/// <summary>
		/// Raised when a status code changes.
		/// </summary>
		event EventHandler<StatusCodeChangedEventArgs> StatusCodeChanged;
		#endregion
	}
	#endregion

	#region INotifierManagerCallback Interface
	/// <summary>
	/// A interface implemented by objects that can handle events operations associated with an event source.
	/// </summary>
	public interface INotifierManagerCallback
	{
		#region Public Methods
		/// <summary>
		/// Called when monitoring for a notifier starts.
		/// </summary>
		/// <param name="notifierId">The notifier being monitored.</param>
		/// <param name="monitoredItem">The monitored item.</param>
		void OnMonitoringStarted(NodeId notifierId, EventMonitoredItem monitoredItem);

		/// <summary>
		/// Called when monitoring for a notifier is modified.
		/// </summary>
		/// <param name="notifierId">The notifier being monitored.</param>
		/// <param name="monitoredItem">The monitored item.</param>
		void OnMonitoringModified(NodeId notifierId, EventMonitoredItem monitoredItem);

		/// <summary>
		/// Called when monitoring for a notifier stops.
		/// </summary>
		/// <param name="notifierId">The notifier being monitored.</param>
		/// <param name="monitoredItem">The monitored item.</param>
		void OnMonitoringStopped(NodeId notifierId, EventMonitoredItem monitoredItem);

		/// <summary>
		/// Called when the client sends a condition refresh request.
		/// </summary>
		/// <param name="notifierId">The notifierId that a condition refresh request is being sent for.</param>
		/// <param name="itemHandle">The item handle.</param>
		/// <param name="callback">The callback that should be used to send events.</param>
		void OnConditionRefresh(NodeId notifierId, MonitoredItemHandle itemHandle, EventNotificationEventHandler callback);
		#endregion
	}
	#endregion

	#region INodeManagementManager Interface
	/// <summary>
	/// Manages customizations to the node management service.
	/// </summary>
	public interface INodeManagementManager
	{
		#region Public Methods
		/// <summary>
		/// Allocates a new transaction.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="settings">The settings.</param>
		/// <param name="assignedNodeId">The node id to assign to the new node.</param>
		/// <returns>Any error.</returns>
		StatusCode AddNode(RequestContext context, AddNodeSettings settings, out NodeId assignedNodeId);

		/// <summary>
		/// Deletes an existing node.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="nodeId">The node id.</param>
		/// <param name="deleteTargetReferences">if set to <c>true</c> delete target references.</param>
		/// <returns>Any error.</returns>
		StatusCode DeleteNode(RequestContext context, NodeId nodeId, bool deleteTargetReferences);

		/// <summary>
		/// Adds a UA reference between existing nodes.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="sourceNodeId">The source node id.</param>
		/// <param name="referenceTypeId">The reference type id.</param>
		/// <param name="isInverse">if set to <c>true</c> [is inverse].</param>
		/// <param name="targetNodeId">The target node id.</param>
		/// <param name="addBiDirectional">if set to <c>true</c> a reverse reference is also added.</param>
		/// <returns>Any error</returns>
		StatusCode AddReference(
			RequestContext context,
			NodeId sourceNodeId,
			NodeId referenceTypeId,
			bool isInverse,
			ExpandedNodeId targetNodeId,
			bool addBiDirectional);

		/// <summary>
		/// Deletes a UA reference between existing nodes.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="sourceNodeId">The source node id.</param>
		/// <param name="referenceTypeId">The reference type id.</param>
		/// <param name="isInverse">if set to <c>true</c> [is inverse].</param>
		/// <param name="targetNodeId">The target node id.</param>
		/// <param name="deleteBiDirectional">if set to <c>true</c> the reverse reference is also deleted.</param>
		/// <returns>Any error</returns>
		StatusCode DeleteReference(
			RequestContext context,
			NodeId sourceNodeId,
			NodeId referenceTypeId,
			bool isInverse,
			ExpandedNodeId targetNodeId,
			bool deleteBiDirectional);
		#endregion
	}
	#endregion
}
