namespace NormeTra.UaServer;

/// <summary>
/// An interface for managing monitored items.
/// </summary>
public interface IDataSamplingManager
{
    /// <summary>
    /// Returns the revised sampling interval for the modified item, in the same units as
    /// StartMonitoring.
    /// </summary>
    double ModifyMonitoring(RequestContext context, MonitoredItemHandle handle, MonitoredItemModifyRequest request);
    /// <summary>
    /// Session lifecycle notifications let the manager track items per session.
    /// </summary>
    void SessionActivated(Session session);
    void SessionClosed(Session session);
    void Dispose();

    void SetMonitoringMode(MonitoredItemHandle itemHandle, MonitoringMode monitoringMode);

    /// <summary>
    /// Starts maintaining the value cache for a monitored item.
    /// </summary>
    /// <param name="context"></param>
    /// <param name="handle"></param>
    /// <param name="request"></param>
    /// <param name="callback"></param>
    /// <returns>When data sampling manager is used and the creation of the monitored item is successful it shall return a fixed value in MilliSecond which will be the sampling interval used by the data source. Otherwise 0.0 shall be returned.</returns>
    double StartMonitoring(
        RequestContext context,
        MonitoredItemHandle handle,
        MonitoredItemCreateRequest request,
        DataChangeEventHandler callback);

    /// <summary>
    /// Counterpart to StartMonitoring; the handle must be one previously passed to StartMonitoring.
    /// </summary>
    void StopMonitoring(MonitoredItemHandle itemHandle);
}
