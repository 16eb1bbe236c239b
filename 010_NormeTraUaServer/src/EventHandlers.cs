namespace NormeTra.UaServer;

/// <summary>
/// Invoked when a browse operation completes.
/// </summary>
public delegate void BrowseCompletedEventHandler(
    BrowseOperationHandle operationHandle,
    object callbackData,
    BrowseResult browseResult,
    ContinuationPoint continuationPoint,
    bool doNotBlockThread);

/// <summary>
/// Invoked to call a method asynchronously.
/// </summary>
public delegate Task<CallMethodResult> CallAsyncMethodEventHandler(
    RequestContext context,
    MethodHandle methodHandle,
    IList<Variant> inputArguments);

/// <summary>
/// Invoked when a method call completes.
/// </summary>
public delegate void CallCompleteEventHandler(
    MethodOperationHandle handle,
    object callbackData,
    CallMethodResult result,
    bool doNotBlockThread);

/// <summary>
/// Invoked to call a method.
/// </summary>
public delegate StatusCode CallMethodEventHandler(
    RequestContext context,
    MethodHandle methodHandle,
    IList<Variant> inputArguments,
    List<StatusCode> inputArgumentResults,
    List<Variant> outputArguments);

/// <summary>
/// Invoked when the value of a monitored item changes.
/// </summary>
public delegate void DataChangeEventHandler(
    RequestContext context,
    MonitoredItemHandle itemHandle,
    DataValue dataValue,
    bool doNotBlockThread);

/// <summary>
/// Invoked when an event is reported for a monitored item.
/// </summary>
public delegate void EventNotificationEventHandler(
    RequestContext context,
    MonitoredItemHandle itemHandle,
    GenericEvent e,
    bool doNotBlockThread);

/// <summary>
/// Invoked to get the history handle for a notifier.
/// </summary>
public delegate StatusCode GetHistoryEventHandleEventHandler(
    RequestContext context,
    NodeId notifierId,
    out HistoryEventHandle handle);

/// <summary>
/// Invoked when a history read of data completes.
/// </summary>
public delegate void HistoryReadDataCompleteEventHandler(
    HistoryDataOperationHandle operationHandle,
    object callbackData,
    HistoryReadResult result,
    bool doNotBlockThread);

/// <summary>
/// Invoked when a history read of events completes.
/// </summary>
public delegate void HistoryReadEventCompleteEventHandler(
    HistoryEventOperationHandle operationHandle,
    object callbackData,
    HistoryReadResult result,
    bool doNotBlockThread);

/// <summary>
/// Invoked when a history update of data completes.
/// </summary>
public delegate void HistoryUpdateDataCompleteEventHandler(
    HistoryDataOperationHandle operationHandle,
    object callbackData,
    HistoryUpdateResult result,
    bool doNotBlockThread);

/// <summary>
/// Invoked when a history update of events completes.
/// </summary>
public delegate void HistoryUpdateEventCompleteEventHandler(
    HistoryEventOperationHandle operationHandle,
    object callbackData,
    HistoryUpdateResult result,
    bool doNotBlockThread);
