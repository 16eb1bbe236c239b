namespace NormeTra.UaServer;

#region DataChangeMonitoredItem Class
/// <summary>
/// Provides monitoring to generic event objects.
/// </summary>
public interface IEventManager
{
    #region Public Methods
    /// <summary>
    /// Starts the recording of event data to a specified 'handle'. Called when Historian Server writes event into History.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="totalItemCountHint">Transaction expected item count.</param>
    /// <param name="transactionType">The type of the transaction.</param>
    /// <param name="callback">The callback for the transaction.</param>
    /// <param name="callbackData">The callback data.</param>
    /// <param name="handle">The transaction handle.</param>
    /// <returns>The operation status code.</returns>
    StatusCode BeginEventTransaction(RequestContext context, uint totalItemCountHint, TransactionType transactionType, Delegate callback, object callbackData, out TransactionHandle handle);

    /// <summary>
    /// Finishes the recording of event data.
    /// </summary>
    /// <param name="transaction">The handle for the monitored item.</param>
    void FinishEventTransaction(TransactionHandle transaction);

    /// <summary>
    /// Begins starting event monitoring by delegating the operation to the event manager implementing this method.
    /// </summary>
    /// <param name="operationHandle">The operation handle.</param>
    /// <param name="settings">The settings.</param>
    /// <param name="monitoredItemId">The monitored item Id.</param>
    /// <param name="callback">The callback.</param>
    StatusCode BeginStartEventMonitoring(NotifierOperationHandle operationHandle, MonitoredItemCreateRequest settings, uint monitoredItemId, EventNotificationEventHandler callback);

    /// <summary>
    /// Begins modifying event monitoring by delegating the operation to the event manager implementing this method.
    /// </summary>
    /// <param name="operationHandle">The operation handle.</param>
    /// <param name="settings">The settings.</param>
    StatusCode BeginModifyEventMonitoring(MonitoredItemOperationHandle operationHandle, MonitoredItemModifyRequest settings);

    /// <summary>
    /// Begins starting event monitoring by delegating the operation to the event manager implementing this method.
    /// </summary>
    /// <param name="operationHandle">The operation handle.</param>
    StatusCode BeginStopEventMonitoring(MonitoredItemOperationHandle operationHandle);

    /// <summary>
    /// Begins starting event monitoring by delegating the operation to the event manager implementing this method.
    /// </summary>
    /// <param name="operationHandle">The operation handle.</param>
    /// <param name="monitoringMode">The monitoring mode.</param>
    /// <param name="parameters">The parameters.</param>
    StatusCode BeginSetEventMonitoringMode(MonitoredItemOperationHandle operationHandle, MonitoringMode monitoringMode, MonitoringParameters parameters);

    /// <summary>
    /// Is invoked when the start monitoring is done and needs to be registered.
    /// </summary>
    /// <param name="context">Information about the request.</param>
    /// <param name="notifierId">The node id of the notifier for which the monitoring should be started.</param>
    /// <param name="itemHandle">The handle for the monitored item.</param>
    /// <param name="parameters">The parameters.</param>
    /// <param name="callback">The callback for submitting notifications.</param>
    void EventMonitoringStarted(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, MonitoringParameters parameters, EventNotificationEventHandler callback);

    /// <summary>
    /// Invoked when an existing monitored item is being modified, therefore the manager needs to adjust it accordingly.
    /// </summary>
    /// <param name="context">The context.</param>
    /// <param name="notifierId">The notifier id.</param>
    /// <param name="itemHandle">The item handle.</param>
    /// <param name="parameters">The parameters.</param>
    void EventMonitoringModified(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, MonitoringParameters parameters);

    /// <summary>
    /// Is invoked when a monitored item for events is being deleted.
    /// </summary>
    /// <param name="context">Information about the request.</param>
    /// <param name="notifierId">The node id of the notifier for which the monitoring should be started.</param>
    /// <param name="itemHandle">The item handle.</param>
    void EventMonitoringStopped(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle);

    /// <summary>
    /// Forces any retained condition events to be reported again.
    /// </summary>
    /// <param name="context">Information about the request.</param>
    /// <param name="notifierId">The node id of the notifier for which the monitoring should be started.</param>
    /// <param name="itemHandle">The item handle.</param>
    /// <param name="callback">The callback for submitting notifications.</param>
    void ConditionRefresh(RequestContext context, NodeId notifierId, MonitoredItemHandle itemHandle, EventNotificationEventHandler callback);
    #endregion
}
#endregion
